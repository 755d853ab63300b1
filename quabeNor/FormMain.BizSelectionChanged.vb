' Handles a pick in the function list box and gets the parameter box and help text ready for the
' chosen function. A pick first saves the current parameter box and stores the new selection in
' ConfigStore. It then chooses a help text by the exact item text. Next it loads the parameter
' text for the function's parameter family from the archive, or from a template when nothing is
' saved, and applies per-family upgrades and per-function extra lines. Its last step shows the
' help in the status area. A helper builds the rolling "+10/15/20/25 days" preset string used for
' the transit arrival-date parameter.
Imports System.Collections.Concurrent
Imports System.Text
Imports VelreDex.ExcelCOM

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs as the list box's SelectedIndexChanged handler. SaveBizParamBox is called before
    ''' _curBizName is reassigned, so anything it reads from that field still refers to the
    ''' previously selected function. A separator or empty selection returns before anything is
    ''' saved or changed.
    ''' </summary>
    Private Sub LbBiz_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' SelectedIndex is -1 when nothing is selected. This includes the re-entry caused by
        ' setting SelectedIndex = -1 below, which raises this event again and must stop here.
        If lbBiz.SelectedIndex < 0 Then Return
        Dim name = lbBiz.SelectedItem.ToString
        ' Items starting with "──" act as group headings in the list and are not functions.
        ' Clearing the selection keeps them from being chosen, and returning early leaves the
        ' parameter box and _curBizName as they were.
        If name.StartsWith("──") Then
            lbBiz.SelectedIndex = -1
            Return
        End If
        SaveBizParamBox()
        _curBizName = name
        ' Stores the chosen function under section "界面", key "选中功能", so the selection is kept
        ' across runs.
        ConfigStore.SetValue("界面", "选中功能", name)
        ' howto starts empty, but every branch of the Select Case below assigns it. family and
        ' param are always set after the Select.
        Dim howto As String = "", family As String, param As String
        ' This Select only picks the help text. Matching is on the exact list item text, so an
        ' item whose text differs from every case falls to Case Else and gets only the generic
        ' prompt.
        Select Case name
            Case "登录单一窗口"
                ' The login help lists the section numbers accepted in the parameter box. Keep it
                ' in step with whatever resolves those numbers if the numbers change.
                howto = "打开/接管 Chrome 并自动登录单一窗口（未登录自动卡登录，已登录直达目标页，之后自动进入业务框架）。" & vbCrLf &
                        "参数框：" & vbCrLf &
                        "【版块序号/网址：】填版块序号或完整网址，默认预填 1 并附 1~8 常用序号速查（全量序号见下方对照）；" & vbCrLf &
                        "【卡口令：】填卡口令，留空=默认口令——已登录时不需要卡口令，直接切换进入目标页面；出于安全考虑，卡口令不做存档（不落盘），非默认口令每次执行需人工录入；" & vbCrLf &
                        "【通道：】双击循环切换 Chrome/内嵌浏览器（默认 Chrome）；填 内嵌浏览器 则唤起内嵌浏览器窗体并登录（用其登录链）" & vbCrLf &
                        "版块序号对照：" & vbCrLf &
                        " 货物申报：1 货物申报、11 进口、12 出口、15 修撤单、16 报关统计" & vbCrLf &
                        " 转关系统：2 转关系统、21 转关录入、22 多次中转录入" & vbCrLf &
                        " 加贸平台：3 加贸手册、4 加贸账册、5 特殊监管区域、6 保税物流" & vbCrLf &
                        " 税费与其他：7 税费支付、8 减免税、18 登录单一主页、25 新舱单查询" & vbCrLf &
                        " 跨境贸易：33 跨境出口、34 跨境进口" & vbCrLf &
                        " 快件：41 快件舱单、42 快件报关单、43 舱单申报、44 报关单申报"
            ' The Chrome and embedded-browser variants share one case because their help text is
            ' identical. The other functions below give each variant its own case.
            Case "报关数据查询", "内嵌浏览器-报关数据查询"
                howto = "同步参数框的五行条件至单一窗口【报关数据查询】页面，并执行查询；" & vbCrLf &
                        "五行参数：报关单类型/进出口标志/是否结关/企业类别/日期区间；" & vbCrLf &
                        "双击任一行参数，可在预设值间滚动切换（日期行双击可切换常用语并自动换算起止日期，按住 Ctrl 双击=反向切换，也可直接改日期数字——常用语与数字区间不一致时以数字为准）。" & vbCrLf &
                        "日期区间可加 next/prev 关键字（位置不限）：以单一窗口页面当前日期为基点，向后/向前平移一个周期（本行常用语代表的周期，无常用语则默认一个月）；" & vbCrLf &
                        "周期示例：【上月 20261001-20261031 next】，执行查询则是查11月并自动写回参数框【上月 20261101-20261130 next】，连续执行即一个月一个月滚动翻查"
            ' Help for the date-segment × condition loop. The segment example in the text
            ' (20250305 with 6 months gives 20250305-20250904) is the rule the loop is described
            ' as following: start plus N calendar months, minus one day.
            Case "遍历查询提取", "内嵌浏览器-遍历查询提取"
                howto = "按日期段×条件组合双层循环执行报关数据查询并全量提取，结果去重拼接后填入数据输出区（查询列表类型，可直接批量导出等链式操作）。" & vbCrLf &
                        "执行流：按【间隔月数】把日期区间切成多个自然月段（段止超当天自动截断），每个日期段内遍历条件组合——" & vbCrLf &
                        " 【报关单类型：】【进出口标志：】【是否结关：】留空的维度参与遍历，填值=定住该维度——可灵活组合（三行都空=类型×进出口×结关 2×2×2 最多 8 组，与 VBA 原模式一致；报关单类型「空」档=一般报关单+备案清单两遍）；" & vbCrLf &
                        " 【企业类别：】全程维持不参与遍历；留空=不清空页面现值（保持单一窗口当前筛选，本次查询不使用该条件）。" & vbCrLf &
                        "参数框：" & vbCrLf &
                        " 【日期区间：】必填，8位起-8位止（如 20250305-20261114）或常用语——双击切换常用语预设（Ctrl+双击反向）并自动换算起止日期；" & vbCrLf &
                        " 【间隔月数：】每段月数，默认 6（段止=段起加月数个自然月再减1天，如 20250305 起→段 20250305-20250904）；" & vbCrLf &
                        " 【去重：】默认 是——按统一编号跨段跨组累积去重；" & vbCrLf &
                        "各行支持双击循环切换（报关单类型/进出口标志/是否结关三态：空→值→值→空；间隔月数 1/3/6/12 环；去重 是↔否）；" & vbCrLf &
                        "每组查询间随机间隔数秒防反爬（区间大耗时长属正常）；运行中点执行按钮=停止（已完成部分照常写入输出区）；" & vbCrLf &
                        "状态栏逐轮显示各组合的查询条件+票数明细（每组一行，双击状态栏弹窗逐行全览并复制到剪贴板；总数据存疑时照明细人工设条件执行报关数据查询即可抽查任意一组）"
            ' The Chrome and embedded-browser download texts are word-for-word the same apart from
            ' the first line. An edit to one usually belongs in both.
            Case "下载报关单"
                howto = "以数据输出区编号下载报关单据PDF" & vbCrLf &
                        "勾选行优先，无勾选则下载全部编号，统一编号列优先作为编号标准，其次报关单号/海关编号列。" & vbCrLf &
                        "仅支持统一编号族 9 种类型：报关单/备案清单/出口转关单/商品附加页/集装箱号附加页/检验检疫信息附加页/电子委托（含各加后缀变体，如【报关单加后缀】）。" & vbCrLf &
                        "参数框：" & vbCrLf &
                        " 【单据类型：】填逗号分隔类型名（如 备案清单,商品附加页），留空=报关单；" & vbCrLf &
                        " 【水印PDF：】填水印PDF文件完整路径，则表示要添加水印。" & vbCrLf &
                        " 【保存目录：】 默认 D:\Chrome下载，路径下已有文件跳过（重跑=只补失败票），进度实时显示" & vbCrLf &
                        "放行通知书等通知书族，需使用专用编号进行下载，本功能不支持，需要全功能请使用【单一窗口报关单综合处理软件】程序工作簿。" & vbCrLf &
                        "列表同有统一编号、报关单号（海关编号）两列时，按报关单号命名。"
            ' Same text as the Chrome download case except for the leading "在内嵌浏览器" line.
            Case "内嵌浏览器-下载报关单"
                howto = "在内嵌浏览器，以数据输出区编号下载报关单据PDF" & vbCrLf &
                        "勾选行优先，无勾选则下载全部编号，统一编号列优先作为编号标准，其次报关单号/海关编号列。" & vbCrLf &
                        "仅支持统一编号族 9 种类型：报关单/备案清单/出口转关单/商品附加页/集装箱号附加页/检验检疫信息附加页/电子委托（含各加后缀变体，如【报关单加后缀】）。" & vbCrLf &
                        "参数框：" & vbCrLf &
                        " 【单据类型：】填逗号分隔类型名（如 备案清单,商品附加页），留空=报关单；" & vbCrLf &
                        " 【水印PDF：】填水印PDF文件完整路径，则表示要添加水印。" & vbCrLf &
                        " 【保存目录：】 默认 D:\Chrome下载，路径下已有文件跳过（重跑=只补失败票），进度实时显示" & vbCrLf &
                        "放行通知书等通知书族，需使用专用编号进行下载，本功能不支持，需要全功能请使用【单一窗口报关单综合处理软件】程序工作簿。" & vbCrLf &
                        "列表同有统一编号、报关单号（海关编号）两列时，按报关单号命名。"
                '——报关数据列表（查询结果→数据输出区）——
            Case "获取报关查询列表"
                ' The filter syntax described here (| between fields, comma = or, semicolon = and,
                ' reg/fun prefixes) is also summarized in the 核注 list help further down. Keep both
                ' texts consistent.
                howto = "先在 Chrome 中打开单一窗口【报关数据查询】页面并完成查询，再执行列表数据获取；" & vbCrLf &
                        "列表填入数据输出区（默认整表替换，双击累加模式行可切换累加）。" & vbCrLf &
                        "获取时自动筛选（2026-11-15 新增，三参数任一为空=不筛选）：" & vbCrLf &
                        " 【筛选方式：】双击循环 空=不筛选→排除=剔除命中行→保留=只留命中行；" & vbCrLf &
                        " 【累加模式：】双击切换 替换=整表替换（默认，筛结果与上次可比对）↔累加=同类型自动累加；" & vbCrLf &
                        " 【筛选栏目：】列号或列头名（可混用逗号分隔，如 3,4,8 或 海关编号,3——列名先精确后包含匹配，命中多列请用列号）；" & vbCrLf &
                        " 【筛选文本：】与栏目列号一一对应，多字段用 | 分隔；字段内逗号=或、分号=与、横杠连数字区间（如 1-10）；" & vbCrLf &
                        "     reg 开头=正则（区分大小写）；fun 开头=函数表达式（@@=当前格值，如 fun left(@@,2)=52）；文本含符号本身用 [,][;][-]"
            Case "内嵌浏览器-获取报关查询列表"
                ' The embedded-browser list help does not repeat the filter syntax. It points back
                ' to the Chrome version's text instead.
                howto = "先在 内嵌浏览器 中打开单一窗口【报关数据查询】页面并完成查询，再执行列表数据获取；" & vbCrLf &
                        "列表填入数据输出区（默认整表替换，双击累加模式行可切换累加）。" & vbCrLf &
                        "获取时自动筛选与累加模式参数与 Chrome 版同款（筛选方式/筛选栏目/筛选文本/累加模式），详见 Chrome 版功能提示"
                '——报关单数据提取（编号清单/详情页→填表+可选输出区）——
            Case "获取报关单数据"
                ' Both 获取报关单数据 variants end up in the 报关单编号清单 family handled after the Select.
                ' That is where their extra "获取内容：" line is appended.
                howto = "提取报关单详情数据并填入数据输出区" & vbCrLf &
                        "参数框：" & vbCrLf &
                        " 【编号清单：】填了编号清单（首编号须为完整18位，后续逗号短号或横杠区间（冒号亦可），上限100票，超出请改用批量导出），自动查询并进入详情页面获取数据；留空或非编号文本，则提取当前详情页（此时需已在报关单详情页面）。" & vbCrLf &
                        " 【获取内容：】填 表头/表体/合并（双击该行循环切换）：表头以【表头数据】工作表标题行格式、表体以【表体数据】格式、合并以【合并导出数据】格式累加到数据输出区"
            Case "内嵌浏览器-获取报关单数据"
                howto = "在 内嵌浏览器 中，提取报关单详情数据并填入数据输出区" & vbCrLf &
                        "参数框：" & vbCrLf &
                        " 【编号清单：】填了编号清单（首编号须为完整18位，后续逗号短号或横杠区间（冒号亦可），上限100票，超出请改用批量导出），自动查询并进入详情页面获取数据；留空或非编号文本，则提取当前详情页（此时需已在报关单详情页面）。" & vbCrLf &
                        " 【获取内容：】填 表头/表体/合并（双击该行循环切换）：表头以【表头数据】工作表标题行格式、表体以【表体数据】格式、合并以【合并导出数据】格式累加到数据输出区"
            ' Describes six fill modes and two save formats. The embedded version below differs in
            ' stating that JSON export is Chrome-only.
            Case "批量导出报关单"
                howto = "以编号清单或数据输出区 统一编号/报关单号 列自动查询导出报关单详情数据" & vbCrLf &
                        "编号来源：编号清单： 行填了用它（首编号须完整，后续逗号短号或横杠区间）；" & vbCrLf &
                        "留空=输出区列表取号（勾选行优先，无勾选则导出全部编号）；" & vbCrLf &
                        "导出前自动确认接收工作簿已打开（未打开则会在同路径下新建工作簿并打开）；输出区三档模式不落簿不确认。" & vbCrLf &
                        "参数框：" & vbCrLf &
                        " 【填表模式：】值填 批量填表=导出全程不占用表格软件、结束后一次性写入；" & vbCrLf &
                        "     批量填表后加数字=定票存档（如 批量填表100 表示每100票写入保存一次）；" & vbCrLf &
                        "     值填 缓存填表=不导出，把上次批量导出中提取成功但填表失败的票直接写入三表（秒级补救）；" & vbCrLf &
                        "     值填 逐票填表 或留空=导一票填一票（默认）；" & vbCrLf &
                        "     值填 输出区表头/输出区表体/输出区合并=导出数据不填表不落簿（全程不占用表格软件），" & vbCrLf &
                        "     整批收进数据输出区替换原列表数据（报关单表头/表体/合并三种列结构，与导入报关单数据同口径，" & vbCrLf &
                        "     可直接接续导入；双击该行可在六模式间循环切换）。" & vbCrLf &
                        " 【保存格式：】双击切换 Excel表格（默认）↔JSON文件；" & vbCrLf &
                        "     JSON文件=每票导出一份原生结构 .json（单一窗口原始字段+信封 cusCiqNo/entryId/exportTime）到 【保存目录：】，" & vbCrLf &
                        "     不填表不占用表格软件（对接第三方用；填表模式参数忽略；仅 Chrome 通道支持）；" & vbCrLf &
                        " 【保存目录：】JSON 文件导出目录（文件名=海关编号.json 优先，缺海关编号才用统一编号，同名覆盖=重跑取最新）；内容=轻信封+页面原生结构（表头/表体冗余列与填表专用字段已剔除）；" & vbCrLf &
                        "数据输出区没有编号且当前已在报关单详情页面时，直接导出当前页报关单数据填表；输出区三档时直达=当前页写入输出区" & vbCrLf &
                        "成功票自动取消选中，失败票保持选中，再次执行即补充导出"
            ' Unlike the Chrome text, this one says double-click cycles three modes rather than
            ' six, and that JSON save format is not supported.
            Case "内嵌浏览器-批量导出报关单"
                howto = "在 内嵌浏览器 中，以编号清单或数据输出区 统一编号/报关单号 列自动查询导出报关单详情数据" & vbCrLf &
                        "编号来源与 Chrome 版同款（编号清单： 行优先，留空=输出区列表勾选优先）；" & vbCrLf &
                        "导出前自动确认接收工作簿已打开（未打开则会在同路径下新建工作簿并打开）。" & vbCrLf &
                        "参数框：" & vbCrLf &
                        " 【填表模式：】值填 批量填表=导出全程不占用表格软件、结束后一次性写入；" & vbCrLf &
                        "     批量填表后加数字=定票存档（如 批量填表100 表示每100票写入保存一次）；" & vbCrLf &
                        "     值填 缓存填表=不导出，把上次批量导出中提取成功但填表失败的票直接写入三表（秒级补救）；" & vbCrLf &
                        "     值填 逐票填表 或留空=导一票填一票（默认，双击该行可在三模式间循环切换）；" & vbCrLf &
                        "     值填 输出区表头/输出区表体/输出区合并=导出数据不填表不落簿，整批收进数据输出区" & vbCrLf &
                        "     替换原列表数据（报关单表头/表体/合并三种列结构，与导入报关单数据同口径，可接续导入）。" & vbCrLf &
                        " 【保存格式：】JSON 文件暂仅 Chrome 版支持（内嵌版不支持，其余参数同 Chrome 版）；" & vbCrLf &
                        "数据输出区没有编号且当前已在报关单详情页面时，直接导出当前页报关单数据填表；输出区三档时直达=当前页写入输出区" & vbCrLf &
                        "成功票自动取消选中，失败票保持选中，再次执行即补充导出"
            ' This function only runs the query. The help points the user to 获取核注清单查询列表 for
            ' collecting the results.
            Case "核注数据查询"
                howto = "同步参数框的条件至单一窗口【保税核注清单查询】页面，并执行查询；" & vbCrLf &
                        "参数行：企业类型/企业海关编码/进出口/日期组/查询区间/数据状态/清单编号/统一编号；" & vbCrLf &
                        "双击任一行参数，可在预设值间滚动切换（按住 Ctrl 双击=反向切换；企业类型：经营单位↔申报单位；进出口：进口↔出口；日期组：录入日期↔申报日期；查询区间：今天/昨天/本周/本月/默认——默认=页面登录后自带区间）。" & vbCrLf &
                        "企业海关编码（页面红*项）：填值=按填的编码查询；留空=保留页面当前值，" & vbCrLf &
                        "     页面也为空时自动取页面下拉预设第一项，仍取不到则中断并提示；" & vbCrLf &
                        "只执行查询，查询结果请再执行【获取核注清单查询列表】"
            ' Shares its filter and accumulate parameters with the customs list function. Only the
            ' page named in the first line differs.
            Case "获取核注清单查询列表"
                howto = "先在 Chrome 中打开单一窗口【保税核注清单查询】页面并完成查询，再执行列表数据获取；" & vbCrLf &
                        "列表填入数据输出区（默认整表替换，双击累加模式行可切换累加）。" & vbCrLf &
                        "获取时自动筛选（与获取报关查询列表同款三参数）：" & vbCrLf &
                        " 【筛选方式：】双击循环 空=不筛选→排除=剔除命中行→保留=只留命中行；" & vbCrLf &
                        " 【累加模式：】双击切换 替换=整表替换（默认）↔累加=同类型自动累加；" & vbCrLf &
                        " 【筛选栏目：】列号或列头名（可混用逗号分隔；列名先精确后包含匹配，命中多列请用列号）；" & vbCrLf &
                        " 【筛选文本：】多字段用 | 分隔；逗号=或、分号=与、横杠连数字区间；reg 开头=正则；fun 开头=函数表达式（@@=当前格值）"
            ' Help for 核注 batch export. The family lookup below routes this name through
            ' MigrateSplitFamilyArchive when the family is 批量导出核注.
            Case "批量导出核注清单"
                howto = "以编号清单或数据输出区 预录入统一编号/清单编号 列自动查询导出核注清单详情数据" & vbCrLf &
                        "编号来源：编号清单： 行填了用它（首编号须完整，后续逗号短号或横杠区间）；" & vbCrLf &
                        "留空=输出区列表取号（勾选行优先，无勾选则导出全部编号）；" & vbCrLf &
                        "导出前自动确认接收工作簿已打开（未打开则会在同路径下新建工作簿并打开）；输出区三档模式不落簿不确认。" & vbCrLf &
                        "参数框：" & vbCrLf &
                        " 【填表模式：】值填 批量填表=导出全程不占用表格软件、结束后一次性写入；" & vbCrLf &
                        "     批量填表后加数字=定票存档（如 批量填表100 表示每100票写入保存一次）；" & vbCrLf &
                        "     值填 缓存填表=不导出，把上次批量导出中提取成功但填表失败的票直接写入三表（秒级补救）；" & vbCrLf &
                        "     值填 逐票填表 或留空=导一票填一票（默认）；" & vbCrLf &
                        "     值填 输出区表头/输出区表体/输出区合并=导出数据不填表不落簿（全程不占用表格软件），" & vbCrLf &
                        "     整批收进数据输出区替换原列表数据（核注表头/核注表体/核注合并三种列结构，与存档簿同格式；" & vbCrLf &
                        "     双击该行可在六模式间循环切换）。" & vbCrLf &
                        "编号清单行与输出区均无编号且当前已在核注清单详情/编辑页面时，输出区三档=当前页直写输出区。" & vbCrLf &
                        "填表三档：成功票自动取消选中，失败票保持选中，再次执行即补充导出；" & vbCrLf &
                        "输出区三档：导出数据整表替换输出区（原列表不再保留），失败票需重新取列表后勾选补导"
            ' Help text for importing into the 核注 list body. It names the two import modes that
            ' the 导入模式 parameter cycles between.
            Case "导入核注清单数据"
                howto = "把数据输出区数据导入当前核注清单详情/编辑页表体（仅 Chrome；须先停留在核注清单编辑页面）；" & vbCrLf &
                        "两个入口=两种数据来源（【导入模式：】双击循环切换）：" & vbCrLf &
                        " 报关单合并=输出区为报关单合并导出数据（获取合并数据产出），按报关单字段转换后注入核注清单表体；" & vbCrLf &
                        " 核注清单合并=输出区为核注清单导出数据（批量导出核注清单·输出区表体/合并档产出），整表直传转换核心；" & vbCrLf &
                        " 【表体模式：】追加=在现有表体后加行（默认）；重载=清空表体后载入（双击切换）；" & vbCrLf &
                        " 【料号前段：】【料号起始值：】报关单源料号生成制（前段+3位序号）；核注源料号直取不生成；两者均空=不生成料号；" & vbCrLf &
                        " 【报关单商品序号：】是=按行号重排；否=保留源值（双击切换）；" & vbCrLf &
                        " 【危化品标志：】透传（空=保留源值）；" & vbCrLf &
                        " 【进出口：】留空=自动判（源数据进出口列首行值）；出口清单建议显式填 出口——防默认进口方向"
                '——报关单数据-逻辑检查（编号清单→校验→输出区）——
            Case "报关单逻辑检查"
                ' The logic-check names use the 报关单编号清单 family, the same family as 获取报关单数据. Their
                ' "获取内容：" line is stripped further down.
                howto = "对报关单详情数据做逻辑校验（复用 DLL 现成校验规则）；" & vbCrLf &
                        "参数框：" & vbCrLf &
                        " 【编号清单：】行填 统一编号或报关单号（自动查询进入详情页），留空=当前详情页；" & vbCrLf &
                        "校验结果填入数据输出区（汇总+校验项逐行显示，每次全新加载）"
            Case "内嵌浏览器-报关单逻辑检查"
                howto = "在 内嵌浏览器 中，对报关单详情数据做逻辑校验（复用 DLL 现成校验规则）；" & vbCrLf &
                        "参数框：" & vbCrLf &
                        " 【编号清单：】行填 统一编号或报关单号（自动查询进入详情页），留空=当前详情页；" & vbCrLf &
                        "校验结果填入数据输出区（汇总+校验项逐行显示，每次全新加载）"
                '——转关数据组装————
            Case "导入转关单数据", "内嵌浏览器-导入转关单数据"
                ' The transit-import help text is long because it documents every parameter row.
                ' UpgradeTransitParams is applied to this family's saved archive when it is
                ' loaded.
                howto = "把数据输出区的报关单合并数据生成为单一窗口【转关录入】导入模版文件" & vbCrLf &
                        "勾选行优先，无勾选则用全部行；生成成功后弹窗显示模版文件路径，" & vbCrLf &
                        "再在转关录入页面导入该文件（本功能本地组装+写文件，不操作页面）；" & vbCrLf &
                        vbCrLf &
                        "参数框（一参一行，双击值尾环循环切换）：" & vbCrLf &
                        " 【执行环节：】第一行先定做什么（双击循环三态）：仅生成模版=只组装写文件；" & vbCrLf &
                        "     仅上传模版=不上传生成，直接上传【保存路径：】指向的模版文件（默认=标准" & vbCrLf &
                        "     模版=上次生成产物；此环节不需要输出区数据）；两者均做=生成后自动上传到" & vbCrLf &
                        "     转关查询页（版块 2，Chrome 通道），返回新转关单统一编号；" & vbCrLf &
                        " 【关区模式：】代表各关区特定录入规则分流（不是具体关区通关参数）：" & vbCrLf &
                        "     重庆=水路/铁路/西安模式全口径（提运单集装箱数不录、有关锁字典）；" & vbCrLf &
                        "     成都=无水路英文船名航次、无西安模式、集装箱数录实际、承运单位默认=申报单位名称；" & vbCrLf &
                        "     郑州=走成都分支；" & vbCrLf &
                        "     切到测试模式=无值参数行自动填测试数据（有值项照旧，跑通用）；" & vbCrLf &
                        "     测试模式数据不存档——切回正常关区/下次打开仍是正常备案数据；" & vbCrLf &
                        " 【转关方式：】/【预计抵运指运地日期：】（默认档=当天+10/15/20/25 天）/【特殊模式：】（西安模式=重庆关区模式内分流）留空=不填；" & vbCrLf &
                        " 【箱号模式：】1=录首个箱号、2=录全部箱号（默认 2）；" & vbCrLf &
                        " 【所有商品完整录入：】【成交数量：】默认否；" & vbCrLf &
                        " 【品名加等：】默认是（未全录/多项时自动加等）；" & vbCrLf &
                        " 【境内运输方式名称：】【境内运输工具编号：】【车次号/航次：】【运输工具英文名：】【英文航次：】【关锁号：】【承运单位名称：】【备注：】留空=不填；" & vbCrLf &
                        " 【保存路径：】默认=标准模版（直接打开写入，导入单一窗口直接选它）；" & vbCrLf &
                        "     填自定义文件名（.xlsx 结尾）=文件不存在时自动从标准模版生成；" & vbCrLf &
                        "     填文件夹=生成 转关导入模版_时间戳.xlsx；写入前自动清空旧数据"
                '——转关系统上传————
            Case "转关单模版上传", "内嵌浏览器-转关单模版上传"
                ' Help for uploading the transit template. It describes chaining from the import
                ' function when that function's auto-upload option is on.
                howto = "把转关导入模版上传到单一窗口转关单查询页面（自动导入）" & vbCrLf &
                        "参数框：" & vbCrLf &
                        " 【版块序号：】填 2=转关查询页（默认 2，双击可切换 1~8）；" & vbCrLf &
                        " 【模版文件路径：】要上传的模版文件（默认=标准模版，与生成环节默认一致——" & vbCrLf &
                        "     联合使用时零参数）；" & vbCrLf &
                        " 【通道：】填 Chrome 或 内嵌浏览器（双击切换）；" & vbCrLf &
                        " 上传成功=弹窗显示新转关单统一编号（写入数据输出区）；" & vbCrLf &
                        " 联合执行=【导入转关单数据】参数 生成后自动上传 切到 是——生成模版后自动接本功能"
                '——报关单数据导入(Chrome 原生填表)——
            Case "导入报关单数据"
                ' Help for importing customs data in Chrome. It directs 核注 body imports to the
                ' separate 核注 import function.
                howto = "把数据输出区的报关单数据（【获取报关单数据】的结果）导入当前报关单详情页面" & vbCrLf &
                        "勾选行优先，无勾选则导入全部行；" & vbCrLf &
                        "参数框：" & vbCrLf &
                        " 【导入内容：】填 表头/表体/全部（默认表头，双击可循环切换）；" & vbCrLf &
                        "     选择数据含多票表头时会提示确认，继续则使用第一条数据的表头；" & vbCrLf &
                        "     表头/表体/合并导出 三类数据表会按列特征自动识别；" & vbCrLf &
                        " 【表体模式：】填 追加=在表体末尾逐行追加（默认）、重载=清空表体后载入——双击两行参数可在预设值间循环切换；" & vbCrLf &
                        "核注清单表体导入请使用【导入核注清单数据】（核注表体/核注清单合并两入口）"
            ' Embedded-browser copy of the Chrome import help, differing only in the first line.
            Case "内嵌浏览器-导入报关单数据"
                howto = "在 内嵌浏览器 中，把数据输出区的报关单数据导入当前报关单详情页面" & vbCrLf &
                        "勾选行优先，无勾选则导入全部行；" & vbCrLf &
                        "参数框：" & vbCrLf &
                        " 【导入内容：】填 表头/表体/全部（默认表头，双击可循环切换）；" & vbCrLf &
                        "     选择数据含多票表头时会提示确认，继续则使用第一条数据的表头；" & vbCrLf &
                        "     表头/表体/合并导出 三类数据表会按列特征自动识别；" & vbCrLf &
                        " 【表体模式：】填 追加=在表体末尾逐行追加（默认）、重载=清空表体后载入——双击两行参数可在预设值间循环切换；" & vbCrLf &
                        "核注清单表体导入请使用【导入核注清单数据】（核注表体/核注清单合并两入口）"
            ' Any list item without a dedicated case gets this single-line prompt.
            Case Else
                howto = "点击【执行功能】运行"
        End Select
        ' Several function names map to one parameter family. The family, not the function name,
        ' is the key for the saved parameter text, so those functions share one archive.
        family = BizParamFamily(name)
        ' For the two 核注 families, MigrateSplitFamilyArchive runs with the related older family
        ' name before the archive is read. The read on the next line therefore sees whatever it
        ' writes. It runs on every selection of such a function.
        If family = "查询列表核注" Then MigrateSplitFamilyArchive(family, "查询列表")
        If family = "批量导出核注" Then MigrateSplitFamilyArchive(family, "批量导出")
        ' Reads section "参数框", key family, with "" as the default, and passes it through
        ' NormalizeBizParamArchive. An empty result decides between the template branch and the
        ' saved-text branch.
        param = NormalizeBizParamArchive(family, ConfigStore.GetString("参数框", family, ""))
        ' For the login family, an empty archive is replaced by the template first, so this branch
        ' always runs the full upgrade chain. The innermost call, UpgradeChannelLine, runs first,
        ' then UpgradeModuleSelLine, then alignment with the template, then cycle-tail
        ' normalization.
        If family = "登录" Then
            If param = "" Then param = BizParamTemplate(family)
            txtBizIn.Text = BizNormalizeCycleTails(AlignSavedWithTemplate(family,
                            UpgradeModuleSelLine(UpgradeChannelLine(param))))
        ElseIf param <> "" Then
            ' Saved text for other families is aligned with the template and tail-normalized. The
            ' transit family alone gets UpgradeTransitParams applied before alignment.
            txtBizIn.Text = BizNormalizeCycleTails(AlignSavedWithTemplate(family,
                If(family = "转关单数据导入", UpgradeTransitParams(param), param)))
        Else
            ' With no saved text, the raw template is shown without alignment or tail
            ' normalization.
            txtBizIn.Text = BizParamTemplate(family)
        End If
        ' Per-function adjustments for the shared 报关单编号清单 family. They are applied after the
        ' family text is loaded, so they never become part of the family template itself.
        If family = "报关单编号清单" Then
            If name = "获取报关单数据" OrElse name = "内嵌浏览器-获取报关单数据" Then
                ' The content choice is kept under its own key, "报关单编号清单.获取内容", outside the family
                ' archive, with "合并数据" as the default. Other functions in the family therefore
                ' never see the line.
                Dim oldC = ConfigStore.GetString("参数框", "报关单编号清单.获取内容", "合并数据")
                ' Appends the content line after a line break, or as the only line when the box is
                ' empty, so an empty box never starts with a blank line.
                txtBizIn.Text = If(txtBizIn.Text <> "", txtBizIn.Text & vbCrLf, "") &
                                "获取内容：" & BizCleanCycleTail(oldC) & " （表头|表体|合并数据）"
            ElseIf name = "报关单逻辑检查" OrElse name = "内嵌浏览器-报关单逻辑检查" Then
                ' Receives the line removed by StripGetContentLine. The logic check needs no
                ' content choice, so the box is shown without it.
                Dim droppedC As String = ""
                txtBizIn.Text = StripGetContentLine(txtBizIn.Text, droppedC)
            End If
        End If
        ' Called after the box text is final for every function. Passing the function name leaves
        ' the choice of whether to act to TransitTestModePrefill.
        Call TransitTestModePrefill(name)
        ' The help text goes to the status area through TipLines as the last step, after the
        ' parameter box has been filled.
        SetBizStatus(TipLines(howto), False)
    End Sub
    '当天起 +10/15/20/25 天常用语节奏（单一窗口预计抵运指运地日期默认档；单/双击=下一档，Ctrl+双击反向）
    Private Function TransitDateRing() As String
        ' Date.Today is read once, so all four dates share the same base day even if the call
        ' crosses midnight.
        Dim t = Date.Today
        ' Builds four "yyyyMMdd=N天" entries for today plus 10, 15, 20 and 25 days, joined by "|"
        ' with no trailing separator. For example, the first entry is the date ten days from today
        ' followed by "=10天".
        Return t.AddDays(10).ToString("yyyyMMdd") & "=10天|" & t.AddDays(15).ToString("yyyyMMdd") & "=15天|" &
               t.AddDays(20).ToString("yyyyMMdd") & "=20天|" & t.AddDays(25).ToString("yyyyMMdd") & "=25天"
    End Function

End Class
