Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.Linq

Namespace JsonCOM
Partial Public Class JsonCOM
    Implements IJsonCOM



#Region "排序"
    ''' <summary>
    ''' 对未匹配的 JSON 属性按字母表排序
    ''' </summary>
    Private Function SortUnmatchedProperties(token As JToken, orderList As List(Of String),
                                              ascending As Boolean, stringComparison As Integer) As JToken
        ' Arrays and plain values come back unchanged. Only this object's own properties are
        ' reordered, never nested objects.
        If Not TypeOf token Is JObject Then Return token
        Dim obj = CType(token, JObject)
        Dim matchedSet As New Dictionary(Of String, Integer)
        ' Listed keys match property names by exact case, whatever stringComparison says.
        For i = 0 To orderList.Count - 1 : matchedSet(orderList(i)) = i : Next

        '分离未匹配属性
        Dim unmatched As New List(Of JProperty)
        For Each prop In obj.Properties()
            If Not matchedSet.ContainsKey(prop.Name) Then unmatched.Add(prop)
        Next

        If unmatched.Count = 0 Then Return token

        ' 按字母表排序未匹配项
        Dim comparer As IComparer(Of String) = CreateStringComparer(stringComparison)
        If ascending Then
            unmatched = unmatched.OrderBy(Function(p) p.Name, comparer).ToList()
        Else
            unmatched = unmatched.OrderByDescending(Function(p) p.Name, comparer).ToList()
        End If

        ' 重建对象：匹配项在前，未匹配项在后
        Dim newObj As New JObject
        For Each key In orderList
            Dim val As JToken = Nothing
            ' Listed keys the object lacks are skipped.
            If obj.TryGetValue(key, val) Then newObj.Add(key, val)
        Next
        For Each prop In unmatched
            newObj.Add(prop)
        Next

        Return newObj
    End Function

    ''' <summary>
    ''' Codes 0 to 3 select the comparer; any other value falls back to Ordinal.
    ''' </summary>
    Private Function CreateStringComparer(stringComparison As Integer) As IComparer(Of String)
        Select Case stringComparison
            Case 0 : Return StringComparer.Ordinal
            Case 1 : Return StringComparer.OrdinalIgnoreCase
            Case 2 : Return StringComparer.CurrentCulture
            Case 3 : Return StringComparer.CurrentCultureIgnoreCase
            Case Else : Return StringComparer.Ordinal
        End Select
    End Function

    Private Function StringStartsWithWithComparison(str1 As String, str2 As String, comparisonType As Integer) As Boolean
        Select Case comparisonType
            Case 0 : Return str1.StartsWith(str2, StringComparison.Ordinal)
            Case 1 : Return str1.StartsWith(str2, StringComparison.OrdinalIgnoreCase)
            Case 2 : Return str1.StartsWith(str2, StringComparison.CurrentCulture)
            Case 3 : Return str1.StartsWith(str2, StringComparison.CurrentCultureIgnoreCase)
            Case Else : Return str1.StartsWith(str2, StringComparison.Ordinal)
        End Select
    End Function


#End Region

#Region "缓存"
    Public Sub SetCache(CacheData As Object, Optional slot As String = "A", Optional tag As String = "") Implements IJsonCOM.SetCache
        ' A Nothing payload is stored as an empty string, so the slot still reports True from
        ' HasCache.
        If CacheData Is Nothing Then CacheData = ""
        ' The slot name is trimmed and upper-cased, so " b" selects slot B. Any other name throws
        ' and leaves every slot unchanged.
        Select Case slot.Trim().ToUpper()
            Case "A"
                _cacheA_Json = CacheData
                _cacheA_Tag = tag
            Case "B"
                _cacheB_Json = CacheData
                _cacheB_Tag = tag
            Case "C"
                _cacheC_Json = CacheData
                _cacheC_Tag = tag
            Case Else
                Throw New ArgumentException("槽位参数必须是 'A' 或 'B' 或 'C'")
        End Select
    End Sub

    Public Function GetCache(Optional slot As String = "A") As Object Implements IJsonCOM.GetCache
        Select Case slot.Trim().ToUpper()
            Case "A" : Return _cacheA_Json
            Case "B" : Return _cacheB_Json
            Case "C" : Return _cacheC_Json
            ' Unlike SetCache, an unknown slot name does not throw here; it returns an empty
            ' string.
            Case Else : Return ""
        End Select
    End Function

    Public Function GetCacheTag(slot As String) As String Implements IJsonCOM.GetCacheTag
        Select Case slot.Trim().ToUpper()
            Case "A" : Return _cacheA_Tag
            Case "B" : Return _cacheB_Tag
            Case "C" : Return _cacheC_Tag
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' An empty slot name, or any name other than A, B or C, clears all three slots.
    ''' </summary>
    Public Sub ClearCache(Optional slot As String = "") Implements IJsonCOM.ClearCache
        Select Case slot.Trim().ToUpper()
            Case "A"
                _cacheA_Json = ""
                _cacheA_Tag = ""
            Case "B"
                _cacheB_Json = ""
                _cacheB_Tag = ""
            Case "C"
                _cacheC_Json = ""
                _cacheC_Tag = ""
            Case Else
                _cacheA_Json = ""
                _cacheB_Json = ""
                _cacheA_Tag = ""
                _cacheB_Tag = ""
                _cacheC_Json = ""
                _cacheC_Tag = ""
        End Select
    End Sub

    <ComVisible(True)>
    Public Function HasCache(slot As String) As Boolean Implements IJsonCOM.HasCache
        Dim cached As Object = GetCache(slot)
        ' Only Nothing counts as absent. An empty string, as left by ClearCache or by storing
        ' Nothing, counts as present.
        Return cached IsNot Nothing
    End Function
#End Region


#Region "JToken 路径比较类"
    Private Class JsonPathComparer
        Implements IComparer(Of JToken)

        Private ReadOnly _path As String
        Private ReadOnly _comparison As Integer

        Public Sub New(path As String, stringComparison As Integer)
            ' An empty path selects the token itself.
            _path = If(String.IsNullOrEmpty(path), "$", path)
            _comparison = stringComparison
        End Sub

        Public Function Compare(x As JToken, y As JToken) As Integer _
            Implements IComparer(Of JToken).Compare

            Dim xValue As JToken = x.SelectToken(_path)
            Dim yValue As JToken = y.SelectToken(_path)

            If xValue Is Nothing AndAlso yValue Is Nothing Then Return 0
            ' A token without a value at the path sorts before one that has it.
            If xValue Is Nothing Then Return -1
            If yValue Is Nothing Then Return 1

            Return CompareTokens(xValue, yValue, _comparison)
        End Function

        Private Function CompareTokens(x As JToken, y As JToken, comparisonType As Integer) As Integer
            ' Values of different types are ordered by type name, ignoring case. Integer and Float
            ' count as different types here.
            If x.Type <> y.Type Then
                Return String.Compare(x.Type.ToString(), y.Type.ToString(), StringComparison.OrdinalIgnoreCase)
            End If

            Select Case x.Type
                Case JTokenType.String
                    Dim xStr = x.ToString()
                    Dim yStr = y.ToString()
                    Select Case comparisonType
                        Case 0 : Return String.CompareOrdinal(xStr, yStr)
                        Case 1 : Return String.Compare(xStr, yStr, StringComparison.OrdinalIgnoreCase)
                        Case 2 : Return String.Compare(xStr, yStr, StringComparison.CurrentCulture)
                        Case 3 : Return String.Compare(xStr, yStr, StringComparison.CurrentCultureIgnoreCase)
                        Case Else : Return String.CompareOrdinal(xStr, yStr)
                    End Select

                Case JTokenType.Integer, JTokenType.Float
                    ' Numbers are widened to Double, so integers above 2^53 can compare equal,
                    ' e.g. 9007199254740993 and 9007199254740992.
                    Dim dx = x.ToObject(Of Double)()
                    Dim dy = y.ToObject(Of Double)()
                    Return dx.CompareTo(dy)

                Case JTokenType.Boolean
                    Dim bx = x.ToObject(Of Boolean)()
                    Dim by = y.ToObject(Of Boolean)()
                    ' False sorts before True.
                    Return bx.CompareTo(by)

                Case JTokenType.Date
                    Dim dx = x.ToObject(Of DateTime)()
                    Dim dy = y.ToObject(Of DateTime)()
                    Return dx.CompareTo(dy)

                Case JTokenType.Null, JTokenType.Undefined
                    ' Null and Undefined always compare equal to each other's kind.
                    Return 0

                Case Else
                    ' Objects, arrays and other types compare by their JSON text, ignoring case.
                    Return String.Compare(x.ToString(), y.ToString(), StringComparison.OrdinalIgnoreCase)
            End Select
        End Function
    End Class
#End Region
End Class
End Namespace
