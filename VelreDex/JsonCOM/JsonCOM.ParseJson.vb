' Converts between JSON text and structures a VBA or COM caller can use. ParseJson parses the text
' into a JToken and can narrow it to named fields with GetFields and FilterJsonStructure. It then
' passes the token through ConvertJTokenToVba and lets the No code pick the returned shape: the
' converted value, a key list, a one- or two-dimensional array, a DictionaryCOM or list object, or
' a JsonObject/JsonArray wrapper. DeserializeObject separately yields a Scripting.Dictionary or
' the plain Newtonsoft result. The TryConvert helpers walk late-bound COM dictionaries and
' collections by reflection and pass every value they read to ConvertVBAObject.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace JsonCOM
    Partial Public Class JsonCOM
        Implements IJsonCOM

        ' ========== 新增：尝试从VBA字典COM对象提取值 ==========
        Private Function TryConvertVBADictionary(obj As Object) As Dictionary(Of String, Object)
            ' Stays empty until entries are read; the method returns Nothing, not an empty
            ' dictionary, whenever no entry could be read from a non-empty object.
            Dim result As New Dictionary(Of String, Object)
            Try
                '检查对象是否有Count属性（字典有，集合可能有也可能没有）
                Dim objType = obj.GetType()
                Dim countProp As Integer = 0
                Try
                    ' Count is read by late binding; if the member is missing or its value is not
                    ' numeric, the object is rejected with Nothing so the caller can try another
                    ' shape.
                    countProp = CInt(objType.InvokeMember("Count", BindingFlags.GetProperty, Nothing, obj, Nothing))
                Catch ex As Exception
                    Return Nothing '没有Count属性，肯定不是字典
                End Try
                ' A zero Count is the only path that returns an empty non-Nothing dictionary, so
                ' any object reporting Count 0 comes back as an empty dictionary.
                If countProp = 0 Then Return result '空字典
                'VBA字典需要通过键来访问，我们需要先获取键列表
                '尝试多种方式获取键名
                Dim keys As Object = Nothing
                '方法1：如果是VBA字典，有Keys属性返回VBA数组
                Try
                    ' If Keys cannot be read, keys stays Nothing and control moves to the _NewEnum
                    ' branch below.
                    keys = objType.InvokeMember("Keys", BindingFlags.GetProperty, Nothing, obj, Nothing)
                Catch ex As Exception
                    '可能是其他实现
                End Try
                If keys IsNot Nothing Then
                    '将Keys转换为可访问的数组
                    Dim keyType = keys.GetType()
                    ' Keys are collected in enumeration or index order; Nothing keys are dropped.
                    Dim keyList As New List(Of Object)()
                    '尝试通过IEnumerable获取
                    If TypeOf keys Is IEnumerable Then
                        For Each k In CType(keys, IEnumerable)
                            If k IsNot Nothing Then keyList.Add(k)
                        Next
                    Else
                        '通过Count和索引获取
                        Dim keyCount As Integer = 0
                        Try
                            ' If the key container has no readable Count, keyCount stays 0 and no
                            ' keys are collected.
                            keyCount = CInt(keyType.InvokeMember("Count", BindingFlags.GetProperty, Nothing, keys, Nothing))
                        Catch ex As Exception
                        End Try
                        If keyCount > 0 Then
                            ' Indexes run from 1 to keyCount, matching 1-based COM indexing; an
                            ' Item call that throws skips only that index.
                            For i As Integer = 1 To keyCount
                                Try
                                    Dim keyItem = keyType.InvokeMember("Item", BindingFlags.GetProperty, Nothing, keys, New Object() {i})
                                    If keyItem IsNot Nothing Then keyList.Add(keyItem)
                                Catch ex As Exception
                                    '继续
                                End Try
                            Next
                        End If
                    End If
                    ' Each key is looked up again on the source object. Storage is by ToString, so
                    ' keys 1 and "1" both land on "1" and the later one overwrites the earlier.
                    For Each keyObj In keyList
                        Try
                            Dim keyStr As String = keyObj.ToString()
                            Dim value As Object = objType.InvokeMember("Item", BindingFlags.GetProperty, Nothing, obj, New Object() {keyObj})
                            result(keyStr) = ConvertVBAObject(value)
                        Catch ex As Exception
                            '静默忽略单个键的错误
                        End Try
                    Next
                Else
                    '没有Keys属性，尝试其他方式
                    '可能是COM collection有_NewEnum
                    Try
                        ' _NewEnum is called as a method, and the returned enumerator is driven
                        ' through late-bound MoveNext and Current calls.
                        Dim enumType = objType.InvokeMember("_NewEnum", BindingFlags.InvokeMethod, Nothing, obj, Nothing)
                        If enumType IsNot Nothing Then
                            '通过枚举器获取各项，再以其作为键取值
                            Dim items As New List(Of Object)()
                            Dim enumerator = enumType.GetType()
                            ' Ends when MoveNext returns False; an exception here falls to the
                            ' outer Catch, which ends the branch.
                            Do While CBool(enumerator.InvokeMember("MoveNext", BindingFlags.InvokeMethod, Nothing, enumType, Nothing))
                                Dim item = enumerator.InvokeMember("Current", BindingFlags.GetProperty, Nothing, enumType, Nothing)
                                If item IsNot Nothing Then items.Add(item)
                            Loop
                            '如果无法获取键，使用索引
                            For Each conIenumx In items
                                Try
                                    ' Each enumerated item is used as the lookup key. Where
                                    ' enumeration yields values rather than keys, the lookup can
                                    ' throw and that item is silently skipped.
                                    Dim value As Object = objType.InvokeMember("Item", BindingFlags.GetProperty, Nothing, obj, New Object() {conIenumx})
                                    result(conIenumx.ToString()) = ConvertVBAObject(value)
                                Catch ex As Exception
                                    '静默忽略
                                End Try
                            Next
                        End If
                    Catch ex As Exception
                    End Try
                End If
                ' An object with a positive Count whose entries all failed returns Nothing, as
                ' does any exception that escapes the steps above.
                If result.Count > 0 Then Return result
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ' ========== 新增：尝试从VBA集合COM对象提取值 ==========
        Private Function TryConvertVBACollection(obj As Object) As List(Of Object)
            ' Filled by the first strategy that yields elements; Nothing is returned only when
            ' Count is unreadable or an unexpected exception escapes.
            Dim result As New List(Of Object)()
            Try
                Dim objType = obj.GetType()
                '方法1：集合通常实现了IEnumerable
                If TypeOf obj Is IEnumerable Then
                    ' Every element is converted and kept, including elements that convert to
                    ' Nothing.
                    For Each item In CType(obj, IEnumerable)
                        result.Add(ConvertVBAObject(item))
                    Next
                    ' An enumerable that yields nothing falls through to the Count and index path
                    ' with an empty list.
                    If result.Count > 0 Then Return result
                End If
                '方法2：通过Count和索引（VBA集合是1-based）
                Dim Count As Integer = 0
                Try
                    ' No readable Count means the object is not treated as a collection.
                    Count = CInt(objType.InvokeMember("Count", BindingFlags.GetProperty, Nothing, obj, Nothing))
                Catch ex As Exception
                    Return Nothing
                End Try
                If Count > 0 Then
                    ' Indexes are 1-based. For each index, Item is tried first, then the default
                    ' member, then a full re-read through _NewEnum.
                    For i As Integer = 1 To Count
                        Try
                            Dim item As Object
                            item = objType.InvokeMember("Item", BindingFlags.GetProperty, Nothing, obj, New Object() {i})
                            Dim convertedItem As Object = ConvertVBAObject(item)
                            result.Add(convertedItem)
                        Catch exi As Exception
                            Try
                                Dim item As Object
                                ' An empty member name makes InvokeMember call the object's
                                ' default member with the same index.
                                item = objType.InvokeMember("", BindingFlags.GetProperty, Nothing, obj, New Object() {i})
                                Dim convertedItem As Object = ConvertVBAObject(item)
                                result.Add(convertedItem)
                            Catch exs As Exception
                                Try
                                    Dim enumType = Nothing
                                    Try
                                        enumType = objType.InvokeMember("_NewEnum", BindingFlags.InvokeMethod, Nothing, obj, Nothing)
                                    Catch exe As Exception
                                    End Try
                                    If enumType IsNot Nothing Then
                                        ' Clearing drops values already taken by index, so the
                                        ' enumeration rebuilds the whole list from the start.
                                        result.Clear()
                                        Dim enumerator = enumType.GetType()
                                        Do While CBool(enumerator.InvokeMember("MoveNext", BindingFlags.InvokeMethod, Nothing, enumType, Nothing))
                                            Dim item = enumerator.InvokeMember("Current", BindingFlags.GetProperty, Nothing, enumType, Nothing)
                                            If item IsNot Nothing Then result.Add(ConvertVBAObject(item))
                                        Loop
                                        ' A non-empty enumeration ends the method at once. If it
                                        ' yields nothing, the cleared list keeps filling from the
                                        ' next index, so values from earlier indexes are lost.
                                        If result.Count > 0 Then Return result
                                    End If
                                Catch exC1 As Exception
                                    ' A Nothing placeholder keeps the position only when this
                                    ' fallback throws. If no enumerator is obtained, nothing is
                                    ' added for that index: with Count 3 and index 2 failing
                                    ' everywhere, the list holds 2 entries.
                                    result.Add(Nothing)
                                End Try
                            End Try
                        End Try
                    Next
                    Return result
                End If
                ' A Count of 0 returns the empty list rather than Nothing.
                Return result
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ' ========== 新增：获取对象类型信息（用于调试） ==========
        Private Function GetObjectTypeInfo(obj As Object) As String
            ' Builds a comma-joined summary of the type name, the Count value and whether a Keys
            ' property is readable; each probe that fails is left out.
            Try
                Dim info As New List(Of String)
                Dim objType = obj.GetType()
                info.Add($"类型名称: {objType.Name}")
                '尝试获取Count
                Try
                    ' Count is reported as whatever the late-bound call returns, without
                    ' conversion.
                    Dim Count = objType.InvokeMember("Count", BindingFlags.GetProperty, Nothing, obj, Nothing)
                    info.Add($"Count: {Count}")
                Catch ex As Exception
                End Try
                '尝试获取Keys
                Try
                    ' Only the presence of Keys is recorded; its value is not inspected.
                    Dim keys = objType.InvokeMember("Keys", BindingFlags.GetProperty, Nothing, obj, Nothing)
                    info.Add("Has Keys property")
                Catch ex As Exception
                End Try
                ' For a type with Count 3 and a Keys property, this joins three parts: the
                ' type-name entry, "Count: 3" and "Has Keys property".
                Return String.Join(", ", info)
            Catch ex As Exception
                ' Reached, for example, when obj is Nothing, because GetType then throws.
                Return "Unknown COM Object"
            End Try
        End Function
        '⭐新增③：字典/hashtable转Scripting.Dictionary
        ''' <summary>
        ''' 将 JSON 字符串反序列化；typeName 为 "Dictionary" 或 "Hashtable" 时返回 VBA 的 Dictionary 对象，否则返回普通对象
        ''' </summary>
        ''' <param name="json">JSON 字符串（格式：{"键":"值","nested":{"子键":"子值"}}）</param>
        ''' <param name="typeName">目标类型名称，传入 "Dictionary" 或 "Hashtable" 表示 VBA 字典</param>
        ''' <returns>VBA Dictionary 对象或普通对象</returns>
        ''' <exception cref="ArgumentException">反序列化失败时抛出</exception>
        Public Function DeserializeObject(json As String, typeName As String) As Object _
            Implements IJsonCOM.DeserializeObject
            ' A Nothing typeName makes ToLowerInvariant throw, which surfaces as the
            ' ArgumentException below.
            Try
                ' 1. 先校验 typeName 是否为 "Dictionary"（不区分大小写）
                Dim normalizedTypeName As String = typeName.ToLowerInvariant()
                ' Comparing the lowered name makes the match case-insensitive, so "HashTable" and
                ' "DICTIONARY" both select the dictionary path.
                If normalizedTypeName <> "dictionary" AndAlso normalizedTypeName <> "hashtable" Then
                    '不是 "Dictionary",表示类型不是字典,不需要转换,
                    '但需要保证反序列化的内容
                Else
                    ' 2. 用 Newtonsoft.Json 反序列化为 .NET 字典（强类型，确保是对象类型）
                    Dim netDict As Dictionary(Of String, Object)
                    ' The root must be a JSON object. An array root makes Newtonsoft throw, and a
                    ' literal null leaves netDict Nothing so the loop below throws; both become
                    ' ArgumentException. Nested objects and arrays stay as Newtonsoft tokens.
                    netDict = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(json)

                    ' 3. 创建 VBA Dictionary 实例并填充数据
                    Dim vbaDict As New Scripting.Dictionary
                    For Each kvp As KeyValuePair(Of String, Object) In netDict
                        ' Values are copied as deserialized, without any conversion for VBA.
                        vbaDict.Add(kvp.Key, kvp.Value)
                    Next
                    Return vbaDict
                End If
                '直接返回普通对象
                Return JsonConvert.DeserializeObject(json)
            Catch ex As Exception
                ' Only the inner message is kept; the original exception type and stack trace are
                ' not attached.
                Throw New ArgumentException("反序列化失败: " & ex.Message)
            End Try
        End Function

        Public Function ParseJson(json As String, Optional fieldList As String = "",
               Optional No As Integer = 0, Optional bl As Boolean = False, Optional 行内分隔符 As String = vbTab, Optional 行间分隔符 As String = vbCrLf,
           Optional No_0对象_1返一维11keys一维_2返二维21keys二维_3返一维嵌套列一维_4返COM对象_5返JsonObject_6返JsonArray As String = "") As Object Implements IJsonCOM.ParseJson
            ' Any failure here becomes an ArgumentException with a prefixed message, including
            ' parse errors, helper errors and an unsupported No.
            Try
                ' 1. 解析 JSON 为 JToken（支持对象和数组）
                Dim baseToken As JToken = JToken.Parse(json)

                ' 2. 解析 fieldList 为字段数组（可选）
                Dim fields As String() = GetFields(fieldList)

                ' 3. 应用字段过滤（如果指定了字段）- 对对象和数组都生效
                If fields.Length > 0 Then
                    ' Filtering replaces baseToken itself, so modes 4 to 6, which read baseToken
                    ' directly, also see the filtered structure.
                    baseToken = FilterJsonStructure(baseToken, fields)
                End If

                ' 4. 转换为 VBA 可识别的数据结构（遇到 COM 对象尝试转换，否则跳过）
                ' 关键：对于JArray，我们需要保持它是数组，而不要自动转换为其他类型
                Dim baseObj As Object = ConvertJTokenToVba(baseToken, False)

                ' 5. 根据 No 参数返回对应结果
                Dim result As Object = Nothing
                ' Modes 0 to 3, 11 and 21 work on the converted baseObj; modes 4 to 6 work on the
                ' JToken itself.
                Select Case No
                    Case 0
                        ' 返回单 VBA 值或基本类型（确保数组是Collection类型）
                        result = baseObj

                    Case 1
                        ' 返回一维数组（从对象或嵌套字段中获取指定字段的值）
                        result = ConvertToArray1(baseObj, fields)

                    Case 11
                        ' 返回一维数组（根字段名+子对象路径：取首级名 + 所有子对象二级 key）
                        result = GetKeysArray(baseObj, fields, False)

                    Case 2
                        ' 返回二维数组（单行，字段名为列名，字段值为数据）
                        result = ConvertToArray2(baseObj, fields)

                    Case 21
                        ' 返回二维数组（单行，根字段名+子对象路径为列，key 为数据）
                        result = GetKeysArray(baseObj, fields, True)

                    Case 3
                        ' 返回一维嵌套列数组（根字段名为主列，子字段组成嵌套数组）
                        result = ConvertToArray3(baseObj, fields)

                    Case 4
                        ' 返回 COM 对象（List 或 Dictionary 等系统支持的对象）
                        ' 确保数组保持数组类型，对象保持对象类型
                        If baseToken.Type = JTokenType.Array Then
                            ' 数组转换为List COM 对象
                            result = ConvertJArrayToListCOM(CType(baseToken, JArray))
                        ElseIf baseToken.Type = JTokenType.Object Then
                            ' 对象转换为DictionaryCOM
                            result = ConvertJObjectToDictionaryCOM(CType(baseToken, JObject))
                        Else
                            ' 基本类型返回包装后的DictionaryCOM（兼容旧代码）
                            Dim valueDict As New DictionaryCOM.DictionaryCOM()
                            ' A scalar root is wrapped under the key "value", so the 4 mode always
                            ' returns a container.
                            valueDict.Add("value", ConvertJTokenToValue(baseToken), False)
                            result = valueDict
                        End If

                    Case 5
                        ' 返回 JsonObject 对象（保持数组包装）
                        If baseToken.Type = JTokenType.Object Then
                            ' An object root is wrapped directly, without copying.
                            result = New JsonObject(CType(baseToken, JObject))
                        ElseIf baseToken.Type = JTokenType.Array Then
                            ' 数组时创建包装对象
                            Dim wrapper As New JObject()
                            ' An array root goes under "data" as a copy: [1,2] becomes
                            ' {"data":[1,2]}.
                            wrapper("data") = baseToken.DeepClone()
                            result = New JsonObject(wrapper)
                        Else
                            ' 基本类型时创建包装对象
                            Dim wrapper As New JObject()
                            ' A scalar root goes under "value": 5 becomes {"value":5}.
                            wrapper("value") = baseToken.DeepClone()
                            result = New JsonObject(wrapper)
                        End If

                    Case 6
                        ' 返回 JsonArray 对象（保持数组类型）
                        If baseToken.Type = JTokenType.Array Then
                            ' An array root is wrapped directly; object and scalar roots become a
                            ' one-element array, so 5 becomes [5].
                            result = New JsonArray(CType(baseToken, JArray))
                        ElseIf baseToken.Type = JTokenType.Object Then
                            ' 对象时创建包装数组
                            Dim arrayWrapper As New JArray()
                            arrayWrapper.Add(baseToken.DeepClone())
                            result = New JsonArray(arrayWrapper)
                        Else
                            ' 基本类型时创建包装数组
                            Dim arrayWrapper As New JArray()
                            arrayWrapper.Add(baseToken.DeepClone())
                            result = New JsonArray(arrayWrapper)
                        End If

                    Case Else
                        ' Any code outside 0, 1, 11, 2, 21, 3, 4, 5 and 6, for example 7, ends
                        ' here and is rewrapped by the outer Catch.
                        Throw New ArgumentException("不支持的No参数值")
                End Select

                ' 6. 处理Bl
                If bl AndAlso TypeOf result Is Array Then
                    ' bl affects only .NET array results; collections, dictionaries and wrapper
                    ' objects are returned unchanged even when bl is True.
                    Dim arr = CType(result, Array)
                    Return JoinArrayToString(arr, 行内分隔符, 行间分隔符)
                End If

                Return result
            Catch ex As Exception
                Throw New ArgumentException("解析 JSON 失败: " & ex.Message)
            End Try
        End Function
        ''' <summary>
        ''' Splits on |, comma and semicolon, including full-width comma and semicolon, then trims
        ''' and drops blank parts; "a|b,,c；d " gives {"a","b","c","d"}.
        ''' </summary>
        Private Function GetFields(fieldList As String) As String()
            ' Null or empty input gives an empty array, which ParseJson treats as no filtering.
            If String.IsNullOrEmpty(fieldList) Then Return New String() {}

            ' 先处理连续双引号转义（''转换为"）
            fieldList = fieldList.Replace("''", """")
            ' 使用正则按分隔符分割字段
            Dim parts = Regex.Split(fieldList, "[|,;，；]")
            Return parts _
                .Where(Function(s) Not String.IsNullOrWhiteSpace(s)) _
                .Select(Function(s) s.Trim()) _
                .ToArray()
        End Function

        ''' <summary>
        ''' 过滤 JToken 结构：只保留指定字段，处理不存在字段的空值占位
        ''' </summary>
        Private Function FilterJsonStructure(token As JToken, fields As String()) As JToken
            '  过滤 JSON 结构：只保留指定字段，支持对象和数组
            If TypeOf token Is JObject Then
                ' The filtered object follows field order. A missing field is still added with a
                ' null value, so every filtered object has the same keys; a repeated field keeps
                ' its first position.
                Dim obj = CType(token, JObject)
                Dim filtered As New JObject()
                For Each field In fields
                    If obj.ContainsKey(field) Then
                        filtered(field) = obj(field)
                    Else
                        filtered(field) = Nothing
                    End If
                Next
                Return filtered
            ElseIf TypeOf token Is JArray Then
                Dim arr = CType(token, JArray)
                Dim filteredArray As New JArray()
                For Each item In arr
                    ' Array elements are filtered one by one. Only objects directly at the root or
                    ' inside root-level arrays, including nested arrays, are narrowed; objects
                    ' nested inside a kept field are left whole.
                    filteredArray.Add(FilterJsonStructure(item, fields))
                Next
                Return filteredArray
            End If
            ' Scalars pass through unchanged.
            Return token
        End Function

        ''' <summary>
        ''' 获取键名的一维或二维数组
        ''' </summary>
        Private Function GetKeysArray(baseObj As Object, fields As String(), isTwoD As Boolean) As Object
            ' Given fields always take priority, even when those keys are absent from the data.
            Dim keyNames As String() = Nothing

            ' 确定要输出的键名列表
            If fields.Length > 0 Then
                ' 指定了fields，使用fields作为键名
                keyNames = fields
            Else
                ' 未指定fields，从baseObj获取键名
                If TypeOf baseObj Is Scripting.Dictionary Then
                    Dim dict As Scripting.Dictionary = CType(baseObj, Scripting.Dictionary)
                    ' Relies on Scripting.Dictionary.Keys returning an array that can be cast to
                    ' Object().
                    Dim keys As Object() = CType(dict.Keys(), Object())
                    keyNames = Array.ConvertAll(keys, Function(x) CStr(x))
                ElseIf TypeOf baseObj Is Collection Then
                    ' 对于集合，尝试获取第一个元素的键
                    Dim col As Collection = CType(baseObj, Collection)
                    ' Collection indexing is 1-based; only the first element's keys are used, so
                    ' keys that appear only in later elements are not listed.
                    If col.Count > 0 AndAlso TypeOf col(1) Is Scripting.Dictionary Then
                        Dim dict As Scripting.Dictionary = CType(col(1), Scripting.Dictionary)
                        Dim keys As Object() = CType(dict.Keys(), Object())
                        keyNames = Array.ConvertAll(keys, Function(x) CStr(x))
                    Else
                        Throw New ArgumentException("无法从非字典结构中获取Keys")
                    End If
                Else
                    Throw New ArgumentException("对象类型不支持获取Keys")
                End If
            End If

            ' 输出数组
            If keyNames Is Nothing OrElse keyNames.Length = 0 Then
                ' 空数组，根据isTwoD决定返回类型
                If isTwoD Then
                    ' The empty 2D result has length 0 in both dimensions with lower bounds of 1;
                    ' the empty 1D result has lower bound 0.
                    Return Array.CreateInstance(GetType(Object), New Integer() {0, 0}, New Integer() {1, 1})
                Else
                    Return Array.CreateInstance(GetType(Object), New Integer() {0}, New Integer() {0})
                End If
            Else
                If isTwoD Then
                    ' 返回二维数组（一行，key名作为列）
                    Dim arr As Array = Array.CreateInstance(GetType(Object), New Integer() {1, keyNames.Length}, New Integer() {1, 1})
                    For i As Integer = 0 To keyNames.Length - 1
                        arr.SetValue(keyNames(i), 1, i + 1)
                    Next
                    Return arr
                Else
                    ' 返回一维数组（key名列表）
                    Dim arr As Array = Array.CreateInstance(GetType(Object), New Integer() {keyNames.Length}, New Integer() {0})
                    For i As Integer = 0 To keyNames.Length - 1
                        arr.SetValue(keyNames(i), i)
                    Next
                    Return arr
                End If
            End If
        End Function

        Private Function ConvertToArray1(baseObj As Object, fields As String()) As Object
            ' ========== No=1：返回一维数组（纯数组结构，元素为普通值或数组） ==========
            If TypeOf baseObj Is Scripting.Dictionary Then
                ' A dictionary root yields its values in dictionary order, and fields are not
                ' consulted.
                Dim dict = CType(baseObj, Scripting.Dictionary)
                Dim items As Object() = CType(dict.Items(), Object())
                Dim result = Array.CreateInstance(GetType(Object), New Integer() {items.Length}, New Integer() {0})
                For i As Integer = 0 To items.Length - 1
                    result.SetValue(items(i), i)
                Next
                Return result
            ElseIf TypeOf baseObj Is Collection Then
                Dim col = CType(baseObj, Collection)

                ' 空集合处理 - 必须返回空一维数组
                If col.Count = 0 Then
                    ' An empty collection becomes a zero-length 0-based array instead of an error.
                    Return Array.CreateInstance(GetType(Object), New Integer() {0}, New Integer() {0})
                End If

                ' 检查是否全为字典（用于决定转换方式）
                Dim allDicts As Boolean = True
                ' A single non-dictionary element switches the whole result to the
                ' element-by-element copy below.
                For i As Integer = 1 To col.Count
                    If Not (TypeOf col(i) Is Scripting.Dictionary) Then
                        allDicts = False
                        Exit For
                    End If
                Next

                If allDicts Then
                    ' 纯对象数组：每个对象转为按字段顺序排列的值数组
                    Dim firstDict As Scripting.Dictionary = CType(col(1), Scripting.Dictionary)
                    Dim allKeys As String() = Nothing
                    ' Without fields, columns come from the first object only, so keys found only
                    ' in later objects are dropped.
                    If fields.Length > 0 Then
                        ' 使用传入的fields作为键名（JSON中存在的字段）
                        allKeys = fields
                    Else
                        ' 从第一个对象提取所有键
                        Dim keyObjs As Object() = CType(firstDict.Keys(), Object())
                        allKeys = Array.ConvertAll(keyObjs, Function(x) CStr(x))
                    End If

                    Dim result = Array.CreateInstance(GetType(Object), New Integer() {col.Count}, New Integer() {0})

                    For i As Integer = 0 To col.Count - 1
                        Dim dict = CType(col(i + 1), Scripting.Dictionary)
                        '为每个JSON对象创建对应字段的值数组
                        Dim rowValues As Array = Array.CreateInstance(GetType(Object), New Integer() {allKeys.Length}, New Integer() {0})
                        ' 按fields定义的顺序提取值（缺失的键设为Empty）
                        For j As Integer = 0 To allKeys.Length - 1
                            ' Reading a missing key from a Scripting.Dictionary also adds that key
                            ' to it with an Empty value, so source rows gain the missing keys.
                            ' With fields a and b, the row {a:1} gives {1, Empty}.
                            rowValues.SetValue(dict(allKeys(j)), j)
                        Next
                        ' The result is jagged: each slot holds its own row array rather than a
                        ' cell of a 2D array.
                        result.SetValue(rowValues, i)
                    Next
                    Return result
                Else
                    ' 混合或非对象数组：逐个元素复制为一维数组（元素为标量或普通值）
                    Dim result = Array.CreateInstance(GetType(Object), New Integer() {col.Count}, New Integer() {0})
                    For i As Integer = 0 To col.Count - 1
                        ' Shifts the 1-based collection into a 0-based array, so col(1) lands at
                        ' result(0).
                        result.SetValue(col(i + 1), i)
                    Next
                    Return result
                End If
            Else
                ' Any other converted value, such as a scalar root, is rejected for the 1 mode.
                Throw New ArgumentException("No=1 仅支持字典或集合")
            End If
        End Function
    End Class

End Namespace
