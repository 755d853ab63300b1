Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports VelreDex.ListCOM
Imports VelreDex.DictionaryCOM

#Region "JSON 操作"

Namespace JsonCOM
Partial Public Class JsonCOM
    Implements IJsonCOM

    '''<summary>使用 JSONPath 查询获取值</summary>
    ''' <param name="json">JSON字符串</param>
    ''' <param name="pathPattern">查询路径，例如：data.files[0]或.user.list[0].password</param>
    ''' <example>
    ''' <![CDATA[
    ''' 1.选择单个值
    ''' 使用VB.NET 
    ''' Dim p = jsoncom.SelectJsonValues(txtJson.Text，txtPath.Text)
    ''' 使用 C++ 
    ''' MString p = jsoncom->SelectJsonValues(txtJson->Text，txtPath->Text);
    ''' 2.选择多个值
    ''' 使用VB.NET 
    ''' Dim p = jsoncom.SelectJsonValues(txtJson.Text，txtPath.Text)
    ''' 使用 C++ 
    ''' MString p = jsoncom->SelectJsonValues(txtJson->Text，txtPath->Text);'''
    ''' ]]>
    ''' </example>
    Public Function SelectJsonValues(json As String, pathPattern As String) As ListCOM.ListCOM Implements IJsonCOM.SelectJsonValues
        Dim result As New ListCOM.ListCOM()

        Try
            Dim jsonToken As JToken = JToken.Parse(json)

            ' 确保路径以 $ 开头（JSONPath 标准）
            Dim jsonPath As String = pathPattern
            If Not pathPattern.StartsWith("$") Then
                ' "data.files[0]" becomes "$.data.files[0]". A path with a leading dot such as
                ' ".user" becomes "$..user", which JSONPath reads as recursive descent.
                jsonPath = "$." & pathPattern
            End If

            ' 使用 SelectTokens 获取所有匹配项
            Dim matchedTokens As IEnumerable(Of JToken) = jsonToken.SelectTokens(jsonPath)

            ' 将所有匹配的值添加到结果列表
            For Each token In matchedTokens
                ' Each match is serialized as JSON, so string values keep their quotes ("admin"
                ' comes back as "\"admin\""). The extract methods return strings raw instead.
                result.Add(token.ToString(Formatting.None))
            Next

            ' 返回结果
            Return result

        Catch ex As Exception
            ' Any failure is absorbed here, including null input, invalid JSON or a malformed
            ' path. The caller gets whatever was added before the exception, usually an empty
            ' list. Unlike the other methods, nothing is thrown.
            Return result
        End Try
    End Function
    ''' <summary>[迁移] 提取指定字段并转换为 JSON 列表，不改变原始Json</summary>
    ''' <param name="json">原始 JSON 字符串（单个对象或数组）</param>
    ''' <param name="fields">字段路径列表（支持 JSONPath）</param>
    ''' <param name="extractMode">提取模式：0=对象数组（默认），1=逗号分隔字符串，2=上级独立数组</param>
    ''' <param name="valueSeparator">值分隔符（仅 extractMode=1 时有效，默认逗号）</param>
    ''' <returns>提取后的 JSON 列表</returns>
    ''' <example>
    ''' <![CDATA[
    ''' 使用 vb.net
    ''' ' 模式0：对象数组
    ''' Dim json1 As String = "[{""data"":{""user"":""admin"",""password"":""123""}}, {""data"":{""user"":""test"",""password"":""456""}}]"
    ''' Dim result1 = jsonCom.CMExtractFieldsAsJsonList(json1, "data.user, data.password", 0, ",")
    ''' ' 结果：[ {"data.user":"admin","data.password":"123"}, {"data.user":"test","data.password":"456"} ]
    ''' 
    ''' ' 模式1：逗号分隔字符串
    ''' Dim result2 = jsonCom.CMExtractFieldsAsJsonList(json1, "data.user,data.password", 1, ",")
    ''' ' 结果：["admin,123", "test,456"]
    ''' 
    ''' ' 模式2：上级独立数组（每项为字符串数组的 JSON）
    ''' Dim result3 = jsonCom.CMExtractFieldsAsJsonList(json1, "data.user,data.password", 2, ",")
    ''' ' 结果：每项依次为 ["admin","123"]、["test","456"]
    ''' 使用C++ 
    ''' MString p = jsoncom->CMExtractFieldsAsJsonList(json, MagicStr("data.user, data.password"), 0);
    ''' ]]>
    ''' </example>
    Public Function CMExtractFieldsAsJsonList(json As String, fields As String, Optional extractMode As Integer = 0, Optional valueSeparator As String = ",") As ListCOM.ListCOM Implements IJsonCOM.CMExtractFieldsAsJsonList
        Dim result As New ListCOM.ListCOM()

        Try
            Dim fieldPaths() As String = ParseFieldList(fields)
            If fieldPaths.Length = 0 Then Throw New ArgumentException("字段列表不能为空")

            Dim jsonToken As JToken = JToken.Parse(json)

            ' 获取所有需要处理的对象（支持数组和单对象）
            Dim objectsToProcess As IEnumerable(Of JToken)
            If jsonToken.Type = JTokenType.Array Then
                objectsToProcess = DirectCast(jsonToken, JArray)
            Else
                ' A single root is wrapped so both shapes share one loop. A scalar root yields no
                ' objects, and the result list stays empty.
                objectsToProcess = New JToken() {jsonToken}
            End If

            For Each item As JToken In objectsToProcess
                ' Non-object array elements (numbers, strings, nested arrays) produce no entry, so
                ' the result can be shorter than the input array.
                If item.Type <> JTokenType.Object Then Continue For
                Dim jsonObj As JObject = DirectCast(item, JObject)

                ' 提取字段值
                Dim extractedValues As New List(Of String)

                For Each fieldPath In fieldPaths
                    ' SelectToken throws when a path matches more than one token, so a wildcard
                    ' path such as "items[*].id" fails the whole call. SelectJsonValues accepts
                    ' multi-match paths.
                    Dim token As JToken = jsonObj.SelectToken(fieldPath)
                    If token IsNot Nothing Then
                        ' 字符串取原值，其它取紧凑 JSON
                        If token.Type = JTokenType.String Then
                            ' Strings are taken raw and other tokens as compact JSON (true gives
                            ' "true", a JSON null gives "null"). A missing field adds "" so
                            ' positions stay aligned with fieldPaths: mode 1 gives "admin,,123"
                            ' when the middle field is absent.
                            extractedValues.Add(token.ToString())
                        Else
                            extractedValues.Add(token.ToString(Formatting.None))
                        End If
                    Else
                        extractedValues.Add("")
                    End If
                Next

                ' 根据模式生成结果
                Select Case extractMode
                    Case 0 ' 对象数组
                        Dim extractedObj As New JObject()
                        '将多个路径更新为多个不重复的Key+Value对象，不使用原始数据路径
                        For i As Integer = 0 To fieldPaths.Length - 1
                            Dim token As JToken = jsonObj.SelectToken(fieldPaths(i))
                            If token IsNot Nothing Then
                                ' Keys are the literal path strings, so the object is flat:
                                ' {"data.user":"admin"}, not nested. A path listed twice collapses
                                ' into one key. Missing fields become "" rather than null.
                                extractedObj(fieldPaths(i)) = token.DeepClone()
                            Else
                                extractedObj(fieldPaths(i)) = ""
                            End If
                        Next
                        result.Add(extractedObj.ToString(Formatting.None))

                    Case 1 ' 逗号分隔字符串
                        Dim joinedValue As String = String.Join(valueSeparator, extractedValues)
                        result.Add(joinedValue)

                    Case 2 ' 上级独立数组
                        Dim valueArray As New JArray()
                        For Each value As String In extractedValues
                            ' Every value is added as a string. A numeric password 123 appears as
                            ' "123", and a nested object appears as its compact JSON text.
                            valueArray.Add(value)
                        Next
                        result.Add(valueArray.ToString(Formatting.None))

                    Case Else
                        ' The mode is checked only when an object element is reached. An invalid
                        ' mode with an empty array, or with no object elements, returns without
                        ' error.
                        Throw New ArgumentException($"不支持的提取模式: {extractMode}")
                End Select
            Next

            Return result

        Catch ex As Exception
            ' Every failure is rethrown as ArgumentException with only the message text kept,
            ' including the empty-field check and an unknown mode. The original exception type and
            ' stack trace are dropped.
            Throw New ArgumentException($"提取字段失败: {ex.Message}")
        End Try
    End Function

    ''' <summary>[迁移] 提取指定字段并删除原始字段</summary>
    ''' <param name="json">原始 JSON 字符串（单个对象或数组）</param>
    ''' <param name="fields">字段路径列表（支持 JSONPath）</param>
    ''' <param name="extractMode">提取模式：0=对象数组（默认），1=逗号分隔字符串，2=上级独立数组</param>
    ''' <param name="valueSeparator">值分隔符（仅 extractMode=1 时有效，默认逗号）</param>
    ''' <returns>字典，Key为Extracted内容，Value为修改后的完整json字符串</returns>
    ''' <example>
    ''' <![CDATA[
    ''' 使用 vb.net
    ''' ' 示例 1：对象数组模式（默认）- 保持数组结构
    ''' Dim json1 As String = "[{""user"":""admin"",""password"":""123"",""age"":1},{""user"":""test"",""password"":""456"",""age"":2}]"
    ''' Dim result1 = jsonCom.CMExtractAndRemoveFields(json1, "user,password", 0)
    ''' ' result1("Extracted") = [ {"user":"admin","password":"123"}, {"user":"test","password":"456"} ]
    ''' ' result1("ModifiedJson") = [{"age":1},{"age":2}]  ← 保持数组！
    ''' 
    ''' ' 示例 2：逗号分隔字符串模式
    ''' Dim json2 As String = "[{""user"":""admin"",""password"":""123"",""age"":1}]"
    ''' Dim result2 = jsonCom.CMExtractAndRemoveFields(json2, "user,password", 1, ",")
    ''' ' result2("Extracted") = ["admin,123"]
    ''' ' result2("ModifiedJson") = "[{""age"":1}]"
    ''' 
    ''' ' 示例 3：上级独立数组模式
    ''' Dim result3 = jsonCom.CMExtractAndRemoveFields(json2, "user,password", 2)
    ''' ' result3("Extracted") 中每项为 ["admin","123"]
    ''' ' result3("ModifiedJson") = "[{""age"":1}]"
    ''' 使用C++ 
    ''' MString p = jsoncom->CMExtractAndRemoveFields(json, MagicStr("user, password"), 0);
    ''' ]]>
    ''' </example>
    ''' <remarks>
    ''' 1. 数组处理：自动识别根元素是数组还是单对象
    ''' 2. 对象数组模式（0）：返回 JSON 字符串，ModifiedJson 保持数组结构
    ''' 3. 逗号/上级数组模式（1/2）：每个元素返回单个值，ModifiedJson 保持数组结构
    ''' 4. 删除逻辑：按字段路径删除，倒序处理（从最后一个元素开始）
    ''' </remarks>
    Public Function CMExtractAndRemoveFields(json As String, fields As String, Optional extractMode As Integer = 0, Optional valueSeparator As String = ",") As DictionaryCOM.IDictionaryCOM Implements IJsonCOM.CMExtractAndRemoveFields
        Dim result As New DictionaryCOM.DictionaryCOM()

        Try
            Dim fieldPaths() As String = ParseFieldList(fields)
            If fieldPaths.Length = 0 Then Throw New ArgumentException("字段列表不能为空")

            Dim jsonToken As JToken = JToken.Parse(json)
            Dim isArray As Boolean = (jsonToken.Type = JTokenType.Array)

            ' 获取所有需要处理的对象
            Dim objectsToProcess As IEnumerable(Of JToken)
            If isArray Then
                objectsToProcess = DirectCast(jsonToken, JArray)
            Else
                objectsToProcess = New JToken() {jsonToken}
            End If

            ' ===== 第一步：收集所有数据项信息 =====
            Dim extractedList As New ListCOM.ListCOM()
            Dim pathsToRemove As New List(Of String)()

            For Each item As JToken In objectsToProcess
                If item.Type <> JTokenType.Object Then Continue For

                Dim jsonObj As JObject = DirectCast(item, JObject)

                ' 提取字段值
                Dim extractedValues As New List(Of String)

                For Each fieldPath In fieldPaths
                    Dim token As JToken = jsonObj.SelectToken(fieldPath)
                    If token IsNot Nothing Then
                        ' 字符串取原值，其它取紧凑 JSON
                        If token.Type = JTokenType.String Then
                            extractedValues.Add(token.ToString())
                        Else
                            extractedValues.Add(token.ToString(Formatting.None))
                        End If
                    Else
                        extractedValues.Add("")
                    End If
                Next

                ' 根据模式生成结果
                Select Case extractMode
                    Case 0 ' 对象数组（标准格式）
                        Dim extractedObj As New JObject()
                        '将多个路径更新为多个不重复的Key+Value对象，不使用原始数据路径
                        For i As Integer = 0 To fieldPaths.Length - 1
                            Dim token As JToken = jsonObj.SelectToken(fieldPaths(i))
                            If token IsNot Nothing Then
                                extractedObj(fieldPaths(i)) = token.DeepClone()
                            Else
                                extractedObj(fieldPaths(i)) = ""
                            End If
                        Next
                        extractedList.Add(extractedObj.ToString(Formatting.None))

                    Case 1 ' 逗号分隔字符串
                        Dim joinedValue As String = String.Join(valueSeparator, extractedValues)
                        extractedList.Add(joinedValue)

                    Case 2 ' 上级独立数组（标准格式）
                        Dim valueArray As New JArray()
                        For Each value As String In extractedValues
                            valueArray.Add(value)
                        Next
                        extractedList.Add(valueArray.ToString(Formatting.None))

                    Case Else
                        Throw New ArgumentException($"不支持的提取模式: {extractMode}")
                End Select

                ' 收集要删除的路径
                If isArray Then
                    ' 数组模式：使用数组索引
                    Dim arrayParent As JArray = DirectCast(item.Parent, JArray)
                    If arrayParent IsNot Nothing Then
                        ' The element's position in its parent array becomes the group key used in
                        ' step two.
                        Dim arrayIndex As Integer = arrayParent.IndexOf(item)
                        For Each fieldPath In fieldPaths
                            pathsToRemove.Add($"$[{arrayIndex}].{fieldPath}")
                        Next
                    End If
                Else
                    ' 单对象模式：使用简单路径
                    For Each fieldPath In fieldPaths
                        pathsToRemove.Add($"$.{fieldPath}")
                    Next
                End If
            Next

            ' ===== 第二步：倒序删除（只针对数组模式）=====
            If isArray AndAlso pathsToRemove.Count > 0 Then
                ' 按数组索引分组
                Dim groupedPaths = pathsToRemove.GroupBy(Function(p)
                                                             ' All extraction finishes before any removal starts,
                                                             ' so extracted values are read from unmodified
                                                             ' elements. The group key is the index read back out
                                                             ' of the "$[n]" prefix built above.
                                                             Dim match = Text.RegularExpressions.Regex.Match(p, "\$\[(\d+)\]")
                                                             Return If(match.Success, CInt(match.Groups(1).Value), 0)
                                                         End Function).OrderByDescending(Function(g) g.Key)

                ' 倒序处理每个数组元素
                For Each group In groupedPaths
                    Dim arrayIndex As Integer = group.Key

                    ' 在该数组元素内删除字段
                    For Each path In group
                        ' The full path is resolved from the root, so "$[1].data.user" removes
                        ' the nested data.user from element 1.
                        ' Removing properties leaves the array length unchanged, so the index
                        ' still addresses the same element.
                        RemoveTokenByPath(jsonToken, path)
                    Next
                Next
            ElseIf Not isArray AndAlso fieldPaths.Length > 0 Then
                ' 单对象模式：直接删除
                Dim jsonObj As JObject = DirectCast(jsonToken, JObject)
                For Each fieldPath In fieldPaths
                    ' The path is resolved inside the object, so "data.user" removes the nested
                    ' user field. An absent path is ignored.
                    RemoveTokenByPath(jsonObj, fieldPath)
                Next
            End If

            ' 添加到结果字典
            result.Add("Extracted", extractedList, False)
            ' The input string is not changed. ModifiedJson is the parsed tree after removal.
            result.Add("ModifiedJson", jsonToken.ToString(Formatting.None), False)

            Return result

        Catch ex As Exception
            Throw New ArgumentException($"提取并删除失败: {ex.Message}")
        End Try
    End Function

    ''' <summary>[迁移] 将提取的字段以字符串形式写入目标字段，并可选择删除源字段（不改变原始Json）</summary>
    ''' <param name="json">原始 JSON 字符串（单个对象或数组）</param>
    ''' <param name="fields">字段路径列表（支持 JSONPath，支持逗号、分号、竖线及全角逗号、分号分隔）</param>
    ''' <param name="targetField">目标字段路径</param>
    ''' <param name="extractMode">写入模式：0=对象JSON字符串，1=分隔符拼接字符串，2=数组JSON字符串，3=键值对字符串模式</param>
    ''' <param name="valueSeparator">分隔符（分隔符拼接模式用作值分隔符，默认 ","；键值对字符串模式为空或 "," 时改用 "|"）</param>
    ''' <param name="createIfMissing">目标字段不存在时是否创建，默认true</param>
    ''' <param name="removeSourceFields">是否在写入后删除源字段，默认false</param>
    ''' <returns>完整的修改后 JSON 字符串（支持数组和单对象）</returns>
    ''' <example>
    ''' <![CDATA[
    ''' 使用 vb.net
    ''' ' ========== 示例 1：对象JSON字符串，删除源字段 ==========
    ''' Dim json1 As String = "[{""id"":8,""name"":""用户A""}]"
    ''' Dim result1 = jsonCom.CMAddExtractedFieldsAsJson(json1, "id,name", "user", 0, ",", True, True)
    ''' ' 结果：[{"user":"{\"id\":8,\"name\":\"用户A\"}"}]
    ''' 
    ''' ' ========== 示例 2：分隔符拼接，保留源字段 ==========
    ''' Dim result2 = jsonCom.CMAddExtractedFieldsAsJson(json1, "id,name", "user", 1, ",", True, False)
    ''' ' 结果：[{"id":8,"name":"用户A","user":"8,用户A"}]
    ''' 
    ''' ' ========== 示例 3：键值对字符串模式（使用默认分隔符 "|"）==========
    ''' Dim json4 As String = "[{""section"":""ownerinfo"",""id"":""008:ssz"",""effectdate"":""dd""}]"
    ''' Dim result4 = jsonCom.CMAddExtractedFieldsAsJson(json4, "section,id", "key", 3, "", True, True)
    ''' ' 结果：[{"effectdate":"dd","key":"section=ownerinfo|id=008:ssz"}]
    ''' 
    ''' ' ========== 示例 4：目标字段不存在时不创建 ==========
    ''' Dim json7 As String = "[{""section"":""base""}]"  ' ← 没有 key 字段
    ''' Dim result7 = jsonCom.CMAddExtractedFieldsAsJson(json7, "section,id", "key", 0, ",", False, False)
    ''' ' 结果：[{"section":"base"}]  ← 因 createIfMissing=False，未创建 key 字段
    ''' 使用C++ 
    ''' MString p = jsoncom->CMAddExtractedFieldsAsJson(json, MagicStr("section, id"), MagicStr("key"), 3, MagicStr("|"), True, True);
    ''' ]]>
    ''' </example>
    ''' <remarks>
    ''' 1. 键值对字符串模式（3）：格式为 字段名=值，空值不输出
    ''' 2. 若 valueSeparator 为空字符串或 "," 时，键值对字符串模式强制使用 "|"
    ''' 3. removeSourceFields=True 时：删除已提取到的源字段
    ''' 4. 数组和单对象都会处理
    ''' </remarks>
    Public Function CMAddExtractedFieldsAsJson(json As String, fields As String, targetField As String, Optional extractMode As Integer = 0, Optional valueSeparator As String = ",", Optional createIfMissing As Boolean = True, Optional removeSourceFields As Boolean = False) As String Implements IJsonCOM.CMAddExtractedFieldsAsJson
        Try
            Dim fieldPaths() As String = ParseFieldList(fields)
            If fieldPaths.Length = 0 Then Throw New ArgumentException("字段列表不能为空")

            Dim jsonToken As JToken = JToken.Parse(json)
            Dim isArray As Boolean = (jsonToken.Type = JTokenType.Array)

            ' ====== 获取要处理的对象（支持数组和单对象）======
            Dim objectsToProcess As IEnumerable(Of JToken)
            If isArray Then
                objectsToProcess = DirectCast(jsonToken, JArray)
            Else
                objectsToProcess = New JToken() {jsonToken}
            End If

            ' ====== 第一步：收集所有数据项信息 ======
            Dim pathsToRemove As New Dictionary(Of Integer, List(Of String))()
            Dim objectIndex As Integer = 0

            For Each item As JToken In objectsToProcess
                If item.Type <> JTokenType.Object Then
                    ' The counter advances for skipped items too, so it always equals the
                    ' element's array position and step two can index the array with it.
                    objectIndex += 1
                    Continue For
                End If

                Dim jsonObj As JObject = DirectCast(item, JObject)

                ' ====== 检查目标字段是否存在 ======
                If Not createIfMissing AndAlso Not jsonObj.ContainsKey(targetField) Then
                    objectIndex += 1
                    Continue For
                End If

                ' ====== 收集字段名和值 ======
                Dim extractedNames As New List(Of String)
                Dim extractedPaths As New List(Of String)

                For Each fieldPath In fieldPaths
                    Dim token As JToken = jsonObj.SelectToken(fieldPath)
                    If token IsNot Nothing Then
                        If token.Type = JTokenType.String Then
                            extractedNames.Add(token.ToString())
                        Else
                            extractedNames.Add(token.ToString(Formatting.None))
                        End If
                        ' Only paths that were found are recorded, so removal later touches just
                        ' the fields that contributed a value.
                        extractedPaths.Add(fieldPath)
                    Else
                        extractedNames.Add("")
                    End If
                Next

                ' ====== 根据模式构建值 ======
                Select Case extractMode
                    Case 0  ' 对象JSON字符串：字段路径作为键
                        Dim newDataObj As New JObject()
                        For Each fieldPath In fieldPaths
                            Dim fieldName As String = fieldPath
                            Dim token As JToken = jsonObj.SelectToken(fieldPath)
                            If token IsNot Nothing Then
                                newDataObj(fieldName) = token.DeepClone()
                            Else
                                newDataObj(fieldName) = ""
                            End If
                        Next
                        ' The object is stored as a JSON string, so the target holds text like
                        ' "{\"id\":8,...}". CMInjectFieldsAsObject stores a real object instead.
                        jsonObj(targetField) = newDataObj.ToString(Formatting.None)

                    Case 1  ' 分隔符拼接字符串
                        jsonObj(targetField) = String.Join(valueSeparator, extractedNames)

                    Case 2  ' 数组JSON字符串
                        Dim valueArray As New JArray()
                        For Each value As String In extractedNames
                            valueArray.Add(value)
                        Next
                        jsonObj(targetField) = valueArray.ToString(Formatting.None)

                    Case 3  ' 键值对字符串模式：字段名=值，使用外部分隔符拼接
                        ' Null, empty or "," falls back to "|". So ";" stays ";", but "," becomes
                        ' "|", giving "section=ownerinfo|id=008:ssz".
                        Dim actualSeparator As String = If(Not String.IsNullOrEmpty(valueSeparator) AndAlso valueSeparator <> ",", valueSeparator, "|")
                        Dim sb As New List(Of String)()
                        For i As Integer = 0 To fieldPaths.Length - 1
                            ' Both missing fields and fields whose value is an empty string are
                            ' left out, so there can be fewer pairs than fields. A JSON null is
                            ' kept as "name=null".
                            If Not String.IsNullOrEmpty(extractedNames(i)) Then
                                sb.Add(fieldPaths(i) & "=" & extractedNames(i))
                            End If
                        Next
                        jsonObj(targetField) = String.Join(actualSeparator, sb)
                    Case Else
                        Throw New ArgumentException($"不支持的提取模式: {extractMode}")
                End Select

                ' ====== 记录所有被提取的路径（用于删除）======
                If removeSourceFields AndAlso extractedPaths.Count > 0 Then
                    pathsToRemove(objectIndex) = extractedPaths
                End If

                objectIndex += 1
            Next

            ' ====== 第二步：删除源字段 ======
            If removeSourceFields AndAlso pathsToRemove.Count > 0 Then
                If isArray Then
                    ' 数组模式：按索引倒序删除
                    Dim originalArray As JArray = DirectCast(jsonToken, JArray)

                    For Each index In pathsToRemove.Keys.OrderByDescending(Function(x) x)
                        If index < originalArray.Count Then
                            Dim targetObj As JObject = TryCast(originalArray(index), JObject)
                            If targetObj IsNot Nothing Then
                                For Each path In pathsToRemove(index)
                                    ' The path is resolved inside the element, so a dotted path
                                    ' removes the nested field.
                                    RemoveTokenByPath(targetObj, path)
                                Next
                            End If
                        End If
                    Next
                Else
                    ' 单对象模式：直接删除
                    Dim jsonObj As JObject = DirectCast(jsonToken, JObject)
                    ' Every listed field is removed here. Removing an absent key does nothing, so
                    ' the result matches removing only the recorded paths. This branch runs only
                    ' when at least one field was found.
                    For Each fieldPath In fieldPaths
                        RemoveTokenByPath(jsonObj, fieldPath)
                    Next
                End If
            End If

            ' ====== 返回完整的 JSON 字符串 ======
            Return jsonToken.ToString(Formatting.None)

        Catch ex As Exception
            Throw New ArgumentException($"字段注入失败: {ex.Message}")
        End Try
    End Function

    ''' <summary>[迁移] 将字段数据作为对象或数组注入目标字段（不改变原始Json）</summary>
    ''' <param name="json">原始 JSON 字符串</param>
    ''' <param name="fields">字段路径列表（支持 JSONPath）</param>
    ''' <param name="targetField">目标字段路径</param>
    ''' <param name="extractMode">提取模式：0=对象（默认），1或2=数组</param>
    ''' <param name="createIfMissing">目标字段不存在时是否创建</param>
    ''' <param name="removeSourceFields">是否删除源字段</param>
    ''' <returns>修改后的完整 JSON 字符串</returns>
    ''' <example>
    ''' <![CDATA[
    ''' 使用 vb.net
    ''' ' ========== 示例 1：数组模式（数组结构）==========
    ''' Dim json1 As String = "[{""id"":8}, {""id"":9}]"
    ''' Dim result1 = jsonCom.CMInjectFieldsAsObject(json1, "id", "attrs", 1, True, True)
    ''' ' 结果：[{"attrs":[8]}, {"attrs":[9]}]
    ''' 
    ''' ' ========== 示例 2：对象模式（字典结构，默认值）==========
    ''' Dim json2 As String = "[{""id"":8, ""name"":""用户A""}]"
    ''' Dim result2 = jsonCom.CMInjectFieldsAsObject(json2, "id,name", "profile", 0, True, True)
    ''' ' 结果：[{"profile":{"id":8,"name":"用户A"}}]
    ''' 
    ''' ' ========== 示例 3：创建新目标字段 ==========
    ''' Dim json3 As String = "[{""id"":8}]"
    ''' Dim result3 = jsonCom.CMInjectFieldsAsObject(json3, "id", "metadata", 0, True, True)
    ''' ' 结果：[{"metadata":{"id":8}}]
    ''' 
    ''' ' ========== 示例 4：删除源字段 ==========
    ''' Dim json4 As String = "[{""id"":8, ""temp"":""删除""}]"
    ''' Dim result4 = jsonCom.CMInjectFieldsAsObject(json4, "temp", "final", 0, True, True)
    ''' ' 结果：[{"id":8,"final":{"temp":"删除"}}] - temp 字段已被删除
    ''' 
    ''' ' ========== 示例 5：目标字段存在时不创建 ==========
    ''' Dim json5 As String = "[{""id"":8}]"  ' ← 没有 profile
    ''' Dim result5 = jsonCom.CMInjectFieldsAsObject(json5, "id", "profile", 0, False, False)
    ''' ' 结果：[{"id":8}]  ← 因 createIfMissing=False，未创建 profile
    ''' 使用C++ 
    ''' MString p = jsoncom->CMInjectFieldsAsObject(json, MagicStr("id, temp"), MagicStr("final"), 0, True, True);
    ''' ]]>
    ''' </example>
    ''' <remarks>
    ''' 1. 数组和单对象都会处理
    ''' 3. removeSourceFields=True 时：删除提取的源字段
    ''' 4. 数组模式下删除操作只删除实际提取过的字段
    ''' </remarks>
    Public Function CMInjectFieldsAsObject(json As String, fields As String, targetField As String, Optional extractMode As Integer = 0, Optional createIfMissing As Boolean = True, Optional removeSourceFields As Boolean = False) As String Implements IJsonCOM.CMInjectFieldsAsObject
        Try
            Dim fieldPaths() As String = ParseFieldList(fields)
            If fieldPaths.Length = 0 Then Throw New ArgumentException("字段列表不能为空")

            Dim jsonToken As JToken = JToken.Parse(json)
            Dim isArray As Boolean = (jsonToken.Type = JTokenType.Array)

            ' ====== 获取要处理的对象（支持数组和单对象）======
            Dim objectsToProcess As IEnumerable(Of JToken)
            If isArray Then
                objectsToProcess = DirectCast(jsonToken, JArray)
            Else
                objectsToProcess = New JToken() {jsonToken}
            End If

            ' ====== 第一步：收集所有数据项信息 ======
            Dim pathsToRemove As New Dictionary(Of Integer, List(Of String))()
            Dim objectIndex As Integer = 0
            For Each item As JToken In objectsToProcess
                If item.Type <> JTokenType.Object Then
                    objectIndex += 1
                    Continue For
                End If

                Dim jsonObj As JObject = DirectCast(item, JObject)

                If Not createIfMissing AndAlso Not jsonObj.ContainsKey(targetField) Then
                    objectIndex += 1
                    Continue For
                End If

                Dim extractedPaths As New List(Of String)
                Select Case extractMode
                    Case 0 ' 对象模式（字典结构）
                        Dim newDataObj As New JObject()
                        For Each fieldPath In fieldPaths
                            Dim fieldName As String = fieldPath
                            Dim token As JToken = jsonObj.SelectToken(fieldPath)
                            If token IsNot Nothing Then
                                ' DeepClone keeps the injected copy separate from the source
                                ' token, so removing the source field afterwards leaves the copy
                                ' intact.
                                newDataObj(fieldName) = token.DeepClone()
                                extractedPaths.Add(fieldPath)
                            Else
                                newDataObj(fieldName) = ""
                            End If
                        Next
                        ' Stored as a real JObject, unlike the string written by
                        ' CMAddExtractedFieldsAsJson.
                        jsonObj(targetField) = newDataObj
                    ' Modes 1 and 2 build the same array.
                    Case 1, 2 ' 数组模式（数组结构）
                        Dim newDataArray As New JArray()
                        For Each fieldPath In fieldPaths
                            Dim token As JToken = jsonObj.SelectToken(fieldPath)
                            If token IsNot Nothing Then
                                ' Values keep their JSON types, so [8] holds a number, not "8".
                                ' Missing fields add "" to keep positions aligned with fieldPaths.
                                newDataArray.Add(token.DeepClone())
                                extractedPaths.Add(fieldPath)
                            Else
                                newDataArray.Add("")
                            End If
                        Next
                        jsonObj(targetField) = newDataArray
                    Case Else
                        Throw New ArgumentException($"不支持的提取模式: {extractMode}")
                End Select

                If removeSourceFields AndAlso extractedPaths.Count > 0 Then
                    pathsToRemove(objectIndex) = extractedPaths
                End If

                objectIndex += 1
            Next

            ' ====== 第二步：删除源字段 ======
            If removeSourceFields AndAlso pathsToRemove.Count > 0 Then
                If isArray Then
                    Dim originalArray As JArray = DirectCast(jsonToken, JArray)
                    For Each index In pathsToRemove.Keys.OrderByDescending(Function(x) x)
                        If index < originalArray.Count Then
                            Dim targetObj As JObject = TryCast(originalArray(index), JObject)
                            If targetObj IsNot Nothing Then
                                For Each path In pathsToRemove(index)
                                    RemoveTokenByPath(targetObj, path)
                                Next
                            End If
                        End If
                    Next
                Else
                    Dim jsonObj As JObject = DirectCast(jsonToken, JObject)
                    For Each fieldPath In fieldPaths
                        RemoveTokenByPath(jsonObj, fieldPath)
                    Next
                End If
            End If

            ' ====== 返回完整的 JSON 字符串 ======
            Return jsonToken.ToString(Formatting.None)

        Catch ex As Exception
            Throw New ArgumentException($"对象注入失败: {ex.Message}")
        End Try
    End Function

    Private Sub RemoveTokenByPath(root As JToken, path As String)
        Dim token As JToken = root.SelectToken(path)
        If token IsNot Nothing AndAlso TypeOf token.Parent Is JProperty Then
            token.Parent.Remove()
        End If
    End Sub

    ''' <summary>解析字段列表字符串为数组</summary>
    ''' <param name="fields">字段列表字符串</param>
    ''' <returns>字段路径数组</returns>
    ''' <remarks>
    ''' 支持的分隔符：逗号(,)、分号(;)、竖线(|)、全角逗号(，)、全角分号(；)
    ''' 示例："data.user, data.password" → ["data.user", "data.password"]
    ''' 示例："a.b=c;d.e=f" → ["a.b=c", "d.e=f"]
    ''' </remarks>
    Private Function ParseFieldList(fields As String) As String()
        ' Null, empty or whitespace input yields an empty array, which every caller turns into an
        ' exception.
        If String.IsNullOrWhiteSpace(fields) Then Return New String() {}

        ' 支持多种分隔符
        Dim separators As Char() = {"|"c, ","c, ";"c, "，"c, "；"c}

        ' 分割字段列表
        Dim fieldArray As String() = fields.Split(separators, StringSplitOptions.RemoveEmptyEntries)

        ' The input is split on | , ; and the full-width ， ；, so no path can contain these
        ' characters. Entries are trimmed, blank ones dropped, and duplicates kept in order. For
        ' example, " a ;; b|" gives ["a","b"].
        Return fieldArray _
            .Select(Function(f) f.Trim()) _
            .Where(Function(f) Not String.IsNullOrEmpty(f)) _
            .ToArray()
    End Function
End Class
End Namespace
#End Region
