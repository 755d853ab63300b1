' Installs and removes the add-in's COM pieces: a .NET assembly is registered and unregistered
' through RegAsm, and a list of VB6 DLLs through regsvr32, with Office-side cache files and stale
' TypeLib registry versions cleared alongside. Uninstall follows a fixed path: OnUninstall
' requires an elevated process, then loops in CheckAndKillOfficeProcesses until no Excel or WPS
' process is running or the user cancels, then asks for confirmation and runs PerformUninstall.
' PerformUninstall unregisters before it deletes files, because regsvr32 and RegAsm need the files
' present. Install and uninstall share TargetDir, OldVB6Dir and VB6DllFiles, and report progress
' through Log; dialogs appear only where a user decision is needed.
Imports Microsoft.Win32
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading

Partial Public Class FormMain
    Inherits Form

    ''' <summary>

    ' ================================================================
    '  VB6 组件注销列表
    ' ================================================================

    Private Const OldVB6Dir As String = "C:\.torvevel\"

    ' ================================================================
    '  VB6缓存清理函数（.exd窗体缓存 + VBE临时文件 + TypeLib旧版本残留）
    ' ================================================================
    Private Sub CleanupExcelCache()
        ' Cache folders are built from both the roaming and the local profile folder, and any that
        ' does not exist on this machine is skipped by the loop below.
        Dim appDataDir As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        Dim localAppDataDir As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

        ' 扩大清理范围：Forms/VBE/Excel 主目录及所有可能的VBA工程缓存位置
        Dim cacheDirs As String() = {
            IO.Path.Combine(appDataDir, "Microsoft", "Forms"),
            IO.Path.Combine(localAppDataDir, "Microsoft", "VBE"),
            IO.Path.Combine(appDataDir, "Microsoft", "Excel"),
            IO.Path.Combine(appDataDir, "Microsoft", "Excel", "XLSTART"),
            IO.Path.Combine(localAppDataDir, "Microsoft", "Excel"),
            IO.Path.Combine(localAppDataDir, "Microsoft", "Forms")
        }

        ' Both counters count only files actually deleted, not files found. They feed the summary
        ' log lines and the final check for whether anything was cleaned.
        Dim totalExdDeleted As Integer = 0
        Dim totalVbeDeleted As Integer = 0

        For Each cacheDir As String In cacheDirs
            If Not IO.Directory.Exists(cacheDir) Then Continue For

            ' 清理 .exd 窗体缓存
            Dim exdFiles As String() = IO.Directory.GetFiles(cacheDir, "*.exd")
            ' GetFiles searches only the top level of each folder, which is why XLSTART is listed
            ' separately from its Excel parent. Files are deleted one at a time so that a file
            ' locked by a running process skips only itself.
            For Each exdFile As String In exdFiles
                Try
                    IO.File.Delete(exdFile)
                    totalExdDeleted += 1
                Catch ex As Exception
                    ' 文件被锁定（Office正在运行），跳过
                    Log($"  [缓存] 跳过（被占用）: {IO.Path.GetFileName(exdFile)}", True)
                End Try
            Next
        Next

        Log($"  已删除 {totalExdDeleted} 个 .exd 窗体缓存文件", True)

        ' 清理VBE临时文件
        Dim vbeTempDir As String = IO.Path.Combine(localAppDataDir, "Microsoft", "VBE")
        ' The VBE folder was already scanned for .exd files above. This second pass removes its
        ' .tmp files, and delete failures here are ignored without a log entry, unlike in the .exd
        ' pass.
        If IO.Directory.Exists(vbeTempDir) Then
            Dim tmpFiles As String() = IO.Directory.GetFiles(vbeTempDir, "*.tmp")
            For Each tmpFile As String In tmpFiles
                Try
                    IO.File.Delete(tmpFile)
                    totalVbeDeleted += 1
                Catch
                End Try
            Next
        End If

        Log($"  已删除 {totalVbeDeleted} 个 VBE 临时文件", True)

        ' ---- TypeLib 注册表旧版本残留清理 ----
        ' 此函数只清理我们项目相关TypeLib的旧版本，不碰其他软件的TypeLib。
        Dim typeLibsCleaned = CleanupTypeLibCache()
        Log($"  已清理 {typeLibsCleaned} 个 TypeLib 旧版本注册表条目", True)

        ' The "nothing to clean" line is logged only when all three counts are zero. For example,
        ' 0 .exd files, 2 .tmp files and 0 TypeLib entries skips it.
        If totalExdDeleted = 0 AndAlso totalVbeDeleted = 0 AndAlso typeLibsCleaned = 0 Then
            Log("  无缓存文件需要清理", True)
        End If
    End Sub

    ' ================================================================
    '  TypeLib注册表旧版本清理（只清理本项目相关的COM组件）
    ' ================================================================
    Private Function CleanupTypeLibCache() As Integer
        ' 定义本项目相关的TypeLib GUID列表
        Dim projectTypeLibGuids As String() = {
            "{8E188E91-04C9-42C3-BE21-B0B321117630}",
            "{78957451-0472-4A12-A0D8-A3228787F633}",
            "{D7E5A5F3-2B8C-4E1D-9A6B-3F5E7C8D2A1B}",
            "{E1A2B3C4-D5E6-7F80-9A1B-2C3D4E5F6071}"
        }

        ' The return value is the number of version subkeys deleted. A GUID that is not
        ' registered, or that has only one version, adds nothing.
        Dim totalCleaned As Integer = 0

        Try
            ' HKCR\TypeLib is opened writable. If that open, or any step outside the per-version
            ' Try, throws, the outer Catch logs it and the count reached so far is returned.
            Using rootKey = Registry.ClassesRoot.OpenSubKey("TypeLib", True)
                If rootKey Is Nothing Then
                    Return 0
                End If

                For Each guidStr In projectTypeLibGuids
                    ' Each GUID key is opened writable so its version subkeys can be deleted. It
                    ' is not in a Using block, so it is closed explicitly on both the skip path
                    ' and the normal path.
                    Dim guidKey = rootKey.OpenSubKey(guidStr, True)
                    If guidKey Is Nothing Then Continue For

                    Dim versions As String() = guidKey.GetSubKeyNames()
                    ' Zero or one version subkey means there is nothing older to remove, so the
                    ' key is left as it is.
                    If versions.Length <= 1 Then
                        guidKey.Close()
                        Continue For
                    End If

                    ' 按版本号降序排序，保留最高版本，删除其余所有版本
                    Dim sortedVersions = versions.OrderByDescending(Function(v) ParseTypeLibVersionPart(v, 0)).ThenByDescending(Function(v) ParseTypeLibVersionPart(v, 1)).ThenByDescending(Function(v) v).ToList()

                    ' Index 0 is the highest version and is always kept. For example, from
                    ' "1.0", "1.1" and "2.0", only "2.0" survives. The key names are compared as
                    ' hexadecimal major and minor numbers, as the registry writes them.
                    For i = 1 To sortedVersions.Count - 1
                        Dim oldVer = sortedVersions(i)
                        Try
                            ' With False as the second argument, DeleteSubKeyTree does not throw
                            ' when the version key is already gone. A failure on one version is
                            ' logged and the loop moves on to the next.
                            guidKey.DeleteSubKeyTree(oldVer, False)
                            totalCleaned += 1
                            Log($"  [TypeLib] 清理旧版本: {guidStr} → {oldVer}", True)
                        Catch ex As Exception
                            Log($"  [TypeLib] 跳过: {guidStr}\{oldVer} ({ex.Message})", True)
                        End Try
                    Next

                    guidKey.Close()
                Next
            End Using
        Catch ex As Exception
            Log($"  [TypeLib] 清理异常: {ex.Message}", True)
        End Try

        Return totalCleaned
    End Function

    ''' <summary>
    ''' Splits a version key name on "." and reads part index (0 for major, 1 for minor) as
    ''' hexadecimal. A missing or non-hex part gives -1, so such a name ranks below every parsable
    ''' version and is deleted. For example, "1" yields major 1 and minor -1, so it sorts under
    ''' "1.0".
    ''' </summary>
    Private Shared Function ParseTypeLibVersionPart(name As String, index As Integer) As Long
        Dim parts = name.Split("."c)
        Dim value As Long
        If index < parts.Length AndAlso Long.TryParse(parts(index), NumberStyles.HexNumber, CultureInfo.InvariantCulture, value) Then Return value
        Return -1
    End Function

    ''' <summary>
    ''' Disposes every Process handle in the list and then empties it. The list can then be refilled
    ''' on the next scan without keeping handles from the previous scan.
    ''' </summary>
    Private Shared Sub DisposeProcesses(list As List(Of Process))
        For Each p In list
            p.Dispose()
        Next
        list.Clear()
    End Sub

    ' ================================================================
    '  检测并关闭占用COM组件的Office进程
    ' ================================================================
    Private Function CheckAndKillOfficeProcesses() As Boolean
        ' Keys are process names as GetProcessesByName expects them, without ".exe", and values
        ' are the display names shown in dialogs. The function returns False once none of these
        ' processes is running, and True only when the user cancels; OnUninstall exits the
        ' application on True.
        Dim officeProcesses As New Dictionary(Of String, String) From {
            {"EXCEL", "Microsoft Excel"},
            {"ET", "WPS表格"},
            {"WPS", "WPS文字"},
            {"WPP", "WPS演示"}
        }

        ' attemptCount counts loop passes since the last reset. Once it exceeds 3, the loop shows
        ' the Retry/Cancel dialog instead of the kill prompt.
        Dim attemptCount = 0
        Dim processes As New List(Of Process)

        While True
            attemptCount += 1

            ' 检测占用进程
            DisposeProcesses(processes)
            ' The previous pass's handles were disposed just above, so processes and processNames
            ' describe only the current scan. An entry reads, for example, "Microsoft Excel(2个)"
            ' when two Excel instances are running.
            Dim processNames As New List(Of String)

            For Each kvp In officeProcesses
                Dim procs = Process.GetProcessesByName(kvp.Key)
                If procs.Length > 0 Then
                    processes.AddRange(procs)
                    processNames.Add($"{kvp.Value}({procs.Length}个)")
                End If
            Next

            ' This is the only exit that returns False: the loop keeps going until a scan finds
            ' none of the listed processes.
            If processes.Count = 0 Then
                Return False
            End If

            ' 多次尝试失败后的特殊处理
            If attemptCount > 3 Then
                ' This dialog appears on the fourth pass if the user has not cancelled. Retry
                ' resets the counter, so the next pass shows the Yes/No/Cancel prompt again as
                ' attempt 1. Cancel disposes the handles and returns True.
                Dim finalWarning = $"多次尝试自动结束进程失败（已尝试{3}次）。{vbCrLf}{vbCrLf}" +
                                   $"请手动关闭以下程序后点击【重试】，或点击【取消】退出安装：{vbCrLf}" +
                                   String.Join("、", processNames)

                Dim result = MessageBox.Show(finalWarning, "无法自动结束",
                                              MessageBoxButtons.RetryCancel,
                                              MessageBoxIcon.Exclamation)

                If result = DialogResult.Retry Then
                    attemptCount = 0 ' 重置计数，重新开始
                    Continue While
                Else
                    DisposeProcesses(processes)
                    Return True ' 用户取消，退出函数
                End If
            End If

            ' 有检测到的进程，显示警告
            Dim warningMsg As String = $"检测到以下Office程序正在运行（第{attemptCount}次尝试）：" +
                           $"{vbCrLf}" + $"{String.Join("、", processNames)}{vbCrLf}{vbCrLf}" +
                           $"这些程序可能占用COM组件导致安装/卸载失败。{vbCrLf}{vbCrLf}" +
                           $"【建议】先保存工作，再点击""否""手动关闭{vbCrLf}" +
                           $"【警告】点击""是""将强制结束进程，未保存数据将丢失！"

            ' Button2 ("No", close manually) is the default, so pressing Enter does not kill
            ' processes that may hold unsaved work.
            Dim userResponse = MessageBox.Show(warningMsg, "Office程序占用警告",
                                                MessageBoxButtons.YesNoCancel,
                                                MessageBoxIcon.Exclamation,
                                                MessageBoxDefaultButton.Button2)

            Select Case userResponse
                Case DialogResult.Yes
                    Log($"[强制结束] 第{attemptCount}次尝试，准备结束 {processes.Count} 个进程...", True)

                    Dim allSuccess = True
                    Dim failedProcs As New List(Of String)

                    ' ToList iterates over a snapshot of the handles. Name and Id are read first
                    ' because they are used in the log lines after the process may already have
                    ' exited.
                    For Each proc As Process In processes.ToList()
                        Dim procName = proc.ProcessName
                        Dim procId = proc.Id
                        Try
                            Dim gracelyClosed = False
                            Try
                                ' A polite CloseMainWindow is tried only for processes that have a
                                ' main window, with up to 3 seconds to exit. Any error here falls
                                ' through to the Kill path.
                                If proc.MainWindowHandle <> IntPtr.Zero Then
                                    proc.CloseMainWindow()
                                    gracelyClosed = proc.WaitForExit(3000)
                                End If
                            Catch
                            End Try

                            ' HasExited is checked so that a process which exited after the
                            ' 3-second wait is not passed to Kill. Such a process is still logged
                            ' as terminated.
                            If Not gracelyClosed Then
                                If Not proc.HasExited Then
                                    proc.Kill()
                                    proc.WaitForExit(2000)
                                End If
                                Log($"[强制结束] 成功终止 {procName}(PID:{procId})", True)
                            Else
                                Log($"[强制结束] 温和关闭成功 {procName}(PID:{procId})", True)
                            End If

                        Catch ex As Exception
                            ' One failure marks the whole pass as failed. The name, PID and
                            ' message are kept for the list shown on the third attempt.
                            allSuccess = False
                            failedProcs.Add($"{procName}(PID:{procId}) - {ex.Message}")
                            Log($"[强制结束失败] {procName}(PID:{procId}): {ex.Message}", True)
                        End Try
                    Next

                    ' 等待资源释放
                    GC.Collect()
                    ' The 2-second pause gives ended processes time to release their files before
                    ' the next scan looks for them again.
                    GC.WaitForPendingFinalizers()
                    Thread.Sleep(2000)

                    ' After a partial failure on attempt 1 or 2, an info box is shown and control
                    ' falls out of the Select to rescan; attempt 2, for example, reports 1 chance
                    ' left. On attempt 3 the failed processes are listed with Retry and Cancel.
                    If Not allSuccess Then
                        If attemptCount < 3 Then
                            MessageBox.Show($"部分进程结束失败，将自动重试（剩余{3 - attemptCount}次机会）",
                                          "提示", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Else
                            Dim failMsg = "以下进程无法强制结束：" & vbCrLf &
                                         String.Join(vbCrLf, failedProcs) & vbCrLf & vbCrLf &
                                         "请手动关闭后点击【重试】，或点击【取消】退出安装。"

                            Dim retryResult = MessageBox.Show(failMsg, "结束失败",
                                                            MessageBoxButtons.RetryCancel,
                                                            MessageBoxIcon.Exclamation)

                            If retryResult = DialogResult.Retry Then
                                ' attemptCount is not reset on this Retry. If processes remain,
                                ' the next pass is attempt 4 and goes straight to the "cannot end
                                ' automatically" dialog.
                                Continue While
                            Else
                                DisposeProcesses(processes)
                                Return True ' 用户取消，退出函数
                            End If
                        End If
                    Else
                        Log("[强制结束] 所有进程已处理，重新检测...", True)
                        ' When every close succeeded, the loop rescans. A clean scan then returns
                        ' False; otherwise the prompt repeats with the next attempt number.
                        Continue While
                    End If

                Case DialogResult.No
                    ' "No" closes nothing. It only waits for the user's OK, and the next pass
                    ' rescans and counts as a new attempt.
                    Log("[检测] 用户选择手动关闭，等待...", True)
                    MessageBox.Show("请手动关闭所有Office程序后点击【确定】", "等待关闭",
                                   MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Continue While

                Case DialogResult.Cancel
                    Log("[检测] 用户取消安装", True)
                    DisposeProcesses(processes)
                    Return True
            End Select
        End While
    End Function

    ' ================================================================
    '  VB6组件注册（静默执行，不弹窗）
    ' ================================================================
    Private Sub RegisterVB6DLLs()
        ' 定位regsvr32
        Dim sys32 = Environment.GetFolderPath(Environment.SpecialFolder.System)
        ' On 64-bit Windows the 32-bit regsvr32 in SysWOW64 is used, so the 32-bit VB6 DLLs are
        ' registered in the 32-bit registry view. On 32-bit Windows the System folder already
        ' holds the only regsvr32.
        If Environment.Is64BitOperatingSystem Then
            sys32 = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "SysWOW64")
        End If
        Dim regsvr32 = Path.Combine(sys32, "regsvr32.exe")

        ' If regsvr32 is missing, no DLL is touched. The method logs the error and returns without
        ' throwing.
        If Not File.Exists(regsvr32) Then
            Log("  [VB6] 错误: 未找到 regsvr32.exe", True)
            Return
        End If

        Log("[3.5/5] 注册 VB6 组件...", True)

        ' ---- Phase 0: 旧目录遗留清理（ regsvr32 /u ）----
        For Each dllFile In VB6DllFiles
            ' Phase 0 unregisters copies still present in the old fixed directory OldVB6Dir before
            ' Phase 1 registers the current ones. Its result is not checked, and a failure never
            ' stops registration.
            Dim oldDll = Path.Combine(OldVB6Dir, dllFile)
            If File.Exists(oldDll) Then
                Try
                    RunRegsvr32(regsvr32, oldDll, True)
                    Log($"  [预清理] 已尝试注销旧版: {dllFile}", True)
                Catch
                    ' 不阻断安装
                End Try
            End If
        Next

        ' ---- Phase 1: 注册当前目录文件 ----
        For Each dllFile In VB6DllFiles
            ' Each listed DLL is registered from TargetDir. A missing file or a non-zero exit code
            ' is only logged, so one bad DLL does not stop the others.
            Dim targetDll = Path.Combine(TargetDir, dllFile)

            If File.Exists(targetDll) Then
                Try
                    If RunRegsvr32(regsvr32, targetDll, False) Then
                        Log($"  [成功] 已注册 {dllFile}", True)
                    Else
                        Log($"  [警告] {dllFile} 注册返回非零码", True)
                    End If
                Catch ex As Exception
                    Log($"  [错误] 注册 {dllFile} 异常: {ex.Message}", True)
                End Try
            Else
                Log($"  [警告] 未找到文件: {dllFile}", True)
            End If
        Next
    End Sub

    ' ================================================================
    '  VB6组件注销（静默执行，卸载时调用，不弹窗）
    ' ================================================================
    Private Sub UnregisterVB6DLLs()
        ' 定位 regsvr32
        Dim sys32 = Environment.GetFolderPath(Environment.SpecialFolder.System)
        If Environment.Is64BitOperatingSystem Then
            ' The 32-bit regsvr32 is chosen the same way as in RegisterVB6DLLs, so unregistration
            ' targets the same registry view the DLLs were registered in.
            sys32 = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "SysWOW64")
        End If
        Dim regsvr32 = Path.Combine(sys32, "regsvr32.exe")

        If Not File.Exists(regsvr32) Then
            Log("  [VB6] 未找到 regsvr32.exe，跳过注销", True)
            Return
        End If

        Log("[卸载] 注销 VB6 组件（清理历史与当前）...", True)

        ' ---- Phase 0: 旧目录遗留清理 ----
        For Each dllFile In VB6DllFiles
            Dim oldDll = Path.Combine(OldVB6Dir, dllFile)
            If File.Exists(oldDll) Then
                Try
                    Dim ok = RunRegsvr32(regsvr32, oldDll, True)
                    If ok Then
                        Log($"  [历史] 已注销 {oldDll}", True)
                    Else
                        Log($"  [历史] 注销失败或已损坏: {dllFile}", True)
                    End If
                Catch ex As Exception
                    Log($"  [历史] 异常: {ex.Message}", True)
                End Try
            Else
                ' 文件不存在也尝试 /u
                Try
                    ' The result is discarded here, and nothing is logged beyond what RunRegsvr32
                    ' itself writes.
                    RunRegsvr32(regsvr32, oldDll, True)
                Catch
                End Try
            End If
        Next

        ' ---- Phase 1: 当前安装目录 ----
        For Each dllFile In VB6DllFiles
            ' Only DLLs still present in TargetDir are unregistered. PerformUninstall calls this
            ' before it deletes the folder, because regsvr32 /u has to load a DLL to unregister
            ' it.
            Dim currentDll = Path.Combine(TargetDir, dllFile)
            If File.Exists(currentDll) Then
                Try
                    Dim ok = RunRegsvr32(regsvr32, currentDll, True)
                    If ok Then
                        Log($"  [当前] 已注销 {currentDll}", True)
                    Else
                        Log($"  [当前] 注销返回非零: {dllFile}", True)
                    End If
                Catch ex As Exception
                    Log($"  [当前] 异常: {ex.Message}", True)
                End Try
            End If
        Next
    End Sub

    ' ================================================================
    '  执行 regsvr32（注册或注销）
    '  isUnregister=True 时使用 /u /s
    ' ================================================================
    Private Function RunRegsvr32(regsvr32Path As String, dllPath As String, isUnregister As Boolean) As Boolean
        ' /s suppresses regsvr32's message boxes, so both registration and unregistration run
        ' silently. The DLL path is quoted so that a path containing spaces stays one argument.
        Try
            Dim args As String
            If isUnregister Then
                args = $"/u /s ""{dllPath}"""
            Else
                args = $"/s ""{dllPath}"""
            End If

            Dim psi As New ProcessStartInfo With {
                .FileName = regsvr32Path,
                .Arguments = args,
                .CreateNoWindow = True,
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True
            }

            Using proc = Process.Start(psi)
                ' The wait is capped at 10 seconds. Any exception, including reading ExitCode of a
                ' process still running after that wait, is caught below and reported as False.
                proc.WaitForExit(10000)
                Dim stdOut = proc.StandardOutput.ReadToEnd()
                Dim stdErr = proc.StandardError.ReadToEnd()
                If Not String.IsNullOrWhiteSpace(stdOut) Then Log($"    输出: {stdOut.Trim()}", True)
                If Not String.IsNullOrWhiteSpace(stdErr) Then Log($"    错误流: {stdErr.Trim()}", True)
                ' True means exit code 0, which regsvr32 uses for success.
                Return proc.ExitCode = 0
            End Using
        Catch ex As Exception
            Log($"    调用异常: {ex.Message}", True)
            Return False
        End Try
    End Function


    ' ================================================================
    '  检测是否有Office进程在运行，提示用户关闭
    ' ================================================================
    Public Function IsOfficeRunning() As Boolean
        ' Unlike CheckAndKillOfficeProcesses, this function never closes anything. It rescans
        ' after each Retry and returns False once no listed process is found, or True when the
        ' user cancels. Only display names are kept, so the dialog does not show instance counts.
        Dim officeProcesses As New Dictionary(Of String, String) From {
            {"EXCEL", "Microsoft Excel"},
            {"ET", "WPS表格"},
            {"WPS", "WPS文字"},
            {"WPP", "WPS演示"}
        }

        While True
            ' 检测占用进程
            Dim processes As New List(Of String)
            For Each kvp In officeProcesses
                Dim procs = Process.GetProcessesByName(kvp.Key)
                If procs.Length > 0 Then
                    processes.Add(kvp.Value)
                    Debug.WriteLine($"检测到进程: {kvp.Key} ({kvp.Value})")
                End If
            Next

            If processes.Count = 0 Then
                Return False
            End If

            ' 显示警告
            Dim processList = String.Join("、", processes)
            Dim result = MessageBox.Show(
                $"检测到以下Office程序正在运行：{processList}{vbCrLf}{vbCrLf}" +
                $"这些程序可能占用COM组件导致安装/卸载失败。{vbCrLf}" +
                "请先保存工作并关闭上述程序，然后点击【重试】。",
                "Office程序占用警告",
                MessageBoxButtons.RetryCancel,
                MessageBoxIcon.Exclamation,
                MessageBoxDefaultButton.Button1
            )

            ' 用户选择取消
            If result = DialogResult.Cancel Then
                Return True
            End If
        End While
    End Function


    Private Sub OnUninstall(sender As Object, e As EventArgs)
        ' Uninstall is refused while _maintBusy is set, so files are not removed from under a
        ' running configuration task.
        If _maintBusy Then
            Log("[卸载] 环境配置操作进行中（执行操作/下载项目/首次完整配置），请等待完成后再卸载", True)
            MessageBox.Show("环境配置操作正在进行中（执行操作/下载项目），请等待完成后再执行卸载。", "卸载", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' 与安装一致：UAC 以管理员重启检测
        If Not IsRunAsAdmin() Then
            ' When the process is not elevated, RestartElevated is asked to relaunch with the
            ' --uninstall-elevated argument. Either way this handler does nothing further in the
            ' current instance.
            If Not RestartElevated("--uninstall-elevated") Then
                Return
            End If
        Else
            ' Log lines of this run are grouped until LogGroupEnd in the Finally block. Cancelling
            ' the Office check calls Environment.Exit before any uninstall step runs, so that
            ' group is not closed.
            LogGroupBegin("手动卸载")
            ' 检查Office程序是否占用COM文件（委托给统一函数，循环处理）
            If CheckAndKillOfficeProcesses() Then Environment.Exit(0)

            Dim result = MessageBox.Show(
                "确定要卸载VelreDex吗？",
                "确认", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

            If result = DialogResult.Yes Then
                ' Both buttons stay disabled while PerformUninstall runs on the UI thread. The
                ' Finally block re-enables them whatever the outcome and resets the install
                ' button's text.
                btnInstall.Enabled = False
                btnUninstall.Enabled = False

                Try
                    Log("================================================", True)
                    Log("[卸载] 开始...", True)

                    ' PerformUninstall returns False only when an exception escapes its outer Try.
                    ' Failures it catches inside individual steps are logged and still end in
                    ' True.
                    Dim success = PerformUninstall()

                    If success Then
                        Log("=== 卸载完成 ===", True)
                        MessageBox.Show("卸载成功！", "完成", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        MessageBox.Show("卸载过程中出现错误，请查看日志",
                                      "警告", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                Catch ex As Exception
                    Log($"!!! 卸载错误: {ex.Message}", True)
                    MessageBox.Show($"卸载出错: {ex.Message}", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Finally
                    LogGroupEnd("手动卸载")
                    btnInstall.Enabled = True
                    btnUninstall.Enabled = True
                    btnInstall.Text = "开始安装"
                End Try
            End If
        End If
    End Sub

    Private Function PerformUninstall() As Boolean
        Try
            ' 1. 释放COM资源
            BusinessRunner.SwDispose()

            ' 2. 注销COM组件
            Dim dllPath = Path.Combine(TargetDir, "VelreDex.dll")
            If File.Exists(dllPath) Then
                ' RegAsm is taken from the running CLR's directory, so unregistration uses the
                ' same runtime and bitness as this process. If RegAsm is not there, this step is
                ' skipped without a log entry.
                Dim dotNetDir = RuntimeEnvironment.GetRuntimeDirectory()
                Dim regAsmPath = Path.Combine(dotNetDir, "RegAsm.exe")

                If File.Exists(regAsmPath) Then
                    Dim unregInfo As New ProcessStartInfo With {
                        .FileName = regAsmPath,
                        .Arguments = $"/unregister ""{dllPath}""",
                        .CreateNoWindow = True,
                        .UseShellExecute = False,
                        .RedirectStandardOutput = True
                    }

                    Using unregProc = Process.Start(unregInfo)
                        ' Standard output is drained before the wait so a full pipe cannot block
                        ' RegAsm. This wait has no timeout.
                        unregProc.StandardOutput.ReadToEnd()
                        unregProc.WaitForExit()
                        Log($"  注销COM完成 (退出码: {unregProc.ExitCode})", True)
                    End Using
                End If
            End If

            ' 3. 注销 VB6 组件
            UnregisterVB6DLLs()

            ' 4. 删除文件
            If Directory.Exists(TargetDir) Then
                Dim failedCount As Integer = 0
                ' Files are deleted one at a time, so a locked file is renamed instead of aborting
                ' the rest. For example, a locked "a.dll" at 14:30:05 becomes "a.dll.old-143005".
                ' failedCount counts only files that were renamed.
                For Each filePath In Directory.GetFiles(TargetDir, "*", SearchOption.AllDirectories)
                    Try
                        File.Delete(filePath)
                    Catch
                        ' 旧文件仍被Office进程锁定——改名留档，不让"删不掉"卡住卸载
                        Try
                            File.Move(filePath, filePath & ".old-" & Date.Now.ToString("HHmmss"))
                            failedCount += 1
                        Catch ex As Exception
                            Log($" [卸载] 无法处理 {Path.GetFileName(filePath)}: {ex.Message}", True)
                        End Try
                    End Try
                Next
                ' 删空目录（.old-xxx 锁定文件会阻止删除）
                Try
                    ' The recursive delete removes whatever remains, including emptied subfolders.
                    ' If a renamed file is still locked, the call throws, the directory stays, and
                    ' the error is ignored.
                    Directory.Delete(TargetDir, True)
                Catch
                End Try
                Log($" 已清理目录: {TargetDir}（{failedCount} 个被锁文件已改名留档，下次启动自动清除）", True)
            End If

            ' 5. 清理注册表
            Try
                ' Deleting the key under HKLM\SOFTWARE relies on the elevation obtained in
                ' OnUninstall. A missing key or an access error is ignored, so the method still
                ' returns True.
                Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\VelreDex")
                Log("  已清理注册表", True)
            Catch
            End Try

            Return True

        Catch ex As Exception
            Log($"!!! 卸载错误: {ex.Message}", True)
            Return False
        End Try
    End Function


    Private Sub OnOpenWebsite(sender As Object, e As EventArgs)
        ' Process.Start with a web address hands it to the shell, which opens the default browser.
        ' A failure is shown in an error box and is not written to the log.
        Try
            Process.Start("https://vendor.example/")
            Log("已打开官网: https://vendor.example/", True)
        Catch ex As Exception
            MessageBox.Show($"无法打开浏览器: {ex.Message}", "错误", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


    Private Function RegisterCOM() As Boolean
        Dim dllPath = Path.Combine(TargetDir, "VelreDex.dll")
        Dim dotNetDir = RuntimeEnvironment.GetRuntimeDirectory()
        Dim regAsmPath = Path.Combine(dotNetDir, "RegAsm.exe")

        ' Returns True only when RegAsm exits with 0, or on Mono, where registration is skipped on
        ' purpose. A missing RegAsm on any other runtime returns False.
        Log($" RegAsm路径: {regAsmPath}", True)
        ' Mono 运行时没有 RegAsm/COM 注册：与卸载一致，跳过注册并记下（组件文件已释放到 TargetDir）
        If Not File.Exists(regAsmPath) AndAlso Type.GetType("Mono.Runtime") IsNot Nothing Then Log(" 本机运行时（Mono）无 RegAsm，COM 注册未做（VelreDex.dll 已释放到目标目录）", True) : Return True

        If Not File.Exists(regAsmPath) Then
            Log(" 错误: 未找到RegAsm.exe", True)
            Return False
        End If

        ' 使用 "/codebase /tlb:" 注册 VelreDex 并导出类型库
        Dim tlbPath = Path.Combine(TargetDir, "VelreDex.tlb")
        ' /codebase records the DLL's full path in the registry so COM clients can load it from
        ' TargetDir without the GAC. /tlb exports a type library next to the DLL and registers it.
        Dim regAsmInfo As New ProcessStartInfo With {
            .FileName = regAsmPath,
            .Arguments = $"/codebase ""{dllPath}"" /tlb:""{tlbPath}""",
            .CreateNoWindow = True,
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True
        }

        Using regAsmProc = Process.Start(regAsmInfo)
            ' 读取输出
            Dim errorTask = regAsmProc.StandardError.ReadToEndAsync()
            Dim output = regAsmProc.StandardOutput.ReadToEnd()
            regAsmProc.WaitForExit()
            Dim errorOutput = errorTask.Result

            Log($" 退出码: {regAsmProc.ExitCode}", True)
            If Not String.IsNullOrWhiteSpace(output) Then
                ' Output is split on CRLF, CR and LF with empty entries dropped, so each message
                ' is logged as one trimmed line. Lines containing both the "generic" and "type
                ' library exporter" phrases are skipped, which hides RegAsm's notices about
                ' generic types that are not exported to the type library.
                Dim lines = output.Split(New String() {Environment.NewLine, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                For Each line In lines
                    Dim trimmedLine = line.Trim()
                    If String.IsNullOrWhiteSpace(trimmedLine) Then Continue For
                    If trimmedLine.Contains("泛型") AndAlso trimmedLine.Contains("类型库导出程序") Then Continue For
                    Log($" 输出: {trimmedLine}", True)
                Next
            End If

            ' Error-stream lines go through the same filter and are logged as errors, but they do
            ' not affect the result. Only the exit code decides the return value.
            If Not String.IsNullOrWhiteSpace(errorOutput) Then
                Dim lines = errorOutput.Split(New String() {Environment.NewLine, vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                For Each line In lines
                    Dim trimmedLine = line.Trim()
                    If String.IsNullOrWhiteSpace(trimmedLine) Then Continue For
                    If trimmedLine.Contains("泛型") AndAlso trimmedLine.Contains("类型库导出程序") Then Continue For
                    Log($" 错误: {trimmedLine}", True)
                Next
            End If

            Return regAsmProc.ExitCode = 0
        End Using
    End Function


End Class
