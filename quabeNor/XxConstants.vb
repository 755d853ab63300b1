''' <summary>
''' 全局只读常量表（纯数据，作用于全局，便于逐渐完善）
''' 后期统一维护入口：只在此处修改，代码逻辑不用动
''' </summary>
Module XxConstants
    ' ========== 官方地址 ==========
    Public Const OBS_BUCKET_URL As String = "https://files.vendor.example/"
    ''' <summary>
    ''' Bucket root from OBS_BUCKET_URL with a listing query string appended, so both constants must
    ''' be kept on the same host if the bucket moves.
    ''' </summary>
    Public Const OBS_LIST_URL As String = "https://files.vendor.example/?list-type=2"
    Public Const SITE_HOME As String = "https://www.vendor.example/"
    Public Const SITE_HELP As String = "https://www.vendor.example/article.php?id=52"
    ''' <summary>
    ''' Holds the same value as SITE_HOME, but the two are separate constants, so editing one leaves
    ''' the other unchanged.
    ''' </summary>
    Public Const SITE_DOWNLOAD As String = "https://www.vendor.example/"

    ' ========== 目录常量 ==========
    Public Const TORVEVEL_ROOT As String = "C:\.torvevel\"

    ' ========== 官方下载文件表（序号→名称） ==========
    Public ReadOnly FileKeyTable As New Dictionary(Of Integer, String) From {
        {1, "报关自动化助手"}, {2, "报关单综合处理软件"}, {3, "转关数据录入软件"},
        {4, "加工贸易综合处理软件"}, {5, "导入模版制作软件"}, {6, "报关随附单据操作程序"},
        {7, "通关程序用基础数据表"}, {8, "商品归类及综合查询软件"}, {9, "海关法规查询软件"},
        {10, "昕熙Excel工具箱"}, {11, "quabeNor"},
        {12, "Dll_1"}, {13, "DLL_installe_r"}, {14, "Visual_C++_2015"},
        {15, "WPS_Setup_15374"}, {16, "mysql-connector"}, {17, "chrome_installer"},
        {18, "chromedriver"}, {19, "chrome_installer109.exe"}, {20, "chromedriver109"},
        {21, "昕熙软件安装包"}, {22, "wps2019vba"}, {23, "chrome_installer109（32位）"},
        {24, "torvevel"}, {25, "商品数据导入新模板"}, {26, "转关单数据导入模板"},
        {27, "核注清单导入模板"},
        {28, "chrome-win"}
    }

    ' ========== 下载过滤词（隐藏的不想下载的东西，后期可删减） ==========
    Public ReadOnly DownloadFilterWords As String() = {
        "quabeNor", "DLL_installer", "安装包", "15374",
        "chrome_installer", "助手", "报关单综合", "加工贸易",
        "导入", "随附", "转关", "基础", ".xlsm"
    }

    ' ========== 下载文件Tag提示表（文件名含key则返回对应说明） ==========
    ' Tag措辞=文件作用+保存位置，针对下载文件弹窗，后期可完善
    Public ReadOnly TagTips As New Dictionary(Of String, String) From {
        {"wps2019vba", "安装WPS的VBA宏插件，安装后WPS可运行宏程序。安装前请关闭WPS全部窗口。" & vbCrLf & "保存位置：昕熙主目录\program（下载后自动启动安装）。"},
        {"WPS_Setup", "安装WPS 15374版本，该版本可正常控制浏览器。安装前请关闭WPS。" & vbCrLf & "保存位置：昕熙主目录\program。"},
        {"torvevel", "更新 C:\.torvevel 文件夹（含浏览器配置文件、模板数据等）。已存在的用户文件不会被覆盖。" & vbCrLf & "保存位置：昕熙主目录\program（压缩包），解压后内容归位至 C:\.torvevel。"},
        {"昕熙软件安装包", "下载并解压生成昕熙软件主目录（含 program\workbooks、program\.torvevel 结构）。" & vbCrLf & "保存位置：桌面（解压到 D 盘根目录后生成主目录）。"},
        {"quabeNor", "昕熙小助理，通关软件的安装维护平台。" & vbCrLf & "保存位置：昕熙主目录（下载后直接放至主目录）。"},
        {"chrome_installer", "Chrome浏览器安装包（当前模式下仅供下载，无需安装）。" & vbCrLf & "保存位置：昕熙主目录\program。"},
        {"chrome-win", "Chrome for Testing 绿色版压缩包（当前模式下仅供下载）。" & vbCrLf & "保存位置：昕熙主目录\program。"},
        {"工作簿", "通关程序工作簿。保存位置：程序类工作簿→昕熙主目录；基础类工作簿（基础数据表/归类/法规/工具箱）→ C:\.torvevel。"}
    }

    ' ========== 维护提示表（维护菜单条目名含key则返回对应提示） ==========
    Public ReadOnly MaintTips As New Dictionary(Of String, String) From {
        {"完整安装运行环境", "与【首次完整配置】按钮等效（含Chrome配置）。" & vbCrLf & "1、安装注册DLL组件、建立昕熙主目录（无主目录时自动下载安装包）；" & vbCrLf & "2、更新cqxx文件夹、工作簿归位；" & vbCrLf & "3、按需安装WPS宏插件、批量配置Chrome。" & vbCrLf & "执行中会自动关闭 Chrome / WPS / Excel。"},
        {"安装wps宏插件", "WPS使用宏程序时，必须预先安装宏插件！" & vbCrLf & "1、若主目录下不存在待安装文件，程序会先自动下载；" & vbCrLf & "2、确认电脑已安装好WPS程序，再执行安装操作；" & vbCrLf & "3、打开程序工作簿提示是否启用宏时，选择启用。"},
        {"cqxx文件夹更新", "文件夹 C:\.torvevel 下为昕熙通关软件的基础文档；" & vbCrLf & "1、已进行完整配置的，此文件夹已存在，非必要不用更新；" & vbCrLf & "2、未完整配置时，将主目录下的 .torvevel 文件夹复制到C盘根目录。"},
        {"安装wps15374版", "1、少数电脑WPS运行通关软件存在问题，只能使用特定版本（15374）；" & vbCrLf & "2、安装前需关闭电脑所有打开的工作簿，会有安装提示；" & vbCrLf & "3、不需预先卸载已有WPS，直接安装即可；" & vbCrLf & "4、若不能弹出安装窗口，多因安全软件拦截，退出安全软件后重试。"},
        {"取消wps沙箱保护", "新版WPS使用通关软件时，必须先取消沙箱保护！" & vbCrLf & "1、WPS首页右上角【全局设置】进入【设置】页面；" & vbCrLf & "2、【工作环境】版块，取消【沙箱保护】勾选；" & vbCrLf & "3、点击执行操作可跳转官网查看图文帮助。"},
        {"限制wps自动升级", "部分电脑只能使用特定版本WPS，必须限制自动升级！" & vbCrLf & "1、点击执行操作可跳转官网图文帮助页；" & vbCrLf & "2、按页面指引打开WPS配置工具的【升级设置】分页；" & vbCrLf & "3、选择【关闭自动升级】或【有更新时提醒我】，点击【确定】完成。"},
        {"结束chrome进程", "程序出现异常时，彻底结束chrome浏览器及驱动进程，重新开始。"},
        {"结束内嵌浏览器", "内嵌浏览器异常关闭/进程残留（表现为内嵌浏览器打不开或重启失败）时使用：" & vbCrLf & "1、先正常释放内嵌浏览器（关闭窗口、回收线程）；" & vbCrLf & "2、再清理残留的浏览器后台进程（只清理本程序的，不影响其他软件）；" & vbCrLf & "3、清理完成后即可正常重启内嵌浏览器。"},
        {"验证检测", "1、昕熙通关软件运行环境配置完成后，进行初步验证检测！" & vbCrLf & "2、完整的验证检测，请打开程序工作簿后，在程序窗体上进行！" & vbCrLf & "3、本功能可对运行环境进行检测，发现配置问题并给出解决方案，是一项常态化功能。"},
        {"检查工作簿宏环境", "检查当前打开的工作簿是否含宏、能否运行通关程序！" & vbCrLf & "1、列出 Excel 与 WPS 当前打开的全部工作簿，单击一项即开始检查；" & vbCrLf & "2、检查内容：文件格式是否支持宏、宏代码是否真实存在、宏安全级别、VBA 工程访问、工程保护；" & vbCrLf & "3、全程只读不写，不涉及工程密码，可放心对任意工作簿执行；" & vbCrLf & "4、若提示宏代码已被清除，可到【下载项目】列表重新下载新版本工作簿。"},
        {"通关业务全链测试", "把通关业务全部功能串成一条链自动测试（开发机专属）！" & vbCrLf & "1、Chrome 全链：登录 → 查询 → 列表 → 下载报关单 → 批量导出（输出区合并） → 导入 → 逻辑检查；" & vbCrLf & "2、内嵌全链：同上走内嵌浏览器；核注组：核注查询+列表 → 批量导出核注清单（输出区表体） → 导入核注清单数据；" & vbCrLf & "3、需人工配合的节点会弹窗提示（开页面/确认参数），导出档位与导入模式由测试程序自动预置不依赖人工；" & vbCrLf & "4、网页层面的导入写入为主，暂存/发送始终人工完成，不碰服务器。"}
    }

    ''' <summary>模糊查维护提示：菜单条目含key则返Tip正文；取不到返""（调用方跳过弹窗）</summary>
    Public Function GetMaintTip(itemName As String) As String
        ' Returns the tip of the first key that occurs anywhere inside the menu item name, as met
        ' while enumerating MaintTips. The match is case-sensitive, unlike GetTip, so an item
        ' written "安装WPS宏插件" would not match the key "安装wps宏插件". If a name contained two keys,
        ' which tip comes back depends on enumeration order.
        For Each kp As KeyValuePair(Of String, String) In MaintTips
            ' Contains is called on itemName, so a Nothing item name throws here rather than
            ' returning "".
            If itemName.Contains(kp.Key) Then Return kp.Value
        Next
        ' An empty string, not Nothing, is the no-match signal that callers test before showing a
        ' dialog.
        Return ""
    End Function

    ''' <summary>模糊取Tag：下载文件名含key则返Tag，取不到返""（调用方不弹Tag框）</summary>
    ''' <returns>命中返Tag文案，未命中返""</returns>
    Public Function GetTip(fileName As String) As String
        ' Both sides are lowercased, so the key "WPS_Setup" matches "wps_setup_15374.exe". The key
        ' "chrome_installer" also matches "chrome_installer109（32位）", because keys are substrings,
        ' not whole names. Since "工作簿" is itself a key, a name containing it is answered here
        ' before the pattern check below.
        For Each kp As KeyValuePair(Of String, String) In TagTips
            ' Each key is lowercased again on every pass. Putting a longer, more specific key
            ' earlier does not guarantee it wins, because only enumeration order decides which key
            ' is tried first.
            If fileName.ToLower().Contains(kp.Key.ToLower()) Then Return kp.Value
        Next
        ' 文件名以8位数字加Excel扩展名结尾的下载文件→按"工作簿"提示回退
        If System.Text.RegularExpressions.Regex.IsMatch(fileName, "[0-9]{8}\.xls[mx]?$", System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then Return TagTips("工作簿")
        ' This line is reached only when no key matched and the name does not end in eight digits
        ' followed by .xls, .xlsm or .xlsx, case-insensitive. For example, "工具箱12345678.XLSM"
        ' takes the workbook fallback, while "工具箱1234567.xlsm" (seven digits) or
        ' "工具箱12345678.xlsb" ends up here.
        Return ""
    End Function

End Module
