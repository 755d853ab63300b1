' Turns JSON text into merged, extracted, filtered, searched, sorted or converted results for COM
' callers, using Newtonsoft.Json tokens throughout. Each public method parses its string input
' with JToken.Parse and works on the parsed tree. It then either serializes the result back with
' Formatting.None or wraps it in a JsonObject or JsonArray for chained calls. Lookups and
' write-backs hand the parsed array to JsonArray's own Lookup and SetLookup. The extraction,
' filter, search and sort methods deep-clone what they return, and no state is shared between
' calls.
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports SuperSocket.ClientEngine
Imports System.Data
Imports MySql.Data.MySqlClient
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Namespace JsonCOM
Partial Public Class JsonCOM

#Region "Json合并功能"
    ''' <summary>
    ''' 将 JArray 转换为 1-based 二维 VBA 数组（兼容旧版）
    ''' </summary>
    Private Function ConvertJArrayTo2DArray(ByVal jarr As JArray, ByVal fieldList As String) As Array
        ' Builds a 1-based Object(rows, columns) array that VBA can index from (1,1). For an empty
        ' JArray both dimensions run from 1 to 0, so UBound is 0 and a For 1 To UBound loop does
        ' nothing.
        Dim rowCount As Integer = jarr.Count
        If rowCount = 0 Then
            Return Array.CreateInstance(GetType(Object), New Integer() {0, 0}, New Integer() {1, 1})
        End If

        ' Column order comes from ParseFieldList when it yields names, otherwise from the property
        ' order of the first element. In that case the first element must be a JObject or the
        ' CType cast throws. Later rows use only these first-row names, so properties that appear
        ' only in later rows are dropped.
        Dim fieldNames As String() = ParseFieldList(fieldList)
        If fieldNames.Length = 0 Then
            Dim firstRow As JObject = CType(jarr(0), JObject)
            fieldNames = firstRow.Properties().Select(Function(p) p.Name).ToArray()
        Else
            For i As Integer = 0 To fieldNames.Length - 1
                ' Blank names and the literal name '' become empty placeholders that keep their
                ' column position. For example, names {"id","''","name"} give a three-column array
                ' whose middle column is "" in every row.
                If String.IsNullOrWhiteSpace(fieldNames(i)) OrElse fieldNames(i).Trim() = "''" Then
                    fieldNames(i) = ""
                End If
            Next
        End If

        Dim colCount As Integer = fieldNames.Length
        ' Reached when the first row has no properties; the rows are kept but have no columns.
        If colCount = 0 Then
            Return Array.CreateInstance(GetType(Object), New Integer() {rowCount, 0}, New Integer() {1, 1})
        End If

        Dim result As Array = Array.CreateInstance(GetType(Object), New Integer() {rowCount, colCount}, New Integer() {1, 1})

        ' Example: for [{"a":1,"b":2}, 5] with names {"b","a"}, cell (1,1) comes from 2 and (1,2)
        ' from 1, while both cells of row 2 are "".
        For i As Integer = 0 To rowCount - 1
            Dim row As JToken = jarr(i)
            If row.Type = JTokenType.Object Then
                Dim jrow As JObject = CType(row, JObject)
                For j As Integer = 0 To colCount - 1
                    ' Names are trimmed here, so " id" still finds the property "id"; ContainsKey
                    ' matching is case-sensitive.
                    Dim fieldName As String = fieldNames(j).Trim()
                    ' A missing property leaves the "" default rather than Nothing, so VBA sees an
                    ' empty string in that cell.
                    Dim cellValue As Object = ""

                    If String.IsNullOrEmpty(fieldName) Then
                        cellValue = ""
                    ElseIf jrow.ContainsKey(fieldName) Then
                        ' ConvertJTokenToValue decides the VBA type stored in the cell.
                        cellValue = ConvertJTokenToValue(jrow(fieldName))
                    End If

                    ' Zero-based loop indices are shifted by one to fit the 1-based bounds, so row
                    ' i=0 and field j=2 land at (1,3).
                    result.SetValue(cellValue, i + 1, j + 1)
                Next
            Else
                ' Non-object rows, such as a bare number or a nested array, keep their row slot
                ' but every cell is "".
                For j As Integer = 0 To colCount - 1
                    result.SetValue("", i + 1, j + 1)
                Next
            End If
        Next

        Return result
    End Function

    Public Function MergeJson(ByVal json1 As String, ByVal json2 As String,
                              Optional ByVal 同名属性json2覆盖json1 As String = "") As String _
        Implements IJsonCOM.MergeJson
        Try
            ' Only Nothing or "" count as empty. A whitespace-only string goes on to JToken.Parse
            ' and fails there.
            Dim isJson1Empty As Boolean = String.IsNullOrEmpty(json1)
            Dim isJson2Empty As Boolean = String.IsNullOrEmpty(json2)

            If isJson1Empty AndAlso isJson2Empty Then Return "{}"
            ' When one side is empty, the other is reparsed and compacted whatever its JSON type,
            ' so "[1, 2]" merged with "" yields "[1,2]".
            If isJson1Empty Then Return JToken.Parse(json2).ToString(Formatting.None)
            If isJson2Empty Then Return JToken.Parse(json1).ToString(Formatting.None)

            Dim token1 As JToken = JToken.Parse(json1)
            Dim token2 As JToken = JToken.Parse(json2)

            ' Non-null property values of json2 replace same-named ones in json1. The exceptions
            ' are two objects, which merge recursively, and two arrays, which are unioned: json1's
            ' items are kept and only json2's items not already present are appended. Example:
            ' {"a":1,"t":[1,2]} with {"a":2,"t":[2,3],"b":0} gives {"a":2,"t":[1,2,3],"b":0}.
            If TypeOf token1 Is JObject AndAlso TypeOf token2 Is JObject Then
                CType(token1, JObject).Merge(token2, New JsonMergeSettings() With {.MergeArrayHandling = MergeArrayHandling.Union})
                Return token1.ToString(Formatting.None)

            ElseIf TypeOf token1 Is JArray AndAlso TypeOf token2 Is JArray Then
                ' Top-level arrays are concatenated without removing duplicates, unlike arrays
                ' nested inside an object merge, so [1,2] and [2,3] give [1,2,2,3].
                Dim array1 As JArray = CType(token1, JArray)
                Dim array2 As JArray = CType(token2, JArray)
                For Each item In array2
                    array1.Add(item)
                Next
                Return array1.ToString(Formatting.None)

            Else
                ' Any other pairing, such as an object with an array or any scalar, is rejected.
                ' The catch below wraps this message again, so callers see it after the "合并失败: "
                ' prefix.
                Throw New ArgumentException($"类型不匹配：无法合并 {token1.Type} 与 {token2.Type}，仅支持同类合并（Object+Object 或 Array+Array）")
            End If
        Catch ex As Exception
            Throw New ArgumentException("合并失败: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 合并多个 Json 字符串。toArray 模式下合并为一个数组，其他模式下所有元素必须为同一类型（全部 Object 或全部 Array）。
    ''' </summary>

    Public Function MergeJsonAll(ByVal jsonItems As Object,
                                 Optional ByVal mode As String = "toArray") As String _
        Implements IJsonCOM.MergeJsonAll
        Try
            ' Collects the string form of each usable item. Nothing entries and items whose
            ' ToString is "" are skipped silently, so they never count toward the checks below.
            Dim validStrings As New List(Of String)

            ' --- 1. 验证并提取 jsonItems ---
            If jsonItems Is Nothing Then Throw New ArgumentException("jsonItems 不能为 Nothing")
            ' A ListCOM is read through its Count and zero-based indexer; any other input must be
            ' a one-dimensional Array.
            Dim listComObj As ListCOM.ListCOM = TryCast(jsonItems, ListCOM.ListCOM)
            Dim arrayObj As Array = Nothing

            If listComObj IsNot Nothing Then
                For i As Integer = 0 To listComObj.Count - 1
                    Dim element As Object = listComObj(i)
                    If element IsNot Nothing Then
                        Dim strValue As String = element.ToString()
                        If Not String.IsNullOrEmpty(strValue) Then
                            validStrings.Add(strValue)
                        End If
                    End If
                Next
            Else
                arrayObj = TryCast(jsonItems, Array)
                If arrayObj Is Nothing Then Throw New ArgumentException("jsonItems 必须是 ListCOM 或 VBA一维数组")
                If arrayObj.Rank <> 1 Then Throw New ArgumentException("jsonItems 数组必须是一维数组")
                ' Iteration starts at the array's own lower bound, so a VBA array declared 1 To n
                ' is read in full.
                For i As Integer = arrayObj.GetLowerBound(0) To arrayObj.GetUpperBound(0)
                    Dim element As Object = arrayObj.GetValue(i)
                    If element IsNot Nothing Then
                        Dim strValue As String = element.ToString()
                        If Not String.IsNullOrEmpty(strValue) Then
                            validStrings.Add(strValue)
                        End If
                    End If
                Next
            End If

            ' --- 2. 特殊情况处理 ---
            If validStrings.Count = 0 Then Return "{}"
            ' An input with no usable items has already returned "{}" above, in every mode
            ' including toArray. With one item, toArray returns an array as it is and wraps
            ' anything else, so "{\"a\":1}" becomes [{"a":1}]. Other modes only reparse and
            ' compact the single item, so even a scalar such as "5" passes without the type check.
            If validStrings.Count = 1 Then
                If String.Equals(mode, "toArray", StringComparison.OrdinalIgnoreCase) Then
                    ' 输入只有一个元素：数组原样返回，其他类型封装为数组
                    Dim singleToken As JToken = JToken.Parse(validStrings(0))
                    Dim arrayOfOne As New JArray
                    If TypeOf singleToken Is JArray Then
                        Return singleToken.ToString(Formatting.None)
                    Else
                        arrayOfOne.Add(singleToken)
                        Return arrayOfOne.ToString(Formatting.None)
                    End If
                Else
                    Return JToken.Parse(validStrings(0)).ToString(Formatting.None)
                End If
            End If


            ' --- 3. 根据模式选择合并方式 ---
            If String.Equals(mode, "toArray", StringComparison.OrdinalIgnoreCase) Then
                ' toArray flattens one level. Each array item contributes its elements and each
                ' other item adds itself, so "[1,2]", "{\"a\":1}" and "3" yield [1,2,{"a":1},3];
                ' arrays nested inside those elements stay nested.
                Dim resultArray As New JArray()
                For Each jsonStr In validStrings
                    Dim tokenToAdd As JToken = JToken.Parse(jsonStr)
                    If TypeOf tokenToAdd Is JArray Then
                        For Each innerToken In CType(tokenToAdd, JArray)
                            resultArray.Add(innerToken)
                        Next
                    Else
                        resultArray.Add(tokenToAdd)
                    End If

                Next
                Return resultArray.ToString(Formatting.None)
            End If

            ' 默认执行类型检查的合并逻辑
            Dim firstToken As JToken = JToken.Parse(validStrings(0))
            ' Any mode string other than toArray (compared case-insensitively) reaches this point.
            ' The first item decides whether every item must be an object or every item an array.
            Dim isObjectMode As Boolean = TypeOf firstToken Is JObject
            Dim isArrayMode As Boolean = TypeOf firstToken Is JArray
            If Not isObjectMode AndAlso Not isArrayMode Then
                Throw New ArgumentException($"不支持的JSON类型: {firstToken.Type}，仅支持 Object 或 Array")
            End If
            ' Items are checked one at a time as they are merged, so a mismatch stops the loop and
            ' reports a 1-based position. The partly merged firstToken is discarded because the
            ' exception leaves the method.
            For i As Integer = 1 To validStrings.Count - 1
                Dim currentToken As JToken = JToken.Parse(validStrings(i))
                If isObjectMode AndAlso Not TypeOf currentToken Is JObject Then
                    Throw New ArgumentException($"类型不匹配：第1个元素为 Object，第{i + 1}个元素为 {currentToken.Type}，无法合并")
                End If
                If isArrayMode AndAlso Not TypeOf currentToken Is JArray Then
                    Throw New ArgumentException($"类型不匹配：第1个元素为 Array，第{i + 1}个元素为 {currentToken.Type}，无法合并")
                End If
                If isObjectMode Then
                    ' Objects merge into the first one with the same union settings as MergeJson,
                    ' so later items win on conflicting non-null values: {"a":1}, {"a":2}, {"a":3}
                    ' give {"a":3}.
                    CType(firstToken, JObject).Merge(currentToken, New JsonMergeSettings() With {.MergeArrayHandling = MergeArrayHandling.Union})
                Else
                    ' Array items are appended in item order, and duplicates are kept.
                    Dim resultArray As JArray = CType(firstToken, JArray)
                    Dim appendArray As JArray = CType(currentToken, JArray)
                    For Each item In appendArray
                        resultArray.Add(item)
                    Next
                End If
            Next

            Return firstToken.ToString(Formatting.None)

        Catch ex As ArgumentException
            ' ArgumentExceptions from the checks above pass through unchanged with their specific
            ' messages. Parse errors and other exceptions get the "合并失败: " prefix.
            Throw
        Catch ex As Exception
            Throw New ArgumentException("合并失败: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 复制一个Json对象到另一个对象,返回字符串
    ''' </summary>

    Public Function CloneJson(ByVal json As String) As String _
        Implements IJsonCOM.CloneJson
        Try
            ' The input is parsed and reserialized without indentation, so the output is the same
            ' JSON in compact form. Invalid input throws the parser's own exception, because the
            ' catch rethrows it unchanged.
            Dim token As JToken = JToken.Parse(json)
            Dim cloned As JToken = token.DeepClone()  ' 深拷贝
            Return cloned.ToString(Formatting.None)
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "Json对象提取"


    Public Function GetJsonObject(ByVal json As String, Optional ByVal path As String = "$") As JsonObject _
    Implements IJsonCOM.GetJsonObject
        Try
            Dim token As JToken = JToken.Parse(json)
            ' Paths are normalized to JSONPath. "" or "$" selects the root, a path starting with $
            ' or [ is used as given, and anything else is prefixed, so "data.user" becomes
            ' "$.data.user".
            Dim actualPath As String = path
            If String.IsNullOrEmpty(path) OrElse path = "$" Then
                actualPath = "$"
            ElseIf False = (path.StartsWith("$") OrElse path.StartsWith("[")) Then
                actualPath = "$." & path
            End If
            Dim selectedTokens As IEnumerable(Of JToken) = token.SelectTokens(actualPath)
            Dim tokenList As List(Of JToken) = selectedTokens.ToList()
            If tokenList.Count = 0 Then
                Throw New ArgumentException("路径未找到: " & path)
            End If
            ' When the path selects several tokens, only the first match is used.
            Dim resultToken As JToken = tokenList(0)
            ' An object match is deep-cloned, so the returned JsonObject shares nothing with the
            ' parsed input. Any other match is wrapped under a "value" property, so path "count"
            ' on {"count":5} yields {"value":5}.
            If resultToken.Type = JTokenType.[Object] Then
                Dim obj As JObject = CType(resultToken.DeepClone(), JObject)
                Return New JsonObject(obj)
            Else
                Dim obj As New JObject()
                obj("value") = resultToken.DeepClone()
                Return New JsonObject(obj)
            End If
        Catch ex As Exception
            Throw New ArgumentException("获取对象失败: " & ex.Message)
        End Try
    End Function

    Public Function GetJsonArray(ByVal json As String, Optional ByVal path As String = "$") As JsonArray _
        Implements IJsonCOM.GetJsonArray

        Try
            Dim token As JToken = JToken.Parse(json)
            ' Paths are normalized as in GetJsonObject, so a bare "items[0]" is read as
            ' "$.items[0]".
            Dim actualPath As String = path
            If String.IsNullOrEmpty(path) OrElse path = "$" Then
                actualPath = "$"
            ElseIf False = (path.StartsWith("$") OrElse path.StartsWith("[")) Then
                actualPath = "$." & path
            End If
            Dim selectedTokens As IEnumerable(Of JToken) = token.SelectTokens(actualPath)
            Dim tokenList As List(Of JToken) = selectedTokens.ToList()
            If tokenList.Count = 0 Then
                Throw New ArgumentException("路径未找到: " & path)
            End If
            ' A single match that is an array is returned as a clone of that array. A single
            ' non-array match is wrapped in a one-element array, so "name" on {"name":"x"} gives
            ' ["x"].
            If tokenList.Count = 1 Then
                Dim resultToken As JToken = tokenList(0)
                If resultToken.Type = JTokenType.Array Then
                    Dim arr As JArray = CType(resultToken.DeepClone(), JArray)
                    Return New JsonArray(arr)
                Else
                    Dim arr As New JArray()
                    arr.Add(resultToken.DeepClone())
                    Return New JsonArray(arr)
                End If
            Else
                ' Several matches, such as "$.items[*].id" over two items, are collected in match
                ' order into a new array such as [1,2]. Matches that are themselves arrays become
                ' nested arrays.
                Dim arr As New JArray()
                For Each t As JToken In tokenList
                    arr.Add(t.DeepClone())
                Next
                Return New JsonArray(arr)
            End If
        Catch ex As Exception
            Throw New ArgumentException("获取数组失败: " & ex.Message)
        End Try
    End Function
#End Region

#Region "Json数组查询"

#Region "对象自己筛选IJsonObject查询实现"
    ''' <summary>
    ''' 从JSON对象数组中筛选符合条件的对象（作为对象方法，返回可链式调用的对象）
    ''' </summary>
    Public Function FilterJsonArrayAsObject(ByVal json As String, _
                                            ByVal filterPath As String, _
                                            ByVal filterValue As String, _
                                            Optional ByVal filterType As Integer = 0, _
                                            Optional ByVal stringComparison As Integer = 0, _
                                            Optional ByVal filterType_0等于1不等于2包含3不包含4大于5小于6大于等于7小于等于8开头匹配9结尾匹配10正则匹配 As String = "") As IJsonArray _
        Implements IJsonCOM.FilterJsonArrayAsObject
        Try
            Dim token As JToken = JToken.Parse(json)
            ' Only a top-level array is accepted; an object or scalar input is rejected.
            If Not TypeOf token Is JArray Then
                Throw New ArgumentException("输入必须是 JSON 数组")
            End If
            Dim jArr As JArray = CType(token, JArray)
            Dim resultArr As New JArray()
            ' Each element is tested on the token that filterPath selects relative to that
            ' element. EvaluateFilter receives filterType and stringComparison unchanged and
            ' decides the match, and matching elements are deep-cloned into the result in their
            ' original order.
            For Each item As JToken In jArr
                Dim fieldToken As JToken = item.SelectToken(filterPath)
                If fieldToken IsNot Nothing Then
                    Dim match As Boolean = EvaluateFilter(fieldToken, filterValue, filterType, stringComparison)
                    If match Then
                        resultArr.Add(item.DeepClone())
                    End If
                Else
                    ' 字段不存在，仅当 filterType=NotEqual 时匹配
                    If filterType = 1 Then
                        resultArr.Add(item.DeepClone())
                    End If
                End If
            Next
            ' When nothing matches, the result is an empty JsonArray rather than Nothing.
            Return New JsonArray(resultArr)
        Catch ex As Exception
            Throw New ArgumentException("筛选失败: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 从JSON对象数组中查找第一个符合条件的对象，同时文本包含：支持忽略大小写、全字匹配。
    ''' </summary>
    Public Function FindInJsonArray(ByVal json As String,
                                    ByVal fieldPath As String,
                                    ByVal searchText As String,
                                    Optional ByVal ignoreCase As Boolean = True,
                                    Optional ByVal exactMatch As Boolean = False) As IJsonObject _
        Implements IJsonCOM.FindInJsonArray

        Try
            Dim token As JToken = JToken.Parse(json)
            If Not TypeOf token Is JArray Then Throw New ArgumentException("输入必须是 JSON 数组")

            ' 根据 ignoreCase 决定比较方式
            Dim comparison As StringComparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            Dim arr As JArray = CType(token, JArray)
            ' Elements that are not objects or lack the field are skipped. String fields are
            ' compared by their raw text without quotes and other tokens by their ToString form,
            ' so a number 42 is compared as "42" and a search for "4" finds it when exactMatch is
            ' False.
            For Each item As JToken In arr
                If TypeOf item IsNot JObject Then Continue For
                Dim obj As JObject = CType(item, JObject)
                Dim fieldToken As JToken = obj.SelectToken(fieldPath)
                If fieldToken Is Nothing Then Continue For

                ' 获取字段字符串值
                Dim fieldStr As String = If(fieldToken.Type = JTokenType.[String],
                                            fieldToken.Value(Of String)(),
                                            fieldToken.ToString())
                ' When exactMatch is False, an empty searchText matches the first object that has
                ' the field, because IndexOf of "" returns 0.
                If exactMatch Then
                    ' 全字匹配：完全相等（使用指定的比较选项）
                    If String.Equals(fieldStr, searchText, comparison) Then Return New JsonObject(CType(item.DeepClone(), JObject))
                Else
                    ' 部分匹配：包含（IndexOf 支持忽略大小写）
                    If fieldStr.IndexOf(searchText, comparison) >= 0 Then Return New JsonObject(CType(item.DeepClone(), JObject))
                End If
            Next
            ' No match returns Nothing, so VBA callers should test the result with Is Nothing.
            Return Nothing
        Catch ex As Exception
            Throw New ArgumentException("查找失败: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 查找所在位置 
    ''' </summary>

    Public Function FindIndexInJsonArray(ByVal json As String,
                                         ByVal fieldPath As String,
                                         ByVal searchText As String,
                                         Optional ByVal ignoreCase As Boolean = True,
                                         Optional ByVal exactMatch As Boolean = False) As Integer _
        Implements IJsonCOM.FindIndexInJsonArray
        Try
            Dim token As JToken = JToken.Parse(json)
            If Not TypeOf token Is JArray Then Throw New ArgumentException("输入必须是 JSON 数组")
            ' 根据 ignoreCase 决定比较方式
            Dim comparison As StringComparison = If(ignoreCase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            Dim arr As JArray = CType(token, JArray)
            ' The returned index counts every element, including skipped non-objects, so it is the
            ' zero-based position in the original array. A result of -1 means no object matched.
            For i As Integer = 0 To arr.Count - 1
                Dim item As JToken = arr(i)
                If TypeOf item IsNot JObject Then Continue For
                Dim obj As JObject = CType(item, JObject)
                Dim fieldToken As JToken = obj.SelectToken(fieldPath)
                If fieldToken Is Nothing Then Continue For
                ' 获取字段字符串值
                Dim fieldStr As String = If(fieldToken.Type = JTokenType.[String],
                                            fieldToken.Value(Of String)(),
                                            fieldToken.ToString())
                If exactMatch Then
                    ' 全字匹配：完全相等（使用指定的比较选项）
                    If String.Equals(fieldStr, searchText, comparison) Then Return i
                Else
                    ' 部分匹配：包含（IndexOf 支持忽略大小写）
                    If fieldStr.IndexOf(searchText, comparison) >= 0 Then Return i
                End If
            Next
            Return -1
        Catch ex As Exception
            Throw New ArgumentException("查找索引失败: " & ex.Message)
        End Try
    End Function
#End Region

    ''' <summary>
    ''' 使用正则表达式在JSON对象数组中查找第一个匹配的对象
    ''' </summary>
    Public Function FindInJsonArrayByPattern(ByVal json As String,
                                             ByVal fieldPath As String,
                                             ByVal pattern As String,
                                             Optional ByVal ignoreCase As Boolean = True) As IJsonObject _
        Implements IJsonCOM.FindInJsonArrayByPattern
        Try
            Dim token As JToken = JToken.Parse(json)
            If Not TypeOf token Is JArray Then Throw New ArgumentException("输入必须是 JSON 数组")
            ' Regex.IsMatch is unanchored, so a pattern matches anywhere in the field text unless
            ' it uses ^ and $. An invalid pattern throws and is reported as a failure by the
            ' catch.
            Dim options As System.Text.RegularExpressions.RegexOptions = If(ignoreCase, Text.RegularExpressions.RegexOptions.IgnoreCase, Text.RegularExpressions.RegexOptions.None)
            Dim arr As JArray = CType(token, JArray)
            For Each item As JToken In arr
                If TypeOf item IsNot JObject Then Continue For
                Dim obj As JObject = CType(item, JObject)
                Dim fieldToken As JToken = obj.SelectToken(fieldPath)
                If fieldToken Is Nothing Then Continue For
                ' Field text is built as in FindInJsonArray: the raw string for string tokens and
                ' ToString for all others.
                Dim fieldStr As String = If(fieldToken.Type = JTokenType.[String],
                                            fieldToken.Value(Of String)(),
                                            fieldToken.ToString())
                If System.Text.RegularExpressions.Regex.IsMatch(fieldStr, pattern, options) Then Return New JsonObject(CType(item.DeepClone(), JObject))
            Next
            Return Nothing
        Catch ex As Exception
            Throw New ArgumentException("正则查找失败: " & ex.Message)
        End Try
    End Function
#End Region

#Region "Json解析实现字典法"

    ''' <summary>
    ''' 在当前JsonArray中按字段值查找第一个匹配的行，并返回该行指定字段的值
    ''' </summary>
    ''' <param name="searchField">搜索字段名（严格匹配大小写）</param>
    ''' <param name="searchValue">搜索值（任意类型，自动转换比较）</param>
    ''' <param name="returnField">要返回的字段名</param>
    ''' <param name="matchType">匹配方式：0=全字匹配，1=子字符串匹配</param>
    ''' <param name="returnAll">是否返回所有匹配行的指定字段值（返回数组）</param>
    ''' <param name="stringComparison">字符串比较方式：0=严格，1=忽略大小写</param>
    ''' <returns>Object：单个字段值或数组</returns>
    Public Function Lookup(ByVal json As String,
                           ByVal searchField As String,
                           ByVal searchValue As Object,
                           Optional ByVal returnField As String = "",
                           Optional ByVal matchType As Integer = 0,
                           Optional ByVal returnAll As Boolean = False,
                           Optional ByVal stringComparison As Integer = 1) As Object _
        Implements IJsonCOM.Lookup
        Try
            Dim token As JToken = JToken.Parse(json)
            If Not TypeOf token Is JArray Then Throw New ArgumentException("输入必须是 JSON 数组")
            ' Parsing and the array check happen here. JsonArray.Lookup does the search, including
            ' how matchType, returnAll and stringComparison apply, and its result is returned
            ' unchanged.
            Dim jsonArr As New JsonArray(CType(token, JArray))
            Return jsonArr.Lookup(searchField, searchValue, returnField, matchType, returnAll, stringComparison)
        Catch ex As Exception
            Throw New ArgumentException("Lookup失败: " & ex.Message)
        End Try
    End Function
#End Region

#Region "Lookup回填"
    ''' <summary>
    ''' 在 JSON 数组中按条件查找对象，并将指定字段设置为新的值（支持自动创建缺失字段）
    ''' </summary>
    ''' <param name="json">原始 JSON 数组</param>
    ''' <param name="searchField">搜索字段名</param>
    ''' <param name="searchValue">搜索值</param>
    ''' <param name="targetField">要设置的目标字段名</param>
    ''' <param name="setValue">要设置的值</param>
    ''' <param name="matchType">匹配方式：0=全字匹配，1=子字符串匹配</param>
    ''' <param name="firstOnly">是否只修改第一个匹配的对象（默认 False 修改所有匹配）</param>
    ''' <param name="stringComparison">字符串比较方式：0=严格，1=忽略大小写</param>
    ''' <param name="createIfMissing">是否自动创建缺失的目标字段（默认 True）</param>
    ''' <returns>修改后的 JSON 字符串</returns>
    Public Function SetLookup(ByVal json As String,
                              ByVal searchField As String,
                              ByVal searchValue As Object,
                              ByVal targetField As String,
                              ByVal setValue As Object,
                              Optional ByVal matchType As Integer = 0,
                              Optional ByVal firstOnly As Boolean = False,
                              Optional ByVal stringComparison As Integer = 1,
                              Optional ByVal createIfMissing As Boolean = True) As String _
                                Implements IJsonCOM.SetLookup
        Try
            Dim token As JToken = JToken.Parse(json)
            If Not TypeOf token Is JArray Then Throw New ArgumentException("输入必须是 JSON 数组")

            ' JsonArray.SetLookup changes the parsed array and then ToJsonString(False) serializes
            ' it. The caller therefore receives new text, while the json string passed in stays as
            ' it was.
            Dim jsonArr As New JsonArray(CType(token, JArray))
            jsonArr.SetLookup(searchField, searchValue, targetField, setValue, matchType, firstOnly, stringComparison, createIfMissing)
            Return jsonArr.ToJsonString(False)
        Catch ex As Exception
            Throw New ArgumentException("SetLookup失败: " & ex.Message)
        End Try
    End Function
#End Region


#Region "Json数组排序"

    ''' <summary>
    ''' 按指定路径的字段对JSON数组进行排序（返回排序后的IJsonArray对象）
    ''' </summary>
    ''' <param name="json">原始JSON数组字符串</param>
    ''' <param name="sortByPath">排序基准字段的路径（如 "name"、"score"、"date"）</param>
    ''' <param name="ascending">True为升序，False为降序</param>
    ''' <param name="stringComparison">字符串比较方式：0=严格，1=忽略大小写</param>
    ''' <returns>排序后的 IJsonArray 对象</returns>
    Public Function SortJsonArrayAsObject(ByVal json As String, _
                                          ByVal sortByPath As String, _
                                          Optional ByVal ascending As Boolean = True, _
                                          Optional ByVal stringComparison As Integer = 0) As IJsonArray _
        Implements IJsonCOM.SortJsonArrayAsObject
        Try
            Dim token As JToken = JToken.Parse(json)
            If Not TypeOf token Is JArray Then Throw New ArgumentException("输入必须是 JSON 数组")

            Dim arr As JArray = CType(token, JArray)
            ' An empty array returns a new empty JsonArray at once, without building the comparer.
            If arr.Count = 0 Then
                Return New JsonArray()
            End If

            ' JsonPathComparer decides how the values at sortByPath compare. OrderBy and
            ' OrderByDescending use each element itself as the key with that comparer.
            Dim comparer As IComparer(Of JToken) = New JsonPathComparer(sortByPath, stringComparison)
            Dim sortedList As List(Of JToken)

            ' LINQ ordering is stable, so elements the comparer treats as equal keep their input
            ' order in both directions.
            If ascending Then
                sortedList = arr.OrderBy(Function(x) x, comparer).ToList()
            Else
                sortedList = arr.OrderByDescending(Function(x) x, comparer).ToList()
            End If

            ' Sorted elements are deep-cloned into a fresh JArray, so the result holds no parent
            ' links to the parsed input.
            Dim sortedJArray As New JArray()
            For Each item As JToken In sortedList
                sortedJArray.Add(item.DeepClone())
            Next

            Return New JsonArray(sortedJArray)
        Catch ex As Exception
            Throw New ArgumentException("排序失败: " & ex.Message)
        End Try
    End Function

#End Region

#Region "Json对象数组转换"
    Public Function JsonToJsonObject(ByVal json As String) As IJsonObject _
        Implements IJsonCOM.JsonToJsonObject
        Try
            ' Nothing, "" and whitespace-only text give an empty JsonObject instead of a parse
            ' error.
            If String.IsNullOrWhiteSpace(json) Then
                Return New JsonObject()  ' 空字符串返回空对象
            End If
            Dim token As JToken = JToken.Parse(json)
            ' A parsed object is passed straight to JsonObject. Any other token is wrapped under
            ' "value", so "[1,2]" becomes {"value":[1,2]} and "5" becomes {"value":5}.
            If token.Type = JTokenType.[Object] Then
                Return New JsonObject(CType(token, JObject))
            Else
                ' 非对象类型，包装到对象中
                Dim obj As New JObject()
                obj("value") = token.DeepClone()
                Return New JsonObject(obj)
            End If
        Catch ex As Exception
            Throw New ArgumentException("转换失败: " & ex.Message)
        End Try
    End Function
    Public Function JsonToJsonArray(ByVal json As String) As IJsonArray _
        Implements IJsonCOM.JsonToJsonArray
        Try
            ' Blank input likewise gives an empty JsonArray instead of a parse error.
            If String.IsNullOrWhiteSpace(json) Then
                Return New JsonArray()
            End If
            Dim token As JToken = JToken.Parse(json)
            ' A parsed array is passed straight to JsonArray. Anything else becomes a one-element
            ' array, so "{\"a\":1}" yields [{"a":1}].
            If token.Type = JTokenType.Array Then
                Return New JsonArray(CType(token, JArray))
            Else
                Dim arr As New JArray()
                arr.Add(token.DeepClone())
                Return New JsonArray(arr)
            End If
        Catch ex As Exception
            Throw New ArgumentException("转换失败: " & ex.Message)
        End Try
    End Function

#End Region



End Class

End Namespace
