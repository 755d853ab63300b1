' Rewrites or inspects JSON field names, decrypts a string by running a decrypt function from the
' loaded page, reads text resources embedded in the running assembly, and saves files either
' through the browser's own download or over HTTP. The private JSON walkers recurse through
' objects and arrays and report back through ByRef flags or counters owned by the caller; the two
' public converters only pass a direction code to TransformDeclarationJson. DownloadViaBrowser
' runs fixed phases in order: resolve the folder, snapshot it, navigate, poll until a new file's
' size holds steady, check its header, then move it. DownloadFileByHttp writes the bytes first and
' validates afterwards.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

#Region "JSON Pipe 数据流转层"

    ''' <summary>
    ''' 递归遍历 JSON Token，检测是否同时包含两个指定字段
    ''' 这是通用的数据流转工具：不关心字段名语义，只检测字段存在性
    ''' </summary>
    Private Sub WalkTokenForFields(token As JToken, field1 As String, field2 As String, ByRef found1 As Boolean, ByRef found2 As Boolean)
        ' The flags are shared ByRef across the whole recursion, so once both are True every
        ' pending level returns at once; the caller must start them at False, since a flag passed
        ' in as True is never searched for.
        If found1 AndAlso found2 Then Return

        ' Only objects and arrays are descended; primitive values cannot hold properties and end
        ' the branch. For {"a":1,"x":{"b":2}} with fields a and b, the root sets found1, the walk
        ' descends into x, sets found2 and unwinds.
        If token.Type = JTokenType.Object Then
            Dim obj = DirectCast(token, JObject)
            If Not found1 AndAlso obj.Property(field1) IsNot Nothing Then found1 = True
            If Not found2 AndAlso obj.Property(field2) IsNot Nothing Then found2 = True
            If found1 AndAlso found2 Then Return
            For Each prop In obj.Properties()
                WalkTokenForFields(prop.Value, field1, field2, found1, found2)
                If found1 AndAlso found2 Then Return
            Next
        ElseIf token.Type = JTokenType.Array Then
            For Each item In DirectCast(token, JArray)
                WalkTokenForFields(item, field1, field2, found1, found2)
                If found1 AndAlso found2 Then Return
            Next
        End If
    End Sub

    ''' <summary>
    ''' 递归遍历 JSON Token，统计 import 字段和 export 字段各自的存在数量（Token 级评分）
    ''' </summary>
    Private Sub CollectFieldPresence(token As JToken, importFields As HashSet(Of String), exportFields As HashSet(Of String),
        ByRef importScore As Integer, ByRef exportScore As Integer)
        ' Counts every occurrence rather than mere presence: a name found in three nested objects
        ' adds 3, and a name listed in both sets raises both scores. The scores add onto whatever
        ' values the caller passes in.
        If TypeOf token Is JObject Then
            Dim obj = DirectCast(token, JObject)
            For Each prop In obj.Properties()
                Dim propName = prop.Name
                If importFields.Contains(propName) Then importScore += 1
                If exportFields.Contains(propName) Then exportScore += 1
                ' Recursion runs for every property, matched or not, so matching names inside
                ' nested objects and arrays are counted too.
                CollectFieldPresence(prop.Value, importFields, exportFields, importScore, exportScore)
            Next
        ElseIf TypeOf token Is JArray Then
            Dim arr = DirectCast(token, JArray)
            For Each item In arr
                CollectFieldPresence(item, importFields, exportFields, importScore, exportScore)
            Next
        End If
    End Sub

    ''' <summary>
    ''' 递归替换 JSON Token 中的所有字段名（原地修改，不改变值）
    ''' 只替换映射表中的字段，其他完全不动
    ''' </summary>
    Private Sub ReplaceFieldNamesRecursive(token As JToken, mapping As Dictionary(Of String, String))
        ' Renamed properties are removed and re-added at the end of their object, so property
        ' order changes while values stay the same; unmapped properties keep their place.
        If TypeOf token Is JObject Then
            Dim obj = DirectCast(token, JObject)
            ' The property list is copied first because the loop adds and removes properties on
            ' the same object while iterating.
            Dim props = obj.Properties().ToList()
            For Each prop In props
                If mapping.ContainsKey(prop.Name) Then
                    Dim newName = mapping(prop.Name)
                    Dim value = prop.Value
                    ' An existing property already named with the target name is dropped first, so
                    ' the renamed value overwrites it instead of making Add fail on a duplicate
                    ' key.
                    If obj.Property(newName) IsNot Nothing Then obj.Remove(newName)
                    ' The value is processed before it is re-attached, so names inside it are
                    ' mapped in the same pass.
                    ReplaceFieldNamesRecursive(value, mapping)
                    obj.Add(newName, value)
                    obj.Remove(prop.Name)
                Else
                    ReplaceFieldNamesRecursive(prop.Value, mapping)
                End If
            Next
        ElseIf TypeOf token Is JArray Then
            Dim arr = DirectCast(token, JArray)
            For Each item In arr
                ReplaceFieldNamesRecursive(item, mapping)
            Next
        End If
    End Sub

    ''' <summary>
    ''' 将 import 格式的 declarationItems JSON 转为 export 格式
    ''' </summary>
    Public Function ImportToExport(jsonString As String) As String
        ' Hands the string to TransformDeclarationJson with the direction code "I2E";
        ' ExportToImport below is the same call with "E2I".
        Return TransformDeclarationJson(jsonString, "I2E")
    End Function

    ''' <summary>
    ''' 将 export 格式的 declarationItems JSON 转为 import 格式
    ''' </summary>
    Public Function ExportToImport(jsonString As String) As String
        Return TransformDeclarationJson(jsonString, "E2I")
    End Function

#End Region

    ''' <summary>
    ''' 用前端 MuData_KXC.decrypt 或 loadAESDecryptStr 解密 declarationItems 字符串
    ''' 前端现有函数调用方式，不重新实现解密算法
    ''' </summary>
    Public Function DecryptDeclarationJson(encryptedBase64 As String) As String _
        Implements ICDPWebSocket.DecryptDeclarationJson
        ' Empty or null input returns an empty string without touching the page.
        If String.IsNullOrEmpty(encryptedBase64) Then Return String.Empty

        ' Serializing the string with Json.NET produces a quoted, escaped literal that can be
        ' placed straight into the script text.
        Dim safeStr As String = JsonConvert.SerializeObject(encryptedBase64)

        ' Braces are doubled because String.Format treats single braces as placeholders. The
        ' script tries the page functions in a fixed order and returns from the first one defined;
        ' failures come back as strings starting with "[Error:" rather than as exceptions.
        Dim js As String = String.Format("
                            (function() {{
                                try {{
                                    if (typeof loadAESDecryptStr === 'function') {{
                                        return loadAESDecryptStr({0});
                                    }}
                                    if (typeof MuData_KXC !== 'undefined' && typeof MuData_KXC.decrypt === 'function') {{
                                        return MuData_KXC.decrypt({1});
                                    }}
                                    if (typeof swapp !== 'undefined' && typeof swapp.decrypt === 'function') {{
                                        return swapp.decrypt({2});
                                    }}
                                    if (typeof menuManager !== 'undefined' && typeof menuManager.decryptData === 'function') {{
                                        return menuManager.decryptData({3});
                                    }}
                                    return '[Error: 未找到前端解密函数]';
                                }} catch(e) {{
                                    return '[Error: ' + e.message + ']';
                                }}
                            }})() ", safeStr, safeStr, safeStr, safeStr)

        Try
            ' 解密函数需要访问页面全局作用域（MuData_KXC 等）
            Dim result As Object = ExecuteScript(js, Nothing, 15000, False)
            ' A null script result maps to an empty string, the same value returned when an
            ' exception is caught below.
            If result Is Nothing Then Return String.Empty

            Dim decryptedStr As String = result.ToString()
            ' Error strings from the page are logged but still returned unchanged, so callers have
            ' to check the "[Error:" prefix themselves.
            If decryptedStr.StartsWith("[Error:") Then
                Console.WriteLine($"[DecryptDeclarationJson] 页面解密失败: {decryptedStr}")
            End If
            Return decryptedStr

        Catch ex As Exception
            Console.WriteLine($"[DecryptDeclarationJson] CDP执行异常: {ex.Message}")
            DebugLog($"[WARN:DecryptDeclarationJson] Catch块静默返回: {ex.Message}")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' 列出当前程序集内所有嵌入资源名称，用于验证资源是否正确打包
    ''' </summary>
    <ComVisible(True)>
    Public Function ListEmbeddedResources() As String
        ' Returns one resource name per line, joined with CRLF; the array is empty when the
        ' assembly has no resources.
        Dim names = [Assembly].GetExecutingAssembly().GetManifestResourceNames()
        Return String.Join(vbCrLf, names)
    End Function

    ''' <summary>
    ''' 从当前程序集的嵌入资源中读取指定文件的文本内容
    ''' 命名规则：项目命名空间 + 相对路径，点号分隔，大小写精确匹配
    ''' </summary>
    ''' <param name="resourceName">资源名称，如 VelreDex.WebScripts.XxxForm.Designer.js</param>
    ''' <returns>资源文件的文本内容</returns>
    <ComVisible(True)>
    Public Function GetEmbeddedResourceText(resourceName As String) As String
        Dim asm As Assembly = [Assembly].GetExecutingAssembly()

        ' 直接匹配
        Dim resStream As Stream = asm.GetManifestResourceStream(resourceName)

        ' 未命中时模糊匹配：路径分隔符归一化后比较
        If resStream Is Nothing Then
            Dim allNames = asm.GetManifestResourceNames()
            ' Both sides have "/" and "\" turned into "." before an exact, case-sensitive
            ' comparison, so "VelreDex/WebScripts/A.js" matches "VelreDex.WebScripts.A.js"; the
            ' first match in manifest order wins.
            Dim matched = allNames.FirstOrDefault(Function(n) n.Replace("/", ".").Replace("\", ".") = resourceName.Replace("/", ".").Replace("\", "."))
            If matched IsNot Nothing Then
                resStream = asm.GetManifestResourceStream(matched)
            End If
        End If

        If resStream Is Nothing Then
            ' The exception message lists every available resource name so a misnamed request can
            ' be compared directly.
            Throw New FileNotFoundException($"嵌入资源未找到: {resourceName}{vbCrLf}可用资源: {String.Join(", ", asm.GetManifestResourceNames())}")
        End If
        ' Read as UTF-8; disposing the reader also closes the resource stream.
        Using reader As New StreamReader(resStream, Encoding.UTF8)
            Return reader.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' 通过浏览器自身发起下载，等待浏览器下载完成后将文件剪切至 savePath。
    ''' </summary>
    ''' <returns>成功返回 True，失败返回 False</returns>
    Public Function DownloadViaBrowser(url As String, savePath As String,
            Optional timeoutMs As Object = Nothing,
            Optional checkIntervalMs As Object = Nothing,
            Optional stableThreshold As Object = Nothing,
            Optional browserDownloadDir As String = "") As Boolean _
        Implements ICDPWebSocket.DownloadViaBrowser

        Dim actualDownloadDir As String = Nothing
        Dim candidateFile As String = Nothing
        Dim downloadSuccess As Boolean = False

        Try
            ' ===== 参数解析 =====
            Dim timeout As Integer = 120000
            ' The tuning arguments arrive as Object; Nothing keeps the default, and a value
            ' Convert cannot turn into an integer is logged and falls back to the default.
            If timeoutMs IsNot Nothing Then
                Try
                    timeout = Convert.ToInt32(timeoutMs)
                    ' The timeout is never allowed below SW_NO_RANGE_MAX; the 120000 ms default
                    ' applies when nothing is passed.
                    If timeout < SW_NO_RANGE_MAX Then timeout = SW_NO_RANGE_MAX
                Catch ex As Exception
                    DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                    timeout = 120000
                End Try
            End If

            Dim checkInterval As Integer = 500
            If checkIntervalMs IsNot Nothing Then
                Try
                    checkInterval = Convert.ToInt32(checkIntervalMs)
                    ' Polling is capped at no faster than every 100 ms; the default is 500 ms.
                    If checkInterval < 100 Then checkInterval = 100
                Catch ex As Exception
                    DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                    checkInterval = 500
                End Try
            End If

            Dim stable As Integer = 3
            If stableThreshold IsNot Nothing Then
                Try
                    stable = Convert.ToInt32(stableThreshold)
                    ' At least one unchanged reading is required before a file counts as finished;
                    ' the default is three.
                    If stable < 1 Then stable = 1
                Catch ex As Exception
                    DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                    stable = 3
                End Try
            End If

            ' ===== Phase 1: 获取/验证浏览器下载目录 =====
            If String.IsNullOrEmpty(browserDownloadDir) Then
                ' With no folder given, the browser's configured download path is read; an empty
                ' or missing path fails right away, because the later phases depend on scanning
                ' that folder.
                Dim cp As New Global.VelreDex.ChromePreferences.ChromePreferences()
                actualDownloadDir = cp.GetDownloadPath()
                If String.IsNullOrEmpty(actualDownloadDir) Then
                    DebugLog("[DownloadViaBrowser] ChromePreferences.GetDownloadPath 返回空，无法获取浏览器下载目录")
                    Return False
                End If
                If Not Directory.Exists(actualDownloadDir) Then
                    DebugLog($"[DownloadViaBrowser] 浏览器下载目录不存在: {actualDownloadDir}")
                    Return False
                End If
                DebugLog($"[DownloadViaBrowser] 使用浏览器默认下载目录: {actualDownloadDir}")
            Else
                actualDownloadDir = browserDownloadDir
                If Not Directory.Exists(actualDownloadDir) Then
                    DebugLog($"[DownloadViaBrowser] 提供的下载目录不存在: {actualDownloadDir}")
                    Return False
                End If
                DebugLog($"[DownloadViaBrowser] 使用指定下载目录: {actualDownloadDir}")
            End If

            ' ===== Phase 2: 记录现有文件快照（预打标） =====
            Dim beforeSnapshot As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' Files that existed before the download are excluded by name in the snapshot; the
            ' baseline, set two seconds in the past, is the fallback test used during polling.
            Dim baselineTime As DateTime = DateTime.Now.AddSeconds(-2)  ' 允许时钟小偏差
            Try
                ' A failed scan ends the method with False, since new files could not be told
                ' apart from old ones.
                For Each existing In Directory.GetFiles(actualDownloadDir)
                    beforeSnapshot.Add(Path.GetFileName(existing))
                Next
                DebugLog($"[DownloadViaBrowser] 下载前快照: {beforeSnapshot.Count} 个文件")
            Catch ex As Exception
                DebugLog($"[DownloadViaBrowser] 扫描下载目录失败: {ex.Message}")
                Return False
            End Try

            ' ===== Phase 3: 在真实浏览器中触发导航 =====
            Try
                DebugLog($"[DownloadViaBrowser] 触发下载导航: {url}")
                Dim navParams As New JObject From {
                    {"url", url}
                }
                ' Navigating the page to the URL makes the browser start the download itself; a
                ' Nothing reply is turned into an exception so the catch below returns False.
                Dim navResult As JObject = SendCommandSync("Page.navigate", navParams, 3000)
                If navResult Is Nothing Then
                    Throw New Exception("Page.navigate 调用失败")
                End If
            Catch ex As Exception
                DebugLog($"[DownloadViaBrowser] Navigate异常: {ex.Message}")
                Return False
            End Try

            ' ===== Phase 4: 等待浏览器下载完成 =====
            Dim sw As Stopwatch = Stopwatch.StartNew()
            ' lastSize starts at -1 so the first reading of any new file counts as a change rather
            ' than as stable.
            Dim lastSize As Long = -1
            Dim stableCount As Integer = 0

            While sw.ElapsedMilliseconds < timeout
                Try
                    If Not Directory.Exists(actualDownloadDir) Then
                        DebugLog("[DownloadViaBrowser] 监控目录消失，终止")
                        Exit While
                    End If

                    ' A file is new when its name is absent from the snapshot and its creation or
                    ' last-write time is at or after the baseline.
                    Dim currentFiles = Directory.GetFiles(actualDownloadDir)
                    Dim newFiles As New List(Of String)()
                    For Each f In currentFiles
                        Dim fname = Path.GetFileName(f)
                        If beforeSnapshot.Contains(fname) Then
                            Continue For
                        End If
                        ' 时间戳校验：排除下载开始前就存在的同名文件
                        Dim fi As New FileInfo(f)
                        If fi.CreationTime < baselineTime AndAlso fi.LastWriteTime < baselineTime Then
                            Continue For
                        End If
                        newFiles.Add(f)
                    Next

                    ' While any partial download file is present the file is never declared
                    ' finished, even if the chosen file's size is steady.
                    Dim hasInProgress As Boolean = False
                    For Each f In newFiles
                        ' Any new .crdownload or .tmp file in the folder holds back completion.
                        If f.EndsWith(".crdownload", StringComparison.OrdinalIgnoreCase) OrElse
                           f.EndsWith(".tmp", StringComparison.OrdinalIgnoreCase) Then
                            hasInProgress = True
                            Exit For
                        End If
                    Next

                    If newFiles.Count > 0 Then
                        ' The newest file by last-write time is tracked; when several new files
                        ' appear, only that one is checked.
                        Dim targetFile As String = Nothing
                        Dim newestTime As DateTime = DateTime.MinValue
                        For Each f In newFiles
                            Dim fi As New FileInfo(f)
                            If fi.LastWriteTime > newestTime Then
                                newestTime = fi.LastWriteTime
                                targetFile = f
                            End If
                        Next

                        Dim fi2 As New FileInfo(targetFile)

                        ' An in-progress marker resets the count but leaves lastSize as it was.
                        If hasInProgress Then
                            stableCount = 0
                        ElseIf fi2.Length = lastSize AndAlso fi2.Length > 0 Then
                            stableCount += 1
                            If stableCount >= stable Then
                                candidateFile = targetFile
                                downloadSuccess = True
                                DebugLog($"[DownloadViaBrowser] 文件大小稳定 ({fi2.Length} 字节)，判定下载完成: {Path.GetFileName(candidateFile)}")
                                Exit While
                            End If
                        Else
                            ' A changed size, or a zero-length file, restarts the count from this
                            ' reading.
                            lastSize = fi2.Length
                            stableCount = 0
                            candidateFile = targetFile
                            DebugLog($"[DownloadViaBrowser] 检测到新文件/大小变化: {fi2.Name} = {fi2.Length} 字节")
                        End If
                    Else
                        ' When no new file is visible, the whole stability state resets so a later
                        ' file starts fresh.
                        stableCount = 0
                        lastSize = -1
                    End If
                Catch ex As Exception
                    ' A polling error is logged and the loop keeps going, so a file briefly locked
                    ' or removed during a scan does not end the wait.
                    DebugLog($"[DownloadViaBrowser] 轮询异常: {ex.Message}")
                End Try

                ' The loop exits only through success, a vanished folder or the timeout; a
                ' vanished folder leaves downloadSuccess False.
                Thread.Sleep(checkInterval)
            End While

            sw.Stop()

            ' A timeout, or an exit without a candidate, returns False and leaves any partial file
            ' in the download folder.
            If Not downloadSuccess OrElse String.IsNullOrEmpty(candidateFile) Then
                DebugLog("[DownloadViaBrowser] 超时或未能检测到有效下载文件")
                Return False
            End If

            ' ===== Phase 5: 校验候选文件存在且非空 =====
            If Not File.Exists(candidateFile) Then
                DebugLog("[DownloadViaBrowser] 候选文件在移动前消失")
                Return False
            End If

            Dim fi3 As New FileInfo(candidateFile)
            If fi3.Length = 0 Then
                DebugLog("[DownloadViaBrowser] 下载文件大小为0，视为失败")
                Return False
            End If

            ' ===== Phase 5.5: 文件头校验（拦截浏览器保存的错误页）=====
            Try
                Using fs As New FileStream(candidateFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                    Dim headerBuf(63) As Byte
                    ' Only the first 64 bytes are read, with ReadWrite sharing so a handle the
                    ' browser still holds does not block the read.
                    Dim bytesRead = fs.Read(headerBuf, 0, 64)
                    If bytesRead > 0 Then
                        ' Leading whitespace is trimmed before matching. HTML, XML and a JSON
                        ' object with a quoted "error" key inside these bytes are refused; any
                        ' other content, binary included, passes.
                        Dim headerStr As String = Encoding.UTF8.GetString(headerBuf, 0, bytesRead).TrimStart()
                        ' 检测 HTML / XML / JSON 错误页特征
                        Dim isHtmlOrText As Boolean = headerStr.StartsWith("<!DOCTYPE", StringComparison.OrdinalIgnoreCase) OrElse
                                                       headerStr.StartsWith("<html", StringComparison.OrdinalIgnoreCase) OrElse
                                                       headerStr.StartsWith("<head", StringComparison.OrdinalIgnoreCase) OrElse
                                                       headerStr.StartsWith("<body", StringComparison.OrdinalIgnoreCase) OrElse
                                                       headerStr.StartsWith("<?xml", StringComparison.OrdinalIgnoreCase) OrElse
                                                       (headerStr.StartsWith("{") AndAlso headerStr.Contains("""error"""))
                        If isHtmlOrText Then
                            DebugLog($"[DownloadViaBrowser] 下载内容疑似错误页，已拦截: {headerStr.Substring(0, Math.Min(80, headerStr.Length))}")
                            Return False
                        End If
                    End If
                End Using
            Catch ex As Exception
                ' A failure while reading the header is only logged, and the file still goes on to
                ' the move.
                DebugLog($"[DownloadViaBrowser] 文件头校验异常: {ex.Message}")
            End Try

            ' ===== Phase 6: 剪切至目标路径 =====
            Try
                Dim saveDir As String = Path.GetDirectoryName(savePath)
                If Not String.IsNullOrEmpty(saveDir) AndAlso Not Directory.Exists(saveDir) Then
                    Directory.CreateDirectory(saveDir)
                End If

                ' An existing target is deleted first because File.Move raises an error when the
                ' destination already exists.
                If File.Exists(savePath) Then
                    File.Delete(savePath)
                    DebugLog($"[DownloadViaBrowser] 已删除旧目标文件: {savePath}")
                End If

                ' Moving takes the file out of the download folder, so it will not be picked up
                ' again as new by a later call.
                File.Move(candidateFile, savePath)
                DebugLog($"[DownloadViaBrowser] 已剪切至目标路径: {savePath}")
            Catch ex As Exception
                DebugLog($"[DownloadViaBrowser] 移动文件异常: {ex.Message}")
                Return False
            End Try

            ' ===== 最终校验 =====
            downloadSuccess = File.Exists(savePath)
            ' The return value is taken from whether the target exists after the move, not from
            ' the earlier polling result.
            If downloadSuccess Then
                Dim fi4 As New FileInfo(savePath)
                DebugLog($"[DownloadViaBrowser] 下载成功: {savePath} ({fi4.Length} 字节)")
            Else
                DebugLog("[DownloadViaBrowser] 剪切后目标文件不存在，判定失败")
            End If

        Catch ex As Exception
            ' Any exception not handled by an inner phase ends here and yields False.
            DebugLog($"[DownloadViaBrowser] 整体异常: {ex.Message}")
            downloadSuccess = False
        End Try

        Return downloadSuccess
    End Function


    Public Function DownloadFileByHttp(url As String, savePath As String, Optional watermarkPdfPath As String = "",
                                       Optional useCookie As Object = True,
                                       Optional timeoutMs As Object = Nothing) As Boolean _
        Implements ICDPWebSocket.DownloadFileByHttp

        ' useCookie defaults to True, and a value Convert cannot read as Boolean also becomes
        ' True.
        Dim useCookieVal As Boolean = True
        If useCookie IsNot Nothing Then
            Try
                useCookieVal = Convert.ToBoolean(useCookie)
            Catch ex As Exception
                DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                useCookieVal = True
            End Try
        End If

        ' The HTTP timeout defaults to 60000 ms; unlike DownloadViaBrowser, no lower limit is
        ' applied.
        Dim timeoutMsVal As Integer = 60000
        If timeoutMs IsNot Nothing Then
            Try
                timeoutMsVal = Convert.ToInt32(timeoutMs)
            Catch ex As Exception
                DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                timeoutMsVal = 60000
            End Try
        End If

        ' A Nothing or zero-length result is treated as failure before anything is written to
        ' disk.
        Dim pdfBytes() As Byte = DownloadPdfBytesByHttp(url, useCookieVal, timeoutMsVal)
        If pdfBytes Is Nothing OrElse pdfBytes.Length = 0 Then
            DebugLog("[DownloadFileByHttp] 下载失败或响应为空")
            Return False
        End If

        Try
            Dim dir = Path.GetDirectoryName(savePath)
            If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then
                Directory.CreateDirectory(dir)
            End If
            ' The file is written, overwriting any existing file, before its content is validated;
            ' an existing file's content is restored if validation fails.
            Dim previousBytes() As Byte = If(File.Exists(savePath), File.ReadAllBytes(savePath), Nothing)
            File.WriteAllBytes(savePath, pdfBytes)
            DebugLog($"[DownloadFileByHttp] 保存完成: {savePath} ({pdfBytes.Length} 字节)")

            '下载后内容有效性校验：拦截服务器返回的错误页/HTML/过短内容
            If Not ValidateDownloadedFile(savePath, pdfBytes) Then
                ' Validation receives both the saved path and the in-memory bytes; on failure the
                ' method returns False even when earlier content was written back.
                If previousBytes IsNot Nothing Then File.WriteAllBytes(savePath, previousBytes)
                DebugLog($"[DownloadFileByHttp] 文件校验失败，已删除错误文件: {savePath}")
                Return False
            End If
        Catch ex As Exception
            DebugLog($"[DownloadFileByHttp] 写文件异常: {ex.Message}")
            Return False
        End Try

        '校验文件确实已写入磁盘（防止写入静默失败）
        If Not File.Exists(savePath) Then
            DebugLog($"[DownloadFileByHttp] 文件保存后校验通过但磁盘文件不存在: {savePath}")
            Return False
        End If

        ' A watermark step runs only when a watermark path is given; success then requires both
        ' AddWatermarkToFile returning True and the file still existing.
        If Not String.IsNullOrEmpty(watermarkPdfPath) Then
            If Not File.Exists(savePath) Then
                DebugLog($"[DownloadFileByHttp] 加水印前源文件丢失: {savePath}")
                Return False
            End If
            If AddWatermarkToFile(savePath, watermarkPdfPath) AndAlso File.Exists(savePath) Then
                DebugLog($"[DownloadFileByHttp] 水印添加成功: {savePath}")
                Return True
            Else
                DebugLog($"[DownloadFileByHttp] 水印添加失败或水印后文件丢失: {savePath}")
                Return False
            End If
        End If

        ' With no watermark requested, success is simply whether the saved file is present.
        Return File.Exists(savePath)
    End Function

End Class
End Namespace
