' Reorders a JSON object's properties and keeps three named cache slots. Keys named in a caller's
' order list come first, in that list's order, and the remaining keys follow, sorted by name under
' a comparison mode chosen by integer code 0 to 3. Each cache slot, A, B or C, pairs a stored
' payload with a tag. SetCache writes a slot, GetCache and GetCacheTag read it, ClearCache resets
' one slot or all of them, and HasCache builds on GetCache. Slot names are trimmed and
' upper-cased, so " b" addresses slot B.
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
        ' Arrays and plain values come back unchanged; only objects are reordered.
        If Not TypeOf token Is JObject Then Return token
        Dim obj = CType(token, JObject)
        Dim matchedSet As New Dictionary(Of String, Integer)
        ' Maps each order key to its index, but only membership is used, so a repeated key here
        ' has no effect on which properties count as unmatched.
        For i = 0 To orderList.Count - 1 : matchedSet(orderList(i)) = i : Next

        '分离未匹配属性
        Dim unmatched As New List(Of JProperty)
        For Each prop In obj.Properties()
            If Not matchedSet.ContainsKey(prop.Name) Then unmatched.Add(prop)
        Next

        ' With every property matched, the original token is returned as is rather than a rebuilt
        ' object.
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
        ' Order keys missing from obj are skipped. For example, orderList {"b","a"} on {a, c, b,
        ' x} sorted ascending gives b, a, c, x. A key listed twice makes the second JObject.Add
        ' throw because the name already exists.
        For Each key In orderList
            Dim val As JToken = Nothing
            If obj.TryGetValue(key, val) Then newObj.Add(key, val)
        Next
        For Each prop In unmatched
            newObj.Add(prop)
        Next

        Return newObj
    End Function

    ''' <summary>
    ''' Any code outside 0 to 3 falls back to ordinal, the same as 0.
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

    ''' <summary>
    ''' Uses the same code-to-mode mapping as CreateStringComparer, with unknown codes treated as
    ''' ordinal.
    ''' </summary>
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
        ' A Nothing payload is stored as an empty string, so HasCache reports the slot as empty.
        If CacheData Is Nothing Then CacheData = ""
        ' An unknown slot name throws here, whereas GetCache and GetCacheTag return an empty
        ' string for one.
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
    ''' The default empty name, like any unrecognised name, falls to Case Else and clears all three
    ''' slots together with their tags.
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
        ' Nothing and an empty string, as left by ClearCache, by storing Nothing or by an unknown
        ' slot name, count as absent.
        Return cached IsNot Nothing AndAlso Not (TypeOf cached Is String AndAlso CStr(cached) = "")
    End Function
#End Region

End Class
End Namespace
