Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Imports System.Runtime.InteropServices

Partial Public Class FieldMapping

    ' section 关键字映射（用于模糊匹配）
    ' 1=表头, 2=表体, 3=集装箱, 4=许可证, 5=税单, 6=申报要素
    ' 11=转关表头, 12=转关提运单, 13=转关集装箱, 14=转关商品, 15=转关集装箱商品关联
    ' 16=转关查询表单, 17=转关查询列表
    Private Shared _sectionKeywords As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
        {"1", FieldMapping.DataSection.Head},
        {"表头", FieldMapping.DataSection.Head},
        {"head", FieldMapping.DataSection.Head},
        {"表头信息", FieldMapping.DataSection.Head},
        {"主表", FieldMapping.DataSection.Head},
        {"dec_head_form", FieldMapping.DataSection.Head},
        {"2", FieldMapping.DataSection.Goods},
        {"表体", FieldMapping.DataSection.Goods},
        {"表体列表", FieldMapping.DataSection.Goods},
        {"body", FieldMapping.DataSection.Goods},
        {"declisttable", FieldMapping.DataSection.Goods},
        {"3", FieldMapping.DataSection.Container},
        {"集装箱", FieldMapping.DataSection.Container},
        {"集装箱信息", FieldMapping.DataSection.Container},
        {"container", FieldMapping.DataSection.Container},
        {"deccontainertable", FieldMapping.DataSection.Container},
        {"4", FieldMapping.DataSection.License},
        {"许可证", FieldMapping.DataSection.License},
        {"随附单证", FieldMapping.DataSection.License},
        {"随附单据", FieldMapping.DataSection.License},
        {"license", FieldMapping.DataSection.License},
        {"decdocrable", FieldMapping.DataSection.License},
        {"5", FieldMapping.DataSection.Tax},
        {"税单", FieldMapping.DataSection.Tax},
        {"税费", FieldMapping.DataSection.Tax},
        {"税单查看", FieldMapping.DataSection.Tax},
        {"tax", FieldMapping.DataSection.Tax},
        {"goodstable", FieldMapping.DataSection.Tax},
        {"6", FieldMapping.DataSection.Element},
        {"申报要素", FieldMapping.DataSection.Element},
        {"商品规范申报", FieldMapping.DataSection.Element},
        {"cus_dec_elem", FieldMapping.DataSection.Element},
        {"11", FieldMapping.DataSection.TrnHead},
        {"转关表头", FieldMapping.DataSection.TrnHead},
        {"转关单表头", FieldMapping.DataSection.TrnHead},
        {"trnhead", FieldMapping.DataSection.TrnHead},
        {"headform", FieldMapping.DataSection.TrnHead},
        {"12", FieldMapping.DataSection.TrnBill},
        {"转关提运单", FieldMapping.DataSection.TrnBill},
        {"提运单信息", FieldMapping.DataSection.TrnBill},
        {"trnbill", FieldMapping.DataSection.TrnBill},
        {"billlisttable", FieldMapping.DataSection.TrnBill},
        {"13", FieldMapping.DataSection.TrnContainer},
        {"转关集装箱", FieldMapping.DataSection.TrnContainer},
        {"转关集装箱信息", FieldMapping.DataSection.TrnContainer},
        {"trncontainer", FieldMapping.DataSection.TrnContainer},
        {"containertable", FieldMapping.DataSection.TrnContainer},
        {"14", FieldMapping.DataSection.TrnGoods},
        {"转关商品", FieldMapping.DataSection.TrnGoods},
        {"转关商品信息", FieldMapping.DataSection.TrnGoods},
        {"trngoods", FieldMapping.DataSection.TrnGoods},
        {"goodslisttable", FieldMapping.DataSection.TrnGoods},
        {"15", FieldMapping.DataSection.TrnContaGoods},
        {"转关集装箱商品关联", FieldMapping.DataSection.TrnContaGoods},
        {"contagoodstable", FieldMapping.DataSection.TrnContaGoods},
        {"trncontagoods", FieldMapping.DataSection.TrnContaGoods},
        {"16", FieldMapping.DataSection.TrnQueryForm},
        {"转关查询表单", FieldMapping.DataSection.TrnQueryForm},
        {"转关查询form", FieldMapping.DataSection.TrnQueryForm},
        {"trnqueryform", FieldMapping.DataSection.TrnQueryForm},
        {"query_form", FieldMapping.DataSection.TrnQueryForm},
        {"17", FieldMapping.DataSection.TrnQueryList},
        {"转关查询列表", FieldMapping.DataSection.TrnQueryList},
        {"转关查询table", FieldMapping.DataSection.TrnQueryList},
        {"trnquerylist", FieldMapping.DataSection.TrnQueryList},
        {"zgdquerytable", FieldMapping.DataSection.TrnQueryList}
    }

    ' direction 关键字映射（用于模糊匹配）
    Private Shared _directionKeywords As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase) From {
        {"0", FieldMapping.BusinessCategory.General},
        {"通用", FieldMapping.BusinessCategory.General},
        {"general", FieldMapping.BusinessCategory.General},
        {"不区分", FieldMapping.BusinessCategory.General},
        {"1", FieldMapping.BusinessCategory.Import},
        {"进口", FieldMapping.BusinessCategory.Import},
        {"导入", FieldMapping.BusinessCategory.Import},
        {"import", FieldMapping.BusinessCategory.Import},
        {"imp", FieldMapping.BusinessCategory.Import},
        {"2", FieldMapping.BusinessCategory.Export},
        {"出口", FieldMapping.BusinessCategory.Export},
        {"导出", FieldMapping.BusinessCategory.Export},
        {"export", FieldMapping.BusinessCategory.Export},
        {"exp", FieldMapping.BusinessCategory.Export}
    }

    ' ==========================================
    ' 分区反向缓存（字段ID → 中文名）
    ' ==========================================
    Private Shared _headFieldsReverse As DictionaryCOM.DictionaryCOM
    ''' <summary>
    ''' Only these four sections get cached reverse tables; the others scan their main dictionary on
    ''' every call.
    ''' </summary>
    Private Shared _goodsFieldsReverse As DictionaryCOM.DictionaryCOM
    ''' <summary>
    ''' Filled by EnsureReverseCache with field ID as the key and the main Chinese name as the
    ''' value; it is read only through LookupChineseName.
    ''' </summary>
    Private Shared _containerFieldsReverse As DictionaryCOM.DictionaryCOM
    ''' <summary>
    ''' Built in the same pass as the container table, from FieldsLicense, with the same ID-to-name
    ''' layout.
    ''' </summary>
    Private Shared _licenseFieldsReverse As DictionaryCOM.DictionaryCOM

    ''' <summary>
    ''' For the head section isImport picks the column; a null name reaches Dictionary.ContainsKey,
    ''' which throws ArgumentNullException.
    ''' </summary>
    <ComVisible(True)>
    Public Function GetFieldId(ByVal fieldName As String, ByVal section As FieldMapping.DataSection, Optional ByVal isImport As Boolean = True) As String Implements IFieldMapping.GetFieldId
        ' Nothing trims the name on this path, so a name with surrounding spaces misses both the
        ' main and the alias table and gives Nothing.
        Return LookupFieldId(fieldName, section, isImport)
    End Function

    ''' <summary>
    ''' Direction plays no part: the head reverse table holds import and export IDs alike.
    ''' </summary>
    <ComVisible(True)>
    Public Function GetChineseName(ByVal fieldId As String, ByVal section As FieldMapping.DataSection) As String Implements IFieldMapping.GetChineseName
        ' The first call from any section builds all four cached reverse tables at once, so that
        ' cost falls on whichever section is asked first.
        Return LookupChineseName(fieldId, section)
    End Function

    ''' <summary>
    ''' Names come in dictionary enumeration order and without aliases; sections with no main
    ''' dictionary, such as InvtHead, give an empty list.
    ''' </summary>
    <ComVisible(True)>
    Public Function GetAllChineseNames(ByVal section As FieldMapping.DataSection) As ListCOM.ListCOM Implements IFieldMapping.GetAllChineseNames
        ' A new list is built on each call and holds the keys themselves, not a live view of the
        ' dictionary.
        Dim result As New ListCOM.ListCOM()
        ' Head needs its own Case because GetMainDictionaryBySection returns Nothing for it; the
        ' other five declaration sections are listed here although the fallback would also reach
        ' them.
        Select Case section
            Case FieldMapping.DataSection.Head
                For Each k As String In FieldsHead.Keys
                    result.Add(k)
                Next
            Case FieldMapping.DataSection.Goods
                For Each k As String In FieldsGoods.Keys
                    result.Add(k)
                Next
            Case FieldMapping.DataSection.Container
                For Each k As String In FieldsContainer.Keys
                    result.Add(k)
                Next
            Case FieldMapping.DataSection.License
                For Each k As String In FieldsLicense.Keys
                    result.Add(k)
                Next
            Case FieldMapping.DataSection.Tax
                For Each k As String In FieldsTax.Keys
                    result.Add(k)
                Next
            Case FieldMapping.DataSection.Element
                For Each k As String In FieldsElement.Keys
                    result.Add(k)
                Next
            Case Else
                ' Trn sections arrive here through their main dictionary. All (the zero value),
                ' InvtHead, InvtBody and InvtQueryList get Nothing and leave the list empty.
                Dim dict As Dictionary(Of String, String) = GetMainDictionaryBySection(section)
                If dict IsNot Nothing Then
                    For Each k As String In dict.Keys
                        result.Add(k)
                    Next
                End If
        End Select
        Return result
    End Function

    ''' <summary>
    ''' On the head, one ID per field from the chosen column; other sections ignore isImport.
    ''' </summary>
    <ComVisible(True)>
    Public Function GetAllFieldIds(ByVal section As FieldMapping.DataSection, Optional ByVal isImport As Boolean = True) As ListCOM.ListCOM Implements IFieldMapping.GetAllFieldIds
        ' Keys and Values of a .NET Dictionary enumerate in matching order, so position i in this
        ' list and in GetAllChineseNames belongs to the same field for every section except Head.
        Dim result As New ListCOM.ListCOM()
        Select Case section
            Case FieldMapping.DataSection.Head
                ' Each name contributes exactly one ID from the chosen column. If that column is
                ' empty for a field, the empty value is still added, so the list keeps one entry
                ' per name.
                For Each v As (Import As String, Export As String) In FieldsHead.Values
                    result.Add(If(isImport, v.Import, v.Export))
                Next
            Case FieldMapping.DataSection.Goods
                For Each v As String In FieldsGoods.Values
                    result.Add(v)
                Next
            Case FieldMapping.DataSection.Container
                For Each v As String In FieldsContainer.Values
                    result.Add(v)
                Next
            Case FieldMapping.DataSection.License
                For Each v As String In FieldsLicense.Values
                    result.Add(v)
                Next
            Case FieldMapping.DataSection.Tax
                For Each v As String In FieldsTax.Values
                    result.Add(v)
                Next
            Case FieldMapping.DataSection.Element
                For Each v As String In FieldsElement.Values
                    result.Add(v)
                Next
            Case Else
                ' This is the same fallback as in GetAllChineseNames, so sections without a main
                ' dictionary give an empty list here as well.
                Dim dict As Dictionary(Of String, String) = GetMainDictionaryBySection(section)
                If dict IsNot Nothing Then
                    For Each v As String In dict.Values
                        result.Add(v)
                    Next
                End If
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Main names only; GetFieldMapWithAlias adds the aliases.
    ''' </summary>
    <ComVisible(True)>
    Public Function GetFieldMap(ByVal section As FieldMapping.DataSection, Optional ByVal isImport As Boolean = True) As DictionaryCOM.DictionaryCOM Implements IFieldMapping.GetFieldMap
        ' A new DictionaryCOM is built per call, so changes to the result do not reach the shared
        ' Fields tables.
        Dim result As New DictionaryCOM.DictionaryCOM()
        Select Case section
            Case FieldMapping.DataSection.Head
                ' The keys are the same for both directions; only the values switch between the
                ' Import and Export members of the tuple.
                For Each kv As KeyValuePair(Of String, (Import As String, Export As String)) In FieldsHead
                    result.Add(kv.Key, If(isImport, kv.Value.Import, kv.Value.Export), False)
                Next
            Case FieldMapping.DataSection.Goods
                For Each kv As KeyValuePair(Of String, String) In FieldsGoods
                    result.Add(kv.Key, kv.Value, False)
                Next
            Case FieldMapping.DataSection.Container
                For Each kv As KeyValuePair(Of String, String) In FieldsContainer
                    result.Add(kv.Key, kv.Value, False)
                Next
            Case FieldMapping.DataSection.License
                For Each kv As KeyValuePair(Of String, String) In FieldsLicense
                    result.Add(kv.Key, kv.Value, False)
                Next
            Case FieldMapping.DataSection.Tax
                For Each kv As KeyValuePair(Of String, String) In FieldsTax
                    result.Add(kv.Key, kv.Value, False)
                Next
            Case FieldMapping.DataSection.Element
                For Each kv As KeyValuePair(Of String, String) In FieldsElement
                    result.Add(kv.Key, kv.Value, False)
                Next
            ' For Trn sections this fills the map from their main dictionary. Sections with none
            ' return an empty map rather than Nothing.
            Case Else
                Dim dict As Dictionary(Of String, String) = GetMainDictionaryBySection(section)
                If dict IsNot Nothing Then
                    For Each kv As KeyValuePair(Of String, String) In dict
                        result.Add(kv.Key, kv.Value, False)
                    Next
                End If
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Built fresh on each call and direction-aware, unlike the cache behind GetChineseName.
    ''' </summary>
    <ComVisible(True)>
    Public Function GetFieldMapReverse(ByVal section As FieldMapping.DataSection, Optional ByVal isImport As Boolean = True) As DictionaryCOM.DictionaryCOM Implements IFieldMapping.GetFieldMapReverse
        Dim result As New DictionaryCOM.DictionaryCOM()
        Select Case section
            Case FieldMapping.DataSection.Head
                For Each kv As KeyValuePair(Of String, (Import As String, Export As String)) In FieldsHead
                    Dim fid As String = If(isImport, kv.Value.Import, kv.Value.Export)
                    ' When several names share an ID, the first in enumeration order is kept.
                    If Not result.ContainsKey(fid) Then result.Add(fid, kv.Key, False)
                Next
            ' The ContainsKey check gives the same first-wins rule as on the head. For example, if
            ' names A and B both map to "x" and A comes first, the map holds x→A.
            Case FieldMapping.DataSection.Goods
                For Each kv As KeyValuePair(Of String, String) In FieldsGoods
                    If Not result.ContainsKey(kv.Value) Then result.Add(kv.Value, kv.Key, False)
                Next
            Case FieldMapping.DataSection.Container
                For Each kv As KeyValuePair(Of String, String) In FieldsContainer
                    If Not result.ContainsKey(kv.Value) Then result.Add(kv.Value, kv.Key, False)
                Next
            Case FieldMapping.DataSection.License
                For Each kv As KeyValuePair(Of String, String) In FieldsLicense
                    If Not result.ContainsKey(kv.Value) Then result.Add(kv.Value, kv.Key, False)
                Next
            Case FieldMapping.DataSection.Tax
                For Each kv As KeyValuePair(Of String, String) In FieldsTax
                    If Not result.ContainsKey(kv.Value) Then result.Add(kv.Value, kv.Key, False)
                Next
            Case FieldMapping.DataSection.Element
                For Each kv As KeyValuePair(Of String, String) In FieldsElement
                    If Not result.ContainsKey(kv.Value) Then result.Add(kv.Value, kv.Key, False)
                Next
            Case Else
                ' For Trn sections, the map is again first-wins per ID. Sections with no main
                ' dictionary return an empty map.
                Dim dict As Dictionary(Of String, String) = GetMainDictionaryBySection(section)
                If dict IsNot Nothing Then
                    For Each kv As KeyValuePair(Of String, String) In dict
                        If Not result.ContainsKey(kv.Value) Then result.Add(kv.Value, kv.Key, False)
                    Next
                End If
        End Select
        Return result
    End Function

    ''' <summary>
    ''' isImport goes unused. Because the head reverse table holds both columns, the export-only ID
    ''' "cnsnTradeScc" is valid even when isImport is True.
    ''' </summary>
    <ComVisible(True)>
    Public Function IsValidFieldId(ByVal fieldId As String, ByVal section As FieldMapping.DataSection, Optional ByVal isImport As Boolean = True) As Boolean Implements IFieldMapping.IsValidFieldId
        ' Matching follows GetChineseName. Tax, Element and Trn sections compare IDs without
        ' regard to case, while head, goods, container and license go through the cached
        ' DictionaryCOM tables. An ID with surrounding spaces is not trimmed.
        Return GetChineseName(fieldId, section) IsNot Nothing
    End Function

    ''' <summary>
    ''' Counts main names only; aliases never add to the total. Each Head name counts once even
    ''' though it carries two IDs.
    ''' </summary>
    <ComVisible(True)>
    Public Function GetFieldCount(ByVal section As FieldMapping.DataSection) As Integer Implements IFieldMapping.GetFieldCount
        Select Case section
            Case FieldMapping.DataSection.Head : Return FieldsHead.Count
            Case FieldMapping.DataSection.Goods : Return FieldsGoods.Count
            Case FieldMapping.DataSection.Container : Return FieldsContainer.Count
            Case FieldMapping.DataSection.License : Return FieldsLicense.Count
            Case FieldMapping.DataSection.Tax : Return FieldsTax.Count
            Case FieldMapping.DataSection.Element : Return FieldsElement.Count
            ' Trn sections count their main dictionary; inventory sections return 0.
            Case Else
                Dim dict As Dictionary(Of String, String) = GetMainDictionaryBySection(section)
                If dict IsNot Nothing Then Return dict.Count Else Return 0
        End Select
    End Function

    ''' <summary>
    ''' Built once, on the first reverse lookup, from the main dictionaries only; aliases, including
    ''' any added later through AddAlias, never enter it.
    ''' </summary>
    Private Shared Sub EnsureReverseCache()
        ' Only the head table is tested, so all four tables must be assigned together as below.
        If _headFieldsReverse IsNot Nothing Then Return

        ' All four tables are created before any is filled, so the single Nothing test above
        ' stands for the whole cache.
        _headFieldsReverse = New DictionaryCOM.DictionaryCOM()
        _goodsFieldsReverse = New DictionaryCOM.DictionaryCOM()
        _containerFieldsReverse = New DictionaryCOM.DictionaryCOM()
        _licenseFieldsReverse = New DictionaryCOM.DictionaryCOM()

        ' Both columns of FieldsHead go into one table, so a reverse head lookup finds the name
        ' for an import or an export ID.
        For Each kv As KeyValuePair(Of String, (Import As String, Export As String)) In FieldsHead
            ' Item1 and Item2 are the Import and Export members of the tuple. Empty ones are
            ' skipped so that no empty-string key is registered.
            If Not String.IsNullOrEmpty(kv.Value.Item1) Then _headFieldsReverse.Add(kv.Value.Item1, kv.Key, False)
            If Not String.IsNullOrEmpty(kv.Value.Item2) Then _headFieldsReverse.Add(kv.Value.Item2, kv.Key, False)
        Next
        ' Unlike the head loop, these values go in without an emptiness check.
        For Each kv As KeyValuePair(Of String, String) In FieldsGoods
            _goodsFieldsReverse.Add(kv.Value, kv.Key, False)
        Next
        For Each kv As KeyValuePair(Of String, String) In FieldsContainer
            _containerFieldsReverse.Add(kv.Value, kv.Key, False)
        Next
        For Each kv As KeyValuePair(Of String, String) In FieldsLicense
            _licenseFieldsReverse.Add(kv.Value, kv.Key, False)
        Next
    End Sub

    ' ==========================================
    ' 中文名（含别名）→ 字段ID
    ' ==========================================
    Private Function LookupFieldId(ByVal chineseName As String, ByVal sec As FieldMapping.DataSection, ByVal isImport As Boolean) As String
        ' Main names are matched first and case-sensitively, since the Fields dictionaries use the
        ' default comparer; aliases follow and ignore case.
        Select Case sec
            Case FieldMapping.DataSection.Head
                If FieldsHead.ContainsKey(chineseName) Then
                    Dim ids As (Import As String, Export As String) = FieldsHead(chineseName)
                    ' Nothing here checks whether the chosen column is empty, so an empty ID comes
                    ' back as it is rather than as Nothing.
                    Return If(isImport, ids.Import, ids.Export)
                End If
                ' An alias resolves in one step and only when its target is a name in the main
                ' dictionary; a preset alias whose target is not a key of FieldsHead yields
                ' Nothing.
                If _aliasHead.ContainsKey(chineseName) Then
                    Dim realName As String = _aliasHead(chineseName)
                    ' Example: "报关单号" is a preset alias of "海关编号". If FieldsHead holds "海关编号",
                    ' that entry's import or export ID comes back; otherwise the case ends and the
                    ' function returns Nothing.
                    If FieldsHead.ContainsKey(realName) Then
                        Dim ids As (Import As String, Export As String) = FieldsHead(realName)
                        Return If(isImport, ids.Import, ids.Export)
                    End If
                End If
            ' Example: "hs编码" misses FieldsGoods, which compares with case. It then hits
            ' _aliasGoods without regard to case, resolves to "商品编号", and returns that entry's ID
            ' if FieldsGoods holds it.
            Case FieldMapping.DataSection.Goods
                If FieldsGoods.ContainsKey(chineseName) Then Return FieldsGoods(chineseName)
                If _aliasGoods.ContainsKey(chineseName) Then
                    Dim realName As String = _aliasGoods(chineseName)
                    If FieldsGoods.ContainsKey(realName) Then Return FieldsGoods(realName)
                End If
            Case FieldMapping.DataSection.Container
                If FieldsContainer.ContainsKey(chineseName) Then Return FieldsContainer(chineseName)
                If _aliasContainer.ContainsKey(chineseName) Then
                    Dim realName As String = _aliasContainer(chineseName)
                    If FieldsContainer.ContainsKey(realName) Then Return FieldsContainer(realName)
                End If
            Case FieldMapping.DataSection.License
                If FieldsLicense.ContainsKey(chineseName) Then Return FieldsLicense(chineseName)
                If _aliasLicense.ContainsKey(chineseName) Then
                    Dim realName As String = _aliasLicense(chineseName)
                    If FieldsLicense.ContainsKey(realName) Then Return FieldsLicense(realName)
                End If
            Case FieldMapping.DataSection.Tax
                If FieldsTax.ContainsKey(chineseName) Then Return FieldsTax(chineseName)
                If _aliasTax.ContainsKey(chineseName) Then
                    Dim realName As String = _aliasTax(chineseName)
                    If FieldsTax.ContainsKey(realName) Then Return FieldsTax(realName)
                End If
            Case FieldMapping.DataSection.Element
                If FieldsElement.ContainsKey(chineseName) Then Return FieldsElement(chineseName)
                If _aliasElement.ContainsKey(chineseName) Then
                    Dim realName As String = _aliasElement(chineseName)
                    If FieldsElement.ContainsKey(realName) Then Return FieldsElement(realName)
                End If
            ' Trn sections follow the same two steps; InvtHead, InvtBody and InvtQueryList have
            ' neither table and give Nothing.
            Case Else
                ' GetAliasDictionaryBySection covers exactly the same Trn sections as
                ' GetMainDictionaryBySection here, so both are Nothing together for All and the
                ' Invt sections.
                Dim mainDict As Dictionary(Of String, String) = GetMainDictionaryBySection(sec)
                Dim aliasDict As Dictionary(Of String, String) = GetAliasDictionaryBySection(sec)
                ' The alias table is used only when a main table exists, because an alias resolves
                ' to a main name that must then be looked up in it.
                If mainDict IsNot Nothing Then
                    If mainDict.ContainsKey(chineseName) Then Return mainDict(chineseName)
                    If aliasDict IsNot Nothing AndAlso aliasDict.ContainsKey(chineseName) Then
                        Dim realName As String = aliasDict(chineseName)
                        If mainDict.ContainsKey(realName) Then Return mainDict(realName)
                    End If
                End If
        End Select
        ' Every miss ends here: an unknown name, an alias whose target is not a main name, or a
        ' section with no tables.
        Return Nothing
    End Function

    ' ==========================================
    ' 字段ID → 中文名
    ' ==========================================
    Private Function LookupChineseName(ByVal fieldId As String, ByVal sec As FieldMapping.DataSection) As String
        ' Input is not trimmed here; ConvertSingle trims before calling.
        EnsureReverseCache()
        Select Case sec
            Case FieldMapping.DataSection.Head
                ' CStr turns the value stored in the DictionaryCOM back into a String.
                If _headFieldsReverse.ContainsKey(fieldId) Then Return CStr(_headFieldsReverse(fieldId))
            Case FieldMapping.DataSection.Goods
                If _goodsFieldsReverse.ContainsKey(fieldId) Then Return CStr(_goodsFieldsReverse(fieldId))
            Case FieldMapping.DataSection.Container
                If _containerFieldsReverse.ContainsKey(fieldId) Then Return CStr(_containerFieldsReverse(fieldId))
            Case FieldMapping.DataSection.License
                If _licenseFieldsReverse.ContainsKey(fieldId) Then Return CStr(_licenseFieldsReverse(fieldId))
            ' These scan without regard to case and return the first name whose ID matches.
            Case FieldMapping.DataSection.Tax, FieldMapping.DataSection.Element
                ' GetMainDictionaryBySection always returns a table for Tax and Element, so this
                ' Nothing test never fails in this branch.
                Dim dict As Dictionary(Of String, String) = GetMainDictionaryBySection(sec)
                If dict IsNot Nothing Then
                    For Each kv As KeyValuePair(Of String, String) In dict
                        ' Unlike the cached sections, the scan here returns on the first match in
                        ' enumeration order; a later name with the same ID is never returned.
                        If String.Equals(kv.Value, fieldId, StringComparison.OrdinalIgnoreCase) Then Return kv.Key
                    Next
                End If
            ' Also serves TrnQueryList, whose IDs include "1" and "11"; they are matched like any
            ' other ID.
            Case Else
                ' All and the Invt sections get Nothing here and fall through to the final Return
                ' Nothing.
                Dim dict As Dictionary(Of String, String) = GetMainDictionaryBySection(sec)
                If dict IsNot Nothing Then
                    For Each kv As KeyValuePair(Of String, String) In dict
                        If String.Equals(kv.Value, fieldId, StringComparison.OrdinalIgnoreCase) Then Return kv.Key
                    Next
                End If
        End Select
        Return Nothing
    End Function

    ' ==========================================
    ' 字段查询统一入口：按 op_ 分发到各查询方法
    '   id / name / allnames / allids / map / rmap / valid / count / paramtype / aliasmap / mapwithalias
    '   op_ 无法识别或出错时返回 ""
    ' ==========================================
    Public Function FieldOp(
                ByVal section As Object,
                ByVal op_ As String,
                Optional ByVal query As String = "",
                Optional ByVal isImport As Boolean = True,
                Optional ByVal includeAlias As Boolean = False) As Object Implements IFieldMapping.FieldOp

        ' Any exception, such as a CInt overflow while resolving the section, gives "" instead of
        ' an error.
        Try
            ' section is an Object so that callers can pass a number, text or the enum.
            ' ResolveSection converts it, and if that conversion throws, control goes to the
            ' Catch.
            Dim secEnum As FieldMapping.DataSection = ResolveSection(section)
            ' Normalizing first lets the Select below test only the canonical English op names.
            Dim operation As String = NormalizeFieldQueryOp(op_)

            ' An op that NormalizeFieldQueryOp does not know also gives "".
            If String.IsNullOrEmpty(operation) Then Return ""

            ' Return types differ by op: String or Nothing for id and name, ListCOM for the lists,
            ' DictionaryCOM for the maps, Boolean for valid, Integer for count, and Integer or
            ' Nothing for paramtype.
            Select Case operation
                Case "id"
                    ' A missing name gives Nothing, not "", so callers must handle both.
                    Return GetFieldId(query, secEnum, isImport)

                ' query is passed untrimmed, so an ID with surrounding spaces gives Nothing.
                Case "name"
                    Return GetChineseName(query, secEnum)

                Case "allnames"
                    Return GetAllChineseNames(secEnum)

                Case "allids"
                    Return GetAllFieldIds(secEnum, isImport)

                ' includeAlias has an effect only here; every other op ignores it.
                Case "map"
                    If includeAlias Then
                        Return GetFieldMapWithAlias(secEnum, isImport)
                    Else
                        Return GetFieldMap(secEnum, isImport)
                    End If

                ' Unlike "name", this map keeps only the chosen direction's IDs for Head and is
                ' rebuilt on each call.
                Case "rmap"
                    Return GetFieldMapReverse(secEnum, isImport)

                Case "valid"
                    Return IsValidFieldId(query, secEnum, isImport)

                Case "count"
                    Return GetFieldCount(secEnum)

                ' query is handed to GetParamType as it is, and secEnum comes from the same
                ' resolution as for the other ops.
                Case "paramtype"
                    Return GetParamType(secEnum, query)

                Case "aliasmap"
                    Return GetAliasMap(secEnum)

                ' Always includes aliases, whatever includeAlias says.
                Case "mapwithalias"   ' 含别名的字段映射（同 map + includeAlias）
                    Return GetFieldMapWithAlias(secEnum, isImport)

                ' Every non-empty result of NormalizeFieldQueryOp has a Case above. This branch
                ' comes into play only if that function gains a name that has no Case here.
                Case Else
                    Return ""
            End Select

        Catch ex As Exception
            ' The exception is discarded, so a thrown error and an unknown op look the same to the
            ' caller.
            Return ""
        End Try
    End Function

    Private Function NormalizeFieldQueryOp(ByVal op_ As String) As String
        ' Both Nothing and "" give "", which FieldOp treats as an unknown op.
        If String.IsNullOrEmpty(op_) Then Return ""

        ' ToLowerInvariant makes the English names case-insensitive, so "GetID" becomes "id";
        ' Chinese names must match exactly after trimming.
        Select Case op_.Trim().ToLowerInvariant()
            ' In a VB Select only the first matching Case runs, so a synonym must be listed under
            ' one op only or the later listing is never reached.
            Case "id", "字段id", "取id", "getid"
                Return "id"
            Case "name", "中文名", "取名称", "getname"
                Return "name"
            Case "allnames", "所有中文名", "名称列表"
                Return "allnames"
            Case "allids", "所有id", "id列表"
                Return "allids"
            Case "map", "映射", "字典"
                Return "map"
            Case "rmap", "反向映射", "反向字典"
                Return "rmap"
            Case "valid", "校验", "是否存在", "isvalid"
                Return "valid"
            Case "count", "数量", "计数"
                Return "count"
            Case "paramtype", "参数类型", "参数种类"
                Return "paramtype"
            Case "aliasmap", "别名映射", "别名表"
                Return "aliasmap"
            Case "mapwithalias", "含别名映射"
                Return "mapwithalias"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Maps each name to itself; a repeated name is added once, at its first position.
    ''' </summary>
    Private Shared Function InvtDictFromArray(ByVal arr As String()) As DictionaryCOM.DictionaryCOM
        Dim dict As New DictionaryCOM.DictionaryCOM()
        ' arr must not be Nothing, because For Each over Nothing throws. For example,
        ' {"a","b","a"} gives a→a and b→b.
        For Each f In arr
            If Not dict.ContainsKey(f) Then dict.Add(f, f, False)
        Next
        Return dict
    End Function

End Class
