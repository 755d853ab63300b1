' Startup and helper logic for the main form. The Load handler installs an assembly resolver and
' brings the VelreDex.dll in TargetDir in line with the copy embedded in the exe, re-registering
' it with RegAsm when they differ. It then resumes an install or uninstall after an elevated
' relaunch, builds the maintenance UI and starts background preloads. Log is the single output
' channel; LogGroupBegin and LogGroupEnd bracket each feature's output, and callers pair them in
' Try/Finally. Chrome setup, the WPS plugin download and the server list preload run work off the
' UI thread and report back through Log or a UI-thread continuation. The remaining functions probe
' the registry, desktop shortcuts and PE headers to report Chrome health and Excel or WPS bitness,
' returning empty or False instead of throwing.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports ObsClient

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form


    ' ═══ 服务器维护清单异步预取（仅 .NET 版本满足时启动）═══


    ' 配置Chrome按钮点击
    Private Sub btnConfigChrome_Click(sender As Object, e As EventArgs)
        ' The group header and footer bracket everything the launcher logs, and the Finally below
        ' prints the footer even after an early Return or an exception, so the group always
        ' closes.
        LogGroupBegin("配置 Chrome")
        Try
            Dim launcher As New VelreDex.ChromePreferences.ChromeLauncher()
            ' Log marshals to the UI thread when it is called from another thread, so this
            ' delegate works on whatever thread the launcher invokes it.
            launcher.LogAction = Sub(msg) Log(msg, True)
            If Not launcher.IsChromeInstalled() Then
                MessageBox.Show("未检测到 Chrome 浏览器...", "未安装Chrome", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' Only the existence of the D:\ root decides the download folder; a machine with only
            ' a C: drive gets C:\Chrome下载.
            Dim dlPath As String = "D:\Chrome下载"
            If Not System.IO.Directory.Exists("D:\") Then dlPath = "C:\Chrome下载"
            Dim success As Boolean = launcher.InitializeFull(dlPath)
            If success Then
                MessageBox.Show("Chrome 配置完成！" & vbCrLf & vbCrLf &
                    "已设置：" & vbCrLf &
                    "- 下载路径: " & dlPath & vbCrLf &
                    "- PDF: 直接下载（不在浏览器打开）" & vbCrLf &
                    "- 允许弹窗 / 显示书签栏" & vbCrLf &
                    "- 调试快捷方式已创建" & vbCrLf & vbCrLf &
                    "请右键桌面快捷方式→固定到任务栏", "配置完成", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                ' This runs when the full initialization reports failure: only the desktop debug
                ' shortcut is created, with the same arguments as the fallback in
                ' ConfigureChromeCore, and an empty returned path counts as failure.
                Dim shortcutPath As String = launcher.CreateDebugShortcut("", "C:\Temp\chrome_debug", 9222, "*")
                If Not String.IsNullOrEmpty(shortcutPath) Then
                    MessageBox.Show($"批量初始化失败，已创建桌面快捷方式: {shortcutPath}" & vbCrLf & "请右键固定到任务栏", "部分完成")
                Else
                    MessageBox.Show("Chrome 配置失败", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        Catch ex As Exception
            ' Any exception from the launcher is shown to the user here rather than logged.
            MessageBox.Show($"配置失败: {ex.Message}", "错误")
        Finally
            LogGroupEnd("配置 Chrome")
        End Try
    End Sub


    ' 一键安装wps的vba插件
    Private Sub btnWPSPlug_Click(sender As Object, e As EventArgs)
        ' The bracketing is the same as in the Chrome handler. The footer is printed as soon as
        ' the download has been queued, so messages from the background download appear after the
        ' group has closed.
        LogGroupBegin("WPS 宏插件下载安装")
        Try
            DownloadAndInstallWps()
        Catch ex As Exception
            MessageBox.Show($"安装wps的vba插件失败: {ex.Message}", "错误")
        Finally
            LogGroupEnd("WPS 宏插件下载安装")
        End Try
    End Sub

    ' 下载并安装WPS宏插件
    Public Function DownloadAndInstallWps() As Boolean
        Dim PLUGIN_URL As String = "https://downloads.example/wps2019vba.exe"

        ' 动态选择下载路径
        Dim base As String = "C:\"
        Try
            ' D: is used only when the drive is ready and reports free space; a missing, unready
            ' or full D: keeps C:, and so does any exception from the probe.
            Dim d As New DriveInfo("D:\")
            If d.IsReady AndAlso d.AvailableFreeSpace > 0 Then base = "D:\"
        Catch ex As Exception
            base = "C:\"
        End Try
        ' With a ready D: this gives D:\Chrome下载\wps2019vba.exe, the same folder name the Chrome
        ' setup uses for downloads.
        Dim PLUGIN_SAVE_PATH As String = System.IO.Path.Combine(base, "Chrome下载", "wps2019vba.exe")


        Try
            ' 确保目标目录存在
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(PLUGIN_SAVE_PATH))

            ' 用Task代替BackgroundWorker处理异步操作
            Task.Run(Sub()
                         ' written marks that the FileStream has been opened, which truncates any
                         ' earlier file. The Catch deletes the file only in that case, so a
                         ' failure before opening leaves an existing file untouched.
                         Dim written As Boolean = False
                         Try
                             ' 直接在子线程中执行（Task.Run自动使用线程池）

                             Using response As DownloadResponse = ObsClient.DownloadStream(PLUGIN_URL)
                                 ' A null response or body ends the task quietly, with nothing
                                 ' written or logged.
                                 If response Is Nothing OrElse response.Content Is Nothing Then Return

                                 ' Result blocks this pool thread until the stream is available;
                                 ' because the task runs off the UI thread, the blocking does not
                                 ' freeze the form.
                                 Using stream = response.Content.ReadAsStreamAsync().Result
                                     Using fs As New System.IO.FileStream(
                                         PLUGIN_SAVE_PATH,
                                         System.IO.FileMode.Create,
                                         System.IO.FileAccess.Write)
                                         written = True

                                         ' The copy works in chunks of at most 8192 bytes: each
                                         ' ReadAsync is waited on through Result and its byte
                                         ' count written, until a read returns 0 at end of stream.
                                         ' If every read fills the buffer, 20,000 bytes take three
                                         ' writes: 8192, 8192 and 3616.
                                         Dim buffer(8191) As Byte
                                         Dim bytesRead As Integer
                                         Dim t As Task(Of Integer) = stream.ReadAsync(buffer, 0, buffer.Length)
                                         bytesRead = t.Result

                                         While bytesRead > 0
                                             fs.Write(buffer, 0, bytesRead)
                                             t = stream.ReadAsync(buffer, 0, buffer.Length)
                                             bytesRead = t.Result
                                         End While
                                     End Using
                                 End Using


                             End Using


                         Catch ex As Exception
                             ' This call comes from the pool thread, so Log takes its Invoke
                             ' branch.
                             Log("[WPS] 插件下载失败: " & ex.Message)
                             Try
                                 ' Cleanup errors are swallowed, so the logged download error is
                                 ' the only report.
                                 If written Then System.IO.File.Delete(PLUGIN_SAVE_PATH)
                             Catch
                             End Try
                         End Try
                     End Sub)


            ' True only means the background download was queued. Failures inside the task are
            ' only logged and never reach this return.
            Return True

        Catch ex As Exception
            ' Reached only when creating the target folder or queuing the task throws; errors
            ' during the download never come here.
            Return False
        End Try
    End Function



    ''' <summary>
    ''' AssemblyResolve handler, registered in FormMain_Load ahead of EnsureMatchingDll and the
    ''' maintenance UI. The runtime consults it only after normal probing fails, and returning
    ''' Nothing lets the runtime raise its usual load failure.
    ''' </summary>
    Private Function ResolveDependency(sender As Object, e As ResolveEventArgs) As Assembly
        ' 特例：DllNet是拼接DLL，内含的 Newtonsoft.Json 系嵌入前缀程序集名
        ' "VelreDex.VelreDex.Newtonsoft.Json, Version=..." 永远解析不到。
        ' 先回到独立的 Newtonsoft.Json.dll（TargetDir 下平铺，绕开懒加载/不同系统路径差异）
        If e.Name.StartsWith("Newtonsoft.Json", StringComparison.OrdinalIgnoreCase) Then
            ' Any request whose name starts with Newtonsoft.Json, whatever its version, is
            ' answered with the single flat copy in TargetDir; if that load throws, control falls
            ' through to the generic lookup below.
            Dim jpath As String = Path.Combine(TargetDir, "Newtonsoft.Json.dll")
            If File.Exists(jpath) Then
                Try : Return Assembly.LoadFrom(jpath) : Catch : End Try
            End If
        End If
        ' 一般兜底：取简名，在 TargetDir 平铺找 dllname.dll
        Dim dllName = New AssemblyName(e.Name).Name
        Dim p = Path.Combine(TargetDir, dllName & ".dll")
        If File.Exists(p) Then
            Try : Return Assembly.LoadFrom(p) : Catch : End Try
        End If
        Return Nothing
    End Function

    ' ═══ 启动自检：保证 TargetDir 的 DLL 与本 exe 内嵌资源一致 ═══
    ' 背景：DLL 实现（尤其 SolidWorks.vb）会不断更新，但组件逻辑已脱离 DLL
    '       （_Register / InstallSwCom 等都落在 exe 的 ComponentInstall.vb），
    '       所以 DLL 旧≠组件旧。风险窗口：exe 已升级但对应同一个改动的新 DLL
    '       没下发/没生效时，组件逻辑按新约定写盘、调旧 DLL（缺新方法）→ 段错误。
    '       旧机升级 exe ≠ 更新 DLL，必须在 exe 侧兜底保证一致。
    ' 做法：内嵌 VelreDex.dll 与 exe 同构建同 version，字节比对最稳定
    '       （内容寻址，不依赖缓存/日期）；不一致就覆盖 + RegAsm 重注册。
    '       旧 DLL 被占（RegAsm 未退干净）则改名 .old-*，覆盖不受影响。
    Private Sub EnsureMatchingDll()
        ' The outer Try keeps startup going: any failure in the check, overwrite, RegAsm or
        ' cleanup is logged at the end and the form goes on loading.
        Try
            ' 组件目录缺失/为空（主目录被误删/首次运行）→ 把全部嵌入资源（主体+附属）先释放下来
            ' 这样下面的"比对-覆盖-RegAsm 重注册"自然会跑到（主体DLL不存在必然不一致）
            If Not File.Exists(Path.Combine(TargetDir, "VelreDex.dll")) Then
                Log("[DLL] 组件目录缺失或为空，先释放全部嵌入资源…")
                ExtractEmbeddedResources()
            End If
            Dim dllPath As String = Path.Combine(TargetDir, "VelreDex.dll")
            Dim asm As Assembly = Assembly.GetExecutingAssembly()
            ' The resource name is the exe's root namespace plus the file name. Without it nothing
            ' is compared, written, registered or cleaned up.
            Using s As Stream = asm.GetManifestResourceStream("quabeNor.VelreDex.dll")
                If s Is Nothing Then Return  ' 缺资源则不动
                ' The upper bound Length - 1 gives an array of exactly Length bytes, and the whole
                ' resource is read with a single Read call.
                Dim emb(CInt(s.Length - 1)) As Byte
                s.Read(emb, 0, emb.Length)

                ' 字节比对
                If File.Exists(dllPath) Then
                    ' The comparison uses content only: the lengths must match, then the first
                    ' differing byte ends the loop; timestamps and version numbers are never
                    ' consulted.
                    Dim cur As Byte() = File.ReadAllBytes(dllPath)
                    If cur.Length = emb.Length Then
                        Dim same As Boolean = True
                        For i As Integer = 0 To emb.Length - 1
                            If cur(i) <> emb(i) Then
                                same = False
                                Exit For
                            End If
                        Next
                        ' An identical DLL returns here, so the xml copy, RegAsm and the .old-*
                        ' cleanup run only after an update.
                        If same Then Return  ' 字节一致，无事
                    End If
                End If

                ' 不一致 → 覆盖（旧文件占用则先改名）
                If File.Exists(dllPath) Then
                    Try
                        ' Deleting first lets the new bytes take the original name; when the file
                        ' is locked, the rename below frees that name instead.
                        File.Delete(dllPath)
                    Catch
                        ' At 14:30:05 this gives VelreDex.dll.old-143005. If that name already
                        ' exists, Move throws, the outer Catch logs it, and the embedded DLL is
                        ' not written this run.
                        Dim moved As String = dllPath & ".old-" & DateTime.Now.ToString("HHmmss")
                        File.Move(dllPath, moved)
                        Log("[DLL] 旧DLL被占用，已改名留档: " & Path.GetFileName(moved))
                    End Try
                End If
                ' Reached only after the old file has been deleted or renamed; if the rename also
                ' failed, control has already left for the outer Catch.
                File.WriteAllBytes(dllPath, emb)
                Log("[DLL] 检测到 TargetDir 的 VelreDex 与本程序版本不匹配，已自动更新")

                ' 同步 xml 文档
                Using sx As Stream = asm.GetManifestResourceStream("quabeNor.VelreDex.xml")
                    ' The xml file is refreshed only on the update path and only when the exe
                    ' carries it; otherwise any existing VelreDex.xml is left as is.
                    If sx IsNot Nothing Then
                        Dim emXml(CInt(sx.Length - 1)) As Byte
                        sx.Read(emXml, 0, emXml.Length)
                        File.WriteAllBytes(Path.Combine(TargetDir, "VelreDex.xml"), emXml)
                    End If
                End Using

                ' RegAsm 重注册
                Dim regAsmPath As String = Path.Combine(RuntimeEnvironment.GetRuntimeDirectory(), "RegAsm.exe")
                ' RegAsm comes from the directory of the runtime running this process, so its
                ' bitness follows the process. If it is absent, the new DLL is written but not
                ' re-registered, and nothing is logged about it.
                If File.Exists(regAsmPath) Then
                    ' /codebase records the DLL's file path in the registration, and /tlb writes a
                    ' type library into TargetDir; output is redirected and no window is shown.
                    Dim psi As New ProcessStartInfo With {
                        .FileName = regAsmPath,
                        .Arguments = $"/codebase ""{dllPath}"" /tlb:""{Path.Combine(TargetDir, "VelreDex.tlb")}""",
                        .CreateNoWindow = True,
                        .UseShellExecute = False,
                        .RedirectStandardOutput = True
                    }
                    Using p As Process = Process.Start(psi)
                        ' Standard output is drained before WaitForExit so that RegAsm cannot
                        ' block on a full pipe buffer; the exit code is logged but not checked.
                        p.StandardOutput.ReadToEnd()
                        p.WaitForExit()
                        Log("[DLL] RegAsm 重注册完成（退出码 " & p.ExitCode & "）")
                    End Using
                End If

                ' 清理历史遗留的 .old-*
                Try
                    ' The pattern also catches a file renamed moments ago. While that file is
                    ' still locked its delete fails and is ignored, so it is removed on a later
                    ' update run.
                    For Each f In Directory.GetFiles(TargetDir, "*.old-*")
                        Try : File.Delete(f) : Catch : End Try
                    Next
                Catch : End Try
            End Using
        Catch ex As Exception
            ' The method returns nothing, so a failed check shows up only in the log.
            Log("[DLL] 启动自检失败（不影响本次运行，异常时走兜底提示）: " & ex.Message)
        End Try
    End Sub

    ' ═══ 管理员权限提示 + 自动提权（仅用于真正需要管理员的操作：组件注册/释放等）═══
    ' Excel业务“启动/激活/配置插件”不需要管理员（否则重开=ROT隔离）；
    ' “以管理员安装组件/重新安装组件/SW安装”才需要。普通权限下点这些才提示。
    Private Function IsRunAsAdmin() As Boolean
        ' Tests the current process token for the Administrators role; under UAC, a non-elevated
        ' process of an admin user gets False.
        Return New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    ' 弹确认框；同意则以管理员身份重开并传入 actionArg（--install-elevated / --uninstall-elevated），
    ' 当前进程退出；拒绝/用户点否则返回 False（调用方跳过后续安装）。
    Private Function RestartElevated(actionArg As String) As Boolean
        ' When the process is already elevated, this returns True without a dialog, and the caller
        ' carries on in this process.
        If IsRunAsAdmin() Then Return True
        Dim r = MessageBox.Show("此操作需要管理员权限（组件注册/系统目录写入）。" & vbCrLf &
            "点击【是】将重新以管理员身份启动程序并自动继续，" & vbCrLf &
            "当前窗口会先关闭（Excel 业务功能不受影响，普通权限即可）。",
            "需要管理员权限", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        ' Any answer other than Yes returns False, and nothing is restarted.
        If r <> DialogResult.Yes Then Return False
        Try
            Dim psi As New ProcessStartInfo() With {
                .FileName = Application.ExecutablePath,
                .Arguments = actionArg,
                .UseShellExecute = True,
                .Verb = "runas"}
            ' The runas verb requests elevation through UAC; a declined prompt makes Start throw,
            ' and the Catch below returns False.
            System.Diagnostics.Process.Start(psi)
            ' 标记不是用户主动退出，免得 FormClosing 误弹"确认退出/停止清理"
            _elevHandoff = True
            ' _elevHandoff is set before Application.Exit so that FormClosing can see it; True is
            ' returned after Exit has begun closing the forms, and the new elevated instance
            ' continues with actionArg.
            Application.Exit()
            Return True
        Catch ex As Exception
            Log("[提权] 启动失败或用户取消 UAC：" & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Off the UI thread it marshals with a blocking Invoke, so the caller waits until the line has
    ''' been appended. On the UI thread it appends directly and forces a repaint. isTime adds a
    ''' prefix such as [09:05:07].
    ''' </summary>
    Private Sub Log(msg As String, Optional isTime As Boolean = True)
        If Me.InvokeRequired Then
            Try
                Me.Invoke(New Action(Sub()
                                         If isTime Then
                                             txtLog.AppendText($"[{DateTime.Now:HH:mm:ss}] {msg}{Environment.NewLine}")
                                         Else
                                             txtLog.AppendText($"{msg}{Environment.NewLine}")
                                         End If
                                         ' Moving the caret to the end and scrolling to it keeps
                                         ' the newest line visible.
                                         txtLog.SelectionStart = txtLog.Text.Length
                                         txtLog.ScrollToCaret()
                                     End Sub))
            Catch
                ' 窗口已关闭
            End Try
        Else
            If isTime Then
                txtLog.AppendText($"[{DateTime.Now:HH:mm:ss}] {msg}{Environment.NewLine}")
            Else
                txtLog.AppendText($"{msg}{Environment.NewLine}")
            End If
            txtLog.SelectionStart = txtLog.Text.Length
            txtLog.ScrollToCaret()
            ' The log box is repainted here without processing pending input, so other handlers
            ' do not run during a UI-thread Log call.
            txtLog.Refresh()
        End If
    End Sub

    ' 分组输出：每项功能打印时用 ┌ 标题 … ↓内容 … └ 结束 包起来，视觉上自成一组
    '（末尾多一个空行作为间隔，下一组的 ┌ 起始即分隔，组连贯、组之间清晰）
    Private Sub LogGroupBegin(title As String)
        ' This group's leading blank line follows the previous group's trailing one, so two blank
        ' lines separate consecutive groups.
        Log("", False)                                              ' 与上一组留一空行
        Log("┌────────── " & title & " ──────────", False)
    End Sub
    ''' <summary>
    ''' Callers pass the same title they gave LogGroupBegin; nothing here pairs the two calls, so
    ''' the callers' Try/Finally keeps them matched.
    ''' </summary>
    Private Sub LogGroupEnd(title As String)
        Log("└────────── " & title & " · 结束 ──────────", False)
        Log("", False)                                              ' 空行间隔，分隔下一组
    End Sub

    ''' <summary>
    ''' Startup order matters. The resolver is registered before EnsureMatchingDll and the
    ''' maintenance UI, and the DLL check runs before anything uses VelreDex types. Work that needs
    ''' a visible window is deferred to Shown handlers, which run in the order they were added:
    ''' saved bounds, elevated install or uninstall, and the .NET prompt.
    ''' </summary>
    Private Sub FormMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' 启用双缓冲（解决拖动闪白卡顿）
        Me.DoubleBuffered = True
        ' 界面就绪后再恢复窗口位置
        AddHandler Me.Shown, AddressOf ApplySavedWindowBounds
        Log("[启动] 权限=...")
        ' 注册 DLL 依赖管理（初始化）
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveDependency
        ' 启动自检：保证 TargetDir 的 DLL 与 exe 同构建（旧机升级兜底，不靠装过的组件）
        EnsureMatchingDll()
        ' 权限说明
        Log("[启动] 权限=" & If(New WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator), "管理员（⚠ROT隔离，Excel附着会失败）", "普通权限"))

        ' ========== 处理提权传入的启动指令：以管理员身份重开时自动继续安装/卸载 ==========
        ' 经 runas 重开时追加 --install-elevated / --uninstall-elevated，
        ' 自动复用原来的安装/卸载流程，不必让用户再点按钮。
        Dim cmdArgs = Environment.GetCommandLineArgs()
        ' Only the first argument is checked, and it must match exactly; GetCommandLineArgs puts
        ' the exe path at index 0.
        If cmdArgs.Length > 1 AndAlso cmdArgs(1) = "--install-elevated" Then
            ' Added after ApplySavedWindowBounds, so the window is placed before the install
            ' continues.
            AddHandler Me.Shown, AddressOf InstallAfterElevated
        ElseIf cmdArgs.Length > 1 AndAlso cmdArgs(1) = "--uninstall-elevated" Then
            AddHandler Me.Shown, AddressOf UninstallAfterElevated
        End If

        ' ========== 维护日志统一走主 Log ==========
        XxMaintain.XxLog = Sub(s As String) Log(s)

        ' ========== 挂载「环境配置维护」视图 ==========
        InitMaintenanceUI()

        ' ========== 启用Chrome ==========
        _chromeConfigAction = New Action(Of Boolean)(AddressOf ConfigureChromeCore)
        ' When NetGate.DotNetLow is set, the prompt waits for Shown and the server list is not
        ' preloaded; otherwise the preload starts now, alongside the rest of Load.
        If NetGate.DotNetLow Then
            AddHandler Me.Shown, Sub(_ss, _se) NetGate.ShowDotNetLowPrompt()
        Else
            ' ═══ 页面加载时就静默后台拉取服务器下载清单（不阻塞）═══
            StartServerListPreload()
        End If

        ' ========== .NET 4.8 手动下载地址（低网/手动兜底）==========
        LogGroupBegin(".NET Framework 4.8 下载地址")
        ' Printed on every start, whatever the installed .NET version.
        Log("电脑提示 .NET Framework 版本过低时：下载离线包（约 110MB）安装并重启即可")
        Log("下载（示例服务器）：https://downloads.example:443/NDP48-x86-x64-AllOS-ENU.exe", False)

        LogGroupEnd(".NET Framework 4.8 下载地址")
    End Sub

    ' 页面加载时静默后台预拉服务器下载清单（异步，不阻塞）
    Private Sub StartServerListPreload()
        ' Runs on the thread pool. An exception becomes a log line and Nothing, so the task itself
        ' completes normally and the continuation can read Result.
        serverListTask = Task.Run(Function()
                                      Try
                                          Return GetObsBucketList()
                                      Catch ex As Exception
                                          Dim msg = "[清单] ✘ 获取失败：" & ex.Message
                                          ' Walks the InnerException chain: an outer A wrapping B
                                          ' wrapping C yields "…获取失败：A → B → C".
                                          Dim e2 As Exception = ex
                                          While e2.InnerException IsNot Nothing
                                              msg &= " → " & e2.InnerException.Message
                                              e2 = e2.InnerException
                                          End While
                                          SafeInvoke(Sub() Log(msg))
                                          Return Nothing
                                      End Try
                                  End Function)
        ' Captured on the calling thread, which is the UI thread when Load calls this, so the
        ' continuation below runs on the UI thread and can touch controls.
        Dim syncMain As TaskScheduler = TaskScheduler.FromCurrentSynchronizationContext()
        serverListTask.ContinueWith(Sub(t As Task(Of List(Of ObsItem)))
                                        ' 避免已被用户提前"点击拉取"替换的旧 Task 覆盖新结果
                                        If serverListTask IsNot t Then Return
                                        ' Nothing means the fetch failed and was already logged;
                                        ' any list, even an empty one, goes to ApplyServerList.
                                        If t.Result IsNot Nothing Then
                                            ApplyServerList(t.Result)
                                        Else
                                            ' 失败已记入日志，标题恢复原样
                                            If lblMaint2 IsNot Nothing Then lblMaint2.Text = "下载项目（服务器清单）"
                                        End If
                                    End Sub, syncMain)
    End Sub

    ''' <summary>
    ''' Scans the current user's and all users' desktops for a .lnk whose arguments contain
    ''' remote-debugging-port, case-insensitively, and whose target ends in chrome.exe and exists;
    ''' the first match returns True. Only the switch name is matched, not a port number.
    ''' </summary>
    Private Function IsChromeDebugShortcutValid() As Boolean
        Try
            Dim desktopPaths() As String = {
                Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory),
                Environment.GetFolderPath(Environment.SpecialFolder.CommonDesktopDirectory)}
            For Each dp In desktopPaths
                If Not IO.Directory.Exists(dp) Then Continue For
                For Each lnk As String In IO.Directory.GetFiles(dp, "*.lnk")
                    Try
                        ' For each shortcut, a shell COM object is created from this CLSID and
                        ' used through the IWshRuntimeLibrary interop to read the target and
                        ' arguments; a shortcut that cannot be read is skipped.
                        Dim shellType = Marshal.GetTypeFromCLSID(New Guid("72C24DD5-D70A-438B-8A42-98424B88AFB8"))
                        Dim shell As IWshRuntimeLibrary.WshShell = Activator.CreateInstance(shellType)
                        Dim sc As IWshRuntimeLibrary.IWshShortcut = shell.CreateShortcut(lnk)
                        Dim tgt As String = sc.TargetPath
                        Dim args As String = sc.Arguments
                        If Not String.IsNullOrEmpty(args) AndAlso args.ToLower().Contains("remote-debugging-port") AndAlso
                           Not String.IsNullOrEmpty(tgt) AndAlso tgt.ToLower().EndsWith("chrome.exe") AndAlso
                           IO.File.Exists(tgt) Then
                            Return True
                        End If
                    Catch
                    End Try
                Next
            Next
            ' False also covers missing desktops, no shortcuts and a failure to list a folder.
            Return False
        Catch
            Return False
        End Try
    End Function

    ' 浏览器本体健康：App Paths 的 chrome.exe 解析到的主exe路径是否真存在（区分"浏览器被卸"与"仅快捷方式丢失"）
    Private Function IsChromeExeOnDisk() As Boolean
        Try
            ' Reads the default value of the App Paths key through Registry.LocalMachine; a
            ' missing key or an empty value counts as not on disk.
            Using k = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\chrome.exe")
                If k Is Nothing Then Return False
                Dim p = TryCast(k.GetValue(Nothing), String)
                If String.IsNullOrEmpty(p) Then Return False
                ' Surrounding spaces and quotes are trimmed first, so a quoted path such as
                ' "C:\x\chrome.exe" is checked as C:\x\chrome.exe.
                Return IO.File.Exists(p.Trim().Trim(""""c))
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Silent mode logs where the manual path shows dialogs. Every path, including the exception,
    ''' sets _lastChromeState to a summary. The executable and shortcut checks only shape the log
    ''' text and that summary; InitializeFull runs whatever they return.
    ''' </summary>
    Private Sub ConfigureChromeCore(Optional silent As Boolean = False)
        Try
            Dim launcher As New VelreDex.ChromePreferences.ChromeLauncher()
            launcher.LogAction = Sub(msg) Log(msg)
            If Not launcher.IsChromeInstalled() Then
                _lastChromeState = "未检测到Chrome，已跳过"
                If silent Then Log(" [Chrome] 未检测到 Chrome 浏览器，跳过配置") Else MessageBox.Show("未检测到 Chrome 浏览器...", "未安装Chrome", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If

            Dim exeOk = IsChromeExeOnDisk()
            Dim shortcutOk = IsChromeDebugShortcutValid()
            If Not exeOk Then Log(" [Chrome] ⚠ chrome.exe 在 App Paths 中不可达（浏览器可能刚卸载或损坏）")
            If shortcutOk Then
                Log(" [Chrome] ✔ 桌面调试快捷方式有效（目标chrome.exe存在、含9222调试参数）")
            Else
                Log(" [Chrome] ✘ 桌面调试快捷方式缺失或失效，本次配置将重建" & If(exeOk, "（浏览器本体正常，多为快捷方式被删/浏览器重装）", ""))
            End If

            ' 定位下载目录
            Dim dlPath As String = "D:\Chrome下载"
            ' The D:/C: choice is the same as in btnConfigChrome_Click: only the existence of the
            ' D:\ root decides.
            If Not System.IO.Directory.Exists("D:\") Then dlPath = "C:\Chrome下载"

            Dim success As Boolean = launcher.InitializeFull(dlPath)
            If success Then
                _lastChromeState = "配置完成（下载路径: " & dlPath & If(shortcutOk, "，快捷方式保持有效", "，快捷方式已重建") & "）"
                Log($" [Chrome] 配置完成（下载路径: {dlPath}，PDF直接下载，允许弹窗，书签栏，9222快捷方式）")
                If Not silent Then
                    ' 已在 BusinessRunner 里提示过"请将其固定到任务栏"时本次静默，不再弹窗打断；手动配置仍弹窗告知。
                    If Not BusinessRunner.ChromeTipSilentOnce Then MessageBox.Show("Chrome 配置完成！请右键桌面快捷方式→固定到任务栏", "配置完成", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' ChromeTipSilentOnce suppresses at most one success dialog and is reset after
                    ' any non-silent success; silent runs leave it unchanged.
                    BusinessRunner.ChromeTipSilentOnce = False
                End If
            Else
                ' 批量初始化失败，降级为仅创建快捷方式
                Dim shortcutPath = launcher.CreateDebugShortcut("", "C:\Temp\chrome_debug", 9222, "*")
                ' An empty shortcut path from the fallback counts as total failure.
                If Not String.IsNullOrEmpty(shortcutPath) Then
                    ' 回退只给了快捷方式
                    _lastChromeState = "批量初始化失败，已回退仅创建快捷方式: " & shortcutPath
                    Log($" [Chrome] 批量初始化失败，已创建快捷方式: {shortcutPath}")
                Else
                    _lastChromeState = "配置失败（批量与快捷方式均未成功）"
                    Log(" [Chrome] 警告: 配置失败")
                End If
            End If
        Catch ex As Exception
            _lastChromeState = "配置异常: " & ex.Message
            Log($" [Chrome] 配置异常: {ex.Message}")
        End Try
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' components is disposed only when disposing is True, and the base Dispose runs in Finally
        ' even if that throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FormMain))
        Me.SuspendLayout()
        '
        'FormMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(11.0!, 21.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "FormMain"
        Me.Text = "Form1"
        Me.ResumeLayout(False)
    End Sub

    ' 初始化「环境配置维护」视图及相关后台任务
    Public Sub InitMaintenanceUI()
        ' TLS 1.2 is enabled before the views are built and before Load starts the server list
        ' preload.
        ObsClient.EnableTls12()
        CaptureMainPanels()
        BuildNavTabs()
        BuildMaintenanceView()
        BuildBusinessView()
        ' From here on, unhandled UI-thread exceptions go to OnAppThreadException, and
        ' BusinessRunner's logging is routed to LogUi.
        AddHandler Application.ThreadException, AddressOf OnAppThreadException
        BusinessRunner.SwLogAction = AddressOf LogUi
        ' View 0 is shown only after all the views have been built.
        ShowView(0)
        Log("[维护] 环境配置维护已就绪，OS=" & XxMaintain.GetOsName())
        CheckOfficeBitness()

        ' If reading the arguments fails, cmdLine stays empty and the preheat decision falls
        ' through to the other branches.
        Dim cmdLine As String = ""
        Try
            cmdLine = String.Join(" ", Environment.GetCommandLineArgs())
        Catch
        End Try
        ' Unlike the index-1 check in FormMain_Load, Contains finds the flag anywhere on the
        ' command line. Mono is recognised by the presence of the Mono.Runtime type.
        If cmdLine.Contains("--install-elevated") OrElse cmdLine.Contains("--uninstall-elevated") Then
            Log("[SW] 安装/卸载模式：跳过内嵌浏览器预热（安装不需要它，避免与安装赛跑）")
        ElseIf Type.GetType("Mono.Runtime") IsNot Nothing Then
            ' Mono: a browser started from a background thread while the main window comes up can freeze both on the
            ' shared X11 connection; the browser starts on the first click instead.
            Log("[SW] Mono：跳过内嵌浏览器预热，点页签时启动")
        Else
            ' 后台预热内嵌浏览器
            Task.Run(Sub()
                         Try
                             ' The preheat runs on a pool thread and reports only through
                             ' SwLogAction, which is checked for Nothing before each call; a False
                             ' result is logged as not ready, not as an error.
                             If BusinessRunner.SwPreheat() Then
                                 If BusinessRunner.SwLogAction IsNot Nothing Then BusinessRunner.SwLogAction.Invoke("[SW] 预热完成（窗口未显示，点页签唤起）")
                             Else
                                 If BusinessRunner.SwLogAction IsNot Nothing Then BusinessRunner.SwLogAction.Invoke("[SW] 预热未就绪（Runtime缺失/超时/网络），点页签时按原逻辑处理")
                             End If
                         Catch ex As Exception
                             Dim inner As Exception = BusinessRunner.GetInner(ex)
                             ' The exception is unwrapped by BusinessRunner.GetInner and matched
                             ' by its simple type name: a MissingMethodException gets the
                             ' outdated-DLL message, and any other exception reports its own
                             ' message.
                             If inner.GetType().Name = "MissingMethodException" Then
                                 If BusinessRunner.SwLogAction IsNot Nothing Then BusinessRunner.SwLogAction.Invoke("[SW] 预热失败：内嵌浏览器DLL版本过旧（缺少新功能签名），其他功能不受影响。请到【组件更新】页点击【更新组件】更新DLL后再试")
                             ElseIf BusinessRunner.SwLogAction IsNot Nothing Then
                                 BusinessRunner.SwLogAction.Invoke("[SW] 预热异常：" & inner.Message)
                             End If
                         End Try
                     End Sub)
        End If
    End Sub

    ' 读取 HKLM 注册表值（64 位系统使用 Registry64 视图，失败返回 Nothing）
    Private Function ReadReg64HKLM(subKey As String, valueName As String) As String
        Try
            ' The view follows the OS, not the process: on 64-bit Windows, a 32-bit process still
            ' reads the native 64-bit hive instead of the redirected 32-bit one.
            Dim view = If(Environment.Is64BitOperatingSystem, Microsoft.Win32.RegistryView.Registry64, Microsoft.Win32.RegistryView.Registry32)
            Dim baseKey = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, view)
            Using key = baseKey.OpenSubKey(subKey)
                If key Is Nothing Then Return Nothing
                ' A Nothing valueName reads the key's default value. Any value is returned through
                ' ToString, so a DWORD 1 becomes "1"; a missing key, a missing value or any error
                ' gives Nothing.
                Dim v = If(valueName Is Nothing, key.GetValue(Nothing), key.GetValue(valueName))
                Return If(v Is Nothing, Nothing, v.ToString())
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ' 读 EXE 二进制 PE 头：0x8664=x64, 0x14C=x86
    Private Function Is64BitExe(exePath As String) As Boolean
        Try
            Using fs As New IO.FileStream(exePath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite)
                Using br As New IO.BinaryReader(fs)
                    ' Reads the 32-bit PE header offset stored at byte 60, then the 16-bit machine
                    ' field 4 bytes past the start of the PE header.
                    fs.Seek(60, IO.SeekOrigin.Begin)
                    Dim peOffset As Integer = br.ReadInt32()
                    fs.Seek(peOffset + 4, IO.SeekOrigin.Begin)
                    Dim mach As UShort = br.ReadUInt16()
                    ' Only the x64 machine value gives True; any other value, a short file or a
                    ' read error gives False, which BitnessFromExe turns into x86.
                    Return mach = &H8664US
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ' 由 EXE 路径判别位数：含 "Program Files (x86)" 必 x86；否则读 PE 头（与系统位数脱钩）
    Private Function BitnessFromExe(exePath As String) As String
        ' Returns "x86", "x64", or "" when no path is given; the Program Files (x86) test is
        ' case-insensitive and skips reading the file.
        If exePath Is Nothing OrElse exePath = "" Then Return ""
        If exePath.ToLower().Contains("program files (x86)") Then Return "x86"
        Return If(Is64BitExe(exePath), "x64", "x86")
    End Function

    Private Function GetExcelBitness() As String
        ' Click-to-Run installs are decided by their Platform value: only the substring 64 is
        ' checked, so "x64" gives x64 and "x86" gives x86.
        Dim ps As String = ReadReg64HKLM("SOFTWARE\Microsoft\Office\ClickToRun\Configuration", "Platform")
        If Not String.IsNullOrEmpty(ps) Then Return If(ps.ToLower().Contains("64"), "x64", "x86")
        ' Otherwise the default App Paths value for excel.exe is unquoted and the executable
        ' itself decides; with neither registration the result is "".
        Dim val = ReadReg64HKLM("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\excel.exe", Nothing)
        If String.IsNullOrEmpty(val) Then Return ""
        val = val.Trim().Trim(""""c)
        Return BitnessFromExe(val)
    End Function

    Private Function GetWpsBitness() As String
        ' 首选：找到 WPS 主程序，按 EXE 判位数
        Dim exePath As String = FindWpsExePath()
        If Not String.IsNullOrEmpty(exePath) Then
            Log("[位数] WPS 判定依据: " & exePath)
            Return BitnessFromExe(exePath)
        Else
            ' 兜底：当前用户下 WPS 注册表的 Architecture 值
            Try
                Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Kingsoft\Office\6.0\Common")
                    If key IsNot Nothing Then
                        Dim arch = key.GetValue("Architecture")
                        If arch IsNot Nothing Then
                            Dim archText As String = arch.ToString().Trim().ToLower()
                            ' Accepts x64 or 64 and x86 or 32 after trimming and lowercasing; any
                            ' other value, a missing key or an error falls through to "".
                            If archText = "x64" OrElse archText = "64" Then Return "x64"
                            If archText = "x86" OrElse archText = "32" Then Return "x86"
                        End If
                    End If
                End Using
            Catch
            End Try
            Return ""
        End If
    End Function

End Class
