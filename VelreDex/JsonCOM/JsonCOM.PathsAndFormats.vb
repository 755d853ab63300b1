' Computes weight-unit factors, looks up and creates values inside Newtonsoft JToken trees by
' dotted paths, and converts JSON to and from text formats and COM collection types.
' GetWeightUnitFactor maps a unit name to kilograms per unit, with -1 for an unknown name.
' FindTokenIgnoreCase reads along a path through FindPropertyIgnoreCase without changing the tree.
' CreatePathAndSetValue handles a leading root-array segment such as "[0]" or "[*]" and then hands
' over to CreatePathOnToken. That method builds missing objects and arrays through
' GetOrCreateProperty and GetOrCreateArray, recurses for "[*]" segments, and gets each leaf from
' ParseValueToJToken.
Option Strict Off
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Linq
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Serialization
Imports System.IO
Imports System.Text

Imports System.Runtime.InteropServices

Namespace JsonCOM
Partial Public Class JsonCOM
    Implements IJsonCOM
    ''' <summary>
    ''' Returns the number of kilograms in one unit, so amount × factor gives kilograms, e.g. 500
    ''' with "克" gives 500 × 0.001 = 0.5. Null, blank and unrecognised names return -1.
    ''' </summary>
    Private Function GetWeightUnitFactor(unitName As String) As Double
        If String.IsNullOrWhiteSpace(unitName) Then
            Return -1
        End If

        ' 标准化处理：去除空白、括号内容、转大写
        Dim normalized As String = unitName.Trim().ToUpperInvariant()

        ' 移除括号及其内容
        normalized = System.Text.RegularExpressions.Regex.Replace(normalized, "\s*\([^)]*\)", "")

        ' 移除空格（含全角空格）
        normalized = normalized.Replace(" ", "").Replace("　", "")

        ' 2. 精确映射表（不区分大小写）
        Select Case normalized
        '1
            Case "千克", "公斤", "KG", "KGS", "KILOGRAM", "KILOGRAMS", "KG."
                Return 1
        '0.001
            Case "克", "G", "GM", "GRAM", "GRAMS", "G."
                Return 0.001
        '1000
            Case "吨", "T", "MT", "TON", "TONS", "METRICTON", "公吨", "TONNE", "TONNES"
                Return 1000
        '0.453592
            Case "磅", "LB", "LBS", "L.B", "POUND", "POUNDS"
                Return 0.453592
        '0.5
            Case "斤"
                Return 0.5
        '0.05
            Case "两"
                Return 0.05
        '0.000001
            Case "毫克", "MG", "MILLIGRAM", "MILLIGRAMS"
                Return 0.000001
        '0.0283495
            Case "盎司", "OZ", "OUNCE", "OUNCES"
                Return 0.0283495
        '0.0002
            Case "克拉", "CT", "CARAT", "CARATS"
                Return 0.0002
            ' Names outside the exact table fall back to substring tests, and their order matters:
            ' a name with both 千 and 克 is caught as kilograms before the plain-克 branch. For
            ' "毫克/片", the 克 branch is skipped because of 毫, so it reaches the 毫 branch and returns
            ' 0.000001.
            Case Else
                ' 3. 模糊匹配关键词
                If normalized.Contains("千") AndAlso
                   (normalized.Contains("克") OrElse normalized.Contains("GRAM") OrElse normalized.Contains("KG")) Then
                    Return 1
                ElseIf normalized.Contains("克") AndAlso Not normalized.Contains("千") AndAlso Not normalized.Contains("毫") Then
                    Return 0.001
                ElseIf normalized.Contains("吨") OrElse normalized.Contains("TON") Then
                    Return 1000
                ElseIf normalized.Contains("磅") OrElse normalized.Contains("LB") OrElse normalized.Contains("POUND") Then
                    Return 0.453592
                ElseIf normalized.Contains("斤") Then
                    Return 0.5
                ElseIf normalized.Contains("两") Then
                    Return 0.05
                ElseIf normalized.Contains("毫") Then
                    Return 0.000001
                ElseIf normalized.Contains("盎") OrElse normalized.Contains("OZ") Then
                    Return 0.0283495
                Else
                    Return -1
                End If
        End Select
    End Function

    ''' <summary>
    ''' 查找Token，忽略大小写
    ''' </summary>
    Private Function FindTokenIgnoreCase(root As JToken, path As String) As JToken
        ' 处理数组索引，如 "items[0].name"
        Dim cleanPath As String = path.Replace("$", "").Trim("."c)
        ' Strips every "$" and any leading or trailing dots, then walks dot-separated segments. A
        ' segment such as "items[0]" picks an element from the named array. Any missing property,
        ' non-array value or index past the end returns Nothing. An empty path returns root
        ' itself.
        Dim parts As String() = cleanPath.Split("."c)

        Dim current As JToken = root
        For Each part As String In parts
            If String.IsNullOrEmpty(part) Then Continue For

            ' 检查是否有数组索引
            Dim match As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(part, "^(\w+)\[(\d+)\]$")
            If match.Success Then
                Dim arrayName As String = match.Groups(1).Value
                Dim index As Integer = CInt(match.Groups(2).Value)

                Dim arrayProp As JProperty = FindPropertyIgnoreCase(current, arrayName)
                If arrayProp Is Nothing Then Return Nothing

                Dim arr As JArray = TryCast(arrayProp.Value, JArray)
                If arr Is Nothing OrElse index >= arr.Count Then Return Nothing
                ' Indexes are zero-based; "items[2]" on a two-element array fails the Count check
                ' above and yields Nothing rather than throwing.
                current = arr(index)
            Else
                Dim prop As JProperty = FindPropertyIgnoreCase(current, part)
                If prop Is Nothing Then Return Nothing
                current = prop.Value
            End If
        Next

        Return current
    End Function

    ''' <summary>
    ''' 查找属性，忽略大小写
    ''' </summary>
    Private Function FindPropertyIgnoreCase(token As JToken, name As String) As JProperty
        ' Only a JObject has properties, so an array or scalar here ends the lookup with Nothing.
        Dim obj As JObject = TryCast(token, JObject)
        If obj Is Nothing Then Return Nothing

        For Each prop As JProperty In obj.Properties()
            ' The first property whose name matches in any letter case wins, in document order.
            If prop.Name.Equals(name, StringComparison.OrdinalIgnoreCase) Then
                Return prop
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' 将字符串值解析为合适的JToken（忽略大小写）
    ''' </summary>
    Private Function ParseValueToJToken(value As String, Optional forceString As Boolean = True) As JToken
        ' With forceString left True, only text wrapped in {} or [] is parsed as JSON and
        ' everything else stays a string. With False the type is inferred: "true" becomes a
        ' boolean, "42" an Integer, "3000000000" a Long because it exceeds Integer.MaxValue, and
        ' "1.5" a Double. Null or empty input always gives an empty string value.
        If String.IsNullOrEmpty(value) Then
            Return New JValue("")
        End If

        Try
            ' 检查是否是JSON格式的字符串
            If (value.StartsWith("{") AndAlso value.EndsWith("}")) OrElse
               (value.StartsWith("[") AndAlso value.EndsWith("]")) Then
                ' Text that looks like JSON but does not parse, e.g. "{abc}", throws here and is
                ' caught below, coming back as a plain string.
                Return JToken.Parse(value)
            End If

            If forceString Then
                ' 强制作为字符串处理
                Return New JValue(value)
            End If

            ' 如果要求自动检测类型（用于某些特殊场景）
            If value.StartsWith("""") AndAlso value.EndsWith("""") Then
                ' Trim removes every leading and trailing quote, so "\"\"x\"\"" becomes x, not "x"
                ' with its inner quotes.
                Return JValue.CreateString(value.Trim(""""c))
            ElseIf value.Equals("true", StringComparison.OrdinalIgnoreCase) Then
                Return New JValue(True)
            ElseIf value.Equals("false", StringComparison.OrdinalIgnoreCase) Then
                Return New JValue(False)
            ElseIf value.Equals("null", StringComparison.OrdinalIgnoreCase) Then
                Return JValue.CreateNull()
            Else
                ' 尝试解析为数字
                Dim longValue As Long
                If Long.TryParse(value, longValue) Then
                    If longValue >= Integer.MinValue AndAlso longValue <= Integer.MaxValue Then
                        Return New JValue(CInt(longValue))
                    Else
                        Return New JValue(longValue)
                    End If
                End If

                Dim doubleValue As Double
                ' Double.TryParse uses the current culture, so the decimal separator it accepts
                ' depends on the machine.
                If Double.TryParse(value, doubleValue) Then
                    Return New JValue(doubleValue)
                End If

                ' 默认作为字符串
                Return New JValue(value)
            End If
        Catch ex As Exception
            ' 如果解析失败，作为字符串处理
            Return New JValue(value)
        End Try
    End Function

    ''' <summary>
    ''' An empty path, or one made only of "$" and dots, sets nothing. A leading "[n]" or "[*]"
    ''' needs root to be a JArray, or an ArgumentException is thrown. Every other path goes straight
    ''' to CreatePathOnToken.
    ''' </summary>
    Private Sub CreatePathAndSetValue(root As JToken, path As String, value As String, Optional forceString As Boolean = True)
        ' 清理路径：移除开头的$和点号
        Dim cleanPath As String = path.TrimStart("$"c).TrimStart("."c)

        ' 对于空路径或根数组路径的特殊处理
        If String.IsNullOrEmpty(cleanPath) Then
            Return
        End If

        ' 处理以数组开头的路径（如 [0].name 或 [*].name）
        If cleanPath.StartsWith("[") Then
            Dim closeIdx As Integer = cleanPath.IndexOf("]"c)
            If closeIdx > 0 Then
                Dim arrayIndexStr As String = cleanPath.Substring(1, closeIdx - 1)

                ' 先检查是否是 [*]，再尝试解析为索引
                If arrayIndexStr = "*" Then
                    ' 非精确匹配: [*] - 遍历所有元素设置值
                    If TypeOf root Is JArray Then
                        Dim rootArray As JArray = CType(root, JArray)
                        Dim remainingPath As String = ExtractRemainingPath(cleanPath, closeIdx)

                        ' ToList takes a snapshot, so replacing elements inside the loop does not
                        ' change the collection being enumerated. An empty root array is left
                        ' untouched.
                        For Each elem As JToken In rootArray.ToList()
                            If String.IsNullOrEmpty(remainingPath) Then
                                ' 如果没有剩余路径，直接设置元素值
                                elem.Replace(ParseValueToJToken(value, forceString))
                            Else
                                ' 递归处理每个元素（连续嵌套支持）
                                CreatePathOnToken(elem, remainingPath, value, forceString)
                            End If
                        Next
                        Return
                    Else
                        Throw New ArgumentException("Path starts with [*] but root is not an array")
                    End If
                End If

                ' 尝试解析为具体数字索引
                Dim arrayIndex As Integer
                ' Bracket contents that are neither "*" nor an integer fall through to the general
                ' handling at the end.
                If Integer.TryParse(arrayIndexStr, arrayIndex) Then
                    ' 确保是数组
                    If TypeOf root Is JArray Then
                        Dim rootArray As JArray = CType(root, JArray)

                        ' 确保数组有足够的元素
                        While rootArray.Count <= arrayIndex
                            ' The gap is filled with empty objects so the target and any later
                            ' elements can take property paths. For example, "[2].name" on an
                            ' empty array adds three objects, then sets name on the third.
                            rootArray.Add(New JObject()) ' 创建新对象而不是null
                        End While

                        ' targetElement is taken before any replacement, so the recursive call
                        ' below works on the element that is in the array now.
                        Dim targetElement As JToken = rootArray(arrayIndex)
                        Dim remainingPath As String = ExtractRemainingPath(cleanPath, closeIdx)

                        If String.IsNullOrEmpty(remainingPath) Then
                            ' 如果没有剩余路径，直接设置元素值
                            rootArray(arrayIndex) = ParseValueToJToken(value, forceString)
                        Else
                            ' 递归处理剩余路径
                            CreatePathOnToken(targetElement, remainingPath, value, forceString)
                        End If
                        Return
                    Else
                        Throw New ArgumentException("Path starts with array index but root is not an array")
                    End If
                End If
            End If
        End If

        ' 如果路径不以数组开头，直接使用当前方法处理
        CreatePathOnToken(root, cleanPath, value, forceString)
    End Sub

    ''' <summary>
    ''' 提取剩余路径
    ''' </summary>
    Private Function ExtractRemainingPath(cleanPath As String, closeIdx As Integer) As String
        ' Returns what follows the "]" at closeIdx, without the joining dot. "[0].name" with
        ' closeIdx 2 gives "name", "[0]" gives "", and "[0]name" gives "name".
        If closeIdx + 1 < cleanPath.Length AndAlso cleanPath(closeIdx + 1) = "."c Then
            Return cleanPath.Substring(closeIdx + 2)
        ElseIf closeIdx + 1 = cleanPath.Length Then
            Return ""
        Else
            Return cleanPath.Substring(closeIdx + 1)
        End If
    End Function


    ''' <summary>
    ''' 在指定token上创建路径并设置值（内部方法）
    ''' </summary>
    ''' <param name="current">当前操作的token，非JObject的数组元素会被替换为新对象</param>
    ''' <param name="cleanPath">清理后的路径（已去除开头符号）</param>
    ''' <param name="value">要设置的值</param>
    ''' <param name="forceString">是否强制为字符串</param>
    ''' <exception cref="InvalidOperationException">当current不是JObject且不是数组元素时抛出</exception>
    Private Sub CreatePathOnToken(current As JToken, cleanPath As String, value As String, forceString As Boolean)
        ' 空路径终止
        If String.IsNullOrEmpty(cleanPath) Then
            ' Each dot segment other than the last is resolved to an object, creating or replacing
            ' values as needed. The last segment receives the parsed value. An empty path does
            ' nothing.
            Return
        End If

        ' current必须是JObject类型才能定位路径
        If Not TypeOf current Is JObject Then
            ' 如果是数组中的元素，用新对象替换该元素
            If current.Parent IsNot Nothing AndAlso TypeOf current.Parent Is JArray Then
                ' A non-object array element, such as a scalar or a padding entry, is swapped for
                ' a fresh JObject in the same slot so the path can continue. Its old value is
                ' discarded.
                Dim parentArray As JArray = CType(current.Parent, JArray)
                Dim elementIndex As Integer = parentArray.IndexOf(current)
                If elementIndex >= 0 Then
                    Dim newObj As New JObject()
                    parentArray(elementIndex) = newObj
                    current = newObj
                Else
                    Throw New InvalidOperationException("Cannot locate token in parent array")
                End If
            Else
                ' 其他类型，无法定位路径
                Throw New InvalidOperationException("Cannot create object path on non-object token")
            End If
        End If

        ' Splitting on "." alone means property names that contain a dot cannot be addressed.
        Dim parts As String() = cleanPath.Split("."c)
        Dim obj As JObject = CType(current, JObject)

        ' 遍历中间路径部分（除了最后一个）
        For i As Integer = 0 To parts.Length - 2
            Dim part As String = parts(i)

            ' 检查是否是数组索引形式 (例如: contacts[0].name 或 contacts[*].name)
            Dim arrayMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(part, "^(\w+)\[(\d+)\]$")
            ' Property names here go through the JObject indexer, which matches names exactly.
            ' That differs from the case-insensitive lookup used for reading.
            If arrayMatch.Success Then
                Dim arrayName As String = arrayMatch.Groups(1).Value
                Dim index As Integer = CInt(arrayMatch.Groups(2).Value)

                ' 获取或创建数组
                Dim arr As JArray = GetOrCreateArray(obj, arrayName)
                ' Intermediate arrays are padded with objects, not nulls, because the next segment
                ' needs an object to descend into.
                While arr.Count <= index
                    arr.Add(New JObject())
                End While

                obj = CType(arr(index), JObject)
                Continue For
            End If

            ' 检查是否是通配符数组形式 (例如: contacts[*].name)
            Dim wildcardMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(part, "^(\w+)\[\*\]$")
            ' A wildcard in the middle applies the rest of the path to every existing element and
            ' then stops this call. A newly created or empty array therefore gets nothing set.
            If wildcardMatch.Success Then
                ' 中间路径有通配符，递归处理所有元素
                Dim arrayName As String = wildcardMatch.Groups(1).Value

                ' 获取或创建数组
                Dim arr As JArray = GetOrCreateArray(obj, arrayName)

                ' 递归处理剩余路径
                Dim remainingParts As String() = New String(parts.Length - i - 2) {}  ' length = parts.Length - i - 1，index范围0-(length-1)
                ' Example: parts a, b[*], c, d with i = 1 gives a three-element-long copy length
                ' of 4 - 1 - 1 = 2, so the remaining path is "c.d".
                Array.Copy(parts, i + 1, remainingParts, 0, parts.Length - i - 1)
                Dim remainingPath As String = String.Join(".", remainingParts)

                ' The snapshot is needed because the recursion may replace non-object elements in
                ' this array.
                For Each elem As JToken In arr.ToList()
                    CreatePathOnToken(elem, remainingPath, value, forceString)
                Next
                Return
            End If

            ' An existing non-object value at this name is overwritten with an empty object, so
            ' data there is lost.
            obj = GetOrCreateProperty(obj, part)
        Next

        ' 设置最终值
        Dim lastPart As String = parts(parts.Length - 1)

        ' 检查最后一个部分是否是通配符数组形式 (例如: contacts[*])
        Dim lastWildcardMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(lastPart, "^(\w+)\[\*\]$")
        ' A trailing "name[*]" overwrites every current element with the same parsed value. If the
        ' array is missing it is created empty and nothing more is set.
        If lastWildcardMatch.Success Then
            ' 最后一个部分有通配符：作用到所有子元素
            Dim arrayName As String = lastWildcardMatch.Groups(1).Value
            Dim targetArr As JArray = GetOrCreateArray(obj, arrayName)
            For j As Integer = 0 To targetArr.Count - 1
                targetArr(j) = ParseValueToJToken(value, forceString)
            Next
            Return
        End If

        ' 检查最后一个部分是否是数组索引形式 (例如: contacts[0])
        Dim indexMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(lastPart, "^(\w+)\[(\d+)\]$")
        If indexMatch.Success Then
            Dim arrayName As String = indexMatch.Groups(1).Value
            Dim index As Integer = CInt(indexMatch.Groups(2).Value)

            Dim targetArr As JArray = GetOrCreateArray(obj, arrayName)
            ' Unlike the intermediate case, these padding slots are filled with Nothing, since
            ' only the target index receives a value.
            While targetArr.Count <= index
                targetArr.Add(Nothing)
            End While
            targetArr(index) = ParseValueToJToken(value, forceString)
            Return ' 添加Return以避免后续执行
        End If

        ' 普通属性，直接设置
        obj(lastPart) = ParseValueToJToken(value, forceString)
    End Sub

    ''' <summary>
    ''' 获取或创建属性
    ''' </summary>
    Private Function GetOrCreateProperty(parent As JObject, name As String) As JObject
        ' Returns the child object under name, creating it when absent. It also replaces any
        ' existing scalar or array at that name with a new empty object.
        Dim existing As JToken = parent(name)
        If existing IsNot Nothing Then
            If TypeOf existing Is JObject Then
                Return CType(existing, JObject)
            Else
                ' 如果存在但不是对象，替换为新对象
                Dim newObj As New JObject()
                parent(name) = newObj
                Return newObj
            End If
        Else
            Dim newObj As New JObject()
            parent(name) = newObj
            Return newObj
        End If
    End Function

    ''' <summary>
    ''' 获取或创建数组
    ''' </summary>
    Private Function GetOrCreateArray(parent As JObject, name As String) As JArray
        ' Returns the array under name. An absent value or a non-array value is replaced by a new
        ' empty JArray attached to parent.
        Dim existing As JToken = parent(name)
        If existing IsNot Nothing Then
            If TypeOf existing Is JArray Then
                Return CType(existing, JArray)
            End If
        End If

        ' 创建新数组
        Dim newArr As New JArray()
        parent(name) = newArr
        Return newArr
    End Function

    ''' <summary> 转换为紧凑格式（无空格、无换行） </summary>
    ''' <param name="json"></param>
    ''' <param name="转为紧凑格式"></param>
    ''' <returns></returns>
    Public Function ToCompactJson(json As String, Optional 转为紧凑格式 As String = "") As String Implements IJsonCOM.ToCompactJson
        ' Parses and re-serialises with no indentation or line breaks. Invalid JSON throws from
        ' JToken.Parse and the exception reaches the caller unchanged.
        Try
            Dim parsed = JToken.Parse(json)
            Return parsed.ToString(Formatting.None)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>转换为带缩进和换行的美观格式</summary>
    ''' <param name="json"></param>
    ''' <param name="转为带缩进和换行格式"></param>
    ''' <returns></returns>
    Public Function ToPrettyJson(json As String, Optional 转为带缩进和换行格式 As String = "") As String Implements IJsonCOM.ToPrettyJson
        ' Same round trip as ToCompactJson but with Formatting.Indented, so any valid JSON,
        ' including a bare array or scalar, is accepted.
        Try
            Dim parsed = JToken.Parse(json)
            Return parsed.ToString(Formatting.Indented)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary> 转 Dictionary（键不能为数组） </summary>
    ''' <param name="json"></param>
    ''' <returns></returns>
    Public Function JsonToDictionary(json As String) As Object Implements IJsonCOM.JsonToDictionary
        ' Only a top-level JSON object works. Nested objects and arrays come back from Json.NET as
        ' JObject and JArray values, not as nested dictionaries. Any failure is rethrown as an
        ' ArgumentException that carries only the original message.
        Try
            Dim temp As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(json)

            ' A COM Scripting.Dictionary is returned so that COM clients such as VBA get a native
            ' dictionary.
            Dim result As New Scripting.Dictionary

            For Each kvp In temp
                result.Add(kvp.Key, kvp.Value)
            Next

            Return result
        Catch ex As Exception
            Throw New ArgumentException("转 Dictionary 失败: " & ex.Message)
        End Try
    End Function

    ''' <summary> Dictionary 转 JSON（仅支持简单类型） </summary>
    ''' <param name="dict"></param>
    ''' <returns></returns>
    Public Function DictionaryToJson(dict As Object) As String Implements IJsonCOM.DictionaryToJson
        ' Keys are converted with CStr, so keys that differ only in type, such as 1 and "1",
        ' collapse into one entry, with the later value winning. A non-Scripting.Dictionary
        ' argument raises an ArgumentException.
        Try
            Dim temp As New Dictionary(Of String, Object)
            Dim vbDict As Scripting.Dictionary = TryCast(dict, Scripting.Dictionary)

            If vbDict Is Nothing Then Throw New ArgumentException("仅支持 Scripting.Dictionary")

            For Each key In vbDict.Keys()
                temp(CStr(key)) = vbDict(key)
            Next

            Return JsonConvert.SerializeObject(temp, Formatting.None)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary> 转 Collection（键不能为数组） </summary>
    ''' <param name="json"></param>
    ''' <returns></returns>
    Public Function JsonToCollection(json As String) As Object Implements IJsonCOM.JsonToCollection
        ' The input must be a top-level JSON array, or JArray.Parse fails and the failure is
        ' wrapped in an ArgumentException. Each element is stored as text from JToken.ToString, so
        ' nested objects arrive as indented JSON text rather than as objects.
        Try
            Dim arr = JArray.Parse(json)
            ' A VB Collection is 1-based, so the first array element ends up at index 1.
            Dim col As New Collection()

            For Each item As JToken In arr
                col.Add(item.ToString()) ' 默认取字符串形式
            Next

            Return col
        Catch ex As Exception
            Throw New ArgumentException("转 Collection 失败: " & ex.Message)
        End Try
    End Function

    ''' <summary>Collection 转 JSON（仅支持简单类型）</summary>
    ''' <param name="col"></param>
    ''' <returns></returns>
    Public Function CollectionToJson(col As Object) As String Implements IJsonCOM.CollectionToJson
        ' Reads items by index from 1 to Count because a VB Collection is 1-based. The items are
        ' serialised as a JSON array in their original order.
        Try
            Dim vbCol As Collection = TryCast(col, Collection)

            If vbCol Is Nothing Then Throw New ArgumentException("仅支持 Collection")

            Dim temp As New List(Of Object)

            For i As Integer = 1 To vbCol.Count
                temp.Add(vbCol(i))
            Next

            Return JsonConvert.SerializeObject(temp)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary> 根据字段列表过滤并排序JSON，支持数组和嵌套对象，静态转换 </summary>
    ''' <param name="json">原始JSON字符串</param>
    ''' <param name="fieldList">逗号分隔的字段名列表，支持嵌套路径，如"订单编号,订单日期,发货地址.城市"</param>
    ''' <param name="prettyPrint">是否格式化输出化(带缩进和换行)</param>
    ''' <returns>只包含指定字段名且已排序的JSON</returns>
    Public Function FilterJsonFields(json As String, fieldList As String, Optional prettyPrint As Boolean = False) As String Implements IJsonCOM.FilterJsonFields
        ' Blank JSON is rejected up front. A blank fieldList leaves the content as it is and only
        ' changes the formatting. Every error, including parse errors, is reported as an
        ' ArgumentException prefixed with the filter-failure text.
        Try
            If String.IsNullOrWhiteSpace(json) Then Throw New ArgumentException("JSON字符串不能为空")

            Dim jsonToken = JToken.Parse(json)

            '如果去空白字段非空，排序
            If Not String.IsNullOrWhiteSpace(fieldList) Then
                ' The filtering and ordering by the comma-separated field list is done by
                ' FilterAndSortByFieldList, which replaces the parsed token with its result.
                jsonToken = FilterAndSortByFieldList(jsonToken, fieldList)
            End If

            Dim format As Formatting = If(prettyPrint, Formatting.Indented, Formatting.None)

            Return jsonToken.ToString(format)
        Catch ex As Exception
            Throw New ArgumentException($"字段过滤失败: {ex.Message}")
        End Try
    End Function
End Class
End Namespace
