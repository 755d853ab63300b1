Imports System.IO
Imports Newtonsoft.Json.Linq

Namespace ChromePreferences
    ''' <summary>
    ''' Chrome 偏好设置（调试用户目录下 Default\Preferences 的 JSON）读写：下载路径、PDF、弹窗、书签栏，及调试快捷方式
    ''' </summary>
    Public Class ChromePreferences

        Protected ReadOnly _userDataDir As String

        Public Sub New(Optional userDataDir As String = "C:\Temp\chrome_debug")
            _userDataDir = userDataDir
        End Sub

        ''' <summary>日志回调（程序把它接到自己的日志窗）</summary>
        Public Property LogAction As Action(Of String)

        Protected Sub Log(msg As String)
            Try
                If LogAction IsNot Nothing Then LogAction.Invoke(msg)
            Catch
            End Try
        End Sub

        ''' <summary>用户配置文件路径</summary>
        Public ReadOnly Property PreferencesPath As String
            Get
                Return Path.Combine(_userDataDir, "Default", "Preferences")
            End Get
        End Property

        ''' <summary>读配置 JSON；文件不存在或损坏时返回空对象</summary>
        Private Function LoadPreferences() As JObject
            Try
                If File.Exists(PreferencesPath) Then Return JObject.Parse(File.ReadAllText(PreferencesPath))
            Catch ex As Exception
                Log(" [Chrome] 配置文件读取失败: " & ex.Message)
            End Try
            Return New JObject()
        End Function

        ''' <summary>写回配置 JSON（先备份原文件为 Preferences.bak）</summary>
        Private Function SavePreferences(prefs As JObject) As Boolean
            Try
                Directory.CreateDirectory(Path.GetDirectoryName(PreferencesPath))
                If File.Exists(PreferencesPath) Then File.Copy(PreferencesPath, PreferencesPath & ".bak", True)
                File.WriteAllText(PreferencesPath, prefs.ToString(Newtonsoft.Json.Formatting.None), New System.Text.UTF8Encoding(False))
                Return True
            Catch ex As Exception
                Log(" [Chrome] 配置文件写入失败: " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>按 "a.b.c" 路径设值，逐级补建对象</summary>
        Private Shared Sub SetPath(prefs As JObject, dotted As String, value As JToken)
            Dim parts() As String = dotted.Split("."c)
            Dim cur As JObject = prefs
            For i As Integer = 0 To parts.Length - 2
                Dim nxt As JObject = TryCast(cur(parts(i)), JObject)
                If nxt Is Nothing Then
                    nxt = New JObject()
                    cur(parts(i)) = nxt
                End If
                cur = nxt
            Next
            cur(parts(parts.Length - 1)) = value
        End Sub

        ''' <summary>浏览器下载目录（download.default_directory）；未配置时为系统默认下载目录</summary>
        Public Function GetDownloadPath() As String
            Dim v As JToken = LoadPreferences().SelectToken("download.default_directory")
            If v IsNot Nothing AndAlso CStr(v) <> "" Then Return CStr(v)
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "Downloads")
        End Function

        ''' <summary>
        ''' 完整初始化：建下载目录，设下载路径（不询问）、PDF 直接下载、允许弹窗、显示书签栏，写回配置，并建调试快捷方式
        ''' </summary>
        Public Function InitializeFull(downloadPath As String) As Boolean
            Try
                Directory.CreateDirectory(downloadPath)
                Dim prefs As JObject = LoadPreferences()
                SetPath(prefs, "download.default_directory", downloadPath)
                SetPath(prefs, "download.prompt_for_download", False)
                SetPath(prefs, "download.directory_upgrade", True)
                SetPath(prefs, "savefile.default_directory", downloadPath)
                SetPath(prefs, "plugins.always_open_pdf_externally", True)
                SetPath(prefs, "profile.default_content_setting_values.popups", 1)
                SetPath(prefs, "bookmark_bar.show_on_all_tabs", True)
                If Not SavePreferences(prefs) Then Return False
                Log(" [Chrome] 偏好已写入: " & PreferencesPath)
                Return CreateDebugShortcut("", _userDataDir, 9222, "*") <> ""
            Catch ex As Exception
                Log(" [Chrome] 初始化失败: " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 在桌面建 "Chrome调试模式.lnk"：目标为 Chrome，参数含调试端口、跨域许可与用户目录。返回快捷方式路径，失败返回 ""
        ''' </summary>
        Public Function CreateDebugShortcut(Optional shortcutPath As String = "",
                                            Optional userDataDir As String = "C:\Temp\chrome_debug",
                                            Optional port As Integer = 9222,
                                            Optional allowOrigins As String = "*") As String
            Try
                Dim chromePath As String = ChromeLauncher.FindChromePath()
                If chromePath = "" Then
                    Log(" [Chrome] 未找到 Chrome，无法创建快捷方式")
                    Return ""
                End If
                If shortcutPath = "" Then shortcutPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "Chrome调试模式.lnk")
                Dim wsh As New IWshRuntimeLibrary.WshShell()
                Dim lnk As IWshRuntimeLibrary.IWshShortcut = CType(wsh.CreateShortcut(shortcutPath), IWshRuntimeLibrary.IWshShortcut)
                lnk.TargetPath = chromePath
                lnk.Arguments = $"--remote-debugging-port={port} --remote-allow-origins={allowOrigins} --user-data-dir=""{userDataDir}"""
                lnk.WorkingDirectory = Path.GetDirectoryName(chromePath)
                lnk.Description = "Chrome远程调试模式（CDP自动化专用）"
                lnk.IconLocation = chromePath & ",0"
                lnk.Save()
                Log(" [Chrome] 调试快捷方式: " & shortcutPath)
                Return shortcutPath
            Catch ex As Exception
                Log(" [Chrome] 快捷方式创建失败: " & ex.Message)
                Return ""
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Chrome 查找与配置（程序的「配置 Chrome」与环境检测共用）
    ''' </summary>
    Public Class ChromeLauncher
        Inherits ChromePreferences

        Public Sub New(Optional userDataDir As String = "C:\Temp\chrome_debug")
            MyBase.New(userDataDir)
        End Sub

        ''' <summary>
        ''' Chrome 可执行文件路径：注册表 App Paths、Program Files / LocalAppData 下的 chrome.exe，Linux 下 /usr/bin/chromium。找不到返回 ""
        ''' </summary>
        Public Shared Function FindChromePath() As String
            Try
                Using key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\App Paths\chrome.exe")
                    Dim p As String = If(key?.GetValue("")?.ToString(), "")
                    If p <> "" AndAlso File.Exists(p.Trim(""""c)) Then Return p.Trim(""""c)
                End Using
            Catch
            End Try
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
            Return FindChromePath() <> ""
        End Function
    End Class
End Namespace
