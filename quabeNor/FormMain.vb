' Builds and wires the business-function area of the main form: one hidden panel holds a function
' list, a multiline parameter box, a virtual-mode output ListView, a read-only status box, a
' browser-window toggle button and a channel dropdown. BuildBusinessView creates these controls
' and attaches their event handlers. It registers each function name with its Action, both in the
' _bizFunctions lookup and in the list box. It then hooks BusinessRunner's callback slots and
' reselects the function saved in ConfigStore. The remaining members keep the toggle button in
' step with the embedded browser window, read parameters from the first input line, and call Win32
' SendMessageW directly for ListView selection and text-box scrolling.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class FormMain
    Inherits Form

    '============================================================
    '  界面层：主程序显示 - 业务功能区
    '  BuildBusinessView 搭建界面（功能列表、参数框、输出列表、状态栏、通道下拉等）。
    '  数据由 Business 模块提供，不在这里处理业务。
    '============================================================
#Region "主程序显示 - 业务功能区（只管界面；数据全部由 Business 模块提供）"

    Private pnlBiz As Panel
    Private lbBiz As ListBox
    Private txtBizIn As TextBox
    Private lvBizOut As ListView
    Private btnBizRun As Button
    Private btnSwWin As Button        ' 顶栏「内嵌浏览器」按钮
    Private _bizTip As ToolTip        ' 界面各控件的气泡说明
    ' 业务列表分组标题行（以「──」开头，不可选）。
    Private Const GRP_HEAD_CHROME As String = "── Chrome 浏览器 ──"
    Private Const GRP_HEAD_SW As String = "── 内嵌浏览器 ──"
    Private lblBizIn As Label
    Private lblBizOut As Label
    Private cboBizChannel As ComboBox  ' 全局通道设置下拉
    Private tabBiz As Button
    Private pnlBizInBorder As Panel   ' 输入文本框外层边框 Panel
    Private pnlBizOutBorder As Panel  ' 输出ListView 外层边框 Panel
    Private lblBizTitle As Label              ' 区头「业务功能」
    Private lblBizStatusTitle As Label        ' 状态区头「状态（双击下框可弹窗查看）」
    Private txtBizStatus As TextBox           ' 状态信息：只读，双击弹窗查看
    Private pnlBizStatusBorder As Panel       ' 状态区边框 Panel
    Private Const SHOW_ENCRYPT_STRING As Boolean = False
    Private Const SHOW_LEGACY_FETCH_DEC As Boolean = False
    Private Const SHOW_LEGACY_INVT_BODY As Boolean = False

    Private _lbBizMenu As VelreDex.MenuCOM.MenuCOM
    Private _outMenu As ContextMenuStrip
    Private _lvMenu As VelreDex.MenuCOM.MenuCOM
    Private _outStatsItem As ToolStripMenuItem
    ''' <summary>
    ''' Win32 message and flag codes passed to the SendMessageW imports below. LVIS_SELECTED is the
    ''' selected-state bit, and LVNI_SELECTED makes LVM_GETNEXTITEM search only selected items.
    ''' </summary>
    Private Const LVM_SETITEMSTATE As Integer = &H102B
    Private Const LVIS_SELECTED As Integer = &H2
    Private Const LVM_GETSELECTEDCOUNT As Integer = &H1032
    Private Const LVM_GETNEXTITEM As Integer = &H100C
    Private Const LVNI_SELECTED As Integer = 2
    Private Const EM_GETFIRSTVISIBLELINE As Integer = 206
    Private Const EM_LINESCROLL As Integer = 182
    ' 表头排序：当前排序列与升/降序。
    ' 粘贴延迟重试
    Private _clipRetryTimer As Timer
    Private _clipRetryPayload As String

    Private _preDragSel As HashSet(Of Integer)   ' 拖拽前的选中快照

    ' 带【通道：】参数行的功能所用的通道参数行标题。
    Private Const BIZ_CHANNEL_ROW As String = "通道：Chrome （Chrome|内嵌浏览器）"
    ' 模块选择的值环尾缀；取参数时由 BizCleanCycleTail 去尾。
    Private Const SW_MODULE_RING_TAIL As String = " （1=货物申报|2=转关系统|3=手册|4=账册|5=特区|6=保税|7=税费支付|8=减免税）"
    Private _bizEval As VelreDex.MethodCOM.MethodCOM
    Private _logicResultForm As Form
    Private _frmTest As Form
    Private _txtTestLog As TextBox
    Private _chkTestA As CheckBox
    Private _chkTestB As CheckBox
    Private _chkTestC As CheckBox
    Private _btnTestStart As Button
    Private _btnTestStop As Button
    Private _lblTestState As Label
    Private _frmGate As Form
    Private _lblGateCat As Label
    Private _lblGatePos As Label
    Private _lblGateText As Label
    Private _lstTestItems As ListView
    Private _itemsCache As List(Of TestItem)
    Private _frmResume As Form
    Private _lblResumeText As Label
    Private Const ShowRegAsmGenericWarnings As Boolean = False
    Private txtLog As TextBox
    Private btnInstall As Button
    Private btnUninstall As Button
    Private serverListTask As Task(Of List(Of ObsClient.ObsItem))
    Private srvItems As List(Of ObsClient.ObsItem)
    ''' <summary>
    ''' RGB components (0–255) of the teal theme colour and of a pale bar tint. They are Public
    ''' constants, so they can be read outside this class.
    ''' </summary>
    Public Const THEME_TEAL_R As Integer = 107
    Public Const THEME_TEAL_G As Integer = 159
    Public Const THEME_TEAL_B As Integer = 152
    Public Const TINT_BAR As Integer = 236
    Public Const TINT_BAR_G As Integer = 243
    Public Const TINT_BAR_B As Integer = 242
    Private components As System.ComponentModel.IContainer
    Private tabInstall As Button
    Private tabMaint As Button
    Private pnlHeader As Panel
    Private pnlContent As Panel
    Private pnlBottom As Panel
    Private pnlMaint As Panel
    Private clbMaint As CheckedListBox
    Private clbDownloads As CheckedListBox
    Private pnlListBorder1 As Panel
    Private pnlListBorder2 As Panel
    Private pnlDlBar As Panel
    Private pnlMaintBar As Panel
    Private lblMaint1 As Label
    Private lblMaint2 As Label
    Private lblMaint3 As Label
    Private lstPlaces As ListBox
    Private pnlListBorder3 As Panel
    Private pnlPlacesBar As Panel
    Private btnOpenPlace As Button
    Private tipMaint As ToolTip
    Private pnlMaintBottom As Panel
    Private btnExecute As Button
    Private btnDownload As Button
    Private btnSelAll As Button
    Private btnSelNone As Button
    Private lblMaintStatus As Label
    Private txtMaintStatus As TextBox
    Private _obsAll As List(Of ObsClient.ObsItem)
    Private _chromeConfigAction As Action(Of Boolean)
    ''' <summary>
    ''' Default tooltip and status text for the maintenance view; the status text spans two lines
    ''' through vbCrLf.
    ''' </summary>
    Private Const MaintDefaultTip As String = "勾选要执行的配置项，点击下方【执行操作】逐项运行"
    Private Const MaintDefaultStatus As String = " - 就绪 - " & vbCrLf & " 可勾选左侧【配置项目】列表，点击【执行操作】按钮，或勾选右侧【下载项目】列表，点击【下载项目】按钮"

    ''' <summary>
    ''' The LVITEM structure is passed ByRef, so the native side receives a pointer to it, as
    ''' LVM_SETITEMSTATE expects; wParam carries the item index.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessageW")>
    Private Shared Function LvmSetItemState(hWnd As IntPtr, msg As Integer, wParam As Integer, ByRef lvi As LVITEM) As IntPtr
    End Function
    ' ListView 选中数（LVM_GETSELECTEDCOUNT）。
    <DllImport("user32.dll", EntryPoint:="SendMessageW")>
    Private Shared Function LvmGetSelectedCountRaw(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function
    ' 列表下一个选中项（LVM_GETNEXTITEM, LVNI_SELECTED）。
    <DllImport("user32.dll", EntryPoint:="SendMessageW")>
    Private Shared Function LvmGetNextItemRaw(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function
    ' 文本框原生消息：EM_GETFIRSTVISIBLELINE(206)/EM_LINESCROLL(182)。
    <DllImport("user32.dll", EntryPoint:="SendMessageW")>
    Private Shared Function EmSendMessageRaw(hWnd As IntPtr, msg As Integer, wParam As Integer, lParam As Integer) As IntPtr
    End Function
    ' 无 user32 的运行时（Mono/Linux）：不滚动，按第 0 行处理。
    Private Shared Function EmSendMessage(hWnd As IntPtr, msg As Integer, wParam As Integer, lParam As Integer) As IntPtr
        Try
            Return EmSendMessageRaw(hWnd, msg, wParam, lParam)
        Catch
            Return IntPtr.Zero
        End Try
    End Function
    ' 剪贴板当前占用窗口。
    <DllImport("user32.dll", EntryPoint:="GetOpenClipboardWindow")>
    Private Shared Function GetOpenClipboardWindow() As IntPtr
    End Function
    ''' <summary>
    ''' Returns the thread id of a window and writes the owning process id into lpdwProcessId. With
    ''' GetOpenClipboardWindow, this can identify the process that currently holds the clipboard
    ''' open.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetWindowThreadProcessId")>
    Private Shared Function GetWindowThreadProcessId(hWnd As IntPtr, ByRef lpdwProcessId As UInteger) As UInteger
    End Function

    ''' <summary>
    ''' Parameter-row titles as they appear at the start of parameter lines; each one ends with the
    ''' full-width colon "：", the same as BIZ_CHANNEL_ROW.
    ''' </summary>
    Private Shared ReadOnly BizTemplateTitles As String() = New String() {"编号清单：", "填表模式：", "单据类型：", "水印PDF：", "保存目录：", "保存路径：", "版块序号/网址：", "版块/网址：", "卡口令：", "通道：", "获取内容：", "导入内容：", "表体模式：", "获取范围：", "累加模式：", "筛选方式：", "筛选栏目：", "筛选文本：", "料号前段：", "料号起始值：", "报关单商品序号：", "危化品标志：", "进出口：", "关区：", "转关方式：", "预计抵运日期：", "特设模型：", "箱模式：", "全部商品：", "带数量：", "品名加等：", "经由运输名称：", "船名：", "车次号：", "英文船名：", "英文航次：", "关锁号：", "承运单位：", "备注：", "生成后自动上传：", "执行环节：", "关区模式：", "预计抵运指运地日期：", "特殊模式：", "箱号模式：", "所有商品完整录入：", "成交数量：", "境内运输方式名称：", "境内运输工具编号：", "车次号/航次：", "运输工具英文名：", "承运单位名称：", "企业类型：", "企业海关编码：", "日期组：", "查询区间：", "数据状态：", "清单编号：", "统一编号："}

    ' 报关数据查询 日期区间选项。
    Private Shared ReadOnly DecQueryDateRing As String() = New String() {"今天", "本周", "上周", "本月", "上月", "最近7天", "最近1月", "半年", "今年"}

    ''' <summary>
    ''' Output column headings for checklist header rows; an empty string produces a blank column at
    ''' that position.
    ''' </summary>
    Private Shared ReadOnly InvtOutHeadTitles As String() = New String() {"序号", "功能模块", "报关单统一编号", "", "预录入统一编号", "清单编号*", "清单类型*", "手(账)册编号*", "经营单位编码", "经营单位社会信用代码*", "经营单位名称*", "加工单位编码", "加工单位社会信用代码*", "加工单位名称*", "申报单位编码", "申报单位社会信用代码*", "申报单位名称", "录入单位编码", "录入单位社会信用代码", "录入单位名称", "企业内部编号*", "录入日期", "清单申报日期*", "料件、成品标志*", "监管方式*", "运输方式*", "进境关别*", "主管海关", "核扣标志*", "启运国(地区)", "清单进出卡口状态", "申报表编号", "流转类型*", "报关标志", "报关类型", "报关单类型", "对应报关单编号", "对应报关单申报单位编码", "对应报关单申报单位社会信用代码", "对应报关单申报单位名称", "关联报关单编号", "关联清单编号", "关联手(账)册备案号", "关联报关单境内收发货人编号", "关联报关单境内收发货人社会信用代码", "关联报关单境内收发货人名称", "关联报关单生产销售(消费使用)单位编码", "关联报关单生产销售(消费使用)社会信用代码", "关联报关单生产销售(消费使用)单位名称", "关联报关单申报单位编码", "关联报关单申报单位社会信用代码", "关联报关单申报单位名称", "报关单申报日期", "备注", "报关单草稿(备注)"}

    ''' <summary>
    ''' Output column headings for checklist body rows; the empty entries are blank columns.
    ''' </summary>
    Private Shared ReadOnly InvtOutBodyTitles As String() = New String() {"总序号", "功能模块", "预录入统一编号", "清单编号*", "经营单位名称", "", "", "序号", "备案序号", "商品料号", "报关单商品序号", "流转申报表序号", "商品编码", "商品名称", "规格型号", "申报计量单位", "法定计量单位", "法定第二计量单位", "原产国(地区)", "最终目的国(地区)", "企业申报单价", "企业申报总价", "币制", "修改标志", "法定数量", "第二法定数量", "重量比例因子", "第一比例因子", "第二比例因子", "申报数量", "毛重", "净重", "征免方式", "单耗版本号", "归类标志", "自动备案序号"}

    Private Shared _appVerTailCache As String = Nothing

    ' 报关单合并数据表头：表头 0-95 + 票序号 + 表体 5-50 + 逻辑检查附加列。
    Private Shared Function BuildDecMergeTitles(headerTitles As String(), bodyTitles As String()) As String()
        ' The array has 147 slots (0–146): 96 header titles, 1 ticket-sequence column, 46 body
        ' titles and 4 logic-check columns, since 96 + 1 + 46 + 4 = 147.
        Dim merged(146) As String
        For i As Integer = 0 To 95
            merged(i) = headerTitles(i)
        Next
        merged(96) = "表体：票序号"
        ' Copies body titles 5 through 50 into slots 97 through 142. For example, j=0 copies
        ' bodyTitles(5) to merged(97), and j=45 copies bodyTitles(50) to merged(142). headerTitles
        ' needs at least 96 entries and bodyTitles at least 51, otherwise an
        ' IndexOutOfRangeException is thrown.
        For j As Integer = 0 To 45
            merged(97 + j) = bodyTitles(5 + j)
        Next
        merged(143) = "逻辑判断结果"
        merged(144) = "单重（逻辑判断用）"
        merged(145) = "禁限管制识别码"
        merged(146) = "禁限管制申报要素"
        Return merged
    End Function

    ' 搭建业务功能区界面并登记全部业务功能。
    Private Sub BuildBusinessView()
        ' The panel is created hidden and must be made visible elsewhere before the business view
        ' appears.
        pnlBiz = New Panel With {.Visible = False, .BackColor = Color.FromArgb(245, 249, 252)}
        Me.Controls.Add(pnlBiz)
        lblBizTitle = New Label With {.Text = "业务功能", .Font = New Font("微软雅黑", 9.0F, FontStyle.Bold)}
        lblBizIn = New Label With {.Text = "功能参数（格式见各功能说明）", .Font = New Font("微软雅黑", 9.0F, FontStyle.Bold)}
        lblBizOut = New Label With {.Text = "数据输出 · 综合数据处理区（排序/筛选/汇总等更多功能见右键菜单）", .Font = New Font("微软雅黑", 9.0F, FontStyle.Bold)}
        lbBiz = New ListBox With {.IntegralHeight = False, .BorderStyle = BorderStyle.None, .Font = New Font("微软雅黑", 9.5F)}
        ' The border panel's 1-pixel Padding, together with the docked borderless child, leaves a
        ' one-pixel frame in the panel's BackColor around the text box.
        pnlBizInBorder = New Panel With {.BackColor = Color.FromArgb(225, 230, 235), .Padding = New Padding(1)}
        txtBizIn = New TextBox With {.Multiline = True, .ScrollBars = ScrollBars.Vertical, .BorderStyle = BorderStyle.None, .Font = New Font("微软雅黑", 9.5F)}
        pnlBizInBorder.Controls.Add(txtBizIn)
        txtBizIn.Dock = DockStyle.Fill
        AddHandler txtBizIn.MouseDoubleClick, AddressOf TxtBizIn_MouseDoubleClick
        ' Every edit re-runs the height adjustment; the tooltip below describes it as at least 6
        ' visible lines and at most 12.
        AddHandler txtBizIn.TextChanged, AddressOf BizInAutoHeight
        pnlBizOutBorder = New Panel With {.BackColor = Color.FromArgb(225, 230, 235), .Padding = New Padding(1)}
        ' In VirtualMode the control stores no rows. Each visible row is requested through
        ' RetrieveVirtualItem, so the data lives outside the control, and VirtualListSize must be
        ' raised before any row shows. It starts at 0, which means empty.
        lvBizOut = New ListView With {.View = View.Details, .VirtualMode = True, .VirtualListSize = 0, .MultiSelect = True, .FullRowSelect = True, .HideSelection = False, .ShowItemToolTips = False, .BorderStyle = BorderStyle.None, .Font = New Font("微软雅黑", 9.5F)}
        AddHandler lvBizOut.RetrieveVirtualItem, AddressOf LvBizOut_RetrieveVirtualItem
        pnlBizOutBorder.Controls.Add(lvBizOut)
        lvBizOut.Dock = DockStyle.Fill
        btnBizRun = New Button With {.Text = "执行功能", .Size = New Size(110, 32)}
        btnBizRun.FlatStyle = FlatStyle.Flat
        btnBizRun.FlatAppearance.BorderSize = 0
        btnBizRun.BackColor = Color.FromArgb(95, 158, 160)
        btnBizRun.ForeColor = Color.White
        btnBizRun.Cursor = Cursors.Hand
        AddHandler lbBiz.SelectedIndexChanged, AddressOf LbBiz_SelectedIndexChanged
        AddHandler btnBizRun.Click, AddressOf BtnBizRun_Click
        btnSwWin = New Button With {.Text = "内嵌浏览器", .Size = New Size(102, 34)}
        btnSwWin.FlatStyle = FlatStyle.Flat
        btnSwWin.FlatAppearance.BorderSize = 1
        btnSwWin.FlatAppearance.BorderColor = Color.FromArgb(95, 158, 160)
        btnSwWin.FlatAppearance.MouseOverBackColor = Color.FromArgb(230, 240, 241)
        btnSwWin.BackColor = Color.White
        btnSwWin.ForeColor = Color.FromArgb(60, 120, 122)
        ' Worked scale: below 120 dpi the font stays 9.5pt, 120–143 dpi gives 8pt, and 144 dpi or
        ' more gives 7.5pt. If the late-bound DeviceDpi lookup throws, the exception is swallowed
        ' and 9.5pt is kept.
        Dim fontSize As Single = 9.5F
        Dim dpi As Integer
        Try
            dpi = CInt(CallByName(Me, "DeviceDpi", CallType.Get))   ' late-bound: Mono's WinForms has no DeviceDpi
            If dpi >= 144 Then
                fontSize = 7.5F
            ElseIf dpi >= 120 Then
                fontSize = 8.0F
            End If
        Catch ex As Exception
        End Try
        btnSwWin.Font = New Font("微软雅黑", fontSize, FontStyle.Bold)
        btnSwWin.Cursor = Cursors.Hand
        btnSwWin.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        AddHandler btnSwWin.Click, AddressOf BtnSwWin_Click
        _bizTip = New ToolTip()
        _bizTip.SetToolTip(btnSwWin, "打开/收起程序自带的内嵌浏览器窗口" & vbCrLf & "窗口独立登录单一窗口；顶栏带【报关单逻辑检查】按钮；点×等效收起，登录态保留")
        cboBizChannel = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Font = New Font("微软雅黑", 9.0F), .FlatStyle = FlatStyle.Flat, .Cursor = Cursors.Hand}
        ' Index 0 is a prompt entry rather than a channel; only indexes 1 and 2 name real
        ' channels.
        cboBizChannel.Items.AddRange(New Object() {"全局通道设置", "Chrome", "内嵌浏览器"})
        ' The index is set before the SelectedIndexChanged handler is attached, so this initial
        ' selection does not run CboBizChannel_SelectedIndexChanged.
        cboBizChannel.SelectedIndex = 0
        _bizTip.SetToolTip(cboBizChannel, "全局通道设置：选择 Chrome 或 内嵌浏览器，一次性把所有带【通道：】参数行的功能统一改为所选通道（含已存档参数，下次打开仍生效）；改完自动复位为本提示文本。" & vbCrLf & "只改某一个功能时，仍在参数框首行【通道：】行双击切换。")
        AddHandler cboBizChannel.SelectedIndexChanged, AddressOf CboBizChannel_SelectedIndexChanged
        AddHandler lvBizOut.SelectedIndexChanged, AddressOf LvBizOut_SelectedIndexChanged
        AddHandler lvBizOut.DoubleClick, AddressOf LvBizOut_DoubleClick
        AddHandler lvBizOut.MouseUp, AddressOf LvBizOut_MouseUp
        AddHandler lvBizOut.ColumnClick, AddressOf LvBizOut_ColumnClick
        AddHandler lvBizOut.KeyDown, AddressOf LvBizOut_KeyDown
        AddHandler lvBizOut.ItemDrag, AddressOf LvBizOut_ItemDrag
        AddHandler lvBizOut.MouseDown, AddressOf LvBizOut_DragMouseDown
        ' AllowDrop must be True, otherwise DragEnter and DragDrop never fire on the text box.
        txtBizIn.AllowDrop = True
        AddHandler txtBizIn.DragEnter, AddressOf BizIn_DragEnter
        AddHandler txtBizIn.DragDrop, AddressOf BizIn_DragDrop
        lblBizStatusTitle = New Label With {.Text = "状态（双击下框可弹窗查看）", .Font = New Font("微软雅黑", 9.0F, FontStyle.Bold)}
        pnlBizStatusBorder = New Panel With {.BackColor = Color.FromArgb(225, 230, 235), .Padding = New Padding(1)}
        txtBizStatus = New TextBox With {.Multiline = True, .ReadOnly = True, .BorderStyle = BorderStyle.None, .ScrollBars = ScrollBars.Vertical, .BackColor = Color.FromArgb(250, 252, 251), .Font = New Font("微软雅黑", 9.0F), .ForeColor = Color.FromArgb(90, 100, 110), .Text = "就绪。选择功能后此显示状态提示。", .TabStop = False}
        pnlBizStatusBorder.Controls.Add(txtBizStatus)
        txtBizStatus.Dock = DockStyle.Fill
        AddHandler txtBizStatus.DoubleClick, AddressOf ShowBizStatusDialog
        _bizTip.SetToolTip(lbBiz, "列出全部可执行的通关业务功能" & vbCrLf & "单击选中后点【执行功能】运行；选中时下方状态栏会显示该功能的用法说明" & vbCrLf & "【──】开头的行为通道分组标题，不可选；右键菜单支持全选、切换单选等")
        _bizTip.SetToolTip(txtBizIn, "按选中功能要求的格式填写参数（具体格式：在左侧列表选中该功能后看状态栏说明）" & vbCrLf & "可直接从 Excel 复制粘贴进来，也可以把数据拖进本框" & vbCrLf & "框高随内容自动增高：保底完整显示 6 行，内容更多时增高显示（上限 12 行）")
        _bizTip.SetToolTip(lvBizOut, "功能执行的结果数据显示在这里，支持多选" & vbCrLf & "双击行弹明细窗；右键菜单有排序/筛选/汇总/导入导出等综合处理功能" & vbCrLf & "选中行可整行拖出到 Excel，自动分列展开")
        _bizTip.SetToolTip(txtBizStatus, "状态与进度就地显示：选中左侧功能会显示其用法说明，执行中显示实时进度" & vbCrLf & "红字为警告信息，需要排查时可原样复制反馈" & vbCrLf & "双击本框=弹窗显示完整状态信息，并已同步复制到剪贴板")
        ' MultiExtended allows Shift/Ctrl multi-selection, so SelectedIndex alone does not
        ' describe the whole selection.
        lbBiz.SelectionMode = SelectionMode.MultiExtended
        AddHandler lbBiz.MouseUp, AddressOf LbMenus_MouseUp
        ' Registration order is the order shown in the list box. Each name also becomes the key
        ' that looks up the Action in _bizFunctions.
        RegisterBiz("登录单一窗口", AddressOf Biz_SwLogin)
        ' These lambdas call BizUseEmbedChannel() each time the function runs, not at
        ' registration, so the current channel choice is read on every run. The checklist
        ' functions registered below take no channel argument.
        RegisterBiz("报关数据查询", Sub() Biz_DecQueryExecute(BizUseEmbedChannel()))
        RegisterBiz("获取报关查询列表", Sub() Biz_GetDecQueryList(BizUseEmbedChannel()))
        RegisterBiz("遍历查询提取", Sub() Biz_DecQueryTraverse(BizUseEmbedChannel()))
        RegisterBiz("批量导出报关单", Sub() Biz_BatchExportDec(BizUseEmbedChannel()))
        RegisterBiz("报关单逻辑检查", Sub() Biz_DecLogicCheck(BizUseEmbedChannel()))
        RegisterBiz("导入报关单数据", Sub() Biz_DecImport(BizUseEmbedChannel()))
        RegisterBiz("下载报关单", Sub() Biz_DownloadDecDocs(BizUseEmbedChannel()))
        RegisterBiz("导入转关单数据", Sub() Biz_TransitImport(BizUseEmbedChannel()))
        RegisterBiz("核注数据查询", AddressOf Biz_InvtQueryExecute)
        RegisterBiz("获取核注清单查询列表", AddressOf Biz_GetInvtQueryList)
        RegisterBiz("批量导出核注清单", AddressOf Biz_BatchExportInvt)
        RegisterBiz("导入核注清单数据", AddressOf Biz_InvtImport)
        ' Puts this form's handlers into BusinessRunner's shared delegate slots so that
        ' BusinessRunner can call back into the form. Each assignment replaces whatever delegate
        ' the slot held before.
        BusinessRunner.EmbedLogicCheckRequested = AddressOf EmbedLogicCheckFromButton
        BusinessRunner.EmbedDownloadDocRequested = AddressOf EmbedDownloadDocFromButton
        BusinessRunner.EmbedExportDecRequested = AddressOf EmbedExportDecFromButton
        BusinessRunner.EmbedWinVisibilityChanged = AddressOf EmbedWinVisibilityHandler
        pnlBiz.Controls.AddRange(New Control() {lblBizTitle, lbBiz, lblBizIn, pnlBizInBorder, btnBizRun, lblBizOut, pnlBizOutBorder, lblBizStatusTitle, pnlBizStatusBorder, btnSwWin, cboBizChannel})
        ' Control positions are computed only in LayoutBusinessView, which runs on each Resize of
        ' the form.
        AddHandler Me.Resize, AddressOf LayoutBusinessView
        ' 恢复上次选中的功能（旧功能名映射到新名）。
        Try
            ' Older saved names are mapped forward. For example, "内嵌浏览器-获取报关单表头" becomes
            ' "获取报关单数据", and "内嵌浏览器-导入报关单数据" loses its prefix and becomes "导入报关单数据".
            Dim savedName As String = ConfigStore.GetString("界面", "选中功能", "")
            If savedName = "获取报关单表头" OrElse savedName = "获取报关单表体" OrElse savedName = "获取报关单合并数据" Then
                savedName = "获取报关单数据"
            ElseIf savedName = "内嵌浏览器-获取报关单表头" OrElse savedName = "内嵌浏览器-获取报关单表体" OrElse savedName = "内嵌浏览器-获取报关单合并数据" Then
                savedName = "获取报关单数据"
            End If
            If savedName.StartsWith("内嵌浏览器-") Then savedName = savedName.Substring("内嵌浏览器-".Length)
            If savedName = "转关单模版上传" Then savedName = "导入转关单数据"
            ' Group heading rows start with "──" and are never restored as the selection; an empty
            ' saved name is skipped too.
            If savedName <> "" AndAlso Not savedName.StartsWith("──") Then
                ' When the name is not in the list, IndexOf returns -1 and the selection is left
                ' alone. A match fires LbBiz_SelectedIndexChanged, because that handler was
                ' attached earlier. Any config failure is swallowed and also leaves nothing
                ' selected.
                Dim idx As Integer = lbBiz.Items.IndexOf(savedName)
                If idx >= 0 Then lbBiz.SelectedIndex = idx
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub RegisterBiz(name As String, act As Action)
        ' The dictionary indexer overwrites an existing key. Registering the same name twice keeps
        ' only the last Action but adds a second list entry.
        _bizFunctions(name) = act
        lbBiz.Items.Add(name)
    End Sub

    ' 按内嵌浏览器窗口是否可见切换按钮高亮样式。
    Private Sub ApplySwWinState(isOn As Boolean)
        ' The flag is stored before the null check, so the state is recorded even when the button
        ' has not been built yet.
        _swWinOn = isOn
        If btnSwWin Is Nothing Then Return
        ' Both branches keep the same text; only the colours change. On shows a filled teal button
        ' with white text, and off shows a white button with a teal outline.
        If isOn Then
            btnSwWin.Text = "内嵌浏览器"
            btnSwWin.BackColor = Color.FromArgb(95, 158, 160)
            btnSwWin.ForeColor = Color.White
            btnSwWin.FlatAppearance.BorderColor = Color.FromArgb(95, 158, 160)
            btnSwWin.FlatAppearance.MouseOverBackColor = Color.FromArgb(80, 140, 142)
        Else
            btnSwWin.Text = "内嵌浏览器"
            btnSwWin.BackColor = Color.White
            btnSwWin.ForeColor = Color.FromArgb(60, 120, 122)
            btnSwWin.FlatAppearance.BorderColor = Color.FromArgb(95, 158, 160)
            btnSwWin.FlatAppearance.MouseOverBackColor = Color.FromArgb(230, 240, 241)
        End If
    End Sub

    Private Sub RefreshSwWinState()
        ' Pulls the current window visibility from BusinessRunner and repaints the button to
        ' match.
        ApplySwWinState(BusinessRunner.SwWindowLightVisible())
    End Sub

    ' 参数框首行（去除模块值环尾缀）。
    Private Function GetBizInput() As String
        ' Only the first line is used, with its value-ring tail removed; an empty box returns "".
        If txtBizIn.Lines IsNot Nothing AndAlso txtBizIn.Lines.Length > 0 Then
            Return BizCleanCycleTail(txtBizIn.Lines(0))
        Else
            Return ""
        End If
    End Function

    ' 填表模式参数；未填时取裸值。
    Private Function BizFillModeParam() As String
        ' BizParamDict(Nothing) builds a key/value map of the parameter rows, and the value under
        ' "填表模式" is read first.
        Dim params As Dictionary(Of String, String) = BizParamDict(Nothing)
        Dim mode As String = BizParamGet(params, "填表模式", "")
        ' When "填表模式" is missing or empty, the bare value stored under "裸值" is used. If neither
        ' exists, the result is "".
        If mode = "" Then mode = BizParamGet(params, "裸值", "")
        Return mode
    End Function

#End Region

End Class
