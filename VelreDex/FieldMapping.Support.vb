' Defines the enums that select trade direction and form section, the preset alias lists for each
' section, and the dispatch helpers the other FieldMapping parts use to reach a section's tables.
' The Shared constructor expands every preset list into a case-insensitive alias-to-field-name
' table before any Shared member is used, also registering each field name to itself. These alias
' tables are Shared and mutable. AddAlias adds to them at runtime, while GetAliasMap,
' GetFieldMapWithAlias, GetParamType and GetParamTypeMap read them through
' GetAliasDictionaryBySection.
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Runtime.InteropServices

Partial Public Class FieldMapping

    ''' <summary>
    ''' 业务方向（ComVisible，供外部调用）
    ''' </summary>
    <ComVisible(True)>
    Public Enum BusinessCategory
        ''' <summary>
        ''' These numbers are what ResolveDirection accepts and GetDirections prints. General
        ''' behaves like Export wherever isImport decides, because only Import counts as import.
        ''' </summary>
        General = 0
        Import = 1   ' 进口
        Export = 2   ' 出口
    End Enum

    ''' <summary>
    ''' 单据区域（ComVisible，供外部调用）
    ''' </summary>
    <ComVisible(True)>
    Public Enum DataSection
        ''' <summary>
        ''' Four names share 0, so any of them reaches the same paths. No dispatch helper has a
        ''' table for 0, so they return Nothing for it.
        ''' </summary>
        All = 0          ' 不限区域：无映射表，标题原样作键（枚举零值，可选参数省略时即此值）
        Domestic = 0     ' 同 All
        HeaderAuto = 0   ' 同 All
        SingleRecord = 0 ' 同 All
        ''' <summary>
        ''' 1–6 and 11–17 are the values ResolveSection accepts as numbers and GetSections lists;
        ''' 7–10 are unused.
        ''' </summary>
        Head = 1        ' 表头
        Goods = 2       ' 表体
        Container = 3   ' 集装箱
        License = 4     ' 许可证/随附单证
        Tax = 5         ' 税单
        Element = 6     ' 申报要素

        ' 转关模块
        TrnHead = 11       ' 转关表头
        TrnBill = 12       ' 转关提运单
        TrnContainer = 13  ' 转关集装箱
        TrnGoods = 14      ' 转关商品
        TrnContaGoods = 15 ' 转关集装箱商品关联
        TrnQueryForm = 16  ' 转关查询表单
        TrnQueryList = 17  ' 转关查询列表

        ' 库存理货清单模块
        InvtHead = 18      ' 库存理货清单-表头
        ''' <summary>
        ''' 18–20 are reachable only by passing the enum itself. Neither dispatch helper in this
        ''' class maps them, so they return Nothing.
        ''' </summary>
        InvtBody = 19      ' 库存理货清单-表体
        InvtQueryList = 20 ' 库存查询-列表（每页行数）
    End Enum

    ' ==========================================
    ' 预设别名：键=主字典中文名，值=别名列表
    ' ==========================================
    Private Shared _presetAliasHead As New Dictionary(Of String, String()) From {
        {"海关编号", New String() {"报关单号"}},
        {"申报日期", New String() {"申报", "申报时间"}},
        {"申报地海关代码", New String() {"申报海关代码", "申报地代码"}},
        {"申报地海关", New String() {"申报海关", "申报地"}},
        {"进_出境关别代码", New String() {"关别代码", "进境关别代码", "出境关别代码"}},
        {"进_出境关别", New String() {"关别", "进境关别", "出境关别"}},
        {"合同协议号", New String() {"合同号", "合同", "协议号", "协议"}},
        {"进_出口日期", New String() {"进口日期", "出口日期"}},
        {"境内收发货人代码", New String() {"境内企业代码"}},
        {"境内收发货人名称", New String() {"境内企业名称"}},
        {"境内收发货人海关编码", New String() {"境内企业海关编码"}},
        {"境内收发货人检验检疫编码", New String() {"境内企业检验检疫编码"}},
        {"境外收发货人代码", New String() {"境外企业代码"}},
        {"境外收发货人名称", New String() {"境外企业名称", "外商名称"}},
        {"消费使用_生产销售单位代码", New String() {"消费使用单位代码", "生产销售单位代码", "货主代码"}},
        {"消费使用_生产销售单位名称", New String() {"消费使用单位名称", "生产销售单位名称", "货主名称", "货主"}},
        {"申报单位代码", New String() {"报关行代码"}},
        {"申报单位海关代码", New String() {"报关行海关代码"}},
        {"申报单位名称", New String() {"报关行", "报关行名称"}},
        {"申报单位检验检疫代码", New String() {"报关行检验检疫代码"}},
        {"运输工具名称", New String() {"运输工具", "船名"}},
        {"航次号", New String() {"航次"}},
        {"提运单号", New String() {"提单号", "运单号", "B/L"}},
        {"监管方式代码", New String() {"贸易方式代码"}},
        {"监管方式", New String() {"贸易方式"}},
        {"许可证号", New String() {"许可证"}},
        {"启运国_运抵国代码", New String() {"启运国代码", "运抵国代码", "启运国_运抵国(地区)代码"}},
        {"启运国_运抵国", New String() {"启运国", "运抵国", "启运国_运抵国(地区)"}},
        {"经停港_指运港代码", New String() {"经停港代码", "指运港代码", "港口代码"}},
        {"经停港_指运港", New String() {"经停港", "指运港", "港口"}},
        {"运费标识代码", New String() {"运费标志代码"}},
        {"运费标识", New String() {"运费标志"}},
        {"运费币制代码", New String() {"运费币种代码"}},
        {"运费币制", New String() {"运费币种"}},
        {"运费数值", New String() {"运费运费"}},
        {"保费标识代码", New String() {"保费标志代码"}},
        {"保费标识", New String() {"保费标志"}},
        {"保费数值", New String() {"保费"}},
        {"保费币制代码", New String() {"保费币种代码"}},
        {"保费币制", New String() {"保费币种"}},
        {"杂费标识代码", New String() {"杂费标志代码"}},
        {"杂费标识", New String() {"杂费标志"}},
        {"杂费数值", New String() {"杂费"}},
        {"杂费币制代码", New String() {"杂费币种代码"}},
        {"杂费币制", New String() {"杂费币种"}},
        {"件数", New String() {"包装件数"}},
        {"包装种类代码", New String() {"包装代码"}},
        {"包装种类", New String() {"包装"}},
        {"毛重", New String() {"毛重KG", "毛重（KG）"}},
        {"净重", New String() {"净重KG", "净重（KG）"}},
        {"贸易国别代码", New String() {"贸易国代码", "贸易国别(地区)代码"}},
        {"贸易国别", New String() {"贸易国", "贸易国别(地区)"}},
        {"集装箱数", New String() {"箱数"}},
        {"随附单证", New String() {"单证"}},
        {"入境_离境口岸代码", New String() {"入境口岸代码", "离境口岸代码"}},
        {"入境_离境口岸", New String() {"入境口岸", "离境口岸"}},
        {"货物存放地点", New String() {"存放地点", "堆场"}},
        {"启运日期", New String() {"启运时间"}},
        {"报关单类型代码", New String() {"关单类型代码"}},
        {"报关单类型", New String() {"关单类型"}},
        {"标记唛码", New String() {"标记", "唛码", "麦头", "唛头"}},
        {"备注", New String() {"附注"}},
        {"集装箱号", New String() {"箱号"}},
        {"B_L号", New String() {"BL号"}},
        {"目的地海关代码", New String() {"目的地代码"}},
        {"目的地海关", New String() {"目的地"}},
        {"关联号码", New String() {"关联号"}},
        {"关联理由", New String() {"理由"}},
        {"原箱运输代码", New String() {"原箱代码"}},
        {"原箱运输", New String() {"原箱"}},
        {"境内收发货人名称(外文)", New String() {"境内收发货人名称外文", "境内企业名称外文"}},
        {"境外收发货人名称(中文)", New String() {"境外收发货人名称中文", "境外企业名称中文"}},
        {"特殊关系确认", New String() {"特殊关系"}},
        {"价格影响确认", New String() {"价格影响"}},
        {"与货物有关的特许权使用费支付确认", New String() {"特许权使用费"}},
        {"公式定价确认", New String() {"公式定价"}},
        {"暂定价格确认", New String() {"暂定价格"}},
        {"跨境电商海外仓", New String() {"海外仓"}}
    }

    ''' <summary>
    ''' Same shape as the head list: each key is a target field name and its array lists extra
    ''' labels. The same alias text, such as 序号 or 目的地, may appear in several sections because each
    ''' section expands into its own table.
    ''' </summary>
    Private Shared _presetAliasGoods As New Dictionary(Of String, String()) From {
        {"项号", New String() {"序号"}},
        {"备案序号", New String() {"备案号"}},
        {"商品编号", New String() {"HS", "HS编码", "商品编码"}},
        {"监管类别名称", New String() {"监管类别"}},
        {"商品名称", New String() {"品名", "名称", "商品名"}},
        {"规格型号", New String() {"规格", "型号"}},
        {"成交数量", New String() {"数量"}},
        {"成交计量单位代码", New String() {"成交单位代码"}},
        {"成交计量单位", New String() {"成交单位"}},
        {"总价", New String() {"金额", "商品总价"}},
        {"币制代码", New String() {"币种代码"}},
        {"币制", New String() {"币种", "货币"}},
        {"法定第一数量", New String() {"法定数量", "法一数量"}},
        {"法定第一计量单位代码", New String() {"法定单位代码", "法一单位代码"}},
        {"法定第一计量单位", New String() {"法定单位", "法一单位"}},
        {"最终目的国_地区代码", New String() {"目的国代码", "最终目的国代码", "最终目的国（地区）代码"}},
        {"最终目的国_地区", New String() {"目的国名称", "最终目的国名称", "最终目的国_地区名称", "最终目的国（地区）"}},
        {"法定第二数量", New String() {"法二数量"}},
        {"法定第二计量单位代码", New String() {"法二单位代码"}},
        {"法定第二计量单位", New String() {"法二单位"}},
        {"原产国_地区代码", New String() {"原产国代码", "原产国（地区）代码"}},
        {"原产国_地区", New String() {"原产国", "原产国_地区名称", "原产国（地区）"}},
        {"征免方式", New String() {"征免"}},
        {"境内目的地_货源地代码", New String() {"货源地代码", "境内目的地代码", "境内货源地代码", "境内目的地_境内货源地代码"}},
        {"境内目的地_货源地", New String() {"货源地", "境内目的地", "境内货源地", "境内目的地_境内货源地"}},
        {"目的地代码_产地代码代码", New String() {"目的地代码", "产地代码"}},
        {"目的地代码_产地代码", New String() {"目的地", "产地"}},
        {"用途代码", New String() {"用途"}},
        {"货物属性代码", New String() {"货物属性"}}
    }

    Private Shared _presetAliasContainer As New Dictionary(Of String, String()) From {
        {"箱序号", New String() {"序号", "集装箱序号"}},
        {"集装箱规格代码", New String() {"箱规格代码", "规格代码"}},
        {"集装箱规格", New String() {"箱规格", "规格"}},
        {"集装箱号", New String() {"箱号", "柜号"}},
        {"自重_KG", New String() {"自重", "箱重"}},
        {"商品项号关系", New String() {"项号关系"}},
        {"拼箱标识代码", New String() {"拼箱标志代码"}},
        {"拼箱标识", New String() {"拼箱标志", "拼箱"}}
    }

    Private Shared _presetAliasLicense As New Dictionary(Of String, String()) From {
        {"单据序号", New String() {"序号"}},
        {"统一编号", New String() {"CIQ编号"}},
        {"类别编号", New String() {"单据类别编号"}},
        {"类别", New String() {"单据类别"}},
        {"单据编号", New String() {"文件编号"}},
        {"文件名称", New String() {"文件名"}},
        {"文件路径", New String() {"路径"}},
        {"文件类型", New String() {"类型"}},
        {"下载单据编号", New String() {"下载编号"}}
    }

    ''' <summary>
    ''' Here 品名 and 总价 lead to the tax-specific fields, independently of the Goods table, where 品名
    ''' leads to 商品名称.
    ''' </summary>
    Private Shared _presetAliasTax As New Dictionary(Of String, String()) From {
        {"税单项号", New String() {"项号"}},
        {"税单商品名称", New String() {"税单品名", "品名"}},
        {"税单总价", New String() {"税额", "总价"}},
        {"税单币制", New String() {"币制", "税单币别"}},
        {"税种税额列表", New String() {"税额列表", "税种列表"}}
    }

    ''' <summary>
    ''' Short forms such as 栏3 stand for column labels such as 第3栏.
    ''' </summary>
    Private Shared _presetAliasElement As New Dictionary(Of String, String()) From {
        {"出口享惠情况代码", New String() {"享惠代码"}},
        {"出口享惠情况", New String() {"享惠情况"}},
        {"第3栏", New String() {"栏3"}},
        {"第4栏", New String() {"栏4"}},
        {"第5栏", New String() {"栏5"}},
        {"第6栏", New String() {"栏6"}},
        {"第7栏", New String() {"栏7"}},
        {"第8栏", New String() {"栏8"}}
    }

    Private Shared _presetAliasTrnHead As New Dictionary(Of String, String()) From {
        {"申报地海关代码", New String() {"申报地代码"}},
        {"申报地海关", New String() {"申报地"}},
        {"境内运输工具编号", New String() {"工具编号", "编号"}},
        {"境内运输工具名称", New String() {"工具名称", "火车编号", "车板号"}},
        {"境内运输工具航次", New String() {"工具航次", "航次"}}
    }

    ''' <summary>
    ''' 境内运输工具名称 is an alias of 运输工具编号 here, while TrnHead and TrnContainer use it as a field name
    ''' of their own. Each section's lookups only see their own table.
    ''' </summary>
    Private Shared _presetAliasTrnBill As New Dictionary(Of String, String()) From {
        {"提运单序号", New String() {"序号"}},
        {"进出境运输方式代码", New String() {"运输方式代码"}},
        {"进出境运输方式", New String() {"运输方式"}},
        {"运输工具编号", New String() {"工具编号", "火车编号", "车板号", "境内运输工具名称"}},
        {"运输工具英文名", New String() {"工具英文名", "车名"}},
        {"航次/车次/班次", New String() {"航次", "车次", "班次", "航次号", "车次号", "班次号"}},
        {"提单号", New String() {"提运单号", "运单号"}},
        {"进出境日期", New String() {"进出口日期", "日期"}}
    }

    Private Shared _presetAliasTrnContainer As New Dictionary(Of String, String()) From {
        {"提运单序号", New String() {"序号"}},
        {"集装箱号", New String() {"箱号"}},
        {"集装箱规格", New String() {"规格"}},
        {"境内运输工具名称", New String() {"工具名称", "火车编号", "车板号"}},
        {"运输工具实际重量（车重）", New String() {"重量", "车重"}}
    }

    ''' <summary>
    ''' 商品序号 lists itself as an alias, so expansion simply writes the same self entry twice, and
    ''' GetAliasMap skips it.
    ''' </summary>
    Private Shared _presetAliasTrnGoods As New Dictionary(Of String, String()) From {
        {"提运单序号", New String() {"序号"}},
        {"商品序号", New String() {"商品序号"}},
        {"商品编码", New String() {"HS", "HS编码"}},
        {"品名及规格", New String() {"品名"}},
        {"价格", New String() {"金额"}}
    }

    Private Shared _presetAliasTrnContaGoods As New Dictionary(Of String, String()) From {
        {"提运单序号", New String() {"序号"}},
        {"集装箱序号", New String() {"装箱序号"}},
        {"商品序号", New String() {"商品序号"}},
        {"集装箱号", New String() {"箱号"}},
        {"商品件数", New String() {"件数"}},
        {"商品毛重（KG）", New String() {"商品毛重", "毛重"}}
    }

    Private Shared _presetAliasTrnQueryForm As New Dictionary(Of String, String()) From {
        {"进出口标志选项", New String() {"进出口选项"}},
        {"进出口标志代码", New String() {"进出口代码"}},
        {"进出口标志", New String() {"进出口"}},
        {"起时间", New String() {"起日期", "起始日期", "开始日期"}},
        {"止时间", New String() {"止日期", "终止日期", "结束日期"}},
        {"提运单号选项", New String() {"提单号选项", "运单号选项"}},
        {"提运单号", New String() {"提单号", "运单号"}},
        {"集装箱号选项", New String() {"箱号选项"}},
        {"集装箱号", New String() {"箱号"}}
    }

    ''' <summary>
    ''' Both 进口 and 出口 lead to the single field 进口/出口.
    ''' </summary>
    Private Shared _presetAliasTrnQueryList As New Dictionary(Of String, String()) From {
        {"主管海关", New String() {"主管"}},
        {"口岸海关", New String() {"口岸"}},
        {"进口/出口", New String() {"进出口", "进口出口", "进口", "出口"}},
        {"境内运输方式", New String() {"运输方式"}},
        {"境内运输工具名称", New String() {"工具名称"}}
    }

    ' ==========================================
    ' 别名字典：键=别名（含字段名本身），值=主字典中文名
    ' ==========================================
    Private Shared _aliasHead As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' All tables use OrdinalIgnoreCase, so HS, hs and Hs resolve alike. They start empty and are
    ''' filled by the Shared constructor below.
    ''' </summary>
    Private Shared _aliasGoods As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared _aliasContainer As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared _aliasLicense As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared _aliasTax As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared _aliasElement As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared _aliasTrnHead As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared _aliasTrnBill As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared _aliasTrnContainer As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared _aliasTrnGoods As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared _aliasTrnContaGoods As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared _aliasTrnQueryForm As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private Shared _aliasTrnQueryList As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Runs once, before first use of the class's Shared members. Each call fills one section's
    ''' table; sections 0 and 18–20 get none.
    ''' </summary>
    Shared Sub New()
        ExpandPresetAliases(_presetAliasHead, _aliasHead)
        ExpandPresetAliases(_presetAliasGoods, _aliasGoods)
        ExpandPresetAliases(_presetAliasContainer, _aliasContainer)
        ExpandPresetAliases(_presetAliasLicense, _aliasLicense)
        ExpandPresetAliases(_presetAliasTax, _aliasTax)
        ExpandPresetAliases(_presetAliasElement, _aliasElement)
        ExpandPresetAliases(_presetAliasTrnHead, _aliasTrnHead)
        ExpandPresetAliases(_presetAliasTrnBill, _aliasTrnBill)
        ExpandPresetAliases(_presetAliasTrnContainer, _aliasTrnContainer)
        ExpandPresetAliases(_presetAliasTrnGoods, _aliasTrnGoods)
        ExpandPresetAliases(_presetAliasTrnContaGoods, _aliasTrnContaGoods)
        ExpandPresetAliases(_presetAliasTrnQueryForm, _aliasTrnQueryForm)
        ExpandPresetAliases(_presetAliasTrnQueryList, _aliasTrnQueryList)
    End Sub

    ' 将预设别名展开为 别名 → 字段名（字段名本身也登记）
    Private Shared Sub ExpandPresetAliases(ByVal preset As Dictionary(Of String, String()), ByVal target As Dictionary(Of String, String))
        ' Writes the self entry first, then the aliases, all by indexer assignment. A repeated key
        ' therefore overwrites silently instead of throwing, and if a later field lists an earlier
        ' field's name or alias, that key ends up pointing at the later field.
        For Each kv As KeyValuePair(Of String, String()) In preset
            target(kv.Key) = kv.Key
            For Each aliasName As String In kv.Value
                target(aliasName) = kv.Key
            Next
        Next
    End Sub

    ' ==========================================
    ' 按 DataSection 分发的辅助函数
    ' ==========================================

    Private Function GetMainDictionaryBySection(ByVal sec As FieldMapping.DataSection) As Dictionary(Of String, String)
        ' Head has no case here because its table, FieldsHead, holds Import/Export pairs and
        ' cannot be returned as Dictionary(Of String, String). AddAlias and GetFieldMapWithAlias
        ' branch on Head themselves. Head, 0 and 18–20 return Nothing.
        Select Case sec
            Case FieldMapping.DataSection.Goods : Return FieldsGoods
            Case FieldMapping.DataSection.Container : Return FieldsContainer
            Case FieldMapping.DataSection.License : Return FieldsLicense
            Case FieldMapping.DataSection.Tax : Return FieldsTax
            Case FieldMapping.DataSection.Element : Return FieldsElement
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

    ''' <summary>
    ''' Returns the live Shared table, not a copy, so AddAlias writes through it and every later
    ''' lookup sees the change. Head is included here, unlike in the main-table helper, while 0 and
    ''' 18–20 give Nothing.
    ''' </summary>
    Private Function GetAliasDictionaryBySection(ByVal sec As FieldMapping.DataSection) As Dictionary(Of String, String)
        Select Case sec
            Case FieldMapping.DataSection.Head : Return _aliasHead
            Case FieldMapping.DataSection.Goods : Return _aliasGoods
            Case FieldMapping.DataSection.Container : Return _aliasContainer
            Case FieldMapping.DataSection.License : Return _aliasLicense
            Case FieldMapping.DataSection.Tax : Return _aliasTax
            Case FieldMapping.DataSection.Element : Return _aliasElement
            Case FieldMapping.DataSection.TrnHead : Return _aliasTrnHead
            Case FieldMapping.DataSection.TrnBill : Return _aliasTrnBill
            Case FieldMapping.DataSection.TrnContainer : Return _aliasTrnContainer
            Case FieldMapping.DataSection.TrnGoods : Return _aliasTrnGoods
            Case FieldMapping.DataSection.TrnContaGoods : Return _aliasTrnContaGoods
            Case FieldMapping.DataSection.TrnQueryForm : Return _aliasTrnQueryForm
            Case FieldMapping.DataSection.TrnQueryList : Return _aliasTrnQueryList
            Case Else : Return Nothing
        End Select
    End Function

End Class
