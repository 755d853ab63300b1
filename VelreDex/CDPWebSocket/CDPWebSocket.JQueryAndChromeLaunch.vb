' Reads HTML tables from a browser page driven over the DevTools protocol, and keeps a local
' debug-mode Chrome running and reachable. BuildJsCode emits one self-contained script that reads
' a table either through the Bootstrap-Table jQuery plugin or straight from the DOM, optionally
' inside an iframe, and returns JSON text. The plugin path needs jQuery, which EnsureJQuery probes
' for and injects, caching success per target and frame. FindChromePathRobust looks for chrome.exe
' in running processes, the registry, PATH, fixed folders and WMIC, in that order.
' EnsureChromeRunning validates or rebuilds a desktop shortcut and launches it. When the debug
' port answers but reports no page tabs, it uses KillChromeDebugProcesses, WaitPortRelease and
' IsPortOpen to clear the stuck browser and launch again.
Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Management
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket


    '当前 iframe 选择器（用于智能切换）

#Region "附加方法：强化jq"
    ' 构造JS代码的辅助方法
    ' 优化点：进一步提升执行逻辑的健壮性
    Private Function BuildJsCode(ByVal selSafe As String, ByVal partLower As String, ByVal allowJson As String, ByVal useTitleTxt As String, ByVal mode As TableExportMode, ByVal isFrame As Boolean, Optional ByVal frameSel As String = Nothing, Optional ByVal No2 As Integer = 1, Optional ByVal No2_所有行1选中行2 As String = "") As String
        ' No2 of 1 calls the plugin's getData, which returns all rows. Any other value calls
        ' getSelections, which returns the checked rows only. Only the AllData branch uses fn.
        Dim fn As String = If(No2 = 1, "getData", "getSelections")
        Dim sb As New StringBuilder()
        ' 优化1：将允许字段转换为安全的JSON格式，避免引号转义问题
        Dim allowJsonSafe = allowJson.Replace("""", "'")
        ' AllData reads rows from the Bootstrap-Table instance through jQuery, so jQuery must be
        ' present in the page. This branch does not use isFrame, frameSel or useTitleTxt, and it
        ' queries the top document.
        If mode = TableExportMode.AllData Then
            ' 优化2：直接使用更高效的表格数据获取方式，避免iframe查询，使用全局查询，同时避免重复计算
            sb.AppendLine("(function(){")
            sb.AppendLine("try{")
            ' 优化3：使用更严格的选择器验证，确保找到的是表格元素，并缓存引用提升性能
            sb.Append(" var tbl=$(`").Append(selSafe).Append("`).eq(0);").AppendLine()
            sb.AppendLine(" if(!tbl.length) throw 'table not found';")
            ' The plugin keeps its instance under the 'bootstrap.table' data key, so a plain table
            ' is rejected here before any plugin method is called.
            sb.AppendLine(" if(!tbl.data('bootstrap.table')) throw 'not a Bootstrap-Table';")
            sb.AppendLine(" var data=tbl.bootstrapTable('" & fn & "');")
            sb.AppendLine(" var headers=[]; var opts=tbl.bootstrapTable('getOptions');")
            ' Only the first header row (columns[0]) is read, and columns without a field are
            ' skipped.
            sb.AppendLine(" if(opts&&opts.columns){ opts.columns[0].forEach(function(col){")
            sb.AppendLine(" if(col.field) headers.push({field:col.field,title:col.title||col.field});")
            sb.AppendLine(" }); }")
            sb.AppendLine(" var allowFld=").Append(allowJsonSafe).AppendLine(";")
            ' Example: with columns id and name, and allowFld ['name','age'], headers become
            ' [name] plus an added {field:'age',title:'age'}. Each row is then rebuilt as {name:…,
            ' age:''}. Requested fields missing from the data come out as empty strings, in
            ' allowFld order.
            sb.AppendLine(" if(allowFld.length>0){")
            sb.AppendLine(" headers=headers.filter(function(h){ return allowFld.indexOf(h.field)!==-1; });")
            sb.AppendLine("   allowFld.forEach(function(f){")
            sb.AppendLine("     var hit=headers.some(function(h){ return h.field===f; });")
            sb.AppendLine("     if(!hit) headers.push({field:f,title:f});")
            sb.AppendLine("   });")
            ' 优化7：使用更安全的方式过滤body数据，只保留需要的字段
            sb.AppendLine(" data=data.map(function(row){")
            sb.AppendLine(" var filtered={};")
            sb.AppendLine(" allowFld.forEach(function(field){")
            sb.AppendLine("   filtered[field]=row.hasOwnProperty(field)?row[field]:'';")
            sb.AppendLine(" });")
            sb.AppendLine(" return filtered;")
            sb.AppendLine(" });")
            sb.AppendLine(" }")
            ' partLower is compared as a quoted JS string. 'header' returns only the headers and
            ' 'body' only the rows. Anything else returns the combined object, whose total is the
            ' row count.
            sb.Append(" if('").Append(partLower).Append("'==='header') return JSON.stringify(headers);").AppendLine()
            sb.Append(" if('").Append(partLower).Append("'==='body') return JSON.stringify(data);").AppendLine()
            sb.Append(" return JSON.stringify({headers:headers,rows:data,total:data.length});").AppendLine()
            sb.AppendLine("}catch(e){ return JSON.stringify({error:e.message}); }")
            sb.AppendLine("})()")
            Return sb.ToString()
        Else
            ' -------------------- 3/18 优化：使用更健壮的循环和错误处理 --------------------
            sb.AppendLine("(function(){")
            ' Inside the iframe wrapper below, __doc is the frame's document, so every query in
            ' this script runs against the frame instead of the top page; elsewhere it is document.
            sb.AppendLine("var doc=(typeof __doc!=='undefined'&&__doc)||document;")
            sb.AppendLine("var allowFld=").Append(allowJsonSafe).AppendLine(";")
            ' useTitleTxt is spliced in as a bare expression and should be true or false. true
            ' takes each title from the th text; false reuses the field name.
            sb.AppendLine("var useTitle=").Append(useTitleTxt).AppendLine(";")
            sb.Append("var part='").Append(partLower).AppendLine("';")
            sb.AppendLine("try{")
            ' Here the selector sits inside single quotes, so any single quotes in it must already
            ' be escaped. Only the first matching element is used.
            sb.Append(" var tbl=doc.querySelector('").Append(selSafe).Append("'); if(!tbl) throw 'table not found';").AppendLine()
            If mode = TableExportMode.AllDom Then
                sb.AppendLine(" var ths=Array.from(tbl.querySelectorAll('thead tr:first-child th'));")
            Else
                sb.AppendLine(" var ths=Array.from(tbl.querySelectorAll('thead tr:first-child th'));")
                ' A column counts as visible when its th has an offsetParent (no display:none
                ' ancestor) and its own computed display is not none. The surviving indexes are
                ' what link headers to cell positions.
                sb.AppendLine(" var visIdx=[]; ths.forEach(function(th,i){")
                sb.AppendLine(" if(th.offsetParent!==null && doc.defaultView.getComputedStyle(th).display!=='none') visIdx.push(i);")
                sb.AppendLine(" });")
                sb.AppendLine(" if(visIdx.length===0) throw 'no visible column';")
            End If
            sb.AppendLine(" var headers=[];")
            If mode = TableExportMode.AllDom Then
                sb.AppendLine(" ths.forEach(function(th,i){")
            Else
                sb.AppendLine(" visIdx.forEach(function(i){")
            End If
            ' Headers without data-field get a positional name; for example the third column
            ' becomes col_2. allowFld is then matched against these names.
            sb.AppendLine(" var field=ths[i].getAttribute('data-field')||'col_'+i;")
            sb.Append(" if(allowFld.length>0 && allowFld.indexOf(field)===-1) return;").AppendLine()
            ' __idx keeps the original column index, so each row picks the matching td even after
            ' hidden or disallowed columns are skipped. It also appears in the returned header
            ' JSON.
            sb.AppendLine(" headers.push({field:field, title:useTitle?ths[i].textContent.trim():field, __idx:i});")
            sb.AppendLine(" });")
            ' Requested fields with no matching column are added without __idx. tds[undefined] is
            ' then undefined, so rows never get that key.
            sb.AppendLine(" if(allowFld.length>0){ allowFld.forEach(function(f){")
            sb.AppendLine(" var hit=headers.some(function(h){ return h.field===f; });")
            sb.AppendLine(" if(!hit) headers.push({field:f,title:f});")
            sb.AppendLine(" }); }")
            ' 优化10：将body生成逻辑与header生成逻辑分离，优化筛选逻辑
            sb.AppendLine(" if(part==='all'||part==='body'){")
            ' Rows are collected only for 'all' or 'body'. For 'header', rows is never built or
            ' read.
            sb.AppendLine(" var rows=[]; var trs=Array.from(tbl.querySelectorAll('tbody tr'));")
            sb.AppendLine(" trs.forEach(function(tr){")
            sb.AppendLine(" var tds=Array.from(tr.querySelectorAll('td')); var row={};")
            If mode = TableExportMode.AllDom Then
                ' Cells are matched purely by position among the row's td elements. A row with
                ' fewer tds than a header's index simply lacks that key.
                sb.AppendLine(" headers.forEach(function(h){ var td=tds[h.__idx]; if(td) row[h.field]=td.textContent.trim(); });")
            Else
                sb.AppendLine(" headers.forEach(function(h){ var td=tds[h.__idx]; if(td) row[h.field]=td.textContent.trim(); });")
            End If
            ' Rows in which no header matched a cell are dropped, so a tbody with only empty rows
            ' yields an empty list.
            sb.AppendLine(" if(Object.keys(row).length>0) rows.push(row);")
            sb.AppendLine(" });")
            sb.AppendLine(" }")
            sb.Append(" if(part==='header') return JSON.stringify(headers);").AppendLine()
            sb.Append(" if(part==='body') return JSON.stringify(rows);").AppendLine()
            sb.Append(" return JSON.stringify({headers:headers,rows:rows,total:rows.length});").AppendLine()
            sb.AppendLine(" }catch(e){return JSON.stringify({error:e.message});}")
            sb.AppendLine("})()")
            ' The iframe wrapper defines __doc from the frame's contentWindow and returns whatever
            ' the inner function returns. The inner script reaches __doc through the enclosing
            ' scope.
            If isFrame Then
                Dim sb2 As New StringBuilder()
                sb2.AppendLine("(function(){")
                ' frameSel is inserted raw as the querySelector argument, so the caller must pass
                ' a quoted JS string literal such as '#main'. Reading contentWindow.document
                ' requires a same-origin frame.
                sb2.Append("var iframe=document.querySelector(").Append(frameSel).Append(");").AppendLine()
                sb2.AppendLine("if(!iframe||!iframe.contentWindow) return JSON.stringify({error:'iframe not found'});")
                sb2.AppendLine("var __doc=iframe.contentWindow.document;")
                sb2.Append("return ").Append(sb.ToString()).AppendLine()
                sb2.AppendLine("})()")
                Return sb2.ToString()
            Else
                Return sb.ToString()
            End If
        End If
    End Function
    ' 优化点：增加超时控制
    Private Sub EnsureJQuery()
        ' 使用 TargetId + 帧编号 联合标识，杜绝注入旧实例后新实例误判已注入、跳过注入却无 jQuery 的情况
        Dim jqKey As String = _targetId & "|" & _currentFrameSelector
        ' _jqueryOkKey is written only after a check returns exactly true. After a failed
        ' injection it stays unchanged, so the next call probes again.
        If jqKey = _jqueryOkKey Then Return
        Dim checkJs As String = "typeof jQuery === 'function'"
        ' 先快速检查：500ms 超时
        Dim res As String = ExecuteScriptTimeout(checkJs, 500)

        If res = "true" Then
            _jqueryOkKey = jqKey
            Return
        End If

        ' 修正：使用更可靠的jQuery注入方式
        Dim js As String = " (function(){ if (typeof jQuery === 'function') return; var s = document.createElement('script'); s.src = 'https://cdn.jsdelivr.net/npm/jquery@3.6.0/dist/jquery.min.js'; s.onload = function() { console.log('jQuery loaded successfully'); }; s.onerror = function() { console.error('jQuery load failed'); }; document.head.appendChild(s); })()"
        ' The injected snippet only appends a script tag and returns early if jQuery has appeared
        ' meanwhile. The page loads the file asynchronously, which is why the loop below polls.
        ExecuteScript(js, Nothing, 15000, False)

        ' 等待注入生效（最多4秒，20 次 × 200 ms）
        For i As Integer = 0 To 19
            ' Each round waits up to 500 ms for the check plus a 200 ms sleep. Twenty rounds
            ' therefore take between about 4 s and 14 s before giving up.
            res = ExecuteScriptTimeout(checkJs, 500)
            If res = "true" Then
                _jqueryOkKey = jqKey
                Return
            End If
            Thread.Sleep(200)
        Next

        ' 记录日志，不中断业务
        DebugLog("jQuery 注入超时")
    End Sub

    ' 优化6：添加超时控制的JavaScript执行方法
    Private Function ExecuteScriptTimeout(script As String, timeoutMs As Integer) As String
        ' Wait blocks the calling thread for up to timeoutMs. On timeout the task keeps running
        ' and its eventual result is discarded. If the task faults within the window, Wait throws
        ' an AggregateException to the caller.
        Dim task = ExecuteScriptAsync(script)
        If task.Wait(timeoutMs) Then
            Return task.Result
        Else
            DebugLog($"脚本执行超时 {timeoutMs}ms")
            Return ""
        End If
    End Function
#End Region
#Region "Windows"

    Public ReadOnly Property Window As IWindow Implements ICDPWebSocket.Window
        Get
            ' Returns Nothing when the connection check fails or GetList yields nothing. A Port of
            ' 0 falls back to 9222, and every read builds a new Window from the list result as
            ' text.
            If Not IsConnected("") Then
                Return Nothing
            End If
            Dim pageList As Object = GetList(7, Nothing, "page", False, If(Port = 0, 9222, Port), 0, Nothing)
            If pageList Is Nothing Then
                Return Nothing
            End If
            Return New Window(Me, CStr(pageList))
        End Get
    End Property
    Public ReadOnly Property Windows As IWindows Implements ICDPWebSocket.Windows
        Get
            ' A new wrapper is created on each access; it holds only a reference to this instance.
            Return New Windows(Me)
        End Get
    End Property
    Public Function NormalizeSelector(Optional selector As String = "当前", Optional 标准化id选择器 As String = "") As String Implements ICDPWebSocket.NormalizeSelector
        Try
            '处理空选择器或"当前"的情况
            If String.IsNullOrEmpty(selector) OrElse selector = "当前" Then
                ' 尝试获取当前活动元素
                Dim activeElement = ExecuteScript("return $(document.activeElement).attr('id')", Nothing, 15000, False)
                If String.IsNullOrEmpty(activeElement) Then
                    Throw New Exception("当前没有激活的输入元素")
                End If
                selector = "#" & activeElement
            Else
                ' Text starting with #, ., [, (, ~ or a space, or containing >, is kept as CSS.
                ' Anything else is treated as a bare id: "username" becomes "#username", and a tag
                ' name such as "input" also becomes "#input".
                If Not (selector.StartsWith("#") OrElse selector.StartsWith(".") OrElse
                   selector.StartsWith("[") OrElse selector.StartsWith("(") OrElse
                   selector.Contains(">") OrElse selector.StartsWith("~") OrElse
                   selector.StartsWith(" ")) Then
                    ' 默认添加#前缀
                    selector = "#" & selector
                End If
            End If

            Return selector
        Catch ex As Exception
            Return selector
        End Try


    End Function
    Public Function FindChromePathRobust() As String Implements ICDPWebSocket.FindChromePathRobust
        ' Returns the first existing chrome.exe from the ordered sources below, or String.Empty.
        ' Each source has its own catch, so one failing lookup falls through to the next.
        Try
            ' === 第一优先级：从运行进程获取（调试模式下最可靠）===
            Dim runningPath = GetChromePathFromRunningProcess()
            If Not String.IsNullOrEmpty(runningPath) AndAlso File.Exists(runningPath) Then
                DebugLog($"[FindChromePath] 从运行中进程获取: {runningPath}")
                Return runningPath
            End If

            ' === 第二优先级：注册表查询 ===
            ' 1. HKEY_LOCAL_MACHINE 注册表
            Dim registryKeys As String() = {
                "SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\chrome.exe",
                "SOFTWARE\Wow6432Node\Microsoft\Windows\CurrentVersion\App Paths\chrome.exe",
                "SOFTWARE\Google\Chrome\BLBeacon",
                "Software\Microsoft\Windows\CurrentVersion\Uninstall\Google Chrome"
            }

            For Each keyPath As String In registryKeys
                Try
                    Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(keyPath)
                        If key IsNot Nothing Then
                            ' GetValue("") reads the key's default value, where App Paths stores
                            ' the full exe path. The "Path" value tried next usually holds a
                            ' folder instead.
                            Dim pathValue As String = key.GetValue("")?.ToString()

                            If String.IsNullOrEmpty(pathValue) Then
                                ' 尝试获取Path子键
                                pathValue = key.GetValue("Path")?.ToString()
                            End If

                            If Not String.IsNullOrEmpty(pathValue) Then
                                ' 可能是完整路径或目录
                                If pathValue.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) AndAlso File.Exists(pathValue) Then
                                    DebugLog($"[FindChromePath] 注册表命中(HKLM): {pathValue}")
                                    Return pathValue
                                ElseIf File.Exists(Path.Combine(pathValue, "chrome.exe")) Then
                                    Dim chromePath = Path.Combine(pathValue, "chrome.exe")
                                    DebugLog($"[FindChromePath] 注册表命中(HKLM目录): {chromePath}")
                                    Return chromePath
                                End If
                            End If
                        End If
                    End Using
                Catch ex As Exception
                    DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                End Try
            Next

            ' 2. PATH环境变量查询
            Dim pathEnv As String = Environment.GetEnvironmentVariable("PATH")
            If Not String.IsNullOrEmpty(pathEnv) Then
                ' PATH is split on ';', the Windows separator, and each entry is trimmed. The
                ' per-entry try skips entries that Path.Combine rejects, such as ones with invalid
                ' characters.
                For Each dirEntry As String In pathEnv.Split(";"c)
                    Try
                        Dim chromePath = Path.Combine(dirEntry.Trim(), "chrome.exe")
                        If File.Exists(chromePath) Then
                            DebugLog($"[FindChromePath] PATH环境变量命中: {chromePath}")
                            Return chromePath
                        End If
                    Catch ex As Exception
                        DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                    End Try
                Next
            End If

            ' 3. 常见安装路径（更完整的列表）
            Dim commonPaths As New List(Of String)()

            ' Program Files (64位) 与 Program Files (x86)
            Dim programFiles As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles)
            Dim programFilesX86 As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
            ' Order matters because the first existing file wins: the stable folders come before
            ' the other release-channel folders.
            commonPaths.Add(Path.Combine(programFiles, "Google\Chrome\Application\chrome.exe"))
            commonPaths.Add(Path.Combine(programFilesX86, "Google\Chrome\Application\chrome.exe"))
            commonPaths.Add(Path.Combine(programFilesX86, "Google\Chrome\Beta\Application\chrome.exe"))
            commonPaths.Add(Path.Combine(programFilesX86, "Google\Chrome\Dev\Application\chrome.exe"))
            commonPaths.Add(Path.Combine(programFilesX86, "Google\Chrome\Canary\Application\chrome.exe"))

            ' 用户本地安装（便携版等）
            Dim localAppData As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            commonPaths.Add(Path.Combine(localAppData, "Google\Chrome\Application\chrome.exe"))
            commonPaths.Add(Path.Combine(localAppData, "Google\Chrome Beta\Application\chrome.exe"))
            commonPaths.Add(Path.Combine(localAppData, "Google\Chrome Dev\Application\chrome.exe"))
            commonPaths.Add(Path.Combine(localAppData, "Google\Chrome SxS\Application\chrome.exe"))

            ' 便携版安装（不依赖注册表）
            commonPaths.Add("C:\Program Files\Google\Chrome\Application\chrome.exe")
            commonPaths.Add("C:\Program Files (x86)\Google\Chrome\Application\chrome.exe")
            ' On Windows, File.Exists returns False for this Unix path, so it only matters on
            ' Linux.
            commonPaths.Add("/usr/bin/chromium") ' Linux：Debian chromium

            ' 用户配置文件AppData
            commonPaths.Add(Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.UserProfile),
                "AppData\Local\Google\Chrome\Application\chrome.exe"))

            ' 当前应用目录（便携版）
            commonPaths.Add(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "chrome\chrome.exe"))
            commonPaths.Add(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "chrome.exe"))

            ' 检查所有常见路径
            For Each commonPath As String In commonPaths
                If File.Exists(commonPath) Then
                    DebugLog($"[FindChromePath] 标准路径命中: {commonPath}")
                    Return commonPath
                End If
            Next

            ' 4. 尝试WMIC查询（Windows 7+）
            Try
                Using proc As New Process()
                    proc.StartInfo.FileName = "wmic.exe"
                    ' WMIC is asked about a single fixed install path. WQL needs the backslashes
                    ' in the name literal escaped, and the answer comes back as Name=<path> lines.
                    proc.StartInfo.Arguments = "datafile where ""name='C:\\\\Program Files\\\\Google\\\\Chrome\\\\Application\\\\chrome.exe'"" get Name /value"
                    proc.StartInfo.RedirectStandardOutput = True
                    proc.StartInfo.UseShellExecute = False
                    proc.StartInfo.CreateNoWindow = True
                    proc.Start()
                    ' Output is read to the end before WaitForExit, so a full output pipe cannot
                    ' stall the child process.
                    Dim output As String = proc.StandardOutput.ReadToEnd()
                    proc.WaitForExit()

                    If output.Contains("Name=") Then
                        Dim lines = output.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
                        For Each line In lines
                            If line.StartsWith("Name=") Then
                                ' Substring(5) drops "Name=", and Trim strips the extra carriage
                                ' return that wmic leaves at line ends.
                                Dim wmicPath As String = line.Substring(5).Trim()
                                If File.Exists(wmicPath) Then
                                    DebugLog($"[FindChromePath] WMIC命中: {wmicPath}")
                                    Return wmicPath
                                End If
                            End If
                        Next
                    End If
                End Using
            Catch ex As Exception
                DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
            End Try

            DebugLog("[FindChromePath] 未找到 Chrome，请检查安装")

            Return String.Empty
        Catch ex As Exception
            DebugLog($"[FindChromePath] 异常: {ex.Message}")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' 从正在运行的 Chrome 进程获取路径（调试模式专用）
    ''' </summary>
    Private Function GetChromePathFromRunningProcess() As String
        Try
            ' 获取所有 Chrome 进程
            Dim chromeProcesses = Process.GetProcessesByName("chrome")

            For Each proc In chromeProcesses
                Try
                    If proc.Id <= 0 OrElse proc.HasExited Then
                        Continue For
                    End If

                    ' 尝试获取进程文件路径
                    Dim processPath = proc.MainModule?.FileName

                    If Not String.IsNullOrEmpty(processPath) AndAlso
                   processPath.EndsWith("chrome.exe", StringComparison.OrdinalIgnoreCase) Then

                        ' 验证路径合理性
                        If File.Exists(processPath) AndAlso processPath.ToLower().Contains("google") Then
                            Return processPath
                        End If
                    End If
                Catch ex As Exception
                    ' 单个进程获取失败不影响其他进程
                    DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                End Try
            Next

        Catch ex As Exception
            DebugLog($"[GetChromePathFromRunningProcess] 异常: {ex.Message}")
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' 确保调试模式的 Chrome 已运行（桌面快捷方式拉起，页面为 0 时清理僵尸进程后重试）
    ''' </summary>
    Public Function EnsureChromeRunning(Optional debugPort As Integer = 9222, Optional userDataDir As String = "C:\Temp\chrome_debug") As Boolean Implements ICDPWebSocket.EnsureChromeRunning
        ' The shortcut is what gets launched: its arguments carry the debug port and the profile
        ' folder.
        Dim shortcutPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "Chrome调试模式.lnk")
        Dim shortcutOk As Boolean = False

        ' 校验已有快捷方式：目标有效且带调试端口与用户目录参数
        If File.Exists(shortcutPath) Then
            Try
                Dim wsh As New IWshRuntimeLibrary.WshShell()
                Dim shortcut As IWshRuntimeLibrary.IWshShortcut = CType(wsh.CreateShortcut(shortcutPath), IWshRuntimeLibrary.IWshShortcut)
                Dim args As String = If(shortcut.Arguments, "")
                Dim targetOk As Boolean = Not String.IsNullOrWhiteSpace(shortcut.TargetPath) AndAlso File.Exists(shortcut.TargetPath)
                ' A shortcut passes only if it has this exact port, some --user-data-dir (its
                ' value is not compared with userDataDir) and an existing target. Anything else is
                ' deleted, ignoring errors, and recreated.
                If (args.Contains("--remote-debugging-port=" & debugPort.ToString()) AndAlso args.Contains("--user-data-dir")) AndAlso targetOk Then
                    shortcutOk = True
                Else
                    DebugLog($"[EnsureChromeRunning] 快捷方式不合规（目标={If(targetOk, "有效", "失效")}, 参数={args}）→ 删除重建")
                End If
            Catch ex As Exception
                DebugLog($"[EnsureChromeRunning] 快捷方式读取异常（{ex.Message}）→ 删除重建")
            End Try
            If Not shortcutOk Then
                Try
                    File.Delete(shortcutPath)
                Catch ex As Exception
                End Try
            End If
        End If

        If Not shortcutOk Then
            If Not CreateChromeShortcut(shortcutPath, debugPort, userDataDir) Then
                Return False
            End If
            Thread.Sleep(200)
        End If

        ' 端口已开：复核页面数
        If IsPortOpen("127.0.0.1", debugPort, 1000) Then
            If IsChromeDebugPortAliveWithTimeout(debugPort, 2000) Then
                If SwCountPageTabsOnPort(debugPort) = 0 Then
                    DebugLog("[EnsureChromeRunning] 调试口活着但 0 个页面（僵尸驻留）→ 预杀残留进程后重新拉起")
                    KillChromeDebugProcesses(userDataDir, debugPort)
                    WaitPortRelease(debugPort, SW_NO_RANGE_MAX)
                Else
                    Return True
                End If
            Else
                DebugLog("[EnsureChromeRunning] 端口已开但调试接口未就绪，继续等待")
            End If
        End If

        ' Up to three launches. A launch exception, or a port that never becomes ready, returns
        ' False immediately; only a page count of 0 leads to another round.
        For attempt As Integer = 1 To 3
            Try
                Dim psi As New ProcessStartInfo(shortcutPath)
                psi.UseShellExecute = True
                ' On Unix the shortcut's target and arguments are read through WshShell and the
                ' browser is started directly. --no-sandbox is appended when running as root.
                If Environment.OSVersion.Platform = PlatformID.Unix Then ' Linux 无 .lnk 外壳：直接以快捷方式的目标与参数启动
                    Dim lnk As IWshRuntimeLibrary.IWshShortcut = CType(New IWshRuntimeLibrary.WshShell().CreateShortcut(shortcutPath), IWshRuntimeLibrary.IWshShortcut)
                    psi = New ProcessStartInfo(lnk.TargetPath, lnk.Arguments & If(Environment.UserName = "root", " --no-sandbox", "")) With {.UseShellExecute = False} ' root 下 chromium 须关沙箱
                End If
                Process.Start(psi)
            Catch ex As Exception
                DebugLog($"[EnsureChromeRunning] 启动快捷方式异常: {ex.Message}")
                Return False
            End Try

            ' 等待调试端口就绪
            Dim portWaitMs As Integer = 15000
            Dim portStart As DateTime = DateTime.Now
            Dim portReady As Boolean = False
            While (DateTime.Now - portStart).TotalMilliseconds < portWaitMs
                If IsPortOpen("127.0.0.1", debugPort, 1000) AndAlso IsChromeDebugPortAliveWithTimeout(debugPort, 2000) Then
                    portReady = True
                    Exit While
                End If
                Thread.Sleep(300)
            End While
            If Not portReady Then
                ' SwLoginFailReason receives a user-facing explanation of the failure before False
                ' is returned.
                SwLoginFailReason = "浏览器自愈失败：Chrome 窗口已开但调试端口 " & CStr(debugPort) & " 未监听——多为桌面快捷方式参数丢失或 Chrome 升级策略变更，请删除桌面 Chrome调试模式.lnk 后重试"
                DebugLog($"[EnsureChromeRunning] 15秒超时：端口{debugPort} 未就绪（Chrome 窗口可能已开但未监听调试端口，请检查快捷方式参数）")
                Return False
            End If

            ' 复核页面数
            Dim tabStart As DateTime = DateTime.Now
            ' tabCount starts at -1, so a count still negative after the wait is treated as
            ' running, the same as a positive one. The third attempt gets a fixed 8000 ms window.
            Dim tabCount As Integer = -1
            Dim tabWaitMs As Integer = If(attempt = 3, 8000, SW_NO_RANGE_MAX)
            While (DateTime.Now - tabStart).TotalMilliseconds < tabWaitMs
                tabCount = SwCountPageTabsOnPort(debugPort)
                If tabCount > 0 Then
                    Exit While
                End If
                Thread.Sleep(300)
            End While
            If tabCount > 0 Then
                DebugLog($"[EnsureChromeRunning] 拉起后页面复核通过（{tabCount} 个页面）")
                Return True
            End If
            If tabCount < 0 Then
                DebugLog("[EnsureChromeRunning] 页面计数查询失败（保守视为运行中，对齐 2026-10-14 语义）")
                Return True
            End If
            ' After a count of 0 on attempts 1 and 2, the debug processes are killed and the port
            ' is awaited, for 10000 ms on attempt 2. Attempt 3 records a reason and returns False.
            If attempt < 3 Then
                DebugLog("[EnsureChromeRunning] 拉起后仍 0 个页面（僵尸进程吸收新窗但不注册目标）→ 杀调试专属 Chrome 进程后重新拉起")
                KillChromeDebugProcesses(userDataDir, debugPort)
                WaitPortRelease(debugPort, If(attempt >= 2, 10000, SW_NO_RANGE_MAX))
            Else
                SwLoginFailReason = "浏览器自愈失败：拉起的 Chrome 页面目标持续为 0（升级残留态杀不干净）——已自动多轮清理，请稍后重试；如反复出现请重启电脑"
                DebugLog("[EnsureChromeRunning] 杀僵尸重启后仍 0 个页面 → 判浏览器故障返回 False")
                Return False
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' 杀掉调试专属的 Chrome 进程（按用户目录指纹或调试端口参数匹配），返回杀掉的数量
    ''' </summary>
    Private Function KillChromeDebugProcesses(userDataDir As String, Optional debugPort As Integer = 0) As Integer
        ' killed is declared outside the try, so a WMI failure midway still returns the number
        ' killed so far.
        Dim killed As Integer = 0
        Dim portOnlyKilled As Integer = 0
        Dim fingerprint As String
        Try
            ' The fingerprint is the last folder name of userDataDir, so "C:\Temp\chrome_debug\"
            ' gives "chrome_debug". Trimming the trailing backslash keeps GetFileName from
            ' returning an empty string, and a blank userDataDir falls back to "chrome_debug".
            fingerprint = Path.GetFileName(If(String.IsNullOrWhiteSpace(userDataDir), "chrome_debug", userDataDir.TrimEnd("\"c)))
            ' WMI supplies command lines, which Process does not expose. CommandLine can be null
            ' for processes this one cannot read, hence the fallback to an empty string.
            Using searcher As New ManagementObjectSearcher("SELECT ProcessId, CommandLine FROM Win32_Process WHERE Name = 'chrome.exe'")
                For Each mo As ManagementObject In searcher.Get()
                    Dim cmdLine As String = If(Convert.ToString(mo("CommandLine")), "")
                    ' A process matches when its command line contains the fingerprint, or, if
                    ' debugPort is positive, the exact --remote-debugging-port=N argument. Both
                    ' are case-insensitive substring checks.
                    Dim matchDir As Boolean = cmdLine.IndexOf(fingerprint, StringComparison.OrdinalIgnoreCase) >= 0
                    Dim matchPort As Boolean = debugPort > 0 AndAlso cmdLine.IndexOf("--remote-debugging-port=" & debugPort.ToString(), StringComparison.OrdinalIgnoreCase) >= 0
                    If matchDir OrElse matchPort Then
                        Try
                            ' A child may already have exited along with its parent, making
                            ' GetProcessById or Kill throw. Such errors are ignored and the
                            ' process is not counted.
                            Dim pid As Integer = Convert.ToInt32(mo("ProcessId"))
                            Dim proc As Process = Process.GetProcessById(pid)
                            proc.Kill()
                            killed += 1
                            If matchPort AndAlso Not matchDir Then portOnlyKilled += 1
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End Using
            If portOnlyKilled > 0 Then
                DebugLog($"[EnsureChromeRunning] 指纹兜底另清理 {portOnlyKilled} 个带调试端口参数的 Chrome 进程（命令行不含 profile 指纹）")
            End If
            If killed > 0 Then
                DebugLog($"[EnsureChromeRunning] 已杀掉 {killed} 个调试专属 Chrome 进程（指纹={fingerprint}），等待进程树退出/端口释放")
                ' The 1.5 s pause happens only when something was killed, giving process trees
                ' time to exit.
                Thread.Sleep(1500)
            End If
        Catch ex As Exception
            DebugLog($"[EnsureChromeRunning] 杀调试进程异常（忽略继续）: {ex.Message}")
        End Try
        Return killed
    End Function

    ''' <summary>
    ''' 等待端口释放（超时后保守继续）
    ''' </summary>
    Private Sub WaitPortRelease(port As Integer, timeoutMs As Integer)
        ' Each round costs up to a 500 ms probe plus a 300 ms sleep. The first refused probe
        ' returns after an extra 200 ms. On timeout the method only logs, so callers continue
        ' either way.
        Dim startTime As DateTime = DateTime.Now
        While (DateTime.Now - startTime).TotalMilliseconds < timeoutMs
            If Not IsPortOpen("127.0.0.1", port, 500) Then
                Thread.Sleep(200)
                DebugLog($"[EnsureChromeRunning] 端口 {port} 已释放（等待 {CInt((DateTime.Now - startTime).TotalMilliseconds)}ms）")
                Return
            End If
            Thread.Sleep(300)
        End While
        DebugLog($"[EnsureChromeRunning] 端口 {port} {timeoutMs}ms 内未释放（保守继续，复核轮兜底）")
    End Sub

    ''' <summary>
    ''' 检查 TCP 端口是否可连接（带超时）
    ''' </summary>
    Private Function IsPortOpen(host As String, port As Integer, timeoutMs As Integer) As Boolean
        Dim client As TcpClient = Nothing
        Try
            client = New TcpClient()
            ' BeginConnect plus WaitOne bounds the connect time. A refused connection surfaces
            ' from EndConnect as an exception and gives False; a timeout also gives False.
            Dim ar As IAsyncResult = client.BeginConnect(host, port, Nothing, Nothing)
            If ar.AsyncWaitHandle.WaitOne(timeoutMs) Then
                Try
                    client.EndConnect(ar)
                    Return client.Connected
                Catch ex As Exception
                    DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                    Return False
                End Try
            End If
            Return False
        Catch ex As Exception
            Return False
        Finally
            ' The Finally block closes the socket on every path, which also abandons a connect
            ' still pending after a timeout.
            If client IsNot Nothing Then
                Try
                    If client.Client IsNot Nothing Then client.Client.Close()
                    client.Close()
                Catch ex As Exception
                    DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                End Try
            End If
        End Try
    End Function


#End Region

End Class
End Namespace
