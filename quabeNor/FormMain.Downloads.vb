Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ' ===== 业务页 =====

    ' ===== 测试页：状态显示 =====

    ' ===== 弹窗结果 =====

    ' 旧版(VB6)工作簿目录（部分 .xls 及模板下载到此处）

    ' ===== 后台预加载的 OBS 清单任务 =====

    ' ========== 维护页：下载管理 ==========

    Private Function FormatMacroCheckResult(dic As VelreDex.DictionaryCOM.DictionaryCOM) As String
        ' Builds the text for a macro-check result dictionary. Each key is read inside its own
        ' Try, so a missing key or a failed read leaves that value empty instead of aborting the
        ' report.
        Dim sb As New StringBuilder()
        Dim errFlag As String = ""
        Dim summary As String = ""
        Try
            errFlag = CStr(dic("err"))
        Catch ex As Exception
        End Try
        Try
            summary = CStr(dic("summary"))
        Catch ex As Exception
        End Try
        ' An err value of exactly "1" returns only the summary line. Any other value, including
        ' empty, adds the detail block.
        If errFlag = "1" Then
            sb.AppendLine(summary)
            Return sb.ToString()
        Else
            sb.Append(summary)
            ' This ensures the summary ends in exactly one line break before the blank line. A
            ' summary that already ends with CRLF does not get an extra empty line.
            If Not summary.EndsWith(vbCrLf) Then sb.AppendLine()
            sb.AppendLine()
            sb.AppendLine("──── 明细 ────")
            AppendMacroKV(sb, dic, "name", "文件名")
            AppendMacroKV(sb, dic, "path", "完整路径")
            AppendMacroKV(sb, dic, "extOk", "格式支持宏（1是/0否/-1未知）")
            AppendMacroKV(sb, dic, "readOnly", "只读（1是/0否）")
            AppendMacroKV(sb, dic, "hasVb", "含宏工程（1含/0不含/-1未知）")
            AppendMacroKV(sb, dic, "trusted", "VBA工程访问（1信任/0未信任/-1未知）")
            AppendMacroKV(sb, dic, "vbProtected", "工程查看保护（1加密/0未加密/-1未知）")
            AppendMacroKV(sb, dic, "moduleCount", "工程组件数（-1未读取）")
            AppendMacroKV(sb, dic, "secLevel", "宏安全级别（1全启/2按提示/3禁用/-1未知）")
            Return sb.ToString()
        End If
    End Function

    ''' <summary>
    ''' Writes one "label：value" line. A key that is absent or cannot be converted still produces
    ''' its label, with an empty value, so the detail block always has all nine lines.
    ''' </summary>
    Private Sub AppendMacroKV(sb As StringBuilder, dic As VelreDex.DictionaryCOM.DictionaryCOM, key As String, label As String)
        Dim value As String = ""
        Try
            value = CStr(dic(key))
        Catch ex As Exception
        End Try
        sb.AppendLine(label & "：" & value)
    End Sub

    Private Sub InstallWps15374ViaDownload(all As List(Of ObsClient.ObsItem))
        ' When the server list has no item named WPS_Setup_15374, only a log line is written and
        ' nothing is downloaded or started.
        Dim item As ObsClient.ObsItem = FindObsItem(all, "WPS_Setup_15374")
        If item Is Nothing Then
            SafeInvoke(Sub() Log("[WPS15374] ✘ 服务器清单中未找到 WPS_Setup_15374 安装包", True))
        Else
            XxMaintain.KillTargetProcesses(False)
            Dim saveDir As String = ResolveSaveDir(item)
            Dim targetPath As String = CombineInSaveDir(saveDir, item.FileName)
            ' The download target and the existing local file can differ: the target uses the
            ' server file name, while the local lookup matches by base name. A fresh download
            ' therefore switches localPath to the target.
            Dim localPath As String = FindLocalFileByBase(saveDir, item.FileName)
            Dim reason As String = ""
            ' NeedDownloadLocal may delete an invalid local file as a side effect. Its reason text
            ' is logged in both branches.
            If NeedDownloadLocal(localPath, item.FileName, reason) Then
                SafeInvoke(Sub() Log("[WPS15374] " & reason & "，开始下载", True))
                SetMaintStatus("正在下载：" & item.FileName, False)
                If Not ObsClient.DownloadObsFile(item, targetPath, 1) Then Throw New Exception("下载失败：" & item.FileName)
                localPath = targetPath
                ' The downloaded file is checked with the same executable test used for local
                ' files. A failure throws, and the exception propagates out of this Sub, because
                ' the Try below only guards the launch.
                If Not IsValidExe(localPath) Then Throw New Exception("下载的文件校验无效：" & item.FileName)
                SafeInvoke(Sub() Log("[WPS15374] ✔ 下载完成：" & localPath, True))
            Else
                SafeInvoke(Sub() Log("[WPS15374] " & reason, True))
            End If
            Try
                SetMaintStatus("正在启动 WPS 安装程序…", False)
                Dim psi As New ProcessStartInfo() With {.FileName = localPath, .WorkingDirectory = Path.GetDirectoryName(localPath), .UseShellExecute = True}
                Using p As Process = Process.Start(psi)
                LogUi("[WPS15374] 安装程序已启动 PID=" & CStr(p.Id))
                Dim windowShown As Boolean = False
                ' Polls 16 times at 500 ms, which is about 8 seconds. It stops early if the
                ' installer exits and records whether it ever showed a main window. Errors from
                ' Refresh or MainWindowHandle are ignored so polling continues.
                For i As Integer = 1 To 16
                    Thread.Sleep(500)
                    Try
                        p.Refresh()
                        If p.HasExited Then
                            Exit For
                        End If
                        If p.MainWindowHandle <> IntPtr.Zero Then windowShown = True
                    Catch ex As Exception
                    End Try
                Next
                ' There are three outcomes. An early exit is treated as a blocked or redundant
                ' install and warns the user. A visible window is reported as the wizard being
                ' open. Otherwise the process is still running without a window yet.
                If p.HasExited Then
                    Dim exitCode As Integer = 0
                    ' ExitCode can throw for a process started through the shell, so the code
                    ' falls back to 0 in the message.
                    Try
                        exitCode = p.ExitCode
                    Catch ex As Exception
                    End Try
                    LogUi("[WPS15374] ✘ 安装程序未能运行即退出（退出码 " & CStr(exitCode) & "），安装界面未出现")
                    LogUi("[WPS15374] 原因1（最常见）：安全软件（360/火绒/电脑管家等）拦截了安装程序，请退出安全软件后重试")
                    LogUi("[WPS15374] 原因2：本机已安装相同版本 WPS，安装器检测后静默退出")
                    LogUi("[WPS15374] 可手动双击验证：" & localPath)
                    SetMaintStatus("WPS安装程序未正常运行，疑似被安全软件拦截", True)
                    MessageBox.Show("WPS 安装程序启动后立即退出（退出码 " & CStr(exitCode) & "），安装界面未出现。" & vbCrLf & vbCrLf & "最常见原因：安全软件拦截。请退出安全软件后重新执行【安装wps15374版】。", "安装未启动", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                ElseIf windowShown Then
                    LogUi("[WPS15374] ✔ 安装向导已弹出界面，请在窗口中完成安装")
                Else
                    LogUi("[WPS15374] ✔ 安装程序运行中（界面即将出现），请等待并完成安装")
                End If
                End Using
            Catch ex As Exception
                LogUi("[WPS15374] ✘ 启动安装程序失败：" & ex.Message)
                LogUi("[WPS15374] 可手动运行：" & localPath)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Rejects any name that is blank, contains a directory part, or is "." or "..", so the result
    ''' always lies directly inside saveDir. For example, "sub\a.exe" gives GetFileName "a.exe",
    ''' which differs from the input, so it throws.
    ''' </summary>
    Private Function CombineInSaveDir(saveDir As String, fileName As String) As String
        Dim name As String = If(fileName, "")
        If name.Trim() = "" OrElse name <> Path.GetFileName(name) OrElse name = "." OrElse name = ".." Then
            Throw New Exception("文件名无效：" & name)
        End If
        Return Path.Combine(saveDir, name)
    End Function

    ''' <summary>
    ''' Treats a file as a valid executable only if it is at least 102400 bytes, starts with the DOS
    ''' "MZ" header, and has the "PE\0\0" signature at the offset stored at byte 60. Any I/O error
    ''' counts as invalid.
    ''' </summary>
    Private Function IsValidExe(path As String) As Boolean
        Try
            Dim fi As New FileInfo(path)
            If Not fi.Exists OrElse fi.Length < 102400L Then
                Return False
            End If
            Using fs As FileStream = fi.OpenRead()
                Dim mz(1) As Byte
                If fs.Read(mz, 0, 2) < 2 Then
                    Return False
                End If
                If mz(0) <> 77 OrElse Not (mz(1) = 90) Then
                    Return False
                End If
                fs.Seek(60L, SeekOrigin.Begin)
                Dim lfanew(3) As Byte
                If fs.Read(lfanew, 0, 4) < 4 Then
                    Return False
                End If
                ' The four bytes are combined little-endian. For example, bytes 80 00 00 00 give
                ' an offset of 128.
                Dim peOffset As Integer = lfanew(0) Or (CInt(lfanew(1)) << 8) Or (CInt(lfanew(2)) << 16) Or (CInt(lfanew(3)) << 24)
                ' The offset must be positive and leave room for the 4-byte signature. Otherwise
                ' the seek and read below would go past the end of the file.
                If peOffset <= 0 OrElse peOffset > fi.Length - 4L Then
                    Return False
                End If
                fs.Seek(CLng(peOffset), SeekOrigin.Begin)
                Dim sig(3) As Byte
                If fs.Read(sig, 0, 4) < 4 Then
                    Return False
                End If
                Return sig(0) = 80 AndAlso sig(1) = 69 AndAlso sig(2) = 0 AndAlso sig(3) = 0
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decides whether to fetch and sets reason for the log. The checks run in order: no local
    ''' file, then an invalid executable (which is deleted), then a newer server version. Otherwise
    ''' the file is kept.
    ''' </summary>
    Private Function NeedDownloadLocal(local As String, serverName As String, ByRef reason As String) As Boolean
        If local Is Nothing Then
            reason = "本地未找到安装包"
            Return True
        Else
            Dim serverVer, localVer As Integer
            Dim serverSize As Long
            Dim fi As FileInfo
            If Not IsValidExe(local) Then
                reason = "本地文件校验无效（" & New FileInfo(local).Length.ToString("N0") & " 字节），删除重下"
                Try
                    File.Delete(local)
                Catch ex As Exception
                End Try
                Return True
            Else
                ' Versions are the first run of 8 digits in each file name. For example, server
                ' "x_12345678.exe" against local "x_12345600.exe" gives 12345678 > 12345600, so a
                ' download is needed. If either name lacks 8 digits, TryParse leaves 0 and no
                ' version comparison is made.
                Integer.TryParse(Regex.Match(serverName, "\d{8}").Value, serverVer)
                Integer.TryParse(Regex.Match(Path.GetFileName(local), "\d{8}").Value, localVer)
                If serverVer > 0 AndAlso localVer > 0 AndAlso serverVer > localVer Then
                    reason = "服务器版本更新（" & CStr(serverVer) & " > 本地 " & CStr(localVer) & "）"
                    Return True
                Else
                    serverSize = 0L
                    fi = New FileInfo(local)
                    If serverSize > 0L AndAlso Math.Abs(serverSize - fi.Length) > 0L Then
                        reason = "文件大小不一致"
                        Return True
                    Else
                        reason = "本地已是最新（" & Path.GetFileName(local) & "），跳过下载"
                        Return False
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Uses the preloaded list task when it has finished with a result. While the task is still
    ''' running, it only shows a loading label. When there is no task, or it finished with Nothing,
    ''' it starts a new preload.
    ''' </summary>
    Private Sub LoadDownloadList()
        If serverListTask IsNot Nothing AndAlso serverListTask.IsCompleted AndAlso serverListTask.Result IsNot Nothing Then
            ApplyServerList(serverListTask.Result)
        ElseIf serverListTask IsNot Nothing AndAlso Not serverListTask.IsCompleted Then
            lblMaint2.Text = "下载项目（清单加载中…）"
        Else
            StartServerListPreload()
            lblMaint2.Text = "下载项目（清单加载中…）"
        End If
    End Sub

    ''' <summary>
    ''' clbDownloads may not exist yet, for example when the maintenance page has not been built. In
    ''' that case the list is not applied and _listLoaded stays unchanged.
    ''' </summary>
    Private Sub ApplyServerList(all As List(Of ObsClient.ObsItem))
        If clbDownloads Is Nothing Then Return
        Dim list As List(Of ObsClient.ObsItem) = ObsClient.BuildDownloadList(all)
        clbDownloads.BeginUpdate()
        clbDownloads.Items.Clear()
        Dim separatorAdded As Boolean
        If list.Count = 0 Then
            ' This placeholder is not a separator by IsSeparatorItem's rule. If it is checked, it
            ' still matches no server item in BtnDownload_Click, so nothing is selected.
            clbDownloads.Items.Add("（清单为空或网络异常，请检查网络）")
        Else
            separatorAdded = False
            For Each it As ObsClient.ObsItem In list
                ' A single separator line is inserted before the first item, in list order, whose
                ' name contains ".xls". Its "---" prefix is what IsSeparatorItem uses to exclude
                ' it from selection and downloads.
                If Not separatorAdded AndAlso it.FileName.ToLower().Contains(".xls") Then
                    clbDownloads.Items.Add("--- 以下为通关程序工作簿 " & New String("-"c, 22), False)
                    separatorAdded = True
                End If
                clbDownloads.Items.Add(it.FileName, False)
            Next
        End If
        clbDownloads.EndUpdate()
        ' The full list, not the filtered display list, is kept in _obsAll. Download lookups by
        ' file name therefore search every server item.
        _obsAll = all
        _listLoaded = True
        lblMaint2.Text = "下载项目（服务器清单）"
        CheckQuabeNorUpdate(all)
    End Sub

    ''' <summary>
    ''' Compares the 8-digit number in the running executable's file name with the highest 8-digit
    ''' number among server files starting with "quabenor_". An update is reported only when the
    ''' server number is higher. No match on either side ends the check silently.
    ''' </summary>
    Private Sub CheckQuabeNorUpdate(all As List(Of ObsClient.ObsItem))
        Dim bestVer As Integer
        Dim bestName, exeName As String
        Dim exeMatch As Match
        Dim currentVer As Integer
        Try
            If all Is Nothing OrElse all.Count = 0 Then Return
            bestVer = 0
            bestName = ""
            For Each o As ObsClient.ObsItem In all
                Dim fileName As String = If(o.FileName, "")
                If Not fileName.ToLower().StartsWith("quabenor_") Then Continue For
                Dim m As Match = Regex.Match(fileName, "\d{8}")
                Dim ver As Integer
                ' Only strictly higher numbers replace the best. Among several files with the same
                ' number, the first one met keeps bestName.
                If m.Success AndAlso Integer.TryParse(m.Value, ver) AndAlso ver > bestVer Then
                    bestVer = ver
                    bestName = fileName
                End If
            Next
            If bestVer = 0 Then Return
            exeName = ""
            Try
                exeName = Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            Catch ex As Exception
            End Try
            exeMatch = Regex.Match(exeName, "\d{8}")
            If Not exeMatch.Success Then Return
            If Not Integer.TryParse(exeMatch.Value, currentVer) OrElse currentVer = 0 Then Return
            If bestVer > currentVer Then
                Dim msg As String = "检测到小助理新版本：服务器 " & bestName & "（" & CStr(bestVer) & "）> 当前 " & CStr(currentVer) & "，可到【下载项目】列表勾选该文件下载"
                LogUi("[更新] " & msg)
                SetMaintStatus(msg, True)
            Else
                Log("[更新] 小助理版本核对：当前 " & CStr(currentVer) & " ≥ 服务器 " & CStr(bestVer) & "，无需更新", True)
            End If
        Catch ex As Exception
            Log("[更新] 小助理版本核对异常（已忽略）：" & ex.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' ItemCheck fires before the state changes, so the new state comes from e.NewValue. Only
    ''' checking a real item logs its tip. Unchecking, an out-of-range index, or a separator does
    ''' nothing.
    ''' </summary>
    Private Sub ClbDownloads_ItemCheck(sender As Object, e As ItemCheckEventArgs)
        If Not (e.NewValue = CheckState.Checked) Then Return
        If e.Index < 0 OrElse Not (e.Index < clbDownloads.Items.Count) Then Return
        Dim itemText As String = clbDownloads.Items(e.Index).ToString()
        If IsSeparatorItem(itemText) Then Return
        Dim tip As String = XxConstants.GetTip(itemText)
        If tip <> "" Then Log("[提示] " & itemText & "：" & tip, True)
    End Sub

    Private Sub BtnSelAll_Click(sender As Object, e As EventArgs)
        For i As Integer = 0 To clbDownloads.Items.Count - 1
            ' Separators are skipped so they never appear checked. Select-none below clears every
            ' row without that test.
            If Not IsSeparatorItem(clbDownloads.Items(i).ToString()) Then clbDownloads.SetItemChecked(i, True)
        Next
    End Sub

    Private Function IsSeparatorItem(text As String) As Boolean
        Dim t As String = text.Trim()
        Return t = "" OrElse t.StartsWith("---")
    End Function

    Private Sub BtnSelNone_Click(sender As Object, e As EventArgs)
        For i As Integer = 0 To clbDownloads.Items.Count - 1
            clbDownloads.SetItemChecked(i, False)
        Next
    End Sub

    Private Sub BtnDownload_Click(sender As Object, e As EventArgs)
        ' A second click while a batch is running is ignored. The flag is cleared only when the
        ' background loop ends, through SafeInvoke.
        If _maintBusy Then Return
        Dim selected As New List(Of ObsClient.ObsItem)()
        Dim i As Integer
        Dim itemText As String
        For i = 0 To clbDownloads.Items.Count - 1
            If clbDownloads.GetItemChecked(i) Then
                itemText = clbDownloads.Items(i).ToString()
                If IsSeparatorItem(itemText) Then
                    Continue For
                End If
                If _obsAll IsNot Nothing Then
                    For Each s As ObsClient.ObsItem In _obsAll
                        ' Items are matched by exact file name. If _obsAll holds several entries
                        ' with the same name, each one is added and downloaded.
                        If s.FileName = itemText Then selected.Add(s)
                    Next
                End If
            End If
        Next
        If selected.Count = 0 Then
            Log("[下载] 请先勾选下载项目", True)
        Else
            _maintBusy = True
            SetMaintBusy(True, Nothing)
            Dim total As Integer = selected.Count
            Dim done As Integer = 0
            Dim okCount As Integer = 0
            Dim failCount As Integer = 0
            Dim skipCount As Integer = 0
            Dim failedNames As New List(Of String)()
            ' The loop runs on a pool thread, so logging and status go through LogUi, SafeInvoke
            ' and SetMaintStatus. The counters are only touched inside this single task.
            Task.Run(
                Sub()
                    For Each it As ObsClient.ObsItem In selected
                        done += 1
                        Try
                            Dim saveDir As String = ResolveSaveDir(it)
                            Dim targetPath As String = CombineInSaveDir(saveDir, it.FileName)
                            Directory.CreateDirectory(saveDir)
                            ' Only .exe items go through the local version and validity check and
                            ' can be skipped. Every other file type is always downloaded again.
                            If it.FileName.ToLower().EndsWith(".exe") Then
                                Dim reason As String = ""
                                If Not NeedDownloadLocal(FindLocalFileByBase(saveDir, it.FileName), it.FileName, reason) Then
                                    skipCount += 1
                                    LogUi("[下载] " & it.FileName & "：" & reason)
                                    Continue For
                                End If
                            End If
                            SetMaintStatus("正在下载（" & CStr(done) & "/" & CStr(total) & "）：" & it.FileName, False)
                            If ObsClient.DownloadObsFile(it, targetPath, 1) Then
                                okCount += 1
                                LogUi("[下载] ✔ " & it.FileName & " → " & saveDir)
                            Else
                                failCount += 1
                                failedNames.Add(it.FileName)
                                LogUi("[下载] ✘ " & it.FileName)
                            End If
                        Catch ex As Exception
                            ' A failure while resolving paths, creating the folder or downloading
                            ' counts as a failure for that item only. The loop then continues with
                            ' the next item.
                            failCount += 1
                            failedNames.Add(it.FileName)
                            LogUi("[下载] ✘ " & it.FileName & "：" & ex.Message)
                        End Try
                    Next
                    Dim summary As String = "下载结束：成功 " & CStr(okCount) & "，跳过 " & CStr(skipCount) & "，失败 " & CStr(failCount) & "（共 " & CStr(total) & "）"
                    LogUi("[下载] " & summary)
                    If failedNames.Count > 0 Then LogUi("[下载] 失败项：" & String.Join("、", failedNames))
                    SetMaintStatus(summary, failCount > 0)
                    SafeInvoke(Sub()
                                   _maintBusy = False
                                   SetMaintBusy(False, Nothing)
                               End Sub)
                End Sub)
        End If
    End Sub

    ''' <summary>
    ''' Rules are tested in order, so the first match wins. Any name containing ".xls" (which also
    ''' covers .xlsx and .xlsm) goes into the workbook branch before the template rule. For example,
    ''' "报表模板.xlsx" lands in mainDir, not OldVB6Dir, because it has none of the four keywords.
    ''' </summary>
    Private Function ResolveSaveDir(it As ObsClient.ObsItem) As String
        Dim mainDir As String = XxMaintain.FindXxMainDir()
        ' When the main folder is not found, the fallback is the "calvonia" folder under the user
        ' profile.
        If mainDir Is Nothing Then mainDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "calvonia")
        Dim fileName As String = it.FileName
        Dim lower As String = fileName.ToLower()
        If fileName.ToLower().Contains(".xls") Then
            If (fileName.Contains("基础") OrElse fileName.Contains("归类") OrElse fileName.Contains("法规")) OrElse fileName.Contains("工具箱") Then
                Return OldVB6Dir
            Else
                Return mainDir
            End If
        ElseIf fileName.Contains("安装包") AndAlso lower.EndsWith(".zip") Then
            Return Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory)
        ElseIf lower.StartsWith("quabenor") Then
            Return mainDir
        ElseIf fileName.Contains("模板") OrElse lower.StartsWith("dll_1") Then
            Return OldVB6Dir
        Else
            ' Everything not matched above goes to the "program" subfolder of the main folder.
            Return Path.Combine(mainDir, "program")
        End If
    End Function

    Private Class InstalledVersionInfo
        Public Property Path As String
        Public Property DllPath As String
        Public Property BuildDate As DateTime
        Public Property Version As String
    End Class

End Class
