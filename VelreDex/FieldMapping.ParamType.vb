' Maps each section's Chinese field names to integer parameter-type keys (the ComboJs keys listed
' below) and answers queries for one field or a whole section, accepting aliases as well as main
' names. GetParamTypeDictionaryBySection picks the section's read-only table. GetParamType scans
' that table case-insensitively and, on a miss, resolves the name through the Shared alias tables.
' GetParamTypeMap copies the table and then adds each alias whose target field has a type.
' Sections without a table, such as Tax and Element, yield Nothing or an empty map.
Imports VelreDex.DictionaryCOM
Imports System.Runtime.InteropServices

Partial Public Class FieldMapping

    ' ==========================================
    ' 参数类型映射表
    '
    ' value = ComboJs key
    '   0 = 通用
    '   1 = 单位类
    '   2 = 币制
    '   3 = 国家及地区
    '   4 = 包装
    '   5 = 港口地区
    '   6 = 产地代码
    '   7 = 货源地
    '   8 = 启运港
    '   9 = 口岸
    '   10 = 产地
    '   11 = 检验检疫机关
    '   12 = 用途代码
    '   13 = 贸易方式
    '   14 = 征免性质
    '   15 = 运输方式
    '   16 = 数据表格相关
    '   17 = 集装箱规格
    '   18 = 成交方式
    '   19 = 报关单类型
    '   20 = 征免方式
    '   21 = 自动备案参数
    '   23 = 常用数据表格
    '   24 = 转关方式
    '   26 = 原箱运输
    '   31 = CIQ所需许可证类别(替代)
    ' ==========================================

    ' 表头参数类型映射
    Private Shared ReadOnly ParamTypeHead As New Dictionary(Of String, Integer) From {
        {"申报地海关代码", 5},
        {"申报地海关", 5},
        {"进_出境关别代码", 5},
        {"进_出境关别", 5},
        {"运输方式代码", 15},
        {"运输方式", 15},
        {"监管方式代码", 13},
        {"监管方式", 13},
        {"征免性质代码", 14},
        {"征免性质", 14},
        {"启运国_运抵国代码", 3},
        {"启运国_运抵国", 3},
        {"经停港_指运港代码", 8},
        {"经停港_指运港", 8},
        {"成交方式代码", 18},
        {"成交方式", 18},
        {"运费币制代码", 2},
        {"运费币制", 2},
        {"保费币制代码", 2},
        {"保费币制", 2},
        {"杂费币制代码", 2},
        {"杂费币制", 2},
        {"包装种类代码", 4},
        {"包装种类", 4},
        {"贸易国别代码", 3},
        {"贸易国别", 3},
        {"入境_离境口岸代码", 9},
        {"入境_离境口岸", 9},
        {"启运港代码", 8},
        {"启运港", 8},
        {"报关单类型代码", 19},
        {"报关单类型", 19},
        {"口岸检验检疫机关代码", 11},
        {"口岸检验检疫机关", 11},
        {"领证机关代码", 11},
        {"领证机关", 11},
        {"目的地海关代码", 5},
        {"目的地海关", 5},
        {"原箱运输代码", 26},
        {"原箱运输", 26}
    }

    ' 表体参数类型映射
    Private Shared ReadOnly ParamTypeGoods As New Dictionary(Of String, Integer) From {
        {"成交计量单位代码", 1},
        {"成交计量单位", 1},
        {"币制代码", 2},
        {"币制", 2},
        {"法定第一计量单位代码", 1},
        {"法定第一计量单位", 1},
        {"法定第二计量单位代码", 1},
        {"法定第二计量单位", 1},
        {"最终目的国_地区代码", 3},
        {"最终目的国_地区", 3},
        {"原产国_地区代码", 3},
        {"原产国_地区", 3},
        {"原产地区代码", 10},
        {"原产地区", 10},
        {"境内目的地_货源地代码", 7},
        {"境内目的地_货源地", 7},
        {"目的地代码_产地代码代码", 6},
        {"目的地代码_产地代码", 6},
        {"征免方式代码", 20},
        {"征免方式", 20},
        {"货物属性代码代码", 25},
        {"货物属性代码", 25},
        {"用途代码代码", 12},
        {"用途代码", 12}
    }

    ' 集装箱参数类型映射
    Private Shared ReadOnly ParamTypeContainer As New Dictionary(Of String, Integer) From {
        {"集装箱规格代码", 17},
        {"集装箱规格", 17}
    }

    ' 随附单证参数类型映射
    Private Shared ReadOnly ParamTypeLicense As New Dictionary(Of String, Integer) From {
        {"类别编号", 31},
        {"类别", 31}
    }

    ' ==========================================
    ' 转关模块参数类型映射
    ' ==========================================

    ' 转关表头参数类型映射
    Private Shared ReadOnly ParamTypeTrnHead As New Dictionary(Of String, Integer) From {
        {"进出口标识代码", 39},
        {"进出口标识", 39},
        {"申报地海关代码", 5},
        {"申报地海关", 5},
        {"进出口岸代码", 5},
        {"进出口岸", 5},
        {"是否启用电子关锁代码", 41},
        {"是否启用电子关锁", 41},
        {"转关方式代码", 24},
        {"转关方式", 24},
        {"境内运输方式代码", 15},
        {"境内运输方式", 15},
        {"转关单申报类型代码", 0},
        {"转关单申报类型", 0}
    }

    ' 转关提运单参数类型映射
    Private Shared ReadOnly ParamTypeTrnBill As New Dictionary(Of String, Integer) From {
        {"进出境运输方式代码", 15},
        {"进出境运输方式", 15}
    }

    ' 转关集装箱参数类型映射
    Private Shared ReadOnly ParamTypeTrnContainer As New Dictionary(Of String, Integer)

    ' 转关商品参数类型映射
    Private Shared ReadOnly ParamTypeTrnGoods As New Dictionary(Of String, Integer) From {
        {"单位代码", 1},
        {"单位", 1},
        {"币制代码", 2},
        {"币制", 2},
        {"包装代码", 42},
        {"包装", 42}
    }

    ' 转关集装箱商品关联参数类型映射
    Private Shared ReadOnly ParamTypeTrnContaGoods As New Dictionary(Of String, Integer)

    ' 转关查询表单参数类型映射
    Private Shared ReadOnly ParamTypeTrnQueryForm As New Dictionary(Of String, Integer) From {
        {"进出口标志代码", 39},
        {"进出口标志", 39},
        {"主管关区代码代码", 5},
        {"主管关区代码", 5}
    }

    ' 转关查询列表参数类型映射
    Private Shared ReadOnly ParamTypeTrnQueryList As New Dictionary(Of String, Integer)

    ' ==========================================
    ' 根据 DataSection 获取对应的参数类型字典
    ' ==========================================
    Private Function GetParamTypeDictionaryBySection(ByVal sec As FieldMapping.DataSection) As Dictionary(Of String, Integer)
        ' Tax, Element, the zero value and 18–20 fall to Case Else. TrnContainer, TrnContaGoods
        ' and TrnQueryList return empty tables, so callers find no types there without taking the
        ' Nothing path.
        Select Case sec
            Case FieldMapping.DataSection.Head : Return ParamTypeHead
            Case FieldMapping.DataSection.Goods : Return ParamTypeGoods
            Case FieldMapping.DataSection.Container : Return ParamTypeContainer
            Case FieldMapping.DataSection.License : Return ParamTypeLicense
            Case FieldMapping.DataSection.TrnHead : Return ParamTypeTrnHead
            Case FieldMapping.DataSection.TrnBill : Return ParamTypeTrnBill
            Case FieldMapping.DataSection.TrnContainer : Return ParamTypeTrnContainer
            Case FieldMapping.DataSection.TrnGoods : Return ParamTypeTrnGoods
            Case FieldMapping.DataSection.TrnContaGoods : Return ParamTypeTrnContaGoods
            Case FieldMapping.DataSection.TrnQueryForm : Return ParamTypeTrnQueryForm
            Case FieldMapping.DataSection.TrnQueryList : Return ParamTypeTrnQueryList
            Case Else : Return Nothing
        End Select
    End Function

    ' ==========================================
    ' 单个参数类型查询：根据 DataSection + fieldName 返回 ComboJs key (Integer) 或 Nothing
    ' 优先精确匹配主 key，再兼容别名
    ' ==========================================
    <ComVisible(True)>
    Public Function GetParamType(ByVal section As FieldMapping.DataSection, ByVal fieldName As String) As Object Implements IFieldMapping.GetParamType
        ' Nothing or empty names give Nothing. The name is trimmed before matching, so " 币制 " in
        ' Goods finds 币制.
        If String.IsNullOrEmpty(fieldName) Then Return Nothing
        Dim key As String = fieldName.Trim()

        Dim pDict As Dictionary(Of String, Integer) = GetParamTypeDictionaryBySection(section)
        If pDict Is Nothing Then Return Nothing

        ' 精确匹配主 key
        For Each kvp As KeyValuePair(Of String, Integer) In pDict
            ' The tables use the default case-sensitive comparer, so a linear OrdinalIgnoreCase
            ' scan replaces a keyed lookup. The Object return lets Nothing (no type) stay distinct
            ' from the real value 0, which 转关单申报类型 carries in TrnHead.
            If String.Equals(kvp.Key, key, StringComparison.OrdinalIgnoreCase) Then
                Return kvp.Value
            End If
        Next

        ' 兼容别名：由别名查真实字段名，再查参数类型
        Dim aDict As Dictionary(Of String, String) = GetAliasDictionaryBySection(section)
        ' The alias table ignores case and maps an alias to its field name. For example, Head 关单类型
        ' → 报关单类型 → 19, and 贸易方式 → 监管方式 → 13.
        If aDict IsNot Nothing AndAlso aDict.ContainsKey(key) Then
            Dim realKey As String = aDict(key)
            For Each kvp As KeyValuePair(Of String, Integer) In pDict
                If String.Equals(kvp.Key, realKey, StringComparison.OrdinalIgnoreCase) Then
                    Return kvp.Value
                End If
            Next
        End If

        ' Reached for unknown names and for aliases whose field has no parameter type, such as
        ' Head 报关单号.
        Return Nothing
    End Function

    ' ==========================================
    ' 返回当前 section 下所有有 paramtype 的字段映射
    ' key = 中文字段名，value = ComboJs key (Integer)
    ' 别名也作为 key 加入，value 等于真实字段名的 paramtype
    ' ==========================================
    <ComVisible(True)>
    Public Function GetParamTypeMap(ByVal section As FieldMapping.DataSection) As DictionaryCOM.DictionaryCOM Implements IFieldMapping.GetParamTypeMap
        ' Always returns a DictionaryCOM, empty when the section has no table, so COM callers need
        ' not test for Nothing.
        Dim result As New DictionaryCOM.DictionaryCOM()
        Dim pDict As Dictionary(Of String, Integer) = GetParamTypeDictionaryBySection(section)
        If pDict Is Nothing Then Return result

        ' 先加主 key
        For Each kvp As KeyValuePair(Of String, Integer) In pDict
            ' Main names go in first, so the alias pass below can detect and skip an alias whose
            ' text equals a main name.
            result.Add(kvp.Key, kvp.Value, False)
        Next

        ' 再加别名（别名的 paramtype 等于真实字段名的 paramtype）
        Dim aDict As Dictionary(Of String, String) = GetAliasDictionaryBySection(section)
        If aDict IsNot Nothing AndAlso aDict.Count > 0 Then
            ' 先建一个临时的 fieldName → paramtype 反查表
            Dim ptByField As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For Each kvp As KeyValuePair(Of String, Integer) In pDict
                ptByField(kvp.Key) = kvp.Value
            Next

            ' 遍历别名，找 paramtype
            For Each aliasKvp As KeyValuePair(Of String, String) In aDict
                Dim aliasKey As String = aliasKvp.Key
                Dim realKey As String = aliasKvp.Value

                ' Self entries added by ExpandPresetAliases are skipped, since main names are
                ' already present.
                If String.Equals(aliasKey, realKey, StringComparison.OrdinalIgnoreCase) Then Continue For

                Dim pt As Integer = 0
                ' Aliases whose target has no parameter type are left out. For example, Goods 产地 →
                ' 目的地代码_产地代码 → 6, and 目的地代码 → 目的地代码_产地代码代码 → 6.
                If ptByField.TryGetValue(realKey, pt) Then
                    ' This guard keeps the first value for a key, so an alias never overwrites a
                    ' main name of the same text.
                    If Not result.ContainsKey(aliasKey) Then
                        result.Add(aliasKey, pt, False)
                    End If
                End If
            Next
        End If

        Return result
    End Function

End Class
