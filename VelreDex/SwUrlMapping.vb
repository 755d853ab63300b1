' Turns customs "single window" service categories into web addresses for COM and VBA callers.
' Shared tables hold the region base prefixes, the path template for each category (some already
' absolute), declaration paths with their button labels, and the alias and number lookups. A
' static constructor derives a reverse URL-to-category table from the standard prefix. GetUrl and
' GetDeclarationUrl join the base from GetRegionBaseUrl to a relative path. SwUrlOp cleans up
' loosely typed COM arguments, then tries numeric codes, help and prefix keywords, alias matching
' and finally URL substring matching, and it builds every category URL it returns through GetUrl.
' All tables are shared and are only read after type initialisation.
#Region "Imports"
Imports System.Runtime.InteropServices
#End Region

''' <summary>
''' Exposed to COM with a fixed GUID and ProgId so that VBA can create it by name. AutoDual
''' publishes a dual class interface, so the COM layout follows the order of the public members and
''' shifts if they are reordered.
''' </summary>
<ComVisible(True)>
<Guid("24A6F7CD-4F99-4B36-888E-4BABA316FAF9")>
<ClassInterface(ClassInterfaceType.AutoDual)>
<ProgId("VelreDex.SwUrlMapping")>
Public Class SwUrlMapping
    Implements ISwUrlMapping

    ''' <summary>
    ''' 前缀常量
    ''' </summary>
    Private Shared ReadOnly RegionPrefixes As New Dictionary(Of Region, String) From {
        {Region.Standard, "https://swapp.singlewindow.cn/"},
        {Region.Anhui, "https://ahapp.singlewindow.cn/"},
        {Region.Beijing, "https://www.bjsinglewindow.com/bjswstander/swProxy/"},
        {Region.Chongqing, "http://113.204.136.26:8180/cqsw/swProxy/"},
        {Region.Fujian, "https://www.fjdport.gov.cn:8096/GB/swProxy/"},
        {Region.Gansu, "https://gsapp.singlewindow.cn/"},
        {Region.Guangdong, "https://gd.singlewindow.cn/index/swProxy/"},
        {Region.Guangxi, "https://gx.singlewindow.cn/gxsw/swProxy/"},
        {Region.Guizhou, "https://gzapp.singlewindow.cn/"},
        {Region.Hainan, "https://hiapp.singlewindow.cn/"},
        {Region.Hebei, "https://heapp.singlewindow.cn/"},
        {Region.Heilongjiang, "http://hljapp.singlewindow.cn/portalserver/index"},
        {Region.Henan, "https://ha.singlewindow.cn/hnsw/swProxy/"},
        {Region.Hubei, "http://bzb.hb-eport.cn/hbsw/swProxy/"},
        {Region.Hunan, "http://hn.singlewindow.cn/swdesk/swProxy/"},
        {Region.Jilin, "http://jl.singlewindow.cn:8180/jlsw/swProxy/"},
        {Region.Jiangsu, "http://singlewindow.jseport.cn/hw/swProxy/"},
        {Region.Jiangxi, "https://jxapp.singlewindow.cn/"},
        {Region.Liaoning, "http://www.singlewindow.ln.cn/swx/swProxy/"},
        {Region.Neimenggu, "https://nmapp.singlewindow.cn/"},
        {Region.Ningxia, "https://nxapp.singlewindow.cn/"},
        {Region.Qinghai, "https://www.singlewindow.cn/singlewindow/standard/app_new.jsp?area_id=630000"},
        {Region.Shandong, "https://www.singlewindow.sd.cn/sdvplatformserver/swProxy/"},
        {Region.Shanxi, "https://sxapp.singlewindow.cn/"},
        {Region.Shaanxi, "https://www.singlewindow.shaanxi.cn/sxsw/swProxy/"},
        {Region.Shanghai, "http://www.singlewindow.sh.cn/winxportal/swProxy/"},
        {Region.Sichuan, "http://218.6.173.215:8180/scsw/swProxy/"},
        {Region.Tianjin, "https://www.singlewindow.tj.cn/swProxy/"},
        {Region.Xizang, "https://xzapp.singlewindow.cn/"},
        {Region.Xinjiang, "https://xjapp.singlewindow.cn/"},
        {Region.Yunnan, "http://183.224.70.177/singlewindow/swProxy/"},
        {Region.Zhejiang, "http://sw.zjport.gov.cn/cgd/swProxy/"},
        {Region.Shenzhen, "https://sz.singlewindow.cn/dyck/swProxy/"},
        {Region.Ningbo, "https://nbapp.singlewindow.cn/"},
        {Region.Xiamen, "http://218.5.64.216:8088/sw-local-server/swProxy/"}
    }
    ''' <summary>
    ''' URL常量
    ''' </summary>
    Private Shared ReadOnly UrlTemplates As New Dictionary(Of UrlCategory, String) From {
        {UrlCategory.ImportDec, "/decserver/sw/dec/printCluster/entries/ftl/1/0/0/"},
        {UrlCategory.ExportDec, "/decserver/sw/dec/printCluster/entries/ftl/1/0/0/"},
        {UrlCategory.ImportTwoStepDec, "/decserver/sw/dec/printCluster/entries/twoStepFtlPrint/0/"},
        {UrlCategory.ExportTwoStepDec, "/decserver/sw/dec/printCluster/entries/twoStepFtlPrint/0/"},
        {UrlCategory.RecordList, "/decserver/sw/dec/printCluster/entries/ftl/1/1/0/"},
        {UrlCategory.RecordListTwoStep, "/decserver/sw/dec/printCluster/entries/twoStepFtlPrint/1/"},
        {UrlCategory.ReleaseNotice, "/decserver/sw/dec/printCluster/ftlNotice/ftl/"},
        {UrlCategory.ReleaseNoticeTwoStep, "/decserver/sw/dec/printCluster/ftlNotice/twoStepNoticePrint/"},
        {UrlCategory.InspectionNotice, "/decserver/sw/dec/printCluster/entries/ciq/0/"},
        {UrlCategory.ReviewNotice, "/decserver/sw/dec/printCluster/ftlNotice/ftl/"},
        {UrlCategory.ReviewNoticeTwoStep, "/decserver/sw/dec/printCluster/ftlNotice/twoStepNoticePrint/"},
        {UrlCategory.ExamineNotice, "/decserver/sw/dec/printCluster/ftlNotice/ftl/"},
        {UrlCategory.ExamineNoticeTwoStep, "/decserver/sw/dec/printCluster/ftlNotice/twoStepNoticePrint/"},
        {UrlCategory.Attachment, "/decserver/sw/doc/cus/download/"},
        {UrlCategory.EntryCard, "/decserver/sw/dec/printCluster/ftlNotice/ftl/"},
        {UrlCategory.ExitTransit, "/trnserver/sw/trn/print/ftl/1/E/"},
        {UrlCategory.ElectronicEntrust, "/decserver/sw/dec/acdPrint/agrInfoPrintView/"},
        {UrlCategory.TaxRefund, "https://i.chinaport.gov.cn/rtxwebserver/sw/rtx/decDetail/preview/"},
        {UrlCategory.GoodsAppendix, "https://swapp.singlewindow.cn/decserver/sw/dec/printCluster/entries/ftlGoodsList/3/0/0/"},
        {UrlCategory.ContainerAppendix, "https://swapp.singlewindow.cn/decserver/sw/dec/printCluster/entries/2/01/0/"},
        {UrlCategory.CiqAppendix, "https://swapp.singlewindow.cn/decserver/sw/dec/printCluster/entries/ciqAdditionPages/6/0/0/"},
        {UrlCategory.LoginPage, "https://app.singlewindow.cn/cas/login?service=https%3A%2F%2Fwww.singlewindow.cn%2Fsw%2Flogin.swdo"},
        {UrlCategory.GoodsDeclare, "/deskserver/sw/deskIndex?menu_id=dec001"},
        {UrlCategory.GoodsDeclareChongqing, "http://113.204.136.26:8180/cqsw/swProxy/deskserver/sw/deskIndex;jsessionid=YOUR_SESSION_ID?menu_id=dec001"},
        {UrlCategory.TaxPayment, "/deskserver/sw/deskIndex?menu_id=spl"},
        {UrlCategory.Transit, "/deskserver/sw/deskIndex?menu_id=trn"},
        {UrlCategory.SpecialArea, "/deskserver/sw/deskIndex?menu_id=sas"},
        {UrlCategory.Manual, "/deskserver/sw/deskIndex?menu_id=npts"},
        {UrlCategory.AccountBook, "/deskserver/sw/deskIndex?menu_id=nems"},
        {UrlCategory.BondedLogistics, "/deskserver/sw/deskIndex?menu_id=bws"},
        {UrlCategory.Reduction, "/deskserver/sw/deskIndex?menu_id=redweb"},
        {UrlCategory.ModifyCancel, "/deskserver/sw/deskIndex?menu_id=dec001"},
        {UrlCategory.CrossImport, "/deskserver/sw/deskIndex?menu_id=swcebimp"},
        {UrlCategory.CrossExport, "/deskserver/sw/deskIndex?menu_id=swcebexp"},
        {UrlCategory.ManifestQuery, "http://query.customs.gov.cn/MNFTQ/MQuery.aspx"},
        {UrlCategory.Express, "/deskserver/sw/deskIndex?menu_id=nexp"},
        {UrlCategory.HomePage, "https://www.singlewindow.cn/#/"},
        {UrlCategory.MoreJump, "https://shimo.im/docs/ExampleDoc0001"}
    }
    ''' <summary>
    ''' 网址map,按业务+按钮分组
    ''' </summary>
    Private Shared ReadOnly DeclarationMap As New Dictionary(Of DeclarationCategory, (url As String, label As String)) From {
        {DeclarationCategory.GoodsQuery, ("/deskserver/sw/deskIndex?menu_id=dec001", "报关数据查询")},
        {DeclarationCategory.ImportEntry, ("/deskserver/sw/deskIndex?menu_id=dec001", "进口报关单申报")},
        {DeclarationCategory.ExportEntry, ("/deskserver/sw/deskIndex?menu_id=dec001", "出口报关单整合申报")},
        {DeclarationCategory.TwoStepImport, ("/deskserver/sw/deskIndex?menu_id=dec001", "进口报关单申报")},
        {DeclarationCategory.TwoStepRecord, ("/deskserver/sw/deskIndex?menu_id=dec001", "进口报关单申报")},
        {DeclarationCategory.TwoStepQuery, ("/deskserver/sw/deskIndex?menu_id=dec001", "报关数据查询")},
        {DeclarationCategory.TransitQuery, ("/deskserver/sw/deskIndex?menu_id=trn", "转关查询")},
        {DeclarationCategory.TransitEntry, ("/deskserver/sw/deskIndex?menu_id=trn", "出口转关单申报")},
        {DeclarationCategory.MultiTransit, ("/deskserver/sw/deskIndex?menu_id=trn", "进口多次中转申报")},
        {DeclarationCategory.ManualQuery, ("/deskserver/sw/deskIndex?menu_id=npts", "保税核注清单查询")},
        {DeclarationCategory.AccountBookQuery, ("/deskserver/sw/deskIndex?menu_id=nems", "保税核注清单查询")},
        {DeclarationCategory.SpecialAreaQuery, ("/deskserver/sw/deskIndex?menu_id=sas", "保税核注清单查询")},
        {DeclarationCategory.BondedLogisticsQuery, ("/deskserver/sw/deskIndex?menu_id=bws", "保税核注清单查询")},
        {DeclarationCategory.TaxPaymentQuery, ("/deskserver/sw/deskIndex?menu_id=spl", "税费单支付")},
        {DeclarationCategory.ReductionQuery, ("/deskserver/sw/deskIndex?menu_id=redweb", "减免税数据查询")},
        {DeclarationCategory.ModifyCancelQuery, ("/deskserver/sw/deskIndex?menu_id=dec001", "修撤单查询")},
        {DeclarationCategory.StatisticsQuery, ("/deskserver/sw/deskIndex?menu_id=dec001", "报关业务统计")},
        {DeclarationCategory.CrossExportQuery, ("/deskserver/sw/deskIndex?menu_id=swcebexp", "未结关清单查询")},
        {DeclarationCategory.CrossImportQuery, ("/deskserver/sw/deskIndex?menu_id=swcebimp", "待申报清单查询")},
        {DeclarationCategory.ExpressManifestQuery, ("/deskserver/sw/deskIndex?menu_id=nexp", "快件舱单查询")},
        {DeclarationCategory.ExpressDeclareQuery, ("/deskserver/sw/deskIndex?menu_id=nexp", "快件报关单查询")},
        {DeclarationCategory.ExpressManifestEntry, ("/deskserver/sw/deskIndex?menu_id=nexp", "快件舱单申报")},
        {DeclarationCategory.ExpressDeclareEntry, ("/deskserver/sw/deskIndex?menu_id=nexp", "快件报关单申报")}
    }
    ''' <summary>
    ''' 核注清单（保税核注联）预览网址模板
    ''' </summary>
    Private Const NuclearNoteUrlTemplate As String = "https://swapp.singlewindow.cn/invtwebserver/sw/ems/invt/biz/{moduleId}/{ieType}/print/not-chose/0/0/{preEntryNo}"

    ''' <summary>
    ''' Supplies the {moduleId} segment of the bill-preview template. A bill type missing from this
    ''' table makes GetNuclearNotePreviewUrl return an empty string instead of throwing.
    ''' </summary>
    Private Shared ReadOnly NuclearModuleMap As New Dictionary(Of NuclearBillType, String) From {
        {NuclearBillType.SpecialArea, "Sas"},
        {NuclearBillType.Manual, "Npts"},
        {NuclearBillType.AccountBook, "Nems"},
        {NuclearBillType.BondedLogistics, "Bws"}
    }

    ''' <summary>
    ''' Supplies the lowercase {ieType} segment of the bill-preview template. An IeType value
    ''' missing here also leads to an empty result.
    ''' </summary>
    Private Shared ReadOnly IeMap As New Dictionary(Of IeType, String) From {
        {IeType.Import, "import"},
        {IeType.Export, "export"}
    }

    ''' <summary>反向映射字典（网址 -> 类别），全版本通用</summary>
    Private Shared ReadOnly UrlReverseMap As Dictionary(Of String, UrlCategory)

    ''' <summary>SwUrlOp（单一窗口网址查询接口）：类别中文别名字典（按功能分组，模糊匹配用）</summary>
    Private Shared ReadOnly CategoryAliases As New Dictionary(Of UrlCategory, String()) From {
        {UrlCategory.ImportDec, New String() {"报关单", "报关单下载", "下载关单", "进口报关单", "关单"}},
        {UrlCategory.ExportDec, New String() {"出口报关单"}},
        {UrlCategory.RecordList, New String() {"备案清单"}},
        {UrlCategory.ReleaseNotice, New String() {"放行", "放行通知书"}},
        {UrlCategory.InspectionNotice, New String() {"检验", "检验检疫通知书"}},
        {UrlCategory.ReviewNotice, New String() {"审结", "审结通知书"}},
        {UrlCategory.ExamineNotice, New String() {"查验", "查验通知书"}},
        {UrlCategory.Attachment, New String() {"随附单据", "单据"}},
        {UrlCategory.EntryCard, New String() {"进卡", "准予进卡"}},
        {UrlCategory.ExitTransit, New String() {"出口转关", "出口转关单"}},
        {UrlCategory.ElectronicEntrust, New String() {"电子委托", "委托"}},
        {UrlCategory.TaxRefund, New String() {"退税", "退税联", "出口退税"}},
        {UrlCategory.GoodsAppendix, New String() {"商品附加页"}},
        {UrlCategory.ContainerAppendix, New String() {"集箱号", "集箱号附加页", "集装箱附加页"}},
        {UrlCategory.CiqAppendix, New String() {"检验检疫附加页", "检验检疫信息附加页"}},
        {UrlCategory.LoginPage, New String() {"登录", "登录页面", "总登录", "总登录页面"}},
        {UrlCategory.GoodsDeclare, New String() {"货物申报", "登录货物申报", "申报"}},
        {UrlCategory.GoodsDeclareChongqing, New String() {"货物重庆", "货物申报重庆", "重庆货物申报"}},
        {UrlCategory.TaxPayment, New String() {"税费", "税费支付"}},
        {UrlCategory.Transit, New String() {"转关单", "转关", "转关单登录"}},
        {UrlCategory.SpecialArea, New String() {"特殊区域", "特殊监管区域"}},
        {UrlCategory.Manual, New String() {"手册", "加贸手册"}},
        {UrlCategory.AccountBook, New String() {"账册", "帐册", "加贸账册"}},
        {UrlCategory.BondedLogistics, New String() {"保税物流", "物流"}},
        {UrlCategory.Reduction, New String() {"减免税", "减免"}},
        {UrlCategory.ModifyCancel, New String() {"修撤单", "修撤"}},
        {UrlCategory.CrossImport, New String() {"跨境进口", "跨境电商进口"}},
        {UrlCategory.CrossExport, New String() {"跨境出口", "跨境电商出口"}},
        {UrlCategory.ManifestQuery, New String() {"舱单", "新舱单查询", "舱单查询"}},
        {UrlCategory.Express, New String() {"快件", "快件申报"}},
        {UrlCategory.HomePage, New String() {"主页", "单一主页", "首页"}},
        {UrlCategory.MoreJump, New String() {"更多", "跳转更多"}}
    }

    ''' <summary>VBA数字编号兼容字典（get_通关常用网址 同编号，01-28/41-44）</summary>
    Private Shared ReadOnly VbaModeMap As New Dictionary(Of Integer, UrlCategory) From {
        {1, UrlCategory.ImportDec},        ' 报关单
        {2, UrlCategory.RecordList},       ' 备案清单
        {3, UrlCategory.ReleaseNotice},    ' 放行通知书
        {4, UrlCategory.InspectionNotice}, ' 检验检疫通知书
        {5, UrlCategory.ReviewNotice},     ' 审结通知书
        {6, UrlCategory.ExamineNotice},    ' 查验通知书
        {7, UrlCategory.Attachment},       ' 随附单据
        {8, UrlCategory.EntryCard},        ' 准予进卡
        {9, UrlCategory.ExitTransit},      ' 出口转关单
        {10, UrlCategory.ElectronicEntrust}, ' 电子委托
        {11, UrlCategory.LoginPage},       ' 总登录
        {12, UrlCategory.GoodsDeclare},    ' 货物申报登录
        {13, UrlCategory.GoodsDeclareChongqing}, ' 货物申报登录（重庆）
        {14, UrlCategory.TaxPayment},      ' 税费
        {15, UrlCategory.Transit},         ' 转关单登录
        {16, UrlCategory.SpecialArea},     ' 特殊区域
        {17, UrlCategory.Manual},          ' 加贸手册
        {18, UrlCategory.AccountBook},     ' 加贸账册
        {19, UrlCategory.BondedLogistics}, ' 保税物流
        {20, UrlCategory.Reduction},       ' 减免税
        {21, UrlCategory.ModifyCancel},    ' 修撤单
        {22, UrlCategory.HomePage},        ' 单一主页
        {23, UrlCategory.MoreJump},        ' 跳转更多
        {25, UrlCategory.TaxRefund},       ' 退税联
        {26, UrlCategory.CrossImport},     ' 跨境电商进口
        {27, UrlCategory.CrossExport},     ' 跨境电商出口
        {28, UrlCategory.ManifestQuery},   ' 新舱单查询
        {41, UrlCategory.Express},         ' 快件申报
        {42, UrlCategory.GoodsAppendix},    ' 商品附加页
        {43, UrlCategory.ContainerAppendix}, ' 集箱号附加页
        {44, UrlCategory.CiqAppendix}       ' 检验检疫信息附加页
    }

    ''' <summary>SwUrlOp（单一窗口网址查询接口）：地区中文别名/拼音缩写字典（全部小写/中文原文）</summary>
    Private Shared ReadOnly RegionAliasMap As New Dictionary(Of String, Region) From {
        {"标准", Region.Standard}, {"标准版", Region.Standard}, {"standard", Region.Standard}, {"std", Region.Standard},
        {"安徽", Region.Anhui}, {"皖", Region.Anhui}, {"ah", Region.Anhui}, {"anhui", Region.Anhui},
        {"北京", Region.Beijing}, {"京", Region.Beijing}, {"bj", Region.Beijing}, {"beijing", Region.Beijing},
        {"重庆", Region.Chongqing}, {"渝", Region.Chongqing}, {"cq", Region.Chongqing}, {"chongqing", Region.Chongqing},
        {"福建", Region.Fujian}, {"闽", Region.Fujian}, {"fj", Region.Fujian}, {"fujian", Region.Fujian},
        {"甘肃", Region.Gansu}, {"陇", Region.Gansu}, {"gs", Region.Gansu}, {"gansu", Region.Gansu},
        {"广东", Region.Guangdong}, {"粤", Region.Guangdong}, {"gd", Region.Guangdong}, {"guangdong", Region.Guangdong},
        {"广西", Region.Guangxi}, {"gx", Region.Guangxi}, {"guangxi", Region.Guangxi},
        {"贵州", Region.Guizhou}, {"黔", Region.Guizhou}, {"gz", Region.Guizhou}, {"guizhou", Region.Guizhou},
        {"海南", Region.Hainan}, {"琼", Region.Hainan}, {"hi", Region.Hainan}, {"hainan", Region.Hainan},
        {"河北", Region.Hebei}, {"冀", Region.Hebei}, {"he", Region.Hebei}, {"hebei", Region.Hebei},
        {"河南", Region.Henan}, {"豫", Region.Henan}, {"ha", Region.Henan}, {"henan", Region.Henan},
        {"黑龙江", Region.Heilongjiang}, {"hlj", Region.Heilongjiang}, {"heilongjiang", Region.Heilongjiang},
        {"湖北", Region.Hubei}, {"鄂", Region.Hubei}, {"hb", Region.Hubei}, {"hubei", Region.Hubei},
        {"湖南", Region.Hunan}, {"湘", Region.Hunan}, {"hn", Region.Hunan}, {"hunan", Region.Hunan},
        {"吉林", Region.Jilin}, {"jl", Region.Jilin}, {"jilin", Region.Jilin},
        {"江苏", Region.Jiangsu}, {"苏", Region.Jiangsu}, {"js", Region.Jiangsu}, {"jiangsu", Region.Jiangsu},
        {"江西", Region.Jiangxi}, {"赣", Region.Jiangxi}, {"jx", Region.Jiangxi}, {"jiangxi", Region.Jiangxi},
        {"辽宁", Region.Liaoning}, {"ln", Region.Liaoning}, {"liaoning", Region.Liaoning},
        {"内蒙古", Region.Neimenggu}, {"内蒙", Region.Neimenggu}, {"nm", Region.Neimenggu}, {"neimenggu", Region.Neimenggu},
        {"宁夏", Region.Ningxia}, {"nx", Region.Ningxia}, {"ningxia", Region.Ningxia},
        {"青海", Region.Qinghai}, {"qh", Region.Qinghai}, {"qinghai", Region.Qinghai},
        {"山东", Region.Shandong}, {"鲁", Region.Shandong}, {"sd", Region.Shandong}, {"shandong", Region.Shandong},
        {"山西", Region.Shanxi}, {"晋", Region.Shanxi}, {"sx", Region.Shanxi}, {"shanxi", Region.Shanxi},
        {"陕西", Region.Shaanxi}, {"陕", Region.Shaanxi}, {"sn", Region.Shaanxi}, {"shaanxi", Region.Shaanxi},
        {"上海", Region.Shanghai}, {"沪", Region.Shanghai}, {"sh", Region.Shanghai}, {"shanghai", Region.Shanghai},
        {"四川", Region.Sichuan}, {"川", Region.Sichuan}, {"sc", Region.Sichuan}, {"sichuan", Region.Sichuan},
        {"天津", Region.Tianjin}, {"津", Region.Tianjin}, {"tj", Region.Tianjin}, {"tianjin", Region.Tianjin},
        {"西藏", Region.Xizang}, {"藏", Region.Xizang}, {"xz", Region.Xizang}, {"xizang", Region.Xizang},
        {"新疆", Region.Xinjiang}, {"疆", Region.Xinjiang}, {"xj", Region.Xinjiang}, {"xinjiang", Region.Xinjiang},
        {"云南", Region.Yunnan}, {"滇", Region.Yunnan}, {"yn", Region.Yunnan}, {"yunnan", Region.Yunnan},
        {"浙江", Region.Zhejiang}, {"浙", Region.Zhejiang}, {"zj", Region.Zhejiang}, {"zhejiang", Region.Zhejiang},
        {"深圳", Region.Shenzhen}, {"sz", Region.Shenzhen}, {"shenzhen", Region.Shenzhen},
        {"宁波", Region.Ningbo}, {"甬", Region.Ningbo}, {"nb", Region.Ningbo}, {"ningbo", Region.Ningbo},
        {"厦门", Region.Xiamen}, {"鹭", Region.Xiamen}, {"xm", Region.Xiamen}, {"xiamen", Region.Xiamen}
    }

    ''' <summary>SwUrlOp：空参数/帮助关键字集合（返回总览）</summary>
    Private Shared ReadOnly HelpKeywords As String() = {"帮助", "help", "总览", "清单", "list", "menu", "?"}

    ''' <summary>SwUrlOp：前段/前缀关键字集合（返回地区前段网址）</summary>
    Private Shared ReadOnly RegionBaseKeywords As String() = {"前段", "前缀", "base", "prefix", "地方版", "地区", "地方版网址前段"}

    ''' <summary>
    ''' Runs once, before the first use of any shared member, so UrlReverseMap is complete before
    ''' GetCategoryByUrl can read it.
    ''' </summary>
    Shared Sub New()
        ' 初始化静态反向映射字典（标准地方版前段 + URL，不加两步）
        UrlReverseMap = New Dictionary(Of String, UrlCategory)
        For Each kvp In UrlTemplates
            ' Relative templates are completed with the standard prefix only, so the reverse table
            ' matches standard-version addresses and absolute templates. It never matches regional
            ' prefixes.
            Dim linkText = kvp.Value
            ' 反向映射：组合成完整Url（全版本通用的反向映射，不加两步）
            If Not linkText.StartsWith("http") Then
                ' The leading '/' is trimmed because every prefix in RegionPrefixes that this uses
                ' ends in '/'. Without the trim the joined key would contain a doubled slash and
                ' would never equal a real address.
                linkText = RegionPrefixes(Region.Standard) & linkText.TrimStart("/"c)
            End If
            ' Several categories share one template (ImportDec and ExportDec, for example, or the
            ' ftlNotice paths). The ContainsKey guard keeps whichever category the loop reaches
            ' first, and it stops Add from throwing on the duplicate key. As a result,
            ' GetCategoryByUrl can return only one of the categories that share a path.
            If Not UrlReverseMap.ContainsKey(linkText) Then
                UrlReverseMap.Add(linkText, kvp.Key)
            End If
        Next
    End Sub
    ''' <summary>
    ''' 通过类别按上述模式返回Url（一般模式）
    ''' </summary>
    ''' <param name="category">网址类别枚举<see cref="UrlCategory"/></param>
    ''' <param name="region">地方版<see cref="Region"/></param>
    ''' <param name="twoStep">为 True 时改用该类别对应的两步申报网址（如有）</param>
    ''' <returns>拼接好的网址（一般模式）</returns>
    Public Function GetUrl(category As UrlCategory, Optional region As Region = Region.Standard, Optional twoStep As Boolean = False) As String Implements ISwUrlMapping.GetUrl
        ' An unmapped category gives "" rather than an exception. This lets callers such as
        ' MatchCategoryByUrlKeyword skip it by testing for an empty string.
        If Not UrlTemplates.ContainsKey(category) Then Return ""
        Dim linkText As String = UrlTemplates(category)
        ' With twoStep set, six base categories are swapped for their two-step templates. The
        ' Select has no Case Else, so any other category keeps its own template, and a category
        ' that is already two-step is left unchanged.
        If twoStep Then
            ' 旧版两步参数：自动找到当前类别对应的两步 URLCategory 并获取URL - 必须注意：两步申报并不是所有单据都有，其中有一些类别是没有两步的。
            Select Case category
                Case UrlCategory.ImportDec
                    linkText = UrlTemplates(UrlCategory.ImportTwoStepDec)
                Case UrlCategory.ExportDec
                    linkText = UrlTemplates(UrlCategory.ExportTwoStepDec)
                Case UrlCategory.RecordList
                    linkText = UrlTemplates(UrlCategory.RecordListTwoStep)
                Case UrlCategory.ReleaseNotice
                    linkText = UrlTemplates(UrlCategory.ReleaseNoticeTwoStep)
                Case UrlCategory.ReviewNotice
                    linkText = UrlTemplates(UrlCategory.ReviewNoticeTwoStep)
                Case UrlCategory.ExamineNotice
                    linkText = UrlTemplates(UrlCategory.ExamineNoticeTwoStep)
                Case UrlCategory.ImportTwoStepDec, UrlCategory.ExportTwoStepDec, _
                    UrlCategory.RecordListTwoStep
                    ' 这些两步类别保留URLTemplates中的值，不需要特殊处理。
            End Select
        End If
        ' 有的类别本身已经是完整的网址。
        If linkText.StartsWith("http") Then Return linkText
        ' An undefined region value falls back to the standard prefix inside GetRegionBaseUrl, so
        ' regionBase is never empty here.
        Dim regionBase As String = GetRegionBaseUrl(region)
        ' Some prefixes do not end in '/' (the Heilongjiang one ends in "index", for example), so
        ' a slash is appended before the path is joined.
        If Not regionBase.EndsWith("/") Then regionBase &= "/"
        If category = UrlCategory.GoodsDeclareChongqing Then Return linkText ' 重庆货物申报登录网址特殊。
        ' The base always ends in '/' and the path loses its leading '/', so the two are joined by
        ' exactly one slash. For example, base "h/p/" plus "/x/y" gives "h/p/x/y".
        Dim fullurl As String = regionBase & linkText.TrimStart("/"c)
        ' The Replace chain first collapses every "//" to "/", which also damages the scheme
        ' separator, and then restores "https:/" and "http:/" to their double-slash form. Any "//"
        ' left inside the path or query is therefore collapsed for good.
        fullurl = fullurl.Replace("//", "/").Replace("https:/", "https://").Replace("http:/", "http://")
        Return fullurl
    End Function
    ''' <summary>
    ''' 获取申报/查询业务网址或按钮名称（独立的新业务，不混入 UrlCategory）
    ''' </summary>
    ''' <param name="declarationCategory">申报/查询业务枚举<see cref="DeclarationCategory"/>（与UrlCategory数值独立）</param>
    ''' <param name="region">地方版<see cref="Region"/>，默认 Standard。传入 Chongqing 时会返回重庆地方版前段+货物申报路径</param>
    ''' <param name="returnLabel">为 True 时返回该业务按钮名称；为 False 时返回完整网址</param>
    ''' <returns>returnLabel=True：按钮名称，例如 "进口报关单申报"；returnLabel=False：拼接好的完整网址</returns>
    Public Function GetDeclarationUrl(declarationCategory As DeclarationCategory, Optional region As Region = Region.Standard, Optional returnLabel As Boolean = False) As String Implements ISwUrlMapping.GetDeclarationUrl
        ' An unknown declaration category returns "" no matter what returnLabel is set to.
        If Not DeclarationMap.ContainsKey(declarationCategory) Then Return ""
        Dim pair = DeclarationMap(declarationCategory)
        ' The label comes back without the region being resolved, so returnLabel=True gives the
        ' same button text for every region.
        If returnLabel Then Return pair.label
        Dim regionBase As String = GetRegionBaseUrl(region)
        If Not regionBase.EndsWith("/") Then regionBase &= "/"
        ' Every DeclarationMap path is relative, so unlike GetUrl there is no absolute-address
        ' shortcut here. The same slash joining and scheme repair then follow.
        Dim fullurl As String = regionBase & pair.url.TrimStart("/"c)
        fullurl = fullurl.Replace("//", "/").Replace("https:/", "https://").Replace("http:/", "http://")
        Return fullurl
    End Function
    ''' <summary>
    ''' 获取核注清单（保税核注联）预览网址（注意：核注清单没有申报按钮，是一个新业务，不能放入 DeclarationCategory，也不能放入 UrlCategory 中。）
    ''' </summary>
    ''' <param name="preEntryNo">预录入单号</param>
    ''' <param name="billType">核注清单（保税核注联）的子类型枚举<see cref="NuclearBillType"/>，决定moduleId映射：SpecialArea(Sas)、Manual(Npts)、AccountBook(Nems)、BondedLogistics(Bws)</param>
    ''' <param name="ieType">进出口类型枚举<see cref="IeType"/></param>
    ''' <returns>核注清单预览网址，preEntryNo 为空时返回空串</returns>
    Public Function GetNuclearNotePreviewUrl(preEntryNo As String, billType As NuclearBillType, ieType As IeType) As String Implements ISwUrlMapping.GetNuclearNotePreviewUrl
        ' A null or empty pre-entry number short-circuits to "" before either lookup runs.
        If String.IsNullOrEmpty(preEntryNo) Then Return ""
        If Not NuclearModuleMap.ContainsKey(billType) OrElse Not IeMap.ContainsKey(ieType) Then Return ""
        Dim moduleId As String = NuclearModuleMap(billType)
        Dim ieStr As String = IeMap(ieType)
        ' The placeholders are replaced by plain text substitution, and preEntryNo goes in without
        ' encoding. For example, Manual, Export and "123" fill the three slots with Npts, export
        ' and 123.
        Return NuclearNoteUrlTemplate.Replace("{moduleId}", moduleId).Replace("{ieType}", ieStr).Replace("{preEntryNo}", preEntryNo)
    End Function
    ''' <summary>
    ''' 通过网址获取类别（反向映射）
    ''' </summary>
    ''' <param name="url">网址字符串</param>
    ''' <returns>类别<see cref="UrlCategory.Unknown"/>表示未匹配</returns>
    Public Function GetCategoryByUrl(url As String) As UrlCategory Implements ISwUrlMapping.GetCategoryByUrl
        If String.IsNullOrEmpty(url) Then Return UrlCategory.Unknown
        ' Trailing slashes are removed and https is rewritten to http on both sides of the
        ' comparison. An http address therefore matches an https key, and a trailing '/' on either
        ' side makes no difference.
        Dim trimmed As String = url.TrimEnd("/"c).Replace("https://", "http://")
        For Each kvp In UrlReverseMap
            ' The test is substring containment of the key inside the input. An address with extra
            ' query text after a known path still matches, and the first entry the enumeration
            ' yields wins when more than one key is contained.
            If trimmed.Contains(kvp.Key.TrimEnd("/"c).Replace("https://", "http://")) Then
                Return kvp.Value
            End If
        Next
        ' Returned both for a blank input and for an input that contains no stored key.
        Return UrlCategory.Unknown
    End Function
    ''' <summary>
    ''' 获取所有类别和标准URL的对应关系（数组格式，兼容VBA COM调用）
    ''' </summary>
    ''' <returns>Object数组，每个元素为[类别名, 完整网址]对</returns>
    Public Function GetAllUrlsAsArray() As Object() Implements ISwUrlMapping.GetAllUrlsAsArray
        ' Each entry is a two-element Object array of the enum name and the standard-version URL.
        ' This jagged Object() shape is what VBA can index through COM.
        Dim result As New List(Of Object)
        For Each kvp In UrlTemplates
            ' Walks UrlTemplates directly, so the two-step categories appear here too. This
            ' differs from SwUrlOp, which filters them out.
            Dim fullUrl = GetUrl(kvp.Key, Region.Standard, False)
            result.Add(New Object() {kvp.Key.ToString(), fullUrl})
        Next
        Return result.ToArray()
    End Function
    ''' <summary>
    ''' 获取当前地方版前段的完整网址（例如："https://swapp.singlewindow.cn/"）
    ''' </summary>
    ''' <param name="region">地方版枚举<see cref="Region"/>，未收录时默认标准版前段</param>
    ''' <returns>当前地方版前段的完整网址</returns>
    Public Function GetRegionBaseUrl(region As Region) As String Implements ISwUrlMapping.GetRegionBaseUrl
        ' An enum value with no prefix entry, such as a number cast to Region that is outside the
        ' table, gets the standard prefix instead of an error.
        If RegionPrefixes.ContainsKey(region) Then
            Return RegionPrefixes(region)
        Else
            Return RegionPrefixes(Region.Standard)
        End If
    End Function
#Region "查询接口(SwUrlOp)内聚的方法"
    ''' <summary>
    ''' 判断UrlCategory是否为已取消的两步申报类别（SwUrlOp已不再提供两步变体）
    ''' </summary>
    Private Shared Function IsTwoStepCategory(cat As UrlCategory) As Boolean
        ' The test is made on the enum member name. Renaming a member so that it drops or gains
        ' "TwoStep" changes whether SwUrlOp will match it.
        Return cat.ToString().Contains("TwoStep")
    End Function
    ''' <summary>
    ''' 单一窗口网址查询接口（供 VBA 通过 COM 层调用）。
    ''' query：类别别名（中/英，三级模糊匹配：精确-前缀-包含）/ 数字编号（VBA数字）/ 任意网址或关键字（URL反向映射）；
    '''        "帮助"或空值=返回全部类别+地方版总览表；"前段"=获取地区前段网址。
    ''' region_：地区数字编号(0-34)/中文名/简称/拼音缩写；默认标准版。
    ''' returnAll：True=返回命中的全部类别数组(0-based，每项为[类别名, 网址])；
    '''            False/缺省=返回唯一结果的网址字符串。
    ''' 两步申报业务已取消：不再提供两步变体网址。
    ''' </summary>
    Public Function SwUrlOp(ByVal query As Object, Optional ByVal region_ As Object = Nothing, Optional ByVal returnAll As Object = Nothing) As Object Implements ISwUrlMapping.SwUrlOp
        ' All three parameters are Object so that VBA can leave them out (Missing) or pass
        ' numbers, text or booleans. They are cleaned up first, so the rest of the method works
        ' only with a string, a Region and a Boolean.
        Dim queryText As String = SwUrlParamText(query)
        Dim regionValue As Region = ResolveRegionParam(region_)
        Dim retAll As Boolean = ResolveFlagParam(returnAll)
        ' An empty or whitespace-only query returns the multi-line help text instead of a URL.
        If queryText = "" Then Return BuildSwUrlHelpText()
        Dim numVal As Integer
        ' A numeric query is tried against the VBA code table first. "02" parses to 2 and gives
        ' RecordList. A number not in the table (24 or 29, for example) is not rejected; it falls
        ' through to alias and URL keyword matching as plain text.
        If Integer.TryParse(queryText, numVal) Then
            ' VBA数字编号令牌（get_通关常用网址 同编号兼容，01-28/41-44）
            If numVal = 0 Then
                ' Zero is a help request here, so SwUrlOp(0) gives the overview text.
                Return BuildSwUrlHelpText()
            End If
            If VbaModeMap.ContainsKey(numVal) Then
                Dim cat As UrlCategory = VbaModeMap(numVal)
                ' With returnAll, a numeric hit still comes back as an array. It is a one-element
                ' array holding a [name, url] pair, so callers can handle both query styles the
                ' same way.
                If retAll Then Return New Object() {New Object() {cat.ToString(), GetUrl(cat, regionValue, False)}}
                Return GetUrl(cat, regionValue, False)
            End If
        End If
        Dim queryLower As String = queryText.ToLowerInvariant()
        ' Help keywords are compared after lowercasing and only by exact equality. Because "清单" is
        ' a help keyword, that exact query returns the overview and never reaches the RecordList
        ' alias "备案清单".
        If Array.IndexOf(HelpKeywords, queryLower) >= 0 Then
            Return BuildSwUrlHelpText()
        End If
        If Array.IndexOf(RegionBaseKeywords, queryLower) >= 0 Then
            ' A prefix keyword returns only the base of the resolved region, with no category path
            ' added.
            Return GetRegionBaseUrl(regionValue)
        End If
        ' 类别别名模糊匹配（三级：精确-前缀-包含），命中多条即多返回
        Dim matched As List(Of UrlCategory) = MatchCategoryList(queryText)
        ' 别名匹配无果时，再按网址内容匹配（传入的就是一个网址/关键字，检索包含它的类别）
        If matched.Count = 0 Then
            ' The URL keyword search runs only when no alias or enum name matched. A query like
            ' "menu_id=spl" therefore lands here, while a query that matches an alias never
            ' searches the URLs.
            matched = MatchCategoryByUrlKeyword(queryText)
        End If
        ' No match at all gives "" rather than Nothing, so VBA callers can test with = "".
        If matched.Count = 0 Then Return ""
        If retAll Then
            Dim resultList As New List(Of Object)
            For Each c As UrlCategory In matched
                ' Each hit is rendered for the requested region with twoStep forced off, in the
                ' same order as the match list.
                resultList.Add(New Object() {c.ToString(), GetUrl(c, regionValue, False)})
            Next
            Return resultList.ToArray()
        End If
        ' Without returnAll, only the first category is used. Exact matches sort ahead of prefix
        ' matches, which sort ahead of contains matches, so the strongest hit wins and the other
        ' hits are dropped without notice.
        Return GetUrl(matched(0), regionValue, False)
    End Function
    ''' <summary>
    ''' 返回查询接口返回所有的UrlCategory和对应的Url的map总览表+地方版map总览表+用法的生成结果（多行文本）。
    ''' </summary>
    Private Function BuildSwUrlHelpText() As String
        ' Builds the text on every call. The URLs listed below therefore reflect the current
        ' tables, while the usage lines above them are fixed text.
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("========== SwUrlOp 单一窗口网址查询总览 ==========")
        sb.AppendLine("语法：SwUrlOp(query, region_, returnAll)")
        sb.AppendLine("  query：类别别名（中/英，三级模糊：精确-前缀-包含）/ VBA数字编号 / 网址关键字（如 menu_id=spl）")
        sb.AppendLine("         ""帮助""或空值=本总览；""前段""=地区前段网址")
        ' The region numbers in this line are literal text. They are not read from the Region
        ' enum, so they must be edited by hand if the enum values change.
        sb.AppendLine("  region_：0-34 数字或中文/简称/拼音（0标准 3重庆 6广东 32深圳 33宁波 34厦门）")
        sb.AppendLine("  returnAll：True=命中多条全部返回（0-based数组，每项 [类别名, 网址]）")
        sb.AppendLine("  注：两步申报业务已取消，本查询不提供两步变体网址")
        sb.AppendLine("VBA示例：Debug.Print sw.SwUrlOp(""报关单"", ""渝"") / sw.SwUrlOp(2) / sw.SwUrlOp(""转关"", , True)")
        sb.AppendLine()
        sb.AppendLine("【VBA数字编号兼容（get_通关常用网址 同编号）】")
        ' These code lists are also fixed text and must be kept in step with VbaModeMap by hand.
        sb.AppendLine("  下载类 1报关单 2备案清单 3放行 4检验 5审结 6查验 7随附单据 8准予进卡 9出口转关单 10电子委托 25退税联")
        sb.AppendLine("  附加页 42商品 43集箱号 44检验检疫信息")
        sb.AppendLine("  登录类 11总登录 12货物申报 13货物重庆 14税费 15转关 16特殊区域 17手册 18账册 19保税物流 20减免税 21修撤单 22主页 23更多 26跨境进口 27跨境出口 28舱单 41快件")
        sb.AppendLine()
        sb.AppendLine("【类别别名表（枚举名：别名 → 标准版网址）】")
        For Each cat As UrlCategory In [Enum].GetValues(GetType(UrlCategory))
            ' Skips Unknown, and the next line skips any category without aliases. Every two-step
            ' category lacks aliases, so none of them appears in the help table.
            If cat = UrlCategory.Unknown Then Continue For
            Dim aliases As String() = Nothing
            If Not CategoryAliases.TryGetValue(cat, aliases) Then Continue For
            sb.AppendLine("  " & cat.ToString() & "：" & String.Join("/", aliases))
            ' The URL shown is always the standard version, whatever region the caller asked for.
            sb.AppendLine("    " & GetUrl(cat, Region.Standard, False))
        Next
        sb.AppendLine()
        sb.AppendLine("【地区表（region_ 可用编号；中文/简称/拼音缩写均可）】")
        Dim regionNames As New List(Of String)
        For Each reg As Region In [Enum].GetValues(GetType(Region))
            ' Prints each region as its number and name, for example "3=Chongqing" if Chongqing
            ' has the value 3. The list follows the order of Enum.GetValues, which sorts by value.
            regionNames.Add(CStr(CInt(reg)) & "=" & reg.ToString())
        Next
        sb.AppendLine("  " & String.Join("  ", regionNames.ToArray()))
        sb.AppendLine()
        sb.AppendLine("【地方版前段示例】")
        sb.AppendLine("  " & GetRegionBaseUrl(Region.Standard))
        sb.AppendLine("  " & GetRegionBaseUrl(Region.Chongqing))
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' SwUrlOp：将规范化参数（Missing/Nothing 转 ""）转为字符串并Trim。
    ''' </summary>
    Private Shared Function SwUrlParamText(ByVal paramValue As Object) As String
        ' VBA passes System.Reflection.Missing for an omitted optional argument. Both Missing and
        ' Nothing become "" so that later checks only need to test for an empty string.
        If paramValue Is Nothing Then Return ""
        If TypeOf paramValue Is System.Reflection.Missing Then Return ""
        ' Numbers passed from VBA arrive boxed and are turned into text here. A Double 2 becomes
        ' "2", while 2.5 stays "2.5", so it later fails the Integer parse in SwUrlOp.
        Dim s As String = paramValue.ToString()
        If s Is Nothing Then Return ""
        ' Trimming means " 报关单 " and "报关单" are treated as the same query.
        Return s.Trim()
    End Function
    ''' <summary>
    ''' SwUrlOp：参数到布尔标志（False/0/空/false/否 → False；否则 True）。
    ''' </summary>
    Private Shared Function ResolveFlagParam(ByVal paramValue As Object) As Boolean
        If paramValue Is Nothing Then Return False
        If TypeOf paramValue Is System.Reflection.Missing Then Return False
        ' A real Boolean from VBA is used as it is, so True and False need no parsing.
        If TypeOf paramValue Is Boolean Then Return DirectCast(paramValue, Boolean)
        Dim s As String = SwUrlParamText(paramValue).ToLowerInvariant()
        ' Only an empty value, "0", "false" and "否" count as False. Any other text or number turns
        ' the flag on: -1, "1" and even "no" all give True.
        If s = "" OrElse s = "0" OrElse s = "false" OrElse s = "否" Then Return False
        Return True
    End Function
    ''' <summary>
    ''' SwUrlOp：地区参数解析（数字编号0-34 / 中文/简称/拼音 / Region 枚举 → Region 枚举）。
    ''' </summary>
    Private Shared Function ResolveRegionParam(ByVal paramValue As Object) As Region
        If paramValue Is Nothing Then Return Region.Standard
        If TypeOf paramValue Is System.Reflection.Missing Then Return Region.Standard
        ' An actual Region value passed from .NET code skips all parsing.
        If TypeOf paramValue Is Region Then Return DirectCast(paramValue, Region)
        Dim s As String = SwUrlParamText(paramValue).ToLowerInvariant()
        If s = "" Then Return Region.Standard
        Dim num As Double
        ' 数字编号
        If Double.TryParse(s, num) Then
            Dim ni As Integer = CInt(num)
            ' A number that is not a defined Region value falls back to Standard rather than
            ' raising an error.
            If [Enum].IsDefined(GetType(Region), ni) Then Return CType(ni, Region)
            Return Region.Standard
        End If
        ' The alias keys are all lowercase or Chinese, and the lookup key was lowercased, so "BJ"
        ' and "bj" both resolve. Chinese text is unaffected by lowercasing.
        If RegionAliasMap.ContainsKey(s) Then Return RegionAliasMap(s)
        Dim parsed As Region
        ' As a last step, any enum member name is accepted without regard to case. Text that is
        ' still not recognised silently becomes Standard.
        If [Enum].TryParse(s, True, parsed) Then Return parsed
        Return Region.Standard
    End Function
    ''' <summary>
    ''' SwUrlOp：别名模糊匹配（三级：精确-前缀-包含），返回命中的所有类别（按优先级排序：精确最高）。
    ''' </summary>
    Private Function MatchCategoryList(ByVal queryText As String) As List(Of UrlCategory)
        Dim results As New List(Of UrlCategory)
        If String.IsNullOrEmpty(queryText) Then
            Return results
        End If
        ' The lowered query is used against enum names and alias prefixes. The original queryText
        ' is used for the exact alias comparison and for the query-starts-with-alias test; both of
        ' these ignore case anyway.
        Dim qLower As String = queryText.ToLowerInvariant()
        Dim exactMatch As New List(Of UrlCategory)
        Dim prefixMatch As New List(Of UrlCategory)
        Dim containMatch As New List(Of UrlCategory)
        For Each cat As UrlCategory In [Enum].GetValues(GetType(UrlCategory))
            ' The zero value of the enum is skipped, as are the two-step members on the next
            ' check, so neither can ever be returned.
            If CInt(cat) = 0 Then Continue For
            ' 已取消的两步申报类别不再匹配
            If IsTwoStepCategory(cat) Then Continue For
            Dim aliases As String() = Nothing
            ' A category with no aliases can still match through its enum name, so an empty array
            ' stands in for the missing entry.
            If Not CategoryAliases.TryGetValue(cat, aliases) Then aliases = New String() {}
            Dim matchLevel As Integer = 0 ' 0无 1包含 2前缀 3精确
            Dim catName As String = cat.ToString().ToLowerInvariant()
            ' The enum name is scored first: an exact name scores 3, a name that starts with the
            ' query scores 2, and a name that contains the query scores 1. For example, "import"
            ' is a prefix of importdec and scores 2.
            If catName = qLower Then
                matchLevel = 3
            ElseIf catName.StartsWith(qLower, StringComparison.OrdinalIgnoreCase) Then
                If matchLevel < 2 Then matchLevel = 2
            ElseIf catName.IndexOf(qLower, StringComparison.OrdinalIgnoreCase) >= 0 Then
                If matchLevel < 1 Then matchLevel = 1
            End If
            ' Alias scoring can only raise the level that the name check set. The category keeps
            ' the best score from its name and any of its aliases.
            For Each alias_ As String In aliases
                If String.IsNullOrEmpty(alias_) Then Continue For
                If String.Compare(alias_, queryText, True) = 0 Then
                    If matchLevel < 3 Then matchLevel = 3
                ElseIf alias_.StartsWith(qLower, StringComparison.OrdinalIgnoreCase) OrElse queryText.StartsWith(alias_, StringComparison.OrdinalIgnoreCase) Then
                    If matchLevel < 2 Then matchLevel = 2
                ElseIf alias_.IndexOf(qLower, StringComparison.OrdinalIgnoreCase) >= 0 Then
                    If matchLevel < 1 Then matchLevel = 1
                End If
            Next
            If matchLevel = 3 Then
                exactMatch.Add(cat)
            ElseIf matchLevel = 2 Then
                prefixMatch.Add(cat)
            ElseIf matchLevel = 1 Then
                containMatch.Add(cat)
            End If
        Next
        ' 按优先级返回：精确 > 前缀 > 包含，命中多条全部返回
        results.AddRange(exactMatch)
        results.AddRange(prefixMatch)
        results.AddRange(containMatch)
        Return results
    End Function
    ''' <summary>
    ''' SwUrlOp：URL反向映射辅助方法 - 当query是网址或网址关键字时，找到对应类别。
    ''' 遍历所有类别的标准版网址，找出包含query关键字的类别（如 menu_id=spl、menu_id=dec001）。
    ''' </summary>
    Private Function MatchCategoryByUrlKeyword(ByVal queryText As String) As List(Of UrlCategory)
        ' Used only after alias matching fails. It searches the standard-version URL text instead
        ' of the alias names.
        Dim results As New List(Of UrlCategory)
        If String.IsNullOrEmpty(queryText) Then Return results
        For Each cat As UrlCategory In [Enum].GetValues(GetType(UrlCategory))
            If CInt(cat) = 0 Then Continue For
            If IsTwoStepCategory(cat) Then Continue For
            ' Builds the standard URL for each category. Categories with no template give "" and
            ' are excluded by the check below, so they never match.
            Dim fullUrl As String = GetUrl(cat, Region.Standard, False)
            ' The test is a case-insensitive substring search, so several categories can match one
            ' keyword. "menu_id=dec001" matches GoodsDeclare, ModifyCancel and
            ' GoodsDeclareChongqing, whose absolute URL contains the same menu id.
            If fullUrl <> "" AndAlso fullUrl.IndexOf(queryText, StringComparison.OrdinalIgnoreCase) >= 0 Then
                results.Add(cat)
            End If
        Next
        ' Results follow the enum value order, so SwUrlOp without returnAll returns the
        ' lowest-valued category that matched.
        Return results
    End Function
#End Region
End Class
