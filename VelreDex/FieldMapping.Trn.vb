Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM

Partial Public Class FieldMapping

    ' ==========================================
    ' 转关模块辅助函数（支持 DataSection.TrnHead ~ TrnQueryList）
    ' ==========================================

    Public Function GetTrnFieldMap(ByVal section As FieldMapping.DataSection) As DictionaryCOM.DictionaryCOM Implements IFieldMapping.GetTrnFieldMap
        ' These Trn helpers read only the main dictionaries, never aliases; a section outside
        ' 11–17 gives an empty or negative result.
        Dim result As New DictionaryCOM.DictionaryCOM()
        ' GetTrnDictionaryBySection returns Nothing for every section outside TrnHead to
        ' TrnQueryList, Head and Goods included, so those get an empty map instead of an error.
        Dim dict As Dictionary(Of String, String) = GetTrnDictionaryBySection(section)
        If dict Is Nothing Then Return result
        For Each kvp As KeyValuePair(Of String, String) In dict
            ' QueryList 里 value 可能为 "1"、"11" 等纯数字，直接透传，不做替换
            result.Add(kvp.Key, kvp.Value, False)
        Next
        Return result
    End Function

    Public Function GetTrnFieldMapReverse(ByVal section As FieldMapping.DataSection) As DictionaryCOM.DictionaryCOM Implements IFieldMapping.GetTrnFieldMapReverse
        Dim result As New DictionaryCOM.DictionaryCOM()
        Dim dict As Dictionary(Of String, String) = GetTrnDictionaryBySection(section)
        If dict Is Nothing Then Return result
        ' Example: if two names map to "1" in the query list, the map holds "1" against the name
        ' enumerated first.
        For Each kvp As KeyValuePair(Of String, String) In dict
            ' When several names share an ID, the first one wins.
            If Not result.ContainsKey(kvp.Value) Then
                result.Add(kvp.Value, kvp.Key, False)
            End If
        Next
        Return result
    End Function

    Public Function GetTrnFieldId(ByVal fieldName As String, ByVal section As FieldMapping.DataSection) As String Implements IFieldMapping.GetTrnFieldId
        ' Unlike LookupFieldId, a Nothing or empty name returns Nothing here instead of throwing
        ' on ContainsKey.
        If String.IsNullOrEmpty(fieldName) Then Return Nothing
        Dim dict As Dictionary(Of String, String) = GetTrnDictionaryBySection(section)
        If dict Is Nothing Then Return Nothing
        ' Exact match first; the scan below then accepts other casing and returns the first hit.
        If dict.ContainsKey(fieldName) Then Return dict(fieldName)
        ' 大小写不敏感
        For Each kvp As KeyValuePair(Of String, String) In dict
            ' This scan is reached only after the exact lookup misses. If two keys differ only by
            ' case, the one enumerated first is returned.
            If String.Equals(kvp.Key, fieldName, StringComparison.OrdinalIgnoreCase) Then
                Return kvp.Value
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' No trimming and no aliases; the first name whose ID matches without regard to case is
    ''' returned.
    ''' </summary>
    Public Function GetTrnChineseName(ByVal fieldId As String, ByVal section As FieldMapping.DataSection) As String Implements IFieldMapping.GetTrnChineseName
        ' A Nothing or empty ID returns Nothing before the dictionary is looked up.
        If String.IsNullOrEmpty(fieldId) Then Return Nothing
        Dim dict As Dictionary(Of String, String) = GetTrnDictionaryBySection(section)
        If dict Is Nothing Then Return Nothing
        ' This is a linear scan over the section's fields on every call, with no reverse cache as
        ' the declaration sections have.
        For Each kvp As KeyValuePair(Of String, String) In dict
            If String.Equals(kvp.Value, fieldId, StringComparison.OrdinalIgnoreCase) Then
                Return kvp.Key
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Keys and Values enumerate in matching order, so index i here and in GetAllTrnFieldIds
    ''' belongs to the same field.
    ''' </summary>
    Public Function GetAllTrnChineseNames(ByVal section As FieldMapping.DataSection) As ListCOM.ListCOM Implements IFieldMapping.GetAllTrnChineseNames
        Dim list As New ListCOM.ListCOM()
        Dim dict As Dictionary(Of String, String) = GetTrnDictionaryBySection(section)
        If dict Is Nothing Then Return list
        For Each kvp As KeyValuePair(Of String, String) In dict
            list.Add(kvp.Key)
        Next
        Return list
    End Function

    Public Function GetAllTrnFieldIds(ByVal section As FieldMapping.DataSection) As ListCOM.ListCOM Implements IFieldMapping.GetAllTrnFieldIds
        Dim list As New ListCOM.ListCOM()
        Dim dict As Dictionary(Of String, String) = GetTrnDictionaryBySection(section)
        If dict Is Nothing Then Return list
        ' An ID shared by several names appears once per name, so this list can hold repeats that
        ' GetTrnFieldMapReverse collapses.
        For Each kvp As KeyValuePair(Of String, String) In dict
            ' QueryList 里 value 可能为 "1"、"11" 等纯数字，透传即可
            list.Add(kvp.Value)
        Next
        Return list
    End Function

    ''' <summary>
    ''' Gives 0 both for sections outside 11–17 and for an empty table.
    ''' </summary>
    Public Function GetTrnFieldCount(ByVal section As FieldMapping.DataSection) As Integer Implements IFieldMapping.GetTrnFieldCount
        Dim dict As Dictionary(Of String, String) = GetTrnDictionaryBySection(section)
        If dict Is Nothing Then Return 0
        Return dict.Count
    End Function

    ''' <summary>
    ''' Matches without regard to case, like the fallback scan in GetTrnFieldId.
    ''' </summary>
    Public Function IsValidTrnFieldId(ByVal fieldId As String, ByVal section As FieldMapping.DataSection) As Boolean Implements IFieldMapping.IsValidTrnFieldId
        ' A Nothing or empty ID is never valid, whatever the section.
        If String.IsNullOrEmpty(fieldId) Then Return False
        Dim dict As Dictionary(Of String, String) = GetTrnDictionaryBySection(section)
        If dict Is Nothing Then Return False
        ' The scan returns on the first case-insensitive match, so an ID held under several names
        ' still gives just True.
        For Each kvp As KeyValuePair(Of String, String) In dict
            If String.Equals(kvp.Value, fieldId, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ' ==========================================
    ' 根据 DataSection 获取转关模块主字典
    ' ==========================================
    Private Function GetTrnDictionaryBySection(ByVal sec As FieldMapping.DataSection) As Dictionary(Of String, String)
        ' Unlike GetMainDictionaryBySection, this switch leaves out sections 1–6, which keeps
        ' every Trn helper to the transit tables.
        Select Case sec
            Case FieldMapping.DataSection.TrnHead : Return FieldsTrnHead
            Case FieldMapping.DataSection.TrnBill : Return FieldsTrnBill
            Case FieldMapping.DataSection.TrnContainer : Return FieldsTrnContainer
            Case FieldMapping.DataSection.TrnGoods : Return FieldsTrnGoods
            Case FieldMapping.DataSection.TrnContaGoods : Return FieldsTrnContaGoods
            Case FieldMapping.DataSection.TrnQueryForm : Return FieldsTrnQueryForm
            Case FieldMapping.DataSection.TrnQueryList : Return FieldsTrnQueryList
            Case Else : Return Nothing
        End Select
    End Function

End Class
