' Converts JSON text, parsed with Newtonsoft's JToken, into the program's COM-facing containers:
' DictionaryCOM for objects, ListCOM for arrays, DataFrameCOM tables, zero-based Object arrays and
' delimited strings. Each public entry point parses once and may reshape the token through the
' field-list helpers. It then hands the token to recursive converters, which end in
' ConvertJTokenToValue or ConvertJTokenToString for single values. A field list names keys in
' output order, and PlaceHolderFields turns empty slots into generated names so that positions
' survive filtering. Failure handling differs by entry point: some return Nothing or an empty
' result, others raise ArgumentException.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports VelreDex.DataFrameCOM
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Namespace JsonCOM
Partial Public Class JsonCOM
    Implements IJsonCOM
    ''' <summary>
    ''' JsonToDicListCOM：只读取 JSON 的第一提外字符（[ 或 {）决定返回类型，
    ''' </summary>
    Public Function JsonToDicListCOM(json As String, Optional fieldList As String = "") As Object Implements IJsonCOM.JsonToDicListCOM
        ' Any failure, including malformed JSON, ends in the catch below and yields Nothing, so a
        ' caller cannot tell a parse error from a JSON null root.
        Try
            If String.IsNullOrWhiteSpace(json) Then Return Nothing
            ' 解析为 JToken
            Dim token As JToken = JToken.Parse(json)

            ' 如果提供了字段列表，则先进行筛选和排序
            If Not String.IsNullOrWhiteSpace(fieldList) Then
                ' Reshaping happens before dispatch, so for an array of objects every element is
                ' cut to the listed keys in the listed order, while a scalar root passes through
                ' as a copy.
                token = FilterAndSortByFieldList(token, fieldList)
            End If

            ' Containers are converted recursively, so nested objects and arrays become nested
            ' DictionaryCOM and ListCOM values rather than JSON text.
            Select Case token.Type
                Case JTokenType.Object
                    Return ConvertJObjectToDictionaryCOM(DirectCast(token, JObject))
                Case JTokenType.Array
                    Return ConvertJArrayToListCOM(DirectCast(token, JArray))
                Case JTokenType.Null, JTokenType.Undefined
                    Return Nothing
                Case Else
                    ' 单值，直接返回值
                    Return ConvertJTokenToValue(token)
            End Select
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 智能转换JSON到ListCOM - 自动判断数组或单对象
    ''' 如果JSON是数组，返回包含多个字典的ListCOM
    ''' 如果JSON是对象，返回包含一个字典的ListCOM
    ''' </summary>
  
    Public Function JsonToListCOM(json As String) As IListCOM Implements IJsonCOM.JsonToListCOM
        ' Blank input is not screened here; it goes straight to the parser, and any failure
        ' surfaces as ArgumentException carrying the original message.
        Try
            Dim token As JToken = JToken.Parse(json)

            ' 如果是 JSON 数组，直接转换
            If token.Type = JTokenType.Array Then
                Return ConvertJArrayToListCOM(DirectCast(token, JArray))
            End If

            ' 如果是单个对象，包装成 ListCOM
            Dim result As New ListCOM.ListCOM
            If token.Type = JTokenType.Object Then
                result.Add(ConvertJObjectToDictionaryCOM(DirectCast(token, JObject)))
            Else
                result.Add(ConvertJTokenToValue(token))
            End If
            Return result

        Catch ex As Exception
            Throw New ArgumentException("转换失败: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' 将 JSON 转换为 DictionaryCOM
    ''' 如果 JSON 是数组，会抛出异常；如果 JSON 是值，则返回字典 {"value" : 值}
    ''' </summary>
    Public Function JsonToDictionaryCOM(json As String, Optional fieldList As String = "") As IDictionaryCOM Implements IJsonCOM.JsonToDictionaryCOM
        ' Unlike JsonToDicListCOM, failures here are raised rather than returned as Nothing.
        Try
            Dim token As JToken = JToken.Parse(json)

            ' 如果提供了字段列表，则先进行筛选和排序
            If Not String.IsNullOrWhiteSpace(fieldList) Then
                token = FilterAndSortByFieldList(token, fieldList)
            End If

            If token.Type = JTokenType.Object Then
                Return ConvertJObjectToDictionaryCOM(DirectCast(token, JObject))
            ElseIf token.Type = JTokenType.Array Then
                Throw New ArgumentException("期望JSON对象，但收到JSON数组。请使用 JsonToListCOM 方法处理数组")
            Else
                ' A scalar root is wrapped under the key "value": "abc" becomes {value: "abc"},
                ' and a JSON null becomes {value: Nothing}.
                Dim result As New DictionaryCOM.DictionaryCOM
                result.Add("value", ConvertJTokenToValue(token), False)
                Return result
            End If
        Catch ex As ArgumentException
            Throw
        Catch ex As Exception
            Throw New ArgumentException("转换到 DictionaryCOM 失败: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' 根据字段列表过滤 JSON 并重新排列键顺序
    ''' </summary>
    Private Function FilterAndSortByFieldList(token As JToken, fieldList As String) As JToken
        ' 调用占位符函数解析字段列表，获取有序的字段数组
        Dim fields As String() = PlaceHolderFields(fieldList, True)

        ' Only a blank list gives zero fields, because empty slots between separators become
        ' placeholder names. Every path returns a new token, either a filtered copy or a deep
        ' clone, so the parsed input is never modified.
        If fields.Length = 0 Then Return token.DeepClone()

        Select Case token.Type
            Case JTokenType.Object
                Return FilterJObjectByFields(DirectCast(token, JObject), fields)
            Case JTokenType.Array
                Return FilterJArrayByFields(DirectCast(token, JArray), fields)
            Case Else
                ' Scalars and nulls have no keys to filter and are returned as copies.
                Return token.DeepClone()
        End Select
    End Function

    ''' <summary>
    ''' 解析字段列表，支持占位符语法
    ''' 占位符语法：
    '''   - 空字符串''或""表示占位，表示跳过该位置
    '''   - 多个连续的分隔符如｜｜或;;;;表示多个占位
    ''' </summary>
    Public Function PlaceHolderFields(fieldList As String, Optional PlaceHolder As Boolean = True) As String() Implements IJsonCOM.PlaceHolderFields
        ' Missing or whitespace-only input gives an empty array, which FilterAndSortByFieldList
        ' treats as no filtering.
        If String.IsNullOrWhiteSpace(fieldList) Then
            Return New String() {}
        End If

        ' 使用分隔符分割，保留所有项（包括空项）
        Dim delimiters As Char() = {"|"c, ","c, ";"c, "，"c, "；"c}
        ' Empty entries are kept so that each separator marks a position. The vertical bar, comma
        ' and semicolon, and the full-width comma and semicolon, are all accepted and may be mixed
        ' in one list.
        Dim fields As String() = fieldList.Split(delimiters, StringSplitOptions.None)

        ' 处理占位符
        Dim result As String() = fields.Select(Function(s) s.Trim()).ToArray()

        If result.Length = 0 Then
            Return result
        End If

        ' 如果PlaceHolder为True，空字符串视为占位符但保留；否则移除空字符串
        If PlaceHolder Then
            ' 将空字符串标记为占位符（保留它们的位置信息）
            For i As Integer = 0 To result.Length - 1
                ' Generated names are one-based by position: "a||b" splits to a, empty, b and
                ' becomes a, __placeholder_2, b. Literal '' or "" tokens are treated the same as
                ' empty ones.
                If String.IsNullOrWhiteSpace(result(i)) OrElse result(i) = "''" OrElse result(i) = """""" Then
                    result(i) = String.Format("__placeholder_{0}", i + 1)
                End If
            Next
        Else
            ' 移除空字符串
            result = result.Where(Function(s) s <> "").ToArray()
        End If

        ' With PlaceHolder False only entries that are empty after trimming are dropped; quoted ''
        ' or "" tokens remain as literal names.
        Return result
    End Function

    ''' <summary>
    ''' 根据字段列表过滤 JObject
    ''' </summary>
    Private Function FilterJObjectByFields(jobj As JObject, fields As String()) As JObject
        ' Output keys follow the field list, not the source object. Listed keys missing from the
        ' source, including every placeholder name, are filled with an empty string, and lookups
        ' are case-sensitive. Example: {b:1,a:2} with "a||b" gives {a:2, __placeholder_2:"", b:1}.
        ' Source keys absent from the list are dropped.
        Dim result As New JObject

        For Each field In fields
            If jobj.ContainsKey(field) Then
                result(field) = jobj(field).DeepClone()
            Else
                result(field) = "" ' 追加默认值
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' 根据字段列表过滤 JArray（二维数组）
    ''' </summary>
    Private Function FilterJArrayByFields(jarr As JArray, fields As String()) As JArray
        Dim result As New JArray

        ' Only object elements are filtered; any other element is copied as it is, so a mixed
        ' array keeps its length and order.
        For Each token In jarr
            If token.Type = JTokenType.Object Then
                result.Add(FilterJObjectByFields(DirectCast(token, JObject), fields))
            Else
                result.Add(token.DeepClone())
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' 将 JSON 数组转换为 ListCOM
    ''' </summary>
    Private Function ConvertJArrayToListCOM(jarr As JArray) As ListCOM.ListCOM
        Dim result As New ListCOM.ListCOM

        ' Elements keep their array order, and nested arrays recurse into nested ListCOM
        ' instances.
        For Each item In jarr
            Select Case item.Type
                Case JTokenType.Object
                    result.Add(ConvertJObjectToDictionaryCOM(DirectCast(item, JObject)))
                Case JTokenType.Array
                    result.Add(ConvertJArrayToListCOM(DirectCast(item, JArray)))
                Case Else
                    result.Add(ConvertJTokenToValue(item))
            End Select
        Next

        Return result
    End Function

    ''' <summary>
    ''' 将 JSON 对象转换为 DictionaryCOM
    ''' </summary>
    Private Function ConvertJObjectToDictionaryCOM(jobj As JObject) As DictionaryCOM.DictionaryCOM
        Dim result As New DictionaryCOM.DictionaryCOM

        ' Properties are added in source order. Object and array values recurse, and everything
        ' else goes through ConvertJTokenToValue.
        For Each prop In jobj.Properties()
            Select Case prop.Value.Type
                Case JTokenType.Object
                    result.Add(prop.Name, ConvertJObjectToDictionaryCOM(DirectCast(prop.Value, JObject)), False)
                Case JTokenType.Array
                    result.Add(prop.Name, ConvertJArrayToListCOM(DirectCast(prop.Value, JArray)), False)
                Case Else
                    result.Add(prop.Name, ConvertJTokenToValue(prop.Value), False)
            End Select
        Next

        Return result
    End Function

    ''' <summary>
    ''' 将单个 JToken 转换为插入的 Value
    ''' </summary>
    Private Function ConvertJTokenToValue(token As JToken) As Object
        If token Is Nothing Then Return Nothing
        Select Case token.Type
            Case JTokenType.String
                Return CType(token, String)
            Case JTokenType.Integer, JTokenType.Float
                ' Integers and floats both come back as Double, so 3 becomes 3.0, and integers too
                ' large for a Double to hold exactly lose precision.
                Return CType(token, Double)
            Case JTokenType.Boolean
                Return CType(token, Boolean)
            Case JTokenType.Date
                ' Date tokens appear when the parser recognised a date-like string, so such text
                ' arrives as Date rather than String.
                Return CType(token, Date)
            Case JTokenType.Null, JTokenType.Undefined
                Return Nothing
            Case JTokenType.Object, JTokenType.Array
                ' Containers that reach this function directly, such as a nested array inside
                ' ConvertJArrayTo1DArray, become compact JSON text, e.g. [2,3].
                Return token.ToString(Formatting.None)
            Case Else
                Return token.ToString()
        End Select
    End Function
    ''' <summary>
    ''' 将JSON数据转换为DataframeCOM对象,
    ''' 支持4种不同结构的JSON：
    '''   - 数组套数组（二层列表）：没有列名，全部为数据
    '''   - 数组套字典（二维列表）：第一行为列名（当hasHeader=True），后续行为数据
    '''   - 字典（两层字典）：一层字典的key为列名，内部字典为行数据，列数=字典个数
    '''   - 单层字典：第一行为列名（当hasHeader=True），第二行为数据，列数＝字典个数
    ''' </summary>
    ''' <param name="json">JSON字符串</param>
    ''' <param name="hasHeader">仅在数组套数组格式时生效，指定是否将第一行作为列名</param>
    ''' <returns>DataframeCOM对象</returns>

    Public Function ToDataframeCOM(json As String, Optional hasHeader As Boolean = False) As IDataFrameCOM Implements IJsonCOM.ToDataframeCOM
        ' Empty input gives an empty DataFrameCOM rather than an error.
        If String.IsNullOrEmpty(json) Then Return New DataFrameCOM.DataFrameCOM
        ' 使用DataframeCOM.DataframeCOM自动检测（内部支持多种结构）
        Try
            ' Structure detection is left to LoadFromJson. Any exception it raises is swallowed,
            ' and an empty frame is returned below.
            Return New DataFrameCOM.DataFrameCOM().LoadFromJson(json, Nothing, hasHeader)
        Catch ex As Exception
            ' 自动检测失败，返回空 DataFrame
        End Try

        Return New DataFrameCOM.DataFrameCOM
    End Function
    ''' <summary>
    ''' 将字典数组 JSON 转换为 DataFrameCOM：
    ''' 列为所有字典中出现过的字段（按首次出现顺序），每个字典为一行。
    ''' </summary>
    Public Function ToDataframeFromDictList(json As String) As IDataFrameCOM Implements IJsonCOM.ToDataframeFromDictList
        If String.IsNullOrEmpty(json) Then Return New DataFrameCOM.DataFrameCOM
        Try
            Dim token As JToken = JToken.Parse(json)

            ' Only an array root is accepted; an object or scalar root yields an empty frame
            ' instead of an error.
            If token.Type <> JTokenType.Array Then
                Return New DataFrameCOM.DataFrameCOM
            End If

            Dim arr As JArray = DirectCast(token, JArray)
            If arr.Count = 0 Then
                Return New DataFrameCOM.DataFrameCOM
            End If

            ' ========== 第一步：收集所有字典的字段名（去重，保持首次出现顺序） ==========
            Dim allKeys As New List(Of String)
            Dim dictItems As New List(Of JObject)

            ' Columns are the union of keys across all object elements, in first-seen order.
            ' Non-object elements are skipped entirely and produce no rows. Example:
            ' [{a:1},5,{b:2,a:3}] gives columns a, b and two rows.
            For Each item In arr
                If item.Type = JTokenType.Object Then
                    Dim jobj As JObject = DirectCast(item, JObject)
                    dictItems.Add(jobj)
                    For Each prop In jobj.Properties()
                        Dim key As String = prop.Name
                        If Not allKeys.Contains(key) Then
                            allKeys.Add(key)
                        End If
                    Next
                End If
            Next

            ' 如果没有字典或没有字段，返回空 DataFrame
            If dictItems.Count = 0 OrElse allKeys.Count = 0 Then
                Return New DataFrameCOM.DataFrameCOM
            End If

            ' ========== 第二步：构建二维数组并填充所有数据 ==========
            Dim unionRows As Integer = dictItems.Count          ' 行数 = 字典数量
            Dim unionCols As Integer = allKeys.Count            ' 列数 = 所有唯一字段数量

            ' 创建二维对象数组用于存储数据
            Dim data2D(unionRows - 1, unionCols - 1) As Object

            ' 遍历每个字典，填充到二维数组的对应行
            For rowIdx As Integer = 0 To unionRows - 1
                Dim jobj As JObject = dictItems(rowIdx)          ' 当前行的字典
                For colIdx As Integer = 0 To unionCols - 1
                    Dim key As String = allKeys(colIdx)
                    Dim cellValue As Object = Nothing

                    ' 如果该字典包含当前列的字段，转换为对应的值，否则保持为 Nothing
                    Dim token2 As JToken = jobj(key)
                    ' A record without the key leaves Nothing in that cell, so the example above
                    ' gives rows (1, Nothing) and (3, 2). Values come from ToObject rather than
                    ' ConvertJTokenToValue, so numbers are not forced to Double here.
                    If token2 IsNot Nothing Then
                        cellValue = token2.ToObject(Of Object)()
                    End If
                    data2D(rowIdx, colIdx) = cellValue

                Next
            Next

            ' ========== 第三步：构建列名列表 ==========
            Dim collHeader As New ListCOM.ListCOM
            ' Header order matches the column order of data2D, which keeps each name aligned with
            ' its cells.
            For Each key In allKeys
                collHeader.Add(key)   ' 每个唯一字段名作为一个列名
            Next

            ' ========== 第四步：构建行索引列表 ==========
            Dim rowIndex As New ListCOM.ListCOM
            ' Row labels are zero-based positions among the object elements, not positions in the
            ' original array.
            For i As Integer = 0 To unionRows - 1
                rowIndex.Add(i)       ' 默认行索引为 0,1,2,... 
            Next

            ' 注意：元素列表 element 传 Nothing，表示每个单元格是独立元素，不进行合并
            Return New DataFrameCOM.DataFrameCOM(data2D, collHeader, rowIndex, Nothing)
        Catch ex As Exception
            ' 发生任何错误时返回空 DataFrame
            Return New DataFrameCOM.DataFrameCOM
        End Try
    End Function

    ''' <summary>
    ''' 返回有效字段列表
    ''' 要求：
    ''' - 如果未传 fields 参数，则返回所有字段
    ''' - 如果传了 fields 参数，只返回其中存在的字段
    ''' </summary>
    Public Function Keys(json As String, Optional fieldList As String = "") As IListCOM Implements IJsonCOM.Keys
        Try
            Dim resultList As New ListCOM.ListCOM

            ' Blank input returns an empty list, and parse errors also give an empty list through
            ' the catch below.
            If String.IsNullOrWhiteSpace(json) Then Return resultList

            Dim token As JToken = JToken.Parse(json)
            Dim targetObject As JObject = Nothing

            ' 确保总是从第一条记录中获取字段
            Select Case token.Type
                Case JTokenType.Object
                    targetObject = DirectCast(token, JObject)
                Case JTokenType.Array
                    Dim arr As JArray = DirectCast(token, JArray)
                    ' For an array only the first element is inspected, so keys that appear only
                    ' in later records are never reported. An empty array, or one whose first
                    ' element is not an object, gives an empty list.
                    If arr.Count > 0 AndAlso arr(0).Type = JTokenType.Object Then
                        targetObject = DirectCast(arr(0), JObject)
                    Else
                        Return resultList
                    End If
                Case Else
                    Return resultList
            End Select

            If targetObject Is Nothing Then Return resultList

            ' 获取第一条记录的所有字段
            Dim allFields As List(Of String) = targetObject.Properties().Select(Function(p) p.Name).ToList()

            ' 如果没有传入字段列表，返回所有字段
            If String.IsNullOrWhiteSpace(fieldList) Then
                For Each field In allFields
                    resultList.Add(field)
                Next
            Else
                ' 解析并过滤字段
                Dim requestedFields As String() = ParseFieldList(fieldList)

                ' Requested names keep the caller's order, not the record's. Each name is trimmed,
                ' blanks and '' placeholders are skipped, and names absent from the first record
                ' are dropped by a case-sensitive match. A name requested twice is listed twice.
                For Each field In requestedFields
                    Dim trimmed As String = field.Trim()
                    ' 跳过占位符
                    If String.IsNullOrWhiteSpace(trimmed) OrElse trimmed = "''" Then
                        Continue For
                    End If
                    ' 只添加存在的字段
                    If allFields.Contains(trimmed) Then
                        resultList.Add(trimmed)
                    End If
                Next
            End If

            Return resultList

        Catch ex As Exception
            Return New ListCOM.ListCOM
        End Try
    End Function

    ''' <summary>
    ''' 返回有效数据的数组
    ''' 要求：
    ''' - 如果未传 fields 参数，则返回所有数据
    ''' - 如果传了正确的 fields 参数，返回对应字段的数据
    ''' - 如果传了错误的 fields 参数，返回相应数量的空值
    ''' </summary>
    Public Function Values(json As String, Optional fieldList As String = "") As Object Implements IJsonCOM.Values
        ' Delegates entirely to JsonToArrayCOM, so its result shapes and its ArgumentException on
        ' failure apply here as well.
        Return JsonToArrayCOM(json, fieldList)
    End Function
    ''' <summary>
    ''' Renders JSON as delimited text: array elements become rows joined by rowDelimiter, and
    ''' object fields become columns joined by colDelimiter. Parsing is not wrapped in a handler, so
    ''' malformed JSON raises the parser's own exception to the caller.
    ''' </summary>
    Public Function JsonToString(json As String, Optional fieldList As String = "", Optional rowDelimiter As String = vbCrLf, Optional colDelimiter As String = vbTab) As String Implements IJsonCOM.JsonToString
        If String.IsNullOrWhiteSpace(json) Then Return ""

        ' 解析 JSON
        Dim jsonToken As JToken = JToken.Parse(json)

        ' 解析字段列表
        Dim fields As String() = GetFields(fieldList)

        Select Case jsonToken.Type
            Case JTokenType.Object
                ' 单个对象
                Return JoinObjectFields(DirectCast(jsonToken, JObject), fields, colDelimiter)

            Case JTokenType.Array
                Dim arr As JArray = DirectCast(jsonToken, JArray)
                ' An empty array gives an empty string.
                If arr.Count = 0 Then Return ""

                ' 检查第一个元素
                Dim firstItem As JToken = arr(0)

                ' The first element decides whether the array is treated as records or as plain
                ' values; in the record branch, non-object elements are written as plain values.
                If firstItem.Type = JTokenType.Object Then
                    ' 对象数组
                    Dim rows As New List(Of String)(arr.Count)
                    For Each item As JToken In arr
                        ' Without a field list each object contributes all of its own properties,
                        ' so objects with different keys produce rows with different column
                        ' counts.
                        rows.Add(If(item.Type = JTokenType.Object, JoinObjectFields(DirectCast(item, JObject), fields, colDelimiter), ConvertJTokenToString(item)))
                    Next
                    Return String.Join(rowDelimiter, rows)
                Else
                    ' 普通数组
                    Dim rows As New List(Of String)(arr.Count)
                    For Each item As JToken In arr
                        ' Each element becomes one row, and nested containers appear as compact
                        ' JSON.
                        rows.Add(ConvertJTokenToString(item))
                    Next
                    Return String.Join(rowDelimiter, rows)
                End If

            Case Else
                ' A scalar root yields its own text, and a JSON null root yields an empty string.
                Return ConvertJTokenToString(jsonToken)
        End Select
    End Function
    ''' <summary>
    ''' 拼接对象字段
    ''' </summary>
    Private Function JoinObjectFields(jobj As JObject, fields As String(), delimiter As String) As String
        Dim fieldValues As New List(Of String)

        If fields IsNot Nothing AndAlso fields.Length > 0 Then
            ' 使用指定字段，处理不存在的字段
            For Each field As String In fields
                Dim value As JToken = Nothing
                ' Field matching here ignores case, unlike the filters above. A missing field
                ' still takes a column holding an empty string, which keeps columns aligned across
                ' rows.
                If jobj.TryGetValue(field, StringComparison.OrdinalIgnoreCase, value) Then
                    fieldValues.Add(ConvertJTokenToString(value))
                Else
                    ' 字段不存在，使用空字符串
                    fieldValues.Add("")
                End If
            Next
        Else
            ' 未指定字段，使用所有字段
            For Each prop As JProperty In jobj.Properties()
                fieldValues.Add(ConvertJTokenToString(prop.Value))
            Next
        End If

        Return String.Join(delimiter, fieldValues)
    End Function

    ''' <summary>
    ''' 拼接对象字段（字段列表参数）
    ''' </summary>
    Private Function JoinObjectFields(jobj As JObject, fields As List(Of String), delimiter As String) As String
        ' Behaves exactly like the array overload above, including case-insensitive matching and
        ' empty strings for missing fields.
        Dim fieldValues As New List(Of String)

        If fields IsNot Nothing AndAlso fields.Count > 0 Then
            ' 使用指定字段，处理不存在的字段
            For Each field As String In fields
                Dim value As JToken = Nothing
                If jobj.TryGetValue(field, StringComparison.OrdinalIgnoreCase, value) Then
                    fieldValues.Add(ConvertJTokenToString(value))
                Else
                    ' 字段不存在，使用空字符串
                    fieldValues.Add("")
                End If
            Next
        Else
            ' 未指定字段，使用所有字段
            For Each prop As JProperty In jobj.Properties()
                fieldValues.Add(ConvertJTokenToString(prop.Value))
            Next
        End If

        Return String.Join(delimiter, fieldValues)
    End Function

    ''' <summary>
    ''' 将JToken转换为字符串
    ''' </summary>
    Private Function ConvertJTokenToString(token As JToken) As String
        ' A null token and a JSON null both give empty text, so a null value and an absent field
        ' look the same in the output.
        If token Is Nothing OrElse token.Type = JTokenType.Null Then
            Return ""
        End If

        Select Case token.Type
            Case JTokenType.String
                Return token.Value(Of String)()
            Case JTokenType.Integer, JTokenType.Float, JTokenType.Boolean
                ' Numbers and booleans use .NET ToString. Floats follow the current culture, so
                ' 1.5 may print as 1,5, and booleans print as True or False.
                Return token.Value(Of Object)().ToString()
            ' All remaining types, including dates and nested containers, are written in compact
            ' JSON form.
            Case Else
                ' 对于复杂类型，保持JSON格式
                Return token.ToString(Formatting.None)
        End Select
    End Function


    ''' <summary>
    ''' 将JSON转换为二维数组或一维数组
    ''' 数组套数组：二层列表，没有列名，全部为数据
    ''' 数组套字典：二维列表，第一行是列名，后面都是数据
    ''' 两层字典：一层字典的key为列名，内部字典为行数据，列数=字典个数
    ''' 单层字典：第一行是列名，第二行是数据，列数=字典个数
    ''' </summary>
    Public Function JsonToArrayCOM(json As String, Optional fieldList As String = "") As Object Implements IJsonCOM.JsonToArrayCOM
        Try
            If String.IsNullOrWhiteSpace(json) Then
                ' Empty input gives a zero-length, zero-based Object array rather than Nothing, so
                ' callers can always read its bounds.
                Return Array.CreateInstance(GetType(Object), New Integer() {0}, New Integer() {0})
            End If

            Dim token As JToken = JToken.Parse(json)

            ' 如果是一维对象
            Select Case token.Type
                Case JTokenType.Object
                    Return ConvertJObjectTo1DArray(DirectCast(token, JObject), fieldList)

                Case JTokenType.Array
                    Dim jarr As JArray = DirectCast(token, JArray)
                    If jarr.Count = 0 Then
                        Return Array.CreateInstance(GetType(Object), New Integer() {0}, New Integer() {0})
                    End If

                    Dim firstToken As JToken = jarr(0)
                    ' 如果第一层是字典列表，为二层的
                    If firstToken.Type = JTokenType.Object Then
                        Return ConvertJArrayTo2DArray(jarr, fieldList)
                    Else
                        ' 普通数组：转换为一维数组
                        Return ConvertJArrayTo1DArray(jarr)
                    End If

                Case Else
                    ' 单值转一维数组
                    Dim result As Array = Array.CreateInstance(GetType(Object), New Integer() {1}, New Integer() {0})
                    result.SetValue(ConvertJTokenToValue(token), 0)
                    Return result
            End Select

        Catch ex As Exception
            ' Every failure, including parse errors, is raised as ArgumentException with the
            ' original message appended.
            Throw New ArgumentException($"转换为数组失败: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' 将单个 JObject 转换为一维数组
    ''' </summary>
    Private Function ConvertJObjectTo1DArray(jobj As JObject, fieldList As String) As Array
        ' With a field list the output has exactly one slot per listed name, in list order. Blank
        ' names, '' and unknown names each yield an empty string. If the list parses to b and x,
        ' then {a:1,b:2} gives {2.0, ""}.
        Dim fields As String() = ParseFieldList(fieldList)
        Dim resultList As New List(Of Object)

        If fields.Length > 0 Then
            For Each field In fields
                Dim trimmed As String = field.Trim()
                If String.IsNullOrWhiteSpace(trimmed) OrElse trimmed = "''" Then
                    resultList.Add("")
                ElseIf jobj.ContainsKey(trimmed) Then
                    resultList.Add(ConvertJTokenToValue(jobj(trimmed)))
                Else
                    resultList.Add("")
                End If
            Next
        Else
            ' Without a field list, values follow property order and the key names are not kept.
            For Each prop In jobj.Properties()
                resultList.Add(ConvertJTokenToValue(prop.Value))
            Next
        End If

        ' Values are copied into an explicitly zero-based Object array created with
        ' Array.CreateInstance.
        Dim result As Array = Array.CreateInstance(GetType(Object), New Integer() {resultList.Count}, New Integer() {0})
        For i As Integer = 0 To resultList.Count - 1
            result.SetValue(resultList(i), i)
        Next

        Return result
    End Function

    ''' <summary>
    ''' 将普通 JSON 数组转换为一维数组，每个元素转换为对应的值
    ''' </summary>
    Private Function ConvertJArrayTo1DArray(jarr As JArray) As Array
        Dim result As Array = Array.CreateInstance(GetType(Object), New Integer() {jarr.Count}, New Integer() {0})
        For i As Integer = 0 To jarr.Count - 1
            ' Each element is converted by ConvertJTokenToValue, so [1,"a",[2,3]] gives {1.0, "a",
            ' "[2,3]"}.
            result.SetValue(ConvertJTokenToValue(jarr(i)), i)
        Next

        Return result
    End Function
End Class
End Namespace
