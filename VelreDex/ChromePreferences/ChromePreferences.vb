Imports System.IO
Imports Newtonsoft.Json.Linq

Namespace ChromePreferences
    ''' <summary>
    ''' Chrome 偏好设置配置工具：读写调试用户目录下 Default\Preferences（及 Bookmarks、Local State）的 JSON，
    ''' 下载路径、PDF、弹窗、书签栏、权限、启动页等，并建调试快捷方式。改配置前应先关闭 Chrome（运行中的 Chrome 退出时会覆盖文件）。
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    Public Class ChromePreferences
        Implements IChromePreferences

        ''' <summary>
        ''' Root user-data directory. Every file the class touches is built from it and it cannot
        ''' change after construction: Default\Preferences, Default\Bookmarks, Local State and Last
        ''' Version.
        ''' </summary>
        Protected ReadOnly _userDataDir As String

        ''' <summary>
        ''' Nothing is read or created here. Files are loaded on each call, so a missing directory
        ''' only shows up when a method first runs.
        ''' </summary>
        Public Sub New(Optional userDataDir As String = "C:\Temp\chrome_debug")
            _userDataDir = userDataDir
        End Sub

        ''' <summary>日志回调（程序把它接到自己的日志窗）</summary>
        Public Property LogAction As Action(Of String)

        ''' <summary>
        ''' Any exception from the callback is swallowed, so a failing log sink cannot abort a
        ''' configuration write. When no callback is set, messages are dropped.
        ''' </summary>
        Protected Sub Log(msg As String)
            Try
                If LogAction IsNot Nothing Then LogAction.Invoke(msg)
            Catch
            End Try
        End Sub

        ' ========== 属性 ==========

        ''' <summary>用户配置文件路径</summary>
        Public ReadOnly Property PreferencesPath As String Implements IChromePreferences.PreferencesPath
            Get
                ' Rebuilt from _userDataDir on each access. For example, a user-data directory
                ' D:\p gives D:\p\Default\Preferences.
                Return Path.Combine(PreferencesDirectory, "Preferences")
            End Get
        End Property

        ''' <summary>用户目录路径（用户数据目录下的 Default）</summary>
        Public ReadOnly Property PreferencesDirectory As String Implements IChromePreferences.PreferencesDirectory
            Get
                Return Path.Combine(_userDataDir, "Default")
            End Get
        End Property

        ''' <summary>Chrome 版本号：用户数据目录的 "Last Version"，没有时问可执行文件（--version）；取不到为 ""</summary>
        Public ReadOnly Property ChromeVersion As String Implements IChromePreferences.ChromeVersion
            Get
                Try
                    ' The Last Version file in the user-data root wins when it exists. Its text is
                    ' trimmed of surrounding whitespace, such as a trailing newline.
                    Dim lv As String = Path.Combine(_userDataDir, "Last Version")
                    If File.Exists(lv) Then Return File.ReadAllText(lv).Trim()
                    Dim exe As String = ChromeLauncher.FindChromePath()
                    ' The executable is asked only when one was found and the OS reports Unix. On
                    ' any other platform the result is "" and no process is started.
                    If exe = "" OrElse Environment.OSVersion.Platform <> PlatformID.Unix Then Return ""
                    Using p = Process.Start(New ProcessStartInfo(exe, "--version") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                        ' Stdout is read to the end before waiting. The pattern needs digits
                        ' followed by at least one ".digits" group, so output holding only a bare
                        ' number such as 12 yields "".
                        Dim m = System.Text.RegularExpressions.Regex.Match(p.StandardOutput.ReadToEnd(), "\d+(\.\d+)+")
                        ' Waits at most five seconds after the output is read. The matched text is
                        ' returned whether or not the process has exited by then.
                        p.WaitForExit(5000)
                        Return If(m.Success, m.Value, "")
                    End Using
                Catch
                    ' Every failure is folded into "" instead of being thrown, including an
                    ' unreadable file or a process that fails to start. IsVersionMatch therefore
                    ' treats it as an unknown version.
                    Return ""
                End Try
            End Get
        End Property

        ''' <summary>是否已配置下载路径（download.default_directory 非空）</summary>
        Public ReadOnly Property HasDownloadPathConfigured As Boolean Implements IChromePreferences.HasDownloadPathConfigured
            Get
                ' SelectToken walks the dotted path through nested objects. A missing key, or a
                ' missing file that loads as an empty object, gives Nothing and so False.
                Dim v As JToken = LoadPreferences().SelectToken("download.default_directory")
                Return v IsNot Nothing AndAlso CStr(v) <> ""
            End Get
        End Property

        ' ========== 文件读写 ==========

        ''' <summary>读配置 JSON；文件不存在或损坏时返回空对象</summary>
        Private Function LoadPreferences() As JObject
            ' Each call rereads the file from disk, so nothing is cached between methods and every
            ' method sees the latest saved state.
            Return LoadJsonFile(PreferencesPath)
        End Function

        Private Function LoadJsonFile(file As String) As JObject
            Try
                ' A missing file returns an empty object without logging. A file that exists but
                ' cannot be read, or whose root is not a JSON object, is logged and also gives an
                ' empty object, so the next write holds only the newly set keys.
                If IO.File.Exists(file) Then Return JObject.Parse(IO.File.ReadAllText(file))
            Catch ex As Exception
                Log(" [Chrome] 配置文件读取失败: " & ex.Message)
            End Try
            Return New JObject()
        End Function

        ''' <summary>写 JSON 文件（可先备份原文件为 .bak）</summary>
        Private Function WriteJsonFile(file As String, content As JObject, Optional createBackup As Boolean = True) As Boolean
            Try
                ' The parent folder is created first, so writing into a fresh user-data directory
                ' succeeds.
                Directory.CreateDirectory(Path.GetDirectoryName(file))
                ' The .bak copy is overwritten on every write. It therefore holds only the state
                ' just before the latest write.
                If createBackup AndAlso IO.File.Exists(file) Then IO.File.Copy(file, file & ".bak", True)
                ' Written as compact JSON in UTF-8 with no byte-order mark. Any IO error is logged
                ' and returned as False.
                IO.File.WriteAllText(file, content.ToString(Newtonsoft.Json.Formatting.None), New System.Text.UTF8Encoding(False))
                Return True
            Catch ex As Exception
                Log(" [Chrome] 配置文件写入失败: " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>按 "a.b.c" 路径设值，逐级补建对象；value 为 Nothing 时删除该键</summary>
        Private Shared Sub SetPath(prefs As JObject, dotted As String, value As JToken)
            ' For example, "download.default_directory" splits into "download" and
            ' "default_directory". The loop treats every part except the last as a container.
            Dim parts() As String = dotted.Split("."c)
            Dim cur As JObject = prefs
            For i As Integer = 0 To parts.Length - 2
                ' An intermediate key that is missing, or that holds a string, number or array, is
                ' replaced by a new empty object, and its old value is lost.
                Dim nxt As JObject = TryCast(cur(parts(i)), JObject)
                If nxt Is Nothing Then
                    nxt = New JObject()
                    cur(parts(i)) = nxt
                End If
                cur = nxt
            Next
            ' Nothing removes the last key, and removing an absent key does nothing. Parents
            ' created on the way stay behind even when they end up empty. A name with no dot is
            ' set directly on the root.
            If value Is Nothing Then cur.Remove(parts(parts.Length - 1)) Else cur(parts(parts.Length - 1)) = value
        End Sub

        ''' <summary>读配置、按 (路径,值) 逐项设值、写回</summary>
        Private Function Apply(ParamArray pairs() As Object) As Boolean
            Dim prefs As JObject = LoadPreferences()
            ' Steps over name/value pairs two at a time. For five arguments, i takes 0 and 2, so
            ' the fifth argument, a name with no value, is ignored.
            For i As Integer = 0 To pairs.Length - 2 Step 2
                ' A Nothing value becomes a key removal. Other values go through
                ' JToken.FromObject, so booleans and integers keep their JSON types and a String()
                ' array becomes a JSON array.
                SetPath(prefs, CStr(pairs(i)), If(pairs(i + 1) Is Nothing, Nothing, JToken.FromObject(pairs(i + 1))))
            Next
            ' All pairs are applied to one loaded object and written once, so a multi-key change
            ' costs one file write and one backup.
            Return WriteJsonFile(PreferencesPath, prefs)
        End Function

        ''' <summary>文本值转 JSON 值：true/false、数字、JSON 对象/数组原样解析，其余为字符串</summary>
        Private Shared Function ToToken(value As Object) As JToken
            ' Unlike Apply, Nothing becomes an explicit JSON null here. SetSetting therefore
            ' stores null instead of deleting the key.
            If value Is Nothing Then Return JValue.CreateNull()
            If TypeOf value IsNot String Then Return JToken.FromObject(value)
            Dim s As String = CStr(value).Trim()
            Dim b As Boolean, d As Double
            ' Boolean.TryParse ignores case, so "TRUE" and "false" become JSON booleans, while "1"
            ' and "0" fall through to the number branch.
            If Boolean.TryParse(s, b) Then Return New JValue(b)
            ' Parsed with the invariant culture and Float style, so "1.5" is a number while "1,5"
            ' is kept as text.
            If Double.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then
                ' Whole values within Long range become integers. For example, "3" and "3.0" both
                ' give 3, while "2.5" stays a double.
                Return If(d = Math.Floor(d) AndAlso Math.Abs(d) < Long.MaxValue, New JValue(CLng(d)), New JValue(d))
            End If
            ' Only text wrapped in matching braces or brackets is tried as JSON. A parse failure
            ' falls through to storing the text as a string.
            If (s.StartsWith("{") AndAlso s.EndsWith("}")) OrElse (s.StartsWith("[") AndAlso s.EndsWith("]")) Then
                Try
                    Return JToken.Parse(s)
                Catch
                End Try
            End If
            ' Returns the untrimmed original text, so surrounding spaces survive in string values
            ' even though the checks above used the trimmed copy.
            Return New JValue(CStr(value))
        End Function

        ' ========== 创建快捷方式 ==========

        ''' <summary>
        ''' 在桌面建 "Chrome调试模式.lnk"：目标为 Chrome，参数含调试端口、跨域许可与用户目录。返回快捷方式路径，失败返回 ""
        ''' </summary>
        Public Function CreateDebugShortcut(Optional shortcutPath As String = "",
                                            Optional userDataDir As String = "C:\Temp\chrome_debug",
                                            Optional port As Integer = 9222,
                                            Optional allowOrigins As String = "*") As String Implements IChromePreferences.CreateDebugShortcut
            Try
                ' Uses the same lookup as ChromeVersion. When nothing is found, the method logs
                ' the fact and returns "" without touching the desktop.
                Dim chromePath As String = ChromeLauncher.FindChromePath()
                If chromePath = "" Then
                    Log(" [Chrome] 未找到 Chrome，无法创建快捷方式")
                    Return ""
                End If
                ' With no path given, the shortcut goes onto the current user's desktop under a
                ' fixed name, overwriting any shortcut of that name.
                If shortcutPath = "" Then shortcutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "Chrome调试模式.lnk")
                Dim wsh As New IWshRuntimeLibrary.WshShell()
                Dim lnk As IWshRuntimeLibrary.IWshShortcut = CType(wsh.CreateShortcut(shortcutPath), IWshRuntimeLibrary.IWshShortcut)
                lnk.TargetPath = chromePath
                ' The user-data directory comes from the parameter, not from _userDataDir. For
                ' example, port 9222, origins * and directory D:\p give
                ' --remote-debugging-port=9222 --remote-allow-origins=* --user-data-dir="D:\p".
                ' Only the directory is quoted.
                lnk.Arguments = $"--remote-debugging-port={port} --remote-allow-origins={allowOrigins} --user-data-dir=""{userDataDir}"""
                lnk.WorkingDirectory = Path.GetDirectoryName(chromePath)
                lnk.Description = "Chrome远程调试模式（CDP自动化专用）"
                ' The ",0" suffix selects the first icon resource inside the executable.
                lnk.IconLocation = chromePath & ",0"
                lnk.Save()
                Log(" [Chrome] 调试快捷方式: " & shortcutPath)
                Return shortcutPath
            Catch ex As Exception
                Log(" [Chrome] 快捷方式创建失败: " & ex.Message)
                Return ""
            End Try
        End Function

        ' ========== 原子操作 ==========

        Public Function GetPreferencesJson() As String Implements IChromePreferences.GetPreferencesJson
            ' A missing or unreadable Preferences file yields "{}", because LoadPreferences falls
            ' back to an empty object.
            Return LoadPreferences().ToString(Newtonsoft.Json.Formatting.None)
        End Function

        Public Function GetPreferencesDictionary() As DictionaryCOM.DictionaryCOM Implements IChromePreferences.GetPreferencesDictionary
            ' The JSON text is converted by JsonCOM. TryCast returns Nothing if that conversion
            ' produces anything other than a DictionaryCOM.
            Return TryCast(New JsonCOM.JsonCOM().JsonToDictionaryCOM(GetPreferencesJson(), ""), DictionaryCOM.DictionaryCOM)
        End Function

        ''' <summary>以整段 JSON 覆盖配置文件（先校验为 JSON 对象；默认先备份）</summary>
        Public Function SavePreferences(jsonContent As String, Optional createBackup As Boolean = True) As Boolean Implements IChromePreferences.SavePreferences
            Try
                ' JObject.Parse rejects arrays, scalars and malformed text before any file
                ' operation, so the file is never replaced by content that is not an object.
                Return WriteJsonFile(PreferencesPath, JObject.Parse(jsonContent), createBackup)
            Catch ex As Exception
                Log(" [Chrome] 配置内容不是 JSON 对象: " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>结束所有 Chrome 进程（Windows chrome、Linux chromium），再等 waitMilliseconds 让文件句柄释放</summary>
        Public Sub KillChromeProcesses(Optional waitMilliseconds As Integer = 300) Implements IChromePreferences.KillChromeProcesses
            ' Targets processes named chrome or chromium. Each Kill is wrapped on its own, so a
            ' process that already exited or cannot be killed does not stop the loop.
            For Each p As Process In Process.GetProcessesByName("chrome").Concat(Process.GetProcessesByName("chromium"))
                Try
                    p.Kill()
                Catch
                End Try
            Next
            ' Kill does not wait for exit, so this fixed pause gives processes time to release the
            ' profile files. A value of 0 or less skips it.
            If waitMilliseconds > 0 Then Threading.Thread.Sleep(waitMilliseconds)
        End Sub

        Public Function IsChromeRunning() As Boolean Implements IChromePreferences.IsChromeRunning
            ' Matches by process name only, so any chrome or chromium process counts, whichever
            ' user-data directory it uses.
            Return Process.GetProcessesByName("chrome").Length > 0 OrElse Process.GetProcessesByName("chromium").Length > 0
        End Function

        ' ========== 灵活配置方法 ==========

        ''' <summary>按点分路径设一项配置（值的文本按 true/false、数字、JSON 解析）</summary>
        Public Function SetSetting(name As String, value As Object) As Boolean Implements IChromePreferences.SetSetting
            ' A blank name returns False without loading or writing anything.
            If String.IsNullOrWhiteSpace(name) Then Return False
            Dim prefs As JObject = LoadPreferences()
            ' The name is trimmed but not checked further. For example, "a..b" creates an
            ' empty-string key at the middle level.
            SetPath(prefs, name.Trim(), ToToken(value))
            ' Writes, and takes a backup, even when the new value equals the stored one.
            ' SetSettingsBatch skips such cases.
            Return WriteJsonFile(PreferencesPath, prefs)
        End Function

        ''' <summary>
        ''' 批量设值（字典：路径→值）。与现有值相等的项不写；返回未执行的项（路径→现有值）。
        ''' </summary>
        Public Function SetSettings(settings As Object) As DictionaryCOM.IDictionaryCOM Implements IChromePreferences.SetSettings
            ' A DictionaryCOM or any IDictionary is accepted. Any other argument, including
            ' Nothing, leaves both lists empty, so the batch writes nothing and returns an empty
            ' dictionary.
            Dim names As New List(Of Object)(), values As New List(Of Object)()
            Dim dic = TryCast(settings, DictionaryCOM.DictionaryCOM)
            If dic IsNot Nothing Then
                For Each k As Object In CType(dic.Keys(), IEnumerable)
                    names.Add(k) : values.Add(dic(CStr(k)))
                Next
            ElseIf TypeOf settings Is IDictionary Then
                For Each e As DictionaryEntry In CType(settings, IDictionary)
                    names.Add(e.Key) : values.Add(e.Value)
                Next
            End If
            Return SetSettingsBatch(names.ToArray(), values.ToArray())
        End Function

        ''' <summary>名称数组与值数组一一对应批量设值；返回与 SetSettings 相同</summary>
        Public Function SetSettingsBatch(names As Object, values As Object) As DictionaryCOM.IDictionaryCOM Implements IChromePreferences.SetSettingsBatch
            Dim skipped As New DictionaryCOM.DictionaryCOM()
            ' Names and values may also arrive as comma-separated strings. For example, names
            ' "a,b" with values "1,2" set a=1 and b=2.
            Dim nArr As Object() = ToObjectArray(names), vArr As Object() = ToObjectArray(values)
            Dim prefs As JObject = LoadPreferences()
            Dim changed As Boolean = False
            ' Pairs run up to the shorter array, and any extra names or values are ignored.
            For i As Integer = 0 To Math.Min(nArr.Length, vArr.Length) - 1
                ' Convert.ToString turns Nothing into "", so missing or blank names are skipped.
                Dim name As String = Convert.ToString(nArr(i)).Trim()
                If name = "" Then Continue For
                Dim newTok As JToken = ToToken(vArr(i))
                Dim oldTok As JToken = prefs.SelectToken(name)
                ' Both sides are compared as JSON after ToToken. A stored 1 and the text "1"
                ' therefore match and are skipped, while a missing key is always written.
                If oldTok IsNot Nothing AndAlso JToken.DeepEquals(oldTok, newTok) Then
                    ' The existing value is recorded as compact JSON text. For example, a stored
                    ' false is returned as "false".
                    skipped.Add(name, oldTok.ToString(Newtonsoft.Json.Formatting.None), False)
                Else
                    SetPath(prefs, name, newTok)
                    changed = True
                End If
            Next
            ' The file is written, with a backup, only when at least one entry changed. The
            ' returned dictionary lists the skipped entries, not whether the write succeeded.
            If changed Then WriteJsonFile(PreferencesPath, prefs)
            Return skipped
        End Function

        Private Shared Function ToObjectArray(o As Object) As Object()
            ' Nothing becomes an empty array, so batch callers simply do no work.
            If o Is Nothing Then Return New Object() {}
            ' Checked before IEnumerable, because a String would otherwise be split into single
            ' characters. Split does not trim, so "a, b" gives "a" and " b"; callers trim where
            ' needed.
            If TypeOf o Is String Then Return CStr(o).Split(","c).Cast(Of Object)().ToArray()
            Dim arr = TryCast(o, Array)
            ' Arrays of any rank are flattened in storage order, whatever their lower bounds.
            If arr IsNot Nothing Then Return arr.Cast(Of Object)().ToArray()
            Dim en = TryCast(o, IEnumerable)
            If en IsNot Nothing Then Return en.Cast(Of Object)().ToArray()
            ' Any other single object becomes a one-element array.
            Return New Object() {o}
        End Function

        ' ========== 便捷配置方法 ==========

        ''' <summary>浏览器下载目录（download.default_directory）；未配置时为系统默认下载目录</summary>
        Public Function GetDownloadPath() As String Implements IChromePreferences.GetDownloadPath
            Dim v As JToken = LoadPreferences().SelectToken("download.default_directory")
            ' A missing key or an empty string falls back to the user-profile Downloads folder.
            If v IsNot Nothing AndAlso CStr(v) <> "" Then Return CStr(v)
            Return GetSystemDefaultDownloadPath()
        End Function

        ''' <summary>弹窗权限：允许=1，阻止=2（profile.default_content_setting_values.popups）</summary>
        Public Overloads Function SetPopupPermission(allow As Boolean) As Boolean Implements IChromePreferences.SetPopupPermission
            ' Popup values 1 and 2 are written as JSON integers through Apply.
            Return Apply("profile.default_content_setting_values.popups", If(allow, 1, 2))
        End Function

        ''' <summary>系统默认下载目录（用户目录下的 Downloads）</summary>
        Public Function GetSystemDefaultDownloadPath() As String Implements IChromePreferences.GetSystemDefaultDownloadPath
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")
        End Function

        ''' <summary>设下载目录（不存在则建）与下载前是否询问</summary>
        Public Overloads Function SetDownloadPathConfig(Optional path As String = "D:\Chrome下载",
                                                        Optional promptForDownload As Boolean = False) As Boolean Implements IChromePreferences.SetDownloadPathConfig
            Try
                ' If the folder cannot be created, the failure is logged and False is returned
                ' before the preferences file is touched.
                Directory.CreateDirectory(path)
            Catch ex As Exception
                Log(" [Chrome] 下载目录无法创建: " & ex.Message)
                Return False
            End Try
            ' The same folder is written to both download.default_directory and
            ' savefile.default_directory in one write.
            Return Apply("download.default_directory", path, "download.prompt_for_download", promptForDownload,
                         "download.directory_upgrade", True, "savefile.default_directory", path)
        End Function

        ''' <summary>PDF 总是下载（不在浏览器内打开）</summary>
        Public Function SetAlwaysDownloadPDF(alwaysDownload As Boolean) As Boolean Implements IChromePreferences.SetAlwaysDownloadPDF
            Return Apply("plugins.always_open_pdf_externally", alwaysDownload)
        End Function

        Public Function SetBookmarkBarVisible(show As Boolean) As Boolean Implements IChromePreferences.SetBookmarkBarVisible
            Return Apply("bookmark_bar.show_on_all_tabs", show)
        End Function

        ' ===== 书签（Default\Bookmarks）=====

        Private ReadOnly Property BookmarksPath As String
            Get
                ' Bookmarks sits beside Preferences in the Default folder, so it follows
                ' _userDataDir in the same way.
                Return Path.Combine(PreferencesDirectory, "Bookmarks")
            End Get
        End Property

        ''' <summary>书签文件的书签栏节点（缺则建骨架）；folder 非空时取/建其下同名文件夹</summary>
        Private Shared Function BarNode(doc As JObject, folder As String) As JObject
            ' A document with no roots, such as a missing or unreadable file, gets a three-folder
            ' skeleton with ids 1 to 3. This is why NextId starts counting above 3.
            If doc("roots") Is Nothing Then
                doc("roots") = New JObject From {
                    {"bookmark_bar", New JObject From {{"children", New JArray()}, {"name", "书签栏"}, {"type", "folder"}, {"id", "1"}}},
                    {"other", New JObject From {{"children", New JArray()}, {"name", "其他书签"}, {"type", "folder"}, {"id", "2"}}},
                    {"synced", New JObject From {{"children", New JArray()}, {"name", "移动设备书签"}, {"type", "folder"}, {"id", "3"}}}}
                doc("version") = 1
            End If
            Dim bar As JObject = CType(doc("roots")("bookmark_bar"), JObject)
            ' An empty or Nothing folder name targets the bookmark bar itself.
            If String.IsNullOrEmpty(folder) Then Return bar
            ' Only direct children of the bar are searched, by type and exact name. The first
            ' match wins, so duplicate folder names reuse the earliest one.
            For Each c As JObject In CType(bar("children"), JArray)
                If CStr(c("type")) = "folder" AndAlso CStr(c("name")) = folder Then Return c
            Next
            ' A missing folder is appended at the end of the bar with a fresh id. It is only saved
            ' if AddBookmarks later writes the file.
            Dim f As New JObject From {{"children", New JArray()}, {"name", folder}, {"type", "folder"}, {"id", NextId(doc)}}
            CType(bar("children"), JArray).Add(f)
            Return f
        End Function

        Private Shared Function NextId(doc As JObject) As String
            Dim maxId As Long = 3
            ' Scans every property named id anywhere in the document, including nested folders,
            ' and skips ids that are not numeric.
            For Each t In doc.Descendants().OfType(Of JProperty)().Where(Function(p) p.Name = "id")
                Dim v As Long
                If Long.TryParse(CStr(t.Value), v) AndAlso v > maxId Then maxId = v
            Next
            ' For example, ids 1, 2, 3 and 7 give "8", and a fresh skeleton gives "4". Each call
            ' rescans, so bookmarks added in a loop get consecutive ids.
            Return (maxId + 1).ToString()
        End Function

        ''' <summary>书签栏（或其下文件夹）加书签；同文件夹下同网址已存在时不重复加。返回实际新增数</summary>
        Private Function AddBookmarks(pairs As List(Of KeyValuePair(Of String, String)), folder As String) As Integer
            ' A missing file loads as an empty object, which BarNode turns into the skeleton.
            Dim doc As JObject = LoadJsonFile(BookmarksPath)
            Dim node As JObject = BarNode(doc, folder)
            Dim children As JArray = CType(node("children"), JArray)
            Dim added As Integer = 0
            For Each kv In pairs
                ' Entries with a blank URL are dropped, while a blank name is accepted as is.
                If String.IsNullOrWhiteSpace(kv.Value) Then Continue For
                ' Duplicates are checked only among direct children of the target node. Items
                ' added earlier in this batch are already in children, so a URL repeated within
                ' one batch is also added once.
                If children.Any(Function(c) CStr(c("url")) = kv.Value) Then Continue For
                children.Add(New JObject From {{"id", NextId(doc)}, {"name", kv.Key}, {"type", "url"}, {"url", kv.Value}})
                added += 1
            Next
            doc.Remove("checksum") ' 校验和随内容变化，去掉后 Chrome 重新计算
            ' The file is written only when something was added. A failed write returns 0, so
            ' callers never count bookmarks that were not saved.
            If added > 0 AndAlso Not WriteJsonFile(BookmarksPath, doc) Then Return 0
            Return added
        End Function

        Public Function AddBookmarkToBar(name As String, url As String, Optional folder As String = "") As Boolean Implements IChromePreferences.AddBookmarkToBar
            ' True only when exactly one bookmark was added. A duplicate or blank URL gives False.
            Return AddBookmarks(New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)(name, url)}, folder) = 1
        End Function

        ''' <summary>bookmarks：字典（名称→网址）或 n×2 二维数组（名称, 网址）</summary>
        <System.Runtime.InteropServices.ComVisible(True)>
        Public Function AddBookmarksBatch(bookmarks As Object, Optional folder As String = "") As Integer Implements IChromePreferences.AddBookmarksBatch
            Dim pairs As New List(Of KeyValuePair(Of String, String))()
            Dim dic = TryCast(bookmarks, DictionaryCOM.DictionaryCOM)
            Dim arr = TryCast(bookmarks, Array)
            If dic IsNot Nothing Then
                For Each k As Object In CType(dic.Keys(), IEnumerable)
                    pairs.Add(New KeyValuePair(Of String, String)(CStr(k), Convert.ToString(dic(CStr(k)))))
                Next
            ElseIf arr IsNot Nothing AndAlso arr.Rank = 2 Then
                ' The array's own lower bounds are kept, because arrays from COM callers may start
                ' at 1. For example, a 1-based 2×2 array reads (1,1),(1,2) and then (2,1),(2,2).
                ' Only the first two columns are used.
                Dim c0 As Integer = arr.GetLowerBound(1)
                For r As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                    pairs.Add(New KeyValuePair(Of String, String)(Convert.ToString(arr.GetValue(r, c0)), Convert.ToString(arr.GetValue(r, c0 + 1))))
                Next
            End If
            Return AddBookmarks(pairs, folder)
        End Function

        Public Function AddBookmarksBatchFromArrays(names As Object, urls As Object, Optional folder As String = "") As Integer Implements IChromePreferences.AddBookmarksBatchFromArrays
            ' Names and URLs pair up by index up to the shorter list. Comma-separated strings work
            ' as well, but their parts are not trimmed.
            Dim n As Object() = ToObjectArray(names), u As Object() = ToObjectArray(urls)
            Dim pairs As New List(Of KeyValuePair(Of String, String))()
            For i As Integer = 0 To Math.Min(n.Length, u.Length) - 1
                pairs.Add(New KeyValuePair(Of String, String)(Convert.ToString(n(i)), Convert.ToString(u(i))))
            Next
            Return AddBookmarks(pairs, folder)
        End Function

        ' ========== 完整初始化 ==========

        ''' <summary>
        ''' 完整初始化：建下载目录，设下载路径（不询问）、PDF 直接下载、允许弹窗、显示书签栏，写回配置，并建调试快捷方式
        ''' </summary>
        Public Function InitializeFull(downloadPath As String) As Boolean Implements IChromePreferences.InitializeFull
            Try
                ' A folder that cannot be created throws into the Catch below, so nothing is
                ' written.
                Directory.CreateDirectory(downloadPath)
                ' All seven keys go out in a single write. If that write fails, no shortcut is
                ' created.
                If Not Apply("download.default_directory", downloadPath, "download.prompt_for_download", False,
                             "download.directory_upgrade", True, "savefile.default_directory", downloadPath,
                             "plugins.always_open_pdf_externally", True,
                             "profile.default_content_setting_values.popups", 1,
                             "bookmark_bar.show_on_all_tabs", True) Then Return False
                Log(" [Chrome] 偏好已写入: " & PreferencesPath)
                ' Success also requires the shortcut. If only the shortcut fails, the preferences
                ' stay written but the result is False.
                Return CreateDebugShortcut("", _userDataDir, 9222, "*") <> ""
            Catch ex As Exception
                Log(" [Chrome] 初始化失败: " & ex.Message)
                Return False
            End Try
        End Function

        ' ========== Chrome版本相关 ==========

        Public Function IsVersionMatch(versionPrefix As String) As Boolean Implements IChromePreferences.IsVersionMatch
            Dim v As String = ChromeVersion
            ' This is a plain string prefix with no dot boundary, so prefix "1" matches "1.0" and
            ' "10.2" alike. An unknown version ("") never matches.
            Return v <> "" AndAlso Not String.IsNullOrEmpty(versionPrefix) AndAlso v.StartsWith(versionPrefix.Trim())
        End Function

        ' ========== 配置备份与恢复 ==========

        Public Function BackupPreferences(targetPath As String) As Boolean Implements IChromePreferences.BackupPreferences
            Try
                ' Returns False when there is no Preferences file yet, instead of copying nothing.
                If Not File.Exists(PreferencesPath) Then Return False
                ' The full path resolves a relative target against the current directory, so its
                ' folder can be created first.
                Dim dir As String = Path.GetDirectoryName(Path.GetFullPath(targetPath))
                If dir <> "" Then Directory.CreateDirectory(dir)
                File.Copy(PreferencesPath, targetPath, True)
                Return True
            Catch ex As Exception
                Log(" [Chrome] 备份失败: " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>从备份恢复（备份须是 JSON 对象；当前文件先备份为 .bak）</summary>
        Public Function RestorePreferences(backupPath As String) As Boolean Implements IChromePreferences.RestorePreferences
            Try
                If Not File.Exists(backupPath) Then Return False
                ' Goes through SavePreferences, so a backup that is not a JSON object is rejected,
                ' and the current file is first copied to .bak.
                Return SavePreferences(File.ReadAllText(backupPath), True)
            Catch ex As Exception
                Log(" [Chrome] 恢复失败: " & ex.Message)
                Return False
            End Try
        End Function

        ' ========== 统一入口 ==========

        ''' <summary>
        ''' 按 mode 调对应方法：nameS 为配置名，valueS 为值/路径/JSON，singleValue 为开关或数值
        ''' </summary>
        Public Function ConfigByMode(mode As ChromeConfigMode, Optional nameS As String = "", Optional valueS As String = "", Optional singleValue As String = "") As Object Implements IChromePreferences.ConfigByMode
            ' Everything except "0" or "false", in any case and trimmed, counts as true, including
            ' an empty string. For example, "abc" gives flag True and num 0.
            Dim flag As Boolean = Not (singleValue.Trim() = "0" OrElse singleValue.Trim().ToLower() = "false")
            Dim num As Integer = 0
            Integer.TryParse(singleValue.Trim(), num)
            Select Case mode
                Case ChromeConfigMode.ConfigModify : Return SetSetting(nameS, valueS)
                Case ChromeConfigMode.GetDownloadPath : Return GetDownloadPath()
                Case ChromeConfigMode.AllowPopups : Return SetPopupPermission(True)
                Case ChromeConfigMode.BlockPopups : Return SetPopupPermission(False)
                ' Because an empty singleValue gives flag True, the extra non-empty check makes ""
                ' mean no prompting.
                Case ChromeConfigMode.SetDownloadPath : Return SetDownloadPathConfig(If(valueS = "", "D:\Chrome下载", valueS), singleValue <> "" AndAlso flag)
                Case ChromeConfigMode.AlwaysDownloadPDF : Return SetAlwaysDownloadPDF(flag)
                Case ChromeConfigMode.FullInitialize : Return InitializeFull(If(valueS = "", "D:\Chrome下载", valueS))
                Case ChromeConfigMode.GetJsonString : Return GetPreferencesJson()
                Case ChromeConfigMode.GetDictionary : Return GetPreferencesDictionary()
                Case ChromeConfigMode.ShowBookmarkBar : Return SetBookmarkBarVisible(flag)
                Case ChromeConfigMode.OverrideConfig : Return SavePreferences(valueS, True)
                Case ChromeConfigMode.OptimizeForAutomation : Return OptimizeForAutomation()
                Case ChromeConfigMode.SetPasswordManager : Return SetPasswordManagerEnabled(flag)
                Case ChromeConfigMode.SetAutofill : Return SetAutofillEnabled(flag)
                Case ChromeConfigMode.SetNotification : Return SetNotificationPermission(num)
                Case ChromeConfigMode.SetGeolocation : Return SetGeolocationPermission(num)
                ' An empty valueS passes Nothing, so mode 4 ends up with an empty startup_urls
                ' array.
                Case ChromeConfigMode.SetStartupBehavior : Return SetStartupBehavior(num, If(valueS = "", Nothing, CObj(valueS)))
                ' As for downloads, an empty singleValue means the homepage is not the new-tab
                ' page.
                Case ChromeConfigMode.SetHomepage : Return SetHomepage(valueS, singleValue <> "" AndAlso flag)
                Case ChromeConfigMode.SetHardwareAcceleration : Return SetHardwareAcceleration(flag)
                Case ChromeConfigMode.SetBlockThirdPartyCookies : Return SetBlockThirdPartyCookies(flag)
            End Select
            ' Any mode not listed above returns False and does nothing.
            Return False
        End Function

        ''' <summary>启动行为：1=继续上次浏览，4=打开特定网页（urls），5=打开新标签页</summary>
        Public Function SetStartupBehavior(mode As Integer, Optional urls As Object = Nothing) As Boolean Implements IChromePreferences.SetStartupBehavior
            ' For mode 4, URLs are trimmed and blanks dropped, so "a, ,b" stores ["a","b"]. Other
            ' modes write only restore_on_startup, and startup_urls stays untouched. Mode values
            ' are not validated.
            If mode = 4 Then Return Apply("session.restore_on_startup", mode, "session.startup_urls", ToObjectArray(urls).Select(Function(u) Convert.ToString(u).Trim()).Where(Function(u) u <> "").ToArray())
            Return Apply("session.restore_on_startup", mode)
        End Function

        Public Function SetHomepage(homepage As String, Optional isNewTab As Boolean = False) As Boolean Implements IChromePreferences.SetHomepage
            ' The home button is switched on with every call, whatever isNewTab is.
            Return Apply("homepage", homepage, "homepage_is_newtabpage", isNewTab, "browser.show_home_button", True)
        End Function

        Public Function SetPasswordManagerEnabled(enabled As Boolean) As Boolean Implements IChromePreferences.SetPasswordManagerEnabled
            ' Both keys receive the same value in one write.
            Return Apply("credentials_enable_service", enabled, "profile.password_manager_enabled", enabled)
        End Function

        Public Function SetAutofillEnabled(enabled As Boolean) As Boolean Implements IChromePreferences.SetAutofillEnabled
            ' Address and credit-card autofill are switched together in one write.
            Return Apply("autofill.profile_enabled", enabled, "autofill.credit_card_enabled", enabled)
        End Function

        ''' <summary>内容权限：1 允许，2 阻止，0 恢复默认（删除该项）</summary>
        Private Function SetContentSetting(name As String, allow As Integer) As Boolean
            ' Any value other than 1 or 2, such as 0, 3 or -1, becomes Nothing, which removes the
            ' key through Apply.
            Return Apply("profile.default_content_setting_values." & name, If(allow = 1 OrElse allow = 2, CObj(allow), Nothing))
        End Function

        Public Function SetNotificationPermission(allow As Integer) As Boolean Implements IChromePreferences.SetNotificationPermission
            Return SetContentSetting("notifications", allow)
        End Function

        Public Function SetGeolocationPermission(allow As Integer) As Boolean Implements IChromePreferences.SetGeolocationPermission
            Return SetContentSetting("geolocation", allow)
        End Function

        Public Function SetMediaPermissions(allow As Integer) As Boolean Implements IChromePreferences.SetMediaPermissions
            ' These are two separate writes, each with its own backup. The microphone write is
            ' skipped when the camera write fails, so the two can end up different.
            Return SetContentSetting("media_stream_camera", allow) AndAlso SetContentSetting("media_stream_mic", allow)
        End Function

        Public Function SetBlockThirdPartyCookies(block As Boolean) As Boolean Implements IChromePreferences.SetBlockThirdPartyCookies
            ' Stores a JSON boolean under profile, in the same file as the other preferences.
            Return Apply("profile.block_third_party_cookies", block)
        End Function

        ''' <summary>硬件加速：在用户数据目录的 Local State（hardware_acceleration_mode.enabled）</summary>
        Public Function SetHardwareAcceleration(enabled As Boolean) As Boolean Implements IChromePreferences.SetHardwareAcceleration
            ' Local State sits in the user-data root, not in Default, so it is read and written
            ' separately from Preferences.
            Dim localState As String = Path.Combine(_userDataDir, "Local State")
            Dim doc As JObject = LoadJsonFile(localState)
            ' The Boolean converts implicitly to a JToken, and any other keys in Local State are
            ' kept.
            SetPath(doc, "hardware_acceleration_mode.enabled", enabled)
            Return WriteJsonFile(localState, doc)
        End Function

        ''' <summary>自动化用：下载不询问、PDF 直接下载、允许弹窗、关闭密码管理与自动填充、阻止通知、关闭翻译提示</summary>
        Public Function OptimizeForAutomation() As Boolean Implements IChromePreferences.OptimizeForAutomation
            ' One write covers every key. The download folder is not touched, and notifications
            ' are blocked with 2.
            Return Apply("download.prompt_for_download", False, "plugins.always_open_pdf_externally", True,
                         "profile.default_content_setting_values.popups", 1,
                         "credentials_enable_service", False, "profile.password_manager_enabled", False,
                         "autofill.profile_enabled", False, "autofill.credit_card_enabled", False,
                         "profile.default_content_setting_values.notifications", 2, "translate.enabled", False)
        End Function
    End Class

    ''' <summary>
    ''' Chrome 查找与配置（程序的「配置 Chrome」与环境检测共用）
    ''' </summary>
    Public Class ChromeLauncher
        Inherits ChromePreferences

        ''' <summary>
        ''' Adds no state of its own. All preference methods work on the given user-data directory.
        ''' </summary>
        Public Sub New(Optional userDataDir As String = "C:\Temp\chrome_debug")
            MyBase.New(userDataDir)
        End Sub

        ''' <summary>
        ''' Chrome 可执行文件路径：注册表 App Paths、Program Files / LocalAppData 下的 chrome.exe，Linux 下 /usr/bin/chromium。找不到返回 ""
        ''' </summary>
        Public Shared Function FindChromePath() As String
            Try
                ' Reads the default value of the App Paths key. Registry errors are swallowed so
                ' the file checks below still run.
                Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\chrome.exe")
                    Dim p As String = If(key?.GetValue("")?.ToString(), "")
                    ' Quotes are trimmed before the file check, because the registry value may be
                    ' stored in quotes.
                    If p <> "" AndAlso File.Exists(p.Trim(""""c)) Then Return p.Trim(""""c)
                End Using
            Catch
            End Try
            ' Order matters, because the first existing file wins: machine-wide Program Files,
            ' then the x86 folder, then the per-user install, and last the Linux chromium path.
            Dim candidates() As String = {
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles), "Google\Chrome\Application\chrome.exe"),
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86), "Google\Chrome\Application\chrome.exe"),
                Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Google\Chrome\Application\chrome.exe"),
                "/usr/bin/chromium"}
            For Each c As String In candidates
                If File.Exists(c) Then Return c
            Next
            Return ""
        End Function

        ''' <summary>是否装有 Chrome</summary>
        Public Function IsChromeInstalled() As Boolean
            ' True whenever FindChromePath finds any candidate, including the Linux chromium path.
            Return FindChromePath() <> ""
        End Function
    End Class
End Namespace
