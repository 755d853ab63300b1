' Converts between JSON text and the program's COM containers (DictionaryCOM, ListCOM,
' DataFrameCOM) and VBA structures (Scripting.Dictionary, Collection, arrays). JsonTo and JsonFrom
' each choose a route by keyword: JsonTo dispatches to a converter for the target format, and
' JsonFrom first infers a source keyword from the runtime type when none is given. For
' DictionaryCOM and ListCOM, SerializeObject uses their own ToJson. For other objects it uses
' ConvertVBAObject, which recursively rewrites COM dictionaries, collections and arrays into .NET
' values before Newtonsoft.Json writes them. One CDPWebSocket reference is held at class level:
' SetSharedCdp stores it, and the Cdp property returns it to every instance.
Imports System.Runtime.InteropServices
Imports System.Text
Imports VelreDex.DictionaryCOM
Imports VelreDex.CDPWebSocket
Imports VelreDex.PDFtoTXTcom
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace JsonCOM
    ' JsonCOM - JSON核心工具类，基于Newtonsoft.Json
    ' 提供JSON序列化、反序列化、转换等核心功能 Version="2026-08-02-02"
    <ComVisible(True)>
    <Guid("FBFC3942-331F-4CB3-A359-CD3A1278C95A")>
    <ClassInterface(ClassInterfaceType.None)>
    <ProgId("VelreDex.JsonCOM")>
    <ComSourceInterfaces(GetType(IJsonEvents))>
    Partial Public Class JsonCOM
        Implements IJsonCOM

        ''' <summary>
        ''' Held at class level, so every JsonCOM instance and every caller of Cdp sees the same
        ''' connection; it stays Nothing until SetSharedCdp assigns it.
        ''' </summary>
        Private Shared _sharedCdp As CDPWebSocket.CDPWebSocket
        Private _jsonString As String
        ''' <summary>
        ''' Three tag and value slot pairs held at class level, so all instances share their
        ''' contents; each starts as an empty string rather than Nothing.
        ''' </summary>
        Private Shared _cacheA_Json As Object = ""
        Private Shared _cacheA_Tag As String = ""
        Private Shared _cacheB_Json As Object = ""
        Private Shared _cacheB_Tag As String = ""
        Private Shared _cacheC_Json As Object = ""
        Private Shared _cacheC_Tag As String = ""

        Public Function Version() As String Implements IJsonCOM.Version
            Return "2026-08-02-02"
        End Function

        'universal_json_to —— 统一 JSON → 目标类型转换
        'to_ 参数一处能选所有类型
        '避免函数过多、命名歧义
#Region "universal_json_to"
        ''' <summary>
        ''' An empty or Nothing json returns Nothing before the keyword is examined, so even an
        ''' unsupported to_ does not throw in that case.
        ''' </summary>
        Public Function JsonTo(ByVal json As String, Optional ByVal to_ As String = "dict", Optional ByVal fieldList As String = "") As Object Implements IJsonCOM.JsonTo
            Try
                If String.IsNullOrEmpty(json) Then Return Nothing

                ' The Select below matches only canonical keys such as "dict" or "2d". An alias
                ' like those in the error text reaches a branch only if NormalizeKeyword turns it
                ' into that key. If(to_, "dict") covers a Nothing passed in from COM.
                Dim tp As String = ArrayCOM.ArrayCOM.NormalizeKeyword(If(to_, "dict"))
                ' A keyword that normalizes to an empty string falls back to the same default as
                ' an omitted argument.
                If tp = "" Then tp = "dict"

                Select Case tp
                    Case "dict"
                        Return JsonToDictionaryCOM(json, fieldList)
                    Case "list"
                        Return JsonToListCOM(json)
                    Case "2d"
                        Return JsonToArrayCOM(json, fieldList)
                    Case "obj", "json"
                        Return JsonToJsonObject(json)
                    Case "jarr"
                        Return JsonToJsonArray(json)
                    Case "str"
                        ' The "str" route always passes CRLF and tab as the two separator
                        ' arguments; callers cannot change them through JsonTo.
                        Return JsonToString(json, fieldList, vbCrLf, vbTab)
                    Case "df"
                        Return ToDataframeCOM(json, False)
                    Case "diclist"
                        Return JsonToDicListCOM(json, fieldList)
                    Case "vbadict"
                        Return JsonToDictionary(json)
                    Case "coll"
                        Return JsonToCollection(json)
                    ' This exception is caught just below and replaced, so callers receive a plain
                    ' Exception carrying only this message behind the "JsonTo error:" prefix.
                    Case Else
                        Throw New ArgumentException(
                            $"不支持的 JSON 目标格式: {to_}。可选: dict/dic, list/lc, 2d/array, obj/json, jarr, str/string, df/dataframe, diclist, vbadict, coll/collection")
                End Select
            Catch ex As Exception
                ' Every failure, from this method or from a converter, is rethrown as a new plain
                ' Exception without the original as inner exception, so the original exception
                ' type is not passed to callers.
                Throw New Exception($"JsonTo error: {ex.Message}")
            End Try
        End Function



        'JsonFrom 函数是 JsonTo 的反向操作。
        '具体功能如下：

        '核心功能：将任意支持的 VBA/COM 数据结构序列化为 JSON 字符串。
        Public Function JsonFrom(ByVal data As Object, Optional ByVal from_ As String = "") As String Implements IJsonCOM.JsonFrom
            Try
                ' Nothing and DBNull both produce the literal text null, not an empty string.
                If data Is Nothing OrElse IsDBNull(data) Then Return "null"

                Dim tp As String = If(from_, "").Trim()
                ' Inference order is String, DictionaryCOM, ListCOM, DataFrameCOM, then Array by
                ' rank, else "obj". A rank-1 array becomes "1d" and any other rank becomes "2d".
                ' So a 3-D array is labelled "2d" and then fails the rank check in that branch
                ' with an ArgumentException.
                If tp = "" Then
                    If TypeOf data Is String Then
                        tp = "str"
                    ElseIf TypeOf data Is DictionaryCOM.DictionaryCOM Then
                        tp = "dict"
                    ElseIf TypeOf data Is ListCOM.ListCOM Then
                        tp = "list"
                    ElseIf TypeOf data Is DataFrameCOM.DataFrameCOM Then
                        tp = "df"
                    Else
                        Dim arr As Array = TryCast(data, Array)
                        If arr IsNot Nothing Then
                            tp = If(arr.Rank = 1, "1d", "2d")
                        Else
                            tp = "obj"
                        End If
                    End If
                End If

                ' Both explicit and inferred keywords go through the same normalization; an
                ' explicit from_ is trimmed first and Nothing is treated as empty.
                tp = ArrayCOM.ArrayCOM.NormalizeKeyword(tp)

                Select Case tp
                    Case "str"
                        Dim s As String = data.ToString()
                        ' A string that already parses as a JSON object or array is returned
                        ' verbatim. Any other string is quoted as a JSON string, so 123 becomes
                        ' "123" with quotes and abc becomes "abc", never a bare number.
                        If IsJsonString(s) Then
                            Return s
                        End If
                        Return JsonConvert.SerializeObject(s)
                    Case "dict"
                        If TypeOf data Is DictionaryCOM.DictionaryCOM Then
                            Return CType(data, DictionaryCOM.DictionaryCOM).ToJson("")
                        End If
                        ' A from_ of "dict" with data that is not a DictionaryCOM, such as a
                        ' Scripting.Dictionary, goes through DictionaryToJson instead.
                        Return DictionaryToJson(data)
                    Case "list"
                        If TypeOf data Is ListCOM.ListCOM Then
                            Return CType(data, ListCOM.ListCOM).ToJson(False)
                        End If
                        ' A non-ListCOM value labelled "list" takes the general SerializeObject
                        ' path.
                        Return SerializeObject(data)
                    Case "2d"
                        Dim arr As Array = TryCast(data, Array)
                        If arr Is Nothing OrElse arr.Rank <> 2 Then Throw New ArgumentException("from_=2d 但数据不是二维数组")
                        ' Bounds are read from the array itself, so VBA 1-based arrays work. A
                        ' 1-to-2 by 1-to-3 array of a..f gives [["a","b","c"],["d","e","f"]], with
                        ' rows as the outer level.
                        Dim r1 = arr.GetLowerBound(0) : Dim r2 = arr.GetUpperBound(0)
                        Dim c1 = arr.GetLowerBound(1) : Dim c2 = arr.GetUpperBound(1)
                        Dim sb As New StringBuilder("[")
                        For i = r1 To r2
                            ' A comma goes before every element except the first of each level, so
                            ' no trailing comma appears.
                            If i > r1 Then sb.Append(",")
                            sb.Append("[")
                            For j = c1 To c2
                                If j > c1 Then sb.Append(",")
                                Dim cell = arr.GetValue(i, j)
                                ' Each cell is serialized on its own by JsonConvert. A Nothing
                                ' cell gives null, and nested COM containers in cells do not pass
                                ' through ConvertVBAObject.
                                sb.Append(JsonConvert.SerializeObject(If(cell, Nothing)))
                            Next
                            sb.Append("]")
                        Next
                        sb.Append("]")
                        Return sb.ToString()
                    Case "1d"
                        Dim arr As Array = TryCast(data, Array)
                        If arr Is Nothing OrElse arr.Rank <> 1 Then Throw New ArgumentException("from_=1d 但数据不是一维数组")
                        Dim sb As New StringBuilder("[")
                        Dim lb = arr.GetLowerBound(0)
                        Dim ub = arr.GetUpperBound(0)
                        ' Same scheme for one dimension. A zero-based array holding 1, "x" and
                        ' Nothing gives [1,"x",null], and an empty array gives [].
                        For i = lb To ub
                            If i > lb Then sb.Append(",")
                            Dim cell = arr.GetValue(i)
                            sb.Append(JsonConvert.SerializeObject(If(cell, Nothing)))
                        Next
                        sb.Append("]")
                        Return sb.ToString()
                    Case "df"
                        If TypeOf data Is DataFrameCOM.DataFrameCOM Then
                            Return CType(data, DataFrameCOM.DataFrameCOM).ToJson(False)
                        Else
                            Throw New ArgumentException("from_=df 但数据不是 DataFrameCOM")
                        End If
                    Case "vbadict"
                        ' The "vbadict" keyword, "obj"/"json" and any unrecognised keyword all
                        ' fall back to SerializeObject, so JsonFrom never rejects a keyword
                        ' outright.
                        Return SerializeObject(data)
                    Case "coll"
                        Return CollectionToJson(data)
                    Case "obj", "json"
                        Return SerializeObject(data)
                    Case Else
                        Return SerializeObject(data)
                End Select
            Catch ex As Exception
                ' As in JsonTo, errors are rethrown as a plain Exception prefixed with the method
                ' name, dropping the original exception.
                Throw New Exception($"JsonFrom error: {ex.Message}")
            End Try
        End Function

#End Region


#Region "shared Cdp"
        Public Shared Sub SetSharedCdp(ByVal cdp As CDPWebSocket.CDPWebSocket)
            ' Replaces the reference for every instance at once; passing Nothing clears it for all
            ' of them.
            _sharedCdp = cdp
        End Sub
        Public Shared ReadOnly Property Cdp As CDPWebSocket.CDPWebSocket
            Get
                Return _sharedCdp
            End Get
        End Property
#End Region

#Region "新增：面向对象的JSON操作方法"

        ''' <summary>
        ''' 创建一个新的空 JSON 对象
        ''' </summary>
        ''' <returns>JsonObject 对象</returns>
        Public Function CreateObject() As IJsonObject Implements IJsonCOM.CreateObject
            Return New JsonObject()
        End Function

        ''' <summary>
        ''' 解析 JSON 字符串为 JSON 对象
        ''' </summary>
        ''' <param name="jsonString">JSON 字符串</param>
        ''' <returns>JsonObject 对象</returns>
        Public Function ParseObject(ByVal jsonString As String) As IJsonObject Implements IJsonCOM.ParseObject
            Try
                ' JObject.Parse fails on a root array, a scalar or malformed text; the parser's
                ' message is appended to the ArgumentException text.
                Dim jObject As JObject = JObject.Parse(jsonString)
                Return New JsonObject(jObject)
            Catch ex As Exception
                Throw New ArgumentException("解析 JSON 对象失败: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' 创建一个新的空 JSON 数组
        ''' </summary>
        ''' <returns>JsonArray 对象</returns>
        Public Function CreateArray() As IJsonArray Implements IJsonCOM.CreateArray
            Return New JsonArray()
        End Function

        ''' <summary>
        ''' 解析 JSON 字符串为 JSON 数组
        ''' </summary>
        ''' <param name="jsonString">JSON 字符串</param>
        ''' <returns>JsonArray 对象</returns>
        Public Function ParseArray(ByVal jsonString As String) As IJsonArray Implements IJsonCOM.ParseArray
            Try
                ' The mirror of ParseObject: a root object or scalar fails here, because
                ' JArray.Parse accepts only an array root.
                Dim jArray As JArray = JArray.Parse(jsonString)
                Return New JsonArray(jArray)
            Catch ex As Exception
                Throw New ArgumentException("解析 JSON 数组失败: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' 将 VBA 对象转换为 JSON 对象或数组
        ''' </summary>
        ''' <param name="vbaObject">VBA 对象（Dictionary、Collection、Array 等）</param>
        ''' <returns>JsonObject 或 JsonArray 对象</returns>
        Public Function FromVbaObject(ByVal vbaObject As Object) As Object Implements IJsonCOM.FromVbaObject
            Try
                ' 处理 Dictionary 类型
                If TypeOf vbaObject Is Scripting.Dictionary Then
                    Dim dict As Scripting.Dictionary = CType(vbaObject, Scripting.Dictionary)
                    Dim jObj As New JObject()
                    ' Keys are copied into an Object array first and each value is looked up by
                    ' key.
                    Dim keys() As Object = CType(dict.Keys(), Object())
                    For Each key As Object In keys
                        Dim value As Object = dict.Item(key)
                        ' Keys pass through CStr, so a numeric key 1 becomes "1", and a later key
                        ' with the same text overwrites the earlier entry. Values go straight to
                        ' JToken.FromObject, not through ConvertVBAObject.
                        jObj(CStr(key)) = If(value Is Nothing, CType(JValue.CreateNull(), JToken), JToken.FromObject(value))
                    Next
                    Return New JsonObject(jObj)
                End If

                ' 处理 Collection 类型
                If TypeOf vbaObject Is Collection Then
                    Dim coll As Collection = CType(vbaObject, Collection)
                    Dim jArr As New JArray()
                    ' Collections are indexed from 1 to Count, matching VBA Collection numbering.
                    For i As Integer = 1 To coll.Count
                        jArr.Add(If(coll(i) Is Nothing, CType(JValue.CreateNull(), JToken), JToken.FromObject(coll(i))))
                    Next
                    Return New JsonArray(jArr)
                End If

                ' 处理 Array 类型
                If TypeOf vbaObject Is Array Then
                    Dim arr As Array = CType(vbaObject, Array)
                    Dim jArr As New JArray()
                    ' For Each visits every element regardless of rank, so a multidimensional
                    ' array is flattened into one JSON array.
                    For Each item As Object In arr
                        jArr.Add(If(item Is Nothing, CType(JValue.CreateNull(), JToken), JToken.FromObject(item)))
                    Next
                    Return New JsonArray(jArr)
                End If

                ' This throw sits inside the Try, so the catch below wraps it again and the caller
                ' sees two message prefixes joined.
                Throw New ArgumentException("不支持的对象类型，仅支持 Dictionary/Collection/Array")

            Catch ex As Exception
                Throw New ArgumentException("转换 VBA 对象失败: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' 序列化对象为格式化的 JSON 字符串
        ''' </summary>
        ''' <param name="obj">要序列化的对象</param>
        ''' <param name="prettyPrint">是否格式化（缩进）</param>
        ''' <returns>JSON 字符串</returns>
        Public Function SerializeObject(ByVal obj As Object, Optional ByVal prettyPrint As Boolean = False, Optional 可传入vba及COM字典_集合套字典_json字符串 As String = "") As String Implements IJsonCOM.SerializeObject
            Try
                ' prettyPrint only affects the final ConvertVBAObject path. Valid JSON strings,
                ' DictionaryCOM and ListCOM return earlier in their own formatting.
                If obj Is Nothing Then Return "null"

                ' 如果已经是 JSON 字符串，先检测并返回
                If IsJsonString(obj) Then Return obj.ToString()
                ' 如果是 ComObject（DictionaryCOM、ListCOM 等），优先通过 ToJson 转换，
                ' 保持与 ListCOM 一致的序列化行为（ListCOM.ToJson 只序列化数据，不含方法名）
                If TypeOf obj Is DictionaryCOM.DictionaryCOM Then
                    Dim com As DictionaryCOM.DictionaryCOM = CType(obj, DictionaryCOM.DictionaryCOM)
                    Return com.ToJson("")
                End If
                If TypeOf obj Is ListCOM.ListCOM Then
                    Dim com As ListCOM.ListCOM = CType(obj, ListCOM.ListCOM)
                    Return com.ToJson(False)
                End If
                ' 预转换：把 VBA 集合 / COM 对象 转成 .NET 原生类型，使序列化正常
                Dim converted As Object = ConvertVBAObject(obj)

                ' Indented output is chosen only when prettyPrint is True; the default produces
                ' single-line JSON.
                Dim format As Formatting = If(prettyPrint, Formatting.Indented, Formatting.None)
                Return JsonConvert.SerializeObject(converted, format)

            Catch ex As Exception
                ' Any failure, including one raised by a ToJson call, surfaces as an
                ' ArgumentException with the message prefixed.
                Throw New ArgumentException("序列化失败: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' 获取 JSON 字符串的根节点类型
        ''' </summary>
        ''' <param name="json">JSON 字符串</param>
        ''' <returns>"object" 或 "array"，否则返回空字符串</returns>
        Public Function GetJsonType(ByVal json As String) As String Implements IJsonCOM.GetJsonType
            ' Whitespace-only input returns an empty string without attempting a parse.
            If String.IsNullOrWhiteSpace(json) Then Return ""

            Dim jsonText As String = json.Trim()
            If jsonText.Length = 0 Then Return ""

            Try
                ' A scalar root such as 42 or "x" parses but still yields an empty string, as does
                ' malformed text, so an empty result does not tell the two apart.
                Dim token As JToken = JToken.Parse(jsonText)
                If TypeOf token Is JArray Then
                    Return "array"
                ElseIf TypeOf token Is JObject Then
                    Return "object"
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 判断字符串是否为有效的 JSON（须以 { 或 [ 开头）
        ''' </summary>
        ''' <param name="obj">要检测的object</param>
        ''' <returns>True 表示是有效 JSON，False 表示不是</returns>
        Public Function IsJsonString(ByVal obj As Object) As Boolean Implements IJsonCOM.IsJsonString
            ' Only actual String values qualify; any other type, even one whose ToString is JSON,
            ' returns False.
            If obj Is Nothing OrElse Not TypeOf obj Is String Then Return False

            Dim json As String = CType(obj, String).Trim()

            ' 快速检查
            If String.IsNullOrWhiteSpace(json) Then Return False
            ' The input is trimmed before this check, so " [1,2] " passes. Valid scalar JSON such
            ' as 42 or "true" returns False here without parsing.
            If Not json.StartsWith("{") AndAlso Not json.StartsWith("[") Then Return False

            ' 使用 JToken.Parse 验证，但直接 try-catch
            Try
                ' JToken.Parse 可以同时处理 JObject 和 JArray
                Dim token As JToken = JToken.Parse(json)
                ' 成功解析则是有效的JSON
                Return True
            Catch ex As JsonException
                ' JSON格式错误
                Return False
            Catch ex As Exception
                ' 其他异常
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 将 VBA 对象转换为 JSON 兼容的 .NET 对象（递归处理嵌套）
        ''' </summary>
        ''' <param name="obj">要转换的对象</param>
        ''' <returns>JSON 兼容的对象</returns>
        Private Function ConvertVBAObject(ByVal obj As Object) As Object
            ' Recursive entry point, used by SerializeObject and by the array branch below for
            ' each element.
            If obj Is Nothing Then Return Nothing

            Dim objType As Type = obj.GetType()

            ' 如果是 DictionaryCOM 或 ListCOM，优先调用 ToDictionary/ToCollection 提取真实 VBA 对象
            Try
                ' A DictionaryCOM is swapped for its ToDictionary("") result. If that call throws,
                ' the original object continues down the checks below.
                If TypeOf obj Is DictionaryCOM.DictionaryCOM Then
                    Dim com As DictionaryCOM.DictionaryCOM = CType(obj, DictionaryCOM.DictionaryCOM)
                    obj = com.ToDictionary("")
                End If
            Catch ex As Exception
                '  兼容处理：如果 ToDictionary 失败，继续使用原始对象
            End Try


            ' 简单类型直接返回
            If IsSimpleType(obj) Then Return obj

            ' 尝试处理已被前置转换的字典类型 (VBA Dictionary 或 ComObject 代理)
            Dim dictResult As Object = TryConvertVBADictionary(obj)
            ' A Nothing result is taken to mean the object is not a dictionary, and the method
            ' moves on to the collection checks.
            If dictResult IsNot Nothing Then Return dictResult

            ' 如果是 ListCOM，优先调用 ToCollection 提取真实 VBA 集合对象
            Try
                ' ListCOM is unwrapped only after the dictionary attempt, so
                ' TryConvertVBADictionary receives the ListCOM itself; a failed ToCollection
                ' leaves the ListCOM in place.
                If TypeOf obj Is ListCOM.ListCOM Then
                    Dim com As ListCOM.ListCOM = CType(obj, ListCOM.ListCOM)
                    obj = com.ToCollection()
                End If
            Catch ex As Exception
                '  兼容处理：如果 ToCollection 失败，继续使用原始对象
            End Try

            ' 尝试处理已被前置转换的集合类型 (VBA Collection 或 ComObject 代理)
            Dim collResult As Object = TryConvertVBACollection(obj)
            If collResult IsNot Nothing Then Return collResult

            ' 尝试作为数组处理
            Try
                ' Arrays become List(Of Object) with each element converted recursively, so nested
                ' arrays and dictionaries inside are handled too; a multidimensional array comes
                ' out flattened.
                If obj.GetType().IsArray Then
                    Dim arr As Array = CType(obj, Array)
                    Dim list As New List(Of Object)
                    For Each item As Object In arr
                        list.Add(ConvertVBAObject(item))
                    Next
                    Return list
                End If
            Catch ex As Exception
                '  不是数组，继续后续处理
            End Try

            ' 尝试获取 COM 对象的名称或类型信息
            Try
                ' Any remaining object whose ToString is not the generic COM proxy name is emitted
                ' as that text. A plain .NET class without an override therefore becomes its full
                ' type name as a JSON string.
                Dim objName As String = obj.ToString()
                ' 如果 ToString 返回了有效信息，直接返回
                If objName <> "System.__ComObject" Then
                    Return objName
                End If
            Catch ex As Exception
                '  ToString 失败
            End Try

            ' 尝试通过 TypeInfo 获取信息
            Try
                ' Unnamed COM proxies get their type description with a marker prefix; if none is
                ' available the object becomes null.
                Dim typeInfo As String = GetObjectTypeInfo(obj)
                If Not String.IsNullOrEmpty(typeInfo) Then
                    Return String.Format("【COM对象】{0}", typeInfo)
                End If
            Catch ex As Exception
                '  无法获取类型信息
            End Try

            ' 其他类型无法序列化，返回 Nothing（转换为 null）
            Return Nothing
        End Function


        ''' <summary>
        ''' 检查对象是否为简单数据类型（可直接序列化）
        ''' </summary>
        Private Function IsSimpleType(ByVal obj As Object) As Boolean
            ' Nothing counts as simple, so ConvertVBAObject would hand it on unchanged.
            If obj Is Nothing Then Return True

            Dim t As Type = obj.GetType()

            ' 基本类型和字符串
            If t.IsPrimitive OrElse t.IsEnum OrElse
               t.Equals(GetType(String)) OrElse
               t.Equals(GetType(DateTime)) OrElse
               t.Equals(GetType(Decimal)) OrElse
               t.Equals(GetType(Guid)) OrElse
               t.Equals(GetType(Boolean)) Then
                ' These types serialize directly as JSON numbers, strings or booleans without any
                ' conversion.
                Return True
            End If

            ' 如果是 Dictionary、List、Collection 等集合类型，不是简单类型
            ' 应该由 ConvertVBAObject 的特定方法处理
            If Marshal.IsComObject(obj) Then
                ' A COM object is never treated as simple, so VBA dictionaries and collections
                ' reach the conversion routines.
                Return False
            End If

            ' String also implements IEnumerable but is accepted earlier, so strings never reach
            ' this test. Any dictionary, list or sequence is left for the conversion routines.
            If TypeOf obj Is IDictionary OrElse TypeOf obj Is IList OrElse TypeOf obj Is IEnumerable Then
                Return False
            End If

            ' Any other .NET object counts as simple, so it goes unchanged to JsonConvert for
            ' serialization.
            Return True
        End Function

#End Region

    End Class
End Namespace
