' Builds the main window in one of three alternative layouts, and calling any one gives a working
' screen. Each creates the shared log box and the install and uninstall buttons, binds its buttons
' to the same set of click handlers, and writes an installation banner to the log. Each then reads
' this program's version and build time, looks up the installed component, and compares the
' installed build date with the package's build date to report fresh install, update available,
' current, or newer than this package. Calling more than one layout would add a second set of
' panels and rebind txtLog, btnInstall and btnUninstall to the newest controls.
Imports System.Net.Http
Imports System.IO.Compression
Imports System.IO
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Newtonsoft.Json.Linq
Imports System.Security.Cryptography
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Reflection

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only logged by these layouts; as a Public Const it is one compile-time value shared by the
    ''' whole form.
    ''' </summary>
    Public Const TargetDir As String = "C:\.torvevel\xxfile\VelreDex"

    ''' <summary>
    ''' Plain gray layout: a fill-docked log box above a 60-pixel button bar with four buttons, no
    ''' header or status label, and an extra diagnostic dump of the embedded resource names.
    ''' </summary>
    Public Sub UI_最初灰白界面()
        Me.Text = "quabeNor（重庆昕熙软件有限公司）"
        Me.Size = New Size(700, 500)
        Me.StartPosition = FormStartPosition.CenterScreen

        ' ===== 1️⃣ 中间日志区域 =====
        txtLog = New TextBox() With {
        .Multiline = True,
        .ScrollBars = ScrollBars.Vertical,
        .Dock = DockStyle.Fill,
        .Font = New Font("Consolas", 10),
        .ReadOnly = True,
        .BackColor = Color.White
    }

        ' ===== 2️⃣ 底部按钮栏 =====
        Dim pnlBottom As New Panel() With {
        .Dock = DockStyle.Bottom,
        .Height = 60,
        .Padding = New Padding(10)
    }

        ' ToolTip — 统一按钮说明系统
        Dim tt As New ToolTip()

        ' 按钮1：开始安装
        btnInstall = New Button() With {
        .Text = "开始安装",
        .Width = 110,
        .Height = 35,
        .Location = New Point(20, 12)
    }
        tt.SetToolTip(btnInstall, "点击按钮，开始安装昕熙通关软件运行环境配置" & vbCrLf &
                      "若已安装旧版，将自动先卸载再安装")

        ' 按钮2：卸载组件
        btnUninstall = New Button() With {
        .Text = "卸 载",
        .Width = 110,
        .Height = 35,
        .Location = New Point(160, 12)
    }
        tt.SetToolTip(btnUninstall, "手动卸载已安装的组件" & vbCrLf &
                      "正常情况下无需单独点击，安装时会自动处理")

        ' 按钮3：配置Chrome（包含创建快捷方式，三步骤合一）
        Dim btnConfigChrome = New Button() With {
        .Text = "配置Chrome",
        .Width = 120,
        .Height = 35,
        .Location = New Point(300, 12),
        .BackColor = Color.White
    }
        tt.SetToolTip(btnConfigChrome, "为Chrome浏览器添加远程调试参数(端口9222)" & vbCrLf &
                      "并创建桌面快捷方式" & vbCrLf &
                      "需手动固定到任务栏")

        ' 按钮4：访问官网
        Dim btnWebsite = New Button() With {
        .Text = "访问官网",
        .Width = 110,
        .Height = 35,
        .Location = New Point(440, 12),
        .BackColor = Color.White
    }
        tt.SetToolTip(btnWebsite, "访问重庆昕熙软件有限公司官方网站" & vbCrLf &
                      "查看更多通关自动化软件")

        ' 按钮禁用态，选中事件(也统一 MouseEnter|Leave,已禁用时保留禁用色，防止禁用时选择时变色。)
        For Each b As System.Windows.Forms.Button In New System.Windows.Forms.Button() {btnInstall, btnUninstall}
            ' Runs only when Enabled actually flips, so both buttons keep their default look until
            ' the first toggle. The disabled branch applies one fixed gray pair whatever the
            ' button looked like before. The cast is sound because the loop attaches this handler
            ' only to Buttons.
            AddHandler b.EnabledChanged, Sub(s As Object, e As EventArgs)
                                             Dim w = DirectCast(s, Button)
                                             If w.Enabled Then
                                                 w.BackColor = SystemColors.Control
                                                 w.ForeColor = SystemColors.ControlText
                                                 w.Cursor = Cursors.Default
                                             Else
                                                 w.BackColor = Color.FromArgb(200, 200, 200)
                                                 w.ForeColor = Color.FromArgb(130, 130, 130)
                                                 w.Cursor = Cursors.Default
                                             End If
                                         End Sub
        Next


        ' 统一事件
        AddHandler btnInstall.Click, AddressOf OnInstall
        AddHandler btnUninstall.Click, AddressOf OnUninstall
        AddHandler btnWebsite.Click, AddressOf OnOpenWebsite
        AddHandler btnConfigChrome.Click, AddressOf btnConfigChrome_Click

        pnlBottom.Controls.AddRange({btnInstall, btnUninstall, btnWebsite, btnConfigChrome})

        ' The fill-docked log box is added before the bottom-docked panel because WinForms docks
        ' the last-added control first; in the reverse order the log box would take the whole
        ' client area and sit under the button bar.
        Me.Controls.Add(txtLog)
        Me.Controls.Add(pnlBottom)

        ' ===== 日志输出页头 & 状态判断 =====
        Dim asm = Assembly.GetExecutingAssembly()
        Dim appVer = ""
        Dim appBuildDate As DateTime
        ' appVer starts empty so that a missing version simply drops the version line below, while
        ' appBuildDate is the value every status comparison in this method uses.
        GetAppBannerInfo(asm, appVer, appBuildDate)
        ' 安装前基础提示
        安装前基础提示()
        Log("================================================", True)
        Log("昕熙小助理（quabeNor）", True)
        If appVer <> "" Then Log($"程序版本: v{appVer}", True)
        Log($"编译日期: {appBuildDate:yyyy-MM-dd HH:mm:ss}", True)
        Log("================================================", True)
        ' 检测已安装的 DLL 版本信息
        Dim verInfo = GetInstalledVersionInfo()
        ' Nothing means no installed component was found, which takes the fresh-install branch.
        If verInfo IsNot Nothing Then
            ' 已安装，显示详细版本信息
            Log("【检测 DLL 版本（本包 / 已安装）】", True)
            Log($"本包DLL版本: {BuildDllVersionText(appBuildDate)}（小助理携带，安装后生效）", True)
            Log($"安装路径: {verInfo.Path}", True)
            Log($"已安装DLL版本: {verInfo.Version}", True)
            Log($"安装包编译日期: {verInfo.BuildDate:yyyy-MM-dd HH:mm:ss}", True)
            ' Exact DateTime comparison: an installed build at 10:15:05 against a package built at
            ' 10:15:42 counts as updatable even within the same minute, unlike the minute-rounded
            ' check in UI_自定义主体配色.
            If verInfo.BuildDate < appBuildDate Then
                Log("状态: 可更新 (点击安装将自动先卸载旧版)", True)
            ElseIf verInfo.BuildDate > appBuildDate Then
                Log("状态: 警告 (DLL版本比当前新)", True)
            Else
                Log("状态: 已是最新版 (可重新安装)", True)
            End If
        Else
            ' 未安装，全新安装
            Log($"本包DLL版本: {BuildDllVersionText(appBuildDate)}（小助理携带，安装后生效）", True)
            Log("状态: 全新安装 (未检测到已安装DLL)", True)
        End If
        Log("===========================================", True)
        Log($"程序集名称: {asm.GetName().Name}", True)
        Log("嵌入资源列表:", True)
        ' Logs every embedded resource name so the log shows which payloads this build carries; an
        ' empty array just leaves the heading with nothing under it.
        Dim names As String() = asm.GetManifestResourceNames()
        For Each n In names
            Log($"  - {n}", True)
        Next
        Log("小助理初始化完成", True)
        Log($"目标路径: {TargetDir}", True)

    End Sub


    ''' <summary>
    ''' Writes the fixed prerequisite notes. Every layout calls it before its banner, so these notes
    ''' always sit at the top of the log, and the final empty Log call leaves a blank separator
    ''' line.
    ''' </summary>
    Public Sub 安装前基础提示()
        ' 安装前基础提示
        Log("安装须知：", False)
        Log("1、电脑须预先安装谷歌Chrome浏览器（不限版本）", False)
        Log("   下载地址：https://www.google.cn/chrome/index.html", False)
        Log("2、若使用WPS，必须安装VBA宏插件""wps2019vba.exe""", False)
        Log("   下载地址：https://www.vendor.example/page.php?id=8#section2", False)
        Log("3、若使用Excel，必须是32位中文版", False)
        Log("4、使用通关软件前，Excel或WPS均必须启用宏", False)
        Log("   帮助地址：https://www.vendor.example/article.php?id=53", False)
        Log("-----------------------------------------------------------------------------", False)
        Log("", False)
    End Sub

    ''' <summary>
    ''' Blue fixed-size layout: header band, bordered log card, and a five-button bar whose status
    ''' label text and color reflect the install check at the end.
    ''' </summary>
    Public Sub UI_现代深蓝()
        ' 配色
        Dim primaryColor As Color = Color.FromArgb(0, 122, 204)
        Dim primaryHover As Color = Color.FromArgb(0, 99, 177)
        Dim lightColor As Color = Color.FromArgb(230, 230, 230)
        Dim lightHover As Color = Color.FromArgb(210, 210, 210)
        Dim dangerColor As Color = Color.FromArgb(220, 53, 69)
        Dim dangerHover As Color = Color.FromArgb(200, 35, 51)
        Dim bgColor As Color = Color.FromArgb(250, 250, 252)
        Dim textColor As Color = Color.FromArgb(51, 51, 51)
        Dim mutedColor As Color = Color.FromArgb(128, 128, 128)

        Me.Text = "quabeNor（重庆昕熙软件有限公司）"
        Me.Size = New Size(840, 640)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = bgColor
        Me.Font = New Font("Segoe UI", 9, FontStyle.Regular)
        ' FixedDialog with maximize disabled keeps the hard-coded button positions valid, since
        ' nothing in this layout repositions them on resize.
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = True

        ' ===== 顶部标题栏 =====
        Dim pnlHeader As New Panel() With {
        .Dock = DockStyle.Top,
        .Height = 80,
        .BackColor = primaryColor,
        .Padding = New Padding(20, 15, 20, 15)
    }
        Dim lblTitle As New Label() With {
        .Text = "昕熙通关软件",
        .Font = New Font("微软雅黑", 18, FontStyle.Bold),
        .ForeColor = Color.White,
        .AutoSize = True,
        .Location = New Point(25, 18)
    }
        Dim lblSub As New Label() With {
        .Text = "组件更新 · 环境配置 · 通关业务 · 内嵌浏览器" & AppVerDateTail(),
        .Font = New Font("微软雅黑", 10.5F, FontStyle.Regular),
        .ForeColor = Color.White,
        .AutoSize = True,
        .Location = New Point(25, 52)
    }
        pnlHeader.Controls.AddRange(New Control() {lblTitle, lblSub})

        ' ===== 中间日志区域 =====
        Dim pnlContent As New Panel() With {
        .Dock = DockStyle.Fill,
        .Padding = New Padding(20),
        .BackColor = bgColor
    }
        Dim pnlLogCard As New Panel() With {
        .Dock = DockStyle.Fill,
        .BorderStyle = BorderStyle.None,
        .BackColor = Color.White,
        .Padding = New Padding(1)
    }
        ' A gray panel with 1-pixel padding around the borderless text box shows as a 1-pixel
        ' frame, because BorderStyle.None removes the box's own edge.
        Dim pnlLogBorder As New Panel() With {
        .Dock = DockStyle.Fill,
        .BackColor = Color.FromArgb(224, 224, 224),
        .Padding = New Padding(1)
    }
        txtLog = New TextBox() With {
        .Multiline = True,
        .ScrollBars = ScrollBars.Vertical,
        .Dock = DockStyle.Fill,
        .Font = New Font("Consolas", 10),
        .ReadOnly = True,
        .BackColor = Color.White,
        .ForeColor = textColor,
        .BorderStyle = BorderStyle.None,
        .Padding = New Padding(8)
    }
        pnlLogBorder.Controls.Add(txtLog)
        pnlLogCard.Controls.Add(pnlLogBorder)
        pnlContent.Controls.Add(pnlLogCard)

        ' ===== 底部按钮栏 =====
        Dim pnlBottom As New Panel() With {
        .Dock = DockStyle.Bottom,
        .Height = 70,
        .BackColor = Color.FromArgb(TINT_BAR, TINT_BAR_G, TINT_BAR_B)
    }
        ' Redraws a 1-pixel separator along the top edge of the bar on every paint; Using disposes
        ' the pen each time.
        AddHandler pnlBottom.Paint, Sub(s As Object, pe As PaintEventArgs)
                                        Using linePen As New Pen(Color.FromArgb(220, 220, 220))
                                            pe.Graphics.DrawLine(linePen, 0, 0, pnlBottom.Width, 0)
                                        End Using
                                    End Sub

        ' 统一按钮样式
        Dim styleButton = Sub(btn As Button, caption As String, normalColor As Color, hoverColor As Color, btnWidth As Integer)
                              btn.Text = caption
                              btn.Width = btnWidth
                              btn.Height = 36
                              btn.FlatStyle = FlatStyle.Flat
                              btn.FlatAppearance.BorderSize = 0
                              btn.BackColor = normalColor
                              ' Light buttons get dark text and all others white. The test is
                              ' Color equality, so only a button styled with this exact lightColor
                              ' value gets dark text.
                              btn.ForeColor = If(normalColor = lightColor, textColor, Color.White)
                              btn.Cursor = Cursors.Hand
                              ' Each call adds a fresh Enter/Leave pair that captures this
                              ' button's two colors, so styling the same button twice would stack
                              ' two pairs of handlers.
                              AddHandler btn.MouseEnter, Sub() btn.BackColor = hoverColor
                              AddHandler btn.MouseLeave, Sub() btn.BackColor = normalColor
                          End Sub

        ' One ToolTip serves every button: it shows after 300 ms and hides after 5 s.
        Dim tip As New ToolTip() With {
        .InitialDelay = 300,
        .AutoPopDelay = 5000,
        .BackColor = Color.White,
        .ForeColor = textColor,
        .IsBalloon = False
    }

        btnInstall = New Button()
        styleButton(btnInstall, "开始安装", primaryColor, primaryHover, 120)
        btnInstall.Location = New Point(20, 17)
        tip.SetToolTip(btnInstall, "安装 VelreDex 组件并配置 Chrome 调试环境")

        btnUninstall = New Button()
        styleButton(btnUninstall, "卸载组件", primaryColor, primaryHover, 120)
        btnUninstall.Location = New Point(155, 17)
        tip.SetToolTip(btnUninstall, "手动卸载已安装的组件（通常无需单独点击，安装时会自动处理）")

        Dim btnConfigChrome As New Button()
        styleButton(btnConfigChrome, "配置Chrome", lightColor, lightHover, 120)
        btnConfigChrome.Location = New Point(290, 17)
        tip.SetToolTip(btnConfigChrome, "创建 Chrome 远程调试快捷方式（端口9222）" & vbCrLf &
                       "需手动固定到任务栏")

        Dim btnWPSPlug As New Button()
        styleButton(btnWPSPlug, "WPS插件", lightColor, lightHover, 120)
        btnWPSPlug.Location = New Point(425, 17)
        tip.SetToolTip(btnWPSPlug, "使用 WPS 时需要安装vba插件，" & vbCrLf &
                       "点击下载安装！")

        Dim btnWebsite As New Button()
        styleButton(btnWebsite, "访问官网", lightColor, lightHover, 100)
        btnWebsite.Location = New Point(560, 17)
        tip.SetToolTip(btnWebsite, "访问重庆昕熙软件有限公司官网")

        ' Starts as 就绪 and is overwritten by the install check below; a right-only anchor at a
        ' fixed spot is enough on this fixed-size form.
        Dim lblStatus As New Label() With {
        .Text = "就绪",
        .Font = New Font("Segoe UI", 9, FontStyle.Italic),
        .ForeColor = mutedColor,
        .AutoSize = True,
        .Location = New Point(540, 26),
        .Anchor = AnchorStyles.Right
    }

        pnlBottom.Controls.AddRange(New Control() {btnInstall, btnUninstall, btnConfigChrome, btnWPSPlug, btnWebsite, lblStatus})

        AddHandler btnInstall.Click, AddressOf OnInstall
        AddHandler btnUninstall.Click, AddressOf OnUninstall
        AddHandler btnWebsite.Click, AddressOf OnOpenWebsite
        AddHandler btnConfigChrome.Click, AddressOf btnConfigChrome_Click
        AddHandler btnWPSPlug.Click, AddressOf btnWPSPlug_Click

        ' Content is added first, then the bottom bar, then the header: the last-added control
        ' docks first, so header and bar claim their edges before the content panel fills the
        ' rest.
        Me.Controls.Add(pnlContent)
        Me.Controls.Add(pnlBottom)
        Me.Controls.Add(pnlHeader)

        ' ===== 日志输出页头 & 状态判断 =====
        Dim asm = Assembly.GetExecutingAssembly()
        Dim appVer = ""
        Dim appBuildDate As DateTime
        GetAppBannerInfo(asm, appVer, appBuildDate)
        Dim verInfo = GetInstalledVersionInfo()
        ' Computed once so the log lines and the status label branch on the same lookup.
        Dim isInstalled As Boolean = verInfo IsNot Nothing
        ' Both buttons are enabled regardless of install state; the state is shown only through
        ' log text and the status label.
        btnInstall.Enabled = True
        btnUninstall.Enabled = True
        安装前基础提示()
        Log("═══════════════════════════════════════", True)
        ' The inline If drops the whole version segment, including its spacing, when appVer is
        ' empty.
        Log($"  昕熙小助理（quabeNor）{If(appVer = "", "", "  v" & appVer)}", True)
        Log($"  编译日期: {appBuildDate:yyyy-MM-dd HH:mm}", True)
        Log("═══════════════════════════════════════", True)
        If isInstalled Then
            Log($"[系统] 本包DLL版本: {BuildDllVersionText(appBuildDate)}（小助理携带，安装后生效）", True)
            Log($"[系统] 已安装DLL版本: {verInfo.Version}", True)
            Log($"[系统] 安装路径: {verInfo.Path}", True)
            Log($"[系统] 文件日期: {verInfo.BuildDate:yyyy-MM-dd}", True)
            ' Full-precision comparison, so a package build even a few seconds later than the
            ' installed one reads as 可更新.
            If verInfo.BuildDate < appBuildDate Then
                Log("[提示] 当前安装包版本较新，点击安装将自动先卸载旧版", True)
                lblStatus.Text = "可更新"
                lblStatus.ForeColor = primaryColor
                lblStatus.Visible = True
            ElseIf verInfo.BuildDate > appBuildDate Then
                Log("[警告] DLL版本比当前安装包新", True)
                lblStatus.Text = "版本异常"
                lblStatus.ForeColor = dangerColor
            Else
                Log("[系统] 已是最新版本，可随时重新安装", True)
                lblStatus.Text = "已安装"
                lblStatus.ForeColor = Color.FromArgb(40, 167, 69)
            End If
        Else
            Log($"[系统] 本包DLL版本: {BuildDllVersionText(appBuildDate)}（小助理携带，安装后生效）", True)
            Log("[系统] 全新安装模式", True)
            Log($"[系统] 目标路径: {TargetDir}", True)
            ' A fresh install changes only the text; the label keeps its initial muted color.
            lblStatus.Text = "未安装"
            Log("[就绪] 请点击「开始安装」继续...", True)
        End If
        Log("═══════════════════════════════════════", True)
    End Sub

    ''' <summary>
    ''' Resizable layout whose accent colors come from mode: 1 gives a blue set, 2 a teal and orange
    ''' set, and any other value leaves all four accent colors at the default Color value because
    ''' the Select Case has no Else branch.
    ''' </summary>
    Public Sub UI_自定义主体配色(Optional mode As Integer = 1, Optional mode_深蓝系1浅蓝系2 As String = "")
        ' 配色
        Dim primaryColor, primaryHover, dangerColor, dangerHover As Color
        Select Case mode
            Case 1
                primaryColor = Color.FromArgb(0, 105, 180)
                primaryHover = Color.FromArgb(0, 85, 150)
                dangerColor = Color.FromArgb(200, 50, 50)
                dangerHover = Color.FromArgb(170, 40, 40)
            Case 2
                primaryColor = Color.FromArgb(95, 158, 160)
                primaryHover = Color.FromArgb(0, 128, 128)
                dangerColor = Color.FromArgb(255, 140, 0)
                dangerHover = Color.FromArgb(205, 133, 63)
        End Select
        Dim lightColor As Color = Color.FromArgb(240, 240, 245)
        Dim lightHover As Color = Color.FromArgb(220, 220, 230)
        Dim successColor As Color = Color.FromArgb(46, 139, 87)
        Dim bgColor As Color = Color.FromArgb(245, 248, 252)
        Dim logBackColor As Color = Color.White
        Dim textColor As Color = Color.FromArgb(30, 45, 60)

        Me.Text = "quabeNor（重庆昕熙软件有限公司）"
        Me.Size = New Size(1064, 760)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = bgColor
        Me.Font = New Font("Segoe UI", 9)
        Me.FormBorderStyle = FormBorderStyle.Sizable
        Me.MaximizeBox = True
        ' The minimum size keeps the window from shrinking below the width and height the
        ' fixed-position buttons and status label were laid out for.
        Me.MinimumSize = New Size(940, 660)

        ' ===== 顶部标题栏 =====
        Dim pnlHeader As New Panel() With {
        .Dock = DockStyle.Top,
        .Height = 80,
        .BackColor = primaryColor
    }
        Dim lblTitle As New Label() With {
        .Text = "昕熙通关软件",
        .Font = New Font("微软雅黑", 18, FontStyle.Bold),
        .ForeColor = Color.White,
        .AutoSize = True,
        .Location = New Point(25, 18)
    }
        Dim lblSub As New Label() With {
        .Text = "组件更新 · 环境配置 · 通关业务 · 内嵌浏览器" & AppVerDateTail(),
        .Font = New Font("微软雅黑", 10.5F, FontStyle.Regular),
        .ForeColor = Color.White,
        .AutoSize = True,
        .Location = New Point(25, 50)
    }
        pnlHeader.Controls.AddRange(New Control() {lblTitle, lblSub})
        ' DoubleClick does not bubble from child labels to their panel, so the title and subtitle
        ' each get the same handler; otherwise double-clicking on the text would do nothing.
        AddHandler pnlHeader.DoubleClick, AddressOf HeaderRestoreSize
        AddHandler lblTitle.DoubleClick, AddressOf HeaderRestoreSize
        AddHandler lblSub.DoubleClick, AddressOf HeaderRestoreSize

        ' ===== 中间日志区域 =====
        Dim pnlContent As New Panel() With {
        .Dock = DockStyle.Fill,
        .Padding = New Padding(20),
        .BackColor = bgColor
    }
        Dim pnlLogBorder As New Panel() With {
        .Dock = DockStyle.Fill,
        .BackColor = Color.FromArgb(220, 225, 230),
        .Padding = New Padding(1)
    }
        txtLog = New TextBox() With {
        .Multiline = True,
        .ScrollBars = ScrollBars.Vertical,
        .Dock = DockStyle.Fill,
        .Font = New Font("Consolas", 10),
        .ReadOnly = True,
        .BackColor = logBackColor,
        .ForeColor = textColor,
        .BorderStyle = BorderStyle.None,
        .Padding = New Padding(8)
    }
        pnlLogBorder.Controls.Add(txtLog)
        pnlContent.Controls.Add(pnlLogBorder)

        ' ===== 底部按钮栏 =====
        Dim pnlBottom As New Panel() With {
        .Dock = DockStyle.Bottom,
        .Height = 70,
        .BackColor = Color.FromArgb(250, 252, 251)
    }
        AddHandler pnlBottom.Paint, Sub(s As Object, pe As PaintEventArgs)
                                        Using linePen As New Pen(Color.FromArgb(220, 225, 230))
                                            pe.Graphics.DrawLine(linePen, 0, 0, pnlBottom.Width, 0)
                                        End Using
                                    End Sub

        ' 统一按钮样式
        Dim styleButton = Sub(btn As Button, caption As String, normalColor As Color, hoverColor As Color, btnLeft As Integer, btnWidth As Integer)
                              btn.Text = caption
                              btn.Width = btnWidth
                              btn.Height = 36
                              ' This version also positions the button, always at y = 17, which
                              ' centres a 36-pixel button in the 70-pixel bar (17 + 36 + 17 = 70).
                              btn.Location = New Point(btnLeft, 17)
                              btn.FlatStyle = FlatStyle.Flat
                              btn.FlatAppearance.BorderSize = 0
                              btn.BackColor = normalColor
                              ' Light buttons take the accent color as their text, so switching
                              ' mode recolors them as well as the solid buttons.
                              btn.ForeColor = If(normalColor = lightColor, primaryColor, Color.White)
                              btn.Cursor = Cursors.Hand
                              AddHandler btn.MouseEnter, Sub() btn.BackColor = hoverColor
                              AddHandler btn.MouseLeave, Sub() btn.BackColor = normalColor
                          End Sub

        btnInstall = New Button()
        styleButton(btnInstall, "开始安装", primaryColor, primaryHover, 30, 110)
        btnUninstall = New Button()
        styleButton(btnUninstall, "卸载组件", primaryColor, primaryHover, 165, 110)
        Dim btnConfigChrome As New Button()
        styleButton(btnConfigChrome, "配置Chrome", lightColor, lightHover, 320, 110)
        Dim btnWPSPlug As New Button()
        styleButton(btnWPSPlug, "WPS插件", lightColor, lightHover, 455, 100)
        Dim btnWebsite As New Button()
        styleButton(btnWebsite, "访问官网", lightColor, lightHover, 580, 100)

        ' Anchored top and right so it follows the right edge when the sizable form is widened.
        Dim lblStatus As New Label() With {
        .Text = "就绪",
        .Font = New Font("Segoe UI", 9, FontStyle.Italic),
        .ForeColor = Color.FromArgb(150, 160, 170),
        .AutoSize = True,
        .Location = New Point(700, 26),
        .Anchor = AnchorStyles.Top Or AnchorStyles.Right
    }

        Dim tip As New ToolTip() With {
        .InitialDelay = 300,
        .AutoPopDelay = 5000,
        .BackColor = Color.White,
        .ForeColor = textColor,
        .IsBalloon = False
    }
        tip.SetToolTip(btnInstall, "安装 VelreDex 组件并配置 Chrome 调试环境" & vbCrLf &
                       "若已安装旧版，将自动先卸载再安装")
        tip.SetToolTip(btnUninstall, "手动卸载已安装的组件" & vbCrLf &
                       "通常无需单独点击，安装时会自动处理")
        tip.SetToolTip(btnConfigChrome, "创建 Chrome 远程调试快捷方式（端口9222）" & vbCrLf &
                       "需手动固定到任务栏")
        tip.SetToolTip(btnWPSPlug, "使用 WPS 时需要安装vba插件，点击下载安装！" & vbCrLf &
                       "文件路径：D:\Chrome下载\wps2019vba.exe")
        tip.SetToolTip(btnWebsite, "访问重庆昕熙软件有限公司官网")
        ' The log box is read-only but still selectable, which is what lets its text be selected
        ' and copied.
        tip.SetToolTip(txtLog, "安装与更新的执行流水实时写到这里：下载进度、每步结果、出错原因" & vbCrLf &
                       "内容可选中复制，反馈问题时可全选复制后直接粘贴给技术人员")
        tip.SetToolTip(pnlHeader, "双击此处恢复窗口初始大小")
        tip.SetToolTip(lblTitle, "双击恢复窗口初始大小")
        tip.SetToolTip(lblSub, "双击恢复窗口初始大小")

        pnlBottom.Controls.AddRange(New Control() {btnInstall, btnUninstall, btnConfigChrome, btnWPSPlug, btnWebsite, lblStatus})

        Me.Controls.Add(pnlContent)
        Me.Controls.Add(pnlBottom)
        Me.Controls.Add(pnlHeader)

        ' ===== 日志输出页头 & 状态判断 =====
        Dim asm = Assembly.GetExecutingAssembly()
        Dim appVer = ""
        Dim appBuildDate As DateTime
        GetAppBannerInfo(asm, appVer, appBuildDate)
        Dim verInfo = GetInstalledVersionInfo()
        btnInstall.Enabled = True
        btnUninstall.Enabled = True
        安装前基础提示()
        Log("═══════════════════════════════════════", True)
        Log($"  昕熙小助理（quabeNor）{If(appVer = "", "", "  v" & appVer)}", True)
        Log($"  编译日期: {appBuildDate:yyyy-MM-dd HH:mm:ss}", True)
        Log("═══════════════════════════════════════", True)
        Dim needUpdate As Boolean = False
        If verInfo IsNot Nothing Then
            Log($"[检测] 本包DLL版本: {BuildDllVersionText(appBuildDate)}（小助理携带，安装后生效）", True)
            Log($"[检测] 已安装DLL版本: {verInfo.Version}", True)
            ' 按分钟粒度比较
            Dim installedMinute As New DateTime(verInfo.BuildDate.Ticks - verInfo.BuildDate.Ticks Mod TimeSpan.TicksPerMinute)
            Dim packageMinute As New DateTime(appBuildDate.Ticks - appBuildDate.Ticks Mod TimeSpan.TicksPerMinute)
            ' The seconds are still logged in full, so the log shows why two times a few seconds
            ' apart were treated as equal.
            Log(String.Format("[检测] 时刻对账: 本包 {0:HH:mm:ss} / 已装标记 {1:HH:mm:ss}（按分钟粒度比较）", appBuildDate, verInfo.BuildDate), True)
            If installedMinute < packageMinute Then
                needUpdate = True
                Log("[提示] 点击安装将自动先卸载旧版", True)
            ElseIf installedMinute = packageMinute Then
                Log("[系统] 已是最新版本，可随时重新安装", True)
            Else
                Log("[警告] DLL版本比当前新", True)
            End If
        Else
            Log($"[检测] 本包DLL版本: {BuildDllVersionText(appBuildDate)}（小助理携带，安装后生效）", True)
            Log("[系统] 全新安装模式", True)
            ' A missing installation also counts as needing an update, so the call-to-action block
            ' below appears for fresh installs too.
            needUpdate = True
        End If
        If needUpdate Then
            ' The caption separates a fresh install from an update, and the Log line that follows
            ' reads btnInstall.Text, so it always names the caption just set.
            btnInstall.Text = If(verInfo Is Nothing, "开始安装", "更新组件")
            lblStatus.Text = If(verInfo Is Nothing, "组件未安装：点【开始安装】完成", "组件可更新：点【更新组件】完成")
            lblStatus.ForeColor = primaryColor
            lblStatus.Font = New Font("Segoe UI", 9, FontStyle.Bold)
            lblStatus.Visible = True
            Log("═══════════════════════════════════════", True)
            Log("★ 检测到可更新组件：点击下方【" & btnInstall.Text & "】按钮", True)
            Log("   （安装会自动先卸载旧版，无需手动处理）", True)
            Log("═══════════════════════════════════════", True)
        End If

        ' Handlers are attached after all status text is set; OnInstall is bound to the same
        ' button even when its caption now reads 更新组件.
        AddHandler btnInstall.Click, AddressOf OnInstall
        AddHandler btnUninstall.Click, AddressOf OnUninstall
        AddHandler btnWebsite.Click, AddressOf OnOpenWebsite
        AddHandler btnConfigChrome.Click, AddressOf btnConfigChrome_Click
        AddHandler btnWPSPlug.Click, AddressOf btnWPSPlug_Click
    End Sub

End Class
