' Wraps a Newtonsoft JObject as a COM-visible object so that VBA-style callers can read, query,
' edit, filter, sort and reshape JSON. Instance members all work on the one JObject held in _jobj.
' Methods that return JsonObject either return Me for chaining or wrap a new or cloned JObject.
' Reads go through JSONPath selection and then through one of several converters, which turn
' tokens into strings, Doubles, Booleans, Nothing, COM collections, zero-based arrays or nested
' wrappers. Writes pass through ParseValueToJToken, and when a path is absent,
' CreatePathAndSetValue builds the missing objects and arrays first. AddRange can instead pull
' form JSON through the shared CDP client, which is Nothing until SetSharedCdp runs.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports VelreDex.CDPWebSocket
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace JsonCOM

    ''' <summary>
    ''' JSON对象COM接口实现 - 对应JObject
    ''' </summary>
    <ComVisible(True)>
    <Guid("D4E5F6A7-B8C9-0123-4567-890123DEFABC")>
    <ClassInterface(ClassInterfaceType.None)>
    <ProgId("VelreDex.JsonObject")>
    Public Class JsonObject
        Implements IJsonObject

        ''' <summary>
        '''  从浏览器与 Chrome 开发者工具协议 (CDP) 进行交互的 WebSocket 客户端（支持连接到新打开的所有标签页，并行处理，支持子iframe）
        ''' </summary>
        Shared _sharedCdp As CDPWebSocket.CDPWebSocket
        ''' <summary>
        ''' The wrapped document. The Friend constructor stores the caller's JObject itself rather
        ''' than a copy, so edits made through either reference show in both. ConvertJTokenToCom
        ''' relies on this to hand out live views of nested objects.
        ''' </summary>
        Private _jobj As JObject

        Public Sub New()
            _jobj = New JObject()
        End Sub

        ''' <summary>
        ''' Stores the given JObject as is. Used internally to wrap nested objects, filtered
        ''' results, sorted results and deep clones.
        ''' </summary>
        Friend Sub New(jobj As JObject)
            _jobj = jobj
        End Sub

        ''' <summary>
        ''' Sets the one client used by every instance. AddRange with an empty string reads through
        ''' Cdp, so without this call the Nothing client fails and the failure is rethrown as an
        ''' AddRange error.
        ''' </summary>
        Public Shared Sub SetSharedCdp(cdp As CDPWebSocket.CDPWebSocket)
            _sharedCdp = cdp
        End Sub
        Public Shared ReadOnly Property Cdp As CDPWebSocket.CDPWebSocket
            Get
                Return _sharedCdp
            End Get
        End Property
        Friend ReadOnly Property InternalObject As JObject
            Get
                Return _jobj
            End Get
        End Property
        ''' <summary>
        ''' Direct single-key lookup, unlike GetValue, which treats the key as a JSONPath. Getting a
        ''' missing key returns Nothing; setting a missing key adds it, and setting an existing one
        ''' replaces it. Values pass through ConvertComToJToken, so an Integer 5 is stored as the
        ''' Double 5.0, and a JsonObject argument contributes its inner JObject.
        ''' </summary>
        Public Property Item(key As String) As Object
            Get
                If _jobj(key) Is Nothing Then Return Nothing
                Return ConvertJTokenToCom(_jobj(key)) ' 关键：动态转换为实际类型
            End Get
            Set(value As Object)
                _jobj(key) = ConvertComToJToken(value)
            End Set
        End Property
        Public ReadOnly Property Count As Integer Implements IJsonObject.Count
            Get
                Return _jobj.Count
            End Get
        End Property
        ''' <summary>
        ''' Returns a Microsoft.VisualBasic Collection, which COM callers index from 1. It holds the
        ''' property names in document order.
        ''' </summary>
        Public ReadOnly Property Keys As Object Implements IJsonObject.Keys
            Get
                Dim colKeys = New Collection()
                For Each name In _jobj.Properties().Select(Function(p) p.Name)
                    colKeys.Add(name)
                Next
                Return colKeys
            End Get
        End Property

        Public ReadOnly Property HasValues As Boolean Implements IJsonObject.HasValues
            Get
                Return _jobj.HasValues
            End Get
        End Property

        Public Function ContainsKey(key As String) As Boolean Implements IJsonObject.ContainsKey
            Return _jobj.ContainsKey(key)
        End Function

        ''' <summary>
        ''' The key is passed to SelectToken, so "a.b" reads property b nested in a, and "items[0]"
        ''' reads an array element. A missing path yields Nothing, and so does a stored JSON null
        ''' after conversion. SelectToken raises an error when the path matches more than one token.
        ''' </summary>
        Public Function GetValue(key As String) As Object Implements IJsonObject.GetValue
            Dim token = _jobj.SelectToken(key)
            If token Is Nothing Then Return Nothing
            Return ConvertJTokenToCom(token) ' 关键：动态转换为实际类型
        End Function

        ''' <summary>
        ''' Returns False both when the path is missing and when the value is JSON null, because
        ''' GetValue yields Nothing in each case; for {"a":null} and key "a", the result is False.
        ''' Any exception from GetValue, such as a multi-match path, is swallowed into False.
        ''' </summary>
        Public Function TryGetValue(key As String, ByRef value As Object) As Boolean Implements IJsonObject.TryGetValue
            Try
                value = GetValue(key)
                Return value IsNot Nothing
            Catch ex As Exception
                value = Nothing
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Adds through JObject.Add, which raises an error if the key already exists; use Item to
        ''' overwrite. Returns Me for chaining.
        ''' </summary>
        Public Function Add(key As String, value As Object) As JsonObject Implements IJsonObject.Add
            _jobj.Add(key, ConvertComToJToken(value))
            Return Me
        End Function

        ''' <summary>
        ''' Merges the top-level properties of another JSON object into this one. The source text is
        ''' jsonString or, when that is empty, the browser form matched by baseSelector. An array
        ''' input contributes only its first element, which must be an object. With clearFirst, the
        ''' current properties are removed first; otherwise same-name fields are overwritten and the
        ''' rest kept. Any failure, including parse errors, is rethrown as an ArgumentException
        ''' carrying only the original message.
        ''' </summary>
        Public Function AddRange(Optional jsonString As String = "", Optional clearFirst As Boolean = False, Optional baseSelector As String = "form[id]") As IJsonObject Implements IJsonObject.AddRange
            Try
                '获取JSON字符串
                If String.IsNullOrEmpty(jsonString) Then
                    ' The frame switch is issued before SerializeForm reads the form matching
                    ' baseSelector. The returned text then goes through the same parsing as
                    ' caller-supplied JSON.
                    Cdp.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                    jsonString = Cdp.SerializeForm(baseSelector, "", "", True, True, 0.0F, "")
                End If
                ' 解析输入字符串
                Dim parsedToken = JToken.Parse(jsonString)
                Dim otherObj As JObject = Nothing

                ' 处理三种JSON格式
                If parsedToken.Type = JTokenType.Object Then
                    otherObj = CType(parsedToken, JObject)
                ElseIf parsedToken.Type = JTokenType.Array Then
                    Dim otherArray = CType(parsedToken, JArray)

                    ' 取数组第一个有效对象（序列化表单通常只返回一个对象）
                    If otherArray.Count > 0 AndAlso otherArray(0).Type = JTokenType.Object Then
                        otherObj = CType(otherArray(0), JObject)
                    Else
                        Throw New ArgumentException("JSON数组中未找到对象元素")
                    End If
                Else
                    Throw New ArgumentException($"JSON必须是对象或数组格式，实际为: {parsedToken.Type.ToString}")
                End If

                ' 常规合并操作（保持其他字段不变）
                ' 1. 清空或不清空目标（根据clearFirst）
                If clearFirst Then _jobj.RemoveAll()

                ' 2. 遍历合并属性（直接覆盖同名字段）
                For Each jProperty In otherObj.Properties()
                    ' 同名直接覆盖，不存在则添加
                    If _jobj.ContainsKey(jProperty.Name) Then
                        ' Values are deep-cloned, so this object holds its own copies of the
                        ' merged values. With clearFirst False, {"a":1,"b":2} merged with
                        ' {"b":3,"c":4} gives {"a":1,"b":3,"c":4}.
                        _jobj(jProperty.Name) = jProperty.Value.DeepClone()
                    Else
                        _jobj.Add(jProperty.Name, jProperty.Value.DeepClone())
                    End If
                Next

                Return Me

            Catch ex As Exception
                Throw New ArgumentException($"AddRange失败: {ex.Message}")
            End Try
        End Function

        ''' <summary>
        ''' JObject.Remove does nothing for an absent key, so removing a missing key still returns
        ''' Me without error.
        ''' </summary>
        Public Function Remove(key As String) As JsonObject Implements IJsonObject.Remove
            _jobj.Remove(key)
            Return Me
        End Function

        Public Function RemoveAll() As JsonObject Implements IJsonObject.RemoveAll
            _jobj.RemoveAll()
            Return Me
        End Function

        ''' <summary>
        ''' formatted selects indented output; the default gives compact single-line JSON.
        ''' </summary>
        Public Function ToJsonString(Optional formatted As Boolean = False) As String Implements IJsonObject.ToJsonString
            Return _jobj.ToString(If(formatted, Formatting.Indented, Formatting.None))
        End Function

        ''' <summary>
        ''' Builds a Scripting.Dictionary for COM callers through ConvertJTokenToVba. Nested objects
        ''' and arrays become compact JSON text rather than nested dictionaries, numbers become
        ''' Double, and nulls become Nothing.
        ''' </summary>
        Public Function ToDictionary() As Object Implements IJsonObject.ToDictionary
            Dim dict As New Scripting.Dictionary
            For Each prop In _jobj.Properties()
                dict.Add(prop.Name, ConvertJTokenToVba(prop.Value))
            Next
            Return dict
        End Function
        ''' <summary>
        ''' 获取指定路径的值
        ''' </summary>
        ''' <param name="path">
        ''' 路径支持：
        ''' ■ 单个字段："UserName"
        ''' ■ 单路径："orders[0].customer.name"
        ''' ■ 通配符路径："$..price" （全量递归，返回JSON数组字符串/单节点值/空字符串）
        ''' ■ 批量值中的路径可多次调用此方法：GetValueByPath(path)
        ''' </param>
        ''' <returns>找到的值（无匹配返回空字符串，单节点返回原值/JSON，多节点返回JSON数组字符串）</returns>
        Public Function GetValueByPath(path As String) As String Implements IJsonObject.GetValueByPath
            ' Returns JSON text, not a bare value. For {"a":[{"p":1},{"p":2}],"s":"x"}, path "s"
            ' returns the text with its quotes, "a[0].p" returns 1, and "$..p" returns [1,2] built
            ' from the two matches. Any exception, such as a malformed path, returns an empty
            ' string, the same as no match.
            Try
                ' 1. 兼容JSONPath格式：自动加上根节点 "$." （保留原有正常功能）
                Dim fullPath = path
                ' Bare paths get a "$." prefix, so "orders[0].id" becomes "$.orders[0].id". Paths
                ' starting with "$" or "[" are used unchanged.
                If Not path.StartsWith("$") AndAlso Not path.StartsWith("[") Then fullPath = "$." & path

                ' 2. 解析JSONPath表达式，获取所有匹配的Token（长路径路径通过Newtonsoft.Json解析支持）
                Dim tokens = _jobj.SelectTokens(fullPath)
                ' The selection is materialized once, so the count can choose the output shape
                ' without re-running the query.
                Dim tokenList As List(Of JToken) = tokens.ToList()

                ' 3. 分情况处理返回结果（完全保留原有逻辑，包括通配符节点数）
                If tokenList.Count = 0 Then
                    ' 无匹配节点：返回空字符串
                    Return ""
                ElseIf tokenList.Count = 1 Then
                    ' 单个匹配节点：返回该节点的JSON字符串
                    Return tokenList(0).ToString(Formatting.None)
                Else
                    ' 多个匹配节点：包装成JSON数组返回，让调用者自行解析
                    Dim resultArray As New JArray()
                    ' Matches are deep-cloned into the result array, so building it does not touch
                    ' the tokens still attached to _jobj.
                    For Each token In tokenList
                        resultArray.Add(token.DeepClone())
                    Next
                    Return resultArray.ToString(Formatting.None)
                End If
            Catch ex As Exception
                ' 解析失败/路径不存在：返回空字符串
                Return ""
            End Try
        End Function
        ''' <summary>
        ''' 获取指定路径的值（返回纯字符串类型，适配VBA）
        ''' </summary>
        ''' <param name="path">字段路径（支持JSONPath）</param>
        ''' <returns>Object是String的值（无匹配/解析失败返回空字符串）</returns>
        Public Function GetValueStringByPath(path As String) As String Implements IJsonObject.GetValueStringByPath
            ' Strips JSON quoting from string results: the quoted text GetValueByPath returns for
            ' a string is re-read here and returned bare. Numbers, objects, arrays and the empty
            ' no-match result come back as the JSON text unchanged, because either the re-read is
            ' not a string token or it throws and the catch falls through.
            Dim s = GetValueByPath(path)
            Try
                ' DateParseHandling.None keeps date-looking strings as String tokens, so they are
                ' returned with their exact original text instead of being turned into DateTime
                ' values.
                Dim tmp = JToken.ReadFrom(New JsonTextReader(New System.IO.StringReader(s)) With {.DateParseHandling = DateParseHandling.None})
                If tmp.Type = JTokenType.String Then Return tmp.Value(Of String)()
            Catch ex As Exception
            End Try
            Return s

        End Function
        ''' <summary>
        ''' 删除指定路径的值（支持多个路径字段，逗号分隔，彻底删除键，不只是置空）
        ''' </summary>
        ''' <param name="paths">
        ''' 路径支持：
        ''' ■ 单个字段："UserName"
        ''' ■ 单路径："orders[0].customer.name"
        ''' ■ 多个字段（逗号分隔）："Author,ReturnDate,Amount"
        ''' ■ 通配符路径："$..price" 或 "data..isSystem"
        ''' 多个路径用逗号/竖线/分号等常见符号分隔，自动去空/去首尾空格，例如："Author, ReturnDate|Amount,IsAvailable；Amount"
        ''' </param>
        ''' <returns>JsonObject：支持链式调用，返回自身</returns>
        ''' <remarks>
        ''' 字段删除方式：完整删除所有匹配的键（准确标记），不会影响其他同名路径
        ''' </remarks>
        ''' <example>
        ''' json.DeleteValueByPath("Author, ReturnDate|Amount,IsAvailable；Amount")
        ''' json.DeleteValueByPath("orders[0].customer.name")
        ''' json.DeleteValueByPath("data..isSystem")
        ''' </example>

        Public Function DeleteValueByPath(paths As String) As JsonObject Implements IJsonObject.DeleteValueByPath
            ' Removes matched entries entirely rather than setting them to null. Each path from
            ' ParseFieldList is handled in turn, so a later path sees the deletions made by
            ' earlier ones. Any error is rethrown as an ArgumentException with the original
            ' message, and deletions already made by earlier paths stay.
            Try
                ' 第一步：解析多个路径（复用已有方法，严格保留原解析逻辑）
                Dim pathArray = ParseFieldList(paths)

                ' 第二步：遍历每个路径，执行【删除（非置空）】操作
                For Each singlePath In pathArray
                    ' 1. 路径格式处理：兼容 $ / [ 开头的路径，和原有逻辑完全一致
                    Dim fullPath = singlePath
                    If Not singlePath.StartsWith("$") AndAlso Not singlePath.StartsWith("[") Then fullPath = "$." & singlePath

                    ' 2. 查找所有匹配的节点（和原逻辑一致，支持通配符）
                    Dim tokens = _jobj.SelectTokens(fullPath)
                    ' 3. 找出每个匹配节点的【键所属的属性】，彻底解决多重节点/中间节点匹配不到的问题
                    Dim propertyList As New List(Of JToken)
                    ' The SelectTokens enumeration is fully consumed into propertyList before any
                    ' removal, so the document is not modified while the query is still walking
                    ' it. A matched property value maps to its JProperty, so the key goes too. A
                    ' match whose parent is not a JProperty, such as an array element, is removed
                    ' itself. The root has no parent and is skipped.
                    For Each token In tokens
                        If token.Parent Is Nothing Then Continue For
                        ' 兼容【属性节点】和【原子节点】两种匹配情况：
                        If TypeOf token.Parent Is JProperty Then
                            ' 匹配到的是属性的 值/子节点 → 取出父属性（键）
                            propertyList.Add(token.Parent)
                        Else
                            ' 匹配到的已经是属性的【键】本身 → 直接删
                            propertyList.Add(token)
                        End If
                    Next
                    ' 4. 去重：防止同一个属性被多个节点匹配导致重复删除，【核心】
                    Dim distinctList = propertyList.Distinct().ToList()
                    ' 5. 倒序删除：避免遍历删除时集合修改异常，安全稳定
                    distinctList.Reverse()
                    ' Distinct drops repeated entries, so each token is removed once. After the
                    ' reversal, entries are removed in reverse order of matching, and the Parent
                    ' check skips any entry that is no longer attached.
                    For Each propToken In distinctList
                        If propToken.Parent IsNot Nothing Then propToken.Remove()
                    Next
                Next

                ' 第三步：返回自身，支持链式操作，和原有方法完全一致
                Return Me
            Catch ex As Exception
                ' 异常处理：删除失败时抛出清晰的错误信息
                Throw New ArgumentException($"删除失败: {ex.Message}")
            End Try
        End Function
        ''' <summary>
        ''' 【VBA 稳定调用】判断指定路径的字段是否存在
        ''' 支持普通节点、数组节点、$..xxx 通配符路径
        ''' </summary>
        ''' <param name="path">JSON 路径，如 "$.user.name"、"$..price"</param>
        ''' <returns>存在返回 True，不存在返回 False</returns>
        Public Function ExistsPath(path As String) As Boolean Implements IJsonObject.ExistsPath
            ' Reports whether SelectToken finds a token. A path matching several tokens makes
            ' SelectToken raise an error, which the catch turns into False, as it does for a
            ' malformed path. A property holding JSON null still counts as present, because its
            ' null token is not Nothing.
            Try
                Dim fullPath = path
                If Not path.StartsWith("$") AndAlso Not path.StartsWith("[") Then fullPath = "$." & path
                Return (_jobj.SelectToken(fullPath)) IsNot Nothing

            Catch
                Return False
            End Try
        End Function
        ''' <summary>
        ''' 按路径模式提取多个值，返回ListCOM集合
        ''' </summary>
        ''' <param name="pathPattern">JSONPath表达式，如"$.articles[*].title"</param>
        ''' <returns>包含所有匹配值的ListCOM对象</returns>
        ''' <remarks>
        ''' 支持的路径模式：
        ''' • "$.items[*].name" - 获取所有item的name值
        ''' • "$.orders[0,2,4].id" - 获取指定索引的订单ID
        ''' • "$.config.*" - 获取config下的所有值形成list
        ''' </remarks>
        Public Function SelectValues(pathPattern As String) As ListCOM.ListCOM Implements IJsonObject.SelectValues
            ' Each match is added as compact JSON text, so strings keep their quotes and objects
            ' stay serialized. Only a leading "$" suppresses the "$." prefix here. On any error,
            ' the list gathered so far is returned, possibly empty.
            Dim resultList As New ListCOM.ListCOM()
            Try
                ' 使用JSONPath语法选择器，兼容 path 没有根节点的情况
                Dim fullPath = pathPattern
                If Not pathPattern.StartsWith("$") Then fullPath = "$." & pathPattern

                For Each token As JToken In _jobj.SelectTokens(fullPath)
                    resultList.Add(token.ToString(Formatting.None))
                Next
            Catch ex As Exception
                ' 返回空列表
            End Try
            Return resultList
        End Function
        ''' <summary>
        ''' 过滤字段（支持多种分隔符：逗号、分号、竖线等）
        ''' </summary>
        ''' <param name="fieldList">
        ''' 要保留的字段列表，多个字段用分隔符分隔，例如：
        ''' "Author, ReturnDate|Amount,IsAvailable；Amount"
        ''' 分隔符支持：| , ; ， ；
        ''' </param>
        ''' <returns>返回新的 JsonObject 实例</returns>
        ''' <remarks>
        ''' 1. 支持一条记录过滤（最常用场景）
        ''' 2. 自动去除字段前后空格
        ''' 3. 按传入的字段顺序输出
        ''' 4. 不存在的字段给空串
        ''' </remarks>
        ''' <Example>
        ''' 保留一条日记录用法：
        ''' 
        ''' Dim single = json.FilterFields("Author, ReturnDate|Amount,IsAvailable；Amount")
        ''' 
        ''' 或对数组按条进行循环过滤用法：
        ''' Dim fullJson = New JsonArray(jsonstring)
        ''' If fullJson.IsArray Then
        '''     Dim smallJson As ListCOM
        '''     
        '''     ' 方式1：用For Each遍历（推荐）
        '''     For Each item As Object In fullJson
        '''         Set sittleJson = New JsonObject(item)
        '''         Set smallJson = sittleJson.FilterFields(col)
        '''         smallJson.ToDictionary
        '''     Next
        '''     
        '''     ' 方式2：用Count和Item循环
        '''     For i = 0 To fullJson.Count - 1
        '''         Set sittleJson = New JsonObject(fullJson(i))
        '''         Set smallJson = sittleJson.FilterFields(col)
        '''         smallJson.ToDictionary
        '''     Next
        '''     之后可以对smallJson操作
        ''' End If
        ''' </Example>
        Public Function FilterFields(fieldList As String) As JsonObject Implements IJsonObject.FilterFields
            ' Builds a new object from direct top-level key lookups, not JSONPath, in the order
            ' the names are given. The original is untouched because kept values are deep-cloned.
            ' A missing name gets an empty string. A repeated name keeps its first position, so
            ' "Amount|Title|Amount" yields Amount then Title.
            Try
                '' ========== 支持多分隔符：逗号、分号 ==========
                Dim separators = New Char() {"|"c, ","c, ";"c, "，"c, "；"c}
                ' Empty pieces are dropped before trimming, so a piece of only spaces survives as
                ' an empty name and produces an empty-string key in the result.
                Dim fields = fieldList.Split(separators, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) s.Trim()).ToArray()
                Dim filtered As New JObject()
                For Each field In fields
                    If _jobj.ContainsKey(field) Then
                        filtered(field) = _jobj(field).DeepClone()
                    Else
                        ' 不存在给空串，可按需求改
                        filtered(field) = ""
                    End If
                Next
                Return New JsonObject(filtered)
            Catch ex As Exception
                Throw New ArgumentException($"字段过滤失败: {ex.Message}")
            End Try
        End Function
        ''' <summary>
        ''' 对JSON根节点的字段（第一层）按字母顺序排序
        ''' </summary>
        ''' <param name="ascending">True=升序 (A-Z)，False=降序 (Z-A)，默认True</param>
        ''' <param name="stringComparison">字符串比较方式，默认Ordinal（区分大小写）</param>
        ''' <returns>返回新的 JsonObject 实例（排序后的结果）</returns>
        ''' <remarks>
        ''' <list type="bullet">
        ''' <item><description>只排序根节点的字段（第一层），不递归排序嵌套对象</description></item>
        ''' <item><description>如需递归排序嵌套字段，请先调用此方法排序第一层，再手动排序子层</description></item>
        ''' <item><description>排序使用LINQ的OrderBy/OrderByDescending</description></item>
        ''' </list>
        ''' </remarks>
        ''' <example>
        ''' <code>
        ''' Dim json As New JsonCom.JsonObject()
        ''' json.AddRange("{Title:""工程说明"", Author:""论文"", Amount:18.8, CustomerID:""123"", ReturnDate:""1900-01-00""}")
        ''' json.ToJsonString
        ''' MsgBox(json.ToJsonString)
        ''' ===Example1: 根节点字段按字母升序排序===
        ''' Dim sorted1 = json.SortFields(True)
        ''' MsgBox(sorted1.ToJsonString) 
        ''' ===输出: {"Amount":18.8, "Author":"论文", "CustomerID":"123", "ReturnDate":"1900-01-00", "Title":"工程说明"}  ===
        ''' ===Example2: 字段按字母降序排序 ===
        ''' Dim sorted2 = json.SortFields(False)
        ''' MsgBox(sorted2.ToJsonString) 
        ''' ===输出: {"Title":"工程说明", "ReturnDate":"1900-01-00", "CustomerID":"123", "Author":"论文", "Amount":18.8}  ===
        ''' ===Example3: 过滤+排序的链式调用 ===
        ''' Dim result = json.FilterFields("Title|Author|Amount").SortFields(True)
        ''' MsgBox(result.ToJsonString) 
        ''' ===输出: {"Amount":18.8, "Author":"论文", "Title":"工程说明"}  ===
        ''' Example3: 过滤+排序的链式调用时，FilterFields返回JsonObject，SortFields返回JsonObject对象链式继续处理 ===
        ''' </code>
        ''' </example>
        ''' <example>
        ''' <code>
        ''' ' 与FilterFields方法链式组合使用的完整例子
        ''' Dim json As New JsonObject()
        ''' json.AddRange("{Author:""论文"", Title:""工程说明"", Amount:18.8, CustomerID:""123""}")
        ''' 
        ''' ===组合过滤+排序: 只保留指定字段，并按字母排序 ===
        ''' Dim result = json.FilterFields("Title|Author|Amount").SortFields(True)
        ''' MsgBox(result.ToJsonString) ===输出: {"Amount":18.8, "Author":"论文", "Title":"工程说明"} ===
        ''' </code>
        ''' </example>
        Public Function SortFields(Optional ascending As Boolean = True, Optional stringComparison As Integer = 0) As JsonObject Implements IJsonObject.SortFields
            ' Returns a new wrapper with only the top-level order changed; stringComparison maps
            ' through CreateStringComparer. For keys "b","B","a", the default Ordinal gives B, a,
            ' b, because uppercase letters have lower code points. OrdinalIgnoreCase gives a, b,
            ' B: b and B compare equal, and OrderBy is stable, so they keep their original order.
            Try
                ' === 参数检查 ===
                ' stringComparison: 0=Ordinal(区分大小写,推荐), 1=OrdinalIgnoreCase(不区分大小写)
                '                   2=CurrentCulture, 3=CurrentCultureIgnoreCase
                Dim comparer As IComparer(Of String) = CreateStringComparer(stringComparison)
                ' === 方案一：先提取属性列表，再排序，性能好 ===
                Dim properties As List(Of JProperty) = _jobj.Properties().ToList()

                If ascending Then
                    ' 升序排序：A-Z
                    properties = properties.OrderBy(Function(p) p.Name, comparer).ToList()
                Else
                    ' 降序排序：Z-A
                    properties = properties.OrderByDescending(Function(p) p.Name, comparer).ToList()
                End If

                ' === 创建新的排序后的JObject ===
                Dim sortedObj As New JObject()
                ' Properties are added in sorted order, and JObject keeps insertion order, which
                ' is what makes the serialized output come out sorted.
                For Each prop In properties
                    sortedObj.Add(prop)
                Next

                ' === 返回排序后的新JsonObject ===
                Return New JsonObject(sortedObj)

            Catch ex As Exception
                Throw New ArgumentException($"排序失败: {ex.Message}")
            End Try
        End Function
        ''' <summary>
        ''' 获取所有路径 → 返回 COM Collection（兼容新 Office，替代废弃 VBArray）
        ''' </summary>
        Public Function GetPaths() As Object Implements IJsonObject.GetPaths
            ' 1. 用 Collection 收集路径，先放入根路径
            Dim col = New Collection()
            ' The root is listed as "$". Every descendant at any depth follows via "$..*", using
            ' Newtonsoft's Path form without the "$." prefix, so {"a":{"b":[5]}} gives "$", "a",
            ' "a.b", "a.b[0]".
            col.Add("$")
            ' 2. 遍历 JSON，所有非 root 路径存入 Collection
            For Each t In _jobj.SelectTokens("$..*")
                col.Add(t.Path)
            Next
            Return col
        End Function
        ''' <summary>
        ''' 获取第一层所有值 → 返回 COM Collection（兼容新 Office，替代废弃 VBArray）
        ''' </summary>
        Public Function Values() As Object Implements IJsonObject.Values
            ' One entry per top-level property in document order, converted by ConvertJTokenToVba,
            ' so nested containers arrive as compact JSON text.
            Dim col = New Collection()
            For Each prop In _jobj.Properties()
                col.Add(ConvertJTokenToVba(prop.Value))
            Next
            Return col
        End Function
        ''' <summary>
        ''' Unlike ToDictionary, nested objects and arrays become JsonObject and JsonArray wrappers,
        ''' so the caller can keep navigating. The JsonObject wrappers share the nested JObject.
        ''' Scalars go through ConvertJTokenToVba.
        ''' </summary>
        Public Function ToDictionaryCOM() As DictionaryCOM.DictionaryCOM Implements IJsonObject.ToDictionaryCOM
            Dim dict As New DictionaryCOM.DictionaryCOM()

            For Each prop In _jobj.Properties()
                ' 嵌套对象类型：封装为新的JsonCom.JsonObject
                Select Case prop.Value.Type
                    Case JTokenType.Object
                        dict.Add(prop.Name, New JsonObject(CType(prop.Value, JObject)), False)
                    Case JTokenType.Array
                        dict.Add(prop.Name, New JsonArray(CType(prop.Value, JArray)), False)
                    Case Else
                        dict.Add(prop.Name, ConvertJTokenToVba(prop.Value), False)
                End Select
            Next

            Return dict
        End Function

#Region "接口实现"
        ''' <summary>
        ''' Splits on |, comma, semicolon and the full-width comma and semicolon, trims each piece
        ''' and drops blanks. "Author, ReturnDate|Amount；Amount" gives Author, ReturnDate, Amount,
        ''' Amount, so duplicates are kept. Input that is Nothing or only whitespace gives an empty
        ''' array.
        ''' </summary>
        Private Function ParseFieldList(fields As String) As String()
            If String.IsNullOrWhiteSpace(fields) Then Return {}
            ' 支持：逗号、分号、竖线、中文逗号/分号
            Dim separators = New Char() {"|"c, ","c, ";"c, "，"c, "；"c}
            Return fields.Split(separators, StringSplitOptions.RemoveEmptyEntries) _
                .Select(Function(f) f.Trim()) _
                .Where(Function(f) Not String.IsNullOrEmpty(f)) _
                .ToArray()
        End Function
        ''' <summary>
        ''' Any code other than 1, 2 or 3, including negatives, falls back to case-sensitive
        ''' Ordinal.
        ''' </summary>
        Private Function CreateStringComparer(stringComparison As Integer) As IComparer(Of String)
            Select Case stringComparison
                Case 1 : Return StringComparer.OrdinalIgnoreCase
                Case 2 : Return StringComparer.CurrentCulture
                Case 3 : Return StringComparer.CurrentCultureIgnoreCase
                Case Else : Return StringComparer.Ordinal
            End Select
        End Function
        ''' <summary>
        ''' 核心改造：根据值内容智能解析为 JToken
        ''' </summary>
        Private Function ParseValueToJToken(value As String, Optional forceString As Boolean = True) As JToken
            ' Empty or Nothing input becomes an empty string token in both modes. Text wrapped in
            ' {} or [] is parsed as JSON even when forceString is set; if that parse fails, the
            ' catch keeps the text as a plain string, so "{abc}" is stored as the string {abc}.
            If String.IsNullOrEmpty(value) Then Return New JValue("")
            Try
                ' 1. 优先处理 嵌套JSON对象 {} 和 JSON数组 []
                If (value.StartsWith("{") AndAlso value.EndsWith("}")) OrElse
                   (value.StartsWith("[") AndAlso value.EndsWith("]")) Then
                    Return JToken.Parse(value)
                End If
                ' ===== 【全局强制字符串模式】直接作为字符串（默认） =====
                If forceString Then Return New JValue(value)
                ' ===== 【智能类型识别模式】（非字符串才走） =====
                ' 2. 处理 字符串（带双引号） "abc"
                If value.StartsWith("""") AndAlso value.EndsWith("""") Then
                    ' With forceString off, only a value that both starts and ends with a quote is
                    ' unwrapped. Trim removes every leading and trailing quote character, so
                    ' doubled quotes around x still give x.
                    Return JValue.CreateString(value.Trim(""""c))
                End If
                ' 3. 布尔值 true / false（不区分大小写）
                If value.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return New JValue(True)
                If value.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return New JValue(False)
                ' 4. 空值 null（不区分大小写）
                If value.Equals("null", StringComparison.OrdinalIgnoreCase) Then Return JValue.CreateNull()
                ' 5. 数字（整数/浮点）
                Dim longResult As Long
                Dim doubleResult As Double
                ' Integers that fit Int32 become Integer tokens and larger ones Long: "42" gives
                ' 42, and "3000000000" gives a Long. Anything Long rejects, such as "1.5", then
                ' tries Double, whose TryParse follows the current culture's decimal separator.
                ' Other text, such as "abc", stays a string.
                If Long.TryParse(value, longResult) Then
                    ' 整数：在Int32范围内用Integer，否则用Long
                    If longResult >= Integer.MinValue AndAlso longResult <= Integer.MaxValue Then
                        Return New JValue(CInt(longResult))
                    Else
                        Return New JValue(longResult)
                    End If
                End If
                If Double.TryParse(value, doubleResult) Then Return New JValue(doubleResult)
                ' 6. 兜底：其他情况都当成普通字符串（无头无尾双引号）
                Return New JValue(value)
            Catch ex As Exception
                ' 异常兜底：当成普通字符串
                Return New JValue(value)
            End Try
        End Function
        '
        ''' <summary>
        ''' ★ 全新路径层级自动创建核心方法 ★
        ''' 解析路径：父节点不存在则自动创建 → 最后一个节点不存在则自动创建 → 再设置值
        ''' </summary>
        Private Sub CreatePathAndSetValue(root As JObject, path As String, value As String, forceString As Boolean)
            ' 1. 标准化：去掉 $. 前缀，转为相对路径
            Dim rawPath = path.TrimStart("$"c).TrimStart("."c)
            ' 2. 分割：[parentPath, lastNodeName]
            Dim pathParts = rawPath.Split("."c)
            ' 3. 找到【父节点】，不存在则逐级创建
            Dim parent As JObject = root
            ' Walks every segment except the last, creating containers as needed.
            ' "$.a.items[2].name" is trimmed to "a.items[2].name" and split on dots. Then "a"
            ' becomes or stays an object, and "items[2]" makes items an array padded with empty
            ' objects to length 3 and descends into element 2.
            For i = 0 To pathParts.Length - 2
                Dim currentName = pathParts(i)
                ' 兼容数组下标路径： levels[10].xx
                Dim arrayMatch = System.Text.RegularExpressions.Regex.Match(currentName, "^(\w+)\[(\d+)\]$")
                If arrayMatch.Success Then
                    Dim propName = arrayMatch.Groups(1).Value
                    Dim index = CInt(arrayMatch.Groups(2).Value)
                    Dim arrayToken = GetOrCreateArray(parent, propName)
                    ' 数组下标不存在则自动补齐
                    While arrayToken.Count <= index
                        arrayToken.Add(New JObject())
                    End While
                    ' The cast needs the element at that index to be an object. If it already
                    ' holds a scalar or an array, the cast throws, and SetValueByPath reports it
                    ' as a set failure.
                    parent = CType(arrayToken(index), JObject)
                Else
                    ' 普通对象节点：不存在则创建
                    parent = GetOrCreateProperty(parent, currentName)
                End If
            Next
            ' 4. 解析最后一个节点名称
            Dim lastName = pathParts(pathParts.Length - 1)

            ' ==============================================
            ' 【重点】最后一级：【不存在立即创建】
            ' ==============================================
            Dim arrMatch = System.Text.RegularExpressions.Regex.Match(lastName, "^(\w+)\[(\d+)\]$")

            ' For a final indexed segment such as "tags[3]", the array is padded with nulls up to
            ' index 3 and only that slot receives the value. A plain final name is added to the
            ' parent, or overwritten if it exists.
            If arrMatch.Success Then
                ' 最后一个节点是数组下标：自动创建数组 + 自动补齐元素
                Dim propName = arrMatch.Groups(1).Value
                Dim index = CInt(arrMatch.Groups(2).Value)
                Dim arrayToken = GetOrCreateArray(parent, propName)
                ' 自动补齐数组长度（不够的下标全部补 null）
                While arrayToken.Count <= index
                    arrayToken.Add(Nothing)
                End While
                ' 数组元素直接赋值
                arrayToken(index) = ParseValueToJToken(value, forceString)
            Else
                ' 最后一个节点是普通字段：不存在直接创建，存在直接赋值（核心需求：自动创建字段）
                parent(lastName) = ParseValueToJToken(value, forceString)
            End If
        End Sub

        ''' <summary>
        ''' 获取/创建【普通对象属性】节点（固定为 JObject）
        ''' </summary>
        Private Function GetOrCreateProperty(parent As JObject, name As String) As JObject
            ' An existing value at name that is not an object is replaced, not wrapped. With
            ' {"a":5}, creating "a.b" turns a into {} and the 5 is lost.
            Dim currentToken = parent(name)
            If currentToken IsNot Nothing AndAlso TypeOf currentToken Is JObject Then
                Return CType(currentToken, JObject)
            End If
            ' 不存在/类型不对，真正创建空对象节点
            Dim newObj As New JObject()
            parent(name) = newObj
            Return newObj
        End Function

        ''' <summary>
        ''' 获取/创建【JSON数组】节点（固定为 JArray）
        ''' </summary>
        Private Function GetOrCreateArray(parent As JObject, name As String) As JArray
            ' Same replace-on-mismatch rule as GetOrCreateProperty: a scalar or object stored
            ' under name is discarded for a new empty array.
            Dim currentToken = parent(name)
            If currentToken IsNot Nothing AndAlso TypeOf currentToken Is JArray Then
                Return CType(currentToken, JArray)
            End If
            ' 不存在/类型不对，真正创建空数组节点
            Dim newArr As New JArray()
            parent(name) = newArr
            Return newArr
        End Function

        ''' <summary>
        ''' 合并其他JSON（支持覆盖/不覆盖同名字段）
        ''' </summary>
        Public Sub Merge(otherJson As String, Optional overwrite As Boolean = True) Implements IJsonObject.Merge
            ' JObject.Parse requires object text; array or invalid text throws to the caller,
            ' since nothing here catches it. With overwrite, Newtonsoft merges recursively: nested
            ' objects combine, arrays are unioned so only items not already present are appended,
            ' and a null in otherJson replaces the existing value.
            Dim other = JObject.Parse(otherJson)
            If overwrite Then
                ' 覆盖同名字段
                _jobj.Merge(other, New JsonMergeSettings With {
                    .MergeArrayHandling = MergeArrayHandling.Union,
                    .MergeNullValueHandling = MergeNullValueHandling.Merge
                })
            Else
                ' 不覆盖同名字段（只添加不存在的属性）
                For Each prop In other.Properties()
                    ' Without overwrite, only top-level names absent here are added, and an
                    ' existing name keeps its value even when nested content differs.
                    If Not _jobj.ContainsKey(prop.Name) Then _jobj.Add(prop.Name, prop.Value)
                Next
            End If
        End Sub

        ''' <summary>
        ''' 深克隆当前JSON对象
        ''' </summary>
        Public Function Clone() As JsonObject Implements IJsonObject.Clone
            ' Deep clone, so the returned wrapper shares no tokens with this one, unlike the
            ' wrappers handed out by Item and GetValue.
            Return New JsonObject(CType(_jobj.DeepClone(), JObject))
        End Function
#End Region

#Region "统一JSONPath + 【新】智能警示Any方法"
        ''' <summary>
        ''' Shared prefixing rule for the later members: empty input means the root "$", a leading
        ''' "$" or "[" is kept, and anything else gets "$.".
        ''' </summary>
        Private Function NormalizePath(path As String) As String
            If String.IsNullOrEmpty(path) Then Return "$"
            If path.StartsWith("$") OrElse path.StartsWith("[") Then Return path
            Return "$." & path
        End Function

        ''' <summary>
        ''' 新增 GetValue 智能Any类型
        ''' ✅ 自动识别：字符串/整数/浮点/布尔
        ''' ✅ 不存在 → 返回 Null（VBA: IsNull判断）
        ''' ✅ 类型不匹配 → VBA脚本直接报错，定位准确
        '''    Dim i As Integer = (Integer)jo.GetValueAny("age")  Dim s As String = (String)jo.GetValueAny("name")
        ''' </summary>
        Public Function GetValueAny(path As String) As Object Implements IJsonObject.GetValueAny
            ' Returns a typed scalar for the single token at path: String, Integer, Double or
            ' Boolean, with objects and arrays returned as compact JSON text. A missing path, JSON
            ' null and any error give Nothing; errors include a multi-match path and an integer
            ' beyond Int32 range failing ToObject(Of Integer).
            Try
                Dim fullPath = NormalizePath(path)
                Dim token = _jobj.SelectToken(fullPath)
                If token Is Nothing Then Return Nothing

                Select Case token.Type
                    Case JTokenType.String : Return token.Value(Of String)()
                    Case JTokenType.Integer : Return token.ToObject(Of Integer)()
                    Case JTokenType.Float : Return token.ToObject(Of Double)()
                    Case JTokenType.Boolean : Return token.ToObject(Of Boolean)()
                    Case JTokenType.Null, JTokenType.Undefined : Return Nothing
                    Case Else : Return token.ToString(Formatting.None)
                End Select
            Catch
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' 按路径取值 → 无JSON外壳、无引号、无大括号、无中括号，纯内容输出
        ''' 单个节点 → 纯字符串/纯数字/纯布尔/Null
        ''' 多个节点 → 纯行 List 集合（COM ListCOM）
        ''' 不存在 → Nothing
        ''' 支持指定字段列表：fieldList = "Author, Amount,ReturnDate|Title"
        ''' 支持distinct去重：distinct=True时，值列表自动去重
        ''' 特别注意：调用时，第一个参数是路径，第二个参数强制是字段过滤，所以如果不指定字段，需要在第二个参数位置写上空字符串def/""
        ''' </summary>
        Public Function GetValuePure(path As String, Optional fieldList As String = "", Optional distinct As Boolean = False) As Object Implements IJsonObject.GetValuePure
            ' Returns a bare value for a single match and a ListCOM for several. Each match goes
            ' through ConvertTokenToPureValueInternal with fieldList, so an object becomes a
            ' zero-based array of its values and an array becomes a ListCOM of rows. Errors and no
            ' match both give Nothing.
            Try
                Dim fullPath = NormalizePath(path)
                Dim tokens = _jobj.SelectTokens(fullPath).ToList()
                If tokens.Count = 0 Then Return Nothing
                ' 单个节点：直接是值 或 一行集合
                If tokens.Count = 1 Then
                    Dim singleValue = ConvertTokenToPureValueInternal(tokens(0), fieldList)
                    ' For a single match, distinct applies only when the match converted into a
                    ' ListCOM, that is, when it was an array. Scalar and object results are
                    ' returned as is.
                    If distinct AndAlso TypeOf singleValue Is ListCOM.ListCOM Then
                        Return DistinctListCOMInternal(CType(singleValue, ListCOM.ListCOM))
                    End If
                    Return singleValue
                End If
                ' 多个节点：全部转成【行COM集合】，第一层只放值，含每层行
                Dim result As New ListCOM.ListCOM()
                Dim uniqueKeys As New HashSet(Of String)
                For Each token In tokens
                    Dim rowValue = ConvertTokenToPureValueInternal(token, fieldList)
                    ' 去重：对值列表的每个单元格谓词去重
                    If distinct Then
                        ' Rows are compared by their GetDistinctKeyInternal text, and the first
                        ' occurrence wins. For example, matches of "$.list[*]" over
                        ' [{"a":1,"b":2},{"a":1,"b":2},{"a":3,"b":4}] give rows keyed "1|2",
                        ' "1|2", "3|4", and the second row is dropped.
                        Dim key = GetDistinctKeyInternal(rowValue)
                        If uniqueKeys.Contains(key) Then
                            Continue For
                        Else
                            uniqueKeys.Add(key)
                        End If
                    End If
                    result.Add(rowValue)
                Next
                Return result
            Catch
                Return Nothing
            End Try
        End Function
        ''' <summary>
        ''' 多路径批量取值（逗号/竖线/中文逗号分隔），返回每个路径的 GetValueByPath 结果
        ''' </summary>
        Public Function GetValuesByPaths(paths As String) As ListCOM.ListCOM Implements IJsonObject.GetValuesByPaths
            ' Paths are split only on |, comma and the full-width comma, so a semicolon stays
            ' inside a path. Each entry is GetValueByPath's JSON text, with an empty string for no
            ' match. Unlike the other batch readers, this one has no Try around the split.
            Dim result As New ListCOM.ListCOM()
            Dim pathArray = paths.Split(New Char() {"|"c, ","c, "，"c}, StringSplitOptions.RemoveEmptyEntries)
            For Each singlePath In pathArray
                Dim trimmedPath = singlePath.Trim()
                If Not String.IsNullOrEmpty(trimmedPath) Then result.Add(GetValueByPath(trimmedPath))
            Next
            Return result
        End Function
        ''' <summary>
        ''' 多路径批量取值（纯字符串），返回每个路径的 GetValueStringByPath 结果
        ''' </summary>
        Public Function GetValueStringsByPaths(paths As String) As ListCOM.ListCOM Implements IJsonObject.GetValueStringsByPaths
            ' Splits like GetValuesByPaths, but values are unquoted through GetValueStringByPath.
            ' A piece of only spaces survives the split, trims to empty and adds an empty string,
            ' which keeps positions aligned with the input: "a, ,b" yields three entries. On an
            ' error, the entries gathered so far are returned.
            Dim result As New ListCOM.ListCOM()
            Try
                Dim pathArray = paths.Split(New Char() {"|"c, ","c, "，"c}, StringSplitOptions.RemoveEmptyEntries)
                For Each singlePath In pathArray
                    Dim trimmedPath = singlePath.Trim()
                    If Not String.IsNullOrEmpty(trimmedPath) Then
                        result.Add(GetValueStringByPath(trimmedPath))
                    Else
                        result.Add("")
                    End If
                Next
            Catch ex As Exception
                ' 返回已收集的结果
            End Try
            Return result
        End Function
        ''' <summary>
        ''' 多路径批量取值（智能类型），返回 Collection
        ''' </summary>
        Public Function GetValueAnysByPaths(paths As String) As Object Implements IJsonObject.GetValueAnysByPaths
            ' Same splitting and blank-piece rule as GetValueStringsByPaths, but each entry is
            ' GetValueAny's typed value, and a blank piece adds Nothing. The Collection is indexed
            ' from 1 by COM callers.
            Dim col = New Collection()
            Try
                Dim pathArray = paths.Split(New Char() {"|"c, ","c, "，"c}, StringSplitOptions.RemoveEmptyEntries)
                For Each singlePath In pathArray
                    Dim trimmedPath = singlePath.Trim()
                    If String.IsNullOrEmpty(trimmedPath) Then
                        col.Add(Nothing)
                    Else
                        col.Add(GetValueAny(trimmedPath))
                    End If
                Next
            Catch ex As Exception
                ' 返回已收集的结果
            End Try
            Return col
        End Function
        ''' <summary>
        ''' 按路径取值并转换为指定类型（string/int/long/double/bool/date/array/object）
        ''' 不存在 → Nothing；转换失败 → 返回原始字符串
        ''' </summary>
        Public Function GetValueTyped(path As String, typeName As String) As Object Implements IJsonObject.GetValueTyped
            ' rawValue is GetValueByPath's JSON text, so a string field arrives quoted, and
            ' "string" returns it unchanged. The numeric, Boolean and date cases parse the text
            ' back to a token and convert it, while "array" and "object" return re-indented JSON
            ' text. No match gives Nothing. An unknown typeName returns the text, and so does a
            ' failed conversion, such as "int" on a string holding abc.
            Dim result As Object
            Dim rawValue = GetValueByPath(path)
            If String.IsNullOrEmpty(rawValue) Then
                result = Nothing
            Else
                Try
                    Select Case typeName.ToLowerInvariant()
                        Case "string", "s"
                            result = rawValue
                        Case "integer", "int", "i"
                            result = CInt(JToken.Parse(rawValue))
                        Case "long", "l"
                            result = CLng(JToken.Parse(rawValue))
                        Case "double", "dbl", "d"
                            result = CDbl(JToken.Parse(rawValue))
                        Case "boolean", "bool", "b"
                            result = CBool(JToken.Parse(rawValue))
                        Case "date", "datetime", "dt"
                            result = CDate(JToken.Parse(rawValue))
                        Case "array", "arr", "a"
                            result = JArray.Parse(rawValue).ToString()
                        Case "object", "obj", "o"
                            result = JObject.Parse(rawValue).ToString()
                        Case Else
                            result = rawValue
                    End Select
                Catch ex As Exception
                    result = rawValue
                End Try
            End If
            Return result
        End Function
        ''' <summary>
        ''' 内部方法：把节点转成【纯值】 → 核心！
        ''' 值是单独一个 → 直接返回值
        ''' 同类型相同节点，自动转行/列 ListCOM
        ''' </summary>
        Private Function ConvertTokenToPureValueInternal(token As JToken, fieldList As String) As Object
            ' Integer and Float tokens both become Double, so whole and fractional numbers look
            ' alike to COM callers. Objects become flat value arrays and arrays become ListCOM
            ' rows, with fieldList applied to each object. Other token kinds fall back to
            ' ToString.
            If token Is Nothing Then Return Nothing

            Select Case token.Type
                ' 纯数值类型 → 直接返回
                Case JTokenType.String : Return token.Value(Of String)()
                Case JTokenType.Integer, JTokenType.Float : Return CDbl(token)
                Case JTokenType.Boolean : Return CBool(token)
                Case JTokenType.Null, JTokenType.Undefined : Return Nothing

                ' ====================== 核心智能转换 ======================
                ' JSON 数组 [ ]  → ListCOM (VBA Collection)
                Case JTokenType.Array
                    Return ConvertJArrayToPureListInternal(CType(token, JArray), fieldList)

                ' JSON 对象 { } → 一维数组
                Case JTokenType.Object
                    Return ConvertJObjectTo1DArrayInternal(CType(token, JObject), fieldList)
            End Select
            Return token.ToString()
        End Function
        ''' <summary>
        ''' 内部方法：JSON数组 → ListCOM行集合（全部带括号嵌套）
        ''' </summary>
        Private Function ConvertJArrayToPureListInternal(jarr As JArray, fieldList As String) As Object
            ' An array of objects becomes one row per object. A row with exactly one value is
            ' added as that value, otherwise as an array, so [{"a":1},{"a":2}] gives 1 and 2,
            ' while [{"a":1,"b":2}] gives one array holding 1 and 2. Non-object items, including
            ' nested arrays, go through ConvertJTokenToValueInternal, which turns nested arrays
            ' into compact JSON text.
            If jarr Is Nothing OrElse jarr.Count = 0 Then Return New ListCOM.ListCOM()

            Dim resultList As New ListCOM.ListCOM()
            For Each item As JToken In jarr
                If item.Type = JTokenType.Object Then
                    ' 对象行：内部按顺序拼接数组，保留重复字段值
                    Dim rowArray = ConvertJObjectTo1DArrayInternal(CType(item, JObject), fieldList)
                    ' 单元素时，直接加值（不括号）；多元素时，作为子数组加入（自动括号几何）
                    If rowArray.Length = 1 Then
                        resultList.Add(rowArray.GetValue(0))
                    Else
                        resultList.Add(rowArray)
                    End If
                Else
                    resultList.Add(ConvertJTokenToValueInternal(item))
                End If
            Next
            Return resultList
        End Function
        ''' <summary>
        ''' 内部方法：JSON对象 → 1D实数组（按字段顺序输出，不去重，保留重复键值）
        ''' 只取值，不保留字段名！ → 带 [ ] + , 分隔
        ''' 例：{"Author A","Amount 11","Author B","Amount 22"} → [Author A, Amount 11, Author B, Amount 22]
        ''' </summary>
        Private Function ConvertJObjectTo1DArrayInternal(jobj As JObject, fieldList As String) As Array
            ' 常规方式： 1) 拿属性名顺序  2) 按顺序SelectToken取值  3) 保留重复键，不去重
            ' 1. 拆分字段参数
            Dim targetFields As String() = If(Not String.IsNullOrWhiteSpace(fieldList),
            fieldList.Split(New Char() {"|"c, ","c, ";"c, "，"c, "；"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(f) f.Trim()).ToArray(),
            New String() {})

            ' 2. 收集值、保留添加顺序、不去重、兼容重复字段
            Dim valueList As New List(Of Object)

            ' With fieldList, each name is resolved by SelectToken relative to this object, so
            ' "customer.name" reaches nested objects, and a missing field yields an empty string:
            ' {"Author":"A","Amount":11} with "Amount|Title" gives 11 and "". Without fieldList,
            ' every property value is taken in document order. A field path matching several
            ' tokens makes SelectToken throw, which GetValuePure catches.
            If targetFields.Length > 0 Then
                ' ===== 分支1：传了指定字段 → 按【传达顺序】提取 =====
                For Each field In targetFields
                    Dim token = jobj.SelectToken(field) ' 用jpath语法，精准匹配，兼容路径，兼容重复、兼容
                    valueList.Add(If(token IsNot Nothing, ConvertJTokenToValueInternal(token), ""))
                Next
            Else
                ' ===== 分支2：没传字段 → 【按JSON原始存储顺序】遍历所有值 =====
                ' 普通方式：遍历json中的键值，保留顺序，兼容重复
                For Each prop In jobj.Properties()
                    valueList.Add(ConvertJTokenToValueInternal(prop.Value))
                Next
            End If

            ' 3. VBA 要求的【Base:0 实数组】 → 必须是 Array，不能是List
            Dim resultArr As Array = Array.CreateInstance(GetType(Object), {valueList.Count}, {0})
            For i = 0 To valueList.Count - 1
                resultArr.SetValue(valueList(i), i)
            Next

            ' 返回Array类型
            Return resultArr
        End Function
        ''' <summary>
        ''' 内部方法：值类型还原内部字符串类型。数字不带引号，文本不带引号，布尔 true/false
        ''' </summary>
        Private Function ConvertJTokenToValueInternal(token As JToken) As Object
            ' Scalar converter shared by the row builders: strings come back unquoted, numbers as
            ' Double, Booleans as Boolean, nulls as Nothing, and objects and arrays as compact
            ' JSON text.
            If token Is Nothing Then Return Nothing
            Select Case token.Type
                Case JTokenType.String : Return CStr(token)
                Case JTokenType.Integer, JTokenType.Float : Return CDbl(token)
                Case JTokenType.Boolean : Return CBool(token)
                Case JTokenType.Null, JTokenType.Undefined : Return Nothing
                Case Else : Return token.ToString(Formatting.None)
            End Select
        End Function
        ''' <summary>
        ''' 辅助：生成谓词（用于distinct去重）
        ''' </summary>
        Private Function GetDistinctKeyInternal(obj As Object) As String
            ' Builds a comparison key. Arrays join their element texts with "|", so an array of 1
            ' and x becomes "1|x"; other values use ToString, and Nothing gives an empty string.
            ' As a result, Nothing and an empty string share a key and count as duplicates.
            If obj Is Nothing Then Return ""
            If TypeOf obj Is Array Then
                Dim arr = CType(obj, Array)
                Dim sb As New Text.StringBuilder()
                For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                    If i > arr.GetLowerBound(0) Then sb.Append("|")
                    sb.Append(If(arr.GetValue(i) Is Nothing, "", arr.GetValue(i).ToString()))
                Next
                Return sb.ToString()
            End If
            Return obj.ToString()
        End Function
        ''' <summary>
        ''' 内部方法：对ListCOM行集合按 key（数组）distinct去重
        ''' </summary>
        Private Function DistinctListCOMInternal(source As ListCOM.ListCOM) As ListCOM.ListCOM
            ' Keeps the first item for each GetDistinctKeyInternal key and preserves order,
            ' reading the source through its indexer from 0 to Count - 1.
            Dim result As New ListCOM.ListCOM()
            Dim keys As New HashSet(Of String)
            For i As Integer = 0 To source.Count - 1
                Dim item = source(i) ' 取出值
                ' 用 GetDistinctKey 把 item 作为 key，去重防止重复添加
                Dim key = GetDistinctKeyInternal(item)
                If Not keys.Contains(key) Then
                    keys.Add(key)
                    result.Add(item)
                End If
            Next
            Return result
        End Function
        '
        ''' <summary>
        ''' 按路径设置值（基于 SelectToken，天然支持中括号数组路径）
        ''' 新增层级支持：$."TABLE_INFO"."TABLE_NAME" 这类中文、带引号的多层级路径自动创建所有父节点
        ''' ✅ 支持完整 JSONPath：$.levels[10].levelName、$..price、*、[0]
        ''' ✅ 特殊逻辑：路径不存在时【自动创建层级+新增字段】
        ''' </summary>
        Public Function SetValueByPath(path As String, value As String, Optional createIfMissing As Boolean = True, Optional forceString As Boolean = True, Optional modifyMode As Integer = 0) As IJsonObject Implements IJsonObject.SetValueByPath
            ' Replaces the one token SelectToken finds; a path matching several tokens makes
            ' SelectToken throw, so wildcard writes belong to SetValuesByPaths or
            ' SetValuesToMatches. A missing path is built by CreatePathAndSetValue when
            ' createIfMissing is set, and is otherwise an error. modifyMode 1 prepends and 2
            ' appends to the existing text; other modes replace. Every failure is rethrown as an
            ' ArgumentException.
            Try
                Dim fullPath = NormalizePath(path)
                ' 1. 【第一步：永远先尝试查找】
                Dim token = _jobj.SelectToken(fullPath)
                If token IsNot Nothing Then
                    Dim newToken As JToken = ParseValueToJToken(value, forceString)
                    ' 1. 根据修改模式处理
                    newToken = ApplyModifyModeInternal(newToken, token, value, modifyMode)
                    ' Replace swaps the token inside its parent. The root selected by "$" has no
                    ' parent, so replacing the root this way fails.
                    token.Replace(newToken)
                ElseIf createIfMissing Then
                    CreatePathAndSetValue(_jobj, fullPath, value, forceString)
                Else
                    Throw New ArgumentException("路径不存在: " & path)
                End If
                Return Me
            Catch ex As Exception
                Throw New ArgumentException("设置值失败: " & ex.Message)
            End Try
        End Function
        ''' <summary>
        ''' 多路径批量设值（逗号/竖线分隔路径，列表值依次对应设值）
        ''' 
        ''' 配合ListCOM批量获取、或者数组方式批量设置，json优化后，也可以批量设置：
        ''' 
        ''' 例如：
        ''' Dim listPaths As New List(Of String)
        ''' listPaths.Add("$.levels[0].levelName")
        ''' listPaths.Add("$.levels[0].levelPoints")
        ''' Dim values = New Integer() {0, 100}  ' 或ListCOM
        ''' 
        ''' ' 设置多值
        ''' Call json.SetValuesByPaths(Join(listPaths.ToArray(), "|"), values)  '或用逗号
        ''' 
        ''' ' 获取多值
        ''' newValues = json.GetValuesByPaths(path)'  路径也可以用逗号
        ''' </summary>
        Public Function SetValuesByPaths(paths As String, values As Object, Optional createIfMissing As Boolean = True, Optional forceString As Boolean = True, Optional modifyMode As Integer = 0) As IJsonObject Implements IJsonObject.SetValuesByPaths
            ' Assigns values to several paths, each of which may match many tokens. A single value
            ' is broadcast to every path; otherwise the i-th value goes to the i-th path. Paths
            ' with no match are created through SetValueByPath when createIfMissing is set, and
            ' skipped otherwise. Every failure is rethrown as an ArgumentException, and paths
            ' written before the failure keep their new values.
            Try
                ' ==================== 1. 解析所有路径 ====================
                Dim pathArray = ParseFieldListInternal(paths)
                ' Blank input, or input made only of separators, does nothing and still returns Me
                ' for chaining.
                If pathArray.Length = 0 Then Return Me
                ' ==================== 2. 转换值集合为 List(Of String) ====================
                Dim valueList = ConvertValuesToList(values)
                ' The value count must be one or equal the path count. More values are rejected
                ' just below, and fewer make valueList(i) index past the list inside the loop,
                ' which the catch reports as a batch failure.
                Dim isSingleValue = valueList.Count = 1
                ' ==================== 3. 长度校验 ====================
                If Not isSingleValue AndAlso valueList.Count > pathArray.Length Then Throw New ArgumentException($"路径数量({pathArray.Length})与值数量({valueList.Count})不匹配")
                ' ==================== 4. 增强：按索引变值（Indexed Value） ====================
                ' modifyMode=3 且首个值为数字时，按索引递增赋值
                Dim currentIndex As Double = 0
                Dim useIndexMode As Boolean = False
                ' Index mode numbers matches consecutively from the first value, across all paths.
                ' With paths "a|b" and value "10", a gets 10 and b gets 11, and a path matching
                ' three tokens takes three consecutive numbers. A non-numeric first value leaves
                ' index mode off, and mode 3 then acts as a plain replace.
                If modifyMode = 3 Then
                    Dim startVal = If(isSingleValue, valueList(0), valueList(0))
                    useIndexMode = Double.TryParse(If(startVal Is Nothing, "", startVal.ToString()), currentIndex)
                End If
                ' ==================== 5. 遍历所有路径（支持一对多！自动展开数组、通配符、多节点） ====================
                For i = 0 To pathArray.Length - 1
                    Dim singlePath = pathArray(i)

                    Dim v = If(isSingleValue, valueList(0), valueList(i))
                    Dim valueStr = If(v Is Nothing, "", v.ToString())
                    ' 核心：使用【SelectTokens】→ 返回【所有匹配节点】，支持数组、通配符、多结果
                    Dim fullPath = singlePath
                    If Not singlePath.StartsWith("$") AndAlso Not singlePath.StartsWith("[") Then fullPath = "$." & singlePath

                    Dim tokens = _jobj.SelectTokens(fullPath)
                    Dim matchedTokens = tokens.ToList()
                    '   ↓↓↓ 关键点1：【不匹配 → 自动创建路径 + 赋值】 ↓↓↓
                    If matchedTokens.Count = 0 Then
                        ' Created paths do not take an index number: index mode passes mode 0, so
                        ' the literal value string is written. SetValueByPath receives the
                        ' original unprefixed path and normalizes it itself.
                        If createIfMissing Then SetValueByPath(singlePath, valueStr, True, forceString, If(useIndexMode, 0, modifyMode))
                        Continue For
                    End If
                    '   ↓↓↓ 关键点2：【匹配到 → 全部赋值，支持多节点】 ↓↓↓
                    For Each oneToken In matchedTokens
                        Dim newToken As JToken

                        If useIndexMode Then
                            ' 按索引递增赋值
                            newToken = ParseValueToJToken(currentIndex.ToString(), False)
                            currentIndex += 1
                        Else
                            ' 普通赋值、考虑修改模式
                            newToken = ParseValueToJToken(valueStr, forceString)
                            If modifyMode > 0 Then newToken = ApplyModifyModeInternal(newToken, oneToken, valueStr, modifyMode)
                        End If

                        ' Replacing inside the loop does not disturb the query, because
                        ' matchedTokens was materialized before the first change.
                        oneToken.Replace(newToken.DeepClone())
                    Next
                Next
                Return Me
            Catch ex As Exception
                Throw New ArgumentException("批量设置值失败: " & ex.Message)
            End Try
        End Function
        ''' <summary>
        ''' 通配按顺序精准设值：把路径下【所有匹配节点】（$[*].xxx 等），按顺序一一赋值
        ''' 支持列表值、数组值、列值、ListCOM 单列多行/多列，连续 value 不翻倍
        ''' </summary>
        Public Function SetValuesToMatches(pathPattern As String, values As Object, Optional strictMatch As Boolean = False, Optional modifyMode As Integer = 0) As IJsonObject Implements IJsonObject.SetValuesToMatches
            ' Assigns values to the matches of one pattern in match order: the first value to the
            ' first match, the second to the second, and so on. Only the smaller of the two counts
            ' is written, so extras on either side are ignored unless strictMatch demands equal
            ' counts. No match or no values is an error. Values are parsed with forceString off,
            ' so "12" becomes a number and "true" a Boolean.
            Try
                Dim fullPath = NormalizePath(pathPattern)
                Dim matchTokens = _jobj.SelectTokens(fullPath).ToList()
                If matchTokens.Count = 0 Then Throw New ArgumentException("路径未匹配到任何节点: " & pathPattern)
                Dim valueList = ConvertValuesToList(values)
                If valueList.Count = 0 Then Throw New ArgumentException("值集合不能为空")
                If strictMatch AndAlso matchTokens.Count <> valueList.Count Then Throw New ArgumentException($"匹配节点数({matchTokens.Count})与值数量({valueList.Count})不一致")
                Dim useIndexMode As Boolean = (modifyMode = 3)
                Dim currentIndex As Double = 0
                ' TryParse leaves currentIndex at 0 when the first value is not numeric, so index
                ' mode then starts from 0. The Min bound still applies: the value "5" with three
                ' matches writes 5 to the first match only.
                If useIndexMode Then Double.TryParse(If(valueList.Count > 0, valueList(0), ""), currentIndex)
                Dim count As Integer = Math.Min(matchTokens.Count, valueList.Count)
                For i As Integer = 0 To count - 1
                    Dim targetToken = matchTokens(i)
                    Dim newToken As JToken
                    If useIndexMode Then
                        newToken = ParseValueToJToken(currentIndex.ToString(), False)
                        currentIndex += 1
                    Else
                        newToken = ParseValueToJToken(valueList(i), False)
                        If modifyMode <> 0 Then newToken = ApplyModifyModeInternal(newToken, targetToken, valueList(i), modifyMode)
                    End If
                    ' The matches were collected into a list before the loop, so replacing them
                    ' one by one does not upset the selection.
                    targetToken.Replace(newToken)
                Next
                Return Me
            Catch ex As Exception
                Throw New ArgumentException("通配设值失败: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' 根据修改模式应用值变更
        ''' </summary>
        Private Function ApplyModifyModeInternal(newToken As JToken, oldToken As JToken, rawValue As String, mode As Integer) As JToken
            ' Only modes 1 and 2 change the value, and both treat each side as text. Old "abc"
            ' with "X" gives "Xabc" in mode 1 and "abcX" in mode 2, and an old number 5 gives the
            ' string "X5" in mode 1. An old string is read unquoted, and other old tokens as
            ' compact JSON. Mode 0, any other mode, or no old token returns newToken unchanged.
            If mode = 0 OrElse oldToken Is Nothing Then Return newToken
            ' 1=前置拼接 / 2=后置拼接：始终按文本拼接，不做数值判断
            If mode = 1 OrElse mode = 2 Then
                Dim oldStr As String = If(oldToken.Type = JTokenType.String, oldToken.Value(Of String)(), oldToken.ToString(Formatting.None))
                Dim newStr As String = rawValue
                If mode = 1 Then
                    Return New JValue(newStr & oldStr)
                Else
                    Return New JValue(oldStr & newStr)
                End If
            Else
                ' 其他模式：直接返回新值
                Return newToken
            End If
        End Function
        ''' <summary>
        ''' 字段列表解析（逗号/竖线/中文符号全兼容）
        ''' </summary>
        Private Function ParseFieldListInternal(fields As String) As String()
            ' Same splitting rules as ParseFieldList. Here it splits SetValuesByPaths paths, so
            ' semicolons and the full-width separators also divide paths.
            If String.IsNullOrWhiteSpace(fields) Then Return {}
            Dim separators = New Char() {"|"c, ","c, ";"c, "，"c, "；"c}
            Return fields.Split(separators, StringSplitOptions.RemoveEmptyEntries) _
                .Select(Function(f) f.Trim()) _
                .Where(Function(f) Not String.IsNullOrEmpty(f)) _
                .ToArray()
        End Function
        ''' <summary>
        ''' 值集合统一转为 List(Of String) 灵活接收ListCOM、数组、逗号/竖线分隔字符串等
        ''' </summary>
        Private Function ConvertValuesToList(values As Object) As List(Of String)
            ' Normalizes the values argument of the batch setters into strings. Nothing gives an
            ' empty list. ListCOM items and array elements are converted with ToString, with
            ' Nothing becoming an empty string.
            Dim result As New List(Of String)
            If values Is Nothing Then Return result
            ' ==================== ① 直接处理 ListCOM（最快！） ====================
            If TypeOf values Is ListCOM.ListCOM Then
                Dim com = CType(values, ListCOM.ListCOM)
                For i = 0 To com.Count - 1
                    result.Add(If(com.Item(i), "").ToString())
                Next
                Return result
            End If
            ' ==================== ② 标准数组（Array） ====================
            If values.GetType().IsArray Then
                For Each item As Object In CType(values, Array)
                    result.Add(If(item?.ToString(), ""))
                Next
                Return result
            End If
            ' ==================== ③ 字符串 → 智能分隔解析 ====================
            If TypeOf values Is String Then
                Dim val As String = CType(values, String)
                If String.IsNullOrEmpty(val) Then
                    Return result
                ElseIf val.StartsWith("[") AndAlso val.EndsWith("]") Then
                    Try
                        ' Text shaped like a JSON array is parsed, so [1,"a b",true] yields "1",
                        ' "a b" and "True", and object elements come back as indented JSON text.
                        ' If the parse fails, the text falls through to separator splitting.
                        Dim arr = JArray.Parse(val)
                        For Each item As JToken In arr
                            result.Add(If(item?.ToString(), ""))
                        Next
                        Return result
                    Catch
                        ' 非法JSON → 走后续分隔符逻辑
                    End Try
                End If
                ' 支持 竖线/逗号 分隔（解决paths与values分隔符不一致）
                If val.Contains("|") Then
                    ' A vertical bar takes priority over a comma, so "a|b,c" gives "a" and "b,c".
                    ' Empty pieces are kept, so "a||b" gives three values with an empty middle
                    ' one, which keeps positions aligned with paths. Text with neither separator
                    ' is one value.
                    result.AddRange(val.Split("|"c).Select(Function(s) s.Trim()))
                    Return result
                ElseIf val.Contains(",") Then
                    result.AddRange(val.Split(","c).Select(Function(s) s.Trim()))
                    Return result
                End If
                ' 无分隔符单值
                result.Add(val)
                Return result
            End If
            ' ==================== ④ 标准集合类型（List / IEnumerable） ====================
            If TypeOf values Is IEnumerable(Of Object) Then
                ' A List(Of String) matches IEnumerable(Of Object) through covariance. A List(Of
                ' Integer) does not, and falls through to a single ToString value.
                For Each item As Object In CType(values, IEnumerable(Of Object))
                    result.Add(If(item?.ToString(), ""))
                Next
                Return result
            End If
            ' ==================== ⑤ 其他单值 ====================
            result.Add(values.ToString())
            Return result
        End Function
        ''' <summary>
        ''' 内部方法：把 JToken 转换成COM值：
        ''' 1. 能返回值的类型（String/整数/浮点/布尔） → 直接返回VBA原生值
        ''' 2. 能返回集合的类型（Object/Array） → 返回 JsonObject/JsonArray
        ''' </summary>
        Private Function ConvertJTokenToCom(token As JToken) As Object
            ' Used by Item and GetValue. Objects come back as JsonObject wrappers around the same
            ' nested JObject, so edits through them change this document, and arrays come back as
            ' JsonArray wrappers. Numbers become Double, and nulls become Nothing.
            Select Case token.Type
                Case JTokenType.Object
                    Return New JsonObject(CType(token, JObject))
                Case JTokenType.Array
                    Return New JsonArray(CType(token, JArray))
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
        ''' <summary>
        ''' COM值转换为JToken
        ''' </summary>
        Private Function ConvertComToJToken(value As Object) As JToken
            ' Inverse of ConvertJTokenToCom, used by Item and Add. Integer, Long and Double all
            ' become Double tokens, so 5 is written as 5.0 in the JSON text. Nothing becomes JSON
            ' null, and types not listed, such as Single or Decimal, are stored as their ToString
            ' text.
            If value Is Nothing Then Return JValue.CreateNull()
            ' 处理自定义COM对象
            If TypeOf value Is JsonObject Then Return DirectCast(value, JsonObject).InternalObject
            If TypeOf value Is JsonArray Then Return DirectCast(value, JsonArray).InternalArray
            ' 基础类型转换
            If TypeOf value Is String Then Return New JValue(DirectCast(value, String))
            If TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Double Then Return New JValue(CDbl(value))
            If TypeOf value Is Boolean Then Return New JValue(DirectCast(value, Boolean))
            If TypeOf value Is DateTime Then Return New JValue(DirectCast(value, DateTime))
            ' 其他类型转字符串
            Return New JValue(value.ToString())
        End Function

        ''' <summary>
        ''' Flat counterpart of ConvertJTokenToCom for ToDictionary and Values: nested objects and
        ''' arrays become compact JSON text instead of wrappers.
        ''' </summary>
        Private Function ConvertJTokenToVba(token As JToken) As Object
            Select Case token.Type
                Case JTokenType.Object, JTokenType.Array
                    ' 嵌套对象/数组 返回JSON字符串
                    Return token.ToString(Formatting.None)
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

#End Region

    End Class

End Namespace
