' Reads values out of JSON text for COM and VBA callers, addressing them by JSONPath and returning
' strings, native scalars, ListCOM lists, Collections or Dictionaries. The public getters share
' one pattern. A path that does not start with $ or [ gets a $. prefix, the text is parsed with
' JToken.Parse, tokens are selected, and each match is mapped by its JTokenType. The multi-path
' variants split one path string on |, comma or full-width comma and return one entry per path, in
' order. Private helpers turn Dictionary/Collection data into 1-based 2-D arrays or column-wise
' jagged arrays, and join arrays into delimited text. Most getters catch errors and return an
' empty string, Nothing or a partly filled list instead of throwing.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Runtime.InteropServices
Imports System.Text

Namespace JsonCOM
Partial Public Class JsonCOM
    Implements IJsonCOM


    ''' <summary>
    ''' Builds a 1-based rows-by-columns array. A Dictionary gives one row; a Collection gives one
    ''' row per item. Column j holds the value of field f(j-1). For example, a Collection of
    ''' {a:1,b:2} and {a:3} with no fields gives columns a,b and a 2x2 array: (1,1)=1, (1,2)=2,
    ''' (2,1)=3, and (2,2) left empty.
    ''' </summary>
    Private Function ConvertToArray2(baseObj As Object, fields As String()) As Object
        ' An empty fields array means the columns come from the data's own keys. fields itself
        ' must not be Nothing, because .Length is read directly.
        Dim f() As String = If(fields.Length > 0, fields, Nothing)

        Dim m As Integer = 0
        Dim n As Integer = 0

        If TypeOf baseObj Is Scripting.Dictionary Then
            Dim dict As Scripting.Dictionary = DirectCast(baseObj, Scripting.Dictionary)

            If f Is Nothing Then
                ' The column order follows the order in which the Dictionary returns its keys.
                f = DirectCast(dict.Keys(), Object()).Select(Function(x) x.ToString()).ToArray()
            End If

            m = 1
            n = f.Length
        ElseIf TypeOf baseObj Is Collection Then
            Dim col As Collection = DirectCast(baseObj, Collection)
            m = col.Count

            If m > 0 Then
                If f Is Nothing Then
                    ' Column names come only from the first item, so keys that appear only in
                    ' later dictionaries are never output.
                    If TypeOf col(1) Is Scripting.Dictionary Then
                        Dim d1 As Scripting.Dictionary = DirectCast(col(1), Scripting.Dictionary)
                        f = DirectCast(d1.Keys(), Object()).Select(Function(x) x.ToString()).ToArray()
                    Else
                        Throw New ArgumentException("集合元素不是字典，无法确定列")
                    End If
                End If
            End If
            ' An empty Collection leaves f Nothing, so n becomes 0 and the empty-array return
            ' below is taken.
            n = If(f Is Nothing, 0, f.Length)
        Else
            Throw New ArgumentException("No=2 仅支持字典或集合")
        End If

        ' New Integer(1) {} holds two zeros, so this returns a 0x0 two-dimensional array with
        ' lower bounds 1,1, which keeps the rank and base the same as a filled result.
        If m = 0 OrElse n = 0 Then Return Array.CreateInstance(GetType(Object), New Integer(1) {}, New Integer() {1, 1})
        ' Lower bounds of 1 match VBA's usual 1-based worksheet-style arrays.
        Dim arr As Array = Array.CreateInstance(GetType(Object), {m, n}, {1, 1})

        If TypeOf baseObj Is Scripting.Dictionary Then
            Dim dict As Scripting.Dictionary = DirectCast(baseObj, Scripting.Dictionary)
            For j As Integer = 1 To n
                ' A key the dictionary lacks leaves that cell as Nothing rather than raising an
                ' error.
                If dict.Exists(f(j - 1)) Then arr.SetValue(dict.Item(f(j - 1)), 1, j)
            Next
        ElseIf TypeOf baseObj Is Collection Then
            Dim col As Collection = DirectCast(baseObj, Collection)
            For i As Integer = 1 To m
                ' A Collection item that is not a Dictionary leaves its whole row empty, but it
                ' still takes up its row index.
                If TypeOf col(i) Is Scripting.Dictionary Then
                    Dim d2 As Scripting.Dictionary = DirectCast(col(i), Scripting.Dictionary)
                    For j As Integer = 1 To n
                        If d2.Exists(f(j - 1)) Then arr.SetValue(d2.Item(f(j - 1)), i, j)
                    Next
                End If
            Next
        End If

        Return arr
    End Function

    ''' <summary>
    ''' Returns column-major jagged data: a 0-based outer array with one entry per field, each
    ''' holding a 0-based array of that field's values across records. For example, {a:1,b:2} and
    ''' {a:3,b:4} with fields a,b give arr(0)={1,3} and arr(1)={2,4}.
    ''' </summary>
    Private Function ConvertToArray3(baseObj As Object, fields As String()) As Object
        Dim f() As String = If(fields.Length > 0, fields, Nothing)
        Dim recordCount As Integer = 0

        If TypeOf baseObj Is Scripting.Dictionary Then
            recordCount = 1

            Dim dict As Scripting.Dictionary = DirectCast(baseObj, Scripting.Dictionary)
            If f Is Nothing Then
                f = DirectCast(dict.Keys(), Object()).Select(Function(x) x.ToString()).ToArray()
            End If
        ElseIf TypeOf baseObj Is Collection Then
            Dim col As Collection = DirectCast(baseObj, Collection)
            recordCount = col.Count

            If recordCount > 0 Then
                ' Unlike ConvertToArray2, a first item that is not a Dictionary does not throw
                ' here. f stays Nothing and the empty result is returned.
                If f Is Nothing AndAlso TypeOf col(1) Is Scripting.Dictionary Then
                    Dim d As Scripting.Dictionary = DirectCast(col(1), Scripting.Dictionary)
                    f = DirectCast(d.Keys(), Object()).Select(Function(x) x.ToString()).ToArray()
                End If
            End If
        End If

        ' Any other type of baseObj also ends here, because recordCount stays 0.
        If f Is Nothing OrElse f.Length = 0 OrElse recordCount = 0 Then
            ' Returns a 1-D, 0-based array of length 0.
            Return Array.CreateInstance(GetType(Object), New Integer(0) {}, New Integer(0) {})
        End If

        Dim arr As Array = Array.CreateInstance(GetType(Object), New Integer() {f.Length}, New Integer(0) {})

        For j As Integer = 0 To f.Length - 1
            Dim columnData As Array = Array.CreateInstance(GetType(Object), New Integer() {recordCount}, New Integer(0) {})

            If TypeOf baseObj Is Scripting.Dictionary Then
                Dim dict As Scripting.Dictionary = DirectCast(baseObj, Scripting.Dictionary)
                columnData.SetValue(dict.Item(f(j)), 0)
            ElseIf TypeOf baseObj Is Collection Then
                Dim col As Collection = DirectCast(baseObj, Collection)
                For i As Integer = 0 To recordCount - 1
                    ' Records that are not dictionaries leave their slot in the column as Nothing.
                    If TypeOf col(i + 1) Is Scripting.Dictionary Then
                        Dim d As Scripting.Dictionary = DirectCast(col(i + 1), Scripting.Dictionary)
                        columnData.SetValue(d.Item(f(j)), i)
                    End If
                Next
            End If

            arr.SetValue(columnData, j)
        Next

        Return arr
    End Function

    ''' <summary>
    ''' Flattens an array into text. Rank 1 joins its elements with innerSep. Rank 2 joins cells
    ''' with innerSep and rows with outerSep. Any other rank gives "".
    ''' </summary>
    Private Function JoinArrayToString(arr As Array, innerSep As String, outerSep As String) As String
        Dim sb As New StringBuilder()

        If arr.Rank = 1 Then
            Dim lowerBound As Integer = arr.GetLowerBound(0)
            Dim upperBound As Integer = arr.GetUpperBound(0)

            For i As Integer = lowerBound To upperBound
                If i > lowerBound Then sb.Append(innerSep)
                Dim element As Object = arr.GetValue(i)
                ' A nested array is spliced in with the same innerSep, so {1,{2,3}} with ","
                ' becomes "1,2,3".
                If element IsNot Nothing AndAlso TypeOf element Is Array Then
                    Dim subArr As Array = DirectCast(element, Array)
                    Dim subLower As Integer = subArr.GetLowerBound(0)
                    Dim subUpper As Integer = subArr.GetUpperBound(0)
                    For j As Integer = subLower To subUpper
                        If j > subLower Then sb.Append(innerSep)
                        sb.Append(subArr.GetValue(j)?.ToString())
                    Next
                Else
                    ' A Nothing element adds no text but still gets its separator, so
                    ' {a,Nothing,b} gives "a,,b".
                    sb.Append(element?.ToString())
                End If
            Next

        ElseIf arr.Rank = 2 Then
            ' For example, a 2x2 array [[a,b],[c,d]] with "," and ";" becomes "a,b;c,d". The loops
            ' use the real bounds, so 1-based arrays work too.
            Dim rowLower As Integer = arr.GetLowerBound(0)
            Dim rowUpper As Integer = arr.GetUpperBound(0)
            Dim colLower As Integer = arr.GetLowerBound(1)
            Dim colUpper As Integer = arr.GetUpperBound(1)

            For i As Integer = rowLower To rowUpper
                If i > rowLower Then sb.Append(outerSep)

                For j As Integer = colLower To colUpper
                    If j > colLower Then sb.Append(innerSep)
                    sb.Append(arr.GetValue(i, j)?.ToString())
                Next
            Next
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Maps a JToken onto VBA-friendly objects by recursion: objects become Scripting.Dictionary,
    ''' arrays become Collection, and scalars become Double, String, Boolean or Nothing. With
    ''' tableTo2DArray, a non-empty array made only of objects is turned into a table first.
    ''' </summary>
    Private Function ConvertJTokenToVba(token As JToken, Optional tableTo2DArray As Boolean = False) As Object
        If tableTo2DArray Then

            ' The table path needs every element to be an object. One scalar or nested array in
            ' the list sends the whole token down the Collection path below.
            Dim isTable = (token.Type = JTokenType.Array AndAlso token.HasValues AndAlso token.All(Function(t) t.Type = JTokenType.Object))

            If isTable Then
                Dim rowCount = token.Count()
                ' The width and the header names both come from the first row only. Later rows'
                ' extra properties are dropped, and their missing ones stay Nothing.
                Dim colCount = token.First.Count()
                Dim arr2D(rowCount - 1, colCount - 1) As Object

                ' 提取表头
                Dim headers As String() = token.First.Children(Of JProperty).Select(Function(p) p.Name).ToArray()

                ' 填充数据
                Dim r As Integer = 0
                For Each row In token
                    Dim c As Integer = 0
                    For Each col In headers
                        ' The recursive call omits tableTo2DArray, so nested arrays inside cells
                        ' become Collections, not 2-D arrays.
                        arr2D(r, c) = If(row(col) Is Nothing, Nothing, ConvertJTokenToVba(row(col)))
                        c += 1
                    Next
                    r += 1
                Next

                ' The 0-based arr2D is passed to ArrayCOM.ToVBA2DArray, whose result is returned
                ' as is.
                Dim converter As New VelreDex.ArrayCOM.ArrayCOM
                Return converter.ToVBA2DArray(arr2D)
            End If

        End If

        Select Case token.Type
            Case JTokenType.Object
                ' VBA 中的 Scripting.Dictionary
                Dim dict As New Scripting.Dictionary()
                For Each prop As JProperty In token.Children(Of JProperty)()
                    ' Dictionary.Add would raise an error on a repeated key. Property names within
                    ' one parsed JObject are distinct, so this loop adds each name once.
                    dict.Add(prop.Name, ConvertJTokenToVba(prop.Value))
                Next
                Return dict

            Case JTokenType.Array
                ' VBA 中的 Collection
                Dim vbaCollection As New Collection()
                For Each item As JToken In token.Children()
                    vbaCollection.Add(ConvertJTokenToVba(item))
                Next
                Return vbaCollection

            ' Integers and floats both become Double, so 3 and 3.0 come back the same.
            Case JTokenType.Integer, JTokenType.Float
                Return CDbl(token)

            Case JTokenType.String
                Return CStr(token)

            Case JTokenType.Boolean
                Return CBool(token)

            Case JTokenType.Null, JTokenType.Undefined
                Return Nothing

            ' Other types, such as dates, go through JToken's explicit String conversion.
            Case Else
                Return CStr(token)
        End Select

    End Function


    ''' <summary>
    ''' Short alias that passes straight through to GetJsonValue.
    ''' </summary>
    Public Function Get_(json As String, path As String) As String Implements IJsonCOM.Get_
        Return GetJsonValue(json, path)
    End Function

    ''' <summary>
    ''' Returns the match as text. A single string match comes back without quotes, any other single
    ''' match as compact JSON, several matches as one compact JSON array, and no match or any error
    ''' as "". For example, path a.b becomes $.a.b, while [0].x and $.x are used unchanged.
    ''' </summary>
    Public Function GetJsonValue(json As String, path As String) As String Implements IJsonCOM.GetJsonValue
        Try
            ' 支持多种格式的路径
            Dim finalPath As String = path

            ' 如果路径不以 $ 或 [ 开头，自动添加 $. 前缀
            If Not path.StartsWith("$") AndAlso Not path.StartsWith("[") Then
                finalPath = "$." & path
            End If

            Dim jToken As JToken = JToken.Parse(json)

            ' SelectTokens, unlike SelectToken, accepts wildcards and filters that match many
            ' tokens. All of them are materialised at once so they can be counted.
            Dim vResults As IEnumerable(Of JToken) = jToken.SelectTokens(finalPath)
            Dim resultsList = vResults.ToList()

            ' 如果没有结果
            If resultsList.Count = 0 Then
                Return ""
            End If

            ' 如果只有一个结果，直接返回
            If resultsList.Count = 1 Then
                Dim token = resultsList(0)
                ' 对于字符串值，返回时去掉引号
                If token.Type = JTokenType.String Then
                    Return token.Value(Of String)()
                Else
                    ' Numbers, booleans, null, objects and arrays are written compactly, e.g. 5
                    ' gives "5" and {"a": 1} gives {"a":1}.
                    Return token.ToString(Formatting.None)
                End If
            End If

            ' 多个结果，组合返回
            ' 使用 JArray 确保正确的 JSON 格式
            Dim vJson As New JArray()
            ' The matches are deep-copied into a new array and serialised together, e.g. two
            ' matches 1 and "x" give [1,"x"].
            For Each result In resultsList
                vJson.Add(result.DeepClone())
            Next

            Return vJson.ToString(Formatting.None)

        Catch ex As Exception
            ' Bad JSON, a bad path or a Nothing argument all end here, so an empty result can't
            ' tell a failure apart from an empty string value.
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Strips one pair of surrounding double quotes from GetJsonValue's text. Single string matches
    ''' are already unquoted there, so this mainly affects string values whose own text begins and
    ''' ends with a quote. Multi-match arrays start with [ and are left alone.
    ''' </summary>
    Public Function GetJsonValueString(json As String, path As String) As String Implements IJsonCOM.GetJsonValueString
        Dim str As String

        Try
            str = GetJsonValue(json, path)

            If str.StartsWith("""") AndAlso str.EndsWith("""") Then

                str = str.Substring(1, str.Length - 2)
            End If

            Return str
        Catch ex As Exception
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Like GetJsonValue, but returns ListCOM values instead of JSON text, optionally removing
    ''' duplicates. No match or any error returns Nothing.
    ''' </summary>
    Public Function GetJsonValuePure(json As String, path As String, Optional fieldList As String = "", Optional distinct As Boolean = False) As ListCOM.ListCOM Implements IJsonCOM.GetJsonValuePure
        Try
            Dim jToken As JToken = JToken.Parse(json)

            Dim finalPath As String = path
            If Not path.StartsWith("$") AndAlso Not path.StartsWith("[") Then
                finalPath = "$." & path
            End If

            Dim vResults As IEnumerable(Of JToken) = jToken.SelectTokens(finalPath)
            Dim resultsList = vResults.ToList()

            ' 如果没有结果
            If resultsList.Count = 0 Then
                Return Nothing
            End If

            ' 如果只有一个结果
            If resultsList.Count = 1 Then
                ' A single array match becomes a ListCOM, and a single object match becomes the
                ' result of ConvertJObjectTo1DArray, both shaped by fieldList.
                Dim result = ConvertTokenToPureValue(resultsList(0), fieldList)
                ' 单个列表结果且 distinct=True，返回去重后的结果
                If distinct AndAlso TypeOf result Is ListCOM.ListCOM Then
                    Return DistinctListCOM(DirectCast(result, ListCOM.ListCOM))
                End If
                ' Scalars and arrays are wrapped in a one-item list, so a lone number 5 comes back
                ' as a list holding 5.0.
                If result Is Nothing OrElse TypeOf result Is ListCOM.ListCOM Then Return DirectCast(result, ListCOM.ListCOM)
                Dim singleList As New ListCOM.ListCOM()
                singleList.Add(result)
                Return singleList
            End If

            ' 如果有多个结果，组合成 ListCOM
            Dim resultList As New ListCOM.ListCOM()
            ' Duplicates are judged by GetDistinctKey's text, so the number 1 and the string "1"
            ' share the key "1", and only the first one seen is kept.
            Dim seenKeys As New HashSet(Of String)()  ' 用于去重

            For Each result In resultsList
                Dim convertedValue = ConvertTokenToPureValue(result, fieldList)

                If distinct Then
                    ' 有去重：检查是否已存在
                    Dim key As String = GetDistinctKey(convertedValue)
                    If seenKeys.Contains(key) Then
                        Continue For  ' 跳过重复项
                    End If
                    seenKeys.Add(key)
                End If

                resultList.Add(convertedValue)
            Next

            Return resultList

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 获取值的唯一键（用于去重）
    ''' </summary>
    Private Function GetDistinctKey(obj As Object) As String
        ' Builds the text key used for de-duplication. Nothing gives "", an array gives its
        ' elements joined by |, with Nothing written as "", e.g. {"x",Nothing,2} gives "x||2", and
        ' anything else gives its ToString.
        If obj Is Nothing Then Return ""
        If TypeOf obj Is Array Then
            Dim arr As Array = DirectCast(obj, Array)
            Dim sb As New StringBuilder()
            For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                If i > arr.GetLowerBound(0) Then sb.Append("|")
                sb.Append(If(arr.GetValue(i) Is Nothing, "", arr.GetValue(i).ToString()))
            Next
            Return sb.ToString()
        Else
            Return obj.ToString()
        End If
    End Function

    ''' <summary>
    ''' 对 ListCOM 进行去重
    ''' </summary>
    Private Function DistinctListCOM(source As ListCOM.ListCOM) As ListCOM.ListCOM
        ' Keeps the first occurrence of each key and preserves the original order.
        Dim result As New ListCOM.ListCOM()
        Dim seenKeys As New HashSet(Of String)()

        For i As Integer = 0 To source.Count - 1
            Dim item = source(i)
            Dim key As String = GetDistinctKey(item)
            If Not seenKeys.Contains(key) Then
                seenKeys.Add(key)
                result.Add(item)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Maps one matched token to a plain value: a String, a Double, a Boolean, Nothing, a ListCOM
    ''' for arrays or a 1-D array for objects. fieldList is used only for objects and for arrays of
    ''' objects.
    ''' </summary>
    Private Function ConvertTokenToPureValue(token As JToken, fieldList As String) As Object
        If token Is Nothing Then Return Nothing

        Select Case token.Type
            Case JTokenType.String
                ' 字符串值，返回不带引号的文本
                Return token.Value(Of String)()

            Case JTokenType.Integer, JTokenType.Float
                ' 数字值，返回 Double
                Return CDbl(token)

            Case JTokenType.Boolean
                ' 布尔值，返回 Boolean
                Return CBool(token)

            Case JTokenType.Null, JTokenType.Undefined
                ' Null → nil，但这里返回 Nothing
                Return Nothing

            Case JTokenType.Array
                ' 数组，处理表结构或返回 ListCOM
                Return ConvertJArrayToPureList(DirectCast(token, JArray), fieldList)

            Case JTokenType.Object
                ' 对象，对于单个表行，返回 1D 数组
                ' 对于多个表行，会在上层处理
                ' 这里返回字段值的数组
                Return ConvertJObjectTo1DArray(DirectCast(token, JObject), fieldList)

            Case Else
                Return token.ToString()
        End Select
    End Function

    ''' <summary>
    ''' An empty or Nothing array gives an empty ListCOM, not Nothing.
    ''' </summary>
    Private Function ConvertJArrayToPureList(jarr As JArray, fieldList As String) As Object
        ' 检查 jarr 是否为 Nothing 或为空
        If jarr Is Nothing OrElse jarr.Count = 0 Then Return New ListCOM.ListCOM()

        ' 检查第一个元素的类型
        Dim firstToken As JToken = jarr(0)

        ' 如果第一个元素是对象（表行），返回 ListCOM
        Dim resultList As New ListCOM.ListCOM()

        ' Only the first element decides the mode. If it is an object, each later object is turned
        ' into a row array, and any non-object element falls back to ConvertJTokenToValue.
        If firstToken.Type = JTokenType.Object Then
            ' 所有元素都是对象，说明这是一个表，返回 List[Array] 表示
            For Each item In jarr
                If item.Type = JTokenType.Object Then
                    Dim tokenArray = ConvertJObjectTo1DArray(DirectCast(item, JObject), fieldList)
                    ' 如果 tokenArray 只有一个元素，直接添加元素值而不是数组
                    If tokenArray.Length = 1 Then
                        ' A one-field row is unwrapped to its bare value, so selecting a single
                        ' field from a list of objects yields a flat list.
                        resultList.Add(tokenArray.GetValue(0))
                    Else
                        resultList.Add(tokenArray)
                    End If
                Else
                    resultList.Add(ConvertJTokenToValue(item))
                End If
            Next
        Else
            ' 不是对象数组，返回普通列表
            For Each item In jarr
                ' Arrays whose first element is not an object have all of their elements converted
                ' with ConvertJTokenToValue, and fieldList plays no part.
                resultList.Add(ConvertJTokenToValue(item))
            Next
        End If

        Return resultList
    End Function


    ''' <summary>
    ''' Returns an Integer when the value fits the 32-bit range and a Double otherwise. For example,
    ''' 42 gives Integer 42 and 3000000000 gives Double 3E9.
    ''' </summary>
    Private Function ConvertIntegerToken(token As JToken) As Object
        Dim dv As Double = token.ToObject(Of Double)()
        If dv >= Integer.MinValue AndAlso dv <= Integer.MaxValue Then Return token.ToObject(Of Integer)()
        Return dv
    End Function

    ''' <summary>
    ''' Returns one native value: String, Integer or Double, Boolean, Nothing, or compact JSON text
    ''' for objects and arrays.
    ''' </summary>
    Public Function GetJsonValueAny(json As String, path As String) As Object Implements IJsonCOM.GetJsonValueAny
        Try
            Dim finalPath As String = path

            If Not path.StartsWith("$") AndAlso Not path.StartsWith("[") Then
                finalPath = "$." & path
            End If

            Dim jToken As JToken = JToken.Parse(json)

            ' SelectToken throws when the path matches more than one token. The catch turns that
            ' into Nothing.
            Dim vResult As JToken = jToken.SelectToken(finalPath)

            If vResult Is Nothing Then Return Nothing

            ' 根据类型返回原生值
            Select Case vResult.Type
                Case JTokenType.String
                    ' For a string token, ToString returns the raw text without quotes.
                    Return vResult.ToString()
                Case JTokenType.Integer
                    Return ConvertIntegerToken(vResult)
                Case JTokenType.Float
                    Return vResult.ToObject(Of Double)()
                Case JTokenType.Boolean
                    Return vResult.ToObject(Of Boolean)()
                Case JTokenType.Null, JTokenType.Undefined
                    Return Nothing
                Case Else
                    Return vResult.ToString(Formatting.None)
            End Select

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs GetJsonValue once per path, parsing json again each time. For example, "a, b|c" gives
    ''' the paths a, b and c and three entries in that order. Split runs outside any Try, so paths
    ''' must not be Nothing.
    ''' </summary>
    Public Function GetJsonValues(json As String, paths As String) As ListCOM.ListCOM Implements IJsonCOM.GetJsonValues
        Dim list = New ListCOM.ListCOM()
        ' RemoveEmptyEntries drops empty pieces such as those between ",,". A whitespace-only
        ' piece survives the split but is empty after Trim, so it is skipped below and adds no
        ' entry.
        Dim pathArray As String() = paths.Split(New Char() {"|"c, ","c, "，"c}, StringSplitOptions.RemoveEmptyEntries)

        For Each p In pathArray
            Dim trimmedPath = p.Trim()
            ' 使用 IsNullOrEmpty，因为空路径无效（没有property名）
            If Not String.IsNullOrEmpty(trimmedPath) Then
                Dim value As String = GetJsonValue(json, trimmedPath)
                ' 添加所有结果，包括空字符串（表示正确的路径，但没有值）
                ' 如果路径完全错误，GetJsonValue 会返回空字符串
                list.Add(value)
            End If
        Next

        Return list
    End Function

    ''' <summary>
    ''' Like GetJsonValues, but with quote-stripped values. A whitespace-only path adds "" here, so
    ''' the entries stay lined up with the non-empty path pieces. An error returns the entries
    ''' gathered so far.
    ''' </summary>
    Public Function GetJsonValueStrings(json As String, paths As String) As ListCOM.ListCOM Implements IJsonCOM.GetJsonValueStrings
        Dim list = New ListCOM.ListCOM()

        Try
            Dim pathArray As String() = paths.Split(New Char() {"|"c, ","c, "，"c}, StringSplitOptions.RemoveEmptyEntries)

            For Each p In pathArray
                Dim trimmedPath = p.Trim()
                ' 使用 IsNullOrEmpty，因为空路径无效
                If Not String.IsNullOrEmpty(trimmedPath) Then
                    ' 调用 GetJsonValueString 返回去掉双引号的值
                    Dim value As String = GetJsonValueString(json, trimmedPath)
                    ' 添加所有结果，包括空字符串
                    list.Add(value)
                Else
                    ' 空路径返回空字符串而不是skip
                    list.Add("")
                End If
            Next

            Return list
        Catch ex As Exception
            Return list
        End Try
    End Function

    ''' <summary>
    ''' Parses json once, then selects one token per path into a 1-based VB Collection of native
    ''' values. A missing, multi-matched or null result adds Nothing, so the Collection's indexes
    ''' stay aligned with the path pieces.
    ''' </summary>
    Public Function GetJsonValueAnys(json As String, paths As String) As Object Implements IJsonCOM.GetJsonValueAnys
        Dim vList = New Collection()

        Try
            Dim jToken As JToken = JToken.Parse(json)

            Dim pathArray As String() = paths.Split(New Char() {"|"c, ","c, "，"c}, StringSplitOptions.RemoveEmptyEntries)

            For Each p In pathArray
                Dim trimmedPath = p.Trim()

                ' 空路径添加 null，因为它虽然无效但在结构上需要占位（为了维持数组索引对齐）
                If String.IsNullOrEmpty(trimmedPath) Then
                    ' The four-argument Add adds a Nothing item with no key and no before/after
                    ' position.
                    vList.Add(Nothing, Nothing, Nothing, Nothing)
                    Continue For
                End If

                Dim finalPath As String = trimmedPath
                If Not trimmedPath.StartsWith("$") AndAlso Not trimmedPath.StartsWith("[") Then
                    finalPath = "$." & trimmedPath
                End If

                Dim vResult As JToken = Nothing
                ' This inner Try catches SelectToken errors, such as a path matching several
                ' tokens, for one path only, so the remaining paths are still read.
                Try
                    vResult = jToken.SelectToken(finalPath)
                Catch
                    vResult = Nothing
                End Try

                If vResult Is Nothing Then
                    vList.Add(Nothing, Nothing, Nothing, Nothing)
                Else
                    ' 根据类型添加原生值
                    Select Case vResult.Type
                        Case JTokenType.String
                            vList.Add(vResult.ToString())
                        Case JTokenType.Integer
                            ' Integers use the same Integer-or-Double rule as GetJsonValueAny.
                            vList.Add(ConvertIntegerToken(vResult))
                        Case JTokenType.Float
                            vList.Add(vResult.ToObject(Of Double)())
                        Case JTokenType.Boolean
                            vList.Add(vResult.ToObject(Of Boolean)())
                        Case JTokenType.Null, JTokenType.Undefined
                            vList.Add(Nothing, Nothing, Nothing, Nothing)
                        Case Else
                            vList.Add(vResult.ToString(Formatting.None))
                    End Select
                End If
            Next

            Return vList
        Catch ex As Exception
            ' An exception, such as a parse failure, ends processing. Only the items added so far
            ' are returned.
            Return vList
        End Try
    End Function

End Class
End Namespace
