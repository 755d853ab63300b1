Imports System.Collections.Concurrent
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Threading

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

    ''' <summary>
    ''' 共享构造：CDPWebSocket.vb 等处声明而未赋初值的 Shared（ReadOnly）字段在此一次建好——
    ''' HTTP 客户端、日志队列与各锁、缓存容器，以及查表用的静态映射（取自代码本身：字段串常量、SwDocUrl 的单据类型、
    ''' 税费支付页签的元素 id 规则、GetDefaultSelector 的 mode 说明等）。
    ''' </summary>
    Shared Sub New()
        ' --- HTTP ---
        _clientHandler = New HttpClientHandler() With {.UseCookies = False, .AutomaticDecompression = Net.DecompressionMethods.GZip Or Net.DecompressionMethods.Deflate}
        ' The second argument, False, means disposing _httpClient does not dispose _clientHandler.
        ' The handler is kept in its own field. Requests made through this client time out after
        ' 30 seconds.
        _httpClient = New HttpClient(_clientHandler, False) With {.Timeout = TimeSpan.FromSeconds(30)}
        ' 长连接下载：超时由调用方的 CancellationTokenSource 控制
        _httpClientLong = New HttpClient(New HttpClientHandler() With {.UseCookies = False, .AutomaticDecompression = Net.DecompressionMethods.GZip Or Net.DecompressionMethods.Deflate}) With {.Timeout = Timeout.InfiniteTimeSpan}
        ' 脚本里的 arguments[ 改写为 __arguments[（见 ExecuteScript）
        _argumentsRegex = New Regex("\barguments\[", RegexOptions.Compiled)

        ' --- 日志、诊断尾迹、各锁与缓存容器 ---
        _logQueue = New ConcurrentQueue(Of String)()
        _logWriterLock = New Object()
        ' List(Of T) is not thread-safe. The lock object created on the next line is its
        ' counterpart.
        _diagTail = New List(Of String)()
        _diagTailLock = New Object()
        _expiryTimers = New Dictionary(Of String, Stopwatch)()
        _expirySliding = New Dictionary(Of String, Boolean)()
        _autoSyncTargets = New List(Of Global.VelreDex.ApiHelper.ApiHelper)()
        _autoSyncLock = New Object()
        ' Created unsignaled, so any thread that waits on it blocks until Set is called.
        _uiInitEvent = New ManualResetEvent(False)
        BaseResolveCache = New ConcurrentDictionary(Of String, String)()
        _autoLoginTimes = New List(Of DateTime)()
        _autoLoginLock = New Object()
        _autoLoginRng = New Random()
        _rnd = New Random()
        ' The alias caches created here and below use OrdinalIgnoreCase, so keys that differ only
        ' in letter case collide.
        _swFormAliasUser = New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        _swFormAliasDomCache = New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        _logicCloudCache = New Dictionary(Of String, Object(,))()
        _swFillUnprotCache = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        _swFillWbKindCache = New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        _swModuleUrlLock = New Object()
        _swIndexUrls = New ConcurrentDictionary(Of Integer, String())()
        _swIndexInitLock = New Object()
        mLogicRegex = New Global.VelreDex.RegexCOM.RegexCOM()

        ' --- 单一窗口站点 ---
        SwStandardHosts = {"www.singlewindow.cn", "swapp.singlewindow.cn", "app.singlewindow.cn"}
        ' 地方版门户（host 后缀，小写）
        SwLocalPortalHosts = {".chinaport.gov.cn"}
        ' 免登录入口（小写前缀）：门户首页与海关公开查询（SwIndexEnsureInit 的 18、25 号入口）
        _swNoLoginUrlPrefixes = {"https://www.singlewindow.cn/#/", "http://query.customs.gov.cn/"}
        ' 序号入口 → 默认侧边栏标题（未登记的序号不带标题）
        _swUrlCatIndexTitles = New Dictionary(Of Integer, String)()

        ' --- GetDefaultSelector：mode → 基础选择器（列表类取列表 table，表单类取 form；其余 mode 的模板自带定位）---
        BaseSelectorMap = New Dictionary(Of Integer, String) From {
            {1, SW_TRV_TABLE_SEL}, {11, SW_TRV_TABLE_SEL}, {110, SW_TRV_TABLE_SEL}, {12, SW_TRV_TABLE_SEL},
            {13, SW_TRV_TABLE_SEL}, {14, SW_TRV_TABLE_SEL}, {15, SW_TRV_TABLE_SEL}, {17, "#taxationQueryNTable"},
            {2, SW_TRV_FORM_SEL}, {21, SW_TRV_FORM_SEL}, {24, SW_TRV_FORM_SEL}, {25, SW_TRV_FORM_SEL},
            {27, SW_TRV_FORM_SEL}, {28, SW_TRV_FORM_SEL}}

        ' --- 字段序列 ---
        ' 查询列表列序 = SW_QUERY_LIST_FIELDLIST（'' 占位为空名）
        QUERY_LIST_FIELDS = SW_QUERY_LIST_FIELDLIST.Split("|"c).Select(Function(f) If(f = "''", "", f)).ToArray()
        SYBEVO_FIELDS_LEGACY = New String() {}
        SYBEVO_POS_FIELDS = New String() {}
        ' 弹窗位置式编解码的字段序：货物属性（goodsTargetInput）与许可证（goodsLimit）的字段与页面回填所用者同序
        GOODS_POS_FIELDS = {"stuff", "prodValidDt", "prodQgp", "engManEntCnm", "goodsSpec", "goodsModel", "goodsBrand", "produceDate", "prodBatchNo", "mnufctrRegNo"}
        LICENSE_POS_FIELDS = {"goodsLimitSeqNo", "licTypeCode", "licTypeName", "licenceNo", "licWrtofDetailNo", "licWrtofQty", "licWrtofUnit", "licWrtofUnitName", "licProduceDate"}
        ' 享惠字段键序以页面探测为准（GetXiangHuiKeys）；无页面可探测时无后备键序
        XIANGHUI_FIELDS_LEGACY = New String() {}
        ' Both names refer to the same empty array instance, not two separate arrays.
        XIANGHUI_POS_FIELDS = XIANGHUI_FIELDS_LEGACY

        ' --- 税费支付页签：tab_id → {pane, form, table, toolbar, pagination}（元素 id 后缀 N/P/S，见 swGetTaxGoodsInfo；
        '     页签窗格依次为 div#tab-1/2/3，见 TestCDP 的税费沙盒）---
        _taxPayTabMap = New Dictionary(Of String, String())()
        _taxPayTabNames = New Dictionary(Of String, String)()
        For Each t In {New String() {"unPay", "N", "未支付", "#tab-1"}, New String() {"payProcess", "P", "支付处理中", "#tab-2"}, New String() {"payFinish", "S", "支付完成", "#tab-3"}}
            ' Worked example: "unPay" with suffix "N" and pane "#tab-1" becomes {"#tab-1", "#tab-1
            ' form", "#taxationQueryNTable", "#tab-1 .fixed-table-toolbar", "#tab-1
            ' .fixed-table-pagination"}.
            _taxPayTabMap(t(0)) = {t(3), t(3) & " form", "#taxationQuery" & t(1) & "Table", t(3) & " .fixed-table-toolbar", t(3) & " .fixed-table-pagination"}
            ' Display names share the tab_id keys of _taxPayTabMap, so both tables cover the same
            ' three tabs.
            _taxPayTabNames(t(0)) = t(2)
        Next
        ' Forms a cycle, so payFinish wraps back to unPay. Following the table three times from
        ' any tab returns to that tab.
        _taxPayNextTab = New Dictionary(Of String, String) From {{"unPay", "payProcess"}, {"payProcess", "payFinish"}, {"payFinish", "unPay"}}

        ' --- 单证下载：类型名 → 类型号（SwDocUrl 中带文件名后缀的类型）；用户别名表 ---
        SwDocUserAlias = New Dictionary(Of String, String)()
        ' Two names map to "14". SwDocUrl picks between those two suffixes by ieFlag ("I" or "E"),
        ' and an exact-name lookup in SwDocNoResolve returns "14" for either name.
        SwDocNameToNo = New Dictionary(Of String, String) From {
            {"报关单", "3"}, {"备案清单", "4"}, {"商品附加页", "6"}, {"集装箱号附加页", "7"}, {"检验检疫信息附加页", "8"},
            {"准许提离通知书", "14"}, {"放行通知书", "14"}, {"审结通知书", "15"}, {"查验通知书", "16"}, {"准予进卡通知书", "18"},
            {"电子委托", "19"}, {"退税联", "31"}}
        ' 组包：类型号 → 表格编号列；报关单类单证按统一编号取（非 I/E 开头者先换统一编号），电子委托由统一编号预查协议号
        SwPackNoToCol = New Dictionary(Of String, String)()
        ' Numbers 5 and 21 to 28 are absent from this list and get no column. A name that resolved
        ' to one of them would get no SwPackSpec entry. The extra numbers 1, 2, 11, 12, 13 and 17
        ' have no name in SwDocNameToNo and serve only direct lookups by number.
        For Each n In {"1", "2", "3", "4", "6", "7", "8", "11", "12", "13", "14", "15", "16", "17", "18", "19"}
            SwPackNoToCol(n) = "统一编号"
        Next
        ' Unlike every other number, the refund copy is keyed by the customs number instead of the
        ' unified number.
        SwPackNoToCol("31") = "海关编号"
        SwPackSpec = New Dictionary(Of String, String)()
        ' Builds "number|column", plus "|预查" for 19. For example, "电子委托" gives "19|统一编号|预查", and
        ' "退税联" gives "31|海关编号". Names whose number has no column are skipped by the TryGetValue
        ' guard.
        For Each kv In SwDocNameToNo
            Dim col As String = Nothing
            If SwPackNoToCol.TryGetValue(kv.Value, col) Then SwPackSpec(kv.Key) = kv.Value & "|" & col & If(kv.Value = "19", "|预查", "")
        Next

        ' --- 表单别名内置表（键 "前缀|别名" → 字段名）：SwFormBuildAliasTable 的内置条目（基本/高级查询各用其字段名）---
        _swFormAliasBuiltIn = SwFormBuildAliasTable()

        ' --- 逻辑检查 ---
        LOGIC_QL = "““"
        LOGIC_QR = "””"
        ' Matches a single character in the range U+4E00 to U+9FA5, which is used to test whether
        ' text contains Chinese characters.
        _logicHanRegex = New Regex("[\u4e00-\u9fa5]", RegexOptions.Compiled)
        ' Count-type units. The next line holds weight units, so a unit can be classified by which
        ' of the two sets contains it.
        _logicUnitCountSet = New HashSet(Of String) From {
            "个", "件", "台", "套", "只", "双", "张", "支", "把", "条", "根", "块", "片", "卷", "箱", "包", "袋", "瓶", "罐", "桶",
            "盒", "对", "副", "辆", "架", "艘", "头", "匹", "株", "粒", "枚", "盘", "组", "份", "本", "册", "打", "筒", "听", "扎", "捆", "部", "顶", "幅", "发", "颗"}
        _logicUnitWeightSet = New HashSet(Of String) From {"千克", "克", "吨", "公斤", "磅", "盎司", "克拉", "公吨", "短吨", "长吨", "毫克"}

        ' --- 日期型字段（名称不含 date/日期、也不以 dt 结尾者）---
        SW_DATE_FIELD_EXACT = {"invtDclTime", "申报时间"}
    End Sub

End Class
End Namespace
