' Edits JSON text by parsing it into a Newtonsoft.Json token tree, finding nodes with JSONPath
' queries, changing them in place, and returning compact re-serialized JSON. Most methods turn a
' bare path into a query by prefixing "$." unless it already starts with "$" or "[". Writes share
' a pipeline: ParseValueToJToken builds the new token, ApplyModifyMode combines it with the old
' value for modes 1 and 2, and CreatePathAndSetValue handles paths that match nothing.
' ConvertValuesToList flattens the different value shapes the batch setters accept into strings.
' The setters, clear and delete methods report failures as ArgumentException.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Runtime.InteropServices
Imports VelreDex.Http.HttpCOM

Namespace JsonCOM
Partial Public Class JsonCOM
    Implements IJsonCOM

    ''' <summary>
    ''' 设置任意类型的值（字符串、整数、布尔、日期、数组、JSON对象等）
    ''' </summary>
    ''' <param name="json">JSON字符串</param>
    ''' <param name="path">路径，如 users[0].age、config.enabled、data.tags、users</param>
    ''' <param name="value">要设置的值</param>
    ''' <param name="createIfMissing">路径不存在时是否自动创建（默认true）</param>
    ''' <param name="forceString">是否将值作为字符串处理（默认true）</param>
    ''' <returns>包含新值的JSON字符串</returns>
    ''' <remarks>
    ''' 支持的值类型：
    ''' - 字符串："John Doe"
    ''' - 整数："28" 或 true/false（布尔）
    ''' - 数组：["Mathematics", "Physics"]
    ''' - 复杂对象：{"name": "物理实验报告", "score": 96}
    ''' 示例：
    ''' - users[0].name："王五"
    ''' - config.enabled：true
    ''' - data.tags：["customer", "vip"]
    ''' - profile：{"level": 5, "vip": true}
    ''' </remarks>
    Public Function Set_(json As String, path As String, value As String, Optional createIfMissing As Boolean = True, Optional forceString As Boolean = True, Optional modifyMode As Integer = 0) As String Implements IJsonCOM.Set_
        ' Interface entry point that forwards every option unchanged, so its behavior is exactly
        ' SetJsonValue's.
        Return SetJsonValue(json, path, value, createIfMissing, forceString, modifyMode:=modifyMode)
    End Function
    ''' <summary>
    ''' Reads the value as text through GetJsonValue, then converts it according to typeName, which
    ''' is matched case-insensitively and accepts long and short aliases.
    ''' </summary>
    Public Function GetJsonValueTyped(json As String, path As String, typeName As String) As Object Implements IJsonCOM.GetJsonValueTyped
        Dim strValue As String = GetJsonValue(json, path) ' 原有方法

        ' Empty or Nothing text yields Nothing for every typeName, before any conversion is tried.
        If String.IsNullOrEmpty(strValue) Then
            Return Nothing
        End If

        Try
            ' A Nothing typeName throws inside the Try, so it also ends up returning the raw text.
            Select Case typeName.ToLowerInvariant()
                Case "string", "s"
                    Return GetJsonValue(json, path)

                Case "integer", "int", "i"
                    ' The text must itself be JSON: "28" parses to a number token and converts to
                    ' 28, while a bare word such as abc fails to parse and the Catch returns it
                    ' unchanged.
                    Return CInt(JToken.Parse(strValue))

                Case "long", "l"
                    Return CLng(JToken.Parse(strValue))

                Case "double", "dbl", "d"
                    Return CDbl(JToken.Parse(strValue))

                Case "boolean", "bool", "b"
                    Return CBool(JToken.Parse(strValue))

                Case "date", "datetime", "dt"
                    Return CDate(JToken.Parse(strValue))

                Case "array", "arr", "a"
                    Dim jArray As JArray = JArray.Parse(strValue)
                    ' Returns the array re-serialized by JToken.ToString, which indents it, not an
                    ' array object; text that is not a JSON array throws and falls back to the raw
                    ' text.
                    Return jArray.ToString()  ' 或者使用其他方式处理数组

                Case "object", "obj", "o"
                    Dim jObject As JObject = JObject.Parse(strValue)
                    Return jObject.ToString()  ' 或者使用其他方式处理对象

                Case Else
                    ' Unknown type names return the text as read, with no conversion.
                    Return strValue  ' 默认返回字符串
            End Select
        Catch ex As Exception
            Return strValue  ' 转换失败时返回原始字符串
        End Try
    End Function
    ''' <summary>
    ''' 设置JSON值（支持基本类型、数组、复杂对象）
    ''' 对应接口：SetJsonValue
    ''' 可处理：创建新路径/创建新节点/设置基本类型/设置对象（objecr）/设置数组（Array）
    ''' </summary>
    ''' <param name="json">JSON字符串</param>
    ''' <param name="path">路径</param>
    ''' <param name="value">值，可以是任意JSON类型</param>
    ''' <param name="createIfMissing">路径不存在时是否创建</param>
    ''' <param name="forceString">是否将值视为字符串处理（保留引号）</param>
    ''' <returns>更新后的JSON</returns>
    ''' <remarks>
    ''' 支持设置的值类型：
    ''' - 字符串："王五"
    ''' - 布尔值：true
    ''' - 数组：["Literature", "Art"]
    ''' - 复杂对象：{"name": "王五的历史报告", "score": 98}
    ''' - 空数组：[]
    ''' - 空对象：{}
    ''' 示例：
    ''' string value = "[\"Literature\", \"Art\"]";
    ''' json = jsonCom.SetJsonValue(json, "tags", value);
    ''' 结果：tags将设置为JSON数组 ["Literature", "Art"]
    ''' </remarks>
    Public Function SetJsonValue(json As String, path As String, value As String,
                             Optional createIfMissing As Boolean = True,
                             Optional forceString As Boolean = True, Optional modifyMode As Integer = 0) As String Implements IJsonCOM.SetJsonValue
        ' Flow is parse, normalize the path, look up a single node, then either replace it or
        ' create the path.
        Try
            Dim jsonObject As JToken
            Dim jsonPath As String = path

            ' 确保路径以$开头
            If Not path.StartsWith("$") AndAlso Not path.StartsWith("[") Then
                ' For example users[0].age becomes $.users[0].age, while $.x and [0] are queried
                ' as given.
                jsonPath = "$." & path
            End If

            ' 尝试解析JSON
            If String.IsNullOrWhiteSpace(json) Then
                ' Blank input is an error only when creation is disallowed; otherwise the edit
                ' starts from an empty object.
                If Not createIfMissing Then
                    Throw New ArgumentException("JSON字符串为空且createIfMissing为False，无法创建新路径")
                End If
                ' With an empty object, an ordinary property path finds nothing below, so the
                ' value is written through CreatePathAndSetValue.
                jsonObject = New JObject()
            Else
                jsonObject = JToken.Parse(json)
            End If

            ' 查找节点
            Dim node As JToken = jsonObject.SelectToken(jsonPath)

            ' SelectToken expects at most one match; a wildcard that hits several nodes makes it
            ' throw, which surfaces as the wrapped ArgumentException, so multi-node writes belong
            ' to SetJsonValues.
            If node IsNot Nothing Then
                ' 节点存在，更新值
                Dim newValue As JToken = ParseValueToJToken(value, forceString)
                ' ✅ 应用修改模式（需要传入oldToken）
                newValue = ApplyModifyMode(newValue, node, value, modifyMode)
                ' Replace swaps the node inside its parent, so the change is visible when the
                ' whole tree is serialized below.
                node.Replace(newValue)
            Else
                ' 节点不存在，尝试创建
                If createIfMissing Then
                    ' modifyMode is not passed on here, because a missing node has no old value to
                    ' combine with.
                    CreatePathAndSetValue(jsonObject, jsonPath, value, forceString)
                Else
                    Throw New ArgumentException($"路径不存在: {path}")
                End If
            End If

            ' Formatting.None returns compact single-line JSON, whatever the input's formatting
            ' was.
            Return jsonObject.ToString(Formatting.None)
        Catch ex As Exception
            ' Every failure, including the ArgumentExceptions thrown above, is wrapped again, so
            ' the inner message appears after the prefix.
            Throw New ArgumentException($"设置值失败: {ex.Message}")
        End Try
    End Function


    ''' <summary>
    ''' 智能批量设置多个JSON值（支持单路径单值、单路径多值、多路径多值对应）
    ''' 对应接口：SetJsonValues
    ''' </summary>
    ''' <param name="json">JSON字符串</param>
    ''' <param name="paths">路径列表，多个用|或,分隔，如：users[0].name|users[0].age</param>
    ''' <param name="values">值数组（object类型，支持任意JSON类型）或批量操作 [System.Array]["v1", "v2"]\ [ListCOM]\ [字符串类型]"v1|v2|v3"
    ''' <param name="modifyMode">0=全量替换，1=后面追加(旧值后追加新的),2=前面新增(新值位于旧值前),基本支持所有字段的实时追加/新增,如果要追加多个值用[字符串类型]"v1|v2|v3"或者[ListCOM]的方式进行传参,modify参数为3时，会进行数字递增[0,1,2...x]</param>
    ''' <returns>更新后的JSON字符串</returns>
    ''' <remarks>
    ''' 支持模式：
    ''' 1. 单路径单值：paths="users[0].name", values=["张三"]
    ''' 2. 单路径多值（通配符）：paths="users[*].score", values="90|95|88"
    ''' 3. 多路径对应多值：paths="users[0].name|users[0].age", values=["张三", "25"]
    ''' 
    ''' 高级特性：
    ''' - 通配符展开：自动收集所有匹配项
    ''' - 数量匹配：多路径时值必须一一对应，单路径时可用多值
    ''' </remarks>
    Public Function SetJsonValues(json As String, paths As String, values As Object,
                        Optional createIfMissing As Boolean = True,
                        Optional forceString As Boolean = True, Optional modifyMode As Integer = 0) As String Implements IJsonCOM.SetJsonValues
        ' The shape of values decides the mode: Nothing or a non-array object means one value
        ' shared by every path, and an Array means one value per path by position.
        Try
            ' 解析路径列表
            Dim pathArray As String() = ParseFieldList(paths)
            ' With no path entries the input text is returned untouched, without even being
            ' parsed.
            If pathArray.Length = 0 Then Return json

            ' ✅ 智能识别值类型
            Dim valueArray As List(Of Object)  ' ✅ 改为 Object 类型
            Dim isSinglePathMode As Boolean

            If values Is Nothing Then
                ' ✅ 支持 SetJsonValues(json, path, Nothing) - 单路径置空模式
                valueArray = New List(Of Object) From {String.Empty}
                ' Nothing clears every listed path: the empty string is reused as the value for
                ' each one.
                isSinglePathMode = True
            ElseIf TypeOf values Is Array Then
                ' ✅ 支持原生数组：object[] / string[] / int[] 等
                Dim arr As Array = DirectCast(values, Array)
                ' Multi-dimensional arrays are rejected because values are paired with paths by a
                ' single index.
                If arr.Rank <> 1 Then Throw New ArgumentException("values数组必须是一维数组")
                isSinglePathMode = False

                valueArray = New List(Of Object)()
                ' Looping from GetLowerBound to GetUpperBound also handles arrays whose first
                ' index is not zero.
                For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                    valueArray.Add(arr.GetValue(i))  ' ✅ 保持原始类型
                Next

                ' ✅ 严格单值对应：路径数量必须等于值数量
                If valueArray.Count <> pathArray.Length Then
                    ' For example two paths with three values throws here, before the JSON is
                    ' parsed.
                    Throw New ArgumentException($"路径数量({pathArray.Length})与值数量({valueArray.Count})不匹配")
                End If
            Else
                ' ✅ 单路径单值模式
                isSinglePathMode = True
                ' A string such as "90|95|88" stays one value at this point; it is only split per
                ' node further down.
                valueArray = New List(Of Object) From {values}  ' ✅ 不再强制转字符串
                ' A ListCOM is taken item by item; its first item stands for it where one value is used.
                If TypeOf values Is ListCOM.ListCOM Then valueArray = ConvertValuesToList(values).Cast(Of Object)().ToList()
            End If

            ' 解析JSON
            Dim jsonObject As JToken = JToken.Parse(json)
            ' Counts nodes written or created, across all paths; the final check below depends on
            ' it.
            Dim successCount As Integer = 0

            ' ✅ 预判：如果是递增模式，解析起始值
            Dim counter As Double = 0
            Dim isIncrementMode As Boolean = False
            ' Mode 3 numbers nodes from the first value: with "5" and users[*].id over three users
            ' the ids become 5, 6 and 7, and the counter keeps running across later paths.
            If modifyMode = 3 Then
                Dim startVal As Object = If(isSinglePathMode, valueArray(0), valueArray(0))
                ' A start value that is not a number leaves increment mode off, so mode 3 then
                ' behaves as a plain replace because ApplyModifyMode returns the new token for it.
                isIncrementMode = Double.TryParse(If(startVal Is Nothing, "", startVal.ToString()), counter)
            End If

            ' ✅ 统一循环处理每个路径
            For i As Integer = 0 To pathArray.Length - 1
                Dim path As String = pathArray(i).Trim()
                ' Blank entries are skipped and are not counted.
                If String.IsNullOrEmpty(path) Then Continue For

                ' ✅ 单值模式时取第一个元素，多值模式按索引取
                Dim currentVal As Object = If(isSinglePathMode, valueArray(0), valueArray(i))
                ' Non-string values are turned into text, so an Integer 25 becomes "25" and is
                ' parsed like any other text value.
                Dim currentValueStr As String = If(currentVal Is Nothing, "", currentVal.ToString())

                ' 构建路径
                Dim jsonPath As String = path
                If Not path.StartsWith("$") AndAlso Not path.StartsWith("[") Then
                    jsonPath = "$." & path
                End If

                ' 查找对应节点
                Try
                    ' SelectTokens supports wildcards and filters; the matches are copied to a
                    ' list before any Replace, so the tree is not changed while the query is still
                    ' being enumerated.
                    Dim nodes As IEnumerable(Of JToken) = jsonObject.SelectTokens(jsonPath)
                    Dim nodeList As List(Of JToken) = nodes.ToList()

                    If nodeList.Count = 0 Then
                        ' A missing path is created once with the current value, with no increment
                        ' or modify mode applied; with creation off it is skipped silently.
                        If createIfMissing Then
                            CreatePathAndSetValue(jsonObject, jsonPath, currentValueStr, forceString)
                            successCount += 1
                        End If
                    Else
                        ' A wildcard match takes "v1|v2|v3" or a ListCOM one value per node, in
                        ' order; nodes past the last value are left unchanged.
                        Dim nodeValues As List(Of Object) = Nothing
                        ' Increment mode ignores per-node lists. A ListCOM with more than one item
                        ' always spreads over the nodes, but a pipe string is split only when the
                        ' path matched more than one node, so on a single node "a|b" is written
                        ' literally.
                        If isSinglePathMode AndAlso Not isIncrementMode Then
                            If TypeOf values Is ListCOM.ListCOM AndAlso valueArray.Count > 1 Then nodeValues = valueArray
                            If nodeList.Count > 1 AndAlso TypeOf values Is String AndAlso CStr(values).Contains("|") Then
                                ' Only "|" splits here, not ",": users[*].score with "90|95|88" on
                                ' two users sets 90 and 95, and 88 is unused.
                                nodeValues = CStr(values).Split("|"c).Select(Function(v) CObj(v.Trim())).ToList()
                            End If
                        End If
                        Dim nodeIndex As Integer = 0
                        ' 设置所有匹配节点（通配符支持）
                        For Each node As JToken In nodeList
                            If nodeValues IsNot Nothing Then
                                ' Running out of values stops the loop, which leaves the remaining
                                ' matched nodes as they were.
                                If nodeIndex >= nodeValues.Count Then Exit For
                                currentValueStr = If(nodeValues(nodeIndex) Is Nothing, "", nodeValues(nodeIndex).ToString())
                                nodeIndex += 1
                            End If
                            ' ✅ 创建新Token
                            Dim newToken As JToken
                            If isIncrementMode Then
                                newToken = ParseValueToJToken(counter.ToString(), False)
                                ' The counter advances once per written node, not once per path.
                                counter += 1
                            Else
                                newToken = ParseValueToJToken(currentValueStr, forceString)
                                ' Mode 0 skips ApplyModifyMode entirely; modes 1 and 2 join the
                                ' new value with the node's old text.
                                If modifyMode <> 0 Then
                                    newToken = ApplyModifyMode(newToken, node, currentValueStr, modifyMode)
                                End If
                            End If

                            ' ✅ 强制深拷贝：确保Token未被附加，避免InvalidOperation
                            node.Replace(newToken.DeepClone())
                            ' Counts each node actually replaced, so an empty nodeValues list for
                            ' a path contributes nothing.
                            successCount += 1
                        Next
                    End If
                Catch ex As Exception
                    ' In array mode a failing path is skipped and the rest are still applied; in
                    ' single-value mode the error propagates.
                    If Not isSinglePathMode Then Continue For
                    Throw
                End Try
            Next

            ' For example every path missing with createIfMissing False ends here.
            If successCount = 0 Then Throw New ArgumentException("所有路径均未找到或设置失败，请检查路径语法")
            Return jsonObject.ToString(Formatting.None)

        Catch ex As ArgumentException
            ' ArgumentExceptions pass through with their own message; other errors, such as
            ' invalid JSON, get the batch prefix.
            Throw
        Catch ex As Exception
            Throw New ArgumentException($"批量设置值失败: {ex.Message}")
        End Try
    End Function
    ''' <summary>
    ''' 设置多个唯一匹配的JSON值（支持路径匹配和多值设置）
    ''' 对应接口：SetJsonValuesToMatches
    ''' 可处理：获取当前路径下节点并赋值/获取固定路径节点并赋值
    ''' </summary>
    ''' <param name="json">原始JSON字符串</param>
    ''' <param name="pathPattern">路径模式（可以是精确路径或表达式查询，仿正则）</param>
    ''' <param name="values">值集合（支持ArrayList、字符串、字符串集合等）</param>
    ''' <param name="strictMatch">是否严格匹配（true=节点数必须等于值数量，false=宽松模式）</param>
    ''' <param name="modifyMode">0=全量替换，1=后面追加(旧值后追加新的),2=前面新增(新值位于旧值前),基本支持所有字段的实时追加/新增,如果要追加多个值用[字符串类型]"v1|v2|v3"或者[ListCOM]的方式进行传参,modify参数为3时，会进行数字递增[0,1,2...x]</param>
    '''<returns>更新后的完整JSON字符串</returns>
    ''' <remarks>
    ''' 支持的路径模式：
    ''' 1. 固定数组路径：$.users[0].tags[0] 到 $.users[0].tags[4]
    ''' 2. 数组子节点路径：$.users[0].tags.* （会匹配所有子节点）
    ''' 3. 表达式查询：$.users[?(@.role=='学生')].tags.* 
    ''' 4. 递归下降+条件：$..users[?(@.role=='老师')].tags.*
    ''' 
    ''' 支持的值类型：
    ''' - 单个值：setJsonValuesToMatches(json, path, "物理|化学|生物", true)
    ''' - 多个值：setJsonValuesToMatches(json, path, _DLLset_keywords, true)
    ''' - 字符串数组：setJsonValuesToMatches(json, path, new String() {"物理","化学"}, true)
    ''' 
    ''' 使用场景：
    ''' 1. 批量给所有学生添加相同标签：
    '''    $..users[?(@.role=='学生')].tags.*
    ''' 2. 批量给每个学生添加不同标签：
    '''    $..users[?(@.role=='学生')].tags.*
    ''' 3. 通配符：匹配路径下的所有元素
    ''' 
    ''' 重要说明：
    ''' 当要设置的值超过了路径下已存在的节点数量时，根据strictMatch参数决定是否报错
    ''' strictMatch=false(需要严格匹配的时候，才加上这个，否则不要加这个参数) 并且值赶超了路径下已存在的节点的时候，超出的部分将按顺序，添加成为新节点,同时也是加到路径下的
    ''' 所以不需要考虑节点的添加，而是节点的添加是框架自动处理的，我们不需要写代码 只需要添加值就行
    ''' </remarks>
    Public Function SetJsonValuesToMatches(json As String, pathPattern As String, values As Object, Optional strictMatch As Boolean = False, Optional modifyMode As Integer = 0) As String Implements IJsonCOM.SetJsonValuesToMatches
        ' Values are paired with matched nodes by position; values beyond the node count are
        ' appended to the array that holds the last match.
        Try
            ' 解析JSON
            Dim jsonObject As JToken = JToken.Parse(json)

            ' 规范化路径
            Dim jsonPath As String = pathPattern
            ' Only a leading $ is recognized here, so any other path, including one starting with
            ' [, is prefixed with "$.".
            If Not jsonPath.StartsWith("$") Then jsonPath = "$." & jsonPath

            ' 查找所有匹配的节点
            Dim nodes As List(Of JToken) = jsonObject.SelectTokens(jsonPath).ToList()

            If nodes.Count = 0 Then
                ' No node is created here, so a pattern must match at least one existing node.
                Throw New ArgumentException($"路径未匹配到任何节点: {pathPattern}")
            End If
            Dim valueArray As List(Of String) = ConvertValuesToList(values)
            ' For example Nothing, an empty string or an empty ListCOM all end here.
            If valueArray.Count = 0 Then Throw New ArgumentException("值集合不能为空")

            ' 严格匹配检查
            If strictMatch AndAlso nodes.Count <> valueArray.Count Then
                ' With strictMatch, three matched tags and two values fail, and no change is made.
                Throw New ArgumentException($"匹配节点数({nodes.Count})与值数量({valueArray.Count})不一致")
            End If

            ' ✅ 预计算：如果是递增模式，先解析起始值
            Dim counter As Double = 0
            Dim isIncrementMode As Boolean = False
            ' The first value is the start of the count, and later values only decide how many
            ' nodes are numbered.
            If modifyMode = 3 Then isIncrementMode = Double.TryParse(If(valueArray.Count > 0, valueArray(0), ""), counter)

            ' 记录最后一个节点所在的数组，用于添加超出的值
            Dim lastParentArray As JArray = TryCast(nodes(nodes.Count - 1).Parent, JArray)

            ' 按顺序设置值
            For i As Integer = 0 To Math.Min(nodes.Count, valueArray.Count) - 1
                ' The loop bound is the smaller count, so in loose mode, when there are fewer
                ' values than nodes, the trailing nodes stay unchanged.
                Dim node As JToken = nodes(i)

                ' ✅ 修复1: 创建新Token时保留 modifyMode
                Dim newToken As JToken
                If isIncrementMode Then
                    newToken = ParseValueToJToken(counter.ToString(), False)
                    counter += 1
                Else
                    ' Values are always parsed with forceString False here; this method has no
                    ' such option.
                    newToken = ParseValueToJToken(valueArray(i), False)

                    ' ✅ 修复2: 非递增模式时才应用原modifyMode逻辑
                    If modifyMode <> 0 Then
                        newToken = ApplyModifyMode(newToken, node, valueArray(i), modifyMode)
                    End If
                End If

                ' Each newToken is built fresh in this iteration, so it can be attached directly
                ' without cloning.
                node.Replace(newToken)
            Next

            ' 超出节点数量的值按顺序添加为新节点
            If valueArray.Count > nodes.Count AndAlso lastParentArray IsNot Nothing Then
                ' The target array is captured before any Replace, because a replaced node loses
                ' its parent. With tags ["x","y"], path tags.* and "a|b|c", both items are
                ' replaced and c is appended; if the last match is not an array element, extra
                ' values are dropped.
                For i As Integer = nodes.Count To valueArray.Count - 1
                    If isIncrementMode Then
                        lastParentArray.Add(ParseValueToJToken(counter.ToString(), False))
                        ' Appended items continue the count, so the numbering stays sequential
                        ' past the original nodes.
                        counter += 1
                    Else
                        lastParentArray.Add(ParseValueToJToken(valueArray(i), False))
                    End If
                Next
            End If

            Return jsonObject.ToString(Formatting.None)
        Catch ex As Exception
            ' Every failure, including the checks above, is reported with the batch prefix.
            Throw New ArgumentException($"批量设置值失败: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' 为数组中的每个对象添加序号字段
    ''' 对应接口：AddSequenceFieldToArray
    ''' </summary>
    ''' <param name="json">JSON字符串</param>
    ''' <param name="arrayPath">数组路径，为空则处理根数组</param>
    ''' <param name="fieldName">序号字段名</param>
    ''' <param name="startValue">起始值</param>
    ''' <param name="step2">步长</param>
    ''' <param name="overwrite">是否覆盖已存在的序号字段</param>
    ''' <param name="forceString">是否将序号值作为字符串处理</param>
    ''' <returns>更新后的JSON</returns>
    Public Function AddSequenceFieldToArray(json As String, Optional arrayPath As String = "",
                                      Optional fieldName As String = "seq",
                                      Optional startValue As Integer = 1,
                                      Optional step2 As Integer = 1,
                                      Optional overwrite As Boolean = False,
                                      Optional forceString As Boolean = True) As String Implements IJsonCOM.AddSequenceFieldToArray
        ' Numbers each object in one array by its position: the value is startValue plus index
        ' times step2.
        Try
            Dim jsonObject As JToken = JToken.Parse(json)
            Dim targetPath As String

            ' 确定目标数组路径
            If String.IsNullOrEmpty(arrayPath) Then
                ' An empty path means the JSON root itself must be the array.
                targetPath = "$"
            Else
                targetPath = If(arrayPath.StartsWith("$"), arrayPath, "$." & arrayPath)
            End If

            ' 查找数组节点
            Dim arrayNode As JToken = jsonObject.SelectToken(targetPath)
            ' TryCast turns a non-array match into Nothing, so objects and scalars get the same
            ' error as a missing path.
            Dim jArray As JArray = TryCast(arrayNode, JArray)

            If jArray Is Nothing Then
                Throw New ArgumentException($"未找到数组路径或不是数组: {arrayPath}")
            End If

            ' 如果数组为空，直接返回
            If jArray.Count = 0 Then Return json

            ' 遍历数组中的每个对象
            For i As Integer = 0 To jArray.Count - 1
                ' Items that are not objects are skipped but still use up their index: in [{}, 5,
                ' {}] with the defaults the two objects get 1 and 3.
                Dim item As JObject = TryCast(jArray(i), JObject)
                If item Is Nothing Then Continue For

                ' 检查是否已存在序号字段
                If item.ContainsKey(fieldName) AndAlso Not overwrite Then Continue For

                ' 计算序号值
                Dim seqValue As Integer = startValue + (i * step2)

                ' 设置序号字段
                If forceString Then
                    ' With startValue 10 and step2 5, items 0, 1 and 2 get "10", "15" and "20" as
                    ' strings.
                    item(fieldName) = New JValue(seqValue.ToString())
                Else
                    ' Without forceString the number is stored as a 64-bit integer JSON value.
                    item(fieldName) = New JValue(CLng(seqValue))
                End If
            Next

            Return jsonObject.ToString(Formatting.None)
        Catch ex As Exception
            Throw New ArgumentException($"添加序号字段失败: {ex.Message}")
        End Try
    End Function


    ''' <summary>
    ''' 修改模式迁移样板
    ''' 规则：
    ''' 1. mode=0(全量替换)：直接返回新Token
    ''' 2. mode=1(后面追加)：字符串相加，旧+新
    ''' 3. mode=2(前面新增)：字符串相加，新+旧
    ''' 4. 类型不匹配时降级为替换
    ''' </summary>
    ''' <param name="newToken">要设置的新Token</param>
    ''' <param name="oldToken">原节点的旧Token</param>
    ''' <param name="rawValue">原始字符串值（用于日志）</param>
    ''' <param name="mode">修改模式（0/1/2）</param>
    ''' <returns>处理后的Token</returns>
    ''' <summary>
    ''' 应用修改模式（支持0/1/2）
    ''' </summary>
    ''' <param name="newToken">要设置的新Token</param>
    ''' <param name="oldToken">原有Token（用于追加/新增模式）</param>
    ''' <param name="rawValue">原始值字符串</param>
    ''' <param name="mode">修改模式：0=全量替换，1=后面追加，2=前面新增</param>
    ''' <returns>处理后的Token</returns>
    ''' <remarks>
    ''' 仅对字符串类型生效，对应C#原型设计
    ''' mode=1: oldToken._value + newToken._value（旧后新）
    ''' mode=2: newToken._value + oldToken._value（新前旧）
    ''' </remarks>
    Private Function ApplyModifyMode(newToken As JToken, oldToken As JToken, rawValue As String, mode As Integer) As JToken
        ' mode=0或参数为空，直接返回新Token
        If mode = 0 OrElse oldToken Is Nothing Then Return newToken

        ' 仅字符串类型支持追加/新增（与迁移样板一致）
        If mode = 1 OrElse mode = 2 Then
            ' 提取原值（确保为字符串）
            Dim oldStr As String = ""
            ' A string old value is used without quotes, so "Hello" joins as Hello.
            If oldToken.Type = JTokenType.String Then
                oldStr = oldToken.Value(Of String)()
            Else
                ' Other old values join as their compact JSON text: 5 gives 5, and ["a"] gives
                ' ["a"], so the result is always a string.
                oldStr = oldToken.ToString(Formatting.None)
            End If

            ' 提取新值（确保为字符串）
            Dim newStr As String = rawValue
            ' A non-string new token falls back to the text as passed: old 5 with new 3 in mode 1
            ' gives the string "53". Mode 3 and other values return newToken unchanged.
            If newToken.Type = JTokenType.String Then
                newStr = newToken.Value(Of String)()
            End If

            ' 拼接字符串
            If mode = 1 Then
                ' 后面追加：旧值在前，新值在后
                Return New JValue(oldStr & newStr)
            Else
                ' 前面新增：新值在前，旧值在后
                Return New JValue(newStr & oldStr)
            End If
        End If

        ' 其他类型直接替换
        Return newToken
    End Function

#Region "Token实用方法"
    ''' <summary>
    ''' Produces the string list that the batch setters pair with nodes; every branch converts null
    ''' items to "".
    ''' </summary>
    Private Function ConvertValuesToList(values As Object) As List(Of String)
        Dim result As New List(Of String)()

        ' Nothing yields an empty list, which SetJsonValuesToMatches rejects as an empty value
        ' set.
        If values Is Nothing Then Return result

        ' A ListCOM is read by index from 0 to Count - 1, in its own order.
        If TypeOf values Is ListCOM.ListCOM Then
            ' ListCOM类型
            Dim lst As ListCOM.ListCOM = CType(values, ListCOM.ListCOM)
            For i As Integer = 0 To lst.Count - 1
                result.Add(If(lst(i)?.ToString(), ""))
            Next
        ElseIf values.GetType().IsArray Then
            ' 数组类型（包括 string() ）
            Dim arr As Array = CType(values, Array)
            ' Any array type, including string() and Integer(), is flattened one element at a
            ' time.
            For Each element As Object In arr
                result.Add(If(element?.ToString(), ""))
            Next
        ElseIf TypeOf values Is String Then
            ' 单个字符串：可能是 "a|b|c" 或 "a,b,c"，也可能是单个值
            Dim str As String = values.ToString()
            ' An empty string yields no values rather than one empty value.
            If String.IsNullOrEmpty(str) Then Return result

            ' 如果是 JSON 数组格式（如 "[a,b,c]"），尝试解析
            If str.StartsWith("[") AndAlso str.EndsWith("]") Then
                ' "[\"a\",1]" gives a and 1, because a string JValue converts to text without
                ' quotes. Text such as [a,b] does not parse, so it falls through and the comma
                ' split gives [a and b].
                Try
                    Dim jArr As JArray = JArray.Parse(str)
                    For Each item As JToken In jArr
                        result.Add(If(item?.ToString(), ""))
                    Next
                    Return result
                Catch
                    ' 解析失败，继续按分隔符处理
                End Try
            End If

            ' 按 | 分割
            If str.Contains("|") Then
                ' "|" is checked before ",", so "a,b|c" gives a,b and c.
                result.AddRange(str.Split("|"c).Select(Function(s) s.Trim()))
                Return result
            End If

            ' 按 , 分割
            If str.Contains(",") Then
                result.AddRange(str.Split(","c).Select(Function(s) s.Trim()))
                Return result
            End If

            ' 单个值
            result.Add(str)

        ElseIf TypeOf values Is IEnumerable(Of Object) Then
            ' 泛型集合
            For Each item As Object In CType(values, IEnumerable(Of Object))
                ' A List(Of String) matches here through covariance; a List(Of Integer) does not
                ' and falls to the last branch as one value.
                result.Add(If(item?.ToString(), ""))
            Next
        Else
            ' 单个值
            result.Add(values.ToString())
        End If

        ' A plain number or other object reaches here as a single string from its ToString.
        Return result
    End Function
    ''' <summary>
    ''' 清空数组或对象中的所有值（置空）
    ''' 对应接口：ClearJsonValues
    ''' </summary>
    ''' <param name="json">JSON字符串</param>
    ''' <param name="pathPattern">路径模式</param>
    ''' <returns>清空后的JSON</returns>
    Public Function ClearJsonValues(json As String, Optional pathPattern As String = "$") As String Implements IJsonCOM.ClearJsonValues
        ' Keeps the shape of the matched nodes and blanks their leaf values; it never removes keys
        ' or array items.
        Try
            Dim jsonObject As JToken = JToken.Parse(json)

            ' 查找匹配的节点
            Dim nodes As IEnumerable(Of JToken)
            ' An empty pattern defaults to the root, which blanks every leaf in the document.
            Dim jsonPath As String = If(String.IsNullOrEmpty(pathPattern), "$", pathPattern)

            If Not jsonPath.StartsWith("$") AndAlso Not jsonPath.StartsWith("[") Then
                jsonPath = "$." & jsonPath
            End If

            ' Matches are copied to a list first, because clearing replaces tokens in the tree
            ' being queried.
            nodes = jsonObject.SelectTokens(jsonPath).ToList()

            For Each node As JToken In nodes
                ' Several matches are each cleared in turn, so clearing a container that an
                ' earlier match already covered changes nothing new.
                ClearTokenValues(node)
            Next

            Return jsonObject.ToString(Formatting.None)
        Catch ex As Exception
            Throw New ArgumentException($"清空值失败: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Recurses through containers: {"a":1,"b":[2,{"c":true}]} becomes {"a":"","b":["",{"c":""}]},
    ''' with numbers, booleans and nulls all becoming empty strings.
    ''' </summary>
    Private Sub ClearTokenValues(token As JToken)
        If TypeOf token Is JObject Then
            ' 清空对象的所有属性值
            For Each prop As JProperty In CType(token, JObject).Properties().ToList()
                ' Nested objects and arrays are recursed into, so the structure is kept and only
                ' leaf values become "".
                If prop.Value.Type = JTokenType.Object OrElse prop.Value.Type = JTokenType.Array Then
                    ClearTokenValues(prop.Value)
                Else
                    ' Assigning prop.Value keeps the key and its position in the object.
                    prop.Value = New JValue("")
                End If
            Next
        ElseIf TypeOf token Is JArray Then
            ' 清空数组的所有元素
            For Each item As JToken In CType(token, JArray).ToList()
                ' ToList takes a snapshot, since replacing an element during the loop would change
                ' the array being enumerated.
                ClearTokenValues(item)
            Next
        ElseIf TypeOf token Is JValue AndAlso token.Parent IsNot Nothing Then
            ' Array elements and other attached values are replaced in their parent; a root value
            ' with no parent, such as the whole document 5, is left as it is.
            token.Replace(New JValue(""))
        End If
    End Sub

    ''' <summary>
    ''' 智能批量删除JSON值 - 同时支持指定数组下标、删除整个数组/对象、删除单个属性
    ''' 对应接口：DeleteJsonValue
    ''' </summary>
    ''' <param name="json">原始JSON字符串</param>
    ''' <param name="paths">路径列表，多个路径用|或,分隔，支持通配符</param>
    ''' <returns>删除后的完整JSON字符串</returns>
    ''' <remarks>
    ''' 支持的路径格式：
    ''' 1. 指定数组下标：users[0].tags[1] → 删除tags数组中第2个元素
    ''' 2. 通配符路径：$.users[?(@.id=='u_003')].tags.* → 删除tags下所有元素
    ''' 3. 删除整个数组：users → 完全删除users字段
    ''' 4. 删除对象属性：config.enabled → 删除enabled字段
    ''' </remarks>
    Public Function DeleteJsonValue(json As String, paths As String) As String Implements IJsonCOM.DeleteJsonValue
        ' Removes every node matched by each path, but reports an error when nothing at all was
        ' removed.
        Try
            ' ① 解析JSON
            Dim jsonObject As JToken = JToken.Parse(json)

            ' ② 解析路径列表（支持多路径，用|或,分隔）
            Dim pathArray As String() = ParseFieldList(paths)
            ' No path entries returns the input text as given.
            If pathArray.Length = 0 Then Return json

            ' ③ 标记是否实际删除了内容
            Dim deletedCount As Integer = 0

            ' ④ 遍历每个路径
            For Each path As String In pathArray
                Dim trimmedPath As String = path.Trim()
                ' Blank entries are skipped.
                If String.IsNullOrEmpty(trimmedPath) Then Continue For

                ' ✅ 修复1: 统一规范化路径
                Dim jsonPath As String = trimmedPath
                If Not trimmedPath.StartsWith("$") AndAlso Not trimmedPath.StartsWith("[") Then
                    jsonPath = "$." & trimmedPath
                End If

                Try
                    ' ✅ 修复2: 使用SelectTokens支持通配符，并获取所有匹配节点
                    Dim nodes As IEnumerable(Of JToken) = jsonObject.SelectTokens(jsonPath)
                    Dim nodeList As List(Of JToken) = nodes.ToList()
                    ' A path with no match is skipped; only the total count decides whether the
                    ' call fails.
                    If nodeList.Count = 0 Then Continue For

                    ' ✅ 修复3: 将所有匹配的节点转换为可删除的目标
                    Dim targets As New List(Of JToken)()
                    ' Each match is mapped to the token that can be detached from its container.
                    For Each node As JToken In nodeList
                        ' 节点已在外部被删除，跳过
                        If node.Parent Is Nothing Then Continue For

                        ' A value inside an object is removed through its JProperty, so
                        ' config.enabled drops the whole enabled key rather than leaving a key
                        ' with no value.
                        If TypeOf node.Parent Is JProperty Then
                            ' ✅ 修复4: 如果父Token是属性，则返回属性本身用于删除
                            targets.Add(node.Parent)
                        Else
                            targets.Add(node)
                        End If
                    Next

                    ' ✅ 修复5: 去重并逆序删除（避免删除时节点移位）
                    Dim distinctTargets As List(Of JToken) = targets.Distinct().ToList()
                    ' Distinct compares token references, so a property reached twice, for example
                    ' through recursive descent, is removed only once.
                    distinctTargets.Reverse()

                    ' ✅ 修复6: 执行删除
                    For Each target As JToken In distinctTargets
                        If target.Parent IsNot Nothing Then
                            ' A target already detached earlier in this pass has no parent, so it
                            ' is skipped and not counted.
                            target.Remove()
                            deletedCount += 1
                        End If
                    Next
                Catch ex As Exception
                    ' A path that throws, such as one with bad syntax, is skipped silently, and
                    ' the other paths still run.
                    Continue For
                End Try
            Next

            ' ⑤ 如果删除操作全失败，抛出异常
            If deletedCount = 0 Then
                ' For example all paths missing, or all failing, ends here even if the JSON was
                ' valid.
                Throw New ArgumentException("所有路径均未找到或删除失败，请检查路径语法")
            End If

            Return jsonObject.ToString(Formatting.None)
        Catch ex As ArgumentException
            ' This keeps the all-failed message unwrapped; errors such as invalid input JSON get
            ' the delete prefix.
            Throw
        Catch ex As Exception
            Throw New ArgumentException($"删除失败: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' 检查指定路径是否存在
    ''' 对应接口：ExistsPath
    ''' </summary>
    ''' <param name="json">JSON字符串</param>
    ''' <param name="path">路径</param>
    ''' <returns>路径是否存在</returns>
    Public Function ExistsPath(json As String, path As String) As Boolean Implements IJsonCOM.ExistsPath
        ' Every failure is turned into False instead of an exception.
        Try
            Dim jsonObject As JToken = JToken.Parse(json)
            Dim jsonPath As String = path

            ' 确保路径以$开头
            If Not path.StartsWith("$") AndAlso Not path.StartsWith("[") Then
                jsonPath = "$." & path
            End If

            ' SelectToken throws when a path matches several nodes, so a wildcard with more than
            ' one match reports False.
            Dim node As JToken = jsonObject.SelectToken(jsonPath)
            ' A property holding JSON null yields a null-typed token, not Nothing, so it counts as
            ' existing.
            Return node IsNot Nothing
        Catch
            ' Invalid JSON, invalid path syntax and a Nothing path all end up as False.
            Return False
        End Try
    End Function

#End Region


End Class
End Namespace
