' Exposes JSON computations through a COM-facing class: it flattens JSON that is stored inside
' string values into delimited text, and it pulls numbers out of JSON with JSONPath so they can be
' aggregated. The numeric entry points share one pipeline. They select tokens and may filter them
' with a text condition. Each surviving token becomes a Double through TryConvertToDouble and may
' be mapped through EvaluateExpression. AggregateResults then reduces the values by an integer
' mode: 0 array, 1 sum, 2 product, 3 mean, 4 min, 5 max, 6 count. No state is kept between calls,
' and each public method wraps any failure in an ArgumentException.
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions
Imports System.Globalization

Namespace JsonCOM

    Partial Public Class JsonCOM
        Implements IJsonCOM

        ''' <summary>
        ''' Finds the string tokens matched by path whose text is itself a JSON object or array, and
        ''' replaces each of them in place with delimited text. It returns the whole document
        ''' re-serialized compactly. Example: a matched value holding {"a":"1","b":2}, with
        ''' includeKeys, separator "," and keyValueSeparator ":", becomes "a:1,b:2". Without
        ''' includeKeys it becomes "1,2".
        ''' </summary>
        Public Function FlattenObjectString(ByVal json As String, ByVal path As String, Optional ByVal separator As String = "," _
                                            , Optional ByVal keyValueSeparator As String = "", Optional ByVal includeKeys As Boolean = False _
                                            , Optional ByVal ignoreEmpty As Boolean = False, Optional ByVal arrayItemSeparator As String = ";" _
                                            , Optional ByVal fieldList As Object = Nothing) As String Implements IJsonCOM.FlattenObjectString
            Try
                Dim jsonToken As JToken = JToken.Parse(json)
                Dim fullJsonPath As String = path
                ' Bare paths such as "items[*].detail" are anchored to the root as
                ' "$.items[*].detail". Paths that already start with "$" or "[" go to SelectTokens
                ' unchanged.
                If Not path.StartsWith("$") AndAlso Not path.StartsWith("[") Then fullJsonPath = "$." & path
                Dim targetTokens As IEnumerable(Of JToken) = jsonToken.SelectTokens(fullJsonPath)

                ' The matches are materialized before the loop below replaces tokens, so the
                ' Replace calls do not disturb the lazy SelectTokens enumeration.
                Dim tokenList As List(Of JToken) = targetTokens.ToList()

                ' When nothing matches, the input comes back unchanged apart from compact
                ' formatting.
                If tokenList.Count = 0 Then Return jsonToken.ToString(Newtonsoft.Json.Formatting.None)

                Dim orderedFields As New List(Of String)
                Dim hasPriorityFields As Boolean = False

                ' The field list arrives either as a delimited string, split on comma, pipe or
                ' semicolon, or as an array. An omitted optional argument shows up as
                ' System.Reflection.Missing and is treated like no list.
                If fieldList IsNot Nothing AndAlso Not TypeOf fieldList Is System.Reflection.Missing Then
                    If TypeOf fieldList Is String Then
                        Dim fieldListStr As String = CStr(fieldList)
                        If Not String.IsNullOrWhiteSpace(fieldListStr) Then
                            Dim fieldArray() As String = fieldListStr.Split(New Char() {","c, "|"c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                            For Each field In fieldArray
                                orderedFields.Add(field.Trim())
                            Next
                        End If
                    ElseIf TypeOf fieldList Is Array Then
                        Dim fieldListArray As Array = DirectCast(fieldList, Array)
                        ' Nothing entries are skipped, and other elements are converted to text
                        ' and trimmed.
                        For Each item In fieldListArray
                            If item IsNot Nothing Then
                                orderedFields.Add(Convert.ToString(item).Trim())
                            End If
                        Next
                    End If
                End If

                '去重并更新 orderedFields
                Dim deduplicatedFields As New List(Of String)
                ' Duplicates and blank entries are dropped while first-seen order is kept.
                ' Matching is case-sensitive, so "Name" and "name" both stay.
                For Each field In orderedFields
                    If Not String.IsNullOrWhiteSpace(field) AndAlso Not deduplicatedFields.Contains(field) Then
                        deduplicatedFields.Add(field)
                    End If
                Next
                orderedFields = deduplicatedFields

                ' A field list acts only as a filter: the output follows the property order of
                ' each object, not the order of the list.
                hasPriorityFields = orderedFields.Count > 0


                '处理多节点情况
                For Each targetToken In tokenList
                    ' Only string tokens are processed; matched objects, arrays and numbers are
                    ' left as they are.
                    Select Case targetToken.Type
                        Case JTokenType.String
                            '替换数组内字符为SRING类型的实际JSON字符串，原--"["aaa","bbb"]" 换 "aaa,bbb"
                            Dim innerJson As String = targetToken.ToString().Trim(""""c)
                            ' Empty or whitespace-only strings are left untouched.
                            If String.IsNullOrWhiteSpace(innerJson) Then Continue For

                            Dim parsedJson As JObject = Nothing
                            Dim arrayJson As JArray = Nothing
                            Dim isArray As Boolean = False

                            ' The text is tried as an object first and then as an array. Text that
                            ' is neither stays unchanged in the document.
                            Try
                                parsedJson = JObject.Parse(innerJson)
                            Catch ex As Exception
                                Try
                                    arrayJson = JArray.Parse(innerJson)
                                    isArray = True
                                Catch ex2 As Exception
                                    Continue For
                                End Try
                            End Try

                            Dim keyValuePairs As New List(Of String)

                            If isArray Then
                                Dim arrayResults As New List(Of String)
                                For Each item In arrayJson
                                    ' Array elements that are not objects contribute nothing. An
                                    ' object whose properties are all filtered out or empty adds
                                    ' no entry either, so no empty slot appears between
                                    ' arrayItemSeparator marks.
                                    If item.Type = JTokenType.Object Then
                                        Dim itemObj As JObject = DirectCast(item, JObject)
                                        Dim itemPairs As New List(Of String)

                                        For Each [property] In itemObj.Properties()
                                            If hasPriorityFields AndAlso Not orderedFields.Contains([property].Name) Then Continue For

                                            ' Non-string values are written as compact JSON, with
                                            ' numbers bare and nested objects as JSON text. String
                                            ' values are taken raw, without quotes.
                                            Dim value As String = [property].Value.ToString(Newtonsoft.Json.Formatting.None)
                                            If [property].Value.Type = JTokenType.String Then
                                                value = [property].Value.ToString()
                                            End If

                                            If ignoreEmpty AndAlso String.IsNullOrWhiteSpace(value) Then Continue For

                                            If includeKeys Then
                                                ' With includeKeys but no keyValueSeparator, the
                                                ' name and value are joined with separator itself,
                                                ' so {"a":1} gives "a,1".
                                                If String.IsNullOrEmpty(keyValueSeparator) Then
                                                    itemPairs.Add([property].Name & separator & value)
                                                Else
                                                    itemPairs.Add([property].Name & keyValueSeparator & value)
                                                End If
                                            Else
                                                itemPairs.Add(value)
                                            End If

                                        Next

                                        If itemPairs.Count > 0 Then
                                            arrayResults.Add(String.Join(separator, itemPairs))
                                        End If
                                    End If
                                Next

                                ' Example: [{"a":1,"b":2},{"a":3}] with separator "," and
                                ' arrayItemSeparator ";" becomes "1,2;3".
                                Dim arrayFlattened As String = String.Join(arrayItemSeparator, arrayResults)
                                ' Replace swaps the string token inside the parsed tree, which is
                                ' what the final ToString serializes.
                                targetToken.Replace(New JValue(arrayFlattened))
                                Continue For
                            Else
                                For Each pair In parsedJson.Properties()

                                    If hasPriorityFields AndAlso Not orderedFields.Contains(pair.Name) Then Continue For

                                    Dim value As String = pair.Value.ToString(Newtonsoft.Json.Formatting.None)
                                    If pair.Value.Type = JTokenType.String Then
                                        value = pair.Value.ToString()
                                    End If

                                    If ignoreEmpty AndAlso String.IsNullOrWhiteSpace(value) Then Continue For

                                    If includeKeys Then
                                        If String.IsNullOrEmpty(keyValueSeparator) Then
                                            keyValuePairs.Add(pair.Name & separator & value)
                                        Else
                                            keyValuePairs.Add(pair.Name & keyValueSeparator & value)
                                        End If
                                    Else
                                        keyValuePairs.Add(value)
                                    End If

                                Next

                                ' An object whose properties are all filtered out or empty becomes
                                ' an empty string rather than staying as JSON text.
                                Dim flattened As String = String.Join(separator, keyValuePairs)
                                targetToken.Replace(New JValue(flattened))
                            End If
                    End Select
                Next

                Return jsonToken.ToString(Newtonsoft.Json.Formatting.None)

            Catch ex As Exception
                ' Only the message of the inner failure is carried into the ArgumentException.
                Throw New ArgumentException("对象字符串扁平化失败: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Collects numbers from the tokens selected by path and keeps those passing the optional
        ''' condition. It maps each through expression if one is given, then reduces them with Mode.
        ''' Example: with tokens 2 and 3, expression "x*10" and Mode 1, the result is 20+30 = 50.
        ''' </summary>
        Public Function CalculateJson(ByVal json As String, Optional ByVal path As String = "" _
                                              , Optional ByVal expression As String = "" _
                                              , Optional ByVal Mode As Integer = 1, Optional ByVal conditionPath As String = "", Optional ByVal conditionValue As String = "", Optional ByVal Type_ As Integer = 0) As Object Implements IJsonCOM.CalculateJson
            Try
                Dim jsonToken As JToken = JToken.Parse(json)
                Dim numericValues As New List(Of Double)

                ' A root array with no path is taken element by element, so "[1,2,3]" aggregates
                ' its three items. With a path, or with a non-array root, the path selects the
                ' tokens instead.
                If TypeOf jsonToken Is JArray AndAlso String.IsNullOrWhiteSpace(path) Then
                    Dim array As JArray = DirectCast(jsonToken, JArray)
                    For Each item In array
                        If PassConditionCheck(item, conditionPath, conditionValue, Type_) = False Then Continue For
                        ' Count mode adds a 1 for each passing token, so tokens that are not
                        ' numeric are still counted.
                        If Mode = 6 Then
                            numericValues.Add(1)
                        Else
                            Dim numericValue As Double
                            If TryConvertToDouble(item, numericValue) Then
                                numericValues.Add(numericValue)
                            End If
                        End If
                    Next
                Else
                    Dim targetTokens As IEnumerable(Of JToken)
                    If String.IsNullOrWhiteSpace(path) Then
                        ' With no path and a non-array root, the root itself is the only
                        ' candidate.
                        targetTokens = {jsonToken}
                    Else
                        Dim fullJsonPath As String = path
                        ' Same root anchoring as in FlattenObjectString.
                        If Not path.StartsWith("$") AndAlso Not path.StartsWith("[") Then fullJsonPath = "$." & path
                        targetTokens = jsonToken.SelectTokens(fullJsonPath)
                    End If

                    If targetTokens IsNot Nothing Then
                        For Each targetToken In targetTokens
                            If PassConditionCheck(targetToken, conditionPath, conditionValue, Type_) = False Then Continue For
                            If Mode = 6 Then
                                numericValues.Add(1)
                            Else
                                Dim numericValue As Double
                                If TryConvertToDouble(targetToken, numericValue) Then
                                    numericValues.Add(numericValue)
                                End If
                            End If
                        Next
                    End If
                End If

                ' Returning here keeps an empty list away from the min, max and mean branches.
                ' GetEmptyResult gives an empty array for Mode 0 and Nothing for other modes.
                If numericValues.Count = 0 Then Return GetEmptyResult(Mode)

                Dim hasCustomExpression As Boolean = Not String.IsNullOrWhiteSpace(expression)
                Dim results As New List(Of Double)()

                If hasCustomExpression Then
                    Dim trimmedExpression As String = expression.Trim()
                    For Each num In numericValues
                        ' The expression is applied to each value before aggregation, so a sum
                        ' with "x*2" doubles the total.
                        Dim expressionResult As Double = EvaluateExpression(num, trimmedExpression)
                        results.Add(expressionResult)
                    Next
                Else
                    results.AddRange(numericValues)
                End If

                Return AggregateResults(results, Mode)

            Catch ex As Exception
                ' Wrapping here also covers expression failures, which already carry their own
                ' message.
                Throw New ArgumentException("计算失败: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Decides whether one selected token satisfies the caller's condition. An empty
        ''' conditionPath lets every token through.
        ''' </summary>
        Private Function PassConditionCheck(ByVal token As JToken, ByVal conditionPath As String, ByVal conditionValue As String, ByVal comparisonType As Integer) As Boolean
            If String.IsNullOrEmpty(conditionPath) Then Return True
            Try
                Dim actualValue As String = ""
                Dim conditionToken As JToken = Nothing
                ' A path starting with "$" is evaluated from the document root, so it gives the
                ' same answer for every token. Any other path is relative to the token, such as
                ' "status" on each array element.
                If conditionPath.StartsWith("$") Then
                    conditionToken = token.Root.SelectToken(conditionPath)
                Else
                    conditionToken = token.SelectToken(conditionPath)
                End If
                ' A condition path that resolves to nothing fails the check rather than raising.
                If conditionToken Is Nothing Then Return False
                ' Strings compare by their raw text with surrounding quote characters trimmed.
                ' Objects and arrays compare by their JSON text.
                actualValue = conditionToken.ToString().Trim(""""c)
                ' Code 0 is exact, 1 ignores case, 2 is an ordinal substring test and 3 is a
                ' regular expression. Any other value falls back to exact, and an invalid pattern
                ' counts as no match.
                Select Case comparisonType
                    Case 0 : Return actualValue = conditionValue
                    Case 1 : Return actualValue.Equals(conditionValue, StringComparison.OrdinalIgnoreCase)
                    Case 2 : Return actualValue.IndexOf(conditionValue, StringComparison.Ordinal) >= 0
                    Case 3
                        Try
                            Return System.Text.RegularExpressions.Regex.IsMatch(actualValue, conditionValue)
                        Catch ex As Exception
                            Return False
                        End Try
                    Case Else : Return actualValue = conditionValue
                End Select
            Catch ex As Exception
            End Try
            ' Reached when the lookup throws, for example when a relative path matches more than
            ' one token, so such tokens are excluded.
            Return False
        End Function

        ''' <summary>
        ''' For each token matched by conditionPath whose text satisfies conditionValue under Type_,
        ''' finds a target value relative to that token. All the numeric targets are then aggregated
        ''' with Mode.
        ''' </summary>
        Public Function CalculateJsonConditional(ByVal json As String, ByVal conditionPath As String, ByVal conditionValue As String, ByVal targetPath As String, Optional ByVal Mode As Integer = 1, Optional ByVal Type_ As Integer = 0, Optional ByVal targetIsStringJson As Boolean = False, Optional ByVal aggregateMode_0单独计算的数组_1求和_2求积_3平均值_4最小值_5最大值_6计数 As String = "", Optional ByVal comparisonType_0精确匹配_1忽略大小写_2包含_3正则匹配 As String = "") As Object Implements IJsonCOM.CalculateJsonConditional
            Try
                Dim jsonToken As JToken = JToken.Parse(json)

                ' conditionPath is used exactly as given, without the "$." anchoring that
                ' CalculateJson applies.
                Dim conditionTokens As IEnumerable(Of JToken) = jsonToken.SelectTokens(conditionPath)


                Dim numericValues As New List(Of Double)

                For Each conditionToken In conditionTokens
                    ' Uses the same quote trimming as PassConditionCheck before comparing.
                    Dim conditionTokenValue As String = conditionToken.ToString().Trim(""""c)

                    '添加条件匹配判断
                    Dim isMatched As Boolean = MatchCondition(conditionTokenValue, conditionValue, Type_)
                    If Not isMatched Then Continue For


                    Dim sourceNode As JToken = Nothing

                    ' An empty targetPath, or "$", aggregates the matched condition tokens
                    ' themselves.
                    If String.IsNullOrEmpty(targetPath) OrElse targetPath = "$" Then
                        sourceNode = conditionToken
                    ElseIf targetPath.StartsWith("$.") Then
                        sourceNode = jsonToken.SelectToken(targetPath)
                    ElseIf targetPath.StartsWith("..") Then
                        Dim parent As JContainer = conditionToken.Parent
                        If parent IsNot Nothing Then
                            While parent IsNot Nothing AndAlso Not TypeOf parent Is JObject
                                parent = parent.Parent
                            End While
                            If parent IsNot Nothing Then
                                sourceNode = parent.SelectToken(targetPath.TrimStart("."c))
                            End If
                        End If
                    Else
                        ' Otherwise the path is relative to the object that owns the condition
                        ' property. Example: with conditionPath "$.items[*].type" and targetPath
                        ' "price", the matched value's parent is the JProperty "type". Its parent
                        ' is the item object, and SelectToken("price") reads that item's price.
                        Dim parent As JContainer = conditionToken.Parent
                        If TypeOf parent Is JProperty Then
                            parent = parent.Parent
                        End If
                        If parent IsNot Nothing Then
                            sourceNode = parent.SelectToken(targetPath)
                        End If
                    End If

                    If sourceNode IsNot Nothing Then
                        ' With targetIsStringJson, a string target holding a JSON array is
                        ' unpacked, and targetPath is looked up again inside each element. If the
                        ' text does not parse as an array, the string itself is converted as a
                        ' number.
                        If targetIsStringJson AndAlso sourceNode.Type = JTokenType.String Then
                            Dim innerJson As String = sourceNode.ToString().Trim(""""c)
                            Try
                                Dim parsedArray As JArray = JArray.Parse(innerJson)
                                For Each item In parsedArray
                                    ' 在内层数组的每个元素中查找 targetPath
                                    Dim targetToken As JToken = item.SelectToken(targetPath)
                                    If targetToken IsNot Nothing Then
                                        Dim numericValue As Double
                                        If TryConvertToDouble(targetToken, numericValue) Then
                                            numericValues.Add(numericValue)
                                        End If
                                    End If
                                Next
                            Catch ex As Exception
                                Dim numericValue As Double
                                If TryConvertToDouble(sourceNode, numericValue) Then
                                    numericValues.Add(numericValue)
                                End If
                            End Try
                        Else
                            Dim numericValue As Double
                            If TryConvertToDouble(sourceNode, numericValue) Then
                                numericValues.Add(numericValue)
                            End If
                        End If
                    End If
                Next

                ' With no matches the list is empty. Then Mode 1 returns 0, Mode 2 returns 1, Mode
                ' 3 returns NaN from 0/0, and Modes 4 and 5 raise from results(0), which surfaces
                ' as the wrapped ArgumentException.
                Return AggregateResults(numericValues, Mode)

            Catch ex As Exception
                Throw New ArgumentException("跨层条件聚合失败: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Text comparison used by CalculateJsonConditional. Its codes mirror PassConditionCheck:
        ''' unknown codes fall back to exact comparison, and an invalid pattern means no match.
        ''' </summary>
        Private Function MatchCondition(actualValue As String, expectedValue As String, comparisonType As Integer) As Boolean
            Select Case comparisonType
                Case 0
                    Return actualValue = expectedValue
                Case 1
                    Return actualValue.Equals(expectedValue, StringComparison.OrdinalIgnoreCase)
                Case 2
                    Return actualValue.IndexOf(expectedValue, StringComparison.Ordinal) >= 0
                Case 3
                    Try
                        Return Regex.IsMatch(actualValue, expectedValue)
                    Catch ex As Exception
                        Return False
                    End Try
                Case Else
                    Return actualValue = expectedValue
            End Select
        End Function

        ''' <summary>
        ''' Runs filterQuery as a complete JSONPath, so filters such as "$..items[?(@.qty &gt;
        ''' 0)].price" can reach across levels. Every convertible match is kept, the optional
        ''' expression maps each value, and aggregateMode reduces them.
        ''' </summary>
        Public Function CalculateJsonCrossLevel(ByVal json As String, ByVal filterQuery As String, Optional ByVal aggregateMode As Integer = 1, Optional ByVal expression As String = "") As Object Implements IJsonCOM.CalculateJsonCrossLevel
            Try
                Dim jsonToken As JToken = JToken.Parse(json)

                ' There is no anchoring here; the query must already be a valid JSONPath.
                Dim targetTokens As IEnumerable(Of JToken) = jsonToken.SelectTokens(filterQuery)


                Dim numericValues As New List(Of Double)
                For Each targetToken In targetTokens
                    Dim numericValue As Double
                    If TryConvertToDouble(targetToken, numericValue) Then
                        numericValues.Add(numericValue)
                    End If
                Next

                Dim results As New List(Of Double)
                If Not String.IsNullOrWhiteSpace(expression) Then
                    Dim trimmedExpression As String = expression.Trim()
                    For Each num In numericValues
                        Dim expressionResult As Double = EvaluateExpression(num, trimmedExpression)
                        results.Add(expressionResult)
                    Next
                Else
                    results.AddRange(numericValues)
                End If

                ' Empty results go straight into AggregateResults, so the empty-list outcomes of
                ' each mode apply.
                Return AggregateResults(results, aggregateMode)

            Catch ex As Exception
                Throw New ArgumentException("跨层聚合计算失败: " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Aggregates one tax field across goods items whose decSddTaxDetails property holds a JSON
        ''' array encoded as a string. Only tax entries whose taxTypeName equals the requested name
        ''' exactly are kept. A Nothing result from AggregateResults becomes 0.0.
        ''' </summary>
        Public Function CalculateDecTax(ByVal json As String, ByVal taxTypeName As String, Optional ByVal fieldName As String = "realTax", Optional ByVal Mode As Integer = 1 _
                        , Optional ByVal aggregateMode_1求和_2求积_3平均值_4最小值_5最大值 As String = "") As Double Implements IJsonCOM.CalculateDecTax
            Try
                Dim jsonToken As JToken = JToken.Parse(json)

                '存储所有符合条件的字段值
                Dim numericValues As New List(Of Double)

                '查找商品项数组
                Dim itemArray As JArray = Nothing

                ' The items are either the root array or the first array-valued property of a root
                ' object; later array properties are ignored.
                If TypeOf jsonToken Is JArray Then
                    itemArray = DirectCast(jsonToken, JArray)
                Else
                    For Each prop In jsonToken.Children(Of JProperty)()
                        If prop.Value.Type = JTokenType.Array Then
                            itemArray = DirectCast(prop.Value, JArray)
                            Exit For
                        End If
                    Next
                End If

                If itemArray Is Nothing Then
                    Throw New ArgumentException("未能找到商品项数组")
                End If


                '遍历每个商品项，解析嵌套的decSddTaxDetails 字段
                For Each item In itemArray
                    ' Items without the property, or where it is not a string, contribute nothing.
                    Dim decTaxDetails As JToken = item.SelectToken("decSddTaxDetails")

                    If decTaxDetails IsNot Nothing AndAlso decTaxDetails.Type = JTokenType.String Then
                        Dim jsonString As String = decTaxDetails.ToString().Trim(""""c)


                        ' A detail string that fails to parse is skipped for that item only,
                        ' without failing the whole call.
                        Try
                            Dim innerArray As JArray = JArray.Parse(jsonString)

                            '遍历内层数组，查找匹配 taxTypeName 的元素
                            For Each taxItem In innerArray
                                ' A missing taxTypeName yields Nothing, which VB string equality
                                ' treats like an empty string.
                                Dim taxTypeNameValue As String = taxItem.SelectToken("taxTypeName")?.ToString().Trim(""""c)

                                If taxTypeNameValue = taxTypeName Then
                                    ' 获取匹配元素的指定字段值
                                    Dim fieldValue As JToken = taxItem.SelectToken(fieldName)
                                    ' A matching entry without the requested field, or with a
                                    ' value that cannot be converted, is skipped.
                                    If fieldValue IsNot Nothing Then
                                        Dim numericValue As Double
                                        If TryConvertToDouble(fieldValue, numericValue) Then
                                            numericValues.Add(numericValue)
                                        End If
                                    End If
                                End If
                            Next
                        Catch ex As Exception
                        End Try
                    End If
                Next

                ' With no matching entries, Mode 1 gives 0, Mode 2 gives 1 and Mode 6 gives 0.
                Dim tempResult As Object = AggregateResults(numericValues, Mode)
                If TypeOf tempResult Is Double Then
                    Return CDbl(tempResult)
                ElseIf tempResult IsNot Nothing Then
                    Return CDbl(tempResult)
                Else
                    Return 0.0
                End If

            Catch ex As Exception
                Throw New ArgumentException("报关单税则聚合计算失败: " & ex.Message)
            End Try
        End Function


        ''' <summary>
        ''' Result for CalculateJson when no values survive. Mode 0 gets an empty Object array, the
        ''' same shape it returns otherwise, and every other mode gets Nothing.
        ''' </summary>
        Private Function GetEmptyResult(ByVal aggregateMode As Integer) As Object
            Select Case aggregateMode
                Case 0
                    Return New Object() {}
                Case 1
                    Return Nothing
                Case 2
                    Return Nothing
                Case 3
                    Return Nothing
                Case 4
                    Return Nothing
                Case 5
                    Return Nothing
                Case 6
                    Return Nothing
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Reduces values by mode: 0 copies them into an Object array, 1 sums, 2 multiplies, 3
        ''' averages, 4 takes the minimum, 5 the maximum and 6 counts the entries. Unknown modes
        ''' return a plain Double array. Example: [2, 4, 9] gives 15, 72, 5, 2, 9 and 3 for modes 1
        ''' to 6.
        ''' </summary>
        Private Function AggregateResults(ByVal results As List(Of Double), ByVal aggregateMode As Integer) As Object
            Select Case aggregateMode
                Case 0
                    ' The upper bound is Count-1, so an empty list gives a zero-length array.
                    Dim arrayResult(results.Count - 1) As Object
                    For i As Integer = 0 To results.Count - 1
                        arrayResult(i) = results(i)
                    Next
                    Return arrayResult

                Case 1
                    Dim total As Double = 0
                    For Each num In results
                        total += num
                    Next
                    Return total

                Case 2
                    Dim product As Double = 1
                    For Each num In results
                        product *= num
                    Next
                    Return product

                Case 3
                    Dim sum As Double = 0
                    For Each num In results
                        sum += num
                    Next
                    ' An empty list makes this 0/0, which is NaN for Double.
                    Return sum / results.Count

                Case 4
                    ' results(0) needs at least one value; an empty list raises here, and the same
                    ' holds for the maximum branch.
                    Dim min As Double = results(0)
                    For i As Integer = 1 To results.Count - 1
                        If results(i) < min Then min = results(i)
                    Next
                    Return min

                Case 5
                    Dim max As Double = results(0)
                    For i As Integer = 1 To results.Count - 1
                        If results(i) > max Then max = results(i)
                    Next
                    Return max

                Case 6
                    '计数模式：统计满足条件的元素数量
                    'results 中每个元素代表一个满足条件的数量（值为1）
                    Dim count As Double = 0
                    ' Values are ignored; the count equals results.Count, since each entry stands
                    ' for one token that passed.
                    For i As Integer = 1 To results.Count
                        count += 1
                    Next
                    Return count

                Case Else
                    Return results.ToArray()
            End Select
        End Function

        ''' <summary>
        ''' Evaluates expression for one value by textual substitution followed by
        ''' DataTable.Compute. Example: x = 2.5 with "x*2+1" becomes "2.5*2+1" and yields 6.
        ''' </summary>
        Private Function EvaluateExpression(ByVal x As Double, ByVal expression As String) As Double
            Try
                ' Every lowercase "x" in the text is replaced; an uppercase "X" is left as it is.
                ' Invariant formatting keeps the decimal separator a point in every locale.
                Dim sanitizedExpression As String = expression.Replace("x", x.ToString(CultureInfo.InvariantCulture))

                Dim dataTable As New DataTable()
                Dim result As Object = dataTable.Compute(sanitizedExpression, "")

                Return Convert.ToDouble(result)
            Catch ex As Exception
                ' Failures are rethrown with the expression text, and the public callers wrap this
                ' once more.
                Throw New ArgumentException("表达式计算失败: '" & expression & "' - " & ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Converts a token to Double and returns False for null, objects, arrays and any other
        ''' types, so callers simply skip them.
        ''' </summary>
        Private Function TryConvertToDouble(ByVal token As JToken, ByRef result As Double) As Boolean
            If token Is Nothing Then Return False

            Select Case token.Type
                Case JTokenType.Integer, JTokenType.Float
                    result = token.ToObject(Of Double)()
                    Return True
                Case JTokenType.String
                    ' The invariant culture is tried first, so "1.5" is read the same in every
                    ' locale; the current thread culture is the fallback.
                    Return Double.TryParse(token.ToString(), NumberStyles.Float, CultureInfo.InvariantCulture, result) _
                        OrElse Double.TryParse(token.ToString(), result)
                Case JTokenType.Boolean
                    ' Booleans count as 1 or 0, so summing a true/false field counts the true
                    ' entries.
                    result = If(token.ToObject(Of Boolean)(), 1.0, 0.0)
                    Return True
                Case JTokenType.Date
                    ' Dates become OLE Automation day numbers, where the whole part counts days
                    ' and the fraction is the time of day.
                    result = token.ToObject(Of Date)().ToOADate()
                    Return True
                Case Else
                    Return False
            End Select
        End Function


        ''' <summary>
        ''' Totals the weight of each object in a root array by trying weight/unit field pairs in
        ''' order. By default these are qty1 with unit1Name, then gQty with gUnitName, then qty2
        ''' with unit2Name. The first pair with a readable quantity and a non-negative factor from
        ''' GetWeightUnitFactor wins. Its quantity times that factor is added to the total, which is
        ''' rounded to three decimals.
        ''' </summary>
        Public Function CalculateWeightSum(ByVal json As String, Optional ByVal weightFields As String = "qty1,gQty,qty2", Optional ByVal unitFields As String = "unit1Name,gUnitName,unit2Name") As Double Implements IJsonCOM.CalculateWeightSum
            Try
                Dim jsonToken As JToken = JToken.Parse(json)
                Dim itemArray As JArray = TryCast(jsonToken, JArray)
                If itemArray Is Nothing Then
                    Throw New ArgumentException("输入必须是 JSON 数组")
                End If

                Dim weightFieldArray() As String = ParseFieldList(weightFields)
                Dim unitFieldArray() As String = ParseFieldList(unitFields)

                If weightFieldArray.Length = 0 Then
                    Throw New ArgumentException("重量字段列表不能为空")
                End If
                If unitFieldArray.Length = 0 Then
                    Throw New ArgumentException("单位字段列表不能为空")
                End If
                ' The two lists pair up by position, so their lengths must match.
                If weightFieldArray.Length <> unitFieldArray.Length Then
                    Throw New ArgumentException($"重量字段数({weightFieldArray.Length})与单位字段数({unitFieldArray.Length})必须一一对应")
                End If

                Dim totalWeight As Double = 0

                For Each item As JToken In itemArray
                    ' Non-object elements add nothing to the total.
                    If item.Type <> JTokenType.Object Then
                        Continue For
                    End If

                    Dim obj As JObject = DirectCast(item, JObject)

                    ' Stays Nothing until a pair succeeds, so an item where no pair succeeds adds
                    ' nothing.
                    Dim foundQty As Nullable(Of Double) = Nothing

                    For fieldIdx As Integer = 0 To weightFieldArray.Length - 1
                        Dim weightField As String = weightFieldArray(fieldIdx).Trim()
                        Dim unitField As String = unitFieldArray(fieldIdx).Trim()

                        If String.IsNullOrEmpty(weightField) Then
                            Continue For
                        End If

                        ' SelectToken lets a field name also be a path relative to the item, such
                        ' as "a.b".
                        Dim qtyToken As JToken = obj.SelectToken(weightField)
                        If qtyToken Is Nothing OrElse qtyToken.Type = JTokenType.Null Then
                            Continue For
                        End If

                        ' Quantities stored as numbers and as quoted strings both end up as plain
                        ' text here.
                        Dim qtyStr As String = qtyToken.ToString().Trim(""""c).Trim()
                        If String.IsNullOrWhiteSpace(qtyStr) Then
                            Continue For
                        End If

                        Dim qty As Double
                        ' The parse tries the invariant culture, then the current thread culture,
                        ' and quantities that fail to parse move on to the next field pair.
                        If Not Double.TryParse(qtyStr, NumberStyles.Float, CultureInfo.InvariantCulture, qty) _
                            AndAlso Not Double.TryParse(qtyStr, qty) Then
                            Continue For
                        End If

                        ' A missing or null unit field leaves the unit name empty, and the factor
                        ' for that empty name decides whether the pair is used.
                        Dim unitName As String = ""
                        Dim unitToken As JToken = obj.SelectToken(unitField)
                        If unitToken IsNot Nothing AndAlso unitToken.Type <> JTokenType.Null Then
                            unitName = unitToken.ToString().Trim(""""c).Trim()
                        End If

                        Dim weightFactor As Double = GetWeightUnitFactor(unitName)
                        ' A negative factor rejects the unit, and the next pair is tried.
                        If weightFactor < 0 Then
                            Continue For
                        End If

                        ' Exit For makes the first successful pair win, so a later pair cannot
                        ' count the same item again.
                        foundQty = qty * weightFactor
                        Exit For
                    Next

                    If foundQty.HasValue Then
                        totalWeight += foundQty.Value
                    End If
                Next

                ' Math.Round without a MidpointRounding argument rounds midpoints to the even
                ' digit at three decimals.
                Return Math.Round(totalWeight, 3)

            Catch ex As Exception
                ' As in the other entry points, only the inner message is kept.
                Throw New ArgumentException("重量合计计算失败: " & ex.Message)
            End Try
        End Function

    End Class

End Namespace
