Imports System.IO.Compression

''' <summary>
''' Maintains a local software installation and its office-suite environment on Windows. It finds a
''' main directory by scanning fixed drives and judges whether it is complete by counting workbooks
''' under program\.torvevel. When that directory is missing or incomplete, it picks a local or
''' server package (ObsClient items), downloads it if needed and extracts it to a chosen drive root.
''' Copy helpers mirror program\.torvevel to C:\.torvevel and program\workbooks into the main
''' directory without overwriting, and further routines probe the registry and disk for the suite
''' and its VBA module, launch installers, kill blocking processes and open help pages or shell
''' locations. Routines report through the shared XxLog delegate and mostly signal failure by return
''' values rather than exceptions.
''' </summary>
Module XxMaintain
    ''' <summary>xx系统维护日志输出（默认输出到 Debug，可由上层替换）</summary>
    Public XxLog As Action(Of String) = Sub(s) Debug.WriteLine(s)

    ''' <summary>读取系统真实版本（避开 Win10/11 误报），返回如 "Windows 11 (build 22621, 23H2)"</summary>
    Public Function GetOsName() As String
        ' A missing key or any registry error (such as denied access) falls back to the runtime's
        ' version string.
        Try
            Using rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion")
                If rk Is Nothing Then Return Environment.OSVersion.VersionString
                Dim productName = If(rk.GetValue("ProductName")?.ToString(), "Windows")
                Dim build As Integer = 0
                Integer.TryParse(rk.GetValue("CurrentBuildNumber")?.ToString(), build)
                ' The registry ProductName still reads Windows 10 on Windows 11, so builds from
                ' 22000 up are renamed: "Windows 10 Pro" with build 22621 becomes "Windows 11
                ' Pro". A build that fails to parse stays 0 and appears as "build 0".
                If build >= 22000 Then productName = productName.Replace("Windows 10", "Windows 11")
                Dim display = rk.GetValue("DisplayVersion")?.ToString()
                ' Older releases have no DisplayVersion value, so ReleaseId is used in its place.
                If String.IsNullOrEmpty(display) Then display = rk.GetValue("ReleaseId")?.ToString()
                ' In VB a Nothing string compares equal to "", so when neither value exists the
                ' comma part is dropped, giving e.g. "Windows 10 Pro (build 19041)".
                Return productName & " (build " & build & If(display <> "", ", " & display, "") & ")"
            End Using
        Catch
            Return Environment.OSVersion.VersionString
        End Try
    End Function

    ''' <summary>定位昕熙主目录：遍历本地 Fixed 固定磁盘，找 名为"昕熙软件"+其下program子文件夹，不指定具体盘符（检测判断用，无副作用）</summary>
    Public Function FindXxMainDir() As String
        ' Drives are checked in the order GetDrives returns them and the first holding both the
        ' folder and its program subfolder wins; removable, network and not-ready drives are
        ' skipped, so a copy on a USB disk is never found.
        For Each drive In IO.DriveInfo.GetDrives()
            If drive.DriveType <> IO.DriveType.Fixed OrElse Not drive.IsReady Then Continue For
            Dim candidate = IO.Path.Combine(drive.RootDirectory.FullName, "昕熙软件")
            If IO.Directory.Exists(candidate) AndAlso IO.Directory.Exists(IO.Path.Combine(candidate, "program")) Then
                ' The trailing backslash lets callers append names by plain concatenation;
                ' Path.Combine callers work either way.
                Return candidate & "\"
            End If
        Next
        ' Nothing means no main directory exists; EnsureXxMainDir treats that as a fresh install.
        Return Nothing
    End Function

    ''' <summary>环境完善度检查：以 C:\.torvevel 根下工作簿数量判断，超过3个视为完善（无需检查其他内容）</summary>
    Public Function IsTorvevelEnvComplete() As Boolean
        Try
            If Not IO.Directory.Exists("C:\.torvevel\") Then Return False
            ' Only files directly in the root count; the pattern catches .xls, .xlsx, .xlsm and
            ' similar, and subfolders are ignored. Four or more books pass, three or fewer fail.
            Dim bookCount = IO.Directory.GetFiles("C:\.torvevel\", "*.xls*").Length
            XxLog.Invoke("[torvevel] 环境完善度检查：根下工作簿 " & bookCount & " 个（标准：超过 3 个）")
            Return bookCount > 3
        Catch
            ' Any IO error reads as incomplete, so callers lean toward repair rather than skipping
            ' it.
            Return False
        End Try
    End Function

    ''' <summary>确保昕熙主目录存在。若主目录已存在但内容残缺（program\.torvevel 工作簿 ≤3），
    ''' 走完整补全路径（使用本地或下载的安装包并解压）；仅 program\.torvevel 工作簿 >3 才算完全完好。返回是否成功/完好</summary>
    Public Function EnsureXxMainDir(all As List(Of ObsClient.ObsItem)) As Boolean
        Dim partialDir As String = Nothing
        ' The workbook count under program\.torvevel picks one of three outcomes: above 3 returns
        ' at once, a lower count keeps the directory as partialDir to be filled in on its own
        ' drive, and no directory starts a fresh install.
        Dim main = FindXxMainDir()
        If main IsNot Nothing Then
            Dim innerWb As Integer = XxMainWorkbookCount(main)
            If innerWb > 3 Then
                XxLog.Invoke("[主目录] 已存在且完好: " & main)
                Return True
            End If
            XxLog.Invoke("[主目录] 已存在但内容残缺（program\.torvevel 工作簿 " & innerWb & " 个），走安装包补全（已有文件不覆盖）...")
            partialDir = main
        Else
            XxLog.Invoke("[主目录] 未找到昕熙软件主目录，开始准备安装包...")
        End If

        Dim latest As ObsClient.ObsItem = Nothing
        If all IsNot Nothing Then
            ' Packages are server items whose name contains the installer marker and ends in .zip
            ' (case-insensitive); the newest by LastModified is used. With no list or no match the
            ' method returns False before touching the disk.
            Dim pkgList = all.Where(Function(x) x.FileName.Contains("昕熙软件安装包") AndAlso x.FileName.ToLower().EndsWith(".zip")) _
                             .OrderByDescending(Function(x) x.LastModified).ToList()
            If pkgList.Count > 0 Then latest = pkgList(0)
        End If
        If latest Is Nothing Then
            XxLog.Invoke("[主目录] 服务器未找到安装包，请到【下载项目】手动下载")
            Return False
        End If

        '步骤1：先查本地已有的安装包（桌面、下载、临时目录），不旧于服务器最新则跳过下载
        Dim serverDate As Long = 0
        ' The first run of eight digits in the name is read as a YYYYMMDD number, and numbers of
        ' that form compare in the same order as the dates they encode. No such run leaves
        ' serverDate at 0, meaning unknown.
        Dim dm = Text.RegularExpressions.Regex.Match(latest.FileName, "\d{8}")
        If dm.Success Then Long.TryParse(dm.Value, serverDate) '取"昕熙软件安装包YYYYMMDD"里的服务器日期(如20260610)

        Dim localZip As String = Nothing
        Dim localDate As Long = 0
        Dim searchDirs = {Environment.GetFolderPath(Environment.SpecialFolder.Desktop),
                          Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\Downloads",
                          IO.Path.GetTempPath()}
        ' Each folder is scanned only at its top level; an error in one folder is swallowed so the
        ' remaining folders are still searched.
        For Each sd In searchDirs
            Try
                If Not IO.Directory.Exists(sd) Then Continue For
                For Each f In IO.Directory.GetFiles(sd, "*.zip")
                    ' Zips of 10 MB or less (10*1024*1024 = 10,485,760 bytes) are ignored as
                    ' likely partial downloads.
                    If IO.Path.GetFileName(f).Contains("昕熙软件安装包") AndAlso New IO.FileInfo(f).Length > 10 * 1024 * 1024 Then
                        Dim fileDate As Long = 0
                        Dim fdm = Text.RegularExpressions.Regex.Match(IO.Path.GetFileName(f), "\d{8}")
                        If fdm.Success Then Long.TryParse(fdm.Value, fileDate)
                        ' The first qualifying zip is taken and a later one replaces it only with
                        ' a strictly larger date, so an undated zip (0) never displaces an earlier
                        ' find, while a dated one does displace an undated first find.
                        If localZip Is Nothing OrElse fileDate > localDate Then
                            localZip = f
                            localDate = fileDate
                        End If
                    End If
                Next
            Catch
            End Try
        Next

        If localZip IsNot Nothing Then
            ' If either date is unknown the local zip is used as is; otherwise it is kept only
            ' when not older than the server's, and an older one is dropped so the download path
            ' runs.
            If serverDate = 0 OrElse localDate = 0 Then
                XxLog.Invoke("[主目录] 发现本地安装包（跳过下载）：" & localZip)
            ElseIf localDate >= serverDate Then
                XxLog.Invoke("[主目录] 本地安装包(日期" & localDate & ")不旧于服务器最新(日期" & serverDate & ")，跳过下载：" & localZip)
            Else
                XxLog.Invoke("[主目录] 本地安装包(日期" & localDate & ")比服务器最新(日期" & serverDate & ")旧，改从服务器下载最新包")
                localZip = Nothing
            End If
        End If

        '步骤2：确定目标磁盘（已有残缺主目录则用其所在盘，否则选C盘以外剩余空间最大的固定磁盘）
        Dim targetDrive As IO.DriveInfo = Nothing
        ' A partial directory is repaired on its own drive so extraction lands on top of it; if
        ' that drive is not a ready fixed disk, the general choice below applies.
        If partialDir IsNot Nothing Then
            Try
                Dim dr As New IO.DriveInfo(IO.Path.GetPathRoot(partialDir))
                If dr.DriveType = IO.DriveType.Fixed AndAlso dr.IsReady Then targetDrive = dr
            Catch
            End Try
        End If
        If targetDrive Is Nothing Then
            For Each d In IO.DriveInfo.GetDrives()
                If d.DriveType = IO.DriveType.Fixed AndAlso d.IsReady Then
                    If targetDrive Is Nothing Then
                        targetDrive = d
                    Else
                        ' Drive C counts as zero free space in this comparison, so it is chosen
                        ' only when it comes first and no later fixed drive reports free space.
                        ' Example: C with 100 GB then D with 20 GB gives spaceA=0 and spaceB=20
                        ' GB, so D wins.
                        Dim spaceA As Long = If(targetDrive.Name.StartsWith("C"), 0, targetDrive.AvailableFreeSpace)
                        Dim spaceB As Long = If(d.Name.StartsWith("C"), 0, d.AvailableFreeSpace)
                        If spaceB > spaceA Then targetDrive = d
                    End If
                End If
            Next
        End If

        ' Room for the zip plus its extracted content is estimated as four times the package size:
        ' a 500 MB package needs 2000 MB free. The check is made on the target drive even when the
        ' zip itself sits on another drive.
        Dim needMB As Long = CLng(latest.SizeMB * 4)
        If targetDrive.AvailableFreeSpace / 1024 / 1024 < needMB Then
            XxLog.Invoke("[主目录] 磁盘 " & targetDrive.Name & " 剩余空间不足(需约" & needMB & "MB)，请手动处理")
            Return False
        End If

        '步骤3-4：取本地安装包或下载到桌面，解压到目标磁盘根目录
        Dim zipPath As String
        If localZip IsNot Nothing Then
            zipPath = localZip
        Else
            XxLog.Invoke("[主目录] 需联网下载安装包（约" & latest.SizeMB & "MB），请耐心等待…")
            Dim desktop = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            zipPath = IO.Path.Combine(desktop, latest.FileName)
            ' The download lands on the desktop under the server file name, where the local search
            ' above finds it on a later run; a failed download returns False with nothing
            ' extracted.
            If Not ObsClient.DownloadObsFile(latest, zipPath, 1) Then Return False
        End If
        ' Extraction is synchronous and logs rather than throws on failure, so success is judged
        ' only by the directory check that follows. Entries go to the drive root, so the archive
        ' must hold the main folder at its top level for that check to pass.
        ExtractZipChinese(zipPath, targetDrive.RootDirectory.FullName)

        '步骤5：确认主目录已生成
        main = FindXxMainDir()
        ' A fresh install counts as done as soon as the directory is found; a repair also needs
        ' more than 3 workbooks, matching the test at the start.
        Dim repaired As Boolean = partialDir Is Nothing OrElse (main IsNot Nothing AndAlso XxMainWorkbookCount(main) > 3)
        If main IsNot Nothing AndAlso repaired Then
            XxLog.Invoke("[主目录] 已生成: " & main)
            ' Missing standard subfolders are created only after the check succeeds.
            EnsureSubDirs(main)
            Return True
        Else
            XxLog.Invoke("[主目录] 解压后未检测到完整主目录，请确认压缩包内容后手动处理")
            ' The zip is not deleted on any path, which is what allows the next run to reuse it.
            XxLog.Invoke("[主目录] 安装包已保留在 " & zipPath & "，排除问题后再次点击【首次完整配置】将直接使用本地包，无需重新下载")
            Return False
        End If
    End Function

    ''' <summary>主目录 program\.torvevel 下的工作簿数量（目录不存在或读取失败为 0）</summary>
    Private Function XxMainWorkbookCount(main As String) As Integer
        ' Used both before and after extraction in EnsureXxMainDir; only top-level *.xls* files
        ' count, and a missing folder or any error yields 0, which reads as incomplete.
        Try
            Dim cq = IO.Path.Combine(main, "program\.torvevel")
            If IO.Directory.Exists(cq) Then Return IO.Directory.GetFiles(cq, "*.xls*").Length
        Catch
        End Try
        Return 0
    End Function

    '确保program、program\workbooks和program\.cqxx存在，不存在则新建
    Private Sub EnsureSubDirs(mainDir As String)
        ' CreateDirectory builds any missing parents too, so the order is not critical; folders
        ' that already exist and their files are left untouched.
        For Each sub1 In {"program", "program\workbooks", "program\.torvevel"}
            Dim p = IO.Path.Combine(mainDir, sub1)
            If Not IO.Directory.Exists(p) Then IO.Directory.CreateDirectory(p)
        Next
    End Sub

    ''' <summary>更新 C:\.torvevel 文件夹：从主目录下 program\.torvevel 复制到 C:\.torvevel（已有文件不覆盖）</summary>
    Public Sub UpdateTorvevelFolder()
        ' Without a main directory or its program\.torvevel folder the method only logs and
        ' returns, leaving C:\.torvevel unchanged.
        Dim main = FindXxMainDir()
        Dim torvevelSrc As String = ""
        If main IsNot Nothing Then torvevelSrc = IO.Path.Combine(main, "program\.torvevel")
        If torvevelSrc = "" OrElse Not IO.Directory.Exists(torvevelSrc) Then
            XxLog.Invoke("[torvevel] 源目录不存在，请先建立主目录或到【下载项目】下载 torvevel.zip")
            Return
        End If
        ' Existing targets are skipped, so files already in C:\.torvevel, including edited ones,
        ' survive and only missing files are added.
        CopyDirNoOverwrite(torvevelSrc, "C:\.torvevel\")
        XxLog.Invoke("[torvevel] 已更新至 C:\.torvevel\（已有文件未覆盖）")
    End Sub

    '递归复制目录（不覆盖已有文件）
    Private Sub CopyDirNoOverwrite(src As String, dst As String)
        ' Recursion walks the whole tree, creating each target folder before copying into it;
        ' nothing here catches IO errors, so one failed copy stops the rest and propagates to the
        ' caller.
        If Not IO.Directory.Exists(dst) Then IO.Directory.CreateDirectory(dst)
        For Each f In IO.Directory.GetFiles(src)
            Dim target = IO.Path.Combine(dst, IO.Path.GetFileName(f))
            If Not IO.File.Exists(target) Then IO.File.Copy(f, target)
        Next
        For Each d In IO.Directory.GetDirectories(src)
            CopyDirNoOverwrite(d, IO.Path.Combine(dst, IO.Path.GetFileName(d)))
        Next
    End Sub

    ''' <summary>归位所有桌面软件：主目录\program\workbooks 内全部文件复制到主目录（已有不覆盖）</summary>
    Public Sub DeployWorkbooks()
        Dim main = FindXxMainDir()
        ' VB's colon joins statements inside the single-line If, so Return runs only when the
        ' condition holds.
        If main Is Nothing Then XxLog.Invoke("[工作簿] 未找到主目录") : Return
        Dim wb = IO.Path.Combine(main, "program\workbooks")
        If Not IO.Directory.Exists(wb) Then XxLog.Invoke("[工作簿] workbooks 目录不存在") : Return
        Dim count As Integer = 0
        ' Only files directly in workbooks are copied, not subfolders; count rises only for files
        ' actually copied, so a rerun reports 0 once everything is in place.
        For Each f In IO.Directory.GetFiles(wb)
            Dim target = IO.Path.Combine(main, IO.Path.GetFileName(f))
            If Not IO.File.Exists(target) Then IO.File.Copy(f, target) : count += 1
        Next
        XxLog.Invoke("[工作簿] 归位完成，复制 " & count & " 个文件至主目录")
    End Sub

    ''' <summary>检测本机 WPS VBA 状态：0=未找到WPS，1=有VBA，2=无VBA（新电脑未安装VBA模块），-1=检测异常</summary>
    Public Function DetectWpsVbaState() As Integer
        Try
            ' An absent suite returns 0 before any VBA probe runs.
            If LocateWpsInstallRoot() Is Nothing Then Return 0 '无wps

            '注册表卸载项裸名"Microsoft Visual Basic for Application 7"等命中即有VBA
            Dim hitUninstall = ScanUninstallEntries(Function(n) Text.RegularExpressions.Regex.IsMatch(n, "visual basic for application\s+7\d*\b", Text.RegularExpressions.RegexOptions.IgnoreCase))
            If hitUninstall IsNot Nothing Then Return 1

            '卸载项未命中→再查VBA模块文件（覆盖x86/x64两个Common Files路径）
            Dim pf86 = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
            Dim pf = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            Dim vbaFiles As New List(Of String) From {
                IO.Path.Combine(pf86, "Common Files\Microsoft Shared\VBA\VBA7\VBE7.DLL"),
                IO.Path.Combine(pf86, "Common Files\Microsoft Shared\VBA\VBA7\VBE6EXT.OLB")}
            ' In a 32-bit process both folder calls return the same x86 path, so the second pair
            ' is added only when the paths differ, avoiding duplicate probes.
            If pf86 <> pf Then
                vbaFiles.Add(IO.Path.Combine(pf, "Common Files\Microsoft Shared\VBA\VBA7\VBE7.DLL"))
                vbaFiles.Add(IO.Path.Combine(pf, "Common Files\Microsoft Shared\VBA\VBA7\VBE6EXT.OLB"))
            End If
            For Each p In vbaFiles
                If IO.File.Exists(p) Then Return 1
            Next
            ' Reaching here means neither an uninstall entry nor any module file was found: the
            ' suite is present but has no VBA.
            Return 2
        Catch ex As Exception
            XxLog.Invoke("[WPS检测] 异常: " & ex.Message)
            ' -1 keeps a failed probe distinct from a real absence.
            Return -1
        End Try
    End Function

    '注册表卸载项
    Public Class UninstallEntry
        ''' <summary>
        ''' Convert.ToString turns a missing registry value into an empty string, so fields filled
        ''' by ScanUninstallEntries are never Nothing.
        ''' </summary>
        Public DisplayName As String = ""
        Public UninstallString As String = ""
        Public InstallLocation As String = ""
    End Class

    ''' <summary>扫描注册表x64/x86两视图×LocalMachine/CurrentUser两卸载根，返回首个DisplayName命中predicate的条目（并收集其UninstallString）</summary>
    Public Function ScanUninstallEntries(predicate As Func(Of String, Boolean)) As UninstallEntry
        ' Search order is LocalMachine 64-bit, LocalMachine 32-bit, CurrentUser 64-bit,
        ' CurrentUser 32-bit; the first entry whose non-empty DisplayName passes the predicate is
        ' returned, and Nothing means no match anywhere.
        For Each loc As Microsoft.Win32.RegistryHive In {Microsoft.Win32.RegistryHive.LocalMachine, Microsoft.Win32.RegistryHive.CurrentUser}
            For Each view In {Microsoft.Win32.RegistryView.Registry64, Microsoft.Win32.RegistryView.Registry32}
                Dim root As Microsoft.Win32.RegistryKey = Nothing
                Try
                    root = Microsoft.Win32.RegistryKey.OpenBaseKey(loc, view)
                    Using sk = root.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall")
                        ' Continue For here moves on to the next registry view, and the Finally
                        ' still disposes the base key.
                        If sk Is Nothing Then Continue For
                        For Each nm In sk.GetSubKeyNames()
                            Using k = sk.OpenSubKey(nm)
                                If k Is Nothing Then Continue For
                                Dim dn = Convert.ToString(k.GetValue("DisplayName"))
                                ' Entries without a DisplayName are skipped before the predicate
                                ' runs, so predicates never receive an empty string.
                                If dn = "" OrElse Not predicate(dn) Then Continue For
                                Return New UninstallEntry With {.DisplayName = dn, .UninstallString = Convert.ToString(k.GetValue("UninstallString")), .InstallLocation = Convert.ToString(k.GetValue("InstallLocation"))}
                            End Using
                        Next
                    End Using
                Catch
                Finally
                    ' Runs on every exit, including the early Return; errors opening a hive or
                    ' view are swallowed so the scan moves on.
                    If root IsNot Nothing Then root.Dispose()
                End Try
            Next
        Next
        Return Nothing
    End Function

    '定位已安装的WPS Office根目录（先按卸载项DisplayName含wps office匹配，再回退到金山旧注册表键与默认安装路径）
    Public Function LocateWpsInstallRoot() As String
        ' First source: an uninstall entry naming the suite, accepted only if its InstallLocation
        ' exists on disk.
        Dim entry = ScanUninstallEntries(Function(n) n.ToLower().Contains("wps office"))
        If entry IsNot Nothing AndAlso entry.InstallLocation <> "" AndAlso IO.Directory.Exists(entry.InstallLocation) Then Return entry.InstallLocation
        '回退：金山旧注册表键
        For Each view In {Microsoft.Win32.RegistryView.Registry64, Microsoft.Win32.RegistryView.Registry32}
            Dim sub1 As Microsoft.Win32.RegistryKey = Nothing
            Try
                ' Second source: each subkey's InstallRoot under the older vendor key, in both
                ' registry views; the first folder that exists wins.
                sub1 = Microsoft.Win32.RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, view).OpenSubKey("SOFTWARE\Kingsoft\Office")
                If sub1 IsNot Nothing Then
                    For Each nm In sub1.GetSubKeyNames()
                        Using k = sub1.OpenSubKey(nm)
                            If k Is Nothing Then Continue For
                            Dim p = Convert.ToString(k.GetValue("InstallRoot"))
                            If p <> "" AndAlso IO.Directory.Exists(p) Then Return p
                        End Using
                    Next
                End If
            Catch
            Finally
                If sub1 IsNot Nothing Then sub1.Dispose()
            End Try
        Next
        ' Last resort is the per-user default folder under LocalApplicationData; Nothing means
        ' none of the three sources yielded an existing folder.
        Dim def = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Kingsoft\WPS Office")
        If IO.Directory.Exists(def) Then Return def
        Return Nothing
    End Function

    ''' <summary>安装wps2019vba（一键补全VBA用）</summary>
    Public Function InstallWpsVba(all As List(Of ObsClient.ObsItem)) As Boolean
        Dim exePath As String = Nothing
        Dim main = FindXxMainDir()
        ' An installer already present in the main directory's program folder is used without any
        ' download.
        If main IsNot Nothing Then
            Dim p = IO.Path.Combine(main, "program\wps2019vba.exe")
            If IO.File.Exists(p) Then exePath = p
        End If
        If exePath Is Nothing Then
            Dim latest As ObsClient.ObsItem = Nothing
            ' Unlike the other lookups, the first matching server item is taken, with no ordering
            ' by date.
            If all IsNot Nothing Then latest = all.Where(Function(x) x.FileName.ToLower().Contains("wps2019vba")).FirstOrDefault()
            If latest Is Nothing Then XxLog.Invoke("[wpsVba] 服务器未找到 wps2019vba") : Return False
            Dim dl = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) & "\Downloads"
            ' Falls back to the desktop when the Downloads folder is absent.
            If Not IO.Directory.Exists(dl) Then dl = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            exePath = IO.Path.Combine(dl, latest.FileName)
            If Not ObsClient.DownloadObsFile(latest, exePath, 1) Then Return False
        End If
        ' True here means only that the installer was launched.
        Return RunInstaller(exePath, "wps2019vba")
    End Function

    ''' <summary>安装WPS15374补丁</summary>
    Public Function InstallWps15374(all As List(Of ObsClient.ObsItem)) As Boolean
        Dim latest As ObsClient.ObsItem = Nothing
        If all IsNot Nothing Then
            ' Any server file whose name contains 15374 qualifies, and the newest by LastModified
            ' wins.
            latest = all.Where(Function(x) x.FileName.Contains("15374")).OrderByDescending(Function(x) x.LastModified).FirstOrDefault()
        End If
        If latest Is Nothing Then XxLog.Invoke("[WPS15374] 服务器未找到安装包") : Return False
        ' Downloaded into the temp folder on every call; no earlier copy is looked for.
        Dim dlDir As String = IO.Path.GetTempPath()
        Dim p = IO.Path.Combine(dlDir, latest.FileName)
        If Not ObsClient.DownloadObsFile(latest, p, 1) Then Return False
        Return RunInstaller(p, "WPS 15374")
    End Function

    ''' <summary>
    ''' Starts the file through the shell and returns without waiting, so True means the process
    ''' launched, not that the install finished; False comes only from a launch exception such as a
    ''' missing file or a declined elevation prompt.
    ''' </summary>
    Private Function RunInstaller(exePath As String, name As String) As Boolean
        Try
            XxLog.Invoke("[安装] 开始安装 " & name & "，如出现安装向导请按提示完成...")
            Dim psi As New ProcessStartInfo(exePath) With {.UseShellExecute = True}
            Process.Start(psi)
            XxLog.Invoke("[安装] " & name & " 安装程序已启动，完成后请重新检测确认")
            Return True
        Catch ex As Exception
            XxLog.Invoke("[安装] " & name & " 启动失败: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>打开"取消沙箱保护文件夹控制"的官网图文帮助页</summary>
    Public Sub OpenWpsSandboxHelp()
        Try
            ' Opened through the shell so the default browser handles the page; a failure is only
            ' logged.
            Process.Start(New ProcessStartInfo("https://vendor.example/article.php?id=52") With {.UseShellExecute = True})
            XxLog.Invoke("[wps沙箱] 已打开取消沙箱保护的图文帮助页")
        Catch ex As Exception
            XxLog.Invoke("[wps沙箱] 打开帮助页失败: " & ex.Message)
        End Try
    End Sub

    ''' <summary>禁止WPS自动更新：打开图文帮助页，协助用户在系统设置里设置（可能需要管理员权限）</summary>
    Public Sub RestrictWpsUpgrade()
        ' The address is kept in a variable so the failure message can show it for manual entry.
        Dim url As String = "https://vendor.example/article.php?id=54"
        Try
            Process.Start(New ProcessStartInfo() With {.FileName = url, .UseShellExecute = True})
            XxLog.Invoke("[WPS升级] 已打开图文帮助页，请按页面步骤设置")
        Catch ex As Exception
            XxLog.Invoke("[WPS升级] ✘ 打开帮助页失败：" & ex.Message & "，可手动访问 " & url)
        End Try
    End Sub

    ''' <summary>关闭chrome/excel/wps全家（userConfirm时先询问用户）。返回是否全部成功</summary>
    Public Function KillTargetProcesses(userConfirm As Boolean) As Boolean
        ' Targets cover a browser, its automation driver and spreadsheet and office-suite
        ' processes; GetProcessesByName matches names without the .exe extension.
        Dim targets = New String() {"chrome", "chromedriver", "excel", "wps", "et", "wpp", "wpsoffice", "ket"}
        Dim procs = New List(Of Process)()
        For Each t In targets
            procs.AddRange(Process.GetProcessesByName(t))
        Next
        procs = procs.Distinct().ToList()
        If procs.Count = 0 Then Return True '无进程运行

        If userConfirm Then
            Dim names = New List(Of String)()
            For Each p In procs
                ' The prompt lists each process name once, even when several instances are
                ' running.
                If Not names.Contains(p.ProcessName) Then names.Add(p.ProcessName)
            Next
            Dim dr = MessageBox.Show("以下程序正在运行，需要关闭后继续：" & vbCrLf & String.Join(", ", names.ToArray()) & vbCrLf & vbCrLf & "是否立即关闭？", "关闭占用程序", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            ' Declining the prompt is the only path that returns False.
            If dr <> DialogResult.Yes Then Return False
        End If

        For Each p In procs
            Try
                ' Each process gets up to 3 seconds to exit before the next is killed; kill errors
                ' (already exited, access denied) are ignored and the method still returns True.
                p.Kill()
                p.WaitForExit(3000)
            Catch
            End Try
        Next
        Return True
    End Function

    ''' <summary>调用 VelreDex 的 EnvCheck 做验证检测（鉴权/系统信息，手工调试接口）</summary>
    Public Function VerificationTest() As Object
        Dim msg As String = ""
        Try
            Dim helper As New VelreDex.ApiHelper.ApiHelper()
            ' Any failure of the call, including a method missing from an older library, becomes
            ' the message text instead of propagating.
            msg = helper.EnvCheck("昕熙小助理", Nothing, 0, True)
        Catch ex As Exception
            msg = "验证检测执行失败：" & ex.Message & vbCrLf & "若提示找不到 EnvCheck，请先更新 VelreDex.dll 到最新版再试。"
        End Try

        '在UI线程弹窗
        Dim mainForm As Form = Nothing
        Try
            ' The first open form, if any, serves as both owner and UI-thread anchor.
            If Application.OpenForms.Count > 0 Then mainForm = Application.OpenForms(0)
        Catch
        End Try
        ' Off the UI thread, with a form that has a handle, the box is marshalled to that form's
        ' thread via Invoke, which blocks until it closes; otherwise it is shown on the current
        ' thread without an owner.
        If mainForm IsNot Nothing AndAlso mainForm.IsHandleCreated AndAlso mainForm.InvokeRequired Then
            mainForm.Invoke(New Action(Sub() MessageBox.Show(mainForm, msg, "验证检测", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)))
        Else
            MessageBox.Show(msg, "验证检测", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End If
        ' Always returns True; the result reaches the user only through the message box.
        Return True
    End Function

    ''' <summary>清理内嵌浏览器（SWWebView2）残留进程，使其可重新打开。
    ''' 走 BusinessRunner.CloseEmbedBrowser 的正常释放（关窗+停线程回收），再扫描 WebView2Data（torvevel）/ SWWebView2\UserData（SW）路径的残留 msedgewebview2 并强杀</summary>
    Public Function KillEmbedBrowserProcesses() As Boolean
        XxLog.Invoke("[内嵌浏览器] 开始清理…")
        '一、走正常释放（解除.cqxx文件占用、使其可正常重启）
        Try
            ' Orderly shutdown comes first so file locks are released; an exception there is
            ' logged and the forced scan still runs.
            If BusinessRunner.CloseEmbedBrowser() Then XxLog.Invoke("[内嵌浏览器] 已走正常释放（窗口关闭/线程回收）")
        Catch ex As Exception
            XxLog.Invoke("[内嵌浏览器] 正常释放异常: " & ex.Message)
        End Try
        '二、扫描残留（userDataFolder路径包含 WebView2Data 或 SWWebView2\UserData）
        Dim dirs As String() = {".torvevel\xxfile\WebView2Data", "SWWebView2\UserData"}
        Dim killed As Integer = 0
        Try
            ' WMI via System.Management lists the command line of every WebView2 runtime process;
            ' only those containing one of the two user-data folder fragments, compared
            ' case-insensitively, are killed, so other programs' WebView2 instances keep running.
            Using searcher As Management.ManagementObjectSearcher = New Management.ManagementObjectSearcher("Select ProcessId, CommandLine From Win32_Process Where Name = 'msedgewebview2.exe'")
                For Each obj As Management.ManagementObject In searcher.Get()
                    Dim cmdLine As String = ""
                    Try
                        cmdLine = Convert.ToString(obj("CommandLine"))
                    Catch
                    End Try
                    ' CommandLine can be unreadable or empty, for example for processes the
                    ' current user cannot inspect, and such processes are skipped rather than
                    ' killed.
                    If cmdLine = "" Then Continue For
                    Dim hit As Boolean = False
                    For Each d In dirs
                        If cmdLine.IndexOf(d, StringComparison.OrdinalIgnoreCase) >= 0 Then hit = True : Exit For
                    Next
                    If Not hit Then Continue For
                    Dim pid As Integer = 0
                    Try
                        pid = Convert.ToInt32(obj("ProcessId"))
                    Catch
                        Continue For
                    End Try
                    Try
                        Dim p = Process.GetProcessById(pid)
                        ' A process that exits between the query and this call throws; the error
                        ' is logged per PID without stopping the loop.
                        p.Kill()
                        killed += 1
                        XxLog.Invoke("[内嵌浏览器] 已结束残留进程 PID=" & pid.ToString())
                    Catch ex As Exception
                        XxLog.Invoke("[内嵌浏览器] PID=" & pid.ToString() & " 结束失败: " & ex.Message)
                    End Try
                Next
            End Using
        Catch ex As Exception
            XxLog.Invoke("[内嵌浏览器] 进程扫描异常: " & ex.Message)
        End Try
        ' killed counts only successful kills; the method returns True regardless.
        If killed = 0 Then
            XxLog.Invoke("[内嵌浏览器] 无残留进程（清理完成，可正常重启内嵌浏览器）")
        Else
            XxLog.Invoke("[内嵌浏览器] 清理完成，共结束 " & killed.ToString() & " 个残留进程（可正常重启内嵌浏览器）")
        End If
        Return True
    End Function

    ''' <summary>常见位置的分发打开（cqxx路径、运行环境帮助、Windows安全中心、关于本机、卸载程序包、默认程序）</summary>
    Public Sub OpenCommonPlace(name As String)
        Try
            ' Names must match the UI labels exactly; several labels map to the same target, and
            ' an unknown name is only logged.
            Select Case name
                Case "官方网站", "官网下载中心", "wps下载中心"
                    Process.Start(New ProcessStartInfo("https://vendor.example/") With {.UseShellExecute = True})
                Case "官网帮助中心", "运行环境帮助"
                    Process.Start(New ProcessStartInfo("https://vendor.example/article.php?id=52") With {.UseShellExecute = True})
                Case "昕熙软件主目录"
                    Dim mainDir = FindXxMainDir()
                    ' Folders open in Explorer only after an existence check; otherwise a log line
                    ' explains why nothing opened.
                    If mainDir IsNot Nothing Then Process.Start("explorer.exe", mainDir) Else XxLog.Invoke("[位置] 未找到主目录")
                Case "cqxx路径"
                    If IO.Directory.Exists("C:\.torvevel\") Then Process.Start("explorer.exe", "C:\.torvevel\") Else XxLog.Invoke("[位置] C:\.torvevel 不存在")
                Case "下载文件夹"
                    ' shell: and ms-settings: targets let Windows resolve per-user folders and
                    ' Settings pages itself.
                    Process.Start("explorer.exe", "shell:Downloads")
                Case "桌面"
                    Process.Start("explorer.exe", "shell:Desktop")
                Case "最近使用的文件"
                    Process.Start("explorer.exe", "shell:Recent")
                Case "Windows安全中心"
                    Process.Start("ms-settings:windowsdefender")
                Case "关于本机"
                    Process.Start("ms-settings:about")
                Case "卸载程序面板"
                    Process.Start("appwiz.cpl")
                Case "设置默认应用"
                    Process.Start("ms-settings:defaultapps")
                Case Else
                    XxLog.Invoke("[位置] 未知位置: " & name)
            End Select
        Catch ex As Exception
            XxLog.Invoke("[位置] 打开 " & name & " 失败: " & ex.Message)
        End Try
    End Sub

    ''' <summary>解压zip到目录（覆盖同名文件，GB2312编码防乱码，winrar常见压缩）</summary>
    Public Sub ExtractZipChinese(zipPath As String, destDir As String)
        Try
            If Not IO.Directory.Exists(destDir) Then IO.Directory.CreateDirectory(destDir)
            ' Extraction runs on a dedicated STA thread and Join blocks the caller until it
            ' finishes, so the call is synchronous for EnsureXxMainDir.
            Dim t As New Threading.Thread(Sub() ExtractZipSta(zipPath, destDir))
            t.SetApartmentState(Threading.ApartmentState.STA)
            t.Start()
            t.Join()
        Catch ex As Exception
            ' Only thread start failures land here; extraction errors are logged inside
            ' ExtractZipSta.
            XxLog.Invoke("[解压] 线程异常: " & ex.Message)
        End Try
    End Sub

    Private Sub ExtractZipSta(zipPath As String, destDir As String)
        Try
            If Not IO.Directory.Exists(destDir) Then IO.Directory.CreateDirectory(destDir)
            '【校验】zip须以'PK'开头
            If Not IsValidZipFile(zipPath) Then
                XxLog.Invoke("[解压] 文件不是有效zip（PK头校验失败），可能下载不完整: " & zipPath)
                Return
            End If

            Dim fileCount As Integer = 0
            '【重试≤10次】应对文件被其他程序占用等偶发IOException，每次间隔800ms
            For attempt = 1 To 10
                Try
                    Using fs As New IO.FileStream(zipPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                        ' Entry names stored without the UTF-8 flag are decoded as GB2312, so
                        ' Chinese names from such archivers come out intact.
                        Using archive As New IO.Compression.ZipArchive(fs, IO.Compression.ZipArchiveMode.Read, False, System.Text.Encoding.GetEncoding("GB2312"))
                            Dim totalCount = archive.Entries.Count
                            XxLog.Invoke("[解压] 开始解压 " & totalCount & " 个条目…")
                            For Each entry In archive.Entries
                                ' Each target path is normalised and kept only if it stays under
                                ' destDir; entries such as ..\x that would resolve outside are
                                ' skipped.
                                Dim destPath = IO.Path.GetFullPath(IO.Path.Combine(destDir, entry.FullName))
                                If Not destPath.StartsWith(IO.Path.GetFullPath(destDir), StringComparison.OrdinalIgnoreCase) Then Continue For
                                ' Folder entries end in / and have an empty Name; they only create
                                ' directories.
                                If entry.FullName.EndsWith("/") OrElse entry.Name = "" Then
                                    If Not IO.Directory.Exists(destPath) Then IO.Directory.CreateDirectory(destPath)
                                Else
                                    Dim dir = IO.Path.GetDirectoryName(destPath)
                                    If Not IO.Directory.Exists(dir) Then IO.Directory.CreateDirectory(dir)
                                    ' Existing files with the same path are overwritten.
                                    entry.ExtractToFile(destPath, True)
                                    fileCount += 1
                                End If
                            Next
                        End Using
                    End Using
                    XxLog.Invoke("[解压] " & IO.Path.GetFileName(zipPath) & " → " & destDir & "（文件 " & fileCount & " 项）")
                    Return
                Catch ex As IO.IOException
                    ' IO failures on attempts 1 to 9 log, wait 800 ms and reopen the archive from
                    ' the start, so up to 9 × 800 = 7200 ms is spent waiting; the 10th rethrows to
                    ' the outer handler, which only logs. Other exception types get no retry.
                    If attempt = 10 Then Throw
                    XxLog.Invoke("[解压] 文件被占用，第" & attempt & "次重试…")
                    Threading.Thread.Sleep(800)
                End Try
            Next
        Catch ex As Exception
            XxLog.Invoke("[解压] 失败: " & ex.Message)
        End Try
    End Sub

    ''' <summary>zip文件头第1-2字节是 0x50 0x4B（ASCII "PK"）=有效zip。校验下载是否完整/未损坏</summary>
    Private Function IsValidZipFile(path As String) As Boolean
        Try
            Using fs As IO.FileStream = IO.File.OpenRead(path)
                Dim hdr(3) As Byte
                ' Four bytes are read but only the first two are compared; a file shorter than
                ' four bytes, or one that cannot be opened, is rejected.
                If fs.Read(hdr, 0, 4) < 4 Then Return False
                Return (hdr(0) = &H50 AndAlso hdr(1) = &H4B)
            End Using
        Catch
            Return False
        End Try
    End Function

    '开发测试机器：已启用网卡MAC含 17B82D23A0 且运行自身非版本化下载（程序文件名不带日期）
    Public Function IsDevTestMachine() As Boolean
        Try
            Dim macHex As String = ""
            ' Addresses of all interfaces that are up are concatenated, uppercased and stripped of
            ' non-hex characters before the substring test.
            For Each ni In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                If ni.OperationalStatus <> Net.NetworkInformation.OperationalStatus.Up Then Continue For
                macHex &= ni.GetPhysicalAddress().ToString()
            Next
            macHex = Text.RegularExpressions.Regex.Replace(macHex.ToUpper(), "[^0-9A-F]", "")
            If macHex.Contains("17B82D23A0") = False Then Return False
            '自身非版本化下载：程序主文件名不带安装包日期（不含8位数字）
            Dim selfName As String = IO.Path.GetFileName(Process.GetCurrentProcess().MainModule.FileName)
            If Text.RegularExpressions.Regex.IsMatch(selfName, "\d{8}") Then Return False
            Return True
        Catch
            Return False
        End Try
    End Function
End Module
