' Supplies the fixed column-header rows for each worksheet of the two export modes, and finds an
' already open Excel workbook whose sheets and header cell match a requested mode.
' SD_FindWbViaWindows drives the search. SD_CollectApps gathers candidate Application objects from
' window handles (SD_CollectOmHwnds plus AccessibleObjectFromWindow) and from the Running Object
' Table, keeping only those whose Workbooks can be read by SD_ProbeWbCount. WorkbookHasAllSheets
' then tests each workbook of each candidate, checking its sheet names and reading cell B1 of 表头数据
' to tell the modes apart. Every COM reference taken along the way goes to ReleaseComObject,
' except the matching workbook, which passes to the caller; rejections and probe results are
' appended to a log through SD_Log and OWB_Log.
Imports System.Reflection
Imports System.Runtime.InteropServices.ComTypes
Namespace ExcelHelper
Partial Public Class ExcelHelper
    Implements IExcelHelper

    ''' <summary>
    ''' Fixed log file used by SD_Log; its folder is created on demand before each append.
    ''' </summary>
    Private Const SD_LogPath As String = "C:\temp\eh_DebugLog.log"
    ''' <summary>
    ''' Object id -16 written as an unsigned value; passed to AccessibleObjectFromWindow to ask for
    ''' the window's native object model instead of an accessibility object.
    ''' </summary>
    Private Const OBJID_NATIVEOM As UInteger = &HFFFFFFF0UI

    ''' <summary>
    ''' 按模式（报关单 / 核注清单）返回各工作表的表头列名。
    ''' </summary>
    Private Shared Function SD_GetSheetHeaders(sheetName As String, mode As String) As String()
        ' The mode must equal 核注清单 exactly and ordinally. Any other text, including unnormalized
        ' input such as " 核注 ", falls through to the 报关单 tables below, so callers should pass the
        ' result of SD_NormalizeMode.
        If String.Equals(mode, "核注清单", StringComparison.Ordinal) Then
            ' Each array is built fresh per call, and its index order is the sheet's column order,
            ' so inserting or removing an entry shifts every later column.
            Select Case sheetName
                Case "表头数据"
                    Return {"序号",
                        "功能模块",
                        "报关单统一编号",
                        "",
                        "预录入统一编号",
                        "清单编号*",
                        "清单类型*",
                        "手(账)册编号*",
                        "经营单位编码",
                        "经营单位社会信用代码*",
                        "经营单位名称*",
                        "加工单位编码",
                        "加工单位社会信用代码*",
                        "加工单位名称*",
                        "申报单位编码",
                        "申报单位社会信用代码*",
                        "申报单位名称",
                        "录入单位编码",
                        "录入单位社会信用代码",
                        "录入单位名称",
                        "企业内部编号*",
                        "录入日期",
                        "清单申报日期*",
                        "料件、成品标志*",
                        "监管方式*",
                        "运输方式*",
                        "进境关别*",
                        "主管海关",
                        "核扣标志*",
                        "启运国(地区)",
                        "清单进出卡口状态",
                        "申报表编号",
                        "流转类型*",
                        "报关标志",
                        "报关类型",
                        "报关单类型",
                        "对应报关单编号",
                        "对应报关单申报单位编码",
                        "对应报关单申报单位社会信用代码",
                        "对应报关单申报单位名称",
                        "关联报关单编号",
                        "关联清单编号",
                        "关联手(账)册备案号",
                        "关联报关单境内收发货人编号",
                        "关联报关单境内收发货人社会信用代码",
                        "关联报关单境内收发货人名称",
                        "关联报关单生产销售(消费使用)单位编码",
                        "关联报关单生产销售(消费使用)社会信用代码",
                        "关联报关单生产销售(消费使用)单位名称",
                        "关联报关单申报单位编码",
                        "关联报关单申报单位社会信用代码",
                        "关联报关单申报单位名称",
                        "报关单申报日期",
                        "备注",
                        "报关单草稿(备注)"}
                ' Item rows of the 核注清单 export. The two blank positions after 经营单位名称 push 序号 to
                ' the eighth column.
                Case "表体数据"
                    Return {"总序号",
                        "功能模块",
                        "预录入统一编号",
                        "清单编号*",
                        "经营单位名称",
                        "",
                        "",
                        "序号",
                        "备案序号",
                        "商品料号",
                        "报关单商品序号",
                        "流转申报表序号",
                        "商品编码",
                        "商品名称",
                        "规格型号",
                        "申报计量单位",
                        "法定计量单位",
                        "法定第二计量单位",
                        "原产国(地区)",
                        "最终目的国(地区)",
                        "企业申报单价",
                        "企业申报总价",
                        "币制",
                        "修改标志",
                        "法定数量",
                        "第二法定数量",
                        "重量比例因子",
                        "第一比例因子",
                        "第二比例因子",
                        "申报数量",
                        "毛重",
                        "净重",
                        "征免方式",
                        "单耗版本号",
                        "归类标志",
                        "自动备案序号"}
                ' Composed from the 表头数据 array rather than written out, so edits to that array
                ' flow into the merged layout.
                Case "合并导出数据"
                    ' 表头（首列改为总序号）+ 两个空列 +「表体数据：」区段头 + 表体（33列）
                    Dim HDR = SD_GetSheetHeaders("表头数据", "核注清单")
                    ' Kept separate from 表体数据. It starts with 票序号 in place of 总序号 and drops 功能模块
                    ' and the two blank positions, leaving 33 labels.
                    Dim BodyHdr = {
                        "票序号", "预录入统一编号", "清单编号*", "经营单位名称",
                        "序号", "备案序号", "商品料号", "报关单商品序号",
                        "流转申报表序号", "商品编码", "商品名称", "规格型号",
                        "申报计量单位", "法定计量单位", "法定第二计量单位",
                        "原产国(地区)", "最终目的国(地区)", "企业申报单价", "企业申报总价", "币制",
                        "修改标志", "法定数量", "第二法定数量", "重量比例因子",
                        "第一比例因子", "第二比例因子", "申报数量", "毛重", "净重",
                        "征免方式", "单耗版本号", "归类标志", "自动备案序号"}
                    Dim banner = {"", "", "表体数据："}
                    ' The bound is an upper index, so the length is HDR.Length + banner.Length +
                    ' BodyHdr.Length. With 55 head labels, 3 banner cells and 33 body labels, this
                    ' declares out(90), which gives 91 slots.
                    Dim out(HDR.Length - 1 + banner.Length + BodyHdr.Length) As String
                    ' The head's 序号 column becomes 总序号 in the merged layout.
                    out(0) = "总序号"
                    ' Skips HDR(0) because slot 0 already holds 总序号; HDR(1..54) land in
                    ' out(1..54).
                    Array.Copy(HDR, 1, out, 1, HDR.Length - 1)
                    ' The banner fills out(55..57), which puts the 表体数据： label in the third cell
                    ' after the last head column.
                    Array.Copy(banner, 0, out, HDR.Length, banner.Length)
                    ' Body labels fill out(58..90), up to the final slot, so every slot is
                    ' written.
                    Array.Copy(BodyHdr, 0, out, HDR.Length + banner.Length, BodyHdr.Length)
                    Return out
                ' The row has two groups: columns up to listStat, then a run of blank positions,
                ' then further 预录入统一编号, 企业内部编号 and 关联 columns. The blank positions keep those
                ' later columns at fixed indexes.
                Case "快速登记本"
                    Return {"序号",
                        "功能模块",
                        "",
                        "",
                        "预录入统一编号",
                        "清单编号",
                        "清单类型",
                        "手(账)册编号",
                        "数据状态",
                        "申报类型",
                        "核扣标志",
                        "企业内部编号",
                        "经营单位名称",
                        "加工单位名称",
                        "进出口口岸",
                        "监管方式",
                        "报关标志",
                        "报关类型",
                        "申报日期",
                        "报关单统一编号",
                        "对应报关单编号",
                        "关联报关单编号",
                        "jImpExpMarkCd",
                        "listStat",
                        "",
                        "",
                        "",
                        "",
                        "预录入统一编号",
                        "企业内部编号",
                        "关联清单编号",
                        "关联手(账)册备案号"}
            End Select
            ' Sheet names with no layout in this mode get a single 序号 column rather than Nothing,
            ' so callers can always read element 0.
            Return {"序号"}
        End If

        ' Reached for 报关单 and for every mode string other than the exact 核注清单 text.
        Select Case sheetName
            Case "表头数据"
                ' One label carries a trailing tab (特殊业务标识 & vbTab), so any exact-text comparison
                ' against this header row must include that tab.
                Return {
                    "序号",
                    "统一编号",
                    "预录入编号",
                    "海关编号",
                    "申报日期",
                    "进出口标识",
                    "申报地海关",
                    "进_出境关别",
                    "备案号",
                    "合同协议号",
                    "进_出口日期",
                    "境内收发货人代码",
                    "境内收发货人海关代码",
                    "境内收发货人名称",
                    "境内收发货人名称（外文）",
                    "境内收发货人检验检疫编码",
                    "境外发货人代码",
                    "境外收发货人名称（外文）",
                    "境外收发货人地址",
                    "境外收发货人名称（中文）",
                    "消费使用_生产销售单位代码",
                    "消费使用_生产销售单位海关代码",
                    "消费使用_生产销售单位名称",
                    "消费使用_生产销售单位检验检疫代码",
                    "申报单位代码",
                    "申报单位海关代码",
                    "申报单位名称",
                    "申报单位检验检疫代码",
                    "运输方式",
                    "运输工具名称",
                    "航次号",
                    "提运单号",
                    "监管方式",
                    "征免性质",
                    "许可证号",
                    "启运国_运抵国(地区)",
                    "经停港_指运港",
                    "成交方式",
                    "运费标识",
                    "运费数值",
                    "运费币制",
                    "保费标识",
                    "保费数值",
                    "保费币制",
                    "杂费标识",
                    "杂费数值",
                    "杂费币制",
                    "件数",
                    "包装种类",
                    "毛重（KG）",
                    "净重（KG）",
                    "贸易国别(地区)",
                    "集装箱数",
                    "随附单证",
                    "入境_离境口岸",
                    "货物存放地点",
                    "启运港",
                    "启运日期",
                    "报关单类型",
                    "标记唛码",
                    "备注",
                    "商品名称（总）",
                    "商品项数",
                    "商品总价",
                    "商品币制",
                    "集装箱号",
                    "清单类型",
                    "特殊业务标识" & vbTab,
                    "领证机关",
                    "口岸检验检疫机关",
                    "B_L号",
                    "目的地海关",
                    "关联号码",
                    "关联理由",
                    "原箱运输",
                    "所需单证",
                    "境内收发货人名称(外文)",
                    "境外收发货人名称(中文)",
                    "境外发货人地址",
                    "卸毕日期",
                    "商品英文名称",
                    "使用人",
                    "特殊通过模式-转关",
                    "特殊关系确认",
                    "价格影响确认",
                    "与货物有关的特许权使用费支付确认",
                    "关联报关单号",
                    "公式定价确认",
                    "暂定价格确认",
                    "货场代码",
                    "税单无纸化",
                    "", "水运中转", "自报自享", "担保验放", "跨境电商海外仓",
                    "组合港",
                    "",
                    "重复关单",
                    "报关状态",
                    "辅助编号"
                }
            Case "表体数据"
                Return {
                    "序号",
                    "统一编号",
                    "海关编号",
                    "提运单号",
                    "收发货人中文名称",
                    "项号",
                    "商品标志号（型号等）",
                    "备案序号",
                    "商品编号",
                    "监管类别名称",
                    "商品名称",
                    "规格型号",
                    "成交数量",
                    "成交计量单位",
                    "单价",
                    "总价",
                    "币制",
                    "法定第一数量",
                    "法定第一计量单位",
                    "加工成品单耗版本号",
                    "货号",
                    "最终目的国（地区）",
                    "法定第二数量",
                    "法定第二计量单位",
                    "原产国（地区）",
                    "原产地区代码",
                    "境内目的地_境内货源地",
                    "目的地代码_产地代码",
                    "征免方式",
                    "货物属性代码",
                    "检验检疫货物规格",
                    "用途代码",
                    "非危险货物",
                    "UN编号",
                    "危险类别",
                    "包装类别",
                    "包装UN标记",
                    "产品资质",
                    "许可证VIN信息",
                    "保质期",
                    "境外生产企业",
                    "货物规格",
                    "货物型号",
                    "货物品牌",
                    "生产日期",
                    "生产批次",
                    "优惠贸易协定享惠",
                    "监管要求",
                    "检疫要求",
                    "合计税额",
                    "商品项税额",
                    "禁限管制识别码",
                    "禁限管制申报要素",
                    "辅助编号"
                }
            ' Written out in full rather than composed from 表头数据 and 表体数据. Some labels differ from
            ' those arrays, for example 英文 in place of 外文 and 运费币制代码 in place of 运费币制. The 逻辑判断结果
            ' and 单重 columns appear only here, so a change to one list is not reflected in the
            ' others.
            Case "合并导出数据"
                Return {
                    "序号",
                    "统一编号",
                    "预录入编号",
                    "海关编号",
                    "申报日期",
                    "进出口标识",
                    "申报地海关",
                    "进_出境关别",
                    "备案号",
                    "合同协议号",
                    "进_出口日期",
                    "境内收发货人代码",
                    "境内收发货人海关代码",
                    "境内收发货人名称",
                    "境内收发货人名称（英文）",
                    "境内收发货人检验检疫编码",
                    "境外发货人代码",
                    "境外收发货人名称（英文）",
                    "境外收发货人地址",
                    "境外收发货人名称（中文）",
                    "消费使用_生产销售单位代码",
                    "消费使用_生产销售单位海关代码",
                    "消费使用_生产销售单位名称",
                    "消费使用_生产销售单位检验检疫代码",
                    "申报单位代码",
                    "申报单位海关代码",
                    "申报单位名称",
                    "申报单位检验检疫代码",
                    "运输方式",
                    "运输工具名称",
                    "航次号",
                    "提运单号",
                    "监管方式",
                    "征免性质",
                    "许可证号",
                    "启运国_运抵国(地区)",
                    "经停港_指运港",
                    "成交方式",
                    "运费标识",
                    "运费数值",
                    "运费币制代码",
                    "保费标识",
                    "保费数值",
                    "保费币制代码",
                    "杂费标识",
                    "杂费数值",
                    "杂费币制代码",
                    "件数",
                    "包装种类",
                    "毛重（KG）",
                    "净重（KG）",
                    "贸易国别(地区)",
                    "集装箱数",
                    "随附单证",
                    "入境_离境口岸",
                    "存放地点",
                    "启运港",
                    "启运日期",
                    "报关单类型",
                    "标记唛码",
                    "备注",
                    "商品名称（总）",
                    "商品项数",
                    "商品总价",
                    "商品币制",
                    "集装箱号",
                    "清单类型",
                    "检验检疫受理机关",
                    "领证机关",
                    "口岸检验检疫机关",
                    "B_L号",
                    "目的地海关",
                    "关联号码",
                    "关联理由",
                    "原箱运输",
                    "所需单证",
                    "境内收发货人名称(外文)",
                    "境外收发货人名称(中文)",
                    "境外发货人地址",
                    "卸毕日期",
                    "商品英文名称",
                    "使用人",
                    "特殊通过模式-转关",
                    "特殊关系确认",
                    "价格影响确认",
                    "与货物有关的特许权使用费支付确认",
                    "关联报关单号",
                    "公式定价确认",
                    "暂定价格确认",
                    "货场代码",
                    "税单无纸化",
                    "自主报税",
                    "水运中转", "自报自缴", "担保验放", "跨境电商海外仓",
                    "表体：票序号",
                    "项号",
                    "商品标志号（型号等）",
                    "备案序号",
                    "商品编号",
                    "监管类别名称",
                    "商品名称",
                    "规格型号",
                    "成交数量",
                    "成交计量单位",
                    "单价",
                    "总价",
                    "币制",
                    "法定第一数量",
                    "法定第一计量单位",
                    "加工成品单耗版本号",
                    "货号",
                    "最终目的国（地区）",
                    "法定第二数量",
                    "法定第二计量单位",
                    "原产国（地区）",
                    "原产地区代码",
                    "境内目的地_境内货源地",
                    "目的地代码_产地代码",
                    "征免方式",
                    "货物属性代码",
                    "检验检疫货物规格",
                    "用途代码",
                    "非危险货物",
                    "UN编号",
                    "危险类别",
                    "包装类别",
                    "包装UN标记",
                    "产品资质",
                    "许可证VIN信息",
                    "保质期",
                    "境外生产企业",
                    "货物规格",
                    "货物型号",
                    "货物品牌",
                    "生产日期",
                    "生产批次",
                    "优惠贸易协定享惠",
                    "监管要求",
                    "检疫要求",
                    "合计税额",
                    "商品项税额",
                    "逻辑判断结果",
                    "单重（逻辑判断用）",
                    "禁限管制识别码",
                    "禁限管制申报要素",
                    "辅助编号"
                }
            Case "快速登记本"
                ' The 审单结论 label embeds vbLf, so that header cell shows two lines. 报关单回执： starts
                ' the receipt section of the row.
                Return {
                    "序号",
                    "统一编号",
                    "海关编号",
                    "境内收发货人",
                    "境内收发货人18位社会信用代码",
                    "提运单号",
                    "进出口日期",
                    "监管方式",
                    "合同协议号",
                    "商品项数",
                    "运输工具名称",
                    "报关状态",
                    "申报单位名称",
                    "进出口标志",
                    "申报地海关",
                    "入境/离境口岸",
                    "贸易国（地区）",
                    "集装箱数（标箱）",
                    "验证字符",
                    "报关单类型",
                    "申报日期",
                    "是否查验",
                    "备注",
                    "报关单回执：",
                    "放行时间",
                    "放行通知书编号",
                    "审结通知书编号",
                    "查验通知书编号",
                    "查验回执时间",
                    "审单结论" & vbLf & "（抽批抽中）",
                    "退单/不受理",
                    "补传随附单证",
                    "检验检疫编号",
                    "取证领取密码",
                    "取证收单时间",
                    "入库时间",
                    "删单记录",
                    "结关时间",
                    "准予进卡通知书"
                }
        End Select
        ' Same single-column fallback as the 核注清单 branch, for sheet names with no layout.
        Return {"序号"}
    End Function

    ''' <summary>
    ''' 把传入的模式参数规整为 "报关单" / "核注清单"。
    ''' 文本含"核注"判定为核注清单，否则报关单。
    ''' </summary>
    Private Shared Function SD_NormalizeMode(mode As Object) As String
        ' Missing is Reflection.Missing, the placeholder for an omitted optional argument; it and
        ' Nothing both default to 报关单.
        If mode Is Nothing OrElse TypeOf mode Is Missing Then Return "报关单"
        Try
            ' CStr can throw for a value with no string conversion; the Catch below then returns
            ' 报关单 instead of propagating the error.
            Dim s = CStr(mode).Trim()
            If s = "" Then Return "报关单"
            ' A substring test, so "核注清单", " 核注 " and "xx核注yy" all map to 核注清单, while 报关单 or any
            ' other text maps to 报关单.
            If s.IndexOf("核注", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "核注清单"
            Return "报关单"
        Catch
            Return "报关单"
        End Try
    End Function

    ''' <summary>
    ''' 合规簿检查：必需表名是否齐全、「表头数据」B1 判定的模式是否等于期望模式。
    ''' 任一不符并记日志 → 返回 False。
    ''' </summary>
    Private Function WorkbookHasAllSheets(wb As Object, required As HashSet(Of String), mode As String) As Boolean
        ' Returns False for any failure: a null workbook, Worksheets throwing, a missing sheet, a
        ' mode mismatch, or an exception while reading B1.
        If wb Is Nothing Then Return False
        Dim ws As Object = Nothing
        Try
            ws = wb.Worksheets
            ' An ordinal set, so sheet names must match the entries in required exactly, including
            ' case.
            Dim actual As New HashSet(Of String)(StringComparer.Ordinal)
            Dim cnt As Integer = ws.Count
            ' The Worksheets collection is indexed from 1 to Count. Each sheet object is released
            ' right after its name is read.
            For i As Integer = 1 To cnt
                Dim s As Object = Nothing
                Try
                    s = ws.Item(i)
                    actual.Add(CStr(s.Name))
                Finally
                    ReleaseComObject(s)
                End Try
            Next
            ' An empty required set passes this check, leaving the mode test below to decide.
            For Each n In required
                If Not actual.Contains(n) Then
                    Try
                        ' The name read is wrapped so that a failing property cannot change the
                        ' False result; logging here is best effort.
                        Dim wbName As String = CStr(wb.Name)
                        SD_Log("合规簿拒绝：[" & wbName & "] 缺表 " & n & "（需 " & mode & " 模式）")
                    Catch
                    End Try
                    Return False
                End If
            Next
            Dim sh As Object = Nothing
            Try
                ' Looked up by name regardless of required. If 表头数据 is absent, Item throws and the
                ' inner Catch logs and returns False.
                sh = ws.Item("表头数据")
                ' Row 1, column 2 is B1. In SD_GetSheetHeaders the 核注清单 head row has 功能模块 in its
                ' second column, while the 报关单 row has 统一编号, which is why this cell separates the
                ' modes.
                Dim cell As Object = sh.Cells(1, 2)
                Dim cv As Object = Nothing
                Try
                    cv = cell.Value2
                Finally
                    ReleaseComObject(cell)
                End Try
                Dim cell0 As String = If(cv Is Nothing, "", CStr(cv).Trim())
                ' Example: B1 = "功能模块" gives 核注清单, while B1 = "统一编号" or an empty cell gives 报关单.
                ' The match is a substring test, so extra text around the label still counts.
                Dim derived As String = If(cell0.IndexOf("功能模块", StringComparison.Ordinal) >= 0, "核注清单", "报关单")
                If Not String.Equals(derived, mode, StringComparison.Ordinal) Then
                    Try
                        Dim wbName As String = CStr(wb.Name)
                        SD_Log("合规簿拒绝：[" & wbName & "] B1=[" & cell0 & "] 判定=" & derived & " 需=" & mode)
                    Catch
                    End Try
                End If
                ' The mismatch was logged just above. The result is computed before the Finally
                ' releases sh.
                Return String.Equals(derived, mode, StringComparison.Ordinal)
            Catch ex As Exception
                SD_Log("合规簿检查异常：模式核对 " & ex.Message)
                Return False
            Finally
                ReleaseComObject(sh)
            End Try
        Catch
            ' Catches failures outside the mode check, such as Worksheets, Count or Item(i)
            ' throwing.
            Return False
        Finally
            ReleaseComObject(ws)
        End Try
    End Function

    ''' <summary>
    ''' Appends one timestamped line with millisecond resolution per call. Every exception is
    ''' swallowed, so a logging failure never reaches the caller.
    ''' </summary>
    Private Sub SD_Log(msg As String)
        Try
            Dim d As String = System.IO.Path.GetDirectoryName(SD_LogPath)
            If Not System.IO.Directory.Exists(d) Then System.IO.Directory.CreateDirectory(d)
            System.IO.File.AppendAllText(SD_LogPath, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & msg & Environment.NewLine)
        Catch
        End Try
    End Sub

    ' ==================== 窗口枚举 + Workbook 探测 ====================

    ''' <summary>枚举窗口，把句柄收集到 hwnds。</summary>
    Private Shared Sub SD_CollectOmHwnds(hwnds As System.Collections.Generic.List(Of IntPtr))
        ' The caller's list is shared by reference with the worker, so entries added by its
        ' callback appear in hwnds. The count is logged even when EnumWindows throws.
        Dim w As New SD_Win32Worker() With {.Hwnds = hwnds}
        Dim cb As New SD_EnumWindowsProc(AddressOf w.Callback)
        Try
            EnumWindows(cb, IntPtr.Zero)
        Catch
        End Try
        OWB_Log("收集句柄：顶层+子窗共=" & w.Hwnds.Count)
    End Sub

    ''' <summary>
    ''' 读取对象的 Workbooks 数量并列出各簿名称（隐藏的加标记）；Workbooks 不可达时返回 -1。
    ''' </summary>
    Private Shared Function SD_ProbeWbCount(obj As Object, Optional ByRef names As String = "") As Integer
        ' Returns -1 when Workbooks is Nothing or any call on obj throws. This is how
        ' SD_CollectApps rejects objects without a Workbooks collection; otherwise it returns the
        ' count and fills names.
        Dim ws As Object = Nothing
        Try
            ws = obj.Workbooks
            If ws Is Nothing Then
                Return -1
            End If

            ' Example: two books, the second with a hidden first window, yield names "=2
            ' [A][B(隐)]" and a return value of 2.
            Dim c As Integer = ws.Count
            Dim sb As New System.Text.StringBuilder()
            For i As Integer = 1 To c
                Dim item As Object = Nothing
                Try
                    item = ws.Item(i)
                    Dim tag As String = ""
                    Dim wins As Object = Nothing
                    Dim win As Object = Nothing
                    Try
                        ' A hidden book is one whose window is hidden.
                        wins = item.Windows
                        win = wins.Item(1)
                        If Not CBool(win.Visible) Then tag = "(隐)"
                    Catch
                    Finally
                        ReleaseComObject(win)
                        ReleaseComObject(wins)
                    End Try
                    sb.Append("[" & CStr(item.Name) & tag & "]")
                Catch
                    ' A book whose Name cannot be read is listed as [?], and the loop moves on to
                    ' the next book.
                    sb.Append("[?]")
                Finally
                    ReleaseComObject(item)
                End Try
            Next
            names = "=" & c & " " & sb.ToString()
            Return c
        Catch
            Return -1
        Finally
            ReleaseComObject(ws)
        End Try
    End Function

    ''' <summary>
    ''' 把所有可达的 Excel.Application 实例汇总到 List(Of Object) 中返回给调用方。
    ''' 双通道：
    '''   ① EnumWindows 遍历窗口，对每个句柄用 AccessibleObjectFromWindow(OBJID_NATIVEOM) 取 IDispatch；
    '''   ② ROT(Running Object Table) 枚举每条 moniker，取其对象。
    ''' 能读到 Workbooks 的对象才收录。
    ''' </summary>
    Private Shared Function SD_CollectApps() As List(Of Object)
        ' Errors in either pass are swallowed so the other pass still runs. No de-duplication is
        ' done, so an instance reached through several windows or through both passes is added
        ' once per hit.
        Dim apps As New List(Of Object)
        Try
            Dim hwnds As New List(Of IntPtr)
            SD_CollectOmHwnds(hwnds)
            For Each h As IntPtr In hwnds
                Try
                    ' The IDispatch interface id, so disp comes back as a late-bindable object.
                    Dim iid As System.Guid = New System.Guid("{00020400-0000-0000-C000-000000000046}")
                    Dim disp As Object = Nothing
                    ' hr 0 is S_OK. Windows that expose no native object model fail here and are
                    ' skipped.
                    Dim hr As Integer = AccessibleObjectFromWindow(h, OBJID_NATIVEOM, iid, disp)
                    If hr = 0 AndAlso disp IsNot Nothing Then
                        ' A workbook window yields a Window object; its Application is the instance.
                        Dim xl As Object = Nothing
                        Try
                            ' If the returned object has no readable Application property, xl
                            ' stays Nothing and the handle is skipped.
                            xl = disp.Application
                        Catch
                        End Try
                        Dim nm As String = ""
                        If xl IsNot Nothing AndAlso SD_ProbeWbCount(xl, nm) >= 0 Then
                            OWB_Log("OM 命中实例：簿" & nm)
                            apps.Add(xl)
                        End If
                    End If
                Catch
                End Try
            Next
        Catch
        End Try

        Try
            Dim bctx As Object = Nothing
            ' The bind context is used only to reach the Running Object Table.
            CreateBindCtx(0, bctx)
            Dim bc As IBindCtx = DirectCast(bctx, IBindCtx)
            Dim rot As IRunningObjectTable = Nothing
            bc.GetRunningObjectTable(rot)
            Dim enumMk As IEnumMoniker = Nothing
            rot.EnumRunning(enumMk)
            enumMk.Reset()

            Dim mk(0) As IMoniker
            ' A four-byte buffer for the fetched-count output of IEnumMoniker.Next.
            Dim pf As IntPtr = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(4)
            Dim total As Integer = 0
            ' Next returns 0 (S_OK) while it fetches a moniker and a nonzero code once the table
            ' is exhausted, which ends the loop.
            While enumMk.[Next](1, mk, pf) = 0
                total += 1
                Dim mn As String = ""
                ' The display name is used only for the log; a failure leaves it empty.
                Try : mk(0).GetDisplayName(bc, mk(0), mn) : Catch : End Try

                Dim odis As Object = Nothing
                ' Objects that cannot be fetched from the table are treated as absent.
                Try : rot.GetObject(mk(0), odis) : Catch : odis = Nothing : End Try

                If odis IsNot Nothing Then
                    Dim nm As String = ""
                    Dim c As Integer = SD_ProbeWbCount(odis, nm)
                    ' Any running object with a readable Workbooks collection counts as an
                    ' instance, whatever kind of object it is.
                    If c >= 0 Then
                        ' Display names are cut to 36 characters to keep log lines short.
                        OWB_Log("ROT 命中实例：簿" & nm & " " & If(mn.Length > 36, mn.Substring(0, 36), mn))
                        apps.Add(odis)
                    End If
                End If
            End While
            System.Runtime.InteropServices.Marshal.FreeCoTaskMem(pf)
            OWB_Log("ROT 枚举：条目=" & total)
        Catch ex As Exception
            ' Failures in the table walk are logged with the exception type. Apps gathered by the
            ' window pass are still returned.
            OWB_Log("ROT 枚举异常：" & ex.GetType().Name & " " & ex.Message)
        End Try

        OWB_Log("收集完成：真实例合计=" & apps.Count)
        Return apps
    End Function

    ''' <summary>
    ''' 在所有收集到的 Excel.Application 实例里，按顺序枚举 Workbooks，自带合规簿检查，
    ''' 返回首个满足全部条件的工作簿(IDispatch, 隐形与否不限)。
    ''' 出参 instCount：本次能读到 Workbooks 的实例总数，便于区分"零实例"与"有实例但无合规簿"。
    ''' </summary>
    Private Function SD_FindWbViaWindows(required As HashSet(Of String), mode As String, ByRef instCount As Integer) As Object
        ' Reset first so the caller sees 0 when no candidate could be gathered.
        instCount = 0
        Dim apps = SD_CollectApps()
        For i As Integer = 0 To apps.Count - 1
            Dim app As Object = apps(i)
            Dim kept As Boolean = False
            Try
                Try
                    Dim ws As Object = Nothing
                    Try
                        ws = app.Workbooks
                        ' Counted only after Workbooks is read, so a candidate whose Workbooks
                        ' call throws does not add to instCount.
                        instCount += 1
                        Dim cnt As Integer = ws.Count
                        For j As Integer = 1 To cnt
                            Dim w As Object = ws.Item(j)
                            Dim ok As Boolean = False
                            Try
                                ' ok decides ownership. A rejected workbook is released in the
                                ' Finally, while a matching one is kept for the caller.
                                If WorkbookHasAllSheets(w, required, mode) Then ok = True
                            Finally
                                If Not ok Then ReleaseComObject(w)
                            End Try
                            If ok Then
                                kept = True
                                ' Releases only the candidates after i; earlier ones were already
                                ' released by their own Finally. The app itself stays unreleased
                                ' because kept is True.
                                For k As Integer = i + 1 To apps.Count - 1
                                    ReleaseComObject(apps(k))
                                Next
                                ' Returning runs the inner Finally, which releases ws but neither
                                ' w nor app.
                                Return w
                            End If
                        Next
                    Finally
                        ReleaseComObject(ws)
                    End Try
                Catch
                End Try
            Finally
                ' Each non-matching candidate is released once its books are checked, including
                ' when an exception cut its book loop short.
                If Not kept Then ReleaseComObject(app)
            End Try
        Next
        ' Nothing with instCount 0 means no readable instance was found. Nothing with a positive
        ' instCount means instances exist but no book passed WorkbookHasAllSheets.
        Return Nothing
    End Function

End Class
End Namespace
