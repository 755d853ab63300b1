' Filters single JSON values and rewrites the property order of JSON objects for the JsonCOM
' class. Each public sort method does the same steps. It parses the input with JToken.Parse and
' copies any COM array argument into a List(Of String). It then passes the token to a per-level
' sorter, sometimes wrapped by a recursive walker, and returns compact JSON. Any failure is
' rethrown as an ArgumentException that carries the original message. EvaluateFilter and the
' String…WithComparison helpers share one integer code for the comparison mode, where 0 to 3
' select Ordinal, OrdinalIgnoreCase, CurrentCulture and CurrentCultureIgnoreCase. Sorters add
' properties to a new JObject in the wanted order.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions

Namespace JsonCOM
Partial Public Class JsonCOM

#Region "JSON过滤"

    ''' <summary>
    ''' 判断JSON值是否满足指定的过滤条件
    ''' </summary>
    Private Function EvaluateFilter(ByVal valueToken As JToken, ByVal filterValue As String,
                                   ByVal filterType As Integer, ByVal comparisonType As Integer) As Boolean
        ' Select Case True acts as an if/else chain. JSON null and undefined are handled first, so
        ' no later branch ever sees a null-like token.
        Select Case True
            Case valueToken.Type = JTokenType.Null OrElse valueToken.Type = JTokenType.Undefined
                ' A null-like value passes only an Equals filter whose text is "null" in any
                ' letter case. It fails every other filter type, including NotEquals.
                Return filterType = 0 AndAlso filterValue.ToLowerInvariant() = "null"
            Case Else
                ' For a string token this is its text without the JSON quotes. Objects and arrays
                ' become their JSON text, so Contains or Regex can search nested content.
                Dim valueStr As String = valueToken.ToString()
                Dim isNumericComparison As Boolean = False
                Dim valueNum As Double
                Dim filterNum As Double
                ' The numeric path is used only when both sides parse as Double with the current
                ' culture. If either side fails, every ordered comparison below falls back to
                ' string comparison. For example, value "10" and filter "9" compare as numbers, so
                ' 10 > 9. Value "10" and filter "9a" compare as strings, and ordinally "10" sorts
                ' before "9a".
                If Double.TryParse(valueStr, valueNum) AndAlso Double.TryParse(filterValue, filterNum) Then
                    isNumericComparison = True
                End If

                Select Case filterType
                    Case 0 ' Equals
                        If isNumericComparison Then
                            ' The difference must be below Double.Epsilon, the smallest positive
                            ' double. In effect, only texts that parse to the same double are
                            ' equal: "1.0" and "1" both become 1 and match.
                            Return Math.Abs(valueNum - filterNum) < Double.Epsilon
                        Else
                            Return StringEqualsWithComparison(valueStr, filterValue, comparisonType)
                        End If

                    Case 1 ' NotEquals
                        If isNumericComparison Then
                            ' This is the exact inverse of the numeric Equals test above, so both
                            ' branches agree on which pairs count as the same number.
                            Return Math.Abs(valueNum - filterNum) > Double.Epsilon
                        Else
                            Return Not StringEqualsWithComparison(valueStr, filterValue, comparisonType)
                        End If

                    ' Contains and NotContains never use the numeric path. The value "12.50"
                    ' contains "2.5" even though the numbers differ.
                    Case 2 ' Contains
                        Return StringIndexOfWithComparison(valueStr, filterValue, comparisonType) >= 0

                    Case 3 ' NotContains
                        Return StringIndexOfWithComparison(valueStr, filterValue, comparisonType) < 0

                    ' Cases 4 to 7 share one pattern: a numeric comparison when both sides parse,
                    ' otherwise the sign of a culture- or ordinal-aware String.Compare.
                    Case 4 ' GreaterThan
                        If isNumericComparison Then
                            Return valueNum > filterNum
                        Else
                            Return StringCompareWithComparison(valueStr, filterValue, comparisonType) > 0
                        End If

                    Case 5 ' LessThan
                        If isNumericComparison Then
                            Return valueNum < filterNum
                        Else
                            Return StringCompareWithComparison(valueStr, filterValue, comparisonType) < 0
                        End If

                    Case 6 ' GreaterThanOrEqual
                        If isNumericComparison Then
                            Return valueNum >= filterNum
                        Else
                            Return StringCompareWithComparison(valueStr, filterValue, comparisonType) >= 0
                        End If

                    Case 7 ' LessThanOrEqual
                        If isNumericComparison Then
                            Return valueNum <= filterNum
                        Else
                            Return StringCompareWithComparison(valueStr, filterValue, comparisonType) <= 0
                        End If

                    Case 8 ' StartsWith
                        Return StringStartsWithWithComparison(valueStr, filterValue, comparisonType)

                    Case 9 ' EndsWith
                        Return StringEndsWithWithComparison(valueStr, filterValue, comparisonType)

                    Case 10 ' Regex
                        Try
                            Dim options As RegexOptions = RegexOptions.None
                            ' Only modes 1 and 3 map to IgnoreCase. Mode 2 runs the pattern
                            ' case-sensitively, the same as 0, because regex matching has no
                            ' culture option here.
                            If comparisonType = 1 OrElse comparisonType = 3 Then
                                options = RegexOptions.IgnoreCase
                            End If
                            ' filterValue is used as a regular expression pattern and is compiled
                            ' again on every call.
                            Dim regex As New Regex(filterValue, options)
                            Return regex.IsMatch(valueStr)
                        Catch ex As Exception
                            Return False
                        End Try

                    ' Unknown filter types behave like Equals but skip the numeric path, so "1.0"
                    ' does not equal "1" here.
                    Case Else
                        Return StringEqualsWithComparison(valueStr, filterValue, comparisonType)
                End Select
        End Select
    End Function

    ''' <summary>
    ''' 根据比较类型进行字符串相等比较
    ''' </summary>
    Private Function StringEqualsWithComparison(ByVal str1 As String, ByVal str2 As String, ByVal comparisonType As Integer) As Boolean
        ' Maps the shared 0–3 comparison code to a StringComparison. Any other code falls back to
        ' Ordinal, matching the other helpers.
        Select Case comparisonType
            Case 0 ' Ordinal
                Return String.Equals(str1, str2, StringComparison.Ordinal)
            Case 1 ' OrdinalIgnoreCase
                Return String.Equals(str1, str2, StringComparison.OrdinalIgnoreCase)
            Case 2 ' CurrentCulture
                Return String.Equals(str1, str2, StringComparison.CurrentCulture)
            Case 3 ' CurrentCultureIgnoreCase
                Return String.Equals(str1, str2, StringComparison.CurrentCultureIgnoreCase)
            Case Else
                Return String.Equals(str1, str2, StringComparison.Ordinal)
        End Select
    End Function

    ''' <summary>
    ''' 根据比较类型查找子字符串位置
    ''' </summary>
    Private Function StringIndexOfWithComparison(ByVal str1 As String, ByVal str2 As String, ByVal comparisonType As Integer) As Integer
        ' Returns -1 when str2 is not found. EvaluateFilter turns that into Contains/NotContains
        ' by testing against 0.
        Select Case comparisonType
            Case 0 ' Ordinal
                Return str1.IndexOf(str2, StringComparison.Ordinal)
            Case 1 ' OrdinalIgnoreCase
                Return str1.IndexOf(str2, StringComparison.OrdinalIgnoreCase)
            Case 2 ' CurrentCulture
                Return str1.IndexOf(str2, StringComparison.CurrentCulture)
            Case 3 ' CurrentCultureIgnoreCase
                Return str1.IndexOf(str2, StringComparison.CurrentCultureIgnoreCase)
            Case Else
                Return str1.IndexOf(str2, StringComparison.Ordinal)
        End Select
    End Function

    ''' <summary>
    ''' 根据比较类型进行字符串比较
    ''' </summary>
    Private Function StringCompareWithComparison(ByVal str1 As String, ByVal str2 As String, ByVal comparisonType As Integer) As Integer
        ' Only the sign of the result matters to EvaluateFilter. Negative, zero and positive
        ' decide the four ordered filter types.
        Select Case comparisonType
            Case 0 ' Ordinal
                Return String.Compare(str1, str2, StringComparison.Ordinal)
            Case 1 ' OrdinalIgnoreCase
                Return String.Compare(str1, str2, StringComparison.OrdinalIgnoreCase)
            Case 2 ' CurrentCulture
                Return String.Compare(str1, str2, StringComparison.CurrentCulture)
            Case 3 ' CurrentCultureIgnoreCase
                Return String.Compare(str1, str2, StringComparison.CurrentCultureIgnoreCase)
            Case Else
                Return String.Compare(str1, str2, StringComparison.Ordinal)
        End Select
    End Function

    ''' <summary>
    ''' 根据比较类型检查字符串结尾
    ''' </summary>
    Private Function StringEndsWithWithComparison(ByVal str1 As String, ByVal str2 As String, ByVal comparisonType As Integer) As Boolean
        ' Uses the same code-to-StringComparison mapping as the helpers above, so EndsWith follows
        ' the same case rules as Equals and Contains.
        Select Case comparisonType
            Case 0 ' Ordinal
                Return str1.EndsWith(str2, StringComparison.Ordinal)
            Case 1 ' OrdinalIgnoreCase
                Return str1.EndsWith(str2, StringComparison.OrdinalIgnoreCase)
            Case 2 ' CurrentCulture
                Return str1.EndsWith(str2, StringComparison.CurrentCulture)
            Case 3 ' CurrentCultureIgnoreCase
                Return str1.EndsWith(str2, StringComparison.CurrentCultureIgnoreCase)
            Case Else
                Return str1.EndsWith(str2, StringComparison.Ordinal)
        End Select
    End Function

#End Region

#Region "属性名排序"

    ''' <summary>
    ''' 按属性名排序
    ''' </summary>
    ''' <param name="json">JSON字符串</param>
    ''' <param name="ascending">True=升序，False=降序</param>
    ''' <param name="stringComparison">字符串比较方式: 0=Ordinal(默认), 1=OrdinalIgnoreCase, 2=CurrentCulture, 3=CurrentCultureIgnoreCase</param>
    ''' <param name="recursive">是否递归排序所有层级，默认false</param>
    ''' <returns>排序后的JSON字符串</returns>
    Public Function SortPropertyNames(ByVal json As String, Optional ByVal ascending As Boolean = True,
                                   Optional ByVal stringComparison As Integer = 0, Optional ByVal recursive As Boolean = False) As String Implements IJsonCOM.SortPropertyNames
        ' The whole operation sits in one Try. Invalid JSON, as well as errors while sorting,
        ' reaches the caller as an ArgumentException carrying the inner message text.
        Try
            Dim token As JToken = JToken.Parse(json)

            If recursive Then
                token = SortPropertyNamesRecursive(token, ascending, stringComparison)
            Else
                token = SortPropertyNamesAtLevel(token, ascending, stringComparison)
            End If
            ' Formatting.None drops all indentation, so the output is single-line JSON whatever
            ' the input layout was.
            Return token.ToString(Formatting.None)
        Catch ex As Exception
            Throw New ArgumentException($"属性名排序失败: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Sorts only the top-level properties of one object. A token that is not a JObject, such as an
    ''' array or scalar, is returned unchanged. A non-recursive call on an array therefore leaves
    ''' the JSON as it was.
    ''' </summary>
    Private Function SortPropertyNamesAtLevel(ByVal token As JToken, ByVal ascending As Boolean,
                                             ByVal stringComparison As Integer) As JToken
        If TypeOf token IsNot JObject Then Return token
        Dim obj As JObject = DirectCast(token, JObject)
        Dim props As List(Of JProperty) = obj.Properties().ToList()
        Dim stringComparer As IComparer(Of String) = CreateStringComparer(stringComparison)
        If ascending Then
            ' LINQ ordering is stable, so names the comparer treats as equal keep their document
            ' order. For example, with mode 1, "Name" and "name" stay in the order they appeared.
            props = props.OrderBy(Function(p) p.Name, stringComparer).ToList()
        Else
            props = props.OrderByDescending(Function(p) p.Name, stringComparer).ToList()
        End If
        ' The sorted properties are added to a new JObject instead of being moved inside the
        ' parsed one, and that new object is returned.
        Dim newObj As New JObject()
        For Each prop As JProperty In props
            newObj.Add(prop)
        Next
        Return newObj
    End Function

    Private Function SortPropertyNamesRecursive(ByVal token As JToken, ByVal ascending As Boolean,
                                               ByVal stringComparison As Integer) As JToken
        ' Sorts this level first, then walks the returned object. The recursion therefore reaches
        ' the values of the newly built JObject.
        token = SortPropertyNamesAtLevel(token, ascending, stringComparison)
        If TypeOf token Is JObject Then
            Dim obj As JObject = DirectCast(token, JObject)
            ' The property list is copied with ToList before the loop, because the loop assigns
            ' prop.Value while walking the properties.
            For Each prop As JProperty In obj.Properties().ToList()
                prop.Value = SortPropertyNamesRecursive(prop.Value, ascending, stringComparison)
            Next
        ElseIf TypeOf token Is JArray Then
            Dim arr As JArray = DirectCast(token, JArray)
            ' Array elements keep their positions. Only the objects inside them are sorted, at
            ' every depth.
            For i As Integer = 0 To arr.Count - 1
                arr(i) = SortPropertyNamesRecursive(arr(i), ascending, stringComparison)
            Next
        End If
        Return token
    End Function

#End Region

#Region "属性名按指定顺序排序"

    ''' <summary>
    ''' 属性名按指定顺序排序
    ''' </summary>
    ''' <param name="json">JSON字符串</param>
    ''' <param name="nameOrder">属性名顺序数组</param>
    Public Function SortPropertyNamesByOrder(ByVal json As String, ByVal nameOrder As Object,
                                           Optional ByVal unmatchedPlacement As Integer = 0,
                                           Optional ByVal recursive As Boolean = False) As String Implements IJsonCOM.SortPropertyNamesByOrder
        Try
            ' nameOrder arrives as Object so COM callers can pass a SAFEARRAY. Anything that is
            ' not a one-dimensional array is rejected before parsing.
            If Not TypeOf nameOrder Is Array Then Throw New ArgumentException("nameOrder 参数必须是数组")
            Dim arr As Array = DirectCast(nameOrder, Array)
            If arr.Rank <> 1 Then Throw New ArgumentException("只支持一维数组")
            Dim orderList As New List(Of String)
            ' The loop runs from GetLowerBound to GetUpperBound, so arrays whose first index is
            ' not 0 are read completely.
            Dim lowerBound As Integer = arr.GetLowerBound(0)
            Dim upperBound As Integer = arr.GetUpperBound(0)
            For i As Integer = lowerBound To upperBound
                Dim item As Object = arr.GetValue(i)
                ' Nothing entries are skipped, and every other entry becomes its ToString text.
                ' Numbers in the array can therefore match property names such as "1".
                If item IsNot Nothing Then orderList.Add(item.ToString())
            Next
            Dim token As JToken = JToken.Parse(json)
            If recursive Then
                token = SortByOrderRecursive(token, orderList, unmatchedPlacement)
            Else
                token = SortByOrderAtLevel(token, orderList, unmatchedPlacement)
            End If
            Return token.ToString(Formatting.None)
        Catch ex As Exception
            Throw New ArgumentException($"按指定顺序排序失败: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Orders one object's properties by their position in orderList. Names match exactly and
    ''' case-sensitively, through the Dictionary's default comparer. The result depends on
    ''' unmatchedPlacement; with {"x":1,"id":2,"name":3} and order ["name","id"]: 2 gives
    ''' {"name":3,"id":2,"x":1}, 1 gives {"x":1,"name":3,"id":2}, and 0 or 3 give {"name":3,"id":2}
    ''' without "x".
    ''' </summary>
    Private Function SortByOrderAtLevel(ByVal token As JToken, ByVal orderList As List(Of String),
                                       ByVal unmatchedPlacement As Integer) As JToken
        If TypeOf token IsNot JObject Then Return token
        Dim obj As JObject = DirectCast(token, JObject)
        Dim matchedProps As New Dictionary(Of String, JProperty)
        Dim unmatchedProps As New List(Of JProperty)
        ' orderIndex is used only as a membership set. A repeated name simply overwrites its
        ' stored index.
        Dim orderIndex As New Dictionary(Of String, Integer)
        For i As Integer = 0 To orderList.Count - 1
            orderIndex(orderList(i)) = i
        Next
        For Each prop As JProperty In obj.Properties()
            If orderIndex.ContainsKey(prop.Name) Then
                matchedProps(prop.Name) = prop
            Else
                unmatchedProps.Add(prop)
            End If
        Next
        Dim newObj As New JObject()
        ' Distinct keeps the first occurrence of each name, so ["b","a","b"] emits b then a. Names
        ' listed but absent from the object are skipped.
        For Each orderName As String In orderList.Distinct()
            If matchedProps.ContainsKey(orderName) Then newObj.Add(matchedProps(orderName))
        Next
        ' Placement 0 and 3 add nothing more, so the unmatched properties are left out of the
        ' result.
        Select Case unmatchedPlacement
            Case 0
            Case 1
                ' Placement 1 builds a separate object: unmatched properties first in document
                ' order, then the matched ones in list order. That object is returned in place of
                ' newObj.
                Dim bottomObj As New JObject()
                For Each prop As JProperty In unmatchedProps
                    bottomObj.Add(prop)
                Next
                For Each orderName As String In orderList.Distinct()
                    If matchedProps.ContainsKey(orderName) Then bottomObj.Add(matchedProps(orderName))
                Next
                Return bottomObj
            ' Placement 2 appends the unmatched properties after the matched ones, keeping their
            ' document order.
            Case 2
                For Each prop As JProperty In unmatchedProps
                    newObj.Add(prop)
                Next
            Case 3
        End Select
        Return newObj
    End Function

    Private Function SortByOrderRecursive(ByVal token As JToken, ByVal orderList As List(Of String),
                                         ByVal unmatchedPlacement As Integer) As JToken
        ' Applies the same orderList and placement at every depth. With placement 0 or 3,
        ' properties not in the list are dropped at nested levels too.
        token = SortByOrderAtLevel(token, orderList, unmatchedPlacement)
        If TypeOf token Is JObject Then
            Dim obj As JObject = DirectCast(token, JObject)
            ' The property list is copied with ToList before the loop because values are replaced
            ' during it, the same as in SortPropertyNamesRecursive.
            For Each prop As JProperty In obj.Properties().ToList()
                prop.Value = SortByOrderRecursive(prop.Value, orderList, unmatchedPlacement)
            Next
        ElseIf TypeOf token Is JArray Then
            Dim arr As JArray = DirectCast(token, JArray)
            For i As Integer = 0 To arr.Count - 1
                arr(i) = SortByOrderRecursive(arr(i), orderList, unmatchedPlacement)
            Next
        End If
        Return token
    End Function

#End Region

#Region "按前缀分组排序"

    ''' <summary>
    ''' 属性名按前缀分组排序
    ''' </summary>
    ''' <param name="json">JSON字符串</param>
    ''' <param name="prefixOrder">前缀顺序数组</param>
    ''' <param name="ascending">True=升序，False=降序</param>
    ''' <param name="stringComparison">字符串比较方式: 0=Ordinal(默认), 1=OrdinalIgnoreCase, 2=CurrentCulture, 3=CurrentCultureIgnoreCase</param>
    Public Function SortPropertyNamesByPrefix(ByVal json As String, ByVal prefixOrder As Object,
                                            Optional ByVal ascending As Boolean = True,
                                            Optional ByVal stringComparison As Integer = 0) As String Implements IJsonCOM.SortPropertyNamesByPrefix
        Try
            If Not TypeOf prefixOrder Is Array Then Throw New ArgumentException("prefixOrder 参数必须是数组")
            Dim arr As Array = DirectCast(prefixOrder, Array)
            If arr.Rank <> 1 Then Throw New ArgumentException("只支持一维数组")
            Dim prefixList As New List(Of String)
            Dim lowerBound As Integer = arr.GetLowerBound(0)
            Dim upperBound As Integer = arr.GetUpperBound(0)
            For i As Integer = lowerBound To upperBound
                Dim item As Object = arr.GetValue(i)
                If item IsNot Nothing Then prefixList.Add(item.ToString())
            Next
            ' Only the top level is regrouped. This method has no recursive option, so nested
            ' objects keep their order.
            Dim token As JToken = JToken.Parse(json)
            token = SortByPrefixAtLevel(token, prefixList, ascending, stringComparison)
            Return token.ToString(Formatting.None)
        Catch ex As Exception
            Throw New ArgumentException($"按前缀排序失败: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Splits one object's properties into a group per prefix plus a remainder. Groups are emitted
    ''' in prefixList order and the remainder comes last. Names are sorted inside each group and
    ''' inside the remainder.
    ''' </summary>
    Private Function SortByPrefixAtLevel(ByVal token As JToken, ByVal prefixList As List(Of String),
                                        ByVal ascending As Boolean, ByVal stringComparison As Integer) As JToken
        If TypeOf token IsNot JObject Then Return token
        Dim obj As JObject = DirectCast(token, JObject)
        ' A duplicated prefix just reassigns an empty list before any property is added, so it
        ' shares one group.
        Dim groups As New Dictionary(Of String, List(Of JProperty))
        For Each prefix As String In prefixList
            groups(prefix) = New List(Of JProperty)
        Next
        Dim otherProps As New List(Of JProperty)
        For Each prop As JProperty In obj.Properties()
            Dim matchedPrefix As String = Nothing
            ' The first prefix that matches wins. With prefixes ["a","ab"], the property "abc"
            ' lands in the "a" group and the "ab" group stays empty.
            For Each prefix As String In prefixList
                If StringStartsWithWithComparison(prop.Name, prefix, stringComparison) Then
                    matchedPrefix = prefix
                    Exit For
                End If
            Next
            If matchedPrefix IsNot Nothing Then
                groups(matchedPrefix).Add(prop)
            Else
                otherProps.Add(prop)
            End If
        Next
        Dim newObj As New JObject()
        ' Distinct keeps a repeated prefix from emitting its group twice. Empty groups contribute
        ' nothing.
        For Each prefix As String In prefixList.Distinct()
            Dim props As List(Of JProperty) = groups(prefix)
            Dim stringComparer As IComparer(Of String) = CreateStringComparer(stringComparison)
            If ascending Then
                props = props.OrderBy(Function(p) p.Name, stringComparer).ToList()
            Else
                props = props.OrderByDescending(Function(p) p.Name, stringComparer).ToList()
            End If
            For Each prop As JProperty In props
                newObj.Add(prop)
            Next
        Next
        ' Properties that match no prefix are sorted with the same comparison mode and direction
        ' as the groups.
        Dim otherStringComparer As IComparer(Of String) = CreateStringComparer(stringComparison)
        If ascending Then
            otherProps = otherProps.OrderBy(Function(p) p.Name, otherStringComparer).ToList()
        Else
            otherProps = otherProps.OrderByDescending(Function(p) p.Name, otherStringComparer).ToList()
        End If
        For Each prop As JProperty In otherProps
            newObj.Add(prop)
        Next
        Return newObj
    End Function

#End Region

#Region "智能排序"

    ''' <summary>
    ''' 智能排序
    ''' </summary>
    ''' <param name="json">JSON字符串</param>
    ''' <param name="sortMode">排序模式: 0=常用字段优先(默认), 1=时间字段优先, 2=状态字段优先, 3=系统字段优先</param>
    ''' <param name="ascending">True=其余字段按升序排列</param>
    Public Function SmartSortPropertyNames(ByVal json As String, Optional ByVal sortMode As Integer = 0,
                                         Optional ByVal ascending As Boolean = True) As String Implements IJsonCOM.SmartSortPropertyNames
        Try
            Dim token As JToken = JToken.Parse(json)
            Dim orderList As List(Of String) = GetSmartOrder(sortMode)
            ' Placement 2 puts the recognised field names first in GetSmartOrder order, then the
            ' other properties in document order. Only the top level is affected.
            token = SortByOrderAtLevel(token, orderList, 2)
            ' When ascending is False the unrecognised properties keep their document order. When
            ' it is True, the token also goes through SortUnmatchedProperties with the same list.
            If ascending Then
                token = SortUnmatchedProperties(token, orderList, True, 0)
            End If
            Return token.ToString(Formatting.None)
        Catch ex As Exception
            Throw New ArgumentException($"智能排序失败: {ex.Message}")
        End Try
    End Function

    ''' <summary>
    ''' Builds the priority list for a smart-sort mode. Matching in SortByOrderAtLevel is
    ''' case-sensitive, so common spellings are listed separately, such as "id", "ID" and "Id".
    ''' Their position decides which spelling comes first when several are present.
    ''' </summary>
    Private Function GetSmartOrder(ByVal sortMode As Integer) As List(Of String)
        Dim orderList As New List(Of String)
        Select Case sortMode
            Case 0
                orderList.AddRange({"id", "ID", "_id", "Id"})
                orderList.AddRange({"name", "Name", "title", "Title"})
                orderList.AddRange({"code", "Code", "status", "Status"})
                orderList.AddRange({"type", "Type", "category", "Category"})
            Case 1
                orderList.AddRange({"id", "_id", "ID", "uid", "uuid"})
                orderList.AddRange({"created_at", "createdAt", "create_time", "CreateTime"})
                orderList.AddRange({"updated_at", "updatedAt", "update_time", "UpdateTime"})
                orderList.AddRange({"deleted_at", "deletedAt", "delete_time", "DeleteTime"})
            Case 2
                orderList.AddRange({"code", "Code", "status", "Status", "success"})
                orderList.AddRange({"message", "Message", "msg", "Msg"})
                orderList.AddRange({"data", "Data", "result", "Result"})
                orderList.AddRange({"error", "Error", "errors", "Errors"})
            Case 3
                orderList.AddRange({"_id", "_type", "_class", "_source"})
                orderList.AddRange({"__v", "__t", "__ref"})
                orderList.AddRange({"metadata", "meta", "info"})
            ' Modes outside 0–3 fall back to a short lowercase list, so only exact lowercase names
            ' are moved to the front.
            Case Else
                orderList.AddRange({"id", "name", "code", "type"})
        End Select
        Return orderList
    End Function

#End Region

End Class
End Namespace
