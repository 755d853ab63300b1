' Reads, edits and queries JSON arrays held as strings, using Newtonsoft's JToken model: each
' public method parses its input afresh, finds the array (the root, or a JSONPath target with "$."
' prefixed when the path lacks "$"), reads or changes it, and returns compact JSON text.
' CopyArrayItems relies on ConvertToIndexList to turn loose index arguments into integer lists.
' ArrayLength relies on CountDistinct for de-duplicated counts. The field-adding methods turn each
' value into a token through ParseValueToJToken. The methods shown keep no state between calls, so
' they can be called in any order, and most of them rethrow failures as ArgumentException carrying
' the inner message.
Imports System.Text
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace JsonCOM
Partial Public Class JsonCOM
    Implements IJsonCOM

#Region "数组专用函数（新增16个）"

    ''' <summary>
    ''' 复制数组元素到指定位置（支持单个或多个、单个→多个、多→单）
    ''' </summary>
    Public Function CopyArrayItems(json As String, arrayPath As String,
                                        sourceIndex As Object, targetIndex As Object) As String Implements IJsonCOM.CopyArrayItems
        ' Works in three phases: it normalises both index arguments and pairs them into tasks,
        ' then validates every source, then performs the inserts. Nothing is written into the
        ' parsed tree until every source index has been checked.
        Try
            Dim token As JToken = JToken.Parse(json)
            ' Only a leading "$" is tested, so "data.items" becomes "$.data.items" while "$.items"
            ' is used as given.
            Dim path As String = If(arrayPath.StartsWith("$"), arrayPath, "$." & arrayPath)
            ' TryCast yields Nothing both when the path matches nothing and when it matches a
            ' non-array, so both cases give the same error.
            Dim arr As JArray = TryCast(token.SelectToken(path), JArray)
            If arr Is Nothing Then
                Throw New ArgumentException("未找到数组: " & arrayPath)
            End If
            ' An empty array returns the input text untouched, before any index is converted or
            ' checked.
            If arr.Count = 0 Then
                Return json
            End If

            ' 转换索引列表
            Dim sourceIndices As List(Of Integer) = ConvertToIndexList(sourceIndex)
            Dim targetIndices As List(Of Integer) = ConvertToIndexList(targetIndex)

            ' 验证索引有效性
            If sourceIndices.Count = 0 Then
                Throw New ArgumentException("源索引不能为空")
            End If

            ' 构建复制任务列表：(源索引, 目标索引)
            Dim copyTasks As New List(Of Integer)()
            Dim targetTasks As New List(Of Integer)()
            ' 情况1：单个源 → 多个/单个目标（源复制到每个目标位置）
            If sourceIndices.Count = 1 AndAlso targetIndices.Count >= 1 Then
                For Each targetIdx In targetIndices
                    copyTasks.Add(sourceIndices(0))
                    targetTasks.Add(If(targetIdx = -1, arr.Count, targetIdx))
                Next
                ' 情况2：多个源 → 单个目标（-1），源追加到末尾
            ElseIf targetIndices.Count = 1 AndAlso targetIndices(0) = -1 AndAlso sourceIndices.Count >= 1 Then
                For i As Integer = 0 To sourceIndices.Count - 1
                    copyTasks.Add(sourceIndices(i))
                    targetTasks.Add(arr.Count)
                Next
                ' 情况3：多个源 → 多个目标（一对一对应，数量必须一致）
            ElseIf sourceIndices.Count = targetIndices.Count Then
                For i As Integer = 0 To sourceIndices.Count - 1
                    copyTasks.Add(sourceIndices(i))
                    targetTasks.Add(If(targetIndices(i) = -1, arr.Count, targetIndices(i)))
                Next
            Else
                Throw New ArgumentException($"源数量({sourceIndices.Count})与目标数量({targetIndices.Count})不匹配，请使用单→多、多→单(-1)或多→多(等长)模式")
            End If

            ' 验证源索引有效性
            For Each srcIdx In copyTasks
                ' Checks the resolved source list, so a bad index is reported even when it was
                ' repeated for several targets.
                If srcIdx < 0 OrElse srcIdx >= arr.Count Then
                    Throw New ArgumentException($"源索引越界: {srcIdx}，有效范围: 0-{arr.Count - 1}")
                End If
            Next

            ' 排序：目标索引从大到小，避免插入时索引偏移影响后续操作
            ' Targets past the end are clamped to the count before any insert. OrderBy on the
            ' negated target is stable, so these appends keep source order.
            Dim endIndex As Integer = arr.Count
            ' Each item is cloned from its original position before any insert, so earlier inserts
            ' cannot change what is copied. Sorting targets high to low keeps every target
            ' relative to the original layout. For [a,b,c] with (0→1) and (2→0), a goes in at 1
            ' giving [a,a,b,c], then c goes in at 0 giving [c,a,a,b,c]. Because the sort is
            ' stable, two inserts at the same index land with the later-listed copy in front.
            Dim sortedPairs = copyTasks.Zip(targetTasks, Function(s, t) New With {.Source = s, .Target = Math.Min(t, endIndex), .Item = arr(s).DeepClone()}).OrderBy(Function(x) -x.Target).ToList()

            ' 执行复制
            For Each pair In sortedPairs
                Dim itemToCopy As JToken = pair.Item
                ' A target at the old end is appended after the copies appended before it.
                If pair.Target >= endIndex Then
                    arr.Add(itemToCopy)
                Else
                    arr.Insert(pair.Target, itemToCopy)
                End If
            Next

            ' Serialises the whole root, so the edited array comes back inside its surrounding
            ' document.
            Return token.ToString(Formatting.None)
        Catch ex As Exception
            ' Every failure, including the validation errors above, is rethrown with this prefix.
            Throw New ArgumentException("复制数组元素失败: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 将索引对象转换为列表（支持 Integer、数组、List(Of Integer)、ListCOM）
    ''' </summary>
    Private Function ConvertToIndexList(indexObj As Object) As List(Of Integer)
        ' Checks run in a fixed order that matters. ListCOM is tested before the array and
        ' IEnumerable tests, and String is tested before IEnumerable, because a string would
        ' otherwise be enumerated as characters.
        Dim result As New List(Of Integer)()

        ' A Nothing argument gives an empty list. The caller treats an empty source list as an
        ' error.
        If indexObj Is Nothing Then
            Return result
        End If

        ' 如果是单个整数
        If TypeOf indexObj Is Integer OrElse TypeOf indexObj Is Short OrElse
           TypeOf indexObj Is Long OrElse TypeOf indexObj Is Decimal OrElse
           TypeOf indexObj Is Double Then
            ' Every numeric type goes through Double and then VB's rounding-to-even conversion, so
            ' 2.5 becomes 2 and 3.5 becomes 4. A Long or Decimal outside the Integer range raises
            ' an overflow.
            result.Add(CType(CType(indexObj, Double), Integer))
            Return result
        End If

        ' 如果是 ListCOM 类型
        If TypeOf indexObj Is ListCOM.ListCOM Then
            Dim list As ListCOM.ListCOM = CType(indexObj, ListCOM.ListCOM)
            For i As Integer = 0 To list.Count - 1
                ' Each element is converted with CInt, so a numeric string element such as "3" is
                ' accepted, while a non-numeric one throws.
                result.Add(CInt(list(i)))
            Next
            Return result
        End If

        ' 如果是数组
        If indexObj.GetType().IsArray Then
            Dim arr As Array = CType(indexObj, Array)
            For Each val As Object In arr
                result.Add(CInt(val))
            Next
            Return result
        End If

        ' 如果是字符串（可能是逗号分隔的数字）
        If TypeOf indexObj Is String Then
            Dim str As String = CType(indexObj, String)
            If Not String.IsNullOrEmpty(str) Then
                ' "1, 3" gives [1,3]. An empty piece, as in "1,,2", fails CInt and throws. Only a
                ' Nothing or empty whole string gives an empty list.
                Dim parts() As String = str.Split(","c)
                For Each part In parts
                    result.Add(CInt(part.Trim()))
                Next
            End If
            Return result
        End If

        ' 如果是可枚举集合
        If TypeOf indexObj Is System.Collections.IEnumerable Then
            For Each item In CType(indexObj, System.Collections.IEnumerable)
                result.Add(CInt(item))
            Next
            Return result
        End If

        ' 默认转换为单个整数
        result.Add(CInt(indexObj))
        Return result
    End Function

    ''' <summary>
    ''' 获取指定索引的元素
    ''' </summary>
    Public Function GetArrayItem(json As String, index As Integer) As String Implements IJsonCOM.GetArrayItem
        ' The root must itself be an array, or JArray.Parse throws. A string element comes back as
        ' quoted JSON text, not as the bare value. The original exception is rethrown unchanged.
        Try
            Dim token As JArray = JArray.Parse(json)
            If index < 0 OrElse index >= token.Count Then
                Throw New IndexOutOfRangeException()
            End If
            Return token(index).ToString(Formatting.None)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' 获取数组长度（支持 distinct 去重）
    ''' </summary>
    Public Function ArrayLength(json As String, Optional path As String = "",
                                Optional distinct As Boolean = False,
                                Optional distinctBy As String = "") As Integer Implements IJsonCOM.ArrayLength
        ' Has three modes. An empty path counts the root array. A path matching one array counts
        ' that array's items. A path matching several tokens counts the matches themselves.
        Try
            Dim token As JToken = JToken.Parse(json)

            If String.IsNullOrEmpty(path) Then
                Dim arr As JArray = TryCast(token, JArray)
                If arr Is Nothing Then
                    Throw New ArgumentException("根节点不是 JSON 数组")
                End If
                If Not distinct Then
                    Return arr.Count
                Else
                    Return CountDistinct(arr, distinctBy)
                End If
            End If

            Dim selectedPath As String = path
            ' Paths beginning with "[" are left alone so that root-array paths like "[0].items"
            ' are not turned into "$.[0].items".
            If Not path.StartsWith("$") AndAlso Not path.StartsWith("[") Then
                selectedPath = "$." & path
            End If
            Dim tokens = token.SelectTokens(selectedPath)
            Dim tokenList As List(Of JToken) = tokens.ToList()

            ' A path that matches nothing counts as 0 rather than raising an error.
            If tokenList.Count = 0 Then
                Return 0
            End If

            If tokenList.Count = 1 Then
                Dim result As JToken = tokenList(0)
                If result.Type = JTokenType.Array Then
                    Dim subArr As JArray = CType(result, JArray)
                    If Not distinct Then
                        Return subArr.Count
                    Else
                        Return CountDistinct(subArr, distinctBy)
                    End If
                Else
                    ' A single non-array match, such as a string property, counts as 1.
                    Return 1
                End If
            Else
                ' Several matches occur with wildcards. For example, "items[*].id" on three items
                ' counts 3, or counts fewer with distinct when ids repeat.
                If Not distinct Then
                    Return tokenList.Count
                Else
                    Return CountDistinct(tokenList, distinctBy)
                End If
            End If
        Catch ex As Exception
            Throw New ArgumentException("获取数组长度失败: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Counts distinct string keys in a HashSet. How each token maps to a key decides what counts
    ''' as equal.
    ''' </summary>
    Private Function CountDistinct(tokens As System.Collections.Generic.IEnumerable(Of JToken), distinctBy As String) As Integer
        Dim values As New HashSet(Of String)()

        For Each t As JToken In tokens
            Dim keyStr As String = ""
            If String.IsNullOrEmpty(distinctBy) Then
                ' 整体去重
                If t.Type = JTokenType.Object OrElse t.Type = JTokenType.Array Then
                    ' Objects and arrays compare by compact JSON text, so property order matters:
                    ' {"a":1,"b":2} and {"b":2,"a":1} count as two.
                    keyStr = t.ToString(Formatting.None)
                Else
                    ' A primitive's ToString has no quotes, so the string "1" and the number 1
                    ' both give "1" and count once.
                    keyStr = t.ToString()
                End If
            Else
                ' 按指定键去重
                If t.Type = JTokenType.Object Then
                    ' distinctBy is a path relative to each object, such as "id" or "info.code".
                    ' Objects without it all share the key "", and they also collide with objects
                    ' whose value is an empty string.
                    Dim val As JToken = t.SelectToken(distinctBy)
                    If val IsNot Nothing Then
                        keyStr = val.ToString()
                    Else
                        keyStr = ""
                    End If
                Else
                    ' Non-object elements ignore distinctBy and use their own text, so a bare 5
                    ' and an object whose key is 5 count once.
                    keyStr = t.ToString()
                End If
            End If
            values.Add(keyStr)
        Next

        Return values.Count
    End Function

    ''' <summary>
    ''' 追加元素到数组末尾
    ''' v4.2.3 - 定义前置时，支持追加数组
    ''' v4.2.8 - 追加到末尾时，支持追加数组作为单个元素
    ''' </summary>
    Public Function AddArrayItem(json As String, value As String) As String Implements IJsonCOM.AddArrayItem
        ' The value is parsed as JSON, so "[1,2]" is appended as one nested element and text must
        ' be quoted ("\"abc\""), since a bare abc fails to parse.
        Try
            Dim token As JArray = JArray.Parse(json)
            token.Add(JToken.Parse(value))
            Return token.ToString(Formatting.None)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' 批量添加单个字段到数组的所有对象元素
    ''' v4.1.2 - 支持 value 为 ListCOM/数组/集合，按顺序对应到每个元素
    ''' </summary>
    Public Function AddFieldToArrayItems(json As String, arrayPath As String, fieldName As String,
                                         values As Object, Optional overwrite As Boolean = False) As String Implements IJsonCOM.AddFieldToArrayItems
        ' Sets one field on every object in the array. The value is either broadcast to all of
        ' them or taken per position from a list.
        Try
            Dim rootToken As JToken = JToken.Parse(json)
            Dim path As String = If(arrayPath.StartsWith("$"), arrayPath, "$." & arrayPath)
            Dim selectedToken As JToken = rootToken.SelectToken(path)
            Dim arr As JArray = TryCast(selectedToken, JArray)

            If arr Is Nothing Then
                Throw New ArgumentException($"未找到数组路径或不是数组: {arrayPath}")
            End If
            If arr.Count = 0 Then
                ' An empty array returns the input text as given.
                Return json
            End If

            ''3.转换值为列表，通过IsSingleValue判断是单个值使用广播，还是对应列表
            Dim isSingleValue As Boolean = False
            Dim singleToken As JToken = Nothing
            Dim valueList As List(Of String) = Nothing
            ' A plain string without a comma is always a broadcast value. A string with a comma,
            ' or any other type, is handed to ConvertValuesToList.
            If TypeOf values Is String AndAlso Not CStr(values).Contains(",") Then
                isSingleValue = True
                singleToken = ParseValueToJToken(CStr(values), False)
            Else
                valueList = ConvertValuesToList(values)

                If valueList.Count = 0 Then
                    Throw New ArgumentException("值集合不能为空")
                End If

                ' 只有一个值时视为广播单个值（同上）
                If valueList.Count = 1 Then
                    isSingleValue = True
                    singleToken = ParseValueToJToken(valueList(0), False)
                End If
            End If

            ' 4. 遍历数组，逐个添加字段
            ' 逻辑：有几个返回元素，就处理几个，不根据数组长度动态变
            For i As Integer = 0 To arr.Count - 1
                Dim item As JObject = TryCast(arr(i), JObject)

                ' 非对象类型跳过
                If item Is Nothing Then
                    Continue For
                End If

                ' 检查字段是否已存在（不覆盖模式）
                If item.ContainsKey(fieldName) AndAlso Not overwrite Then
                    Continue For
                End If

                ' 设置字段值
                Dim tokenValue As JToken
                If isSingleValue Then
                    ' 单个值：所有元素都设为该值
                    tokenValue = singleToken.DeepClone()
                Else
                    ' 多个值：按索引取对应值，超出范围则使用最后一个值
                    Dim valueIndex As Integer = Math.Min(i, valueList.Count - 1)
                    tokenValue = ParseValueToJToken(valueList(valueIndex), False)
                End If

                ' The indexer either adds the property or replaces its value.
                item(fieldName) = tokenValue
            Next

            Return rootToken.ToString(Formatting.None)
        Catch ex As Exception
            Throw New ArgumentException("批量添加字段失败: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 批量添加多个字段到数组的所有对象元素
    ''' v3.9.v.17.v3 - 参数顺序改为 json, arrayPath, fields, overwrite
    ''' v4.1.3 - 移除分隔符列表，固定使用逗号分割，提高兼容性和易用性
    ''' </summary>
    Public Function AddFieldsToArrayItems(json As String, arrayPath As String, fields As Object, Optional overwrite As Boolean = False) As String Implements IJsonCOM.AddFieldsToArrayItems
        ' Applies the same set of name/value pairs to every object in the array. Every value is
        ' kept as text until ParseValueToJToken turns it into a token per element.
        Try
            Dim rootToken As JToken = JToken.Parse(json)
            Dim path As String = If(arrayPath.StartsWith("$"), arrayPath, "$." & arrayPath)
            Dim selectedToken As JToken = rootToken.SelectToken(path)
            Dim arr As JArray = TryCast(selectedToken, JArray)

            If arr Is Nothing Then
                Throw New ArgumentException($"未找到数组路径或不是数组: {arrayPath}")
            End If
            If arr.Count = 0 Then
                Return json
            End If

            ' 1. 转换 fields 为字段映射字典
            Dim fieldDict As New Dictionary(Of String, String)()

            If TypeOf fields Is DictionaryCOM.DictionaryCOM Then
                Dim dict As DictionaryCOM.DictionaryCOM = CType(fields, DictionaryCOM.DictionaryCOM)
                ' A Nothing entry becomes "" before parsing. A repeated key makes fieldDict.Add
                ' throw, which is reported as a failure.
                For Each key In dict.Keys(False)
                    fieldDict.Add(key.ToString(), If(dict(key), "")?.ToString())
                Next
            ElseIf TypeOf fields Is IDictionary Then
                Dim dict As IDictionary = CType(fields, IDictionary)
                For Each key In dict.Keys
                    fieldDict.Add(key.ToString(), If(dict(key), "")?.ToString())
                Next
            ElseIf TypeOf fields Is String Then
                ' 逗号分隔（支持 "pid:name,id:3,tid" 或 "pid:name, id:3, tid"）
                Dim parts() As String = CStr(fields).Split(","c)
                For Each part In parts
                    Dim kvp() As String = part.Split({":"c}, 2)
                    If kvp.Length = 2 Then
                        fieldDict.Add(kvp(0).Trim(), kvp(1).Trim())
                    End If
                Next
            Else
                ' Any other argument type, including a list or array, is rejected.
                Throw New ArgumentException("fields 参数类型不支持")
            End If

            ' 2. 遍历数组
            For Each item As JToken In arr
                Dim obj As JObject = TryCast(item, JObject)
                If obj Is Nothing Then
                    Continue For
                End If

                ' 遍历字段，统一处理
                For Each kvp In fieldDict
                    ' 检查字段是否已存在（不覆盖模式）
                    If obj.ContainsKey(kvp.Key) AndAlso Not overwrite Then
                        Continue For
                    End If
                    ' 所有字段都先转换为文本，再用 ParseValueToJToken 解析
                    obj(kvp.Key) = ParseValueToJToken(kvp.Value, False)
                Next
            Next

            Return rootToken.ToString(Formatting.None)
        Catch ex As Exception
            Throw New ArgumentException("批量添加多字段失败: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 移除指定索引处的元素
    ''' </summary>
    Public Function RemoveArrayItem(json As String, index As Integer) As String Implements IJsonCOM.RemoveArrayItem
        ' The root must be an array. Out-of-range indices raise IndexOutOfRangeException, and that
        ' exception and any parse error propagate unchanged.
        Try
            Dim token As JArray = JArray.Parse(json)
            If index < 0 OrElse index >= token.Count Then
                Throw New IndexOutOfRangeException()
            End If
            token.RemoveAt(index)
            Return token.ToString(Formatting.None)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' 数组切片（支持负数索引）
    ''' </summary>
    Public Function Slice(json As String, Optional startIndex As Integer = 0, Optional endIndex As Integer = -1, Optional step_ As Integer = 1) As String Implements IJsonCOM.Slice
        ' A negative start counts from the end (count + start). A negative end maps to count + end
        ' + 1, so the default -1 means "through the last item". On [a,b,c,d,e], start 1 with end
        ' -1 and step 2 gives end 5 and indices 1 and 3, which is [b,d].
        Try
            Dim token As JArray = JArray.Parse(json)

            Dim count As Integer = token.Count
            If count = 0 Then
                ' An empty array gives "[]" whatever the other arguments are.
                Return "[]"
            End If

            Dim effectiveStart As Integer = startIndex
            Dim effectiveEnd As Integer = endIndex

            ' 处理负数索引
            If effectiveStart < 0 Then
                effectiveStart = count + effectiveStart
            End If
            If effectiveEnd < 0 Then
                effectiveEnd = count + effectiveEnd + 1
            End If

            ' 边界检查和调整
            effectiveStart = Math.Max(0, Math.Min(effectiveStart, If(step_ < 0, count - 1, count)))
            effectiveEnd = Math.Max(If(step_ < 0, -1, 0), Math.Min(effectiveEnd, count))

            Dim result As JArray = New JArray()

            ' A step of 0 is treated as 1 and so walks forward.
            If step_ = 0 Then
                step_ = 1
            End If

            If step_ > 0 Then
                ' 正向步进
                If effectiveStart >= effectiveEnd Then
                    Return "[]"
                End If

                ' End is exclusive in forward slices.
                For i As Integer = effectiveStart To effectiveEnd - 1 Step step_
                    result.Add(token(i).DeepClone())
                Next
            Else
                ' 反向步进
                If effectiveStart <= effectiveEnd Then
                    Return "[]"
                End If

                ' End is also exclusive in reverse. On [a,b,c,d,e], start 4 with end 0 and step -1
                ' walks 4 down to 1, giving [e,d,c,b].
                For i As Integer = effectiveStart To effectiveEnd + 1 Step step_
                    If i >= 0 AndAlso i < count Then
                        result.Add(token(i).DeepClone())
                    End If
                Next
            End If

            Return result.ToString(Formatting.None)
        Catch ex As Exception
            Throw New ArgumentException("数组切片失败: " & ex.Message)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Returns a VB Collection whose first entry is the root's own Path. After it come the paths of
    ''' every descendant in document order, such as "a", "a.b" and "items[0]", found through the
    ''' recursive "$..*" query.
    ''' </summary>
    Public Function GetPaths(json As String) As Object Implements IJsonCOM.GetPaths
        Try
            Dim token As JToken = JToken.Parse(json)
            Dim paths As New Collection()
            paths.Add(token.Path)
            For Each t As JToken In token.SelectTokens("$..*")
                paths.Add(t.Path)
            Next
            Return paths
        Catch ex As Exception
            Throw New ArgumentException("获取路径失败: " & ex.Message)
        End Try
    End Function

    Public Function JsonFromFile(path As String) As String Implements IJsonCOM.JsonFromFile
        Try
            ' Reads the whole file as UTF-8 without checking that it holds valid JSON. A missing
            ' file throws and propagates unchanged.
            Return System.IO.File.ReadAllText(path, System.Text.Encoding.UTF8)
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Sub JsonToFile(json As String, path As String) Implements IJsonCOM.JsonToFile
        Try
            ' Creates or overwrites the file. Encoding.UTF8 writes a byte-order mark before the
            ' text.
            System.IO.File.WriteAllText(path, json, System.Text.Encoding.UTF8)
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Function ToBase64(json As String) As String Implements IJsonCOM.ToBase64
        Try
            ' Encodes the UTF-8 bytes of the text, so it round-trips with FromBase64.
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(json)
            Return Convert.ToBase64String(bytes)
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function FromBase64(b64 As String) As String Implements IJsonCOM.FromBase64
        Try
            ' Invalid Base64 throws a FormatException, which propagates unchanged.
            Dim bytes As Byte() = Convert.FromBase64String(b64)
            Return System.Text.Encoding.UTF8.GetString(bytes)
        Catch ex As Exception
            Throw
        End Try
    End Function

#Region "排序与筛选函数"

    ''' <summary>
    ''' 按指定 JSON Path 排序 JSON 数组
    ''' </summary>
    ''' <param name="json">输入的 JSON 字符串</param>
    ''' <param name="sortByPath">排序字段路径（如 $.name 或 $.items[0].price）</param>
    ''' <param name="ascending">是否升序（默认 True）</param>
    ''' <param name="stringComparison">字符串比较方式：0=序数排序（默认，推荐排序）, 1=中文按拼音排序, 2=区分大小写, 3=不区分大小写</param>
    ''' <returns>排序后的 JSON 数组</returns>
    Public Function SortJsonArray(json As String, sortByPath As String, Optional ascending As Boolean = True, Optional stringComparison As Integer = 0) As String Implements IJsonCOM.SortJsonArray
        ' OrderBy and OrderByDescending are stable, so elements the comparer calls equal keep
        ' their input order in both directions. The result is built from clones.
        Try
            Dim token As JToken = JToken.Parse(json)
            If Not TypeOf token Is JArray Then
                Throw New ArgumentException("输入必须是 JSON 数组")
            End If

            Dim arr As JArray = CType(token, JArray)
            If arr.Count = 0 Then
                Return arr.ToString(Formatting.None)
            End If

            Dim comparer As System.Collections.Generic.IComparer(Of JToken) = New JsonPathComparer(sortByPath, stringComparison)
            Dim sortedList As List(Of JToken)
            If ascending Then
                sortedList = arr.OrderBy(Function(x) x, comparer).ToList()
            Else
                sortedList = arr.OrderByDescending(Function(x) x, comparer).ToList()
            End If

            ' 构建排序后的新数组
            Dim sortedArr As New JArray()
            For Each item In sortedList
                sortedArr.Add(item.DeepClone())
            Next

            Return sortedArr.ToString(Formatting.None)
        Catch ex As Exception
            Throw New ArgumentException($"排序失败: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' 过滤 JSON 数组，根据指定路径的值筛选满足条件的元素
    ''' </summary>
    ''' <param name="json">输入的 JSON 字符串</param>
    ''' <param name="filterPath">过滤字段路径（如 $.status）</param>
    ''' <param name="filterValue">过滤值</param>
    ''' <param name="filterType">过滤方式：0=等于(默认)、1=不等于、2=包含、3=不包含、4=大于、5=小于、6=大于等于、7=小于等于、8=开头匹配、9=结尾匹配、10=正则匹配</param>
    ''' <param name="stringComparison">字符串比较方式：0=序数排序（默认，推荐排序）, 1=中文按拼音排序, 2=区分大小写, 3=不区分大小写</param>
    ''' <returns>筛选后的 JSON 数组</returns>
    Public Function FilterJsonArray(json As String, filterPath As String, filterValue As String, Optional filterType As Integer = 0, Optional stringComparison As Integer = 0, Optional filterType_0等于1不等于2包含3不包含4大于5小于6大于等于7小于等于8开头匹配9结尾匹配10正则匹配 As String = "") As String Implements IJsonCOM.FilterJsonArray
        ' Each element is queried with item.SelectToken, so "$" in filterPath refers to the
        ' element, not the root. A path that matches more than one token throws and fails the
        ' whole call.
        Try
            Dim token As JToken = JToken.Parse(json)
            If Not TypeOf token Is JArray Then
                Throw New ArgumentException("输入必须是 JSON 数组")
            End If

            Dim arr As JArray = CType(token, JArray)
            Dim filteredArr As New JArray()

            For Each item In arr
                Dim pathValue As JToken = item.SelectToken(filterPath)
                If pathValue IsNot Nothing Then
                    If EvaluateFilter(pathValue, filterValue, filterType, stringComparison) Then
                        filteredArr.Add(item.DeepClone())
                    End If
                Else
                    ' 路径不存在的处理
                    If filterType = 1 Then
                        ' 不等于：不存在的值视为不等于，保留
                        filteredArr.Add(item.DeepClone())
                    End If
                    ' 其他情况：等于、包含、大于等、开头结尾匹配、正则匹配 -> 不匹配，跳过
                End If
            Next

            ' With no matches, the result is "[]", and the input order is kept.
            Return filteredArr.ToString(Formatting.None)
        Catch ex As Exception
            Throw New ArgumentException($"筛选失败: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' 高级筛选 - 使用 JSONPath 表达式筛选
    ''' 如 $[?(@.status=='active')] 或 $[?(@.price>10)]
    ''' </summary>
    ''' <param name="json">输入的 JSON 字符串</param>
    ''' <param name="jsonPathQuery">JSONPath 筛选表达式</param>
    ''' <returns>筛选后的 JSON 数组</returns>
    Public Function FilterJsonArrayAdvanced(json As String, jsonPathQuery As String) As String Implements IJsonCOM.FilterJsonArrayAdvanced
        ' The query runs against the root, which need not be an array. Every match, whether an
        ' element, a nested value or a property value, is cloned into a new array, so no match
        ' gives "[]".
        Try
            Dim token As JToken = JToken.Parse(json)
            Dim results = token.SelectTokens(jsonPathQuery)

            Dim filteredArr As New JArray()
            For Each t In results
                filteredArr.Add(t.DeepClone())
            Next

            Return filteredArr.ToString(Formatting.None)
        Catch ex As Exception
            Throw New ArgumentException($"高级筛选失败: {ex.Message}")
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Passes the mode number through unchanged.
    ''' </summary>
    Private Function GetComparisonType(stringComparison As Integer) As Integer
        Return stringComparison
    End Function

End Class
End Namespace
