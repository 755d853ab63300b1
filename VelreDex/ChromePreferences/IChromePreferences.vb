' Defines numbered configuration modes and a dual COM interface for reading and editing a Chrome
' profile's preferences. The interface offers single steps: read the preferences as JSON or a
' DictionaryCOM, save JSON with an optional backup, and check for or end Chrome processes. It also
' has setters by name or in batches, convenience setters for downloads, pop-ups, bookmarks,
' startup, permissions and automation, backup and restore, and creation of a debug shortcut.
' ConfigByMode takes a ChromeConfigMode value and optional strings, and returns an Object.
Namespace ChromePreferences
    ''' <summary>
    ''' Chrome 配置模式的字母标识符
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("B1B2C3D4-E5F6-7890-1234-567890ABCDEF")>
    Public Enum ChromeConfigMode
        ''' <summary>
        ''' Values run 1 to 20 with no gaps, each marked by a short code in its trailing comment;
        ''' ConfigByMode takes one of them.
        ''' </summary>
        ConfigModify = 1                  ' cm - 配置修改
        ''' <summary>
        ''' Reading the download path (2) and setting it (5) are separate modes, so they call
        ''' different members.
        ''' </summary>
        GetDownloadPath = 2             ' dp/dw - 获取下载路径
        AllowPopups = 3                 ' ap - 允许弹窗
        BlockPopups = 4                 ' bp - 阻止弹窗
        SetDownloadPath = 5             ' sp/sw - 设置下载路径
        AlwaysDownloadPDF = 6           ' pdf - 总是下载PDF
        FullInitialize = 7                ' init - 完整初始化
        ''' <summary>
        ''' GetJsonString and GetDictionary name read modes, which is why ConfigByMode can return
        ''' data rather than only a flag.
        ''' </summary>
        GetJsonString = 8              ' j/json - 获取JSON字符串
        GetDictionary = 9           ' d/dict - 获取字典
        ShowBookmarkBar = 10                 ' bm - 显示书签栏
        OverrideConfig = 11             ' ow - 覆盖配置
        OptimizeForAutomation = 12              ' op - 优化自动化
        SetPasswordManager = 13          ' pw - 设置密码管理器
        SetAutofill = 14                  ' af - 设置自动填充
        SetNotification = 15           ' np - 设置通知权限
        SetGeolocation = 16            ' gp - 设置地理位置权限
        SetStartupBehavior = 17         ' sb - 设置启动行为
        SetHomepage = 18                  ' hp - 设置主页
        SetHardwareAcceleration = 19            ' hw - 硬件加速
        SetBlockThirdPartyCookies = 20    ' cp - 阻止第三方Cookie
    End Enum

    ''' <summary>
    ''' Chrome 偏好设置配置工具接口
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("E9560BC4-B856-4FDB-A670-5D99CEAB1E63")>
    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
    Public Interface IChromePreferences
        '如果查询到的不是常用方式，则使用getpreference获取文件字典或string到脚本内方便查询后返回到自动化脚本中，自动化脚本负责set后保存到文件
        '使用复制快捷方式到桌面时，自动生成调试端口和跨域与chrome配置文件的文件夹。另可使用mklink创建符号链接
        ' ========== 属性 ==========
        ReadOnly Property PreferencesPath As String                         ' 用户配置文件路径
        ''' <summary>
        ''' PreferencesPath, PreferencesDirectory, ChromeVersion and HasDownloadPathConfigured are
        ''' read-only; only the methods below change the settings.
        ''' </summary>
        ReadOnly Property PreferencesDirectory As String                    ' 用户目录路径
        ReadOnly Property ChromeVersion As String                           ' Chrome 版本号
        ReadOnly Property HasDownloadPathConfigured As Boolean              ' 是否已配置下载路径
        ' ========== 创建快捷方式 ==========
        Function CreateDebugShortcut(Optional shortcutPath As String = "", _
                                     Optional userDataDir As String = "C:\Temp\chrome_debug", _
                                     Optional port As Integer = 9222, _
                                     Optional allowOrigins As String = "*") As String
        '其他建议到桌面，执行脚本或快捷方式修改，防止误删
        ' ========== 原子操作 ==========
        Function GetPreferencesJson() As String                             ' 获取配置文件JSON字符串
        ''' <summary>
        ''' Returns the concrete DictionaryCOM, while SetSettings and SetSettingsBatch return the
        ''' IDictionaryCOM interface.
        ''' </summary>
        Function GetPreferencesDictionary() As DictionaryCOM.DictionaryCOM  ' 获取配置文件字典
        ''' <summary>
        ''' Takes the whole JSON text and, by default, keeps a backup before writing; the Boolean
        ''' reports success.
        ''' </summary>
        Function SavePreferences(jsonContent As String, _
                                   Optional createBackup As Boolean = True) As Boolean
        ''' <summary>
        ''' waitMilliseconds defaults to 300, and IsChromeRunning lets a caller test first.
        ''' </summary>
        Sub KillChromeProcesses(Optional waitMilliseconds As Integer = 300) ' 关闭Chrome进程
        Function IsChromeRunning() As Boolean                               ' 检查Chrome是否在运行
        ' ========== 灵活配置方法 ==========
        Function SetSetting(name As String, value As Object) As Boolean
        Function SetSettings(settings As Object) As DictionaryCOM.IDictionaryCOM '返回未成功的行，即想要set值与get到的配置文件原有值相等时不执行set操作
        ''' <summary>
        ''' Takes names and values as two separate Variants instead of one settings object, so their
        ''' entries are meant to line up by position.
        ''' </summary>
        Function SetSettingsBatch(names As Object, values As Object) As DictionaryCOM.IDictionaryCOM

        ' ========== 便捷配置方法 ============（默认不会报错的方法）
        ' ===获取信息===
        Function GetDownloadPath() As String
        Overloads Function SetPopupPermission(allow As Boolean) As Boolean  ' 设置弹窗权限
        Function GetSystemDefaultDownloadPath() As String                   ' 获取系统默认下载路径
        ''' <summary>
        ''' Called with no arguments, this uses "D:\Chrome下载" as the path and leaves
        ''' promptForDownload False.
        ''' </summary>
        Overloads Function SetDownloadPathConfig(Optional path As String = "D:\Chrome下载", _
                                        Optional promptForDownload As Boolean = False) As Boolean
        ' ===设置下载相关===
        Function SetAlwaysDownloadPDF(alwaysDownload As Boolean) As Boolean '设置总是下载PDF
        ''' <summary>
        ''' SetBookmarkBarVisible and AddBookmarkToBar return a Boolean; folder defaults to empty in
        ''' the add calls.
        ''' </summary>
        Function SetBookmarkBarVisible(show As Boolean) As Boolean
        Function AddBookmarkToBar(name As String, url As String, Optional folder As String = "") As Boolean
        ''' <summary>
        ''' Carries its own ComVisible attribute on top of the interface's, and returns an Integer
        ''' where the single add returns a Boolean.
        ''' </summary>
        <System.Runtime.InteropServices.ComVisible(True)> Function AddBookmarksBatch(bookmarks As Object, Optional folder As String = "") As Integer
        ''' <summary>
        ''' Takes names and urls as two parallel Variants instead of one bookmarks object.
        ''' </summary>
        Function AddBookmarksBatchFromArrays(names As Object, urls As Object, Optional folder As String = "") As Integer

        ' ========== 完整初始化 ==========
        Function InitializeFull(downloadPath As String) As Boolean
        ' ========== Chrome版本相关 ==========
        Function IsVersionMatch(versionPrefix As String) As Boolean

        ' ========== 配置备份与恢复 ==========
        Function BackupPreferences(targetPath As String) As Boolean
        Function RestorePreferences(backupPath As String) As Boolean

        ' ========== 统一入口：根据Mode自动调用方法 ==========（根据mode内容，自动调用对应函数，赋值。节省分支判读及存储空间，个人调用时可使用。自定义配置建议直接调用具体情况下的set函数来设置，不必冗余额外的mode分支判断代码。）
        Function ConfigByMode(mode As ChromeConfigMode, Optional nameS As String = "", Optional valueS As String = "", Optional singleValue As String = "") As Object
        ''' <summary>
        ''' mode is an Integer here, not a ChromeConfigMode, and urls defaults to Nothing.
        ''' </summary>
        Function SetStartupBehavior(mode As Integer, Optional urls As Object = Nothing) As Boolean
        Function SetHomepage(homepage As String, Optional isNewTab As Boolean = False) As Boolean
        Function SetPasswordManagerEnabled(enabled As Boolean) As Boolean
        Function SetAutofillEnabled(enabled As Boolean) As Boolean
        Function SetNotificationPermission(allow As Integer) As Boolean '用于设置网站通知的权限。2阻止，1允许，0默认1
        ''' <summary>
        ''' Geolocation and media permissions take the same Integer allow code as notifications.
        ''' </summary>
        Function SetGeolocationPermission(allow As Integer) As Boolean
        Function SetMediaPermissions(allow As Integer) As Boolean
        ''' <summary>
        ''' SetBlockThirdPartyCookies and SetHardwareAcceleration take a Boolean, unlike the Integer
        ''' permission setters.
        ''' </summary>
        Function SetBlockThirdPartyCookies(block As Boolean) As Boolean
        Function SetHardwareAcceleration(enabled As Boolean) As Boolean
        ''' <summary>
        ''' Takes no arguments and returns a Boolean, like InitializeFull.
        ''' </summary>
        Function OptimizeForAutomation() As Boolean
    End Interface
End Namespace
