Imports System.Runtime.InteropServices

#Region "UrlCategory (单窗体单URL键-name)"
''' <summary>
''' 订单列表菜单项目键名分类，便于在无法直接取值情况下使用字符串
''' </summary>
<ComVisible(True)>
Public Enum UrlCategory As Integer

    ''' <summary> 未知 </summary>
    Unknown = 0

    ''' <summary> 进口报关单 </summary>
    ImportDec

    ''' <summary> 出口报关单 </summary>
    ExportDec

    ''' <summary> 进口两步报关单 </summary>
    ImportTwoStepDec

    ''' <summary> 出口两步报关单 </summary>
    ExportTwoStepDec

    ''' <summary> 报关回执列表 </summary>
    RecordList

    ''' <summary> 两步报关回执列表 </summary>
    RecordListTwoStep

    ''' <summary> 放行通知书 </summary>
    ReleaseNotice

    ''' <summary> 两步放行通知书 </summary>
    ReleaseNoticeTwoStep

    ''' <summary> 查验通知书 </summary>
    InspectionNotice

    ''' <summary> 审单通知书 </summary>
    ReviewNotice

    ''' <summary> 两步审单通知书 </summary>
    ReviewNoticeTwoStep

    ''' <summary> 审价通知书 </summary>
    ExamineNotice

    ''' <summary> 两步审价通知书 </summary>
    ExamineNoticeTwoStep

    ''' <summary> 附单证 </summary>
    Attachment

    ''' <summary> 进入出境卡申领 </summary>
    EntryCard

    ''' <summary> 出境转关 </summary>
    ExitTransit

    ''' <summary> 电子委托书 </summary>
    ElectronicEntrust

    ''' <summary> 退税 </summary>
    TaxRefund

    ''' <summary> 商品附件管理 </summary>
    GoodsAppendix

    ''' <summary> 集装箱附件管理 </summary>
    ContainerAppendix

    ''' <summary> 海关附件管理 </summary>
    CiqAppendix

    ''' <summary> 登录页 </summary>
    LoginPage

    ''' <summary> 商品申报 </summary>
    GoodsDeclare

    ''' <summary> 商品申报重庆系统 </summary>
    GoodsDeclareChongqing

    ''' <summary> 缴税查询 </summary>
    TaxPayment

    ''' <summary> 转关查询 </summary>
    Transit

    ''' <summary> 保税区查询 </summary>
    SpecialArea

    ''' <summary> 手册查询 </summary>
    Manual

    ''' <summary> 帐册查询 </summary>
    AccountBook

    ''' <summary> 保税物流查询 </summary>
    BondedLogistics

    ''' <summary> 减免查询 </summary>
    Reduction

    ''' <summary> 修撤查询 </summary>
    ModifyCancel

    ''' <summary> 跨境进口查询 </summary>
    CrossImport

    ''' <summary> 跨境出口查询 </summary>
    CrossExport

    ''' <summary> 备案舱单查询 </summary>
    ManifestQuery

    ''' <summary> 跨境查询 </summary>
    Express

    ''' <summary> 首页 </summary>
    HomePage

    ''' <summary> 更多跳转 </summary>
    MoreJump

End Enum
#End Region

''' <summary>
''' 查询Url分类
''' </summary>
<ComVisible(True)>
Public Enum DeclarationCategory As Integer
    ''' <summary>
    ''' Values are explicit and not contiguous (1, 11–14, 110, 2, 21, …), and declaration order is
    ''' not numeric order. Callers may hold the raw numbers, so never renumber members or rely on
    ''' their order. 0 is not a member, so an unset value of this type matches no category.
    ''' </summary>
    GoodsQuery = 1
    ImportEntry = 11
    ExportEntry = 12
    TwoStepImport = 13
    TwoStepRecord = 14
    ''' <summary>
    ''' 110 breaks the 11–14 run, so look it up by name rather than by arithmetic on its neighbours.
    ''' </summary>
    TwoStepQuery = 110
    TransitQuery = 2
    TransitEntry = 21
    MultiTransit = 22
    ManualQuery = 3
    AccountBookQuery = 4
    SpecialAreaQuery = 5
    BondedLogisticsQuery = 6
    TaxPaymentQuery = 7
    ReductionQuery = 8
    ModifyCancelQuery = 15
    StatisticsQuery = 16
    CrossExportQuery = 33
    CrossImportQuery = 34
    ExpressManifestQuery = 41
    ExpressDeclareQuery = 42
    ExpressManifestEntry = 43
    ExpressDeclareEntry = 44
End Enum

''' <summary>
''' 进出口类型
''' </summary>
<ComVisible(True)>
Public Enum IeType As Integer
    ''' <summary> 进口 </summary>
    Import = 1
    ''' <summary> 出口 </summary>
    Export = 2
End Enum

''' <summary>
''' 核单通知书票据类型
''' </summary>
<ComVisible(True)>
Public Enum NuclearBillType As Integer
    ''' <summary>
    ''' Values start at 1, so an uninitialised value (0) is not a valid bill type.
    ''' </summary>
    SpecialArea = 1
    Manual = 2
    AccountBook = 3
    BondedLogistics = 4
End Enum

''' <summary>
''' 地区
''' </summary>
<ComVisible(True)>
Public Enum Region As Integer
    ''' <summary>
    ''' Standard is 0, the value an unset Region holds and the default region in the URL lookups.
    ''' The run 0–34 has no gaps, so add new regions after 34 to keep stored numbers meaning the
    ''' same region.
    ''' </summary>
    Standard = 0
    Anhui = 1
    Beijing = 2
    Chongqing = 3
    Fujian = 4
    Gansu = 5
    Guangdong = 6
    Guangxi = 7
    Guizhou = 8
    Hainan = 9
    Hebei = 10
    Henan = 11
    Heilongjiang = 12
    Hubei = 13
    Hunan = 14
    Jilin = 15
    Jiangsu = 16
    Jiangxi = 17
    Liaoning = 18
    Neimenggu = 19
    Ningxia = 20
    Qinghai = 21
    Shandong = 22
    ''' <summary>
    ''' Shanxi (23) and Shaanxi (24) are separate members whose names differ by one letter, so check
    ''' which one is meant.
    ''' </summary>
    Shanxi = 23
    Shaanxi = 24
    Shanghai = 25
    Sichuan = 26
    Tianjin = 27
    Xizang = 28
    Xinjiang = 29
    Yunnan = 30
    Zhejiang = 31
    Shenzhen = 32
    Ningbo = 33
    Xiamen = 34
End Enum
