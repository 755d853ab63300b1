' Builds the orange-themed main window and runs the component install. UI_琥珀活力 lays out the
' header, the log box and the button bar. It then compares this package's build date with the one
' a previous install recorded, sets the status label from the result, and wires up the buttons.
' GetAppBannerInfo reads the build date from the FileVersion field (x.yyyy.MMdd.HHmm). DoInstall
' writes that same value to 安装包信息.txt, so GetInstalledVersionInfo can read it back and compare
' exactly. OnInstall checks _maintBusy and admin rights, then either starts the first-setup flow
' or runs DoInstall's logged steps, with the buttons disabled until it returns.
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports System.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Threading.Tasks
Imports System.Xml
Imports Microsoft.Win32
Imports System.Net.Http
Imports ObsClient

Partial Public Class FormMain
    Inherits Form

    ' -- 琥珀活力主题（橙色系，清爽、适合工具类软件）
    Public Sub UI_琥珀活力()
        ' The palette is held in locals so the AddBtn lambda and the status-label branches below
        ' can reuse the same colors, and hover colors stay paired with their base colors.
        Dim primaryColor As Color = Color.FromArgb(230, 126, 34)
        Dim hoverColor As Color = Color.FromArgb(211, 84, 0)
        Dim warningColor As Color = Color.FromArgb(192, 57, 43)
        Dim deepColor As Color = Color.FromArgb(160, 48, 36)
        Dim buttonBackColor As Color = Color.FromArgb(253, 245, 230)
        Dim buttonHoverColor As Color = Color.FromArgb(250, 235, 215)
        Dim successColor As Color = Color.FromArgb(39, 174, 96)
        Dim formBackColor As Color = Color.FromArgb(254, 250, 245)
        Dim cardBackColor As Color = Color.White
        Dim textColor As Color = Color.FromArgb(60, 50, 40)

        Me.Text = "quabeNor（启明软件有限公司）"
        Me.Size = New Size(840, 640)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.BackColor = formBackColor
        Me.Font = New Font("Segoe UI", 9)
        Me.FormBorderStyle = FormBorderStyle.Sizable
        Me.MaximizeBox = True
        Me.MinimumSize = New Size(940, 660)

        ' ========= 头部标题区域（分两行）=========
        Dim headerPanel As New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 80,
            .BackColor = primaryColor
        }

        ' The title and subtitle sit at y=18 and y=50 inside the 80px header, which gives two
        ' lines over the primary-color band.
        Dim lblTitle As New Label() With {
            .Text = "启明通关软件",
            .Font = New Font("微软雅黑", 18, FontStyle.Bold),
            .ForeColor = Color.White,
            .AutoSize = True,
            .Location = New Point(25, 18)
        }

        ' AppVerDateTail appends a bracketed release date, or nothing when no date could be found,
        ' so the subtitle never shows empty brackets.
        Dim lblSubTitle As New Label() With {
            .Text = "组件更新 · 环境配置 · 通关业务 · 内嵌浏览器" & AppVerDateTail(),
            .Font = New Font("微软雅黑", 10.5, FontStyle.Regular),
            .ForeColor = Color.White,
            .AutoSize = True,
            .Location = New Point(25, 50)
        }
        headerPanel.Controls.AddRange({lblTitle, lblSubTitle})

        ' ========= 主体内容面板 =========
        Dim contentPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(20),
            .BackColor = formBackColor
        }

        ' ========= 日志文本框（带圆角边框效果）=========
        Dim logBorderPanel As New Panel() With {
            .Dock = DockStyle.Fill,
            .BackColor = Color.FromArgb(235, 220, 200),
            .Padding = New Padding(1)
        }

        ' The text box has no border of its own. The 1px padding of logBorderPanel, with its
        ' darker background, shows through as a thin frame around it.
        txtLog = New TextBox() With {
            .Multiline = True,
            .ScrollBars = ScrollBars.Vertical,
            .Dock = DockStyle.Fill,
            .Font = New Font("Consolas", 10),
            .ReadOnly = True,
            .BackColor = cardBackColor,
            .ForeColor = textColor,
            .BorderStyle = BorderStyle.None,
            .Padding = New Padding(8)
        }

        ' The text box fills the border panel, and the border panel fills contentPanel inside its
        ' 20px padding.
        logBorderPanel.Controls.Add(txtLog)
        contentPanel.Controls.Add(logBorderPanel)

        ' ========= 按钮面板（固定高度：70px，相对贴近底部）=========
        Dim btnPanel As New Panel() With {
            .Dock = DockStyle.Bottom,
            .Height = 70,
            .BackColor = cardBackColor
        }

        ' 底栏顶部分隔线（视觉上把版本信息区与内容区隔开）
        AddHandler btnPanel.Paint, Sub(sB, eB)
                                       ' The separator is redrawn on every Paint along the panel's
                                       ' top edge, using its current width, so it follows
                                       ' resizing; the pen is disposed after each paint.
                                       Using sepPen As New Pen(Color.FromArgb(240, 222, 198), 1)
                                           eB.Graphics.DrawLine(sepPen, 0, 0, btnPanel.Width, 0)
                                       End Using
                                   End Sub

        ' Shared button styling: 42px high at y=14 in the 70px panel, leaving 14px above and
        ' below. Each button gets enter/leave handlers that capture its own base and hover colors,
        ' so leaving the button restores the color it was created with.
        Dim AddBtn As Action(Of Button, String, Color, Color, Integer, Integer) = Sub(btn, btnText, bg, hoverBg, x, btnWidth)
                                                                                      btn.Text = btnText
                                                                                      btn.Font = New Font("微软雅黑", 12, FontStyle.Bold)
                                                                                      btn.BackColor = bg
                                                                                      btn.ForeColor = Color.White
                                                                                      btn.FlatStyle = FlatStyle.Flat
                                                                                      btn.FlatAppearance.BorderSize = 0
                                                                                      btn.Height = 42
                                                                                      btn.Location = New Point(x, 14)
                                                                                      btn.Width = btnWidth
                                                                                      btn.Cursor = Cursors.Hand
                                                                                      btn.UseVisualStyleBackColor = False
                                                                                      ' bg and hoverBg are lambda parameters captured per
                                                                                      ' call, so each button keeps its own pair even
                                                                                      ' though the lambda is reused.
                                                                                      AddHandler btn.MouseEnter, Sub(s, evt) btn.BackColor = hoverBg
                                                                                      AddHandler btn.MouseLeave, Sub(s, evt) btn.BackColor = bg
                                                                                  End Sub

        ' btnInstall and btnUninstall are assigned to form fields because OnInstall later disables
        ' and re-enables them; the other two buttons are only reached through their click
        ' handlers.
        btnInstall = New Button()
        AddBtn(btnInstall, "开始安装", primaryColor, hoverColor, 20, 120)

        btnUninstall = New Button()
        ' X positions step by button width plus a 15px gap: 20, then 20+120+15=155, then 290, then
        ' 425.
        AddBtn(btnUninstall, "卸载组件", primaryColor, hoverColor, 20 + 120 + 15, 120)

        ' 配置Chrome按钮
        Dim btnConfigChrome As New Button()
        AddBtn(btnConfigChrome, "配置Chrome", buttonBackColor, buttonHoverColor, 20 + 120 * 2 + 30, 120)
        ' AddBtn always sets white text. On the pale button background that would be unreadable,
        ' so the text color is overridden after the call.
        btnConfigChrome.ForeColor = textColor

        ' 访问官网按钮
        Dim btnOfficial As New Button()
        ' This last button is 100px wide, so it ends at 425+100=525, just left of the status label
        ' at x=540.
        AddBtn(btnOfficial, "访问官网", buttonBackColor, buttonHoverColor, 20 + 120 * 3 + 45, 100)
        btnOfficial.ForeColor = textColor

        ' The status label starts as "就绪" and is replaced below by the version comparison result.
        Dim lblStatus As New Label() With {
            .Text = "就绪",
            .Font = New Font("Segoe UI", 9, FontStyle.Italic),
            .ForeColor = Color.FromArgb(180, 160, 140),
            .AutoSize = True,
            .Location = New Point(540, 26)
        }

        btnPanel.Controls.AddRange({btnInstall, btnUninstall, btnConfigChrome, btnOfficial, lblStatus})

        ' ========= 组合 =========
        Me.Controls.Add(contentPanel)
        ' Docked controls are laid out in reverse order of addition. The Fill panel goes in first,
        ' so the Bottom and Top panels added after it claim their edges first and the fill panel
        ' gets only the remaining space; changing this order would let it slide under the header
        ' or footer.
        Me.Controls.Add(btnPanel)
        Me.Controls.Add(headerPanel)

        ' ========= 加载初始化 =========
        ' 读取当前运行程序的嵌入版本号和编译时间
        Dim asm As Assembly = Assembly.GetExecutingAssembly()

        Dim verText As String = ""
        Dim buildDate As DateTime
        ' verText and buildDate are filled by reference. buildDate is the date parsed from
        ' FileVersion, or the exe's last write time if that parse fails.
        GetAppBannerInfo(asm, verText, buildDate)

        ' 检测已安装版本
        Dim installedInfo = GetInstalledVersionInfo()

        ' 默认使用按钮（不再校验运行环境）
        btnInstall.Enabled = True
        ' Both buttons are enabled unconditionally here; busy-state and elevation checks happen
        ' when OnInstall runs.
        btnUninstall.Enabled = True
        安装前基础提示()

        ' 显示程序标题和版本信息
        Log("═══════════════════════════════════════", True)
        ' verText is the release-date string from GetAppVersionDate. The "v" prefix is dropped
        ' when it is empty, so the banner never shows a bare "v".
        Log($"  启明小助理（quabeNor）{If(verText = "", "", "  v" & verText)}", True)
        Log($"  编译日期: {buildDate:yyyy-MM-dd HH:mm:ss}", True)
        Log("═══════════════════════════════════════", True)

        ' Nothing means no prior install was found: the registry key or the DLL is missing, or
        ' lookup failed. Otherwise the dates are compared to the minute, because buildDate carries
        ' zero seconds and the installed marker is written from the same FileVersion value. An
        ' older installed date offers an update, an equal one reports up to date, and a newer one
        ' is flagged as abnormal.
        If installedInfo IsNot Nothing Then
            ' DLL 版本 = 从编译日期推算（用来和"已安装"比对）
            Log($"[检测] 本包DLL版本: {BuildDllVersionText(buildDate)}（小助理携带，安装后生效）", True)
            Log($"[检测] 已安装DLL版本: {installedInfo.Version}", True)

            ' 准确的版本比较：按编译日期比较（到分钟）
            If installedInfo.BuildDate < buildDate Then
                Log("[提示] 点击安装将自动先卸载旧版", True)
                lblStatus.Text = "可更新"
                lblStatus.ForeColor = primaryColor
            ElseIf installedInfo.BuildDate = buildDate Then
                Log("[系统] 已是最新版本，可随时重新安装", True)
                lblStatus.Text = "已安装"
                lblStatus.ForeColor = successColor
            Else
                Log("[警告] DLL版本比当前新", True)
                lblStatus.Text = "版本异常"
                lblStatus.ForeColor = warningColor
            End If
        Else
            ' With no prior install, only the package version is shown. The status color stays the
            ' label's default grey.
            Log($"[检测] 本包DLL版本: {BuildDllVersionText(buildDate)}（小助理携带，安装后生效）", True)
            Log("[系统] 全新安装模式", True)
            lblStatus.Text = "未安装"
        End If

        ' btnConfigChrome_Click, OnOpenWebsite and the two install handlers are defined elsewhere
        ' in this partial class.
        AddHandler btnInstall.Click, AddressOf OnInstall
        AddHandler btnUninstall.Click, AddressOf OnUninstall
        AddHandler btnOfficial.Click, AddressOf OnOpenWebsite
        AddHandler btnConfigChrome.Click, AddressOf btnConfigChrome_Click
    End Sub

    ''' <summary>
    ''' 获取当前软件发布日期：依次尝试 ProductVersion、FileVersion、文件名中的日期、文件最后修改时间
    ''' 失败返回 ""（调用方自行处理兜底）
    ''' </summary>
    Private Shared Function GetAppVersionDate() As String
        ' Each source below sits in its own Try. A read or parse failure, including a DateTime
        ' constructor exception, just falls through to the next source, and only the last one can
        ' return "".
        Dim exePath As String = System.Reflection.Assembly.GetExecutingAssembly().Location

        ' 优先读 ProductVersion 元数据（yyyyMMddHHmmss）
        Try
            Dim info As FileVersionInfo = FileVersionInfo.GetVersionInfo(exePath)
            Dim pv As String = info.ProductVersion
            Dim d As DateTime
            ' Example: ProductVersion "20240315093000" parses to 2024-03-15 09:30:00 and returns
            ' "20240315 093000". Years outside 2020–2035 are rejected as implausible.
            If Not String.IsNullOrEmpty(pv) AndAlso DateTime.TryParseExact(pv.Trim(), "yyyyMMddHHmmss",
                CultureInfo.InvariantCulture, DateTimeStyles.None, d) AndAlso
               d.Year >= 2020 AndAlso d.Year <= 2035 Then
                Return d.ToString("yyyyMMdd HHmmss")
            End If
        Catch
        End Try

        ' 其次读 FileVersion（x.年.月日.时分）
        Try
            Dim ver As String = FileVersionInfo.GetVersionInfo(exePath).FileVersion
            If Not String.IsNullOrEmpty(ver) Then
                ' The first segment is ignored. For "1.2024.315.930", major=2024, minor=315 gives
                ' March 15, and build=930 gives 09:30, returning "20240315 0930". A value such as
                ' 199 passes the range test, but New DateTime throws on day 99, and the Catch
                ' moves on to the next source.
                Dim parts As String() = ver.Split("."c)
                Dim major, minor, build As Integer
                If parts.Length >= 4 AndAlso
                   Int32.TryParse(parts(1), major) AndAlso
                   Int32.TryParse(parts(2), minor) AndAlso
                   Int32.TryParse(parts(3), build) AndAlso
                   major >= 2000 AndAlso minor >= 101 AndAlso minor <= 1231 AndAlso
                   build >= 0 AndAlso build <= 2359 Then
                    Return New DateTime(major, minor \ 100, minor Mod 100, build \ 100, build Mod 100, 0).ToString("yyyyMMdd HHmm")
                End If
            End If
        Catch
        End Try

        ' 兜底：文件名中含 yyyyMMdd
        Try
            Dim fileName As String = Path.GetFileNameWithoutExtension(exePath)
            ' Only runs of exactly eight digits count; the first run that forms a valid date
            ' between 2020 and 2035 wins and is returned as is, with no time part.
            For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(fileName, "\d{8}")
                Dim d As DateTime
                If DateTime.TryParseExact(m.Value, "yyyyMMdd",
                    CultureInfo.InvariantCulture, DateTimeStyles.None, d) AndAlso
                   d.Year >= 2020 AndAlso d.Year <= 2035 Then
                    Return m.Value
                End If
            Next
        Catch
        End Try

        ' 兜底：文件最后修改时间
        Try
            ' Last resort. The file timestamp changes whenever the exe is copied or extracted, so
            ' it may not match the real build time.
            Return File.GetLastWriteTime(exePath).ToString("yyyyMMdd HHmmss")
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function AppVerDateTail() As String
        ' The result is cached in a shared field after the first call. Nothing means not yet
        ' computed, while "" is a valid cached "no date" result, so the file lookups run only once
        ' per process.
        If _appVerTailCache Is Nothing Then
            Dim v As String = GetAppVersionDate()
            _appVerTailCache = If(v = "", "", "（" & v & "）")
        End If
        Return _appVerTailCache
    End Function

    ''' <summary>
    ''' 从汇编获取版本号和编译日期
    ''' </summary>
    Private Sub GetAppBannerInfo(ByVal asm As Assembly, ByRef verText As String, ByRef buildDate As DateTime)
        ' 统一版本日期：与主界面头部同源
        verText = GetAppVersionDate()
        ' 兜底用：exe 文件的实际最后写入时间
        buildDate = File.GetLastWriteTime(asm.Location)

        ' 从 FileVersion 读取编译日期，获取失败则保留兜底值
        Try
            Dim ver As String = ""
            Try
                ver = FileVersionInfo.GetVersionInfo(asm.Location).FileVersion
            Catch
            End Try
            ' An empty FileVersion returns early and keeps the last-write-time fallback. Any
            ' exception below also leaves that fallback in place.
            If String.IsNullOrEmpty(ver) Then Return

            Dim parts As String() = ver.Split("."c)
            Dim major, minor, build As Integer
            If parts.Length >= 4 AndAlso
               Int32.TryParse(parts(1), major) AndAlso
               Int32.TryParse(parts(2), minor) AndAlso
               Int32.TryParse(parts(3), build) AndAlso
               major >= 2000 AndAlso minor >= 101 AndAlso minor <= 1231 AndAlso
               build >= 0 AndAlso build <= 2359 Then

                ' Same decoding as GetAppVersionDate's FileVersion branch, with seconds fixed at
                ' 0. DoInstall repeats this exact parse when writing the marker file, and the
                ' equality check in UI_琥珀活力 relies on both producing the same value.
                buildDate = New DateTime(major, minor \ 100, minor Mod 100, build \ 100, build Mod 100, 0)
            End If
        Catch
            ' 保持原值
        End Try
    End Sub

    ''' <summary>
    ''' 基于编译日期生成 DLL 版本号："1."+年+"."+月日+"."+时分
    ''' </summary>
    Private Shared Function BuildDllVersionText(ByVal d As DateTime) As String
        ' Example: 2024-03-15 09:30 becomes "1.2024.0315.0930". Zero padding keeps month-day and
        ' hour-minute at four digits each.
        Return "1." & d.ToString("yyyy") & "." & d.ToString("MMdd") & "." & d.ToString("HHmm")
    End Function

    ''' <summary>
    ''' 检测已安装的版本信息
    ''' </summary>
    Private Function GetInstalledVersionInfo() As InstalledVersionInfo
        Try
            ' Returns Nothing in any of four cases: the LocalMachine key is absent, its
            ' InstallPath value is empty, the DLL is not in that folder, or an exception is logged
            ' below.
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\VelreDex")
                If key Is Nothing Then Return Nothing

                Dim installPath As String = key.GetValue("InstallPath")?.ToString()
                If String.IsNullOrEmpty(installPath) Then Return Nothing

                Dim dllPath As String = Path.Combine(installPath, "VelreDex.dll")
                If Not File.Exists(dllPath) Then Return Nothing

                ' 读取 DLL 文件时间戳作为构建时间
                Dim dllTime As DateTime = File.GetLastWriteTime(dllPath)
                Dim versionInfo As FileVersionInfo = FileVersionInfo.GetVersionInfo(dllPath)

                ' ========== 优先从"安装包信息.txt" 读取安装包编译日期（与本包 buildDate 同格式）==========
                ' DLL 实际文件时间是提取出 exe 的时刻，不是源头构建时刻，同天内会误报"比当前新"
                Dim pkgBuildDate As DateTime = DateTime.MinValue
                Try
                    ' The marker file is written by DoInstall's final step. Its absence means an
                    ' install that predates the marker, which is handled by the fallback below.
                    Dim pkgTxt As String = Path.Combine(installPath, "安装包信息.txt")
                    If File.Exists(pkgTxt) Then
                        For Each line As String In File.ReadAllLines(pkgTxt)
                            ' The prefix has no trailing space. Trim removes the space that
                            ' DoInstall writes after the colon.
                            If line.StartsWith("安装包编译日期:") Then
                                Dim ds As String = line.Substring("安装包编译日期:".Length).Trim()
                                Dim pd As DateTime
                                ' 优先精确解析 yyyy-MM-dd HH:mm:ss，兼容旧格式
                                If DateTime.TryParseExact(ds, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, pd) Then
                                    pkgBuildDate = pd
                                    Exit For
                                ElseIf DateTime.TryParse(ds, pd) Then
                                    pkgBuildDate = pd
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                Catch
                End Try

                ' MinValue is the sentinel for "no usable marker". A parsed date rebuilds the
                ' version text in the same 1.yyyy.MMdd.HHmm form as BuildDllVersionText.
                If pkgBuildDate <> DateTime.MinValue Then
                    Return New InstalledVersionInfo With {
                        .Path = installPath,
                        .DllPath = dllPath,
                        .BuildDate = pkgBuildDate,
                        .Version = "1." & pkgBuildDate.ToString("yyyy") & "." & pkgBuildDate.ToString("MMdd") & "." & pkgBuildDate.ToString("HHmm")
                    }
                End If

                ' 兜底：没有安装包信息.txt的旧安装
                Return New InstalledVersionInfo With {
                    .Path = installPath,
                    .DllPath = dllPath,
                    .BuildDate = dllTime,
                    .Version = $"{versionInfo.FileMajorPart}.{versionInfo.FileMinorPart}.{versionInfo.FileBuildPart}.{versionInfo.FilePrivatePart}"
                }
            End Using
        Catch ex As Exception
            ' Any failure, including lack of registry access, is logged and treated the same as
            ' "not installed".
            Log($"[检测已安装版本] 错误: {ex.Message}", True)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 恢复到初始默认尺寸 1064x760
    ''' </summary>
    Private Sub HeaderRestoreSize(sender As Object, e As EventArgs)
        ' 全屏/最大化状态先还原，再应用默认尺寸
        If WindowState <> FormWindowState.Normal Then WindowState = FormWindowState.Normal
        ' Leaving the maximized or minimized state first means the new size applies to the visible
        ' window.
        Size = New Size(1064, 760)
    End Sub

    ''' <summary>
    ''' The checks run in order: maintenance busy flag, then elevation, then environment
    ''' completeness, then closing Office processes, and only then the install itself.
    ''' </summary>
    Private Sub OnInstall(sender As Object, e As EventArgs)
        ' 环境配置操作执行中：禁止安装，防止并发破坏磁盘
        ' 以 _maintBusy 为唯一判定口径。卸载不在范围内——卸载是本流程的一步。
        If _maintBusy Then
            Log("[安装] 环境配置操作进行中（执行操作/下载项目/首次完整配置），请等待完成后再安装", True)
            MessageBox.Show("环境配置操作正在进行中（执行操作/下载项目），请等待完成后再执行安装。", "开始安装",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' ========== 非管理员则自动提权，二次启动带 --install-elevated 标记 ==========
        If Not IsRunAsAdmin() Then
            ' When not elevated, the install always stops in this instance. Whether or not the
            ' elevated restart with the flag succeeds, this run returns without installing.
            If Not RestartElevated("--install-elevated") Then
                Return ' 用户取消了 UAC
            End If
            Return
        End If

        LogGroupBegin("开始安装（组件安装注册）")

        ' 已以管理员身份运行
        ' 安装检测：本机未完成完善的运行环境配置（缺软件主目录，或 C:\.cqxx 未建立完善）
        ' → 改走"首次完整配置"流程，不再静默 COM 注册
        If XxMaintain.FindXxMainDir() Is Nothing OrElse Not XxMaintain.IsTorvevelEnvComplete() Then
            Dim ans = MessageBox.Show(
                "检测到本机运行环境不完善（缺少启明软件主目录，或 C:\.cqxx 未建立完善——其下应有程序工作簿等文件）。" & vbCrLf & vbCrLf &
                "将执行【首次完整配置】，依次完成：" & vbCrLf &
                "1、VelreDex 组件安装注册" & vbCrLf &
                "2、建立启明软件主目录（必要时自动下载安装包）" & vbCrLf &
                "3、cqxx 文件夹更新 / 程序工作簿归位" & vbCrLf &
                "4、WPS 宏插件智能检测安装" & vbCrLf &
                "5、Chrome 批量配置（下载路径/PDF/弹窗/书签栏/9222快捷方式）" & vbCrLf & vbCrLf &
                "过程中会关闭 Chrome / WPS / Excel，是否继续？",
                "首次完整配置", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If ans = DialogResult.Yes Then
                StartFirstSetup()
            End If
            Return
        End If

        ' 强制关闭 Microsoft Office 进程，否则用户打开 WPS 和 Excel 时会强制二选一
        If CheckAndKillOfficeProcesses() Then
            ' When CheckAndKillOfficeProcesses returns True, the whole application exits
            ' immediately and no install happens.
            Environment.Exit(0)
        End If

        ' The buttons are disabled for the duration of the synchronous DoInstall call. The Finally
        ' restores them and the install button text even if DoInstall throws.
        btnInstall.Enabled = False
        btnUninstall.Enabled = False

        ' DoInstall 内含 Chrome 配置：与"环境配置"菜单口径一致，自动静默处理，
        ' 浏览器处于使用中时立即中止，不逼用户关 Chrome
        Try
            DoInstall(False)
        Finally
            LogGroupEnd("开始安装")
            btnInstall.Enabled = True
            btnUninstall.Enabled = True
            btnInstall.Text = "开始安装"
        End Try
    End Sub

    ''' <summary>
    ''' 首次完整配置入口（运行环境不完善时触发）
    ''' 强制关闭业务进程 → 后台执行 RunFirstSetup → 按钮锁定
    ''' </summary>
    Private Sub StartFirstSetup()
        ' 首次完整配置执行中：禁止再次发起，防止并发重入
        If _maintBusy Then Return
        ' 强制关闭业务进程；用户取消则中止
        If Not XxMaintain.KillTargetProcesses(True) Then
            Log("[配置] 用户取消关闭程序，中止", True)
            Return
        End If

        ' The flag is set on the UI thread before the background task starts, so a second click
        ' sees _maintBusy at once and is refused. The Finally clears it even if RunFirstSetup
        ' throws.
        _maintBusy = True
        SetMaintBusy(True, Nothing)
        Task.Run(Sub()
                     Try
                         RunFirstSetup()
                     Finally
                         _maintBusy = False
                         SetMaintBusy(False, Nothing)
                     End Try
                 End Sub)
    End Sub

    ''' <summary>
    ''' 执行安装操作
    ''' </summary>
    Private Sub DoInstall(ByVal silent As Boolean, Optional ByVal checkWpsVba As Boolean = True)
        ' Any exception in the steps below, including the thrown uninstall and COM failures, ends
        ' the install at that point. It is logged, and shown in a message box only when not
        ' silent.
        Try
            ' 安装前先释放占用 SW.DLL 的对象，否则"开始安装"会卡在释放 DLL 步
            BusinessRunner.SwDispose()

            ' 静默调用时在此关闭目标进程
            If silent Then XxMaintain.KillTargetProcesses(False)

            ' 预清理：检测已安装版本，有则自动卸载
            Dim installedInfo = GetInstalledVersionInfo()
            If installedInfo IsNot Nothing Then
                Log("================================================", True)
                Log("[预清理] 检测到已安装版本，自动卸载旧版...", True)
                Log($" 旧版本: {installedInfo.Version}", True)
                Log($" 安装路径: {installedInfo.Path}", True)
                ' An existing install is always removed before files are replaced. A failed
                ' uninstall aborts the whole install through the outer Catch.
                If Not PerformUninstall() Then
                    Throw New Exception("自动卸载旧版本失败（真实原因见日志[卸载]段）")
                End If
                Log("[预清理] 旧版本卸载完成，开始安装新版...", True)
            End If

            Log("================================================", True)
            Log("[1/6] 准备安装目录...", True)
            If Not Directory.Exists(TargetDir) Then
                Directory.CreateDirectory(TargetDir)
                Log(" 已创建目录", True)
            Else
                ' 先清理所有旧DLL备份文件，避免脏数据累积
                Log(" 目录已存在，清理旧文件...", True)
                ' Files that cannot be deleted, for example because they are in use, are renamed
                ' with a ".old-HHmmss" suffix so that the new files can take the original names.
                ' If renaming fails too, the file is left as is.
                For Each f In Directory.GetFiles(TargetDir)
                    Try
                        File.Delete(f)
                    Catch
                        Try
                            File.Move(f, f & ".old-" & DateTime.Now.ToString("HHmmss"))
                        Catch
                        End Try
                    End Try
                Next
            End If

            Log("[2/6] 释放组件文件...", True)
            ' The embedded resources are written over whatever remains in TargetDir.
            ExtractEmbeddedResources()

            Log("[3/6] 注册 COM 组件...", True)
            If Not RegisterCOM() Then
                Throw New Exception("COM 注册失败")
            End If

            Log("[4/6] 清理 Excel/VBE 缓存...", True)
            CleanupExcelCache()
            Log(" 提示：启动程序窗体如遇崩溃，需手动在 VBE 中 取消引用→重新引用 来刷新 p-code", True)

            ' ★ 内含 Chrome 批量配置：与"环境配置"菜单的"配置Chrome"功能口径一致
            Log("[5/6] 配置 Chrome 浏览器...", True)
            ' The browser setup result is read back from _lastChromeState, which
            ' ConfigureChromeCore is expected to set.
            ConfigureChromeCore(True)
            Log(" [Chrome] 本次安装浏览器配置结论: " & _lastChromeState, True)

            ' checkWpsVba lets callers skip the macro add-in step. It defaults to True, so
            ' OnInstall's call includes it.
            If checkWpsVba Then
                ' ★ 内含 wps2019vba 插件的检测与安装：已装则跳过，缺插件则调用外部安装器
                Log("[5.5/6] 检查 WPS 宏插件...", True)
                EnsureWpsVbaIfNeeded(silent)
            End If

            Log("[6/6] 写入安装信息...", True)
            ' The Version value written here is a fixed "1.0.0". Version detection does not read
            ' it; it relies on InstallPath and on the marker file below.
            Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\VelreDex")
                key.SetValue("InstallPath", TargetDir)
                key.SetValue("Version", "1.0.0")
                key.SetValue("InstallDate", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            End Using

            ' 安装包标记：写"安装包编译日期"（精确到秒），供 GetInstalledVersionInfo 精确比较
            ' DLL文件时间是提取时刻、非源头构建时刻，升级判定必须看包的编译日期
            Try
                ' This repeats GetAppBannerInfo's FileVersion decoding, so the date written here
                ' equals the buildDate the main window compares against. Example: FileVersion
                ' "1.2024.315.930" is written as "2024-03-15 09:30:00".
                Dim selfPath As String = Assembly.GetExecutingAssembly().Location
                Dim selfBuildDate As DateTime = DateTime.MinValue
                Try
                    Dim selfVer As String = ""
                    Try
                        selfVer = FileVersionInfo.GetVersionInfo(selfPath).FileVersion
                    Catch
                    End Try
                    If Not String.IsNullOrEmpty(selfVer) Then
                        Dim parts As String() = selfVer.Split("."c)
                        Dim mj, mn, bd As Integer
                        If parts.Length >= 4 AndAlso Int32.TryParse(parts(1), mj) AndAlso
                           Int32.TryParse(parts(2), mn) AndAlso Int32.TryParse(parts(3), bd) AndAlso
                           mj >= 2000 AndAlso mn >= 101 AndAlso mn <= 1231 AndAlso bd >= 0 AndAlso bd <= 2359 Then
                            selfBuildDate = New DateTime(mj, mn \ 100, mn Mod 100, bd \ 100, bd Mod 100, 0)
                        End If
                    End If
                Catch
                End Try
                If selfBuildDate = DateTime.MinValue Then selfBuildDate = File.GetLastWriteTime(selfPath)

                ' 写入安装包信息.txt（精确到秒，与 buildDate 同体系）
                File.WriteAllText(Path.Combine(TargetDir, "安装包信息.txt"),
                    "安装包编译日期: " & selfBuildDate.ToString("yyyy-MM-dd HH:mm:ss") & vbCrLf &
                    "安装日期: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbCrLf,
                    New System.Text.UTF8Encoding(True))
                Log(" [标记] 已写安装包信息.txt（安装包编译于 " & selfBuildDate.ToString("yyyy-MM-dd HH:mm:ss") & "）", True)
            Catch ex As Exception
                ' A marker write failure is only logged. The install still counts as successful,
                ' and later version checks fall back to the DLL's file time.
                Log(" [标记] 安装包信息.txt 写入失败: " & ex.Message, True)
            End Try

            Log("=== 安装成功 ===", True)

            If Not silent Then
                MessageBox.Show("安装完成！DLL 组件和 Chrome 调试环境已准备就绪。" & vbCrLf & vbCrLf &
                    "使用提示：" & vbCrLf &
                    "- 必须点击桌面""Chrome调试模式""快捷方式打开浏览器；" & vbCrLf &
                    "- 或者运行通关软件时，程序自动打开浏览器！",
                "成功", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        Catch ex As Exception
            Log($"!!! 安装失败: {ex.Message}", True)
            If Not silent Then
                MessageBox.Show($"安装失败: {ex.Message}", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' DoInstall 内调用：wps2019vba 已存在则跳过；未检测到 WPS 则跳过；
    ''' 有 WPS 但缺少 VBA 插件则调用外部安装器补装
    ''' </summary>
    Private Sub EnsureWpsVbaIfNeeded(ByVal silent As Boolean)
        ' State codes: 1 means the add-in is present, 0 means the host application is not
        ' installed, 2 means it is installed without the add-in. Any other value is logged as
        ' unknown and skipped.
        Select Case XxMaintain.DetectWpsVbaState()
            Case 1 ' 已装
                Log(" [WPS宏] VBA插件已安装，跳过", True)
            Case 0 ' 不在机器上，不装
                Log(" [WPS宏] 未检测到 WPS，跳过宏插件安装（装好 WPS 后重新点【开始安装】即可补装）", True)
            Case 2 ' 在但缺少 VBA
                Log(" [WPS宏] 检测到已安装 WPS 但缺少 VBA 插件，自动补装...", True)
                Try
                    Dim obsList As List(Of ObsItem) = Nothing
                    Try
                        ' The server list from serverListTask is reused only if that task already
                        ' completed successfully. A faulted, pending or empty result triggers a
                        ' fresh GetObsBucketList call.
                        If serverListTask IsNot Nothing AndAlso serverListTask.Status = TaskStatus.RanToCompletion Then
                            obsList = serverListTask.Result
                        End If
                    Catch
                    End Try
                    If obsList Is Nothing OrElse obsList.Count = 0 Then
                        obsList = GetObsBucketList()
                    End If
                    ' A True result only means the external installer was started; the user still
                    ' finishes it in its own wizard.
                    If XxMaintain.InstallWpsVba(obsList) Then
                        Log(" [WPS宏] wps2019vba 安装程序已启动，请在弹出的向导中完成安装", True)
                        If Not silent Then
                            MessageBox.Show("检测到 WPS 缺少 VBA 宏插件，已启动补装。" & vbCrLf &
                                "请在安装向导中完成后，重新打开工作簿并启用宏。", "WPS宏插件",
                                MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    Else
                        Log(" [WPS宏] ✘ 补装失败（下载失败或服务器无安装包），可到【环境配置】页单独执行【安装wps宏插件】", True)
                    End If
                Catch ex As Exception
                    Log(" [WPS宏] 补装异常: " & ex.Message, True)
                End Try
            Case Else
                Log(" [WPS宏] 检测状态未知，跳过", True)
        End Select
    End Sub

    Private Sub ExtractEmbeddedResources()
        If Not Directory.Exists(TargetDir) Then
            Directory.CreateDirectory(TargetDir)
            Log($" 已创建目录: {TargetDir}", True)
        End If

        Dim asm As Assembly = Assembly.GetExecutingAssembly()
        Dim dllExts = {".dll", ".ocx", ".xml"}
        ' Only resource names ending in .dll, .ocx or .xml, compared case-insensitively, are
        ' extracted. Other embedded resources are ignored.
        Dim resourceNames = asm.GetManifestResourceNames().Where(Function(r) dllExts.Any(Function(ext) r.EndsWith(ext, StringComparison.OrdinalIgnoreCase))).ToList()
        Log($" 发现 {resourceNames.Count} 个嵌入的 DLL 资源", True)

        For Each resName In resourceNames
            Dim fileName As String = resName
            ' Names carrying the "quabeNor." prefix are stripped of it. Any other matching
            ' name is written under its full resource name.
            If resName.StartsWith("quabeNor.") Then fileName = resName.Substring("quabeNor.".Length)
            Dim outPath As String = Path.Combine(TargetDir, fileName)

            Using stream As Stream = asm.GetManifestResourceStream(resName)
                If stream Is Nothing Then
                    Log($" 警告: 无法读取资源 {resName}，跳过", True)
                    Continue For
                End If

                ' The buffer is sized from the stream length. A zero-length resource gives an
                ' empty array and an empty file. Existing files of the same name are overwritten.
                Dim data(CInt(stream.Length - 1)) As Byte
                stream.Read(data, 0, CInt(stream.Length))
                File.WriteAllBytes(outPath, data)
                Log($" 已释放 {fileName} ({data.Length:N0} bytes)", True)
            End Using
        Next

        ' Newtonsoft.Json：复制到 TargetDir（COM 注册依赖它）+ 程序根目录（exe 主动加载它）
        Dim jsonPath = Path.Combine(TargetDir, "Newtonsoft.Json.dll")
        ' The copy overwrites any existing copy in the startup folder, and it happens only when
        ' the extraction above actually produced the file.
        Dim jsonPathApp = Path.Combine(Application.StartupPath, "Newtonsoft.Json.dll")
        If File.Exists(jsonPath) Then
            Try
                File.Copy(jsonPath, jsonPathApp, True)
                Log(" 已复制 Newtonsoft.Json.dll 至程序目录", True)
            Catch ex As Exception
                Log($" 警告: 复制 Newtonsoft.Json.dll 失败: {ex.Message}", True)
            End Try
        End If
    End Sub

End Class
