' Finds the wps.exe executable through a chain of fallbacks, warns at startup about 64-bit Office
' hosts, and builds the main form's header tabs and its environment-configuration panel.
' CaptureMainPanels must run first, because BuildNavTabs and BuildMaintenanceView read pnlHeader
' for tab positions and the theme colour. ShowView switches among three views by toggling panel
' visibility and then calls UpdateTabVisual. LayoutActiveView lays out the visible view and is
' also hooked to the form's Resize event. The form fields (panels, lists, buttons, _listLoaded)
' hold the state that builder, layout and view-switching code share.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Data
Imports System.Data.SqlClient
Imports Newtonsoft
Imports Newtonsoft.Json
Imports System.Threading
Imports Microsoft.Win32


Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' 找出本机运行中（或已安装）的 WPS 主程序路径；未找到返回 Nothing。
    ''' 策略：① 当前正在运行的 wps.exe 进程（最准，等价于"正在使用的版本"）；
    ''' ② 未运行则查注册表 App Paths；
    ''' ③ 再查 %LocalAppData%\Kingsoft\WPS Office 下的版本号目录、KingSoft 注册表键、Program Files 常见安装目录。
    ''' </summary>
    Private Function FindWpsExePath() As String
        ' The steps run in a fixed order: running process, App Paths, the per-user data folder,
        ' vendor keys in HKCU then HKLM, then fixed Program Files roots. The first existing file
        ' wins, and any unexpected exception falls through to Return Nothing.
        Try
            ' ① 优先：正在运行的 wps.exe 取其可执行路径（可能有多个进程，取第一个有效路径）
            Try
                ' ExecutablePath can be null for processes the caller may not inspect, so each
                ' result is checked for null and for existence. The inner Try lets a WMI failure
                ' fall through to the registry lookups instead of ending the search.
                Using searcher As New System.Management.ManagementObjectSearcher("SELECT ExecutablePath FROM Win32_Process WHERE Name='wps.exe'")
                    For Each o As System.Management.ManagementBaseObject In searcher.Get()
                        Dim ep As String = If(o("ExecutablePath") Is Nothing, Nothing, o("ExecutablePath").ToString())
                        If Not String.IsNullOrEmpty(ep) AndAlso IO.File.Exists(ep) Then Return ep
                    Next
                End Using
            Catch
            End Try
            ' 注册表：App Paths 的默认值。显式试 64 位注册表视图为主
            ' （wps.exe 多为 64 位，它的 App Paths 写在 64 位 HKLM 视图下），再试 32 位视图兜底。
            For Each view As RegistryView In {RegistryView.Registry64, RegistryView.Registry32}
                ' Passing Nothing as the value name reads the key's default value, which is where
                ' App Paths keeps the executable path.
                Dim exeFromAp As String = ReadRegHKLMView(view, "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\wps.exe", Nothing)
                If Not String.IsNullOrEmpty(exeFromAp) Then
                    ' Stored paths may be wrapped in double quotes, which File.Exists would
                    ' reject, so whitespace is trimmed first and then the quote characters.
                    exeFromAp = exeFromAp.Trim().Trim(""""c)
                    If IO.File.Exists(exeFromAp) Then Return exeFromAp
                End If
            Next
            ' 参照：%LocalAppData%\Kingsoft\WPS Office 下按版本号目录查找（取最新、有 office6\wps.exe 的版本）
            Dim local As String = FindNewestWpsInRoot(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Kingsoft", "WPS Office"))
            ' FindNewestWpsInRoot returns Nothing for a missing folder, so the search simply moves
            ' on to the next source.
            If local IsNot Nothing Then Return local
            ' 注册表：KingSoft\Office 下常见键（HKCU 优先——不少WPS中文版将用户级安装路径写在HKCU，HKLM常缺失）
            For Each hive As Microsoft.Win32.RegistryKey In {Microsoft.Win32.Registry.CurrentUser, Microsoft.Win32.Registry.LocalMachine}
                For Each soft As String In {"Software\Kingsoft\Office\6.0", "Software\Kingsoft\Office\6.0\Common"}
                    For Each valName As String In {"InstallRoot", "InstallPath", "Path"}
                        Dim v As String = Nothing
                        ' The ?. operator yields Nothing when the subkey is absent, and TryCast
                        ' yields Nothing for non-string values such as DWORDs. The Catch absorbs
                        ' access errors, so every failure becomes an empty value and is skipped.
                        Try : v = TryCast(hive.OpenSubKey(soft)?.GetValue(valName), String) : Catch : End Try
                        If String.IsNullOrEmpty(v) Then Continue For
                        v = v.Trim().Trim(""""c)
                        ' A value that already names an .exe file is used as is; any other value
                        ' is treated as a folder below.
                        If v.ToLower().EndsWith(".exe") AndAlso IO.File.Exists(v) Then Return v
                        ' For a folder value, root\office6\wps.exe is tried before root\wps.exe.
                        For Each rel As String In {"office6\wps.exe", "wps.exe"}
                            Dim cand As String = IO.Path.Combine(v, rel)
                            If IO.File.Exists(cand) Then Return cand
                        Next
                        ' Last resort for this value: the first immediate subfolder, in
                        ' GetDirectories order, that contains office6\wps.exe. No version
                        ' comparison is made here, unlike FindNewestWpsInRoot.
                        If IO.Directory.Exists(v) Then
                            For Each sub2 As String In IO.Directory.GetDirectories(v)
                                Dim cand2 As String = IO.Path.Combine(sub2, "office6", "wps.exe")
                                If IO.File.Exists(cand2) Then Return cand2
                            Next
                        End If
                    Next
                Next
            Next
            ' 常见安装目录按版本号目录逐个找（取最新版 office6\wps.exe）
            For Each root As String In {"C:\Program Files\Kingsoft\WPS Office", "C:\Program Files (x86)\Kingsoft\WPS Office"}
                ' Each Program Files root is searched for its newest version subfolder before
                ' moving to the next root.
                Dim r As String = FindNewestWpsInRoot(root)
                If r IsNot Nothing Then Return r
            Next
            For Each r As String In {"C:\Program Files\Kingsoft\WPS Office\office6\wps.exe", "C:\Program Files (x86)\Kingsoft\WPS Office\office6\wps.exe"}
                If IO.File.Exists(r) Then Return r
            Next
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' 在给定根目录下按版本号子目录查找最新的 wps.exe（返回 根目录\版本号\office6\wps.exe 路径，或 Nothing）。
    ''' </summary>
    Private Function FindNewestWpsInRoot(root As String) As String
        ' Any I/O error, for example an unreadable folder, turns into Nothing rather than an
        ' exception.
        Try
            If Not IO.Directory.Exists(root) Then Return Nothing
            ' 先试根目录本身（有些安装直接在 WPS Office\office6 下）
            Dim direct As String = IO.Path.Combine(root, "office6", "wps.exe")
            ' An executable directly under root\office6 is returned before any version subfolder
            ' is considered.
            If IO.File.Exists(direct) Then Return direct
            Dim bestExe As String = Nothing, bestVer As Version = Nothing
            For Each vd As String In IO.Directory.GetDirectories(root)
                Dim exe As String = IO.Path.Combine(vd, "office6", "wps.exe")
                If Not IO.File.Exists(exe) Then Continue For
                Dim v As Version = Nothing
                ' Folder names that do not parse as a Version leave v as Nothing.
                Version.TryParse(IO.Path.GetFileName(vd), v)
                If bestExe Is Nothing OrElse (v IsNot Nothing AndAlso (bestVer Is Nothing OrElse v > bestVer)) Then
                    bestExe = exe : bestVer = v
                End If
            Next
            ' Nothing when no subfolder contains office6\wps.exe.
            Return bestExe
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 读取指定注册表视图(64位/32位)下 HKLM 的值（默认值或指定 ValueName）；失败或不存在返回 Nothing。
    ''' 显式指定视图后，32位进程也能读到 64 位应用(如 wps.exe)写在 64 位注册表视图下的 App Paths。
    ''' </summary>
    Private Function ReadRegHKLMView(view As RegistryView, subKey As String, valueName As String) As String
        Try
            ' Opening the base key with an explicit view avoids registry redirection for a 32-bit
            ' process. Both keys are closed by the Using blocks.
            Using b As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, view)
                Using k As RegistryKey = b.OpenSubKey(subKey)
                    If k Is Nothing Then Return Nothing
                    ' Nothing asks GetValue for the key's default value; whatever is found is
                    ' returned as text via ToString.
                    Dim v = If(valueName Is Nothing, k.GetValue(Nothing), k.GetValue(valueName))
                    Return If(v Is Nothing, Nothing, v.ToString())
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>主界面启动时：探测本机 Excel / WPS 的位数，并做位数预警（写入日志）。</summary>
    Private Sub CheckOfficeBitness()
        ' The two detectors are expected to return an empty string when the host is not found and
        ' "x64" for 64-bit; any other value is logged as compatible 32-bit.
        Try
            Dim exBit As String = GetExcelBitness()
            If exBit = "" Then
                Log("[位数] 未检测到 Excel", True)
            ElseIf exBit = "x64" Then
                Log("[⚠位数预警] 检测到 64 位 Excel —— 本程序注册的是32位COM组件，64位Excel无法加载，附着/调用必然失败！请改装 32 位 Excel。", True)
            Else
                Log("[位数] Excel = 32位（兼容）", True)
            End If
            Dim wsBit As String = GetWpsBitness()
            If wsBit = "" Then
                Log("[位数] 未检测到 WPS", True)
            ElseIf wsBit = "x64" Then
                Log("[⚠位数预警] 检测到 64 位 WPS —— 本程序注册的是32位COM组件，64位WPS无法加载，附着/调用必然失败！请改装 32 位 WPS。", True)
            Else
                Log("[位数] WPS = 32位（兼容）", True)
            End If
            ' The summary warning is written once when at least one host is 64-bit.
            If exBit = "x64" OrElse wsBit = "x64" Then
                Log("[⚠位数预警] 汇总：本机存在64位Office宿主，组件注册的32位COM在其下不可用，请改装32位Excel/WPS后重新运行安装。", True)
            End If
        Catch ex As Exception
            ' Detection errors are only logged, so form startup continues.
            Log("[位数] 检测异常: " & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' 按 Dock 识别设计器生成的原版面板：Top=蓝头 pnlHeader、Bottom=pnlBottom、Fill=内容区 pnlContent；
    ''' 并给窗体底部留出 24 像素内边距。
    ''' </summary>
    Private Sub CaptureMainPanels()
        ' Only the form's direct child panels are examined. If two panels share a Dock value, the
        ' later one in Controls order wins, and panels with other Dock values are ignored. A field
        ' stays Nothing when no panel matches, which later methods check for.
        For Each c As Control In Me.Controls
            Dim p As Panel = TryCast(c, Panel)
            If p Is Nothing Then Continue For
            If p.Dock = DockStyle.Top Then
                pnlHeader = p
            ElseIf p.Dock = DockStyle.Bottom Then
                pnlBottom = p
            ElseIf p.Dock = DockStyle.Fill Then
                pnlContent = p
            End If
        Next
        ' The 24-pixel bottom padding keeps docked children off the bottom edge of the form.
        Me.Padding = New Padding(0, 0, 0, 24)
    End Sub

    ''' <summary>
    ''' 导航：蓝头右上新增三个页签按钮「组件更新」「环境配置」「通关业务」。
    ''' </summary>
    Private Sub BuildNavTabs()
        ' Without a header there is nowhere to put the tabs, so the tab fields stay Nothing.
        If pnlHeader Is Nothing Then Return
        ' Offsets are measured from the header's right edge. With 102-pixel buttons, 348, 240 and
        ' 132 leave 6-pixel gaps and a 30-pixel right margin, and the Right anchor keeps that
        ' spacing when the header resizes.
        tabInstall = MakeTabButton("组件更新", pnlHeader.Width - 348)
        tabMaint = MakeTabButton("环境配置", pnlHeader.Width - 240)
        tabBiz = MakeTabButton("通关业务", pnlHeader.Width - 132)
        ' Each lambda passes a fixed view index: 0, 1 or 2.
        AddHandler tabInstall.Click, Sub() ShowView(0)
        AddHandler tabMaint.Click, Sub() ShowView(1)
        AddHandler tabBiz.Click, Sub() ShowView(2)
        pnlHeader.Controls.AddRange(New Control() {tabInstall, tabMaint, tabBiz})
    End Sub

    Private Function MakeTabButton(text As String, leftPos As Integer) As Button
        Dim b As New Button()
        b.Text = text
        b.Size = New Size(102, 34)
        b.Location = New Point(leftPos, 25)
        b.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        b.FlatStyle = FlatStyle.Flat
        b.FlatAppearance.BorderSize = 1
        b.Font = New System.Drawing.Font("微软雅黑", 9.5!, System.Drawing.FontStyle.Bold)
        b.Cursor = Cursors.Hand
        Return b
    End Function

    ''' <summary>
    ''' The active tab is shown inverted: a white face with header-coloured text. Inactive tabs take
    ''' the header's current BackColor with white text. Any index other than 0 to 2 leaves all three
    ''' inactive.
    ''' </summary>
    Private Sub UpdateTabVisual(activeIdx As Integer)
        If pnlHeader Is Nothing Then Return
        Dim headerColor As Color = pnlHeader.BackColor
        ' 0=组件更新
        If activeIdx = 0 Then
            tabInstall.BackColor = Color.White : tabInstall.ForeColor = headerColor : tabInstall.FlatAppearance.BorderColor = Color.White
        Else
            tabInstall.BackColor = headerColor : tabInstall.ForeColor = Color.White : tabInstall.FlatAppearance.BorderColor = Color.FromArgb(200, 220, 230)
        End If
        ' 1=环境配置
        If activeIdx = 1 Then
            tabMaint.BackColor = Color.White : tabMaint.ForeColor = headerColor : tabMaint.FlatAppearance.BorderColor = Color.White
        Else
            tabMaint.BackColor = headerColor : tabMaint.ForeColor = Color.White : tabMaint.FlatAppearance.BorderColor = Color.FromArgb(200, 220, 230)
        End If
        ' 2=通关业务
        If activeIdx = 2 Then
            tabBiz.BackColor = Color.White : tabBiz.ForeColor = headerColor : tabBiz.FlatAppearance.BorderColor = Color.White
        Else
            tabBiz.BackColor = headerColor : tabBiz.ForeColor = Color.White : tabBiz.FlatAppearance.BorderColor = Color.FromArgb(200, 220, 230)
        End If
    End Sub

    ''' <summary>
    ''' 维护页按钮样式。
    ''' 主操作按钮（primary=True）：实心底（主题色）+ 白字；悬停稍压深，禁用时变灰。
    ''' 辅助按钮：白底 + 主题色描边；悬停浅色底。
    ''' </summary>
    Private Sub StyleMaintButton(btn As Button, primary As Boolean, themeColor As Color)
        btn.FlatStyle = FlatStyle.Flat
        btn.Cursor = Cursors.Hand
        If primary Then
            btn.FlatAppearance.BorderSize = 0
            btn.BackColor = themeColor
            btn.ForeColor = Color.White
            ' The hover colour scales each channel to 90 percent. For example, (95,158,160)
            ' becomes (86,142,144); CInt rounds 85.5 to the even value 86.
            Dim hoverColor As Color = Color.FromArgb(CInt(themeColor.R * 0.9F), CInt(themeColor.G * 0.9F), CInt(themeColor.B * 0.9F))
            AddHandler btn.MouseEnter, Sub() btn.BackColor = hoverColor
            AddHandler btn.MouseLeave, Sub() btn.BackColor = themeColor
            ' Disabling a primary button turns it dark grey, and re-enabling restores the theme
            ' colour.
            AddHandler btn.EnabledChanged, Sub() btn.BackColor = If(btn.Enabled, themeColor, Color.DarkGray)
        Else
            ' Secondary buttons rely on FlatAppearance.MouseOverBackColor for hover, so they need
            ' no event handlers.
            btn.FlatAppearance.BorderSize = 1
            btn.FlatAppearance.BorderColor = themeColor
            btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(230, 240, 241)
            btn.BackColor = Color.White
            btn.ForeColor = Color.FromArgb(60, 120, 122)
        End If
    End Sub

    ''' <summary>
    ''' 构建环境配置视图 pnlMaint（初始隐藏）；各控件的位置由 LayoutMaintenance 设定。
    ''' </summary>
    Private Sub BuildMaintenanceView()
        ' The panel is added straight to the form rather than into pnlContent. LayoutMaintenance
        ' therefore places it by hand, and ShowView brings it to the front.
        pnlMaint = New Panel()
        pnlMaint.Visible = False
        pnlMaint.BackColor = Color.FromArgb(245, 249, 252)
        Me.Controls.Add(pnlMaint)

        ' tipMaint 尚未创建时兜底实例化一次
        If tipMaint Is Nothing Then tipMaint = New ToolTip()
        ' Delays are in milliseconds: a tip stays up for 15 seconds and appears after 300 ms.
        tipMaint.AutoPopDelay = 15000
        tipMaint.InitialDelay = 300
        tipMaint.ReshowDelay = 200
        tipMaint.IsBalloon = False

        ' 强调色：主页蓝头的实际背景色（各页按钮配色的主基色）
        Dim themeColor As Color = If(pnlHeader IsNot Nothing, pnlHeader.BackColor, Color.FromArgb(95, 158, 160))

        ' 标题标签（位置由 LayoutMaintenance 设定）
        lblMaint1 = New Label() : lblMaint1.Text = "配置项目"
        lblMaint1.Font = New System.Drawing.Font("微软雅黑", 10.0!, System.Drawing.FontStyle.Bold)
        pnlMaint.Controls.Add(lblMaint1)

        lblMaint2 = New Label() : lblMaint2.Text = "下载项目（服务器清单）"
        lblMaint2.Font = New System.Drawing.Font("微软雅黑", 10.0!, System.Drawing.FontStyle.Bold)
        pnlMaint.Controls.Add(lblMaint2)

        ' 左侧：配置项目（外层面板作 1 像素边框）
        clbMaint = New CheckedListBox()
        ' IntegralHeight is off so the list takes exactly the height set by SetBounds instead of
        ' snapping to whole rows.
        clbMaint.CheckOnClick = True : clbMaint.IntegralHeight = False
        clbMaint.BorderStyle = BorderStyle.None
        clbMaint.Font = New System.Drawing.Font("微软雅黑", 10.5!)
        clbMaint.Items.AddRange({"完整安装运行环境", "安装wps宏插件", "cqxx文件夹更新", "安装wps15374版", "取消wps沙箱保护", "限制wps自动升级", "结束chrome进程", "结束内嵌浏览器", "检查工作簿宏环境", "验证检测"})
        ' 通关业务全链测试：仅开发测试机可见
        If XxMaintain.IsDevTestMachine() Then clbMaint.Items.Add("通关业务全链测试")
        AddHandler clbMaint.MouseMove, AddressOf ClbMaint_MouseMove : AddHandler clbMaint.MouseLeave, AddressOf ClbMaint_MouseLeave
        AddHandler clbMaint.ItemCheck, AddressOf ClbMaint_ItemCheck
        AddHandler clbMaint.SelectedIndexChanged, AddressOf ClbMaint_SelectedIndexChanged
        ' This border panel's background shows through its 1-pixel padding around the docked list,
        ' which draws a thin frame. The same pattern is used for the other two columns.
        pnlListBorder1 = New Panel() : pnlListBorder1.BackColor = Color.FromArgb(225, 230, 235) : pnlListBorder1.Padding = New Padding(1) : pnlListBorder1.Controls.Add(clbMaint) : clbMaint.Dock = DockStyle.Fill : pnlMaint.Controls.Add(pnlListBorder1)

        ' 中间：下载项目
        clbDownloads = New CheckedListBox()
        ' A horizontal scrollbar is enabled because the server file names can be wider than the
        ' column even after LayoutMaintenance widens it.
        clbDownloads.CheckOnClick = True : clbDownloads.IntegralHeight = False : clbDownloads.HorizontalScrollbar = True : clbDownloads.BorderStyle = BorderStyle.None
        clbDownloads.Font = New System.Drawing.Font("微软雅黑", 10.5!)
        AddHandler clbDownloads.ItemCheck, AddressOf ClbDownloads_ItemCheck
        AddHandler clbDownloads.MouseMove, AddressOf ClbDownloads_MouseMove : AddHandler clbDownloads.MouseLeave, AddressOf ClbDownloads_MouseLeave : AddHandler clbDownloads.SelectedIndexChanged, AddressOf ClbDownloads_SelectedIndexChanged
        pnlListBorder2 = New Panel() : pnlListBorder2.BackColor = Color.FromArgb(225, 230, 235) : pnlListBorder2.Padding = New Padding(1) : pnlListBorder2.Controls.Add(clbDownloads) : clbDownloads.Dock = DockStyle.Fill : pnlMaint.Controls.Add(pnlListBorder2)

        ' 右侧：常用位置
        lblMaint3 = New Label() : lblMaint3.Text = "常用位置"
        lblMaint3.Font = New System.Drawing.Font("微软雅黑", 10.0!, System.Drawing.FontStyle.Bold)
        pnlMaint.Controls.Add(lblMaint3)
        lstPlaces = New ListBox()
        lstPlaces.IntegralHeight = False : lstPlaces.BorderStyle = BorderStyle.None
        lstPlaces.Font = New System.Drawing.Font("微软雅黑", 10.5!)
        lstPlaces.Items.AddRange({"官方网站", "官网帮助中心", "昕熙软件主目录", "cqxx路径", "下载文件夹", "桌面", "最近使用的文件", "卸载程序面板", "设置默认应用", "Windows安全中心", "关于本机"})
        AddHandler lstPlaces.DoubleClick, AddressOf LstPlaces_DoubleClick : AddHandler lstPlaces.SelectedIndexChanged, AddressOf LstPlaces_SelectedIndexChanged
        AddHandler lstPlaces.MouseMove, AddressOf LstPlaces_MouseMove : AddHandler lstPlaces.MouseLeave, AddressOf LstPlaces_MouseLeave
        pnlListBorder3 = New Panel()
        pnlListBorder3.BackColor = Color.FromArgb(225, 230, 235)
        pnlListBorder3.Padding = New Padding(1)
        pnlListBorder3.Controls.Add(lstPlaces) : lstPlaces.Dock = DockStyle.Fill : pnlMaint.Controls.Add(pnlListBorder3)

        ' 常用位置的打开按钮（放在独立的按钮栏里）
        btnOpenPlace = New Button() : btnOpenPlace.Text = "打开" : AddHandler btnOpenPlace.Click, AddressOf BtnOpenPlace_Click
        ' The button bar uses the page's background colour so only the button stands out.
        pnlPlacesBar = New Panel() : pnlPlacesBar.BackColor = pnlMaint.BackColor : pnlPlacesBar.Controls.Add(btnOpenPlace) : pnlMaint.Controls.Add(pnlPlacesBar)

        ' 底部：按钮栏 + 状态栏
        pnlMaintBottom = New Panel() : pnlMaintBottom.BackColor = Color.FromArgb(243, 248, 247)
        btnExecute = New Button() : btnExecute.Text = "执行操作"
        AddHandler btnExecute.Click, AddressOf BtnExecute_Click
        pnlMaintBottom.Controls.Add(btnExecute)

        btnDownload = New Button() : btnDownload.Text = "下载项目"
        AddHandler btnDownload.Click, AddressOf BtnDownload_Click
        btnSelAll = New Button() : btnSelAll.Text = "全选" : AddHandler btnSelAll.Click, AddressOf BtnSelAll_Click
        btnSelNone = New Button() : btnSelNone.Text = "取消" : AddHandler btnSelNone.Click, AddressOf BtnSelNone_Click
        pnlDlBar = New Panel() : pnlDlBar.BackColor = pnlMaint.BackColor : pnlDlBar.Controls.AddRange(New Control() {btnDownload, btnSelAll, btnSelNone}) : pnlMaint.Controls.Add(pnlDlBar)
        ' btnExecute was first added to pnlMaintBottom. Adding it to pnlMaintBar moves it, because
        ' a WinForms control has only one parent, so it ends up in the bar under the left list.
        pnlMaintBar = New Panel() : pnlMaintBar.BackColor = pnlMaint.BackColor : pnlMaintBar.Controls.Add(btnExecute) : pnlMaint.Controls.Add(pnlMaintBar)

        txtMaintStatus = New TextBox()
        ' A read-only, borderless multiline TextBox serves as the status area and starts with
        ' MaintDefaultStatus.
        txtMaintStatus.Multiline = True : txtMaintStatus.ReadOnly = True : txtMaintStatus.BorderStyle = BorderStyle.None : txtMaintStatus.ScrollBars = ScrollBars.None
        txtMaintStatus.BackColor = Color.FromArgb(250, 252, 251) : txtMaintStatus.Font = New System.Drawing.Font("微软雅黑", 9.0!) : txtMaintStatus.ForeColor = Color.FromArgb(90, 100, 110)

        txtMaintStatus.Text = MaintDefaultStatus
        pnlMaintBottom.Controls.Add(txtMaintStatus)
        pnlMaint.Controls.Add(pnlMaintBottom)

        ' 按钮配色：主操作按钮主题色实心底，辅助按钮白底描边
        StyleMaintButton(btnExecute, True, themeColor)
        StyleMaintButton(btnDownload, True, themeColor)
        StyleMaintButton(btnOpenPlace, True, themeColor)
        StyleMaintButton(btnSelAll, False, themeColor)
        StyleMaintButton(btnSelNone, False, themeColor)

        ' 主页三个模式按钮的 hover 工具提示
        tipMaint.SetToolTip(tabInstall, "组件更新：昕熙通关软件组件（DLL）的安装与更新" & vbCrLf &
            "有新版本发布时，在本页点击【开始安装】（可更新时显示【更新组件】）自动完成（会先关闭相关程序，请提前保存文件）")
        tipMaint.SetToolTip(tabMaint, "环境配置：安装后首次使用请先到【组件更新】页完成安装" & vbCrLf &
            "本页用于日常维护：单项配置执行、基础文档下载、WPS/Chrome 环境排障、版本信息查看")
        tipMaint.SetToolTip(tabBiz, "通关业务（报关单数据工作台）：登录单一窗口、报关单与核注清单的查询列表、" & vbCrLf &
            "数据提取、批量导出、逻辑检查、下载报关单" & vbCrLf &
            "提取结果进入数据输出区（右键菜单可排序/筛选/汇总）；参数说明见选中功能时的提示")

        ' 维护页常用项的 hover 工具提示
        tipMaint.SetToolTip(clbMaint, "勾选要执行的配置项，点击下方【执行操作】逐项运行" & vbCrLf &
            "常见用法：只勾选需要处理的项目，避免重复安装")
        tipMaint.SetToolTip(clbDownloads, "从服务器清单中勾选要下载的文件，点击下方【下载项目】" & vbCrLf &
            "保存路径与昕熙小助理一致：" & vbCrLf &
            "· 程序工作簿（报关单综合、转关、加工贸易、导入模版制作、随附单据、报关助手）→ 昕熙软件主目录" & vbCrLf &
            "· 基础类工作簿（基础数据表、商品归类、法规查询、Excel工具箱）→ C:\.cqxx" & vbCrLf &
            "· chrome浏览器、驱动、WPS、宏插件等安装文件 → 主目录\program" & vbCrLf &
            "· quabeNor → 昕熙软件主目录；安装包 → 桌面" & vbCrLf &
            "本地已是最新版的文件会自动跳过")
        tipMaint.SetToolTip(btnExecute, "按左侧【配置项目】中勾选的项逐项执行")
        tipMaint.SetToolTip(btnDownload, "下载右侧【下载项目】中勾选的文件并自动解压归位")
        tipMaint.SetToolTip(btnSelAll, "勾选服务器清单中的全部文件")
        tipMaint.SetToolTip(btnSelNone, "取消全部勾选")

        ' On every form resize, whichever view is visible is laid out again.
        AddHandler Me.Resize, Sub() LayoutActiveView()
    End Sub

    ''' <summary>
    ''' 布局环境配置视图：三列列表 + 各列下方按钮栏 + 底部状态栏。
    ''' </summary>
    Private Sub LayoutMaintenance()
        ' 控件尚未创建时不布局
        If pnlDlBar Is Nothing OrElse lblMaint1 Is Nothing OrElse btnExecute Is Nothing Then Return

        ' 面板铺满蓝头之下的整块内容区
        If pnlHeader Is Nothing OrElse pnlMaint Is Nothing Then Return
        ' The panel fills the client area below the header. Layout does nothing until
        ' BuildMaintenanceView has created the controls.
        Dim rowTop As Integer = pnlHeader.Bottom
        Dim panelW As Integer = ClientSize.Width
        Dim panelH As Integer = ClientSize.Height - rowTop
        ' 只重排而不改变父控件；SetBounds 立刻生效。
        pnlMaint.SetBounds(0, rowTop, panelW, panelH)

        ' 状态栏高度、底部留白、按钮栏高度、列表与状态栏之间的间隔
        Dim statusH As Integer = 104, bottomGap As Integer = 24, btnRowH As Integer = 44, gapApart As Integer = 30

        ' 下载项目列按内容宽度自适应（文件名较长，不换行）：用当前字体逐项测最宽项宽度
        Dim generalW As Integer = 420
        ' The middle column widens to fit its longest item, measured with the list's own font.
        If clbDownloads IsNot Nothing AndAlso clbDownloads.Items.Count > 0 Then
            Try
                For Each it In clbDownloads.Items
                    Dim tw As Integer = TextRenderer.MeasureText(CStr(it), clbDownloads.Font).Width
                    ' The 54 pixels are extra room on top of the measured text width. For example,
                    ' a 400-pixel item makes the column 454 pixels wide.
                    If tw + 54 > generalW Then generalW = tw + 54
                Next
            Catch ex As Exception
                ' 测量失败就用预设下载项目宽度
                generalW = 420
            End Try
        End If
        ' The measured width is clamped to the range 320 to 520 pixels.
        If generalW > 520 Then generalW = 520
        If generalW < 320 Then generalW = 320
        ' 常用位置列取剩余宽度，最小 160
        Dim placesW As Integer = panelW - 20 - 335 - 15 - generalW
        ' Both statements after Then belong to the single-line If. When the width is too narrow,
        ' the right column is held at 160 and the middle column shrinks instead. For example,
        ' panelW 900 gives 900−370−160 = 370, which may fall below the 320 minimum.
        If placesW < 160 Then placesW = 160 : generalW = panelW - 20 - 335 - 15 - placesW

        ' 列表区从 listPaneTop 起，高度扣除按钮栏、状态栏与间隔
        Dim listPaneTop As Integer = 44
        ' Example: panelH 600 gives 600−44−24−104−44−16−30 = 338 pixels of list height.
        Dim listPaneH As Integer = panelH - listPaneTop - bottomGap - statusH - btnRowH - 16 - gapApart
        If listPaneH < 120 Then listPaneH = 120

        ' 首行标题
        lblMaint1.SetBounds(20, 15, 200, 24)
        lblMaint2.SetBounds(335, 15, generalW, 24)
        lblMaint3.SetBounds(panelW - 20 - placesW, 15, placesW, 24)

        ' 三个列表边框面板（背景色即边框色，内边距=1）顶对齐
        pnlListBorder1.SetBounds(20, listPaneTop, 290, listPaneH)
        pnlListBorder2.SetBounds(335, listPaneTop, generalW, listPaneH)
        pnlListBorder3.SetBounds(panelW - 20 - placesW, listPaneTop, placesW, listPaneH)

        ' 各列下方的按钮栏
        pnlMaintBar.SetBounds(15, listPaneTop + listPaneH + 4, 260, btnRowH)
        pnlDlBar.SetBounds(335, listPaneTop + listPaneH + 4, generalW, btnRowH)
        pnlPlacesBar.SetBounds(panelW - 20 - placesW, listPaneTop + listPaneH + 4, placesW, btnRowH)

        ' These coordinates are relative to each button's bar panel, so three buttons can all
        ' start at x 12.
        btnExecute.SetBounds(12, 6, 92, 32)
        btnDownload.SetBounds(12, 6, 92, 32)
        btnSelAll.SetBounds(124, 6, 60, 32)
        btnSelNone.SetBounds(204, 6, 60, 32)
        btnOpenPlace.SetBounds(12, 6, 92, 32)

        ' 底部状态栏 pnlMaintBottom：高 statusH，距底部 bottomGap
        pnlMaintBottom.SetBounds(0, panelH - bottomGap - statusH, panelW, statusH)
        ' A width of panelW−41 leaves 20 pixels on the left and 21 on the right inside the status
        ' bar.
        txtMaintStatus.SetBounds(20, 4, panelW - 41, statusH - 8)

    End Sub

    ''' <summary>
    ''' 切换页签：切换各视图的可见性并重排当前视图。
    ''' </summary>
    ''' <param name="idx">0=组件更新、1=环境配置、2=通关业务</param>
    Friend Sub ShowView(idx As Integer)
        ' The panel is laid out before it is shown so it appears in its final place. BringToFront
        ' is needed because pnlMaint is a direct child of the form alongside the docked panels.
        If idx = 1 Then
            LayoutMaintenance()
            pnlMaint.Visible = True
            LayoutActiveView()
            pnlMaint.BringToFront()
            If pnlContent IsNot Nothing Then pnlContent.Visible = False
            If pnlBottom IsNot Nothing Then pnlBottom.Visible = False
            If pnlBiz IsNot Nothing Then pnlBiz.Visible = False
            ' 进入环境配置时若下载清单尚未加载，自动加载一次
            If Not _listLoaded Then LoadDownloadList()
        ElseIf idx = 2 Then
            ' The business view is laid out, shown and raised in the same order as the maintenance
            ' view, and the other views are then hidden.
            LayoutBusiness()
            pnlBiz.Visible = True
            LayoutActiveView()
            pnlBiz.BringToFront()
            If pnlMaint IsNot Nothing Then pnlMaint.Visible = False
            If pnlContent IsNot Nothing Then pnlContent.Visible = False
            ' 切入通关业务页时刷新一次窗口状态
            RefreshSwWinState()
            If pnlBottom IsNot Nothing Then pnlBottom.Visible = False
        Else
            ' Every index other than 1 or 2 shows the component-update view (pnlContent and
            ' pnlBottom), including out-of-range values.
            pnlMaint.Visible = False
            If pnlContent IsNot Nothing Then pnlContent.Visible = True
            LayoutActiveView()
            If pnlBottom IsNot Nothing Then pnlBottom.Visible = True
            If pnlBiz IsNot Nothing Then pnlBiz.Visible = False
        End If
        ' The tab highlight follows idx itself, so an out-of-range index shows the update view
        ' with no tab highlighted.
        UpdateTabVisual(idx)
    End Sub

    ''' <summary>统一按当前可见视图重排（业务页 / 维护页）。</summary>
    Private Sub LayoutActiveView()
        ' If both panels are visible, the business view takes priority.
        If pnlBiz IsNot Nothing AndAlso pnlBiz.Visible Then
            LayoutBusiness()
        ElseIf pnlMaint IsNot Nothing AndAlso pnlMaint.Visible Then
            LayoutMaintenance()
        End If
    End Sub

    ''' <summary>
    ''' UI 线程未处理异常：把异常类型、消息、堆栈和内部异常写入日志。
    ''' </summary>
    Private Sub OnAppThreadException(sender As Object, e As System.Threading.ThreadExceptionEventArgs)
        ' The empty Catch keeps a logging failure inside this handler from raising another
        ' exception.
        Try
            LogUi("[UI线程异常] " & e.Exception.GetType().Name & ": " & e.Exception.Message)
            ' The If operator substitutes a placeholder when StackTrace is Nothing.
            LogUi("[堆栈] " & If(e.Exception.StackTrace, "（无堆栈）"))
            ' The inner exception is logged via ToString, which includes its type, message and
            ' stack trace.
            If e.Exception.InnerException IsNot Nothing Then LogUi("[内部异常] " & e.Exception.InnerException.ToString())
        Catch
        End Try
    End Sub

End Class
