' Wraps a Newtonsoft JArray in a COM-visible class so that callers such as VBA can build, query,
' reshape and edit a JSON array through chainable methods. Every public member works on the one
' private _jarr. Mutators such as Add, SetLookup and the SetValue family change it in place and
' return Me, while Where, OrderBy, Filter and Clone build a new JsonArray from deep-cloned tokens.
' Incoming values pass through ConvertComToJToken, or through ConvertValuesToList and
' ParseValueToJToken for text lists, and outgoing tokens pass through ConvertJTokenToCom,
' ConvertJTokenToVba or the "pure" converters. Matching is shared through EvaluateFilter and its
' numeric match codes, and missing nested paths are built by the CreatePath helpers. SetSharedCdp
' must be called before AddRange is called with an empty string.
Option Strict On

Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Namespace JsonCOM
    ''' <summary>
    ''' JSON 数组 COM 类
    ''' </summary>
    <ComVisible(True)>
    <Guid("E5F6A7B8-C9D0-1234-5678-901234EFABCD")>
    <ClassInterface(ClassInterfaceType.None)>
    <ProgId("VelreDex.JsonArray")>
    Public Class JsonArray
        Implements IJsonArray

        ''' <summary>
        ''' One connection shared by every JsonArray instance rather than held per object. It is
        ''' written only by SetSharedCdp and read only through Cdp, and AddRange uses it when no
        ''' JSON text is passed. If it was never set, that AddRange call fails and the failure comes
        ''' back as AddRange's ArgumentException.
        ''' </summary>
        Private Shared _sharedCdp As CDPWebSocket.CDPWebSocket
        ''' <summary>
        ''' The single backing array that every member reads or mutates. The Friend constructor and
        ''' InternalArray hand this reference out without copying, so JsonObject or JsonArray
        ''' wrappers returned by Item, GetValue or ToListCOM point at live nodes inside it.
        ''' </summary>
        Private _jarr As JArray

        ''' <summary>
        ''' Public parameterless constructor, so the class can be created through its ProgId. It
        ''' starts from an empty array.
        ''' </summary>
        Public Sub New()
            _jarr = New JArray()
        End Sub

        ''' <summary>
        ''' Wraps an existing JArray as is, with no copy. Where, OrderBy, Filter and Clone pass
        ''' freshly built or deep-cloned arrays so their results stay independent of the source,
        ''' whereas ConvertJTokenToCom and ToListCOM pass live child arrays.
        ''' </summary>
        Friend Sub New(jarr As JArray)
            _jarr = jarr
        End Sub
        ''' <summary>
        ''' Replaces the connection for all instances at once, because the field is Shared. Passing
        ''' Nothing clears it.
        ''' </summary>
        Public Shared Sub SetSharedCdp(cdp As CDPWebSocket.CDPWebSocket)
            _sharedCdp = cdp
        End Sub

        ''' <summary>
        ''' Read-only access to the shared connection. It returns Nothing until SetSharedCdp has
        ''' been called.
        ''' </summary>
        Public Shared ReadOnly Property Cdp As CDPWebSocket.CDPWebSocket
            Get
                Return _sharedCdp
            End Get
        End Property

        ''' <summary>内部 JArray 引用（供 Where/Filter 等内部方法构造新 JsonArray 使用）</summary>
        Friend ReadOnly Property InternalArray As JArray
            Get
                ' ConvertComToJToken reads this when a JsonArray is passed to Add, Insert or the
                ' Item setter, so the wrapped JArray itself is handed to the target array.
                Return _jarr
            End Get
        End Property

        ''' <summary>索引访问数组元素</summary>
        ''' <param name="index">从 0 开始的索引</param>
        ''' <value>新值</value>
        Public Property Item(index As Integer) As Object
            Get
                ' Rejects a negative or too-large index with IndexOutOfRangeException before the
                ' JArray is touched. For example, with Count 3, index 3 throws and index 2 is the
                ' last valid one.
                If index < 0 OrElse index >= _jarr.Count Then
                    Throw New IndexOutOfRangeException()
                End If
                ' Objects and arrays come back as wrappers around the live node, so edits made
                ' through the returned JsonObject or JsonArray change this array. All JSON numbers
                ' come back as Double, and JSON null comes back as Nothing.
                Return ConvertJTokenToCom(_jarr(index))
            End Get
            Set(value As Object)
                ' The setter uses the same bounds rule as the getter, so it can only replace an
                ' element and never extend the array.
                If index < 0 OrElse index >= _jarr.Count Then
                    Throw New IndexOutOfRangeException()
                End If
                ' The value is converted by ConvertComToJToken, so Nothing becomes JSON null and
                ' Integer, Long and Double become a Double token.
                _jarr(index) = ConvertComToJToken(value)
            End Set
        End Property
        ''' <summary>数组元素数量</summary>
        Public ReadOnly Property Count As Integer Implements IJsonArray.Count
            Get
                Return _jarr.Count
            End Get
        End Property

        ''' <summary>是否只读</summary>
        Public ReadOnly Property IsReadOnly As Boolean Implements IJsonArray.IsReadOnly
            Get
                ' Always False, and no member of the class blocks writes.
                Return False
            End Get
        End Property

        ''' <summary>添加元素</summary>
        ''' <param name="value">要添加的值，可以是原子值、JsonObject 或 JsonArray</param>
        Public Function Add(value As Object) As JsonArray Implements IJsonArray.Add
            ' Appends at the end and returns Me, so calls can be chained, as in
            ' arr.Add(1).Add("x").
            _jarr.Add(ConvertComToJToken(value))
            Return Me
        End Function

        ''' <summary>
        ''' Gets JSON text, either from the argument or scraped through the shared connection, and
        ''' accepts either an array or a single object. It then optionally clears this array,
        ''' appends deep copies and returns Me. Any failure at any step is rethrown as an
        ''' ArgumentException prefixed with "AddRange失败: ", and only the inner message is kept.
        ''' </summary>
        Public Function AddRange(Optional jsonString As String = "", Optional clearFirst As Boolean = False, Optional baseSelector As String = "table[id][style]") As IJsonArray Implements IJsonArray.AddRange
            Try
                ' 0. 如果 jsonString 为空，切换到可见框架并调用 Cdp.SerializeTable() 获取 JSON
                If String.IsNullOrEmpty(jsonString) Then
                    ' Only reached when jsonString is empty. It switches frame through Cdp using
                    ' the literal selector for a named iframe whose style does not contain
                    ' "display: none;", so SetSharedCdp must have been called first.
                    Cdp.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                    ' baseSelector is forwarded, and the remaining literal arguments go through
                    ' unchanged. Whatever text SerializeTable returns is parsed below, so it must
                    ' be a JSON array or object.
                    jsonString = Cdp.SerializeTable(baseSelector, "", "body", "", False, "alldata", 1, 0.0F, "", "", "", "")
                End If
                ' 1. 解析 JSON 字符串
                Dim token As JToken = JToken.Parse(jsonString)
                Dim srcArr As JArray = Nothing

                ' An array is used directly, and a single object is wrapped into a one-element
                ' array. Any other root, such as the text "5" (an Integer token), throws, and the
                ' Catch below adds its own prefix in front of this message.
                If token.Type = JTokenType.Array Then
                    srcArr = DirectCast(token, JArray)
                ElseIf token.Type = JTokenType.Object Then
                    ' 单个对象也转为数组处理
                    srcArr = New JArray()
                    srcArr.Add(token)
                Else
                    Throw New ArgumentException("JSON必须是数组或对象格式，实际为: " & token.Type.ToString())
                End If

                ' 2. 可选：先清空现有数组
                If clearFirst Then
                    ' Clearing runs only after the text has been obtained and parsed, so a bad
                    ' string or a failed scrape leaves the current content untouched.
                    _jarr.RemoveAll()
                End If

                ' 3. 追加数据（逐个添加，深拷贝）
                For Each item As JToken In srcArr
                    ' Each item is deep-cloned, so later edits to this array never reach srcArr,
                    ' and the copies are attached as fresh nodes.
                    _jarr.Add(item.DeepClone())
                Next

                ' 4. 返回自身，支持链式调用
                Return Me

            Catch ex As Exception
                Throw New ArgumentException("AddRange失败: " & ex.Message)
            End Try
        End Function

        ''' <summary>在指定位置插入元素</summary>
        ''' <param name="index">插入位置索引</param>
        ''' <param name="value">要插入的值</param>
        Public Function Insert(index As Integer, value As Object) As JsonArray Implements IJsonArray.Insert
            ' There is no bounds check here, unlike RemoveAt, so the allowed range is whatever
            ' JArray.Insert accepts. The value is converted the same way as in Add.
            _jarr.Insert(index, ConvertComToJToken(value))
            Return Me
        End Function

        ''' <summary>删除指定索引的元素</summary>
        ''' <param name="index">要删除的索引</param>
        Public Function RemoveAt(index As Integer) As JsonArray Implements IJsonArray.RemoveAt
            ' Same range rule as Item. With Count 0, every index throws.
            If index < 0 OrElse index >= _jarr.Count Then
                Throw New IndexOutOfRangeException()
            End If
            _jarr.RemoveAt(index)
            Return Me
        End Function

        ''' <summary>删除指定值的元素</summary>
        ''' <param name="value">要删除的值</param>
        Public Function Remove(value As Object) As JsonArray Implements IJsonArray.Remove
            ' The argument goes through ConvertComToJToken first, so a JsonObject or JsonArray is
            ' looked up by its internal token and a scalar by a newly built JValue (numbers as
            ' Double). The lookup itself is JArray.Remove's.
            _jarr.Remove(ConvertComToJToken(value))
            Return Me
        End Function

        ''' <summary>清空数组</summary>
        Public Function Clear() As JsonArray Implements IJsonArray.Clear
            ' Empties the array in place. Any wrapper sharing this JArray sees the empty result
            ' too.
            _jarr.RemoveAll()
            Return Me
        End Function

        ''' <summary>
        ''' Same behaviour as the Item getter, exposed as a method on the interface.
        ''' </summary>
        Public Function GetValue(index As Integer) As Object Implements IJsonArray.GetValue
            If index < 0 OrElse index >= _jarr.Count Then
                Throw New IndexOutOfRangeException()
            End If
            Return ConvertJTokenToCom(_jarr(index))
        End Function

        ''' <summary>查找值第一次出现的索引位置</summary>
        ''' <param name="value">要查找的值</param>
        ''' <returns>索引，未找到返回 -1</returns>
        Public Function IndexOf(value As Object) As Integer Implements IJsonArray.IndexOf
            ' The value is converted exactly as in Remove, and the search is left to
            ' JArray.IndexOf. The result is -1 when there is no hit.
            Return _jarr.IndexOf(ConvertComToJToken(value))
        End Function

        ''' <summary>是否包含指定值</summary>
        ''' <param name="value">要检查的值</param>
        Public Function Contains(value As Object) As Boolean Implements IJsonArray.Contains
            ' Same conversion and lookup rules as IndexOf, returned as a Boolean.
            Return _jarr.Contains(ConvertComToJToken(value))
        End Function


        ' =========================================================
        '  高效访问方法
        ' =========================================================

        ''' <summary>按字段值查找第一个匹配的元素对象（精确匹配或字符串包含）</summary>
        ''' <param name="fieldPath">字段路径（如 "name" 或 "addresses[0].city"）</param>
        ''' <param name="searchText">搜索文本</param>
        ''' <param name="ignoreCase">是否忽略大小写，默认 True</param>
        ''' <param name="exactMatch">True=值必须完全等于 searchText；False=值包含 searchText（默认）。字段值含逗号等场景建议设 True</param>
        ''' <returns>匹配的 JsonObject，找不到返回 Nothing</returns>
        Public Function FindByField(fieldPath As String, searchText As String, Optional ignoreCase As Boolean = True, Optional exactMatch As Boolean = False) As Object Implements IJsonArray.FindByField
            ' An empty path or empty search text returns Nothing at once, so an empty search never
            ' matches every element.
            If String.IsNullOrEmpty(fieldPath) OrElse String.IsNullOrEmpty(searchText) Then Return Nothing
            ' Both choices are ordinal, so ignoreCase only folds case and never applies culture
            ' rules.
            Dim comp As StringComparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            For Each item As JToken In _jarr
                ' Elements that are not objects, such as numbers or nested arrays, are skipped.
                Dim jobj = TryCast(item, JObject)
                If jobj Is Nothing Then Continue For
                ' The path is evaluated relative to the element, for example "addresses[0].city".
                ' An element without that path is skipped.
                Dim valueToken = jobj.SelectToken(fieldPath)
                If valueToken Is Nothing Then Continue For
                ' String tokens are compared by their raw value without quotes. Other tokens use
                ' ToString, so the number 42 becomes "42" and an object becomes its indented JSON
                ' text.
                Dim valueStr As String = If(valueToken.Type = JTokenType.String,
                                        valueToken.Value(Of String)(),
                                        valueToken.ToString())
                If exactMatch Then
                    If String.Equals(valueStr, searchText, comp) Then
                        ' The first match wins, and it is returned as a wrapper around the live
                        ' element, not a copy.
                        Return New JsonObject(jobj)
                    End If
                Else
                    ' Substring test. For example, the value "Shanghai Pudong" with the search
                    ' "pudong" and ignoreCase True matches.
                    If valueStr.IndexOf(searchText, comp) >= 0 Then
                        Return New JsonObject(jobj)
                    End If
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>按字段值查找第一个匹配的下标</summary>
        ''' <param name="fieldPath">字段路径</param>
        ''' <param name="searchText">搜索文本</param>
        ''' <param name="ignoreCase">是否忽略大小写，默认 True</param>
        ''' <param name="exactMatch">True=精确匹配；False=包含匹配（默认）</param>
        ''' <returns>下标，找不到或参数无效返回 -1</returns>
        Public Function FindIndexByField(fieldPath As String, searchText As String, Optional ignoreCase As Boolean = True, Optional exactMatch As Boolean = False) As Integer Implements IJsonArray.FindIndexByField
            ' Mirrors FindByField, but returns the element's 0-based position in _jarr. Non-object
            ' elements still occupy positions, so the result can be used directly with Item or
            ' RemoveAt.
            If String.IsNullOrEmpty(fieldPath) OrElse String.IsNullOrEmpty(searchText) Then Return -1
            Dim comp As StringComparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            For i As Integer = 0 To _jarr.Count - 1
                Dim jobj = TryCast(_jarr(i), JObject)
                If jobj Is Nothing Then Continue For
                Dim valueToken = jobj.SelectToken(fieldPath)
                If valueToken Is Nothing Then Continue For
                Dim valueStr As String = If(valueToken.Type = JTokenType.String,
                                        valueToken.Value(Of String)(),
                                        valueToken.ToString())
                If exactMatch Then
                    If String.Equals(valueStr, searchText, comp) Then Return i
                Else
                    If valueStr.IndexOf(searchText, comp) >= 0 Then Return i
                End If
            Next
            Return -1
        End Function

        ''' <summary>按字段值正则匹配查找第一个匹配的元素对象</summary>
        ''' <param name="fieldPath">字段路径</param>
        ''' <param name="pattern">正则表达式</param>
        ''' <param name="ignoreCase">是否忽略大小写，默认 True</param>
        ''' <returns>匹配的 JsonObject，找不到返回 Nothing</returns>
        Public Function FindByFieldPattern(fieldPath As String, pattern As String, Optional ignoreCase As Boolean = True) As Object Implements IJsonArray.FindByFieldPattern
            ' An empty path or empty pattern returns Nothing without running any regex.
            If String.IsNullOrEmpty(fieldPath) OrElse String.IsNullOrEmpty(pattern) Then Return Nothing
            ' Only the case option is chosen here, and no other regex options are set.
            Dim options As RegexOptions = If(ignoreCase,
                                        RegexOptions.IgnoreCase,
                                        RegexOptions.None)
            For Each item As JToken In _jarr
                Dim jobj = TryCast(item, JObject)
                If jobj Is Nothing Then Continue For
                Dim valueToken = jobj.SelectToken(fieldPath)
                If valueToken Is Nothing Then Continue For
                Dim valueStr As String = If(valueToken.Type = JTokenType.String,
                                        valueToken.Value(Of String)(),
                                        valueToken.ToString())
                ' Regex.IsMatch builds the pattern from the string on each call. An invalid
                ' pattern throws ArgumentException, which is not caught in this method.
                If Regex.IsMatch(valueStr, pattern, options) Then
                    Return New JsonObject(jobj)
                End If
            Next
            Return Nothing
        End Function

        ' =========================================================
        '  类 VBA Lookup 函数
        ' =========================================================

        ''' <summary>
        ''' 在数组中反向查找：满足条件的节点 -> 其他字段值（模拟 Excel 的 Lookup 效果）
        ''' </summary>
        ''' <param name="searchField">查找条件字段</param>
        ''' <param name="searchValue">查找值（单个字符串、分隔符分隔的多值、VBA 数组/ListCOM）</param>
        ''' <param name="returnField">返回字段名。param='returnField' 为空时返回整个匹配的 JsonObject</param>
        ''' <param name="matchType">匹配类型：0=等于(默认) 1=不等于 2=包含 3=不包含 4=大于 5=小于 6=大于等于 7=小于等于 8=开头匹配 9=结尾匹配 10=正则匹配</param>
        ''' <param name="returnAll">False=只返回第一个匹配项（默认），True=返回所有匹配项（返回 ListCOM）</param>
        ''' <param name="stringComparison">0=区分大小写 1=不区分大小写（默认）</param>
        ''' <returns>
        ''' returnAll=False：匹配的 JsonObject 或 returnField 的原子值，找不到时返回 Nothing；
        ''' returnAll=True：ListCOM 集合，找不到时为空集合
        ''' </returns>
        ''' <remarks>
        ''' 使用示例：
        ''' Set result = arr.Lookup("Name", "张三|李四", "Age")
        ''' Set result = arr.Lookup("Status", arrFilter, "Name", 0, True)
        ''' </remarks>
        Public Function Lookup(searchField As String, searchValue As Object, Optional returnField As String = "", Optional matchType As Integer = 0, Optional returnAll As Boolean = False, Optional stringComparison As Integer = 1) As Object Implements IJsonArray.Lookup
            ' Walks the object elements in order and tests searchField against every search value
            ' with EvaluateFilter. It then returns either the first match or all matches, shaped
            ' by returnField.
            If String.IsNullOrEmpty(searchField) Then Throw New ArgumentException("searchField 不能为空")

            ' searchValue becomes a list of strings, for example "张三|李四" becomes two values. An
            ' element matches when any value passes, so with matchType 1 and "A|B", an element
            ' holding "A" still matches because "A" differs from "B". Nothing or "" gives an empty
            ' list, and then nothing matches.
            Dim searchList As List(Of String) = ConvertValuesToList(searchValue)
            ' This list is only returned when returnAll is True. Otherwise the first match returns
            ' directly.
            Dim results As New ListCOM.ListCOM()

            For Each item As JToken In _jarr
                ' Only objects are tested. Scalars and nested arrays at the top level are ignored.
                If item.Type <> JTokenType.Object Then Continue For

                Dim jobj = DirectCast(item, JObject)
                Dim searchToken = jobj.SelectToken(searchField)
                ' A missing search field skips the element. A field holding JSON null still
                ' reaches EvaluateFilter, which accepts it only for matchType 0 with the text
                ' "null".
                If searchToken Is Nothing Then Continue For

                ' 检查是否匹配任意一个搜索值
                Dim matched As Boolean = False
                For Each sv As String In searchList
                    ' The codes are EvaluateFilter's: 0–9 compare text or numbers, and 10 runs a
                    ' regex. stringComparison follows StringCompare's codes.
                    If EvaluateFilter(searchToken, sv, matchType, stringComparison) Then
                        matched = True
                        Exit For
                    End If
                Next

                If Not matched Then Continue For

                ' 返回字段处理
                If returnAll Then
                    ' With no returnField, the whole element is collected as a live JsonObject
                    ' wrapper. Otherwise the value at returnField is converted the same way as
                    ' Item converts values.
                    If String.IsNullOrEmpty(returnField) Then
                        ' 返回整个 JsonObject
                        results.Add(New JsonObject(jobj))
                    Else
                        ' 返回由 returnField 指定的字段值
                        Dim resultToken = jobj.SelectToken(returnField)
                        results.Add(ConvertJTokenToCom(resultToken))
                    End If
                Else
                    ' The non-returnAll path returns on the first matching element, so later
                    ' elements are never tested.
                    If String.IsNullOrEmpty(returnField) Then
                        Return New JsonObject(jobj)
                    Else
                        Dim resultToken = jobj.SelectToken(returnField)
                        Return ConvertJTokenToCom(resultToken)
                    End If
                End If
            Next

            ' returnAll always yields a ListCOM, which may be empty. Otherwise "no match" is
            ' reported as Nothing.
            If returnAll Then Return results
            Return Nothing
        End Function

        ''' <summary>
        ''' 在数组中反向查找并写入：满足条件的节点 -> 设置指定字段的值（原地修改，返回自身链式调用）
        ''' </summary>
        ''' <param name="searchField">查找条件字段</param>
        ''' <param name="searchValue">查找值</param>
        ''' <param name="targetField">要设置值的字段路径</param>
        ''' <param name="setValue">要设置的值（按位置对应）</param>
        ''' <param name="matchType">匹配类型（0-10）</param>
        ''' <param name="firstOnly">False=设置所有匹配项（默认），True=只设置第一个</param>
        ''' <param name="stringComparison">0=区分大小写 1=不区分大小写（默认）</param>
        ''' <param name="createIfMissing">True=字段不存在时自动创建（默认），False=不创建</param>
        Public Function SetLookup(searchField As String, searchValue As Object, targetField As String, setValue As Object, Optional matchType As Integer = 0, Optional firstOnly As Boolean = False, Optional stringComparison As Integer = 1, Optional createIfMissing As Boolean = True) As JsonArray Implements IJsonArray.SetLookup
            ' Both the search field and the target field are required. A missing one throws before
            ' any element is touched.
            If String.IsNullOrEmpty(searchField) Then Throw New ArgumentException("searchField 不能为空")
            If String.IsNullOrEmpty(targetField) Then Throw New ArgumentException("targetField 不能为空")

            Try
                ' setValue becomes a text list. Zero or one entries count as a single value
                ' written to every match; more entries are spread over the matches in order.
                Dim valueList As List(Of String) = ConvertValuesToList(setValue)
                Dim isSingleValue As Boolean = (valueList.Count <= 1)
                Dim singleJToken As JToken = Nothing

                If isSingleValue Then
                    ' A single value is parsed once with forceString False, so "42" becomes the
                    ' integer 42 and "true" becomes a Boolean. An empty or Nothing setValue writes
                    ' the empty string.
                    singleJToken = ParseValueToJToken(If(valueList.Count = 1, valueList(0), ""), False)
                End If

                ' Search values follow the same rules as in Lookup: any one passing value makes
                ' the element match.
                Dim searchList As List(Of String) = ConvertValuesToList(searchValue)
                Dim valueIndex As Integer = 0
                ' A target containing "." or "[" is treated as a JSONPath inside the element. Any
                ' other target is a plain property name.
                Dim useDotPath As Boolean = targetField.Contains(".") OrElse targetField.Contains("[")

                For Each item As JToken In _jarr
                    If item.Type <> JTokenType.Object Then Continue For

                    Dim jobj = DirectCast(item, JObject)
                    Dim searchToken = jobj.SelectToken(searchField)
                    If searchToken Is Nothing Then Continue For

                    Dim matched As Boolean = False
                    For Each sv As String In searchList
                        If EvaluateFilter(searchToken, sv, matchType, stringComparison) Then
                            matched = True
                            Exit For
                        End If
                    Next

                    If Not matched Then Continue For

                    ' 确定目标值
                    Dim targetJToken As JToken
                    If isSingleValue Then
                        ' Each match gets its own clone, so one token instance is never attached
                        ' to two parents.
                        targetJToken = singleJToken.DeepClone()
                    Else
                        ' valueIndex counts matches, not element positions, and is clamped to the
                        ' last value. For example, with values "A|B" and three matching elements,
                        ' the writes are A, B, B.
                        Dim vIdx As Integer = Math.Min(valueIndex, valueList.Count - 1)
                        targetJToken = ParseValueToJToken(valueList(vIdx), False)
                    End If

                    ' 设置值
                    If useDotPath Then
                        Dim normPath As String = targetField
                        ' Makes the path absolute relative to the element, for example "info.city"
                        ' becomes "$.info.city".
                        If Not targetField.StartsWith("$") Then normPath = "$." & targetField

                        Dim tokenAtPath = jobj.SelectToken(normPath)
                        If tokenAtPath IsNot Nothing Then
                            ' An existing node is swapped in place, keeping its position inside
                            ' its parent.
                            tokenAtPath.Replace(targetJToken)
                        ElseIf createIfMissing Then
                            ' The token is turned back into compact text and re-parsed with
                            ' forceString False by CreatePathAndSetValue. For example, the string
                            ' abc becomes "\"abc\"", which loses its quotes again on parsing, and
                            ' 42 stays an integer.
                            CreatePathAndSetValue(jobj, normPath, targetJToken.ToString(Formatting.None), False)
                        End If
                    Else
                        ' Both branches assign the same way. createIfMissing only matters when the
                        ' key is absent, in which case False leaves the element unchanged.
                        If jobj.ContainsKey(targetField) Then
                            jobj(targetField) = targetJToken
                        ElseIf createIfMissing Then
                            jobj(targetField) = targetJToken
                        End If
                    End If

                    ' Advances only after a matched element has been written, so the next match
                    ' takes the next value.
                    valueIndex += 1

                    ' firstOnly stops after the first element that matched, whether or not a write
                    ' actually happened under createIfMissing False.
                    If firstOnly Then Exit For
                Next

                Return Me

            Catch ex As Exception
                ' Any failure, including a bad JSON value, is rethrown as ArgumentException with
                ' the inner message only. Elements written before the failure stay written.
                Throw New ArgumentException("SetLookup失败: " & ex.Message)
            End Try
        End Function

        ' 转为JSONString
        Public Function ToJsonString(Optional formatted As Boolean = False) As String Implements IJsonArray.ToJsonString
            ' formatted picks indented output. Otherwise the text is compact on one line.
            Dim formattedJson As Formatting = If(formatted, Formatting.Indented, Formatting.None)
            Return _jarr.ToString(formattedJson)
        End Function
        ' 转为 VBA.Collection （用 Variant 返回，避免类型不匹配导致编译错误）
        Public Function ToCollection() As Object Implements IJsonArray.ToCollection
            ' A Visual Basic Collection is filled in array order. Nested objects and arrays go in
            ' as compact JSON text, and numbers go in as Double.
            Dim col As New Collection()
            For Each item As JToken In _jarr
                col.Add(ConvertJTokenToVba(item))
            Next
            Return col
        End Function
        Public Function ToArray() As Object Implements IJsonArray.ToArray
            ' 返回一个一维数组
            Dim arr(_jarr.Count - 1) As Object
            For i As Integer = 0 To _jarr.Count - 1
                arr(i) = ConvertJTokenToVba(_jarr(i))
            Next
            Return arr
        End Function

        ''' <summary>将 JSON 数组转换为二维数组，支持从嵌套对象或原子元素中提取字段。</summary>
        ''' <param name="fields">
        ''' 字段列表，支持以下格式：
        ''' <br/>- 省略或空字符串：自动提取数组第一个元素的所有属性名作为表头
        ''' <br/>- 字符串（逗号分隔）："Name,Age,Active"
        ''' <br/>- 一维 Variant 数组
        ''' </param>
        ''' <param name="baseIndex">起始索引，默认为 1。</param>
        ''' <param name="includeHeader">是否包含表头行，默认为 True。</param>
        ''' <returns>二维数组 Variant</returns>
        Public Function To2DArray(Optional fields As Object = Nothing, Optional baseIndex As Integer = 1, Optional includeHeader As Boolean = True) As Object Implements IJsonArray.To2DArray
            ' An empty array returns a 1×1 array whose both bounds start at baseIndex and whose
            ' single cell is Nothing, even when includeHeader is True.
            If _jarr.Count = 0 Then
                Return Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {baseIndex, baseIndex})
            End If

            ' ===== 1. 解析 fields 参数为 List(Of String) =====
            Dim fieldList As List(Of String) = ConvertValuesToList(fields)
            Dim headerArr As String() = Nothing

            ' 如果调用者传入了 fields，优先使用
            If fieldList.Count > 0 Then
                headerArr = fieldList.ToArray()
            End If

            ' 如果未传入或空，自动从第一个元素的属性名提取
            If headerArr Is Nothing OrElse headerArr.Length = 0 Then
                ' Automatic headers come only from the first element's property names, so
                ' properties that appear only in later elements get no column. If the first
                ' element is not an object, this throws even when later ones are objects.
                Dim first = TryCast(_jarr(0), JObject)
                If first Is Nothing Then
                    Throw New ArgumentException("数组元素不是 JSON 对象，无法自动提取字段")
                End If
                Dim propNames As New List(Of String)
                For Each prop As JProperty In first.Properties()
                    propNames.Add(prop.Name)
                Next
                headerArr = propNames.ToArray()
            End If

            Dim colCount As Integer = headerArr.Length

            ' ===== 2. 统计数据行数（只算对象元素）=====
            Dim dataRowCount As Integer = 0
            ' Only object elements produce rows. Scalars and nested arrays at the top level are
            ' skipped here and again in the write loop.
            For Each item As JToken In _jarr
                If item.Type = JTokenType.Object Then dataRowCount += 1
            Next

            ' Row count plus one header row. For example, three objects with a header give 4 rows;
            ' with baseIndex 1 the array spans rows 1..4 and columns 1..colCount.
            Dim totalRows As Integer = dataRowCount + If(includeHeader, 1, 0)

            ' ===== 3. 创建结果二维数组 =====
            Dim result As Array = Array.CreateInstance(GetType(Object),
                                                   New Integer() {totalRows, colCount},
                                                   New Integer() {baseIndex, baseIndex})

            ' ===== 4. 写入表头 =====
            If includeHeader Then
                For c As Integer = 0 To colCount - 1
                    ' The header text is exactly the field string, which may be a path such as
                    ' "address.city".
                    result.SetValue(CObj(headerArr(c)), baseIndex, baseIndex + c)
                Next
            End If

            ' ===== 5. 写入数据行 =====
            Dim headerOffset As Integer = If(includeHeader, 1, 0)
            Dim rowIdx As Integer = 0
            For Each item As JToken In _jarr
                If item.Type <> JTokenType.Object Then Continue For

                Dim jobj = DirectCast(item, JObject)
                For c As Integer = 0 To colCount - 1
                    ' Each header is used as a SelectToken path on the element, so nested values
                    ' such as "address.city" can fill a column.
                    Dim val As JToken = jobj.SelectToken(headerArr(c))
                    If val IsNot Nothing Then
                        ' Row position trace: with baseIndex 1 and a header, the first object goes
                        ' to row 1+1+0 = 2, and columns start at 1.
                        result.SetValue(ConvertJTokenToVba(val),
                                    baseIndex + headerOffset + rowIdx, baseIndex + c)
                    Else
                        ' A missing field leaves the cell as Nothing, so every row keeps the full
                        ' column count.
                        result.SetValue(Nothing, baseIndex + headerOffset + rowIdx, baseIndex + c)
                    End If
                Next
                ' Advances only for object elements, so rows stay contiguous even when non-objects
                ' are interleaved.
                rowIdx += 1
            Next

            Return result
        End Function
        ''' <summary>
        ''' 筛选满足复杂条件的元素，返回新的 JsonArray。
        ''' </summary>
        ''' <param name="jsonPathPredicate">JsonPath 表达式，如 "$.users[?(@.age > 25 &amp;&amp; @.active == true)]"</param>
        ''' <returns>满足条件的元素组成的新 JsonArray</returns>
        Public Function Where(jsonPathPredicate As String) As JsonArray Implements IJsonArray.Where
            ' The query is run against this array as its root, so a filter over the elements is
            ' written as "$[?(@.age > 25)]". Every hit, at whatever depth, is deep-cloned into a
            ' fresh array, so the result can be edited without touching this one.
            Dim matchedItems = _jarr.SelectTokens(jsonPathPredicate)
            Dim resultArr As New JArray()
            For Each item As JToken In matchedItems
                resultArr.Add(item.DeepClone())
            Next
            Return New JsonArray(resultArr)
        End Function
        ''' <summary>
        ''' 选择 JsonArray 内的单个 Token
        ''' </summary>
        ''' <param name="path">JSONPath 表达式</param>
        ''' <returns>匹配的元素，无匹配时返回 Nothing</returns>
        Public Function SelectToken(path As String) As Object Implements IJsonArray.SelectToken
            ' The path is passed as given, with no normalization, unlike GetValueAny.
            Dim result As JToken = _jarr.SelectToken(path)
            If result Is Nothing Then Return Nothing
            ' Converted with the same rules as Item, so an object or array match comes back as a
            ' live wrapper.
            Return ConvertJTokenToCom(result)
        End Function

        ' 排序方法
        ''' <summary>
        ''' 按指定键排序。
        ''' </summary>
        ''' <param name="keySelector">
        ''' 排序键，可以是：
        ''' - 简单属性名："age" 或 "name"（直接取该属性排序）
        ''' - 单个JsonPath表达式："$.age" 或 "$.skills[0]"
        ''' - 多个排序条件："$.level DESC, $.user.name ASC, $.city"（逗号分隔，DESC/ASC 不区分大小写）
        ''' </param>
        ''' <param name="ascending">默认升序</param>
        ''' <returns>排好序的 JsonArray（新数组，原数组不变）</returns>
        Public Function OrderBy(keySelector As String, Optional ascending As Boolean = True) As JsonArray Implements IJsonArray.OrderBy
            ' The ordering rule comes entirely from JsonPathComparer, built from keySelector and
            ' the literal 1. ascending only chooses between OrderBy and OrderByDescending, which
            ' keep equal keys in their original order.
            Dim comparer As New JsonPathComparer(keySelector, 1)
            Dim sorted As IOrderedEnumerable(Of JToken)
            If ascending Then
                sorted = _jarr.OrderBy(Function(x) x, comparer)
            Else
                sorted = _jarr.OrderByDescending(Function(x) x, comparer)
            End If
            Dim resultArr As New JArray()
            For Each item As JToken In sorted
                ' The sorted items are deep-cloned, so the result is independent and the original
                ' order of _jarr is kept.
                resultArr.Add(item.DeepClone())
            Next
            Return New JsonArray(resultArr)
        End Function

        ''' <summary>
        ''' 合并另一个JSON数组：把其所有元素深拷贝后追加到当前数组后面。
        ''' </summary>
        ''' <param name="otherJson">另一个JSON数组字符串</param>
        Public Sub Merge(otherJson As String) Implements IJsonArray.Merge

            ' 解析 otherJson 为 JArray
            Dim otherArr As JArray = JArray.Parse(otherJson)

            ' JArray.Parse runs before anything is appended, so text that is not a JSON array,
            ' such as a single object, throws and leaves the array unchanged. Unlike AddRange, the
            ' exception is not rewrapped and a lone object is not accepted.
            For Each item As JToken In otherArr
                _jarr.Add(item.DeepClone())
            Next

        End Sub

        Public Function Clone() As JsonArray Implements IJsonArray.Clone
            ' Full deep copy, so no node is shared between the original and the clone.
            Return New JsonArray(DirectCast(_jarr.DeepClone(), JArray))
        End Function
        ' 批量获取所有匹配值
        ''' <summary>
        ''' 根据路径表达式获取所有匹配的值（支持数组索引和通配符）。
        ''' </summary>
        ''' <param name="pathPattern">
        ''' 路径表达式示例：
        ''' - '[*].name'               → 所有元素的 name
        ''' - '[0].addresses[*]'       → 第一个元素的所有地址
        ''' </param>
        ''' <returns>值集合（每项为紧凑格式的 JSON 字符串）</returns>
        Public Function GetValues(pathPattern As String) As ListCOM.ListCOM Implements IJsonArray.GetValues
            ' Results are always compact JSON text, so a string value Tom comes back with its
            ' surrounding double quotes.
            Dim result As New ListCOM.ListCOM()
            Try
                Dim normalized As String = pathPattern
                ' Only a leading "$" is recognised. For example, "[*].name" becomes "$.[*].name",
                ' while "$[*].name" is used unchanged.
                If Not pathPattern.StartsWith("$") Then
                    normalized = "$." & pathPattern
                End If
                For Each token As JToken In _jarr.SelectTokens(normalized)
                    result.Add(token.ToString(Formatting.None))
                Next
            Catch ex As Exception
                ' 忽略错误，返回已收集的结果
            End Try
            Return result
        End Function

        '按条件筛选子集
        Public Function Filter(filterPath As String, filterValue As String, Optional filterType As Integer = 0, Optional stringComparison As Integer = 0, Optional filterType_0等于1不等于2包含3不包含4大于5小于6大于等于7小于等于8开头匹配9结尾匹配10正则匹配 As String = "") As JsonArray Implements IJsonArray.Filter
            ' Keeps whole elements whose value at filterPath passes EvaluateFilter, deep-cloned
            ' into a new array. stringComparison defaults to 0 (case-sensitive) here, while Lookup
            ' defaults to 1.
            Try
                Dim resultArr As New JArray()

                For Each item As JToken In _jarr
                    ' The path is evaluated relative to each element, for example "address.city".
                    Dim value As JToken = item.SelectToken(filterPath)

                    If value IsNot Nothing Then
                        ' 按条件评估
                        If EvaluateFilter(value, filterValue, filterType, stringComparison) Then
                            resultArr.Add(item.DeepClone())
                        End If
                    ElseIf filterType = 1 Then ' 不存在时，仅不等于返回为 true
                        ' For example, filtering "city" with type 1 and "Beijing" keeps elements
                        ' whose city differs and also elements that have no city at all.
                        resultArr.Add(item.DeepClone())
                    End If
                Next

                Return New JsonArray(resultArr)
            Catch ex As Exception
                ' Any failure, such as an invalid path, becomes an ArgumentException carrying the
                ' inner message.
                Throw New ArgumentException("筛选失败: " & ex.Message)
            End Try
        End Function

        ' 过滤方法2：高级筛选（使用JsonPath）
        ''' <summary>
        ''' 使用JsonPath表达式筛选元素
        ''' </summary>
        ''' <param name="jsonPathQuery">JsonPath表达式，如"$[?(@.age > 25 &amp;&amp; @.active == true)]"</param>
        ''' <returns>新的JsonArray，包含匹配的元素</returns>
        Public Function FilterAdvanced(jsonPathQuery As String) As JsonArray Implements IJsonArray.FilterAdvanced
            ' Same as Where, with the same root rule: the query addresses this array as "$".
            Return Where(jsonPathQuery)
        End Function

        ''' <summary>
        ''' 为每个对象元素添加一个字段（单值统一写入，多值按位置对应）。
        ''' </summary>
        ''' <param name="fieldName">字段名或路径</param>
        ''' <param name="values">单个值或值集合</param>
        ''' <param name="overwrite">是否覆盖已存在的字段，默认 False</param>
        ''' <returns>返回自身，支持链式调用</returns>
        Public Function AddFieldToItems(fieldName As String, values As Object, Optional overwrite As Boolean = False) As JsonArray Implements IJsonArray.AddFieldToItems
            ' Writes one field into every object element, either as one shared value or as values
            ' matched to element positions. overwrite decides whether existing values are
            ' replaced.
            Try
                Dim isSingleValue As Boolean = False
                Dim singleJToken As JToken = Nothing
                Dim valueList As List(Of String) = Nothing
                ' A string without a comma is always treated as one value, so "A|B" is written as
                ' the literal text A|B to every element. Only strings containing a comma, or
                ' non-string values, go through ConvertValuesToList.
                If TypeOf values Is String AndAlso Not DirectCast(values, String).Contains(",") Then
                    isSingleValue = True
                    singleJToken = ParseValueToJToken(DirectCast(values, String), False)
                Else
                    valueList = ConvertValuesToList(values)
                    ' An empty list, for example from Nothing, throws. A one-entry list behaves
                    ' like a single value.
                    If valueList.Count = 0 Then Throw New ArgumentException("值集合不能为空")
                    If valueList.Count = 1 Then
                        isSingleValue = True
                        singleJToken = ParseValueToJToken(valueList(0), False)
                    End If
                End If

                For i As Integer = 0 To _jarr.Count - 1
                    Dim jobj = TryCast(_jarr(i), JObject)
                    If jobj Is Nothing Then Continue For

                    ' A "." or "[" in the name switches to path handling inside the element.
                    ' Otherwise the name is a plain key.
                    Dim useDotPath As Boolean = fieldName.Contains(".") OrElse fieldName.Contains("[")
                    If useDotPath Then
                        Dim normPath As String = fieldName
                        If Not fieldName.StartsWith("$") Then normPath = "$." & fieldName
                        Dim existing = jobj.SelectToken(normPath)
                        If existing IsNot Nothing Then
                            ' An existing value is kept unless overwrite is True, and then the
                            ' whole element is skipped for this field.
                            If Not overwrite Then Continue For
                            Dim newToken As JToken
                            If isSingleValue Then
                                newToken = singleJToken.DeepClone()
                            Else
                                ' The value index is the element's position in _jarr, not a count
                                ' of objects, and it is clamped to the last value. For example,
                                ' elements [obj, 5, obj] with values "A,B,C" give the first object
                                ' A and the third C.
                                Dim vIdx As Integer = Math.Min(i, valueList.Count - 1)
                                newToken = ParseValueToJToken(valueList(vIdx), False)
                            End If
                            existing.Replace(newToken)
                        Else
                            Dim newToken As JToken
                            If isSingleValue Then
                                newToken = singleJToken.DeepClone()
                            Else
                                Dim vIdx As Integer = Math.Min(i, valueList.Count - 1)
                                newToken = ParseValueToJToken(valueList(vIdx), False)
                            End If
                            ' As in SetLookup, the token is turned back into compact text and
                            ' re-parsed without forceString, so its JSON type survives the round
                            ' trip.
                            CreatePathAndSetValue(jobj, normPath, newToken.ToString(Formatting.None), False)
                        End If
                    Else
                        ' A plain key skips only when it is present and overwrite is False. A key
                        ' present with a JSON null still counts as present.
                        If jobj.ContainsKey(fieldName) AndAlso Not overwrite Then Continue For
                        Dim newToken As JToken
                        If isSingleValue Then
                            newToken = singleJToken.DeepClone()
                        Else
                            Dim vIdx As Integer = Math.Min(i, valueList.Count - 1)
                            newToken = ParseValueToJToken(valueList(vIdx), False)
                        End If
                        jobj(fieldName) = newToken
                    End If
                Next
                Return Me
            Catch ex As Exception
                Throw New ArgumentException("批量添加字段失败: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' 为每个对象元素添加多个字段。
        ''' </summary>
        ''' <param name="fields">DictionaryCOM、IDictionary 或 "key:value,key2:value2" 格式的字符串</param>
        ''' <param name="overwrite">是否覆盖已存在的字段，默认 False</param>
        ''' <returns>返回自身，支持链式调用</returns>
        Public Function AddFieldsToItems(fields As Object, Optional overwrite As Boolean = False) As JsonArray Implements IJsonArray.AddFieldsToItems
            Try
                Dim fieldDict As New Dictionary(Of String, String)()
                ' Collects field name and value pairs as strings first, then applies every pair to
                ' every object element. Values that are Nothing become Nothing strings, which
                ' ParseValueToJToken writes as the empty string.
                If TypeOf fields Is DictionaryCOM.DictionaryCOM Then
                    Dim dictCom = DirectCast(fields, DictionaryCOM.DictionaryCOM)
                    ' Keys are read through the DictionaryCOM's Keys(False), then each value is
                    ' read back by key.
                    Dim keys As IEnumerable = DirectCast(dictCom.Keys(False), IEnumerable)
                    For Each key As Object In keys
                        fieldDict.Add(key.ToString(), dictCom(key)?.ToString())
                    Next
                ElseIf TypeOf fields Is IDictionary Then
                    Dim srcDict = DirectCast(fields, IDictionary)
                    For Each key As Object In srcDict.Keys
                        fieldDict.Add(key.ToString(), srcDict(key)?.ToString())
                    Next
                ElseIf TypeOf fields Is String Then
                    ' The string form is split on commas, then each pair on its first colon only.
                    ' For example, "time:12:30" gives key time and value 12:30, and pairs without
                    ' a colon are dropped. A repeated key, as in "a:1,a:2", makes Dictionary.Add
                    ' throw.
                    Dim pairs As String() = DirectCast(fields, String).Split(","c)
                    For Each pair As String In pairs
                        Dim kv As String() = pair.Split(New Char() {":"c}, 2)
                        If kv.Length = 2 Then fieldDict.Add(kv(0).Trim(), kv(1).Trim())
                    Next
                Else
                    Throw New ArgumentException("fields 参数类型不支持")
                End If

                For Each item As JToken In _jarr
                    Dim jobj = TryCast(item, JObject)
                    If jobj Is Nothing Then Continue For
                    For Each kvp As KeyValuePair(Of String, String) In fieldDict
                        ' Same choice as AddFieldToItems: a key containing "." or "[" is treated
                        ' as a path inside the element.
                        Dim useDotPath As Boolean = kvp.Key.Contains(".") OrElse kvp.Key.Contains("[")
                        If useDotPath Then
                            Dim normPath As String = kvp.Key
                            If Not kvp.Key.StartsWith("$") Then normPath = "$." & kvp.Key
                            Dim existing = jobj.SelectToken(normPath)
                            If existing IsNot Nothing Then
                                If Not overwrite Then Continue For
                                ' Values are parsed with forceString False, so "1" becomes an
                                ' integer and "true" a Boolean.
                                existing.Replace(ParseValueToJToken(kvp.Value, False))
                            Else
                                ' The raw text is handed over and parsed inside
                                ' CreatePathAndSetValue with the same non-forced rules.
                                CreatePathAndSetValue(jobj, normPath, kvp.Value, False)
                            End If
                        Else
                            ' An existing plain key is left alone unless overwrite is True.
                            If jobj.ContainsKey(kvp.Key) AndAlso Not overwrite Then Continue For
                            jobj(kvp.Key) = ParseValueToJToken(kvp.Value, False)
                        End If
                    Next
                Next
                Return Me
            Catch ex As Exception
                Throw New ArgumentException("批量添加多字段失败: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' 复制数组元素到指定位置（目标为 -1 表示追加到末尾）。
        ''' </summary>
        ''' <param name="sourceIndex">源索引（单个、数组、ListCOM 或逗号分隔字符串）</param>
        ''' <param name="targetIndex">目标索引（同上）</param>
        ''' <returns>返回自身，支持链式调用</returns>
        Public Function CopyItems(sourceIndex As Object, targetIndex As Object) As JsonArray Implements IJsonArray.CopyItems
            Try
                ' Each side may be a number, an array, a ListCOM or a comma-separated string. -1
                ' as a target means "after the current end".
                Dim sourceList As List(Of Integer) = ConvertToIndexList(sourceIndex)
                Dim targetList As List(Of Integer) = ConvertToIndexList(targetIndex)
                If sourceList.Count = 0 Then Throw New ArgumentException("源索引不能为空")

                Dim srcIdx As New List(Of Integer)()
                Dim tgtIdx As New List(Of Integer)()
                ' Three pairing shapes are allowed: one source copied to every target; several
                ' sources appended when the only target is -1; or equal-length lists paired by
                ' position. For example, source 0 with targets "2,-1" gives the pairs (0,2) and
                ' (0,Count).
                If sourceList.Count = 1 AndAlso targetList.Count >= 1 Then
                    For Each tgt As Integer In targetList
                        srcIdx.Add(sourceList(0))
                        ' -1 is resolved to the Count before any insertion, so every target refers
                        ' to the original length.
                        tgtIdx.Add(If(tgt = -1, _jarr.Count, tgt))
                    Next
                ElseIf targetList.Count = 1 AndAlso targetList(0) = -1 AndAlso sourceList.Count >= 1 Then
                    For i As Integer = 0 To sourceList.Count - 1
                        srcIdx.Add(sourceList(i))
                        ' Appended copies get consecutive targets. For example, sources [1,0] with
                        ' Count 3 give targets 3 and 4; after the descending-order inserts, the
                        ' copies of 1 and 0 end up in that order at the end.
                        tgtIdx.Add(_jarr.Count + i)
                    Next
                ElseIf sourceList.Count = targetList.Count Then
                    For i As Integer = 0 To sourceList.Count - 1
                        srcIdx.Add(sourceList(i))
                        tgtIdx.Add(If(targetList(i) = -1, _jarr.Count, targetList(i)))
                    Next
                Else
                    ' Any other combination, such as 2 sources and 3 targets, throws with both
                    ' counts in the message.
                    Throw New ArgumentException(String.Format("源数量({0})与目标数量({1})不匹配", sourceList.Count, targetList.Count))
                End If

                For Each src As Integer In srcIdx
                    ' Every source index is checked against the original Count before the first
                    ' insertion, so a bad source leaves the array unchanged.
                    If src < 0 OrElse src >= _jarr.Count Then Throw New ArgumentException(String.Format("源索引越界: {0}", src))
                Next

                ' 按目标位置从后往前插入，避免位置偏移
                Dim pairs = srcIdx.Zip(tgtIdx, Function(s, t) New With {.Source = s, .Target = t})
                Dim orderedPairs = pairs.OrderByDescending(Function(x) x.Target).ToList()
                For Each pair In orderedPairs
                    Dim copy As JToken = _jarr(pair.Source).DeepClone()
                    ' A target beyond the end is clamped, so it appends. For example, with Count
                    ' 3, target 10 is added as the last element.
                    Dim insertAt As Integer = Math.Min(pair.Target, _jarr.Count)
                    If insertAt >= _jarr.Count Then
                        _jarr.Add(copy)
                    Else
                        _jarr.Insert(insertAt, copy)
                    End If
                Next
                Return Me
            Catch ex As Exception
                Throw New ArgumentException("复制数组元素失败: " & ex.Message)
            End Try
        End Function

        ' ToListCOM: 返回可直接用于 VBA 的 ListCOM
        ''' <summary>
        ''' 将 JsonArray 转换为 ListCOM，元素按 JSON 数组顺序排列。
        ''' </summary>
        ''' <returns>包含所有元素的 ListCOM</returns>
        Public Function ToListCOM() As ListCOM.ListCOM Implements IJsonArray.ToListCOM
            Dim col As New ListCOM.ListCOM()

            ' Objects and arrays become live wrappers, so a nested array appears as a JsonArray
            ' here instead of the JSON text produced by ToArray. Scalars follow
            ' ConvertJTokenToVba, with numbers as Double.
            For Each item As JToken In _jarr
                Select Case item.Type
                    Case JTokenType.Object
                        Dim jobj = DirectCast(item, JObject)
                        col.Add(New JsonObject(jobj))
                    Case JTokenType.Array
                        Dim jarr = DirectCast(item, JArray)
                        col.Add(New JsonArray(jarr))
                    Case Else
                        col.Add(ConvertJTokenToVba(item))
                End Select
            Next

            Return col
        End Function

        ' ToDataframeCOM: 将 JSON 数组转换为 DataframeCOM（基于 LoadFromJson）
        ''' <summary>
        ''' 将 JSON 数组转换为 DataFrameCOM。
        ''' </summary>
        ''' <param name="hasHeader">True=首行为字段名，False=不含表头（默认）</param>
        ''' <returns>包含数组数据的 DataFrameCOM，出错时返回空的 DataFrameCOM</returns>
        ''' <remarks>
        ''' JSON 数组格式示例：[{"name":"张三","age":23},{"name":"李四","age":25}]
        ''' </remarks>
        Public Function ToDataframeCOM(Optional hasHeader As Boolean = False) As DataFrameCOM.DataFrameCOM Implements IJsonArray.ToDataframeCOM
            Try
                ' The whole array is serialised compactly and handed to LoadFromJson along with
                ' Nothing and hasHeader. On any exception an empty DataFrameCOM comes back instead
                ' of an error.
                Return (New DataFrameCOM.DataFrameCOM()).LoadFromJson(_jarr.ToString(Formatting.None), Nothing, hasHeader)
            Catch ex As Exception
                Return New DataFrameCOM.DataFrameCOM()
            End Try
        End Function

        ' 批量提取字段方法
        ''' <summary>
        ''' 从每个对象元素中提取指定字段的多个属性值
        ''' </summary>
        ''' <param name="fields">要提取的字段列表，支持嵌套路径，如 "name,age,address.city"</param>
        ''' <param name="extractMode">提取方式：0=每行返回JSON对象字符串，1=按分隔符拼接，2=每行返回字符串值的JSON数组，3=每行返回对象数组</param>
        ''' <param name="valueSeparator">当extractMode=1时的分隔符，默认逗号</param>
        ''' <returns>提取结果：ListCOM（每个对象元素一项）</returns>
        Public Function ExtractFields(fields As String, Optional extractMode As Integer = 0, Optional valueSeparator As String = ",") As ListCOM.ListCOM Implements IJsonArray.ExtractFields
            Dim result As New ListCOM.ListCOM()

            Try
                ' 解析字段列表
                Dim fieldList = fields.Split(New Char() {"|"c, ","c, ";"c, "，"c, "；"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(f) f.Trim()).ToArray()
                If fieldList.Length = 0 Then Throw New ArgumentException("字段列表不能为空")

                ' 处理每个对象元素
                For Each item As JToken In _jarr
                    ' Only object elements produce output, one ListCOM entry each.
                    If item.Type <> JTokenType.Object Then Continue For
                    Dim jobj = DirectCast(item, JObject)

                    ' 提取所有字段值
                    Dim values As New List(Of String)
                    For Each field In fieldList
                        Dim value = jobj.SelectToken(field)
                        If value IsNot Nothing Then
                            ' 处理值：如果是字符串不加引号，其他类型转字符串
                            If value.Type = JTokenType.String Then
                                ' Strings are kept raw and other values become compact JSON. A
                                ' missing path gives "", so values always has one entry per field.
                                values.Add(value.ToString())
                            Else
                                values.Add(value.ToString(Formatting.None))
                            End If
                        Else
                            values.Add("")
                        End If
                    Next

                    ' 根据提取方式添加结果
                    Select Case extractMode
                        ' In mode 0 the path text itself is the key of the new object, so
                        ' "address.city" becomes a literal key "address.city". A missing value
                        ' becomes "".
                        Case 0 ' JSON对象
                            ' 构建临时对象
                            Dim tempObj As New JObject()
                            For i = 0 To fieldList.Length - 1
                                Dim val = jobj.SelectToken(fieldList(i))
                                If val IsNot Nothing Then
                                    tempObj(fieldList(i)) = val.DeepClone()
                                Else
                                    tempObj(fieldList(i)) = New JValue("")
                                End If
                            Next
                            result.Add(tempObj.ToString(Formatting.None))

                        Case 1 ' 分隔符拼接
                            ' Joins the text values. For example, ["Tom","23",""] with "," gives
                            ' "Tom,23,", so missing fields keep their separator slot.
                            result.Add(String.Join(valueSeparator, values))

                        ' Every entry is added as a string, so numbers appear quoted, for example
                        ' ["Tom","23"].
                        Case 2 ' JSON字符串数组
                            Dim jarr As New JArray()
                            For Each v In values
                                jarr.Add(v)
                            Next
                            result.Add(jarr.ToString(Formatting.None))

                        ' Builds a 0-based Object array per element using ConvertJTokenToVba, so
                        ' numbers are Double, nested values are compact JSON and missing fields
                        ' are Nothing.
                        Case 3 ' 对象数组
                            Dim arr(fieldList.Length - 1) As Object
                            For i = 0 To fieldList.Length - 1
                                Dim val = jobj.SelectToken(fieldList(i))
                                If val IsNot Nothing Then
                                    arr(i) = ConvertJTokenToVba(val)
                                Else
                                    arr(i) = Nothing
                                End If
                            Next
                            result.Add(arr)

                        Case Else
                            ' An unsupported mode is only detected inside the loop. With no object
                            ' elements, any mode returns an empty ListCOM.
                            Throw New ArgumentException($"不支持的提取模式: {extractMode}")
                    End Select
                Next

                Return result

            Catch ex As Exception
                Throw New ArgumentException($"提取字段失败: {ex.Message}")
            End Try
        End Function

        '
        ' JSONPath 标准化
        '
        Private Function NormalizePath(path As String) As String
            ' An empty path means the whole array ("$"). Paths starting with "$" or "[" pass
            ' unchanged, and anything else gets "$." in front, so "name" becomes "$.name" while
            ' "[0].name" is kept.
            If String.IsNullOrEmpty(path) Then Return "$"
            If path.StartsWith("$") OrElse path.StartsWith("[") Then Return path
            Return "$." & path
        End Function

        ''' <summary>
        ''' 自动类型转换获取值。自动检测 JSON 类型并返回对应的 VBA 类型。
        ''' </summary>
        ''' <param name="path">JSONPath 表达式（须匹配单个节点）</param>
        ''' <returns>原子值；对象或数组返回紧凑 JSON 字符串；无匹配或出错返回 Nothing</returns>
        Public Function GetValueAny(path As String) As Object Implements IJsonArray.GetValueAny
            ' Returns a typed scalar for one node. Any exception, including a path that cannot be
            ' parsed, becomes Nothing.
            Try
                Dim normalized As String = NormalizePath(path)
                Dim token As JToken = _jarr.SelectToken(normalized)
                If token Is Nothing Then Return Nothing

                Select Case token.Type
                    Case JTokenType.String : Return token.Value(Of String)()
                    ' JSON integers are converted to Integer. If that conversion throws, the Catch
                    ' returns Nothing instead.
                    Case JTokenType.Integer : Return token.ToObject(Of Integer)()
                    Case JTokenType.Float : Return token.ToObject(Of Double)()
                    Case JTokenType.Boolean : Return token.ToObject(Of Boolean)()
                    Case JTokenType.Null, JTokenType.Undefined : Return Nothing
                    ' Objects, arrays and any other token types come back as compact JSON text.
                    Case Else : Return token.ToString(Formatting.None)
                End Select
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 纯净模式获取值。数组转为 ListCOM，对象转为一维数组。
        ''' </summary>
        ''' <param name="path">JSONPath 表达式，如 "[0].info.city" 或 "[*].email"</param>
        ''' <param name="fieldList">
        ''' 字段列表，控制对象值的转换：
        ''' - 空字符串(默认) → 取对象的全部属性值
        ''' - "city" → 只取 city 字段
        ''' - "city,level" → 取 city、level 字段
        ''' 分隔符支持逗号、竖线和分号。
        ''' </param>
        ''' <param name="distinct">True=去重，False=保留所有（默认 False）</param>
        ''' <returns>
        ''' 单匹配 → 纯值、一维数组或 ListCOM
        ''' 多匹配 → ListCOM（每个元素为对应的纯值）
        ''' 无匹配/出错 → Nothing
        ''' </returns>
        Public Function GetValuePure(path As String, Optional fieldList As String = "", Optional distinct As Boolean = False) As Object Implements IJsonArray.GetValuePure
            ' Every path or conversion error ends in the outer Catch and yields Nothing.
            Try
                Dim normalized As String = NormalizePath(path)
                Dim tokens As List(Of JToken) = _jarr.SelectTokens(normalized).ToList()

                ' No match returns Nothing, which is distinct from an empty ListCOM.
                If tokens.Count = 0 Then Return Nothing

                ' A single match returns its converted value directly. distinct then applies only
                ' when that value is a ListCOM, that is, when the match was a JSON array.
                If tokens.Count = 1 Then
                    Dim val = ConvertTokenToPureValueInternal(tokens(0), fieldList)
                    If distinct AndAlso TypeOf val Is ListCOM.ListCOM Then
                        Return DistinctListCOMInternal(DirectCast(val, ListCOM.ListCOM))
                    End If
                    Return val
                End If

                ' Several matches are collected in match order. With distinct, the first value for
                ' each key is kept.
                Dim resultCol As New ListCOM.ListCOM()
                Dim seen As New HashSet(Of String)()
                For Each token In tokens
                    Dim val = ConvertTokenToPureValueInternal(token, fieldList)
                    If distinct Then
                        ' The key comes from GetDistinctKeyInternal, so arrays compare by their
                        ' joined text. For example, an object converted to {"Tom", 23} has the key
                        ' Tom|23.
                        Dim key As String = GetDistinctKeyInternal(val)
                        If seen.Contains(key) Then Continue For
                        seen.Add(key)
                    End If
                    resultCol.Add(val)
                Next

                Return resultCol
            Catch
                Return Nothing
            End Try
        End Function
        ' 批量获取多个路径的值（用竖线"|"分隔，返回平铺的集合）
        ''' <summary>
        ''' 批量获取多个路径的值（平铺集合）。
        ''' </summary>
        ''' <param name="paths">竖线分隔的多个路径，如 "name|age|address.city"</param>
        ''' <returns>所有路径匹配的值平铺集合（跳过不存在的路径）</returns>
        Public Function GetValuesByPaths(paths As String) As ListCOM.ListCOM Implements IJsonArray.GetValuesByPaths
            Dim results As New ListCOM.ListCOM()
            ' Splits on |, "," and the full-width ， (not ";"). Each path's matches are appended in
            ' turn, so the result is one flat list with no grouping per path.
            Dim pathList = paths.Split(New Char() {"|"c, ","c, "，"c}, StringSplitOptions.RemoveEmptyEntries)
            For Each path In pathList
                Dim trimmedPath = path.Trim()
                If String.IsNullOrEmpty(trimmedPath) Then Continue For
                Dim normalized As String = NormalizePath(trimmedPath)
                ' There is no Try here, so a path that cannot be parsed throws out of the method.
                For Each token As JToken In _jarr.SelectTokens(normalized)
                    results.Add(token.ToString(Formatting.None))
                Next
            Next
            Return results
        End Function

        ''' <summary>
        ''' 批量获取多个路径的字符串值，自动解引号转为纯字符串。
        ''' 分隔符支持逗号和竖线，自动将 JSON 字符串字面量（带双引号）解析为纯字符串。
        ''' 建议用于 VBA 调用，避免引号问题。
        ''' </summary>
        Public Function GetValueStringsByPaths(paths As String) As ListCOM.ListCOM Implements IJsonArray.GetValueStringsByPaths
            ' Like GetValuesByPaths, but it removes the outer quotes. Errors are swallowed, and
            ' whatever was collected before the failure is returned.
            Dim results As New ListCOM.ListCOM()
            Try
                Dim pathList = paths.Split(New Char() {"|"c, ","c, "，"c}, StringSplitOptions.RemoveEmptyEntries)
                For Each path In pathList
                    Dim trimmedPath = path.Trim()
                    If String.IsNullOrEmpty(trimmedPath) Then Continue For
                    Dim normalized As String = NormalizePath(trimmedPath)
                    For Each token As JToken In _jarr.SelectTokens(normalized)
                        Dim rawStr As String = token.ToString(Formatting.None)
                        ' Only the outer quote pair is removed; the inside stays in its
                        ' JSON-escaped form.
                        If rawStr.StartsWith("""") AndAlso rawStr.EndsWith("""") Then
                            results.Add(rawStr.Substring(1, rawStr.Length - 2))
                        Else
                            results.Add(rawStr)
                        End If
                    Next
                Next
            Catch
            End Try
            Return results
        End Function

        ''' <summary>
        ''' 批量获取多个路径的值（自动类型转换）。
        ''' 分隔符支持逗号和竖线。字符串自动解引号，原子值转 VBA 原生类型。
        ''' </summary>
        Public Function GetValueAnysByPaths(paths As String) As Object Implements IJsonArray.GetValueAnysByPaths
            ' Returns a Visual Basic Collection rather than a ListCOM. Each node is typed as in
            ' GetValueAny, and errors are swallowed with partial results kept.
            Dim results As New Collection()
            Try
                Dim pathList = paths.Split(New Char() {"|"c, ","c, "，"c}, StringSplitOptions.RemoveEmptyEntries)
                For Each path In pathList
                    Dim trimmedPath = path.Trim()
                    If String.IsNullOrEmpty(trimmedPath) Then Continue For
                    Dim normalized As String = NormalizePath(trimmedPath)
                    For Each token As JToken In _jarr.SelectTokens(normalized)
                        Select Case token.Type
                            ' String tokens use ToString, which gives the raw text without quotes.
                            Case JTokenType.String : results.Add(token.ToString())
                            Case JTokenType.Integer : results.Add(token.ToObject(Of Integer)())
                            Case JTokenType.Float : results.Add(token.ToObject(Of Double)())
                            Case JTokenType.Boolean : results.Add(token.ToObject(Of Boolean)())
                            Case JTokenType.Null, JTokenType.Undefined : results.Add(Nothing)
                            Case Else : results.Add(token.ToString(Formatting.None))
                        End Select
                    Next
                Next
            Catch
            End Try
            Return results
        End Function

        ''' <summary>
        ''' 按类型获取值。通过 typeName 指定目标类型，对 JSON 值做显式转换。
        ''' </summary>
        ''' <param name="path">JSONPath 表达式，如 "[0].count" 或 "[0].price"</param>
        ''' <param name="typeName">
        ''' 类型名：
        ''' "string" / "s" → 字符串
        ''' "integer" / "int" / "i" → Integer
        ''' "long" / "l" → Long
        ''' "double" / "dbl" / "d" → Double
        ''' "boolean" / "bool" / "b" → Boolean
        ''' "date" / "datetime" / "dt" → Date
        ''' "array" / "arr" / "a" → JSON 字符串
        ''' "object" / "obj" / "o" → JSON 字符串
        ''' 其他类型名返回 JSON 字符串。
        ''' </param>
        ''' <returns>指定类型的值，转换失败或路径不存在时返回 Nothing</returns>
        Public Function GetValueTyped(path As String, typeName As String) As Object Implements IJsonArray.GetValueTyped
            ' Normalizes the path, finds one node, then converts it according to typeName,
            ' compared case-insensitively. A missing node or any failed conversion returns
            ' Nothing.
            Try
                Dim normalized As String = NormalizePath(path)
                Dim token As JToken = _jarr.SelectToken(normalized)
                If token Is Nothing Then Return Nothing
                Dim rawStr As String = token.ToString(Formatting.None)

                Select Case typeName.ToLowerInvariant()
                    ' The string case returns compact JSON, so a string value keeps its quotes;
                    ' for example, Tom comes back as "Tom" with the double quotes.
                    Case "string", "s" : Return rawStr
                    ' CInt, CLng, CDbl, CBool and CDate on a JToken go through its explicit
                    ' conversion operators. An incompatible node throws and ends in the Catch.
                    Case "integer", "int", "i" : Return CInt(token)
                    Case "long", "l" : Return CLng(token)
                    Case "double", "dbl", "d" : Return CDbl(token)
                    Case "boolean", "bool", "b" : Return CBool(token)
                    Case "date", "datetime", "dt" : Return CDate(token)
                    Case "array", "arr", "a" : Return rawStr
                    Case "object", "obj", "o" : Return rawStr
                    Case Else : Return rawStr
                End Select
            Catch
                Return Nothing
            End Try
        End Function

        '
        ' 纯净模式 - 内部值转换
        '
        Private Function ConvertTokenToPureValueInternal(token As JToken, fieldList As String) As Object
            ' This is the "pure" conversion: numbers become Double, arrays become ListCOM and
            ' objects become one-dimensional arrays shaped by fieldList.
            If token Is Nothing Then Return Nothing
            Select Case token.Type
                Case JTokenType.String : Return token.Value(Of String)()
                Case JTokenType.Integer, JTokenType.Float : Return CDbl(token)
                Case JTokenType.Boolean : Return CBool(token)
                Case JTokenType.Null, JTokenType.Undefined : Return Nothing
                Case JTokenType.Array
                    Return ConvertJArrayToPureListInternal(DirectCast(token, JArray), fieldList)
                Case JTokenType.Object
                    Return ConvertJObjectTo1DArrayInternal(DirectCast(token, JObject), fieldList)
                Case Else : Return token.ToString()
            End Select
        End Function

        Private Function ConvertJArrayToPureListInternal(jarr As JArray, fieldList As String) As Object
            ' Nothing or an empty array gives an empty ListCOM, never Nothing.
            If jarr Is Nothing OrElse jarr.Count = 0 Then Return New ListCOM.ListCOM()
            Dim result As New ListCOM.ListCOM()
            For Each item As JToken In jarr
                If item.Type = JTokenType.Object Then
                    Dim arr = ConvertJObjectTo1DArrayInternal(DirectCast(item, JObject), fieldList)
                    ' An object that yields one value is stored as that scalar. For example, with
                    ' fieldList "city", the result is a list of city strings rather than
                    ' one-element arrays.
                    If arr.Length = 1 Then result.Add(arr.GetValue(0)) Else result.Add(arr)
                Else
                    result.Add(ConvertJTokenToValueInternal(item))
                End If
            Next
            Return result
        End Function

        Private Function ConvertJObjectTo1DArrayInternal(jobj As JObject, fieldList As String) As System.Array
            Dim fieldArray As String()
            ' Uses the same separators as ExtractFields: |, ",", ";", ， and ；.
            If Not String.IsNullOrWhiteSpace(fieldList) Then
                fieldArray = fieldList.Split(New Char() {"|"c, ","c, ";"c, "，"c, "；"c},
                                             StringSplitOptions.RemoveEmptyEntries) _
                                      .Select(Function(f) f.Trim()).ToArray()
            Else
                fieldArray = New String() {}
            End If

            Dim values As New List(Of Object)()

            If fieldArray.Length > 0 Then
                For Each field As String In fieldArray
                    Dim token = jobj.SelectToken(field)
                    If token IsNot Nothing Then
                        values.Add(ConvertJTokenToValueInternal(token))
                    Else
                        ' A missing field contributes "" rather than Nothing, so positions stay
                        ' aligned with fieldArray.
                        values.Add("")
                    End If
                Next
            Else
                ' With no field list, every property value is taken in the object's own order.
                For Each prop As JProperty In jobj.Properties()
                    values.Add(ConvertJTokenToValueInternal(prop.Value))
                Next
            End If

            ' An explicit 0-based Object array, filled from values in order.
            Dim result As Array = Array.CreateInstance(GetType(Object), New Integer() {values.Count}, New Integer() {0})
            For i As Integer = 0 To values.Count - 1 : result.SetValue(values(i), i) : Next
            Return result
        End Function

        Private Function ConvertJTokenToValueInternal(token As JToken) As Object
            If token Is Nothing Then Return Nothing
            Select Case token.Type
                ' Nested objects and arrays are not converted further; they become compact JSON
                ' text.
                Case JTokenType.String : Return CStr(token)
                Case JTokenType.Integer, JTokenType.Float : Return CDbl(token)
                Case JTokenType.Boolean : Return CBool(token)
                Case JTokenType.Null, JTokenType.Undefined : Return Nothing
                Case Else : Return token.ToString(Formatting.None)
            End Select
        End Function


        '
        ' 去重辅助函数
        '
        ''' <summary>生成对象的唯一标识键（用于去重比较）。</summary>
        Private Function GetDistinctKeyInternal(obj As Object) As String
            ' Nothing maps to the empty string, so Nothing and an empty string count as
            ' duplicates.
            If obj Is Nothing Then Return ""
            If TypeOf obj Is System.Array Then
                Dim arr As System.Array = DirectCast(obj, System.Array)
                Dim sb As New System.Text.StringBuilder()
                ' Array elements are joined with "|" across the real bounds. For example, {"Tom",
                ' 23.0} gives "Tom|23".
                For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                    If i > arr.GetLowerBound(0) Then sb.Append("|")
                    sb.Append(If(arr.GetValue(i) Is Nothing, "", arr.GetValue(i).ToString()))
                Next
                Return sb.ToString()
            End If
            Return obj.ToString()
        End Function

        ''' <summary>对 ListCOM 内部数组去重。</summary>
        Private Function DistinctListCOMInternal(source As ListCOM.ListCOM) As ListCOM.ListCOM
            Dim result As New ListCOM.ListCOM()
            ' Ordinal comparison, so keys that differ only in case are kept apart.
            Dim seen As New HashSet(Of String)(StringComparer.Ordinal)
            For i As Integer = 0 To source.Count - 1
                Dim item = source.Item(i)
                Dim key As String = GetDistinctKeyInternal(item)
                If Not seen.Contains(key) Then
                    seen.Add(key)
                    result.Add(item)
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' 根据路径设置值，路径不存在则自动创建。
        ''' </summary>
        ''' <param name="paths">支持多种路径格式：
        ''' - 多层创建："addresses[0].city"
        ''' - 多路径拆分："name,age,address.city"</param>
        ''' <param name="values">支持多个值：
        ''' - 单个值："张三"
        ''' - 多个值："张三|28|北京"
        ''' - 一包值：array("张三","28","北京")</param>
        ''' <param name="createIfMissing">是否自动创建不存在的路径，默认为 True</param>
        ''' <param name="forceString">是否强制所有值为字符串类型，默认为 True</param>
        ''' <param name="modifyMode">
        ''' 修改模式：
        ''' - 0=直接赋值（默认）：用新值替换旧值
        ''' - 1=追加到前：新值 + 旧值
        ''' - 2=追加到后：旧值 + 新值
        ''' - 3=数值处理：无筛选字段且值为数字时从该值起按序号递增写入，否则旧值 + 新值
        ''' </param>
        ''' <returns>返回自身，支持链式调用</returns>
        Public Function SetValuesByPaths(paths As String, values As Object,
                                         Optional createIfMissing As Boolean = True,
                                         Optional forceString As Boolean = True,
                                         Optional modifyMode As Integer = 0,
                                         Optional filterField As String = "",
                                         Optional filterMode As Integer = 1,
                                         Optional filterValue As String = "",
                                         Optional firstOnly As Boolean = True) As IJsonArray Implements IJsonArray.SetValuesByPaths
            ' Writes one or more paths. Without filterField, the paths are resolved against the
            ' whole array; with filterField, they are resolved inside each element that passes the
            ' filter. Any failure is rethrown as ArgumentException.
            Try
                ' Splits on |, ",", ";", ， and ；. An empty path list returns Me with nothing
                ' changed.
                Dim pathArray As String() = ParseFieldList(paths)
                If pathArray.Length = 0 Then Return Me

                Dim valueList As List(Of String) = ConvertValuesToList(values)
                Dim isSingleValue As Boolean = (valueList.Count = 1)
                ' The value count must be 1 or equal the path count. For example, paths "name,age"
                ' with "Tom|23" pair up, and "Tom|23|x" throws. An empty values argument gives 0
                ' values and throws.
                If Not isSingleValue AndAlso valueList.Count <> pathArray.Length Then
                    Throw New ArgumentException($"路径数量({pathArray.Length})与值数量({valueList.Count})不匹配")
                End If

                If String.IsNullOrEmpty(filterField) Then
                    Dim serialCounter As Double = 0
                    Dim useSerialCounter As Boolean = False
                    ' modifyMode 3 with a numeric first value turns on the serial counter. For
                    ' example, "100" on a path matching three nodes writes 100, 101 and 102.
                    ' Non-numeric text leaves the counter off, so mode 3 is handled by
                    ' ApplyModifyModeInternal.
                    If modifyMode = 3 Then
                        Dim startStr As Object = If(isSingleValue, valueList(0), valueList(0))
                        useSerialCounter = Double.TryParse(If(startStr Is Nothing, "", startStr.ToString()), serialCounter)
                    End If

                    For i As Integer = 0 To pathArray.Length - 1
                        Dim path As String = pathArray(i)
                        Dim valStr As String = If(isSingleValue, valueList(0), valueList(i))
                        Dim valStrOrEmpty As String = If(valStr Is Nothing, "", valStr.ToString())
                        Dim normPath As String = path
                        ' Paths starting with "$" or "[" are kept, and others get "$.". For
                        ' example, "[*].no" stays as it is and "tag" becomes "$.tag".
                        If Not path.StartsWith("$") AndAlso Not path.StartsWith("[") Then normPath = "$." & path

                        Dim allMatches As IEnumerable(Of JToken) = _jarr.SelectTokens(normPath)
                        ' Matches are materialised before any Replace, so swapping nodes does not
                        ' disturb the selection.
                        Dim matchList As List(Of JToken) = allMatches.ToList()

                        If matchList.Count = 0 Then
                            ' When the path matches nothing, it is created relative to every
                            ' object element instead. For example, "tag" sets tag on each object.
                            ' forceString applies on this branch, but modifyMode does not.
                            If createIfMissing Then
                                For Each item As JToken In _jarr
                                    Dim itemObj = TryCast(item, JObject)
                                    If itemObj IsNot Nothing Then CreatePathAndSetValueInternal(itemObj, normPath, valStrOrEmpty, forceString)
                                Next
                            End If
                        Else
                            For Each token As JToken In matchList
                                Dim tokenToSet As JToken
                                If useSerialCounter Then
                                    ' Counter values are parsed without forceString, so they are
                                    ' stored as numbers, for example 100 rather than "100",
                                    ' whatever forceString says.
                                    tokenToSet = ParseValueToJToken(serialCounter.ToString(), False)
                                    serialCounter += 1
                                Else
                                    tokenToSet = ParseValueToJToken(valStrOrEmpty, forceString)
                                    ' Modes 1–3 combine the new value with the old node through
                                    ' ApplyModifyModeInternal. Mode 0 keeps the parsed value.
                                    If modifyMode > 0 Then tokenToSet = ApplyModifyModeInternal(tokenToSet, token, valStrOrEmpty, modifyMode)
                                End If
                                ' Replace swaps the matched node in its parent. A clone is
                                ' attached, so tokenToSet itself is never inserted.
                                token.Replace(tokenToSet.DeepClone())
                            Next
                        End If
                    Next
                Else
                    Dim modifiedCount As Integer = 0
                    For i As Integer = 0 To _jarr.Count - 1
                        Dim item As JToken = _jarr(i)
                        Dim itemObj = TryCast(item, JObject)
                        If itemObj Is Nothing Then Continue For
                        ' The filter field is read relative to each element, for example "status"
                        ' or "info.level".
                        Dim fieldToken As JToken = itemObj.SelectToken(filterField)
                        ' "Exists" means present, not JSON null or undefined and, for strings, not
                        ' empty. For example, "" counts as missing.
                        Dim fieldExists As Boolean = (fieldToken IsNot Nothing AndAlso
                                                      fieldToken.Type <> JTokenType.Null AndAlso
                                                      fieldToken.Type <> JTokenType.Undefined)
                        If fieldExists AndAlso fieldToken.Type = JTokenType.String Then fieldExists = Not String.IsNullOrEmpty(fieldToken.Value(Of String)())
                        Dim matches As Boolean = False
                        ' filterMode codes: 0 = missing, 1 = present (the default), 2 = VB Like
                        ' pattern such as "A*", 3 = equal text, 4 = different text or missing, 5 =
                        ' contains. Any other code matches nothing.
                        Select Case filterMode
                            Case 0
                                matches = Not fieldExists
                            Case 1
                                matches = fieldExists
                            Case 2
                                If fieldExists Then
                                    ' Comparisons use ToString, so strings are compared by raw
                                    ' text and objects by their indented JSON.
                                    Dim s As String = fieldToken.ToString()
                                    matches = s Like filterValue
                                End If
                            Case 3
                                If fieldExists Then
                                    Dim s As String = fieldToken.ToString()
                                    matches = (s = filterValue)
                                End If
                            Case 4
                                If fieldExists Then
                                    Dim s As String = fieldToken.ToString()
                                    matches = (s <> filterValue)
                                Else
                                    matches = True
                                End If
                            Case 5
                                If fieldExists Then
                                    Dim s As String = fieldToken.ToString()
                                    matches = s.Contains(filterValue)
                                End If
                        End Select
                        If Not matches Then Continue For

                        For j As Integer = 0 To pathArray.Length - 1
                            ' Inside a matching element, values pair with paths by position, or
                            ' the single value goes to all paths.
                            Dim val As String = If(isSingleValue, valueList(0), valueList(j))
                            Dim targetField As String = pathArray(j)
                            Dim targetPath As String = targetField
                            If Not targetField.StartsWith("$") AndAlso Not targetField.StartsWith("[") Then targetPath = "$." & targetField
                            Dim targetToken = itemObj.SelectToken(targetPath)
                            If targetToken IsNot Nothing Then
                                Dim tokenToSet = ParseValueToJToken(val, forceString)
                                If modifyMode > 0 Then tokenToSet = ApplyModifyModeInternal(tokenToSet, targetToken, val, modifyMode)
                                ' Unlike the unfiltered branch, the parsed token is attached
                                ' directly without a clone; it is freshly built for each write.
                                targetToken.Replace(tokenToSet)
                            ElseIf createIfMissing Then
                                ' A missing target is created inside this element only, and only
                                ' when createIfMissing is True.
                                CreatePathAndSetValueInternal(itemObj, targetPath, val, forceString)
                            End If
                        Next
                        modifiedCount += 1
                        ' firstOnly defaults to True, so by default only the first element that
                        ' passes the filter is modified.
                        If firstOnly Then Exit For
                    Next
                End If
                Return Me
            Catch ex As Exception
                Throw New ArgumentException("批量设置值失败: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' 将值按顺序写入路径通配匹配到的各个节点。
        ''' </summary>
        ''' <param name="pathPattern">路径表达式，如 "[*].name"</param>
        ''' <param name="values">值集合，按位置对应匹配节点</param>
        ''' <param name="strictMatch">True=匹配节点数必须与值数量一致</param>
        ''' <param name="modifyMode">0=直接赋值，1=追加到前，2=追加到后，3=从首个值起按序号递增写入</param>
        ''' <returns>返回自身，支持链式调用</returns>
        Public Function SetValuesToMatches(pathPattern As String, values As Object, Optional strictMatch As Boolean = False, Optional modifyMode As Integer = 0) As IJsonArray Implements IJsonArray.SetValuesToMatches
            Try
                ' Uses NormalizePath, so "[*].name" is kept and "name" becomes "$.name".
                Dim normalized As String = NormalizePath(pathPattern)
                Dim matchList As List(Of JToken) = _jarr.SelectTokens(normalized).ToList()
                ' Unlike SetValuesByPaths, a path with no match throws instead of creating
                ' anything.
                If matchList.Count = 0 Then Throw New ArgumentException("路径未匹配到任何节点: " & pathPattern)
                Dim valueList As List(Of String) = ConvertValuesToList(values)
                If valueList.Count = 0 Then Throw New ArgumentException("值集合不能为空")
                ' strictMatch requires exactly one value per matched node.
                If strictMatch AndAlso valueList.Count <> matchList.Count Then
                    Throw New ArgumentException(String.Format("匹配节点数({0})与值数量({1})不一致", matchList.Count, valueList.Count))
                End If
                Dim useSerialCounter As Boolean = (modifyMode = 3)
                Dim serialCounter As Double = 0
                ' The counter starts from the first value. Non-numeric text leaves it at 0, so the
                ' counter runs 0, 1, 2, and so on.
                If useSerialCounter Then Double.TryParse(If(valueList.Count > 0, valueList(0), ""), serialCounter)
                ' Only min(matches, values) nodes are written. For example, 5 matches and 3 values
                ' write nodes 0–2, and a single value touches only the first match, even in
                ' counter mode.
                Dim setCount As Integer = Math.Min(matchList.Count, valueList.Count)
                For i As Integer = 0 To setCount - 1
                    Dim token As JToken = matchList(i)
                    Dim tokenToSet As JToken
                    If useSerialCounter Then
                        tokenToSet = ParseValueToJToken(serialCounter.ToString(), False)
                        serialCounter += 1
                    Else
                        tokenToSet = ParseValueToJToken(valueList(i), False)
                        ' Values are parsed without forceString. Modes 1–3 then merge with the old
                        ' node.
                        If modifyMode <> 0 Then tokenToSet = ApplyModifyModeInternal(tokenToSet, token, valueList(i), modifyMode)
                    End If
                    token.Replace(tokenToSet)
                Next
                Return Me
            Catch ex As Exception
                Throw New ArgumentException("通配设值失败: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' 设置单个路径的值。
        ''' </summary>
        ''' <param name="path">路径，支持多层创建（如 [0].addresses[0].city）</param>
        ''' <param name="value">值</param>
        ''' <param name="createIfMissing">是否自动创建不存在的路径，默认为 True</param>
        ''' <param name="forceString">是否强制所有值为字符串类型，默认为 True</param>
        ''' <param name="modifyMode">
        ''' 修改模式：
        ''' - 0=直接赋值（默认）：用新值替换旧值
        ''' - 1=追加到前：新值 + 旧值
        ''' - 2=追加到后：旧值 + 新值
        ''' </param>
        ''' <returns>返回自身，支持链式调用</returns>
        Public Function SetValueByPath(path As String, value As String,
                                       Optional createIfMissing As Boolean = True,
                                       Optional forceString As Boolean = True,
                                       Optional modifyMode As Integer = 0) As IJsonArray Implements IJsonArray.SetValueByPath
            Try
                Dim normalized As String = path
                ' This normalization differs from NormalizePath: a leading "[" gets "$" in front,
                ' so "[0].x" becomes "$[0].x". Other text gets "$.".
                If Not path.StartsWith("$") Then
                    If path.StartsWith("[") Then
                        normalized = "$" & path
                    Else
                        normalized = "$." & path
                    End If
                End If

                Dim existingTokens As IEnumerable(Of JToken) = _jarr.SelectTokens(normalized)
                Dim tokenList As List(Of JToken) = existingTokens.ToList()
                If tokenList.Count > 0 Then
                    For Each token As JToken In tokenList
                        Dim newToken = ParseValueToJToken(value, forceString)
                        ' Uses ApplyModifyMode, which knows only modes 0–2. Any other mode,
                        ' including 3, writes the parsed value unchanged.
                        newToken = ApplyModifyMode(newToken, token, value, modifyMode)
                        token.Replace(newToken.DeepClone())
                    Next
                Else
                    If createIfMissing Then
                        ' Creation starts at the array itself, so the path should begin with an
                        ' index or [*]. For example, "[5].name" on a 3-element array first pads
                        ' positions 3 and 4 with empty objects.
                        CreatePathAndSetValue(_jarr, normalized, value, forceString)
                    Else
                        ' With createIfMissing False, a path that matches nothing throws. This
                        ' message is then wrapped again by the Catch.
                        Throw New ArgumentException("路径不存在: " & path)
                    End If
                End If
                Return Me
            Catch ex As Exception
                Throw New ArgumentException("设置值失败: " & ex.Message)
            End Try
        End Function

        ' 
        ' 根据路径删除值
        ' 
        ''' <summary>
        ''' 根据路径删除一个或多个节点。
        ''' </summary>
        ''' <param name="paths">路径列表，支持逗号、|分隔。如 "[0].name|[1].addresses[0]"</param>
        ''' <returns>返回自身，支持链式调用</returns>
        Public Function DeleteValueByPath(paths As String) As IJsonArray Implements IJsonArray.DeleteValueByPath
            Try
                ' Each path is handled in turn, so a later path sees the array after earlier
                ' deletions.
                Dim pathArray As String() = ParseFieldList(paths)
                For Each path As String In pathArray
                    Dim p As String = path
                    ' Uses the same normalization as SetValueByPath, so "[0].name" becomes
                    ' "$[0].name".
                    If Not path.StartsWith("$") Then
                        If path.StartsWith("[") Then
                            p = "$" & path
                        Else
                            p = "$." & path
                        End If
                    End If

                    Dim tokensToDelete As IEnumerable(Of JToken) = _jarr.SelectTokens(p)
                    Dim parents As New List(Of JToken)()
                    ' For a value held by a property, the whole property is removed, so the key
                    ' disappears. An array element is removed itself. For example, "[0].name"
                    ' drops the name key, and "[1].addresses[0]" drops the first address.
                    For Each token As JToken In tokensToDelete
                        If token.Parent Is Nothing Then Continue For
                        If TypeOf token.Parent Is JProperty Then
                            parents.Add(DirectCast(token.Parent, JToken))
                        Else
                            parents.Add(token)
                        End If
                    Next
                    ' All targets are collected before any removal, so the selection is not
                    ' changed while it is being enumerated. Distinct keeps one entry per node, and
                    ' the removals then run in reverse match order.
                    Dim uniqueParents = parents.Distinct().ToList()
                    uniqueParents.Reverse()

                    For Each item As JToken In uniqueParents
                        ' Tokens without a parent are not removed.
                        If item.Parent IsNot Nothing Then
                            item.Remove()
                        End If
                    Next
                Next
                Return Me
            Catch ex As Exception
                Throw New ArgumentException("删除失败: " & ex.Message)
            End Try
        End Function

        ' 
        ' 检查路径是否存在
        ''' <summary>
        ''' 检查 JSON 数组中是否存在指定路径（支持数组索引、属性访问）。
        ''' 示例：ExistsPath("$[0].name") → True
        ''' </summary>
        ''' <param name="path">JSONPath 表达式</param>
        ''' <returns>路径存在返回 True，否则返回 False</returns>
        Public Function ExistsPath(path As String) As Boolean Implements IJsonArray.ExistsPath
            Try
                ' Uses the same normalization as SetValueByPath. Any match, even JSON null, counts
                ' as existing, and a path that cannot be parsed returns False.
                Dim checkPath As String = path
                If Not path.StartsWith("$") Then
                    If path.StartsWith("[") Then
                        checkPath = "$" & path
                    Else
                        checkPath = "$." & path
                    End If
                End If
                Dim tokens As IEnumerable(Of JToken) = _jarr.SelectTokens(checkPath)
                Return tokens.Any()
            Catch
                Return False
            End Try
        End Function

        ' 
        ' 批量添加序号字段
        ''' <summary>
        ''' 为每个元素添加序号字段
        ''' </summary>
        ''' <param name="fieldName">序号字段名，默认为"seq"</param>
        ''' <param name="startValue">起始值，默认为1</param>
        ''' <param name="step2">步长，默认为1</param>
        ''' <param name="overwrite">是否覆盖已存在的字段，默认false</param>
        ''' <param name="forceString">是否强制转为字符串，默认为True</param>
        ''' <returns>链式调用</returns>
        Public Function AddSequenceField(Optional fieldName As String = "seq",
                                        Optional startValue As Integer = 1,
                                        Optional step2 As Integer = 1,
                                        Optional overwrite As Boolean = False,
                                        Optional forceString As Boolean = True) As JsonArray Implements IJsonArray.AddSequenceField
            Try
                ' Walks every position, so skipped elements still use up sequence numbers.
                For index As Integer = 0 To _jarr.Count - 1
                    Dim jobj = TryCast(_jarr(index), JObject)
                    If jobj Is Nothing Then Continue For

                    ' 检查字段是否已存在
                    If jobj.ContainsKey(fieldName) AndAlso Not overwrite Then Continue For

                    ' 计算序号值
                    Dim seqValue As Integer = startValue + (index * step2)

                    ' 添加序号字段
                    If forceString Then
                        ' forceString stores "1" as text; otherwise the Integer 1 is stored.
                        jobj(fieldName) = New JValue(seqValue.ToString())
                    Else
                        jobj(fieldName) = New JValue(seqValue)
                    End If
                Next
                Return Me

            Catch ex As Exception
                Throw New ArgumentException($"添加序号字段失败: {ex.Message}")
            End Try
        End Function

        ' ==================== 私有辅助方法 ====================
        ''' 根据修改模式修改值
        Private Function ApplyModifyModeInternal(newToken As JToken, oldToken As JToken, rawValue As String, mode As Integer) As JToken
            ' Mode 0, or no old node, returns the new token unchanged.
            If mode = 0 OrElse oldToken Is Nothing Then Return newToken

            If mode = 1 OrElse mode = 2 Then
                ' Modes 1 and 2 work on text: old strings are used raw and other old values as
                ' compact JSON. The new part is the string value or rawValue. For example, old
                ' "abc" with new "X" gives "Xabc" in mode 1 and "abcX" in mode 2, and old 5 with
                ' "px" in mode 2 gives "5px". The result is always a string.
                Dim oldStr As String = If(oldToken.Type = JTokenType.String,
                                          oldToken.Value(Of String)(),
                                          oldToken.ToString(Formatting.None))
                Dim newStr As String = rawValue
                If newToken.Type = JTokenType.String Then
                    newStr = newToken.Value(Of String)()
                End If

                If mode = 1 Then
                    Return New JValue(newStr & oldStr)  ' 追加到前
                Else
                    Return New JValue(oldStr & newStr)  ' 追加到后
                End If
            End If

            If mode = 3 Then
                Dim oldNum As Double, newNum As Double
                ' Mode 3 adds when both sides parse as numbers, for example old 10 with "5" gives
                ' 15 as a Double. Otherwise it appends text, for example "A" with "5" gives "A5".
                If Double.TryParse(oldToken.ToString(), oldNum) AndAlso Double.TryParse(rawValue, newNum) Then
                    Return New JValue(oldNum + newNum)
                End If
                Dim oldStr = If(oldToken.Type = JTokenType.String,
                                oldToken.Value(Of String)(),
                                oldToken.ToString(Formatting.None))
                Return New JValue(oldStr & rawValue)
            End If

            ' Unknown modes fall back to the new token.
            Return newToken
        End Function

        ''' 创建路径并设置值（支持顺序创建）
        Private Sub CreatePathAndSetValueInternal(root As JObject, path As String, value As String, forceString As Boolean)
            ' Strips leading "$" and "." and splits on ".". For example, "$.a.b[1].c" gives
            ' ["a","b[1]","c"].
            Dim cleanPath As String = path.TrimStart("$"c).TrimStart("."c)
            Dim pathParts As String() = cleanPath.Split(New Char() {"."c})

            Dim current As JObject = root
            For i As Integer = 0 To pathParts.Length - 2
                Dim part As String = pathParts(i)
                ' Only a name[index] segment such as "b[1]" is treated as an array step. Other
                ' bracket forms, such as "a[0][1]", do not fit the pattern and are used as a
                ' literal property name.
                Dim arrayMatch = Regex.Match(part, "^(\w+)\[(\d+)\]$")
                If arrayMatch.Success Then
                    ' 数组元素：确保数组存在并定位到索引
                    Dim arrayName As String = arrayMatch.Groups(1).Value
                    Dim idx As Integer = CInt(arrayMatch.Groups(2).Value)
                    Dim arr As JArray = GetOrCreateArrayInternal(current, arrayName)
                    ' 确保数组长度，不足则追加空 JObject
                    While arr.Count <= idx
                        arr.Add(New JObject())
                    End While
                    ' The element at the index must be an object. An existing scalar there makes
                    ' the cast throw.
                    current = DirectCast(arr(idx), JObject)
                Else
                    ' Walks into, or creates, a child object. A non-object value already there is
                    ' replaced by an empty object.
                    current = GetOrCreatePropertyInternal(current, part)
                End If
            Next
            ' 最后一层：设置属性值
            Dim lastPart As String = pathParts(pathParts.Length - 1)
            Dim lastIdx As Match = Regex.Match(lastPart, "^(\w+)\[(\d+)\]$")
            If lastIdx.Success Then
                Dim arrName As String = lastIdx.Groups(1).Value
                Dim idx As Integer = CInt(lastIdx.Groups(2).Value)
                Dim arr As JArray = GetOrCreateArrayInternal(current, arrName)
                ' For the last segment, the array is padded with Nothing entries up to the index,
                ' and the value is then placed there.
                While arr.Count <= idx
                    arr.Add(Nothing)
                End While
                arr(idx) = ParseValueToJToken(value, forceString)
            Else
                ' Assigning by key adds the property or replaces the existing one.
                current(lastPart) = ParseValueToJToken(value, forceString)
            End If
        End Sub



        ' ==================== 私有：解析字段/路径列表 ====================
        Private Function ParseFieldListInternal(fields As String) As String()
            ' 支持逗号、分号、竖线等任意分隔符
            If String.IsNullOrWhiteSpace(fields) Then Return New String() {}

            ' Same splitting rules as ParseFieldList: |, ",", ";", ， and ；, with entries trimmed
            ' and empty ones dropped.
            Dim chars() As Char = {"|"c, ","c, ";"c, "，"c, "；"c}
            Dim result = fields.Split(chars, StringSplitOptions.RemoveEmptyEntries) _
                           .Select(Function(f) f.Trim()) _
                           .Where(Function(f) Not String.IsNullOrEmpty(f)) _
                           .ToArray()
            Return result
        End Function


        ''' 根据修改模式修改值（0=直接赋值 1=追加到前 2=追加到后）
        Private Function ApplyModifyMode(newToken As JToken, oldToken As JToken, rawValue As String, mode As Integer) As JToken
            ' Handles modes 0–2 only. Any other mode returns the new token, so SetValueByPath
            ' writes plainly for mode 3.
            If mode = 0 OrElse oldToken Is Nothing Then Return newToken

            If mode = 1 OrElse mode = 2 Then
                Dim oldStr As String = If(oldToken.Type = JTokenType.String,
                                          oldToken.Value(Of String)(),
                                          oldToken.ToString(Formatting.None))
                Dim newStr As String = rawValue
                If newToken.Type = JTokenType.String Then
                    newStr = newToken.Value(Of String)()
                End If

                If mode = 1 Then
                    Return New JValue(newStr & oldStr)  ' 追加到前
                Else
                    Return New JValue(oldStr & newStr)  ' 追加到后
                End If
            End If

            Return newToken
        End Function


        ' ==================== 私有辅助方法 ====================
        Private Function ParseFieldList(fields As String) As String()
            ' 支持逗号、分号、竖线等任意分隔符
            If String.IsNullOrWhiteSpace(fields) Then Return New String() {}

            ' For example, "name, ;age" gives ["name","age"], because empty and blank entries are
            ' dropped after trimming.
            Dim chars() As Char = {"|"c, ","c, ";"c, "，"c, "；"c}
            Dim result = fields.Split(chars, StringSplitOptions.RemoveEmptyEntries) _
                           .Select(Function(f) f.Trim()) _
                           .Where(Function(f) Not String.IsNullOrEmpty(f)) _
                           .ToArray()
            Return result
        End Function

        Private Sub CreatePathAndSetValue(root As JToken, path As String, value As String, Optional forceString As Boolean = True)
            ' Strips leading "$" and ".", so "$[0].a" becomes "[0].a" and "$.name" becomes "name".
            ' A path that reduces to nothing is ignored.
            Dim cleanPath As String = path.TrimStart("$"c).TrimStart("."c)
            If String.IsNullOrEmpty(cleanPath) Then Return

            ' 检测路径开头是否为 [x]

            If cleanPath.StartsWith("[") Then
                ' Only a leading [*] or [number] is handled here. Other bracket content, and paths
                ' with no leading bracket, are passed as a whole to CreatePathOnToken on root.
                Dim closeIdx As Integer = cleanPath.IndexOf("]"c)
                If closeIdx > 0 Then
                    Dim content As String = cleanPath.Substring(1, closeIdx - 1)

                    ' [*] needs an array root and applies the rest of the path to each child. With
                    ' no rest, each child is replaced by the value itself.
                    If content = "*" Then
                        ' [*] → 作用于 root 所有子节点
                        Dim arr As JArray = TryCast(root, JArray)
                        If arr Is Nothing Then Throw New ArgumentException("路径以 [*] 开头但根不是数组")

                        ' 剥 [*]，剩余子路径
                        Dim rest As String = ExtractRemainingPath(cleanPath, closeIdx)
                        For Each child As JToken In arr
                            ' 空 rest → 替换子节点；有 rest → 在子节点上创建路径
                            If String.IsNullOrEmpty(rest) Then
                                child.Replace(ParseValueToJToken(value, forceString))
                            Else
                                CreatePathOnToken(child, rest, value, forceString)
                            End If
                        Next
                        Return
                    Else
                        Dim idx As Integer
                        ' A numeric index pads the root array with empty objects. For example,
                        ' "[5].name" on 3 elements adds two objects and then a sixth element that
                        ' receives name.
                        If Integer.TryParse(content, idx) Then
                            Dim arr As JArray = TryCast(root, JArray)
                            If arr IsNot Nothing Then
                                While arr.Count <= idx
                                    arr.Add(New JObject())
                                End While
                                Dim target As JToken = arr(idx)
                                Dim rest As String = ExtractRemainingPath(cleanPath, closeIdx)
                                If String.IsNullOrEmpty(rest) Then
                                    ' With no remaining path, the element at idx is replaced
                                    ' outright by the value.
                                    arr(idx) = ParseValueToJToken(value, forceString)
                                Else
                                    CreatePathOnToken(target, rest, value, forceString)
                                End If
                                Return
                            Else
                                ' A numeric leading index on a non-array root throws.
                                Throw New ArgumentException("路径以数组索引开头但根不是数组")
                            End If
                        End If

                    End If
                End If
            End If

            ' 常规路径（不含开头 [x]）
            CreatePathOnToken(root, cleanPath, value, forceString)
        End Sub

        '
        ' 辅助方法：从 cleanPath 中剥掉 [x] 或 [*] 部分，返回剩余子路径
        ' 例如 ExtractRemainingPath("[*].name", 2) → "name"
        '      ExtractRemainingPath("[0].addr.city", 2) → "addr.city"
        '      ExtractRemainingPath("[*]", 2) → ""
        '
        Private Function ExtractRemainingPath(cleanPath As String, closeIdx As Integer) As String
            If closeIdx + 1 < cleanPath.Length AndAlso cleanPath(closeIdx + 1) = "."c Then
                Return cleanPath.Substring(closeIdx + 2)
            ElseIf closeIdx + 1 = cleanPath.Length Then
                Return ""
            Else
                ' A leading index followed directly by text, with no dot, keeps the text. For
                ' example, "[0]name" gives "name".
                Return cleanPath.Substring(closeIdx + 1)
            End If
        End Function


        '
        ' 在给定 Token 上创建路径（如 name.books[0] 的情况）

        Private Sub CreatePathOnToken(current As JToken, cleanPath As String, value As String, forceString As Boolean)

            ' An empty path writes nothing.
            If String.IsNullOrEmpty(cleanPath) Then Return
            ' 父节点为属性且当前值不是对象时，用只含首段字段的新对象替换该属性值
            If current.Parent IsNot Nothing AndAlso TypeOf current.Parent Is JProperty Then
                Dim prop As JProperty = DirectCast(current.Parent, JProperty)
                If current.Type <> JTokenType.Object Then
                    Dim parentObj As New JObject()
                    parentObj(cleanPath.Split("."c)(0)) = ParseValueToJToken(value, forceString)
                    prop.Value = parentObj
                    Return
                End If
            End If

            ' 获取现有 JObject 或创建新的
            Dim current_obj As JObject = TryCast(current, JObject)
            ' Any other non-object, such as an array element holding a scalar, is replaced by an
            ' empty object before the path is walked.
            If current_obj Is Nothing Then
                current_obj = New JObject()
                current.Replace(current_obj)
            End If

            Dim pathParts As String() = cleanPath.Split("."c)
            Dim currentObj As JObject = current_obj

            For i As Integer = 0 To pathParts.Length - 2
                Dim part As String = pathParts(i)
                ' Uses the same name[index] rule as CreatePathAndSetValueInternal. Other segments
                ' are property names.
                Dim arrayMatch As Match = Regex.Match(part, "^(\w+)\[(\d+)\]$")
                If arrayMatch.Success Then
                    Dim arrayName As String = arrayMatch.Groups(1).Value
                    Dim index As Integer = CInt(arrayMatch.Groups(2).Value)
                    Dim arrayToken As JArray = GetOrCreateArray(currentObj, arrayName)
                    While arrayToken.Count <= index
                        arrayToken.Add(New JObject())
                    End While
                    ' The indexed element must be an object, or this cast throws.
                    currentObj = DirectCast(arrayToken(index), JObject)
                Else
                    currentObj = GetOrCreateProperty(currentObj, part)
                End If
            Next

            Dim lastPart As String = pathParts(pathParts.Length - 1)
            Dim lastMatch As Match = Regex.Match(lastPart, "^(\w+)\[(\d+)\]$")
            If lastMatch.Success Then
                Dim arrayName As String = lastMatch.Groups(1).Value
                Dim index As Integer = CInt(lastMatch.Groups(2).Value)
                Dim arrayToken As JArray = GetOrCreateArray(currentObj, arrayName)
                While arrayToken.Count <= index
                    ' Pads with Nothing until the index exists, then assigns the value there.
                    arrayToken.Add(Nothing)
                End While
                arrayToken(index) = ParseValueToJToken(value, forceString)
            Else
                currentObj(lastPart) = ParseValueToJToken(value, forceString)
            End If
        End Sub

        ''' <summary>
        ''' Returns an existing child object. Anything else under that name, such as 1, an array or
        ''' null, is overwritten by a new empty object. For example, {"a":1} with the path "a.b"
        ''' ends as {"a":{"b":…}}.
        ''' </summary>
        Private Function GetOrCreatePropertyInternal(parent As JObject, name As String) As JObject
            Dim existing As JToken = parent(name)
            If existing IsNot Nothing AndAlso TypeOf existing Is JObject Then Return DirectCast(existing, JObject)
            Dim newObj As New JObject()
            parent(name) = newObj
            Return newObj
        End Function

        ''' <summary>
        ''' Returns an existing child array. A non-array value under the name is replaced by a new
        ''' empty array.
        ''' </summary>
        Private Function GetOrCreateArrayInternal(parent As JObject, name As String) As JArray
            Dim existing As JToken = parent(name)
            If existing IsNot Nothing AndAlso TypeOf existing Is JArray Then Return DirectCast(existing, JArray)
            Dim newArr As New JArray()
            parent(name) = newArr
            Return newArr
        End Function

        ''' <summary>
        ''' Same rule as GetOrCreatePropertyInternal, used by CreatePathOnToken.
        ''' </summary>
        Private Function GetOrCreateProperty(parent As JObject, name As String) As JObject
            Dim existing As JToken = parent(name)
            If existing IsNot Nothing AndAlso TypeOf existing Is JObject Then Return DirectCast(existing, JObject)
            Dim newObj As New JObject()
            parent(name) = newObj
            Return newObj
        End Function

        ''' <summary>
        ''' Same rule as GetOrCreateArrayInternal, used by CreatePathOnToken.
        ''' </summary>
        Private Function GetOrCreateArray(parent As JObject, name As String) As JArray
            Dim existing As JToken = parent(name)
            If existing IsNot Nothing AndAlso TypeOf existing Is JArray Then Return DirectCast(existing, JArray)
            Dim newArr As New JArray()
            parent(name) = newArr
            Return newArr
        End Function


        ''' <summary>
        ''' Checks run in this order: empty gives ""; text wrapped in braces or brackets is parsed
        ''' as JSON even with forceString; forceString then keeps the text; surrounding quotes are
        ''' stripped; true/false/null are matched ignoring case; then integer, then Double;
        ''' otherwise text. For example, "42" gives Integer, "3000000000" gives Long, "1.5" gives
        ''' Double, and "{bad" stays text.
        ''' </summary>
        Private Function ParseValueToJToken(value As String, Optional forceString As Boolean = True) As JToken
            If String.IsNullOrEmpty(value) Then Return New JValue("")
            Try
                If (value.StartsWith("{") AndAlso value.EndsWith("}")) OrElse (value.StartsWith("[") AndAlso value.EndsWith("]")) Then
                    Return JToken.Parse(value)
                End If
                If forceString Then Return New JValue(value)
                ' Trim removes every leading and trailing double-quote character, not just one
                ' pair.
                If value.StartsWith("""") AndAlso value.EndsWith("""") Then Return JValue.CreateString(value.Trim(""""c))
                If value.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return New JValue(True)
                If value.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return New JValue(False)
                If value.Equals("null", StringComparison.OrdinalIgnoreCase) Then Return JValue.CreateNull()
                Dim longVal As Long
                If Long.TryParse(value, longVal) Then
                    ' Whole numbers that fit in 32 bits become Integer tokens; larger ones stay
                    ' Long.
                    If longVal >= Int32.MinValue AndAlso longVal <= Int32.MaxValue Then
                        Return New JValue(CInt(longVal))
                    Else
                        Return New JValue(longVal)
                    End If
                End If
                Dim numValue As Double
                If Double.TryParse(value, numValue) Then Return New JValue(numValue)
                Return New JValue(value)
            Catch
                ' Text that looks like JSON but fails to parse, such as "{a:}", comes back as a
                ' plain string.
                Return New JValue(value)
            End Try
        End Function


        ''' <summary>
        ''' Converts the many accepted input shapes into one list of strings. Nothing gives an empty
        ''' list, and items that are Nothing inside a list or array become "".
        ''' </summary>
        Private Function ConvertValuesToList(values As Object) As List(Of String)
            Dim resultList As New List(Of String)()
            If values Is Nothing Then Return resultList
            If TypeOf values Is ListCOM.ListCOM Then
                Dim col As ListCOM.ListCOM = DirectCast(values, ListCOM.ListCOM)
                For i = 0 To col.Count - 1 : resultList.Add(If(col.Item(i)?.ToString(), "")) : Next
                Return resultList
            End If
            If values.GetType().IsArray Then
                Dim arr As System.Array = DirectCast(values, System.Array)
                ' For Each walks every element of an array of any rank, so a 2-D array is
                ' flattened into one list.
                For Each element As Object In arr : resultList.Add(If(element?.ToString(), "")) : Next
                Return resultList
            End If
            If TypeOf values Is String Then
                Dim strVal As String = DirectCast(values, String)
                If String.IsNullOrEmpty(strVal) Then Return resultList
                ' Text in square brackets is first tried as a JSON array, and each item's ToString
                ' is taken (strings raw). If parsing fails, the separator rules below are used.
                If strVal.StartsWith("[") AndAlso strVal.EndsWith("]") Then
                    Try
                        Dim jarr As JArray = JArray.Parse(strVal)
                        For Each item As JToken In jarr : resultList.Add(If(item?.ToString(), "")) : Next
                        Return resultList
                    Catch
                    End Try
                End If
                ' "|" wins over ",". For example, "a|b,c" gives ["a","b,c"], and "a, b" gives
                ' ["a","b"] after trimming.
                If strVal.Contains("|") Then resultList.AddRange(strVal.Split("|"c).Select(Function(s) s.Trim())) : Return resultList
                If strVal.Contains(",") Then resultList.AddRange(strVal.Split(","c).Select(Function(s) s.Trim())) : Return resultList
                resultList.Add(strVal) : Return resultList
            End If
            If TypeOf values Is IEnumerable(Of Object) Then
                For Each item As Object In DirectCast(values, IEnumerable(Of Object))
                    resultList.Add(If(item?.ToString(), "")) : Next : Return resultList
            End If
            ' Any other object, such as the Integer 5, becomes a one-entry list ["5"].
            resultList.Add(values.ToString())
            Return resultList
        End Function


        Private Function ConvertToIndexList(indexObj As Object) As List(Of Integer)
            Dim result As New List(Of Integer)()
            If indexObj Is Nothing Then Return result
            ' Numeric scalars go through Convert.ToInt32, which rounds half to even, so 2.5 gives
            ' 2.
            If TypeOf indexObj Is Integer OrElse TypeOf indexObj Is Short OrElse TypeOf indexObj Is Long OrElse TypeOf indexObj Is Decimal OrElse TypeOf indexObj Is Double Then
                result.Add(Convert.ToInt32(indexObj))
                Return result
            End If
            If TypeOf indexObj Is ListCOM.ListCOM Then
                Dim col As ListCOM.ListCOM = DirectCast(indexObj, ListCOM.ListCOM)
                For i = 0 To col.Count - 1 : result.Add(Convert.ToInt32(col(i))) : Next : Return result
            End If
            If indexObj.GetType().IsArray Then
                Dim arr As System.Array = DirectCast(indexObj, System.Array)
                For Each value As Object In arr : result.Add(Convert.ToInt32(value)) : Next : Return result
            End If
            If TypeOf indexObj Is String Then
                Dim strVal As String = DirectCast(indexObj, String)
                If Not String.IsNullOrEmpty(strVal) Then
                    ' Strings are split on commas only. Text such as "1|2" fails in
                    ' Convert.ToInt32, and CopyItems reports that as its own ArgumentException.
                    Dim parts As String() = strVal.Split(","c)
                    For Each part As String In parts : result.Add(Convert.ToInt32(part.Trim())) : Next
                End If
                Return result
            End If
            If TypeOf indexObj Is IEnumerable Then
                For Each item As Object In DirectCast(indexObj, IEnumerable)
                    result.Add(Convert.ToInt32(item)) : Next : Return result
            End If
            result.Add(Convert.ToInt32(indexObj))
            Return result
        End Function

        Private Function EvaluateFilter(valueToken As JToken, filterValue As String, filterType As Integer, comparisonType As Integer) As Boolean
            ' JSON null or undefined matches only filterType 0 with the text "null", in any case.
            ' Every other type rejects it.
            If valueToken.Type = JTokenType.Null OrElse valueToken.Type = JTokenType.Undefined Then
                Return (filterType = 0 AndAlso filterValue.ToLowerInvariant() = "null")
            End If

            ' Strings compare by raw text, and objects or arrays by their indented JSON.
            Dim valueStr As String = valueToken.ToString()

            Dim valueNum As Double, filterNum As Double
            Dim valueIsNum = Double.TryParse(valueStr, valueNum)
            Dim filterIsNum = Double.TryParse(filterValue, filterNum)
            ' Numeric comparison is used only when both sides parse as numbers. For example, "10"
            ' vs "9" with type 4 is True numerically, while an ordinal text comparison would put
            ' "10" first.
            Dim isNumeric As Boolean = valueIsNum AndAlso filterIsNum

            Select Case filterType
                Case 0 '"等于"
                    ' Double.Epsilon is the smallest positive double, so this amounts to exact
                    ' numeric equality. "1.0" equals "1" here.
                    If isNumeric Then Return Math.Abs(valueNum - filterNum) < Double.Epsilon
                    Return StringCompare(valueStr, filterValue, comparisonType) = 0

                Case 1 '"不等于"
                    If isNumeric Then Return Math.Abs(valueNum - filterNum) > Double.Epsilon
                    Return StringCompare(valueStr, filterValue, comparisonType) <> 0

                Case 2 '"包含"
                    ' Containment is always textual, even for numbers. For example, 123 contains
                    ' "2".
                    Return StringIndexOf(valueStr, filterValue, comparisonType) >= 0

                Case 3 ' "不包含"
                    Return StringIndexOf(valueStr, filterValue, comparisonType) < 0

                Case 4 '"大于"
                    If isNumeric Then Return valueNum > filterNum
                    Return StringCompare(valueStr, filterValue, comparisonType) > 0

                Case 5 '"小于"
                    If isNumeric Then Return valueNum < filterNum
                    Return StringCompare(valueStr, filterValue, comparisonType) < 0

                Case 6 '"大于等于"
                    If isNumeric Then Return valueNum >= filterNum
                    Return StringCompare(valueStr, filterValue, comparisonType) >= 0

                Case 7 '"小于等于"
                    If isNumeric Then Return valueNum <= filterNum
                    Return StringCompare(valueStr, filterValue, comparisonType) <= 0

                Case 8 '"开头匹配"
                    Return StringStartsWith(valueStr, filterValue, comparisonType)

                Case 9 ' "结尾匹配"
                    Return StringEndsWith(valueStr, filterValue, comparisonType)

                Case 10  ' "正则匹配"
                    Try
                        ' Codes 1 and 3 both mean "ignore case" for the regex. An invalid pattern
                        ' gives False instead of an exception.
                        Dim options As RegexOptions = If(comparisonType = 1 OrElse comparisonType = 3,
                                                     RegexOptions.IgnoreCase,
                                                     RegexOptions.None)
                        Return Regex.IsMatch(valueStr, filterValue, options)
                    Catch
                        Return False
                    End Try

                Case Else
                    ' Unknown codes fall back to text equality, without the numeric path. For
                    ' example, code 99 with "1.0" vs "1" is not equal.
                    Return StringCompare(valueStr, filterValue, comparisonType) = 0
            End Select
        End Function

        ' ==================== 私有辅助函数：字符串操作（考虑大小写敏感选项） ====================
        Private Function StringCompare(s1 As String, s2 As String, comparisonType As Integer) As Integer
            ' Shared case codes: 0 = ordinal, 1 = ordinal ignoring case, 2 = current culture, 3 =
            ' current culture ignoring case. Other codes behave like 0.
            Select Case comparisonType
                Case 1 ' 不区分大小写
                    Return String.Compare(s1, s2, StringComparison.OrdinalIgnoreCase)
                Case 2 ' 使用当前文化（区分大小写）
                    Return String.Compare(s1, s2, StringComparison.CurrentCulture)
                Case 3 ' 使用当前文化（不区分大小写）
                    Return String.Compare(s1, s2, StringComparison.CurrentCultureIgnoreCase)
                Case Else ' 0=区分大小写（默认）
                    Return String.CompareOrdinal(s1, s2)
            End Select
        End Function

        ''' <summary>
        ''' Same case codes as StringCompare, applied to IndexOf.
        ''' </summary>
        Private Function StringIndexOf(s1 As String, s2 As String, comparisonType As Integer) As Integer
            Select Case comparisonType
                Case 1 ' 不区分大小写
                    Return s1.IndexOf(s2, StringComparison.OrdinalIgnoreCase)
                Case 2 ' 使用当前文化（区分大小写）
                    Return s1.IndexOf(s2, StringComparison.CurrentCulture)
                Case 3 ' 使用当前文化（不区分大小写）
                    Return s1.IndexOf(s2, StringComparison.CurrentCultureIgnoreCase)
                Case Else ' 0=区分大小写（默认）
                    Return s1.IndexOf(s2, StringComparison.Ordinal)
            End Select
        End Function

        ''' <summary>
        ''' Same case codes as StringCompare, applied to StartsWith.
        ''' </summary>
        Private Function StringStartsWith(s1 As String, s2 As String, comparisonType As Integer) As Boolean
            Select Case comparisonType
                Case 1 '不区分大小写
                    Return s1.StartsWith(s2, StringComparison.OrdinalIgnoreCase)
                Case 2 '使用当前文化（区分大小写）
                    Return s1.StartsWith(s2, StringComparison.CurrentCulture)
                Case 3 '使用当前文化（不区分大小写）
                    Return s1.StartsWith(s2, StringComparison.CurrentCultureIgnoreCase)
                Case Else ' 0=区分大小写（默认）
                    Return s1.StartsWith(s2, StringComparison.Ordinal)
            End Select
        End Function

        ''' <summary>
        ''' Same case codes as StringCompare, applied to EndsWith.
        ''' </summary>
        Private Function StringEndsWith(s1 As String, s2 As String, comparisonType As Integer) As Boolean
            Select Case comparisonType
                Case 1 ' 不区分大小写
                    Return s1.EndsWith(s2, StringComparison.OrdinalIgnoreCase)
                Case 2 '使用当前文化（区分大小写）
                    Return s1.EndsWith(s2, StringComparison.CurrentCulture)
                Case 3 '使用当前文化（不区分大小写）
                    Return s1.EndsWith(s2, StringComparison.CurrentCultureIgnoreCase)
                Case Else '0=区分大小写（默认）
                    Return s1.EndsWith(s2, StringComparison.Ordinal)
            End Select
        End Function


        ' ==================== 私有辅助方法：类型转换 ====================
        ' 将 JToken 转换为 COM 可用的类型
        Private Function ConvertJTokenToCom(token As JToken) As Object
            ' Objects and arrays become wrappers over the live node, not copies. Integers and
            ' floats both come back as Double, so 7 returns 7.0. Other token kinds, such as dates,
            ' come back as text.
            Select Case token.Type
                Case JTokenType.Object
                    Return New JsonObject(DirectCast(token, JObject))
                Case JTokenType.Array
                    Return New JsonArray(DirectCast(token, JArray))
                Case JTokenType.String
                    Return token.Value(Of String)()
                Case JTokenType.Integer, JTokenType.Float
                    Return CDbl(token)
                Case JTokenType.Boolean
                    Return CBool(token)
                Case JTokenType.Null, JTokenType.Undefined
                    Return Nothing
                Case Else
                    Return token.ToString()
            End Select
        End Function

        ' 将 COM 值转换为 JToken
        Private Function ConvertComToJToken(value As Object) As JToken
            ' Nothing becomes JSON null. A JsonObject or JsonArray hands over its own internal
            ' token instead of a new one.
            If value Is Nothing Then Return JValue.CreateNull()
            If TypeOf value Is JsonObject Then Return DirectCast(value, JsonObject).InternalObject
            If TypeOf value Is JsonArray Then Return DirectCast(value, JsonArray).InternalArray

            If TypeOf value Is String Then Return New JValue(DirectCast(value, String))
            ' Integer, Long and Double are all stored as Double tokens. Types not listed, such as
            ' Short, Single or Decimal, reach the last line and are stored as text.
            If TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Double Then Return New JValue(CDbl(value))
            If TypeOf value Is Boolean Then Return New JValue(DirectCast(value, Boolean))
            If TypeOf value Is Date Then Return New JValue(DirectCast(value, Date))
            Return New JValue(value.ToString())
        End Function

        ' 将 JToken 转换为 VBA 类型
        Private Function ConvertJTokenToVba(token As JToken) As Object
            ' Used by ToCollection, ToArray, To2DArray and ToListCOM. Nested objects and arrays
            ' become compact JSON text, and numbers become Double.
            Select Case token.Type
                Case JTokenType.Object, JTokenType.Array : Return token.ToString(Formatting.None)
                Case JTokenType.String : Return token.Value(Of String)()
                Case JTokenType.Integer, JTokenType.Float : Return CDbl(token)
                Case JTokenType.Boolean : Return CBool(token)
                Case JTokenType.Null, JTokenType.Undefined : Return Nothing
                Case Else : Return token.ToString()
            End Select
        End Function


    End Class

End Namespace
