' Translates form field labels between Chinese names (with aliases) and field IDs for a chosen
' section and trade direction. It works either item by item or across every key of a JSON
' document. Convert and ConvertJson first turn loose section and direction arguments into enums
' through ResolveSection and ResolveDirection. They then hand each label to ConvertSingle or
' ConvertJsonToken, which try LookupFieldId before LookupChineseName. AddAlias writes into the
' Shared per-section alias tables, so an alias it adds is seen afterwards by GetAliasMap,
' GetFieldMapWithAlias and the parameter-type queries on any instance.
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Runtime.InteropServices

Partial Public Class FieldMapping

    ''' <summary>
    ''' 中文名 ↔ 字段ID 转换器（含别名）
    '''
    ''' args: 字段标识（字符串/数组/ListCOM/JSON字符串）
    '''   - 以 { 或 [ 开头的字符串 → 按JSON处理（等效 ConvertJson）
    '''   - 字符串 → 按 , ， | 、 分割处理
    '''   - 仅一个结果且 args 不是数组/ListCOM → 返回字符串，否则返回字符串数组
    ''' section: 表头/表体/集装箱/许可证/税单/申报要素/转关…（默认"表头"）
    ''' direction: 通用/进口/出口（默认"进口"）
    ''' notFoundMode:
    '''   0 = 按 returnOriginalIfNotFound 决定（True → 2，False → 1）
    '''   1 = 未找到的字段返回空字符串
    '''   2 = 未找到的字段保留原始名称/id
    '''   3 = 返回本 section 所有中文名
    '''   4 = 返回本 section 所有字段ID
    '''
    ''' 用法:
    '''   FieldMapping.Convert("海关编号", "表头", "进口")   → "entryId"
    '''   FieldMapping.Convert("entryId", "表头")           → "海关编号"
    ''' </summary>
    Public Function Convert(
            Optional ByVal args As Object = Nothing,
            Optional ByVal section As Object = "表头",
            Optional ByVal direction As Object = "进口",
            Optional ByVal notFoundMode As Integer = 0,
            Optional ByVal returnOriginalIfNotFound As Boolean = False) As Object Implements IFieldMapping.Convert

        ' Exceptions from section resolution, input normalisation or lookup all land in the Catch
        ' below, so a COM caller gets a fallback value instead of an error.
        Try
            Dim secEnum As FieldMapping.DataSection = ResolveSection(section)
            Dim dirEnum As FieldMapping.BusinessCategory = ResolveDirection(direction)
            ' Only Import sets isImport True, so General is handled exactly like Export by every
            ' isImport-driven lookup here.
            Dim isImport As Boolean = (dirEnum = FieldMapping.BusinessCategory.Import)

            Dim mode As Integer = notFoundMode
            ' Mode 0 defers to the Boolean: returnOriginalIfNotFound True gives mode 2 (keep
            ' unmatched labels), False gives mode 1 (blank them). An explicit mode ignores the
            ' flag here, though the Catch still reads it.
            If mode = 0 Then mode = If(returnOriginalIfNotFound, 2, 1)

            ' Modes 3 and 4 list the whole section and never look at args. Any other value above 2
            ' falls through and blanks unmatched items like mode 1, because only mode 2 keeps
            ' originals.
            If mode = 3 OrElse mode = 4 Then
                If mode = 3 Then Return GetAllChineseNames(secEnum)
                Return GetAllFieldIds(secEnum, isImport)
            End If

            ' ---- JSON 对象/数组 ----
            Dim js As String = TryCast(args, String)
            ' Only a String argument can be JSON. Leading whitespace is ignored when sniffing, but
            ' the untrimmed text is passed on. JSON input is always converted name to ID, and the
            ' result is re-serialised text, not an array.
            If js IsNot Nothing Then
                Dim trimmed As String = js.TrimStart()
                If trimmed.StartsWith("{") OrElse trimmed.StartsWith("[") Then
                    Return ConvertJson(js, secEnum, dirEnum, True, mode)
                End If
            End If

            ' ---- 通用 values 归一化 ----
            Dim values As List(Of String) = NormalizeInputInternal(args)
            ' Nothing, an empty ListCOM or a multi-dimensional array give an empty list. Only an
            ' Array input gets an empty String array back; everything else, including an empty
            ' ListCOM, gets an empty string.
            If values.Count = 0 Then Return If(TypeOf args Is Array, CObj(New String() {}), CObj(""))

            ' Each input item adds exactly one result, so results stays index-aligned with values.
            ' An unmatched item becomes "" in mode 1, or its trimmed text in mode 2.
            Dim keepOriginal As Boolean = (mode = 2)
            Dim results As New List(Of String)

            For Each item As String In values
                Dim fid As String = ConvertSingle(item, secEnum, isImport)
                If fid IsNot Nothing Then
                    results.Add(fid)
                Else
                    results.Add(If(keepOriginal, item, ""))
                End If
            Next

            ' A single result is unwrapped to a String only for scalar input. For example, "海关编号"
            ' returns one String, "海关编号,申报日期" returns a two-element array, and a one-element array
            ' or ListCOM still returns an array.
            If results.Count = 1 AndAlso Not TypeOf args Is Array AndAlso Not TypeOf args Is ListCOM.ListCOM Then
                Return results(0)
            End If
            Return results.ToArray()

        Catch ex As Exception
            ' The fallback depends on the flag, not on notFoundMode, and hands back args itself,
            ' unconverted and of whatever type it was.
            If returnOriginalIfNotFound Then Return args
            Return If(TypeOf args Is Array, CObj(New String() {}), CObj(""))
        End Try
    End Function

    ''' <summary>
    ''' JSON 对象/数组批量转换：遍历所有key，生成对应新key
    ''' 
    ''' 用法：IFieldMapping.ConvertJson(json, "表头", "进口")
    '''   nameToId = True 时：中文名key → 字段ID key
    '''   nameToId = False 时：字段ID key → 中文名key
    '''   notFoundMode = 1 时跳过未找到的key，否则保留原key
    ''' 解析失败则原样返回。
    ''' </summary>
    Public Function ConvertJson(ByVal json As String,
            Optional ByVal section As Object = "表头",
            Optional ByVal direction As Object = "进口",
            Optional ByVal nameToId As Boolean = True,
            Optional ByVal notFoundMode As Integer = 0) As String Implements IFieldMapping.ConvertJson

        ' Nothing, empty or whitespace-only input is returned as is, without parsing.
        If String.IsNullOrWhiteSpace(json) Then Return json

        Try
            Dim secEnum As FieldMapping.DataSection = ResolveSection(section)
            Dim dirEnum As FieldMapping.BusinessCategory = ResolveDirection(direction)
            Dim isImport As Boolean = (dirEnum = FieldMapping.BusinessCategory.Import)
            ' JToken.Parse accepts an object, an array or a bare value. Invalid JSON throws into
            ' the Catch, which returns the original text.
            Dim token As JToken = JToken.Parse(json)
            ' notFoundMode is passed through as given: only 1 drops unmatched keys, while 0, 2 and
            ' any other value keep them.
            Dim result As JToken = ConvertJsonToken(token, secEnum, isImport, nameToId, notFoundMode)
            ' Output is always indented, so even compact input comes back multi-line.
            Return result.ToString(Formatting.Indented)
        Catch
            Return json
        End Try
    End Function

    ''' <summary>
    ''' 为指定字段添加别名映射
    ''' 
    ''' 用法：
    '''   Dim ok As Boolean = fm.AddAlias(FieldMapping.DataSection.Head, "申报地海关代码", "申报关区代码")
    '''   Dim ok As Boolean = fm.AddAlias(FieldMapping.DataSection.Goods, "商品名称", "货物名称")
    ''' 
    ''' fieldName 必须为本 section 主字典中已存在的中文名，否则返回False
    ''' 别名已存在时返回False
    ''' 添加成功返回 True
    ''' </summary>
    Public Function AddAlias(ByVal section As FieldMapping.DataSection,
            ByVal fieldName As String,
            ByVal aliasName As String) As Boolean Implements IFieldMapping.AddAlias

        ' Nothing or empty names are rejected before any table is touched.
        If String.IsNullOrEmpty(fieldName) OrElse String.IsNullOrEmpty(aliasName) Then Return False

        ' 校验 fieldName 存在于主字典
        Dim sec As FieldMapping.DataSection = section
        ' GetMainDictionaryBySection has no case for Head, so the head section is checked against
        ' FieldsHead, whose values are Import/Export ID pairs, instead.
        Dim mainDict As Dictionary(Of String, String) = GetMainDictionaryBySection(sec)
        Dim mainDictHead As Dictionary(Of String, (Import As String, Export As String)) = Nothing

        If sec = FieldMapping.DataSection.Head Then
            mainDictHead = FieldsHead
            If Not mainDictHead.ContainsKey(fieldName) Then Return False
        Else
            ' Sections without a main table, such as the zero value or 18–20, fail here.
            If mainDict Is Nothing OrElse Not mainDict.ContainsKey(fieldName) Then Return False
        End If

        Dim aliasDict As Dictionary(Of String, String) = GetAliasDictionaryBySection(sec)
        If aliasDict Is Nothing Then Return False

        ' Alias tables ignore case and already map every preset field name to itself. So an alias
        ' that matches an existing alias except for case, or that equals a preset field name, is
        ' refused.
        If aliasDict.ContainsKey(aliasName) Then Return False

        ' The write goes into a Shared dictionary, so the alias lasts for the process and is
        ' visible to every FieldMapping instance.
        aliasDict.Add(aliasName, fieldName)
        Return True
    End Function

    ' ==========================================
    ' 解析 section 参数
    ' ==========================================
    Public Function ResolveSection(ByVal section As Object) As FieldMapping.DataSection Implements IFieldMapping.ResolveSection
        ' Resolution never fails: Nothing, unknown numbers and unmatched text all fall back to
        ' Head.
        If section Is Nothing Then Return FieldMapping.DataSection.Head

        ' 已经是枚举
        If TypeOf section Is FieldMapping.DataSection Then
            ' An enum value is returned unchecked, which is the only way to reach values outside
            ' 1–6 and 11–17, such as 0 or 18–20.
            Return CType(section, FieldMapping.DataSection)
        End If

        ' 数字
        If TypeOf section Is Integer OrElse TypeOf section Is Short OrElse TypeOf section Is Long Then
            Dim v As Integer = CInt(section)
            ' Only the defined ranges are accepted numerically; for example, 7 or 18 resolve to
            ' Head.
            If (v >= 1 AndAlso v <= 6) OrElse (v >= 11 AndAlso v <= 17) Then Return CType(v, FieldMapping.DataSection)
            Return FieldMapping.DataSection.Head
        End If

        ' 字符串：先检查是否为数值字符串（如 "2"）
        Dim s As String = CStr(section).Trim()
        If s.Length > 0 Then
            Dim isNum As Boolean = True
            For Each c As Char In s
                If Not Char.IsDigit(c) Then isNum = False : Exit For
            Next
            ' A digit string such as "2" resolves to Goods, and " 14 " (trimmed) resolves to
            ' TrnGoods. "7" lies in the gap and gives Head. A digit string too long for Integer
            ' makes CInt throw.
            If isNum Then
                Dim n As Integer = CInt(s)
                If (n >= 1 AndAlso n <= 6) OrElse (n >= 11 AndAlso n <= 17) Then Return CType(n, FieldMapping.DataSection)
                Return FieldMapping.DataSection.Head
            End If
        End If
        If s.Length = 0 Then Return FieldMapping.DataSection.Head

        ' 字符串关键字匹配
        If _sectionKeywords.ContainsKey(s) Then Return CType(_sectionKeywords(s), FieldMapping.DataSection)

        ' 模糊匹配：优先长关键字
        Dim lower As String = s.ToLower()
        ' In the fuzzy pass, a keyword matches when either lower-cased string contains the other,
        ' and the longest matching keyword wins. On equal length, the first one met in the
        ' dictionary's enumeration is kept, because replacement needs a strictly longer key.
        Dim bestMatch As String = Nothing
        Dim bestEnum As Integer = 0
        For Each kv As KeyValuePair(Of String, Integer) In _sectionKeywords
            If kv.Key.Length = 0 Then Continue For
            ' 跳过纯数字key（如 "1"~"17"），防止无意义匹配
            Dim allDigits As Boolean = True
            For Each c As Char In kv.Key
                If Not Char.IsDigit(c) Then
                    allDigits = False
                    Exit For
                End If
            Next
            ' Digit-only keys are skipped because text like "表1" would otherwise contain "1" and
            ' match the section that key maps to.
            If allDigits Then Continue For
            Dim k As String = kv.Key.ToLower()
            ' 方向1：input包含key（输入指定了该section的关键字）
            ' 方向2：key包含input（输入是某key的子串，更长key优先）
            If k.Contains(lower) OrElse lower.Contains(k) Then
                If bestMatch Is Nothing OrElse kv.Key.Length > bestMatch.Length Then
                    bestMatch = kv.Key
                    bestEnum = kv.Value
                End If
            End If
        Next
        If bestMatch IsNot Nothing Then Return CType(bestEnum, FieldMapping.DataSection)

        Return FieldMapping.DataSection.Head
    End Function

    ' ==========================================
    ' 解析 direction 参数
    ' ==========================================
    Public Function ResolveDirection(ByVal direction As Object) As FieldMapping.BusinessCategory Implements IFieldMapping.ResolveDirection
        ' Like ResolveSection, this never fails: Nothing, out-of-range numbers, blank text and
        ' unmatched text all give Import.
        If direction Is Nothing Then Return FieldMapping.BusinessCategory.Import

        ' 已经是枚举
        If TypeOf direction Is FieldMapping.BusinessCategory Then
            Return CType(direction, FieldMapping.BusinessCategory)
        End If

        ' 数字
        If TypeOf direction Is Integer OrElse TypeOf direction Is Short OrElse TypeOf direction Is Long Then
            Dim v As Integer = CInt(direction)
            ' 0, 1 and 2 map directly to General, Import and Export; 3 or -1 give Import.
            If v >= 0 AndAlso v <= 2 Then Return CType(v, FieldMapping.BusinessCategory)
            Return FieldMapping.BusinessCategory.Import
        End If

        ' 字符串关键字匹配
        Dim s As String = CStr(direction).Trim()
        If s.Length = 0 Then Return FieldMapping.BusinessCategory.Import
        If _directionKeywords.ContainsKey(s) Then Return CType(_directionKeywords(s), FieldMapping.BusinessCategory)

        ' 模糊匹配
        Dim lower As String = s.ToLower()
        ' Unlike ResolveSection, the first keyword that contains or is contained in the input
        ' wins, so the result depends on enumeration order rather than keyword length.
        For Each kv As KeyValuePair(Of String, Integer) In _directionKeywords
            If kv.Key.ToLower().Contains(lower) OrElse lower.Contains(kv.Key.ToLower()) Then
                Return CType(kv.Value, FieldMapping.BusinessCategory)
            End If
        Next

        Return FieldMapping.BusinessCategory.Import
    End Function

    ' ==========================================
    ' 获取所有 section 列表
    ' ==========================================
    Public Function GetSections() As ListCOM.ListCOM Implements IFieldMapping.GetSections
        Dim result As New ListCOM.ListCOM()
        ' Position i holds the name for section number i + 1. The four blank slots cover 7–10,
        ' which have no section, so the output runs "1-表头" to "6-申报要素" and then "11-转关表头" to
        ' "17-转关查询列表", matching DataSection values.
        Dim names() As String = {"表头", "表体", "集装箱", "许可证", "税单", "申报要素", "", "", "", "", "转关表头", "转关提运单", "转关集装箱", "转关商品", "转关集装箱商品关联", "转关查询表单", "转关查询列表"}
        For i As Integer = 0 To names.Length - 1
            If names(i) <> "" Then
                result.Add((i + 1) & "-" & names(i))
            End If
        Next
        Return result
    End Function

    ' ==========================================
    ' 获取所有 direction 列表
    ' ==========================================
    Public Function GetDirections() As ListCOM.ListCOM Implements IFieldMapping.GetDirections
        Dim result As New ListCOM.ListCOM()
        ' The index equals the BusinessCategory value, giving "0-通用", "1-进口" and "2-出口", the same
        ' numbers ResolveDirection accepts.
        Dim names() As String = {"通用", "进口", "出口"}
        For i As Integer = 0 To names.Length - 1
            result.Add(i & "-" & names(i))
        Next
        Return result
    End Function

    ' ==========================================
    ' 别名映射表查询（中文字段名 → 别名列表）
    ' ==========================================
    ''' <summary>
    ''' 返回别名映射表：
    '''   key   = 主字典中的中文字段名
    '''   value = 该字段的所有别名（逗号分隔）
    '''
    ''' 用法：
    ''' FieldMapping.GetAliasMap(FieldMapping.DataSection.Head)("申报地海关代码")
    '''   →  "申报海关代码,申报地代码"
    ''' </summary>
    <ComVisible(True)>
    Public Function GetAliasMap(ByVal section As FieldMapping.DataSection) As DictionaryCOM.DictionaryCOM Implements IFieldMapping.GetAliasMap

        ' Sections without an alias table, or with an empty one, give an empty DictionaryCOM
        ' rather than Nothing.
        Dim aliasDict As Dictionary(Of String, String) = GetAliasDictionaryBySection(section)
        Dim dict As New DictionaryCOM.DictionaryCOM()
        If aliasDict Is Nothing OrElse aliasDict.Count = 0 Then Return dict

        ' 反向：字段名 → 别名列表
        Dim fieldIdToAliases As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        For Each kv As KeyValuePair(Of String, String) In aliasDict
            Dim fieldName As String = kv.Value
            Dim alias_ As String = kv.Key
            ' Skips the self entries that ExpandPresetAliases adds for every field name, so a
            ' field never lists itself. A field with only its self entry does not appear in the
            ' result.
            If String.Equals(alias_, fieldName, StringComparison.OrdinalIgnoreCase) Then Continue For
            ' Aliases are grouped by target field name, ignoring case, and joined with commas. The
            ' order within a group follows the alias dictionary's enumeration.
            If Not fieldIdToAliases.ContainsKey(fieldName) Then fieldIdToAliases(fieldName) = New List(Of String)()
            fieldIdToAliases(fieldName).Add(alias_)
        Next

        For Each kv As KeyValuePair(Of String, List(Of String)) In fieldIdToAliases
            dict.Add(kv.Key, String.Join(",", kv.Value), False)
        Next

        Return dict
    End Function

    ' ==========================================
    ' GetFieldMap + 别名（别名 → fieldId）
    ' ==========================================
    ''' <summary>
    ''' 返回 中文名 → 字段ID 的映射，在 GetFieldMap 的基础上
    ''' 追加每个别名 → 其对应字段的字段ID。
    ''' 
    ''' 用法：
    ''' FieldMapping.GetFieldMapWithAlias(FieldMapping.DataSection.Head)("报关单号")
    '''   →  "entryId"
    ''' </summary>
    <ComVisible(True)>
    Public Function GetFieldMapWithAlias(ByVal section As FieldMapping.DataSection, Optional ByVal isImport As Boolean = True) As DictionaryCOM.DictionaryCOM Implements IFieldMapping.GetFieldMapWithAlias

        ' Starts from the plain name-to-ID map for the section and direction, then adds alias keys
        ' to that same object.
        Dim result As DictionaryCOM.DictionaryCOM = GetFieldMap(section, isImport)

        Dim aliasDict As Dictionary(Of String, String) = GetAliasDictionaryBySection(section)
        If aliasDict Is Nothing OrElse aliasDict.Count = 0 Then Return result

        ' 构建 中文名→fieldId 的快速查找
        Dim nameToId As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Head stores import and export IDs as a pair, so isImport picks one. Other sections hold
        ' a single ID per name and ignore isImport.
        If section = FieldMapping.DataSection.Head Then
            For Each kv As KeyValuePair(Of String, (Import As String, Export As String)) In FieldsHead
                nameToId(kv.Key) = If(isImport, kv.Value.Import, kv.Value.Export)
            Next
        Else
            Dim mainDict As Dictionary(Of String, String) = GetMainDictionaryBySection(section)
            If mainDict IsNot Nothing Then
                For Each kv As KeyValuePair(Of String, String) In mainDict
                    nameToId(kv.Key) = kv.Value
                Next
            End If
        End If

        ' 遍历别名字典，将别名以 别名 → fieldId 加入结果
        Dim appendedFields As New HashSet(Of String)()
        ' Aliases whose field has no ID in nameToId are never added. For example, 报关单号 → 海关编号 →
        ' its ID becomes the entry 报关单号 → that ID.
        For Each kv As KeyValuePair(Of String, String) In aliasDict
            Dim fieldName As String = kv.Value
            Dim alias_ As String = kv.Key
            If String.Equals(alias_, fieldName, StringComparison.OrdinalIgnoreCase) Then Continue For

            Dim fieldId As String = Nothing
            If nameToId.TryGetValue(fieldName, fieldId) Then
                ' appendedFields holds IDs already handled, so each ID triggers the inner scan
                ' only once, even when it has several aliases.
                If Not appendedFields.Contains(fieldId) Then
                    For Each aliasKv As KeyValuePair(Of String, String) In aliasDict
                        Dim an As String = aliasKv.Key
                        If String.Equals(an, aliasKv.Value, StringComparison.OrdinalIgnoreCase) Then Continue For
                        Dim af As String = Nothing
                        ' The inner scan matches by ID, ignoring case, so aliases of different
                        ' field names that share one ID are all added in the same pass.
                        If nameToId.TryGetValue(aliasKv.Value, af) AndAlso
                           String.Equals(af, fieldId, StringComparison.OrdinalIgnoreCase) Then
                            result.Add(an, fieldId, False)
                        End If
                    Next
                    appendedFields.Add(fieldId)
                End If
            End If
        Next

        Return result
    End Function

    ' ==========================================
    ' 单项转换：先按中文名/别名查字段ID，查不到再按字段ID查中文名
    ' ==========================================
    Private Function ConvertSingle(ByVal item As String, ByVal sec As FieldMapping.DataSection, ByVal isImport As Boolean) As String
        ' Nothing means no match, which Convert turns into "" or the original item depending on
        ' mode.
        If String.IsNullOrEmpty(item) Then Return Nothing
        Dim key As String = item.Trim()
        If String.IsNullOrEmpty(key) Then Return Nothing

        ' Name or alias to ID is tried first; only a miss falls back to ID to name, so a label
        ' that is both a known name and a known ID converts as a name.
        Dim fid As String = LookupFieldId(key, sec, isImport)
        If fid IsNot Nothing Then Return fid

        ' The reverse lookup gets no direction argument.
        Dim cname As String = LookupChineseName(key, sec)
        If cname IsNot Nothing Then Return cname

        Return Nothing
    End Function

    ' ==========================================
    ' 输入归一化：字符串（可分隔）/ 一维数组 / ListCOM / 其他标量
    ' ==========================================
    Private Function NormalizeInputInternal(ByVal args As Object) As List(Of String)
        Dim result As New List(Of String)()
        If args Is Nothing Then Return result

        ' Strings split on ASCII comma, full-width comma, pipe and enumeration comma in any mix.
        ' RemoveEmptyEntries drops empty pieces, but a blank piece survives and trims to "", so
        ' "海关编号, ,申报日期" yields three items with the middle one empty.
        If TypeOf args Is String Then
            Dim s As String = CStr(args)
            If s.Contains(",") OrElse s.Contains("，") OrElse s.Contains("|") OrElse s.Contains("、") Then
                Dim parts As String() = s.Split(New Char() {","c, "，"c, "|"c, "、"c}, StringSplitOptions.RemoveEmptyEntries)
                For Each part As String In parts
                    result.Add(part.Trim())
                Next
            Else
                ' Without a separator the whole trimmed string is one item, so "" stays a single
                ' empty item rather than an empty list.
                result.Add(s.Trim())
            End If
            Return result
        End If

        If TypeOf args Is Array Then
            Dim arr As Array = DirectCast(args, Array)
            ' Only one-dimensional arrays are read, honouring whatever lower bound they have;
            ' other ranks give an empty list.
            If arr.Rank = 1 Then
                For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                    Dim v As Object = arr.GetValue(i)
                    ' Nothing elements become "" to keep positions aligned. CStr throws on an
                    ' element it cannot convert, and Convert's Catch absorbs that.
                    result.Add(If(v IsNot Nothing, CStr(v).Trim(), ""))
                Next
            End If
            Return result
        End If

        If TypeOf args Is ListCOM.ListCOM Then
            Dim lst As ListCOM.ListCOM = DirectCast(args, ListCOM.ListCOM)
            For i As Integer = 0 To lst.Count - 1
                Dim v As Object = lst(i)
                result.Add(If(v IsNot Nothing, CStr(v).Trim(), ""))
            Next
            Return result
        End If

        ' Any other scalar, such as a number, is converted with CStr and treated as one label.
        result.Add(CStr(args).Trim())
        Return result
    End Function

    ' ==========================================
    ' 递归转换 JSON 节点的 key
    ' ==========================================
    Private Function ConvertJsonToken(ByVal token As JToken, ByVal sec As FieldMapping.DataSection, ByVal isImport As Boolean, ByVal nameToId As Boolean, ByVal notFoundMode As Integer) As JToken
        ' Builds new containers rather than editing the parsed token. It recurses into every
        ' value, so keys of nested objects, including objects inside arrays, are converted too;
        ' scalar values come back unchanged.
        If TypeOf token Is JObject Then
            Dim source As JObject = DirectCast(token, JObject)
            Dim target As New JObject()
            For Each prop As KeyValuePair(Of String, JToken) In source
                Dim newKey As String = prop.Key
                Dim mapped As String = Nothing
                If nameToId Then
                    mapped = LookupFieldId(prop.Key, sec, isImport)
                Else
                    mapped = LookupChineseName(prop.Key, sec)
                End If
                ' An unmatched key keeps its original text unless notFoundMode is 1, which drops
                ' the property together with its whole subtree.
                If mapped IsNot Nothing Then
                    newKey = mapped
                Else
                    If notFoundMode = 1 Then
                        Continue For
                    End If
                End If
                ' Assignment by key overwrites. If two source keys map to the same new key, for
                ' example a field name and its alias both becoming one ID, the later property's
                ' value wins.
                target(newKey) = ConvertJsonToken(prop.Value, sec, isImport, nameToId, notFoundMode)
            Next
            Return target
        ElseIf TypeOf token Is JArray Then
            Dim source As JArray = DirectCast(token, JArray)
            Dim target As New JArray()
            For Each child As JToken In source
                target.Add(ConvertJsonToken(child, sec, isImport, nameToId, notFoundMode))
            Next
            Return target
        Else
            Return token
        End If
    End Function

End Class
