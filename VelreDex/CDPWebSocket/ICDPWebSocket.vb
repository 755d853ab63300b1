' Declares the dual, COM-visible interface through which COM clients such as VBA drive a
' browser-automation object. Its members connect on a debugging port, run scripts, find and act on
' page elements, read and write forms and tables, and handle layer dialogs, frames, cookies, HTTP
' requests, downloads, timers and a WebView2 window. The interface is Partial, so the members in
' ICDPWebSocketAddition.vb join this same interface under the Guid given here. Results come back
' as plain strings, Booleans and arrays or as the project's COM wrapper types. Several read-only
' properties can only report state the object keeps, so what they return depends on earlier calls.
Option Strict Off
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Imports VelreDex.JsonCOM
Imports VelreDex.DataFrameCOM
Imports WebSocket4Net
Imports WebSocket = WebSocket4Net.WebSocket
Imports System.Drawing.Imaging
Imports System.IO
Imports VelreDex.CDPWebSocket
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Namespace CDPWebSocket
    <ComVisible(True)>
    <Guid("DC3A0684-5A6D-4EA8-9B43-E8A59B3360EB")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Partial Public Interface ICDPWebSocket

        Function Version() As String
        Function PubInfo() As String

        ''' <summary>
        ''' Read-only and parameterless, so its value can only come from state the implementing
        ''' object keeps between calls. Reading it is therefore meaningful only in relation to the
        ''' calls made before it.
        ''' </summary>
        ReadOnly Property LastJson As String

        ''' <summary>
        ''' All three parameters are optional, so a COM caller that omits them gets port 9222,
        ''' forceReconnect False and preSleepMs 0. ConnectCX on the next line declares exactly the
        ''' same parameters and defaults, so a caller can switch between the two without changing
        ''' its arguments.
        ''' </summary>
        Function Connect(Optional forceReconnect As Boolean = False, Optional port As Integer = 9222, Optional preSleepMs As Integer = 0) As Boolean
        Function ConnectCX(Optional forceReconnect As Boolean = False, Optional port As Integer = 9222, Optional preSleepMs As Integer = 0) As Boolean
        ''' <summary>
        ''' PreConnect takes no reconnect or sleep options, and ensureChrome defaults to True.
        ''' PreConnectStatus, declared next, takes no arguments and returns a String, so any detail
        ''' beyond PreConnect's Boolean can only be read through that later call.
        ''' </summary>
        Function PreConnect(Optional port As Integer = 9222, Optional ensureChrome As Boolean = True) As Boolean
        Function PreConnectStatus() As String
        '==快速检查Session过期状态（轻量级，不触发完整重连）==
        Function CheckSessionExpired() As String

        '==检测SESSION过期 + 自动重新登录 + 重新打开页面 + 恢复WebSocket连接==
        '参数 cardPassword: 发卡密码，默认 "88888888"
        '参数 accountUser: 账户卡用户名，默认 "" (空则走单证卡登录)
        '参数 accountPass: 账户卡密码，默认 "" (空则走单证卡登录)
        '参数 maxWaitSeconds: 最大等待登录完成秒数，默认 30
        '参数 useCardLogin: True=使用发卡密码登录, False=使用账号密码登录，默认 True
        '参数 url: Session过期后重新打开的页面URL，默认 "https://swapp.singlewindow.cn/deskserver/sw/deskIndex?menu_id=dec001"
        '返回: 是否成功恢复连接（True=成功, False=失败）
        '=====================================================
        Function AutoRelogin(Optional cardPassword As String = "88888888", Optional accountUser As String = "", Optional accountPass As String = "", Optional maxWaitSeconds As Integer = 30, Optional useCardLogin As Boolean = True, Optional url As String = "https://swapp.singlewindow.cn/deskserver/sw/deskIndex?menu_id=dec001") As Boolean

        ''' <summary>
        ''' Start, Disconnect and the IsConnected family each take a single optional String whose
        ''' name stands as given and whose default is empty. Omitting it and passing an empty string
        ''' give the same argument value.
        ''' </summary>
        Function Start(Optional 强制连接9222_平替selenium功能 As String = "") As Boolean
        ''' <summary>
        ''' As a Sub, Disconnect reports nothing back. A caller that needs the state afterwards has
        ''' to ask IsConnected or ConnectionInfo.
        ''' </summary>
        Sub Disconnect(Optional 重置连接状态参数 As String = "")
        '连接有效时长（秒），可外部设置
        Property ConnectionValidDuration As Integer

        '获取连接详细信息
        Function ConnectionInfo() As String
        ''' <summary>
        ''' The four IsConnected checks share one shape, a Boolean result and one optional String,
        ''' and differ only in name and in that parameter's name. The comment on IsConnectedTrue
        ''' ties it to IsConnectedVerify, so keep their signatures aligned when changing either.
        ''' </summary>
        Function IsConnected(Optional 仅判断TCP连接不关注页面 As String = "") As Boolean

        Function IsConnectedAlive(Optional 平衡最佳_常规操作前检查 As String = "") As Boolean

        Function IsConnectedVerify(Optional 增强判断_网址判断但不自动修复 As String = "") As Boolean

        'IsConnectedTrue = IsConnectedVerify + 自动重连
        Function IsConnectedTrue(Optional Verify判断可自动重连 As String = "") As Boolean

        ''' <summary>
        ''' Both arguments are optional, with url empty and wait False by default, so NewPage() with
        ''' no arguments is a valid COM call.
        ''' </summary>
        Function NewPage(Optional url As String = "", Optional wait As Boolean = False) As Boolean
        ''' <summary>
        ''' The return is Object because the shape of the result varies with the Integer No, which
        ''' defaults to 7; a caller must check the Variant it receives. type_ defaults to the text
        ''' page and port to 9222. arg and the last Object parameter default to Nothing, and the
        ''' long-named Integer parameter defaults to 0.
        ''' </summary>
        Function GetList(Optional No As Integer = 7, Optional arg As String = Nothing, Optional type_ As String = "page", Optional qh As Boolean = False, Optional port As Integer = 9222, Optional No_返json字符串1返对象2_返id数组3url数组4title数组5四项二维数组6_返当前标签id7_url8_title9_无筛选url返当前id10返当前网址11 As Integer = 0, Optional arg筛选二维数组中url_全局对象http1处理 As Object = Nothing) As Object

        ''' <summary>
        ''' Exec and ExecuteScript take the same four parameters with the same defaults. script is
        ''' required, and args is Object so any COM Variant can be passed. The timeout is 15000 ms
        ''' (15 s), and wait is False.
        ''' </summary>
        Function Exec(script As String, Optional args As Object = Nothing, Optional timeoutMs As Integer = 15000, Optional wait As Boolean = False) As String
        ''' <summary>
        ''' The explicit ByVal changes nothing compared with Exec, because VB.NET parameters are
        ''' passed ByVal unless marked ByRef.
        ''' </summary>
        Function ExecuteScript(ByVal script As String, Optional ByVal args As Object = Nothing, Optional ByVal timeoutMs As Integer = 15000, Optional ByVal wait As Boolean = False) As String
        ''' <summary>
        ''' Unlike Exec, this member and the other ExecuteScriptTo conversions below take no
        ''' timeoutMs. Any time limit on them is decided by the implementation, not by the caller.
        ''' </summary>
        Function ExecuteScriptToDicColl(ByVal script As String, Optional ByVal args As Object = Nothing, Optional ByVal wait As Boolean = False, Optional 可返回vba的数组字典对象 As String = "") As Object
        ''' <summary>
        ''' ExecToObject and ExecuteScriptToDicListCOM declare identical parameters and defaults,
        ''' including the trailing optional String with the same name, and both return Object.
        ''' </summary>
        Function ExecToObject(ByVal script As String, Optional ByVal args As Object = Nothing, Optional ByVal wait As Boolean = False, Optional 返回COM字典数组及简单值 As String = "") As Object
        Function ExecuteScriptToDicListCOM(ByVal script As String, Optional ByVal args As Object = Nothing, Optional ByVal wait As Boolean = False, Optional 返回COM字典数组及简单值 As String = "") As Object
        ''' <summary>
        ''' These two return the IDictionaryCOM and IListCOM interfaces instead of Object, so
        ''' early-bound callers get member checking that the Object-returning variants above cannot
        ''' give.
        ''' </summary>
        Function ExecuteScriptToDicCOM(ByVal script As String, Optional ByVal args As Object = Nothing, Optional ByVal wait As Boolean = False) As DictionaryCOM.IDictionaryCOM
        Function ExecuteScriptToListCOM(ByVal script As String, Optional ByVal args As Object = Nothing, Optional ByVal wait As Boolean = False) As ListCOM.IListCOM
        ''' <summary>
        ''' Returns IWebElement, and the Elements variant below returns IWebElementCollection. These
        ''' are the same two types that LastElement, LastElements and every FindElement member use,
        ''' so results from script and from selectors can be handled alike.
        ''' </summary>
        Function ExecuteScriptToElement(script As String, Optional args As Object = Nothing, Optional wait As Boolean = False) As IWebElement
        '==执行 JavaScript 脚本并返回元素集合==
        Function ExecuteScriptToElements(script As String, Optional args As Object = Nothing, Optional wait As Boolean = False) As IWebElementCollection
        '==执行 JavaScript 脚本并返回 WebSocket 的完整 JSON 对象==
        Function ExecuteScriptWithResult(script As String) As JObject
        '==异步执行 JavaScript 脚本==
        Function ExecuteScriptAsync(script As String) As Task(Of String)
        ''' <summary>
        ''' Takes the same script and args pair as Exec but returns a String and has no timeout. The
        ''' third parameter is an optional String whose name stands as given.
        ''' </summary>
        Function GetScriptType(script As String, Optional args As Object = Nothing, Optional 只能轻量判断 As String = "") As String
        ''' <summary>
        ''' The only argument is an optional String that defaults to empty, so the call is
        ''' effectively parameterless and yields an IWebElement.
        ''' </summary>
        Function ActivateElement(Optional 基本只能获取焦点元素 As String = "") As IWebElement
        '==获取当前获取焦点元素（如果有）的已选中文本==
        Function GetSelectedText(Optional 基本只能获取焦点元素的选择文本 As String = "") As String
        ''' <summary>
        ''' Returns the element as IWebElement rather than a Boolean, so whether the click found its
        ''' target has to be judged from the returned object.
        ''' </summary>
        Function ClickElement(selector As String, Optional wait As Boolean = False) As IWebElement
        '==点击左侧菜单标题==
        Function ClickTitleSidebar(Optional title As String = "报关数据查询") As IWebElement
        '==点击顶部菜单栏标题==
        Function ClickTitleTopbar(Optional title As String = "报关数据查询") As IWebElement
        '==设置元素值（input/textarea/select/contenteditable）==
        Function SetElementValue(selector As String, value As String, Optional IsSendkeys As Boolean = False) As IWebElement
        ''' <summary>
        ''' GetElementText, GetElementHtml and GetElementAttribute take only a selector and return a
        ''' String. None of them has a wait or index parameter, unlike Text on the next line.
        ''' </summary>
        Function GetElementText(selector As String) As String
        ''' <summary>
        ''' Shares its whole parameter list with FE, FEs, FindElementByCss and FindElementsByCss,
        ''' but here baseSelector is required, index defaults to -1, and a String is returned
        ''' instead of elements. waitS is a Single, so a fractional wait such as 0.5 seconds can be
        ''' passed.
        ''' </summary>
        Function Text(baseSelector As String, Optional searchText As String = "", Optional index As Integer = -1, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional waitS As Single = 0, Optional mode As Integer = 0, Optional multi As String = "and或or", Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "", Optional index限制基础选择器 As String = "") As String
        Function GetElementHtml(selector As String) As String
        Function GetElementAttribute(selector As String, attributeName As String) As String
        ''' <summary>
        ''' GetElementIndexInfo returns a String, while GetElementIndex and GetElementIndexOfType
        ''' return Integer. Code that needs a number should use the last two rather than parse the
        ''' first.
        ''' </summary>
        Function GetElementIndexInfo(selector As String) As String
        Function GetElementIndex(selector As String) As Integer
        Function GetElementIndexOfType(selector As String) As Integer
        ''' <summary>
        ''' ElementExists takes only a selector. ElementExistsForEle adds one optional String whose
        ''' name mentions LastFoundElement, but the interface itself declares no member of that
        ''' name.
        ''' </summary>
        Function ElementExists(selector As String) As Boolean
        Function ElementExistsForEle(selector As String, Optional 元素同步赋给变量LastFoundElement As String = "") As Boolean
        '==发送键盘输入到当前焦点元素==
        Function SendKeys(text As String, Optional delayMs As Integer = 5, Optional wait As Boolean = False) As IWebElement
        '==发送键盘输入（指定选择器的变体，会自动聚焦元素后发送，也支持回车指令）==
        Function SendKeys(Optional selector As String = "当前", Optional text As String = "", Optional delayMs As Integer = 5, Optional wait As Boolean = False) As IWebElement
        '==清空并发送键盘输入（指定选择器）==
        Function SendKeysClear(Optional selector As String = "当前", Optional wait As Boolean = False) As IWebElement
        ''' <summary>
        ''' LastElement and LastElements have no setter anywhere in this interface, so they can
        ''' change only as a side effect of other calls.
        ''' </summary>
        ReadOnly Property LastElement() As IWebElement
        ReadOnly Property LastElements() As IWebElementCollection
        ''' <summary>
        ''' FE and FindElementByCss declare identical parameters and defaults. baseSelector defaults
        ''' to the text 11, index to 0, R to 1, C to 2, waitS and mode to 0, and multi to the
        ''' literal text and或or, which is what gets passed when a caller omits it.
        ''' </summary>
        Function FE(Optional baseSelector As String = "11", Optional searchText As String = "", Optional index As Integer = 0, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional waitS As Single = 0, Optional mode As Integer = 0, Optional multi As String = "and或or", Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "", Optional index限制基础选择器 As String = "") As IWebElement
        Function FindElementByCss(Optional baseSelector As String = "11", Optional searchText As String = "", Optional index As Integer = 0, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional waitS As Single = 0, Optional mode As Integer = 0, Optional multi As String = "and或or", Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "", Optional index限制基础选择器 As String = "") As IWebElement
        ''' <summary>
        ''' FEs and FindElementsByCss match FE and FindElementByCss except that index defaults to -1
        ''' and they return IWebElementCollection. A caller switching from the single to the plural
        ''' form therefore also changes the default index.
        ''' </summary>
        Function FEs(Optional baseSelector As String = "11", Optional searchText As String = "", Optional index As Integer = -1, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional waitS As Single = 0, Optional mode As Integer = 0, Optional multi As String = "and或or", Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "", Optional index限制基础选择器 As String = "") As IWebElementCollection
        Function FindElementsByCss(Optional baseSelector As String = "11", Optional searchText As String = "", Optional index As Integer = -1, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional waitS As Single = 0, Optional mode As Integer = 0, Optional multi As String = "and或or", Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "", Optional index限制基础选择器 As String = "") As IWebElementCollection
        ''' <summary>
        ''' The Name and Xpath pairs take a required baseSelector plus an optional searchText. The
        ''' LinkText and PartialLinkText pairs take only the text, with no base selector to narrow
        ''' the search.
        ''' </summary>
        Function FindElementByName(baseSelector As String, Optional searchText As String = "") As IWebElement
        Function FindElementsByName(baseSelector As String, Optional searchText As String = "") As IWebElementCollection
        Function FindElementByLinkText(linkText As String) As IWebElement
        Function FindElementsByLinkText(linkText As String) As IWebElementCollection
        Function FindElementByPartialLinkText(partialLinkText As String) As IWebElement
        Function FindElementsByPartialLinkText(partialLinkText As String) As IWebElementCollection
        Function FindElementByXpath(baseSelector As String, Optional searchText As String = "") As IWebElement
        Function FindElementsByXpath(baseSelector As String, Optional searchText As String = "") As IWebElementCollection

        '简单输入筛选-根据标签文本定位文本框（表单内所有控件，含input/textarea/select/链接式下拉框）
        Function FindTextForInput(labelText As String, Optional baseSelector As String = "form[id]", Optional index As Integer = 0, Optional multi As String = "and或or") As IWebElement
        ''' <summary>
        ''' Same parameters and defaults as FindTextForInput, including index 0, but it returns a
        ''' collection instead of a single element.
        ''' </summary>
        Function FindTextForInputS(labelText As String, Optional baseSelector As String = "form[id]", Optional index As Integer = 0, Optional multi As String = "and或or") As IWebElementCollection

        '根据按钮文本定位按钮
        Function FindTextForButton(Optional searchText As String = "查询", Optional baseSelector As String = "body button", Optional index As Integer = -1, Optional multi As String = "and或or") As IWebElement

        '根据单元格文本定位单元格
        Function FindTextForCells(Optional searchText As String = "", Optional R As Integer = -1, Optional C As Integer = -1, Optional index As Integer = -1, Optional baseSelector As String = "table[id][style]", Optional multi As String = "and或or") As IWebElementCollection

        '根据 OPTION 选项文本定位下拉框
        Function FindTextForOption(Optional optionText As String = "月", Optional baseSelector As String = "form[id]", Optional index As Integer = -1, Optional labelTag As String = "i") As IWebElement

        ''' <summary>
        ''' Returns String(), which a COM client receives as a string array rather than as a
        ''' collection object.
        ''' </summary>
        Function QuerySelectorAll(selector As String) As String()
        ''' <summary>
        ''' GetVisibleTextElements returns elements, while GetVisibleTexts returns the concrete
        ''' ListCOM.ListCOM class rather than the IListCOM interface used by ExecuteScriptToListCOM.
        ''' Both default containerSelector to body and unique to True.
        ''' </summary>
        Function GetVisibleTextElements(Optional containerSelector As String = "body", Optional unique As Boolean = True) As IWebElementCollection
        Function GetVisibleTexts(Optional containerSelector As String = "body", Optional unique As Boolean = True) As ListCOM.ListCOM

        ''' <summary>
        ''' The singular form returns one String with searchText optional. The plural form returns
        ''' String() with searchText required, and its maxResults defaults to 0.
        ''' </summary>
        Function FindSelectorBaseByText(baseSelector As String, Optional searchText As String = "", Optional returnIdOnly As Boolean = False, Optional 返回baseSelector对应元素 As String = "") As String
        Function FindSelectorsBaseByText(baseSelector As String, searchText As String, Optional returnIdOnly As Boolean = False, Optional maxResults As Integer = 0, Optional 返回baseSelector对应元素 As String = "") As String()

        ''' <summary>
        ''' Same shape as the Base pair above, except that searchText is required in both the
        ''' singular and the plural form here.
        ''' </summary>
        Function FindSelectorSearchByText(baseSelector As String, searchText As String, Optional returnIdOnly As Boolean = False, Optional 返回searchText对应元素 As String = "") As String
        Function FindSelectorsSearchByText(baseSelector As String, searchText As String, Optional returnIdOnly As Boolean = False, Optional maxResults As Integer = 0, Optional 返回searchText对应元素 As String = "") As String()
        ''' <summary>
        ''' GetSel and GetDefaultSelector declare identical parameters and defaults. baseSelector
        ''' defaults to empty and index to -1, and unlike FE they have no waitS, so they return a
        ''' selector String without any wait parameter.
        ''' </summary>
        Function GetSel(Optional baseSelector As String = "", Optional searchText As String = "", Optional index As Integer = -1, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional mode As Integer = 0, Optional multi As String = "and或or", Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "") As String
        Function GetDefaultSelector(Optional baseSelector As String = "", Optional searchText As String = "", Optional index As Integer = -1, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional mode As Integer = 0, Optional multi As String = "and或or", Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "") As String
        ''' <summary>
        ''' Returns the column position as an Integer. tableSelector defaults to table[id][style],
        ''' the same default as most table members in this interface.
        ''' </summary>
        Function GetColumnIndex(Optional tableSelector As String = "table[id][style]", Optional headerText As String = "") As Integer
        ''' <summary>
        ''' Several defaults in this interface, such as form[id]:eq(0), use the :eq() pseudo-class.
        ''' That pseudo-class belongs to jQuery, and standard engines such as querySelectorAll
        ''' reject it, so which syntax a selector uses matters.
        ''' </summary>
        Function IsJQuerySelector(selector As String) As Boolean
        Function GetUsername(Optional username As String = "") As String
        ''' <summary>
        ''' The form and table variants both take a comma-style fieldList String that defaults to
        ''' empty. The form variant keeps hidden and disabled fields by default, while the table
        ''' variant instead offers useDisplayTitle, which defaults to False.
        ''' </summary>
        Function GetFormEmptyJson(Optional baseSelector As String = "form[id]", Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True) As String
        Function GetTableEmptyJson(Optional baseSelector As String = "table[id][style]", Optional fieldList As String = "", Optional useDisplayTitle As Boolean = False) As String
        ''' <summary>
        ''' SF and SerializeForm declare identical parameters and defaults. Hidden and disabled
        ''' fields are included unless the caller passes False, and waitS defaults to 0.
        ''' </summary>
        Function SF(Optional baseSelector As String = "form[id]", Optional searchText As String = "", Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True, Optional waitS As Single = 0, Optional baseSelector_当前表单1税费当前表单2 As String = "") As String
        Function SerializeForm(Optional baseSelector As String = "form[id]", Optional searchText As String = "", Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True, Optional waitS As Single = 0, Optional baseSelector_当前表单1税费当前表单2 As String = "") As String
        ''' <summary>
        ''' Adds No, which defaults to 2, to the SerializeForm parameters. The declared return is
        ''' Object because No selects the shape of the result.
        ''' </summary>
        Function SerializeFormToObj(Optional baseSelector As String = "form[id]", Optional searchText As String = "", Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True, Optional No As Integer = 2, Optional waitS As Single = 0, Optional baseSelector_当前表单1税费当前表单2 As String = "", Optional No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "") As Object
        ''' <summary>
        ''' Same parameters as SerializeFormToObj, but the return is the concrete
        ''' DictionaryCOM.DictionaryCOM class. A caller expecting one of the array shapes cannot
        ''' receive them through this member.
        ''' </summary>
        Function SerializeFormToDic(Optional baseSelector As String = "form[id]", Optional searchText As String = "", Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True, Optional No As Integer = 2, Optional waitS As Single = 0, Optional baseSelector_当前表单1税费当前表单2 As String = "", Optional No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "") As DictionaryCOM.DictionaryCOM
        ''' <summary>
        ''' Returns the IJsonObject interface and has no No parameter, so the result always has that
        ''' single declared type.
        ''' </summary>
        Function SerializeFormToJsonObject(Optional baseSelector As String = "form[id]", Optional searchText As String = "", Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True, Optional waitS As Single = 0, Optional baseSelector_当前表单1税费当前表单2 As String = "") As JsonCOM.IJsonObject
        ''' <summary>
        ''' ST and SerializeTable declare identical parameters and defaults, with part body, mode
        ''' alldata and No2 1. mode is declared Object, so any COM Variant is accepted even though
        ''' its default is text.
        ''' </summary>
        Function ST(Optional baseSelector As String = "table[id][style]", Optional searchText As String = "", Optional part As String = "body", Optional fieldList As String = "", Optional useDisplayTitle As Boolean = False, Optional mode As Object = "alldata", Optional No2 As Integer = 1, Optional waitS As Single = 0, Optional baseSelector_当前列表1税费单列表2 As String = "", Optional No2_所有行1选中行2 As String = "", Optional mode_visible0_alldom1_alldata2 As String = "", Optional part_header_body_all As String = "") As String
        Function SerializeTable(Optional baseSelector As String = "table[id][style]", Optional searchText As String = "", Optional part As String = "body", Optional fieldList As String = "", Optional useDisplayTitle As Boolean = False, Optional mode As Object = "alldata", Optional No2 As Integer = 1, Optional waitS As Single = 0, Optional baseSelector_当前列表1税费单列表2 As String = "", Optional No2_所有行1选中行2 As String = "", Optional mode_visible0_alldom1_alldata2 As String = "", Optional part_header_body_all As String = "") As String
        ''' <summary>
        ''' The three conversion variants here add No, which defaults to 2, to the SerializeTable
        ''' parameters. They differ only in return type: Object, the ListCOM class and the
        ''' DataFrameCOM class.
        ''' </summary>
        Function SerializeTableToObj(Optional baseSelector As String = "table[id][style]", Optional searchText As String = "", Optional part As String = "body", Optional fieldList As String = "", Optional useDisplayTitle As Boolean = False, Optional mode As Object = "alldata", Optional No As Integer = 2, Optional No2 As Integer = 1, Optional waitS As Single = 0, Optional baseSelector_当前列表1税费单列表2 As String = "", Optional No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "", Optional No2_所有行1选中行2 As String = "", Optional mode_visible0_alldom1_alldata2 As String = "", Optional part_header_body_all As String = "") As Object
        Function SerializeTableToList(Optional baseSelector As String = "table[id][style]", Optional searchText As String = "", Optional part As String = "body", Optional fieldList As String = "", Optional useDisplayTitle As Boolean = False, Optional mode As Object = "alldata", Optional No As Integer = 2, Optional No2 As Integer = 1, Optional waitS As Single = 0, Optional baseSelector_当前列表1税费单列表2 As String = "", Optional No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "", Optional No2_所有行1选中行2 As String = "", Optional mode_visible0_alldom1_alldata2 As String = "", Optional part_header_body_all As String = "") As ListCOM.ListCOM
        Function SerializeTableToDataframeCOM(Optional baseSelector As String = "table[id][style]", Optional searchText As String = "", Optional part As String = "body", Optional fieldList As String = "", Optional useDisplayTitle As Boolean = False, Optional mode As Object = "alldata", Optional No As Integer = 2, Optional No2 As Integer = 1, Optional waitS As Single = 0, Optional baseSelector_当前列表1税费单列表2 As String = "", Optional No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "", Optional No2_所有行1选中行2 As String = "", Optional mode_visible0_alldom1_alldata2 As String = "", Optional part_header_body_all As String = "") As DataFrameCOM.DataFrameCOM

        '将表格序列化为 JSON 数组，mode控制返回行数（visible/all DOM/alldata）
        Function SerializeTableToJsonArray(Optional baseSelector As String = "table[id][style]", Optional searchText As String = "", Optional part As String = "body", Optional fieldList As String = "", Optional useDisplayTitle As Boolean = False, Optional mode As Object = "alldata", Optional waitS As Single = 0, Optional baseSelector_当前列表1税费单列表2 As String = "") As JsonCOM.IJsonArray

        ''' <summary>
        ''' jsonPath defaults to a JSONPath filter containing the tokens arg0 and arg1, and field
        ''' defaults to preNo. waitS defaults to 10 here, whereas the other serializers default to
        ''' 0, so this member's default wait differs from theirs.
        ''' </summary>
        Function SerializeTableWaitText(Optional baseSelector As String = "table[id][style]", Optional searchText As String = "", Optional jsonPath As String = "$[?(@.arg0=='arg1')]", Optional field As String = "preNo", Optional waitText As String = "", Optional Slice As String = "*", Optional waitS As Single = 10, Optional baseSelectorAlt As String = "") As Boolean

        '按行列选择器批量提取多行多列的文本数据
        Function ExtractRowsTextDic(rowsSelector As String, fieldSelectors As DictionaryCOM.DictionaryCOM) As ListCOM.ListCOM
        '按行列选择器批量提取多行多列的文本数据（字段名与选择器以分隔符分开）
        Function ExtractRowsText(rowsSelector As String, fieldNames As String, fieldSelectors As String, Optional delimiter As String = ",") As ListCOM.ListCOM

        '查询表单（流式API，支持链式调用）
        Function QF(Optional formSelector As String = "form[id]:eq(0)") As IFormQuery
        ''' <summary>
        ''' QF and QueryForm share one parameter and default and both return IFormQuery, the same
        ''' type returned by swTaxPayForm and swForm.
        ''' </summary>
        Function QueryForm(Optional formSelector As String = "form[id]:eq(0)") As IFormQuery

        '查询表格（流式API，支持链式调用）
        Function QT(Optional tableSelector As String = "table[id][style]:eq(0)", Optional containerSelector As String = "") As ITableQuery
        ''' <summary>
        ''' QT and QueryTable share both parameters and defaults and return ITableQuery, the same
        ''' type returned by swTaxPayTable.
        ''' </summary>
        Function QueryTable(Optional tableSelector As String = "table[id][style]:eq(0)", Optional containerSelector As String = "") As ITableQuery

        ''' <summary>
        ''' data is Object so any Variant can be passed, and the result is Object. Both flags
        ''' default to True.
        ''' </summary>
        Function ImportToElements(data As Object, Optional triggerEvents As Boolean = True, Optional skipNotFound As Boolean = True) As Object
        ''' <summary>
        ''' fieldMapping and data are Object, and matchStrategy is an Integer that defaults to 0.
        ''' triggerFields is a single String, and applyAgentSpecial is off unless passed.
        ''' </summary>
        Function ImportToForm(data As Object, Optional fieldMapping As Object = Nothing, Optional baseSelector As String = "form[id]:eq(0)", Optional matchStrategy As Integer = 0, Optional triggerFields As String = "", Optional applyAgentSpecial As Boolean = False) As Object
        ''' <summary>
        ''' section uses the FieldMapping.DataSection enum and defaults to All. titles and
        ''' keyMapping are Object, and isImport and extend both default to True.
        ''' </summary>
        Function ImportToForm2DArray(data As Object, Optional formSelector As String = "form[id]:eq(0)", Optional section As FieldMapping.DataSection = FieldMapping.DataSection.All, Optional titles As Object = Nothing, Optional keyMapping As Object = Nothing, Optional isImport As Boolean = True, Optional extend As Boolean = True, Optional triggerFields As String = "") As Object
        ''' <summary>
        ''' Unlike the form importers, this returns an Integer. append defaults to True, and
        ''' insertIndex is Object with a default of Nothing.
        ''' </summary>
        Function ImportToTable(data As Object, Optional tableSelector As String = "table[id][style]:eq(0)", Optional append As Boolean = True, Optional keyMapping As Object = Nothing, Optional insertIndex As Object = Nothing, Optional applyAgentSpecial As Boolean = False) As Integer
        ''' <summary>
        ''' Combines the 2D-array options of ImportToForm2DArray with the append and insertIndex
        ''' options of ImportToTable, and returns an Integer like ImportToTable.
        ''' </summary>
        Function ImportToTable2DArray(data As Object, Optional tableSelector As String = "table[id][style]:eq(0)", Optional section As FieldMapping.DataSection = FieldMapping.DataSection.All, Optional titles As Object = Nothing, Optional keyMapping As Object = Nothing, Optional isImport As Boolean = True, Optional extend As Boolean = True, Optional append As Boolean = True, Optional insertIndex As Object = Nothing) As Integer
        '更新现有表格（通过 JSON 路径匹配行），可选过滤条件
        Function UpdateToTable(jsonPaths As String, values As Object, Optional ByVal tableSelector As String = "table[id][style]:eq(0)", Optional createIfMissing As Boolean = True, Optional forceString As Boolean = True, Optional modifyMode As Integer = 0, Optional filterField As String = "", Optional filterMode As Integer = 1, Optional filterValue As String = "", Optional firstOnly As Boolean = True, Optional directUpdate As Boolean = True) As JsonCOM.JsonArray
        '将数据更新到表格页面指定行，支持指定起始行索引和列映射
        Function UpdateTableRow(data As Object, Optional tableSelector As String = "table[id][style]:eq(0)", Optional startIndex As Integer = 1, Optional keyMapping As Object = Nothing, Optional applyToAll As Boolean = False, Optional rowIndices As Object = Nothing) As Integer
        '将二维数组数据更新到表格页面指定行，支持指定数据区域
        Function UpdateTableRow2DArray(data As Object, Optional tableSelector As String = "table[id][style]:eq(0)", Optional section As FieldMapping.DataSection = FieldMapping.DataSection.All, Optional titles As Object = Nothing, Optional keyMapping As Object = Nothing, Optional isImport As Boolean = True, Optional extend As Boolean = True, Optional startIndex As Integer = 1, Optional applyToAll As Boolean = False, Optional rowIndices As Object = Nothing) As Integer
        ''' <summary>
        ''' startIndex defaults to 1, as in UpdateTableRow and UpdateTableRow2DArray. The endIndex
        ''' default is a large negative value rather than a row number.
        ''' </summary>
        Function DeleteTableRow(Optional tableSelector As String = "table[id][style]", Optional startIndex As Integer = 1, Optional endIndex As Integer = -999999) As Integer

        ''' <summary>
        ''' layerIndex defaults to -1 in every layer member that takes it, and context, where
        ''' present, defaults to empty. Omitting both selects the same layer target across all of
        ''' them.
        ''' </summary>
        Function IsLayerExists(Optional searchAllFrames As Boolean = True, Optional layerIndex As Integer = -1) As Boolean
        ''' <summary>
        ''' timeoutSeconds is a Single that defaults to 10 and preSleepMs defaults to 100, so the
        ''' units are mixed. WaitLayerDialogInfo below has the same timeout and title parameters, no
        ''' preSleepMs, and a String result.
        ''' </summary>
        Function WaitLayerDialog(Optional timeoutSeconds As Single = 10, Optional expectedTitle As String = "", Optional preSleepMs As Integer = 100) As Boolean

        '专门等待弹窗出现，失败时返回详细状态信息
        Function WaitLayerDialogInfo(Optional timeoutSeconds As Single = 10, Optional expectedTitle As String = "") As String

        ''' <summary>
        ''' GetLayerContent adds maxLength, which defaults to 500, ahead of the usual context and
        ''' layerIndex pair. Its other parameters match GetLayerTitle.
        ''' </summary>
        Function GetLayerTitle(Optional context As String = "", Optional layerIndex As Integer = -1) As String
        Function GetLayerContent(Optional maxLength As Integer = 500, Optional context As String = "", Optional layerIndex As Integer = -1) As String
        ''' <summary>
        ''' Returns the index as a String, while every layerIndex parameter in this interface is an
        ''' Integer, so the result must be converted before it is passed back.
        ''' </summary>
        Function GetLayerIndexByTitle(title As String, Optional partialMatch As Boolean = True) As String
        Function GetAllLayersInfo() As String
        Function GetLayerDebugInfo(Optional context As String = "", Optional layerIndex As Integer = -1) As String
        ''' <summary>
        ''' closeMode defaults to the text button. buttonText has its own text default, and wait is
        ''' False unless passed.
        ''' </summary>
        Function CloseLayer(Optional buttonText As String = "关闭", Optional closeMode As String = "button", Optional context As String = "", Optional layerIndex As Integer = -1, Optional wait As Boolean = False) As Boolean
        Function CloseAllLayers(Optional wait As Boolean = False) As Boolean
        ''' <summary>
        ''' Mirrors WaitLayerDialog, with timeoutSeconds a Single defaulting to 10, but it targets a
        ''' layer through context and layerIndex and has no preSleepMs.
        ''' </summary>
        Function WaitForLayerClose(Optional timeoutSeconds As Single = 10, Optional context As String = "", Optional layerIndex As Integer = -1) As Boolean
        Function FindElementInLayer(selector As String, Optional context As String = "", Optional layerIndex As Integer = -1) As IWebElement
        Function FindElementsInLayer(selector As String, Optional context As String = "", Optional layerIndex As Integer = -1) As IWebElementCollection
        ''' <summary>
        ''' ClickLayerButton and SetLayerValue return Boolean rather than an element, unlike
        ''' ClickElement and SetElementValue for the main page.
        ''' </summary>
        Function ClickLayerButton(buttonText As String, Optional context As String = "", Optional layerIndex As Integer = -1, Optional wait As Boolean = False) As Boolean
        Function SetLayerValue(selector As String, value As String, Optional context As String = "", Optional layerIndex As Integer = -1) As Boolean
        Function SerializeLayerForm(Optional baseSelector As String = "div[class*='layui-layer'] form[id]", Optional searchText As String = "", Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True) As String
        ''' <summary>
        ''' returnByValue defaults to True, and the result is always a String whatever the script
        ''' yields.
        ''' </summary>
        Function ExecInLayer(script As String, Optional returnByValue As Boolean = True, Optional context As String = "", Optional layerIndex As Integer = -1) As String
        Function FindTableInLayer(Optional tableSelector As String = "table", Optional context As String = "", Optional layerIndex As Integer = -1) As IWebElement
        '将弹窗内表格序列化为 JSON 数组，每个元素是一个行对象
        Function SerializeLayerTable(Optional tableSelector As String = "div[class*='layui-layer'] table[id]", Optional part As String = "body", Optional fieldList As String = "", Optional mode As Object = "alldata", Optional context As String = "") As String
        Function GetLayerTableRows(Optional tableSelector As String = "table", Optional context As String = "", Optional layerIndex As Integer = -1) As Integer

        '初始化iFrame，常用于再次 GetList后重连iframe
        Function SwitchToFrame(Optional forceReconnect As Boolean = False, Optional frameSelector As String = "iframe[name]:not([style*=""display: none;""])", Optional name As String = Nothing) As Boolean
        ''' <summary>
        ''' Parameterless Boolean. SwitchToFrame and SwitchTo take targets, while this member takes
        ''' none.
        ''' </summary>
        Function SwitchToDocument() As Boolean
        '智能切换，根据参数类型和matchMode自动识别或按指定方式切换标签页/iframe
        Function SwitchTo(identifier As Object, Optional matchMode As Integer = 0, Optional ByVal matchMode_0自动识别1索引2标题3URL As String = "") As Boolean
        ''' <summary>
        ''' Shares timeoutSeconds 30 and No 1 with Navigate below. waitIdle defaults to True, and
        ''' the two trailing optional Strings have names that stand as given.
        ''' </summary>
        Function SwitchToWindow(url As String, Optional timeoutSeconds As Single = 30, Optional No As Integer = 1, Optional waitIdle As Boolean = True, Optional No若完整网址_当前页面1新开页面2 As String = "", Optional ByVal 可匹配url或title切换_支持星号通配符 As String = "") As Boolean

        '判断是否是单证窗口的网址
        Function isUrl(url As String) As Boolean
        'IsSingleWindowURL:判断给定的 URL 是否属于当前系统允许自动切换的页面范围
        '若传入url，以传入url为基础，否则基于当前页面 URL
        '返回值: True - 是自动切换范围内的页面; False - 不是自动切换范围内的页面
        Function IsSingleWindowURL(Optional url_ As Object = Nothing) As Boolean
        ''' <summary>
        ''' Unlike IsSingleWindowURL, which takes an optional Object url_, this member takes no
        ''' arguments and returns Boolean.
        ''' </summary>
        Function SwIsAutoSwitchable() As Boolean
        ''' <summary>
        ''' args is Object, so scalars, arrays and delimited text can all be passed.
        ''' treatDelimitedAsMulti defaults to False.
        ''' </summary>
        Function IsSingleValue(args As Object, Optional treatDelimitedAsMulti As Boolean = False) As Boolean

        ''' <summary>
        ''' These three properties are read-only and nothing in this interface sets them directly.
        ''' They can change only as a side effect of other calls.
        ''' </summary>
        ReadOnly Property CurrentFrameSelector As String
        ReadOnly Property CurrentFrameInfo As String
        ReadOnly Property CurrentFrameName As String
        ''' <summary>
        ''' GetFirstLevelFrames and GetFrameTree return String, while IsFrameSwitchedSuccessfully
        ''' returns a Boolean and takes no target.
        ''' </summary>
        Function IsFrameSwitchedSuccessfully() As Boolean
        Function GetFirstLevelFrames() As String
        Function GetFrameTree() As String

        ''' <summary>
        ''' Returns the IDictionaryCOM interface rather than a class, unlike the many
        ''' DictionaryCOM.DictionaryCOM results elsewhere in this interface.
        ''' </summary>
        Function CheckPageHealth() As IDictionaryCOM

        '处理 JavaScript 弹窗（alert/confirm/prompt）
        Function HandleDialog(Optional accept As Boolean = True, Optional promptText As String = "") As Boolean
        ''' <summary>
        ''' timeoutSeconds defaults to 30 and No to 1, the same defaults as SwitchToWindow.
        ''' </summary>
        Function Navigate(url As String, Optional timeoutSeconds As Single = 30, Optional No As Integer = 1, Optional No仅完整网址_当前页面1新开页面2 As String = "") As Boolean
        '==Get2(加载指定网址)==
        Function Get2(ByVal url As String, Optional 模拟selenium的Get2加载网址 As String = "") As Boolean
        ''' <summary>
        ''' Url and Title return a single String, while Urls and Titles return Object, so their
        ''' plural results come back as a Variant.
        ''' </summary>
        Function Url() As String
        Function Urls() As Object
        ''' <summary>
        ''' Returns the requests as one JSON String. GetNetworkRequests further down returns an
        ''' array of Dictionary(Of String, String) instead.
        ''' </summary>
        Function GetNetworkRequestsJson() As String
        Function Title() As String
        Function Titles() As Object
        ''' <summary>
        ''' Reload defaults ignoreCache to False. GoBack and GoForward both default wait to False.
        ''' </summary>
        Function Reload(Optional ignoreCache As Boolean = False) As Boolean
        Function GoBack(Optional wait As Boolean = False) As Boolean
        Function GoForward(Optional wait As Boolean = False) As Boolean
        ''' <summary>
        ''' GetHtml and GetOuterHtml are both parameterless and return String.
        ''' </summary>
        Function GetHtml() As String
        Function GetOuterHtml() As String
        '捕获当前页面截图（可选保存到文件）
        Function GetScreenshot(Optional savePath As String = "") As String
        '获取当前视口尺寸（窗口可见区域大小）
        Function GetViewportSize() As Dictionary(Of String, Integer)
        '设置视口尺寸
        Function SetViewportSize(width As Integer, height As Integer) As Boolean

        '获取当前表单ID
        Function CurrentFormId(Optional selector As String = "form[id]",
                              Optional 前缀 As String = "#",
                              Optional index As Integer = 0) As String

        '获取当前表格ID
        Function CurrentTableId(Optional selector As String = "table[id][style]",
                               Optional 前缀 As String = "#",
                               Optional index As Integer = 0) As String

        ''' <summary>
        ''' GetCookiesJson returns all cookies as JSON text, and GetCookie returns one value by name
        ''' as a String.
        ''' </summary>
        Function GetCookiesJson() As String
        Function GetCookie(name As String) As String
        ''' <summary>
        ''' expires is a Double that defaults to 0, and path defaults to the root path. domain
        ''' defaults to empty.
        ''' </summary>
        Function SetCookie(name As String, value As String, Optional domain As String = "", Optional path As String = "/", Optional expires As Double = 0) As Boolean
        ''' <summary>
        ''' Cookies are identified by name, domain and path together. Deleting with a path or domain
        ''' other than the one the cookie was set with can therefore leave it in place.
        ''' </summary>
        Function DeleteCookie(name As String, Optional domain As String = "", Optional path As String = "/") As Boolean
        ''' <summary>
        ''' ClearCookies here and ClearBrowserCookies in the partial file are both parameterless
        ''' Boolean members.
        ''' </summary>
        Function ClearCookies() As Boolean
        '获取页面性能数据
        Function EvaluatePerformance() As Dictionary(Of String, Object)
        '获取控制台日志输出
        Function GetConsoleLog() As String()
        '获取页面网络请求
        Function GetNetworkRequests() As Dictionary(Of String, String)()
        ''' <summary>
        ''' Returns a path String and takes no parameters.
        ''' </summary>
        Function FindChromePathRobust() As String
        ''' <summary>
        ''' debugPort defaults to 9222, the same default port as Connect, ConnectCX, PreConnect and
        ''' GetList.
        ''' </summary>
        Function EnsureChromeRunning(Optional debugPort As Integer = 9222, Optional userDataDir As String = "C:\Temp\chrome_debug") As Boolean
        ''' <summary>
        ''' All three parameters are required here, unlike EnsureChromeRunning, which defaults its
        ''' port and directory.
        ''' </summary>
        Function CreateChromeShortcut(shortcutPath As String, debugPort As Integer, userDataDir As String) As Boolean

        '处理JS弹窗
        Function AcceptAlert(Optional promptText As String = "") As Boolean
        ''' <summary>
        ''' DismissAlert and GetAlertText take no parameters. AcceptAlert and HandleDialog are the
        ''' members that carry promptText.
        ''' </summary>
        Function DismissAlert() As Boolean
        Function GetAlertText() As String

        ''' <summary>
        ''' Despite its name, WaitAsync returns Boolean rather than a Task, unlike
        ''' ExecuteScriptAsync. scene is a required Object, the timeout is 30 s, and preSleepMs and
        ''' pollIntervalMs both default to 200 ms.
        ''' </summary>
        Function WaitAsync(scene As Object, Optional arg As String = "", Optional timeoutSeconds As Single = 30, Optional preSleepMs As Integer = 200, Optional pollIntervalMs As Integer = 200, Optional Reconnect As Boolean = False, Optional ws即ws等待场景 As String = "") As Boolean
        ''' <summary>
        ''' timeoutSeconds is in seconds while idleTimeMS and preSleepMs are in milliseconds. With
        ''' the defaults, that means an overall limit of 30 s (30000 ms) against an idle window of
        ''' 300 ms.
        ''' </summary>
        Function WaitForNetworkIdle(Optional timeoutSeconds As Single = 30, Optional idleTimeMS As Integer = 300, Optional preSleepMs As Integer = 100) As Boolean
        ''' <summary>
        ''' baseSelector is required, and timeoutSeconds defaults to 10. mode, multi and the
        ''' long-named String match the defaults used by FE.
        ''' </summary>
        Function WaitForElement(baseSelector As String, Optional timeoutSeconds As Single = 10, Optional searchText As String = "", Optional preSleepMs As Integer = 0, Optional mode As Integer = 0, Optional multi As String = "and或or", Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "") As Boolean
        ''' <summary>
        ''' Returns an Integer array. tabKey defaults to the same text as the swTaxPay members, and
        ''' the long-named String parameter's name stands as given.
        ''' </summary>
        Function SubPageInfoTax(Optional tabKey As String = "当前", Optional 返数组_0总记录数1当前页码2每页条数3总页数4最大每页条数5当前实际条数 As String = "") As Integer()
        ''' <summary>
        ''' action defaults to the text first, pageNum to 1 and wait to True.
        ''' </summary>
        Function SubPageTaxAction(Optional action As String = "first", Optional tabKey As String = "当前", Optional pageNum As Integer = 1, Optional wait As Boolean = True) As Boolean

        '设置分页每页条数，通过点击"每页X条"下拉框中的选项实现
        Function SubPageSetSize(targetSize As Integer, Optional selectionMode As Integer = 0, Optional minSize As Integer = 0, Optional maxSize As Integer = 0, Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True) As Boolean
        ''' <summary>
        ''' autoAdjust and wait both default to True, and the container default matches
        ''' SubPageSetSize.
        ''' </summary>
        Function SubPageSetSizeByIndex(optionIndex As Integer, Optional containerSelector As String = ".fixed-table-pagination", Optional autoAdjust As Boolean = True, Optional wait As Boolean = True) As Boolean
        ''' <summary>
        ''' Like SubPageInfoTax, this returns an Integer array. tableSelector here is explicitly
        ''' ByVal, which is already the VB.NET default.
        ''' </summary>
        Function SubPageInfo(Optional containerSelector As String = ".fixed-table-pagination", Optional 返数组_0总记录数1当前页码2每页条数3总页数4最大每页条数5当前实际条数 As String = "", Optional ByVal tableSelector As String = "table[id][style]") As Integer()
        ''' <summary>
        ''' The SubPage navigation members all default containerSelector to .fixed-table-pagination,
        ''' tableSelector to table[id][style] and wait to True.
        ''' </summary>
        Function SubPageGoTo(pageNum As Integer, Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True, Optional ByVal tableSelector As String = "table[id][style]") As Boolean
        Function SubPageNext(Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True, Optional ByVal tableSelector As String = "table[id][style]") As Boolean
        Function SubPagePrev(Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True, Optional ByVal tableSelector As String = "table[id][style]") As Boolean
        Function SubPageFirst(Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True, Optional ByVal tableSelector As String = "table[id][style]") As Boolean
        Function SubPageLast(Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True, Optional ByVal tableSelector As String = "table[id][style]") As Boolean
        '遍历所有分页，自动点击下一页，直到最后一页
        Function SubPageIterateAllPages(Optional No As Integer = 1, Optional staySeconds As Single = 1, Optional maxPages As Integer = 100, Optional containerSelector As String = ".fixed-table-pagination", Optional ByVal tableSelector As String = "table[id][style]", Optional fieldList As String = "", Optional setMaxSize As Boolean = True, Optional No_遍历分页_提取列表json1二维数组2 As String = "") As Object
        '专门用于列表筛选/翻页后的健壮等待
        Function WaitListReady(Optional targetPage As Integer = 0, Optional containerSelector As String = ".fixed-table-pagination", Optional ByVal tableSelector As String = "table[id][style]", Optional timeoutSeconds As Single = 20, Optional idleTimeMS As Integer = 600, Optional requireChangeFrom As String = "") As Boolean
        '返回上一次 WaitListReady 记录的列表指纹
        ReadOnly Property LastListFingerprint As String

        ''' <summary>
        ''' Returns Object, so the parsed result reaches the caller as a Variant whose type depends
        ''' on the JSON.
        ''' </summary>
        Function JsonParseToVba(jsonText As String) As Object

        '文本清洗方法
        Function CleanText(text As String, Optional options As Integer = 7, Optional ByVal options_1Trim2去换行4去问号8去所有空白_7为124_15为1248_31为全部 As String = "") As String
        '标准化选择器
        Function NormalizeSelector(Optional selector As String = "当前", Optional 标准化id选择器 As String = "") As String

        '文件上传
        Function SetFileInputFile(selector As String, filePath As String, Optional postDelayMs As Integer = 100) As Boolean
        ''' <summary>
        ''' filePaths is declared String(), not Object, so a COM caller must pass a typed string
        ''' array. The single-file form takes one String.
        ''' </summary>
        Function SetFileInputFiles(selector As String, filePaths As String(), Optional postDelayMs As Integer = 100) As Boolean

        ''' <summary>
        ''' The return is Object rather than String, which allows different result types depending
        ''' on returnBinary. The default timeout here is 30000 ms, twice the 15000 ms default of
        ''' FetchByXHR and Exec.
        ''' </summary>
        Function HttpRequest(url As String, Optional method As String = "GET", Optional postData As String = "", Optional contentType As String = "", Optional customHeaders As Object = Nothing, Optional timeoutMs As Integer = 30000, Optional returnBinary As Boolean = False) As Object
        ''' <summary>
        ''' HttpGet and HttpPost fix the method by name and return String. HttpPost defaults
        ''' contentType to application/json.
        ''' </summary>
        Function HttpGet(url As String, Optional timeoutMs As Integer = 30000) As String
        Function HttpPost(url As String, postData As String, Optional contentType As String = "application/json", Optional timeoutMs As Integer = 30000) As String
        ''' <summary>
        ''' The caller supplies requestId itself, and the Boolean result is the only immediate
        ''' output.
        ''' </summary>
        Function HttpRequestAsync(url As String, requestId As String, Optional method As String = "GET", Optional postData As String = "", Optional timeoutMs As Integer = 30000) As Boolean
        '通过页面上下文中的 XHR 发起请求，并返回服务器的响应内容
        Function FetchByXHR(url As String, Optional method As String = "POST", Optional payload As String = "", Optional headers As Object = Nothing, Optional contentType As String = "application/json;charset=UTF-8", Optional timeoutMs As Integer = 15000) As String

        '查询报关单详情
        Function QueryDeclarationDetail(cusCiqNo As String, encryptString As String) As String

        '通过 XHR 接口查询指定报关单号的详情数据
        Function QueryCusDecRetByXHR(cusCiqNo As String) As String

        '通过 XHR 接口查询指定报关单号的补录比对数据
        Function QueryDecAcdAgrByXHR(decNo As String, Optional backJson As Boolean = False) As String

        '通过 XHR 接口查询海关编号/统一编号
        Function QueryDecNoByXHR(no As String, Optional mode_0互换1返统一编号2返海关编号3返完整json As Integer = 0) As String

        '通过 XHR 接口查询报关单清单，支持日期范围筛选
        Function QueryDecListByXHR(Optional ie As String = "", Optional dateStart As String = "", Optional dateEnd As String = "") As DictionaryCOM.DictionaryCOM

        ''' <summary>
        ''' timeoutS is in whole seconds, defaulting to 60, unlike the millisecond timeouts of the
        ''' Http members. autoCreateDir defaults to True.
        ''' </summary>
        Function FastDownload(url As String, localPath As String, Optional timeoutS As Integer = 60, Optional autoCreateDir As Boolean = True) As String
        ''' <summary>
        ''' urls and localPaths are separate Object arguments, so a caller passes two parallel
        ''' lists. maxConcurrency defaults to 3.
        ''' </summary>
        Function FastDownloadBatch(urls As Object, localPaths As Object, Optional maxConcurrency As Integer = 3, Optional timeoutS As Integer = 60) As DictionaryCOM.DictionaryCOM

        ''' <summary>
        ''' Window, Windows and Autocompleter are read-only properties returning other interface
        ''' types, so callers reach those helpers through this object.
        ''' </summary>
        ReadOnly Property Window() As IWindow
        ReadOnly Property Windows() As IWindows
        ReadOnly Property Autocompleter() As IAutocompleter
        ''' <summary>
        ''' A Sub, so it reports nothing back.
        ''' </summary>
        Sub ClearAllCaches()
        ''' <summary>
        ''' Hidden elements are excluded by default, and the element count is capped by maxElements,
        ''' which defaults to 500.
        ''' </summary>
        Function GetAllElementsInfo(Optional baseSelector As String = "body *", Optional includeHidden As Boolean = False, Optional maxElements As Integer = 500) As Object

        '导出企业抬头数据，返回字典
        Function swGetHeader(Optional appName As String = "", Optional fieldList As String = "", Optional cache As Boolean = False, Optional TransIE As Boolean = False, Optional targetIE As String = "") As DictionaryCOM.DictionaryCOM
        '导出企业抬头数据，返回 JSON 字符串格式
        Function swGetHeaderJson(Optional appName As String = "", Optional fieldList As String = "", Optional TransIE As Boolean = False, Optional targetIE As String = "") As String
        '将抬头 JSON 转换为一维数组格式
        Function swFlattenHeaderJson(jsonHeaderS As String) As String
        '导出报关单表体数据，返回字典
        Function swGetBody(Optional appName As String = "", Optional fieldList As String = "", Optional cache As Boolean = False, Optional TransIE As Boolean = False, Optional No2 As Integer = 1, Optional No2_所有行1选中行2 As String = "", Optional targetIE As String = "") As DictionaryCOM.DictionaryCOM
        '导出报关单表体数据，返回 JSON 字符串格式
        Function swGetBodyJson(Optional appName As String = "", Optional fieldList As String = "", Optional TransIE As Boolean = False, Optional No2 As Integer = 1, Optional No2_所有行1选中行2 As String = "", Optional targetIE As String = "") As String
        ''' <summary>
        ''' Here the No2 parameter with the long name is a real Integer option defaulting to 1. In
        ''' swGetBody the same name is a String beside a separate Integer No2.
        ''' </summary>
        Function swGetQueryList(Optional appName As String = "", Optional fieldList As String = "", Optional No2_所有行1选中行2 As Integer = 1, Optional full As Boolean = False) As DictionaryCOM.DictionaryCOM
        '将表体 JSON 转换为二维数组格式
        Function swFlattenBodyJson(bodyJson As String) As String
        '税费汇总
        Function SummarizeTaxDetails(Optional jsonString As String = "") As DictionaryCOM.DictionaryCOM
        '导出报关单数据
        Function swDeclarationData(appName As String, Optional ie As Integer = 1) As DictionaryCOM.DictionaryCOM

        '获取税费缴纳页面的选定主模块标签页
        Function swTaxPayTab(Optional action As String = "循环") As Object
        ''' <summary>
        ''' tabKey defaults to the same text in these four swTaxPay members and in SubPageInfoTax
        ''' and SubPageTaxAction. swGetTaxGoodsInfo uses a different default text.
        ''' </summary>
        Function swTaxPayElement(Optional tabKey As String = "当前", Optional elementType As String = "table") As IWebElement
        Function swTaxPaySelector(Optional tabKey As String = "当前", Optional elementType As String = "table") As String
        Function swTaxPayTable(Optional tabKey As String = "当前") As ITableQuery
        Function swTaxPayForm(Optional tabKey As String = "当前") As IFormQuery
        '获取指定报关单号中选取的商品表体信息
        Function swGetTaxGoodsInfo(entryIds As Object, Optional tabKey As String = "完成", Optional startSeq As Integer = 1) As Object(,)
        ''' <summary>
        ''' Shares method POST, its contentType default and the 15000 ms timeout with FetchByXHR.
        ''' Here url is optional and joined by mode, which defaults to 0, and by jsonPath.
        ''' </summary>
        Function swFetchByXHR(Optional mode As Integer = 0, Optional payload As String = "", Optional jsonPath As String = "", Optional url As String = "", Optional method As String = "POST", Optional headers As Object = Nothing, Optional contentType As String = "application/json;charset=UTF-8", Optional timeoutMs As Integer = 15000, Optional mode_电子委托1_报关回执2_监管类别名称3_四位品目4 As String = "") As String
        '加密解密报关单JSON
        Function TransformDeclarationJson(jsonString As String, Optional direction As String = "I2E") As String
        ''' <summary>
        ''' Takes a single base64 String and returns String, with no direction parameter like
        ''' TransformDeclarationJson.
        ''' </summary>
        Function DecryptDeclarationJson(encryptedBase64 As String) As String

        '通过浏览器下载文件
        Function DownloadViaBrowser(url As String, savePath As String, Optional timeoutMs As Object = Nothing, Optional checkIntervalMs As Object = Nothing, Optional stableThreshold As Object = Nothing, Optional browserDownloadDir As String = "") As Boolean
        '下载文件并保存到本地，可选添加PDF水印
        Function DownloadFileByHttp(url As String, savePath As String, Optional watermarkPdfPath As String = "", Optional useCookie As Object = True, Optional timeoutMs As Object = Nothing) As Boolean
        '批量下载多个文件并合并为一个 PDF
        Function DownloadAndMergePdfs(urls As Object, savePath As String, Optional watermarkPdfPath As String = "", Optional useCookie As Object = True, Optional timeoutMs As Object = Nothing, Optional intervalMs As Object = Nothing) As Boolean
        '【异步版】下载文件并保存到本地，立即返回任务ID
        Function DownloadFileByHttpAsync(url As String, savePath As String, Optional watermarkPdfPath As String = "", Optional useCookie As Object = True, Optional timeoutMs As Object = Nothing) As String
        '【异步版】批量下载多个文件并合并为一个 PDF
        Function DownloadAndMergePdfsAsync(urls As Object, savePath As String, Optional watermarkPdfPath As String = "", Optional useCookie As Boolean = True, Optional timeoutMs As Object = Nothing) As String
        ''' <summary>
        ''' The four task members take a taskId String of the kind the two Async download members
        ''' return. Each takes the id as its key, and ClearDownloadTask treats an omitted id as
        ''' empty.
        ''' </summary>
        Function GetDownloadStatus(taskId As String) As String
        Function GetDownloadResult(taskId As String) As String
        Function CancelDownload(taskId As String) As Boolean
        Sub ClearDownloadTask(Optional taskId As String = "")

        '快捷计时器
        Function TimerStart(key As String) As Boolean
        '停止某个计时器
        Function TimerStop(key As String) As Boolean
        ''' <summary>
        ''' The timer members share a String key, so a caller pairs TimerStart, TimerStop,
        ''' TimerReset and the readings by passing the same key.
        ''' </summary>
        Function TimerReset(key As String) As Boolean
        ''' <summary>
        ''' TimerElapsedMs and TimerElapsedSeconds both return Double, giving the same key's reading
        ''' in two units, where 1500 ms corresponds to 1.5 s.
        ''' </summary>
        Function TimerElapsedMs(key As String) As Double
        Function TimerElapsedSeconds(key As String) As Double
        ''' <summary>
        ''' minSeconds is a Double, so fractional seconds can be passed.
        ''' </summary>
        Function TimerWaitIfLessThan(key As String, minSeconds As Double) As Boolean

        ''' <summary>
        ''' seconds is a Double that defaults to 60. sliding and forceReset both default to False.
        ''' </summary>
        Function IsExpired(key As String, Optional seconds As Double = 60, Optional sliding As Boolean = False, Optional forceReset As Boolean = False) As Boolean
        ''' <summary>
        ''' Both sleep members are Subs taking Integer milliseconds. The random variant takes a
        ''' minimum and a maximum.
        ''' </summary>
        Sub SleepWithDoEvents(ms As Integer)
        Sub SleepRandomWithDoEvents(minMs As Integer, maxMs As Integer)

        '使用win form的WEBVIEW手动登录
        Function wv2Show(Optional url As String = "https://swapp.singlewindow.cn/") As Boolean
        ''' <summary>
        ''' wv2Close is a Sub, and wv2ExecuteJS returns String. wv2AutoLogin requires url and has a
        ''' timeout in whole seconds that defaults to 60.
        ''' </summary>
        Sub wv2Close()
        Function wv2ExecuteJS(script As String) As String
        Function wv2AutoLogin(url As String, Optional cardPwd As String = "88888888", Optional timeoutSec As Integer = 60) As Boolean
        '返回底层 WebView2 控件的当前 URL
        ReadOnly Property wv2Url() As String
        '返回底层 WebView2 控件的当前标题
        ReadOnly Property wv2Title() As String
        '返回 WebView2 窗体是否已打开
        ReadOnly Property wv2IsOpen() As Boolean

        '导出单证数据
        Function swExportSingleDeclaration(Optional appName As String = "", Optional ie As Integer = 0, Optional TransIE As Boolean = False) As DictionaryCOM.DictionaryCOM
        '一次性导出报关单的所有数据，支持传入已获取的原始 JSON
        Function swExportSingleDeclarationFromRaw(rawHeaderJson As String, rawBodyJson As String, Optional cusCiqNo As String = "", Optional ie As Integer = 0, Optional appName As String = "") As DictionaryCOM.DictionaryCOM
        '单证的逻辑检测
        Function swLogicCheckDeclaration(Optional mergeData As Object = Nothing,
                                          Optional logicData As Object = Nothing,
                                          Optional hsData As Object = Nothing,
                                          Optional unitData As Object = Nothing,
                                          Optional appName As String = "") As Object
        '单证详细导出
        Function swExportEnterDetail(cusCiqNo As String, Optional encryptString As String = "", Optional declarationType As Integer = 0, Optional waitSeconds As Integer = 40) As Boolean
        '批量导出多个报关单的数据，支持分批回调
        Function swExportBatchDeclarations(cusCiqNoList As Object, Optional encryptStringList As Object = Nothing, Optional appName As String = "", Optional waitSeconds As Integer = 40, Optional batchSize As Integer = 0, Optional batchCallback As Object = Nothing, Optional checkTabStop As Boolean = False, Optional retryFailed As Boolean = True, Optional retryFailed_失败单号二轮重导开关 As String = "", Optional healthCheckEveryN As Integer = 10, Optional accumulate As Boolean = True, Optional condSets As Object = Nothing, Optional condSets_多组查询条件逐组回退 As String = "") As DictionaryCOM.DictionaryCOM
        '单证的导出（固定范围）
        Function swExportFixedSingleDeclaration(Optional appName As String = "", Optional ie As Integer = 0, Optional TransIE As Boolean = False) As DictionaryCOM.DictionaryCOM

        '进出口区分：判断当前是否为进口
        Function IsImp() As Boolean

        'easyui 表格相关
        Function swEasyuiGridData(Optional bodySel As String = "div.datagrid-view2 div.datagrid-body > table", Optional headSel As String = "div.datagrid-view2 div.datagrid-header table", Optional fieldList As String = "", Optional useTitleKey As Boolean = False) As DictionaryCOM.DictionaryCOM
        ''' <summary>
        ''' The easyui members share one default bodySel, so omitting it targets the same grid body
        ''' in each.
        ''' </summary>
        Function swEasyuiGridRows(Optional bodySel As String = "div.datagrid-view2 div.datagrid-body > table", Optional fieldList As String = "", Optional useTitleKey As Boolean = False) As ListCOM.ListCOM
        ''' <summary>
        ''' Returns an Integer array, like SubPageInfo.
        ''' </summary>
        Function swEasyuiGridPage(Optional bodySel As String = "div.datagrid-view2 div.datagrid-body > table") As Integer()
        ''' <summary>
        ''' timeoutSeconds defaults to 15 and minRows to 0.
        ''' </summary>
        Function swEasyuiGridWaitReady(Optional timeoutSeconds As Single = 15, Optional minRows As Integer = 0, Optional bodySel As String = "div.datagrid-view2 div.datagrid-body > table") As Boolean
        Function swEasyuiGridGotoPage(pageNum As Integer, Optional wait As Boolean = True, Optional bodySel As String = "div.datagrid-view2 div.datagrid-body > table") As Boolean
        Function swEasyuiGridSetSize(targetSize As Integer, Optional wait As Boolean = True, Optional bodySel As String = "div.datagrid-view2 div.datagrid-body > table") As Boolean

        '物流接口：批量处理
        Function swLogisticsBatch(Optional sheetName As String = "出口物流信息修改", Optional wbPath As String = "", Optional password As String = "88888888", Optional testMode As Boolean = False) As ListCOM.ListCOM
        '物流接口：仅在出口物流信息修改详情页的"发生甩柜时重新填报"浮窗内执行
        Function swLogisticsSingle(preNo As String, Optional billNo2 As String = "", Optional shipId As String = "", Optional voyageNo As String = "", Optional password As String = "88888888", Optional testMode As Boolean = False) As Boolean

        '侧边栏与顶标签栏
        Function swSidebarTabs(Optional No As Integer = 1, Optional No_名称1元素2Json明细3 As String = "") As Object
        ''' <summary>
        ''' matchIndex defaults to 1, enterFrame to True and timeoutSeconds to 20.
        ''' </summary>
        Function swSidebarTabClick(Optional namePattern As String = "", Optional matchIndex As Integer = 1, Optional enterFrame As Boolean = True, Optional timeoutSeconds As Single = 20, Optional 名称正则_精确匹配优先 As String = "") As Boolean
        ''' <summary>
        ''' swSidebarTabs and swTopbarTabs return Object, with No defaulting to 1.
        ''' </summary>
        Function swTopbarTabs(Optional No As Integer = 1, Optional No_名称1元素2Json明细3 As String = "") As Object
        ''' <summary>
        ''' tab is Object, so a caller may pass any Variant. matchIndex is 1, enterFrame True and
        ''' wait True.
        ''' </summary>
        Function swTopbarTabClick(Optional tab As Object = Nothing, Optional matchIndex As Integer = 1, Optional enterFrame As Boolean = True, Optional wait As Boolean = True, Optional tab_名称正则或1based索引或当前 As String = "") As Boolean
        ''' <summary>
        ''' Returns an Integer rather than a Boolean. closeMode defaults to empty.
        ''' </summary>
        Function swTopbarTabClose(Optional tab As Object = Nothing, Optional closeMode As String = "", Optional wait As Boolean = True, Optional tab_名称正则或索引或当前_空配合closeMode As String = "") As Integer
        ''' <summary>
        ''' No defaults to 0 here, unlike the tab lists above, and the result is Object.
        ''' </summary>
        Function swTopbarTabCurrent(Optional No As Integer = 0, Optional No_名称0网址1Json2元素3 As String = "") As Object
        ''' <summary>
        ''' No defaults to 0 and the result is Object.
        ''' </summary>
        Function swBannerInfo(Optional No As Integer = 0, Optional No_字典0Json1元素集合2 As String = "") As Object

        '表单操作
        Function swForm(Optional formSel As String = "", Optional formSel_空取第一个可见form As String = "") As IFormQuery
        ''' <summary>
        ''' swForm returns IFormQuery like QF. formSel defaults to empty in the swForm members.
        ''' </summary>
        Function swFormContext(Optional formSel As String = "") As DictionaryCOM.DictionaryCOM
        ''' <summary>
        ''' mode is required, and timeoutSeconds defaults to 15.
        ''' </summary>
        Function swFormUse(mode As String, Optional timeoutSeconds As Single = 15, Optional mode_基本查询_高级查询 As String = "") As Boolean
        ''' <summary>
        ''' isSendKeys defaults to False, mirroring the IsSendkeys flag of SetElementValue.
        ''' </summary>
        Function swFormField(field As String, value As String, Optional isSendKeys As Boolean = False, Optional formSel As String = "") As Boolean
        Function swFormValue(field As String, Optional formSel As String = "") As String
        Function swFormClear(field As String, Optional formSel As String = "") As Boolean
        Function swFormPick(field As String, optionText As String, Optional formSel As String = "") As Boolean
        Function swFormInfo(Optional field As String = "", Optional formSel As String = "") As DictionaryCOM.DictionaryCOM
        Function swFormFields(Optional formSel As String = "") As ListCOM.ListCOM
        Function swFormFill(data As Object, Optional formSel As String = "", Optional triggerFields As String = "", Optional data_字典或json As String = "") As Object
        ''' <summary>
        ''' Both arguments are required, and the result is a String rather than a Boolean.
        ''' </summary>
        Function SwSetDateControl(selector As String, value As String) As String
        ''' <summary>
        ''' tableSel and containerSel default to the same selectors as the SubPage members. waitList
        ''' defaults to True.
        ''' </summary>
        Function swFormQuery(Optional btnText As String = "查询", Optional waitList As Boolean = True, Optional tableSel As String = "table[id][style]", Optional containerSel As String = ".fixed-table-pagination") As Boolean
        ''' <summary>
        ''' Every filter is an optional String defaulting to empty, and keepUnset defaults to False.
        ''' </summary>
        Function swDecQueryExecute(Optional declType As String = "", Optional ieFlag As String = "", Optional closedFlag As String = "", Optional etpsCategory As String = "", Optional dateStart As String = "", Optional dateEnd As String = "", Optional appName As String = "", Optional keepUnset As Boolean = False) As String
        ''' <summary>
        ''' dateMode defaults to 1 here but to 2 in swInvtQueryExecute below.
        ''' </summary>
        Function swInvtQueryReadPageDates(Optional dateMode As Integer = 1) As String
        Function swInvtQueryExecute(Optional dataStatus As String = "全部", Optional tradeCode As String = "", Optional ieMark As String = "I-进口", Optional bondInvtNo As String = "", Optional seqNo As String = "", Optional dateStart As String = "", Optional dateEnd As String = "", Optional entType As String = "", Optional dateMode As Integer = 2, Optional appName As String = "") As String
        Function swFormReset(Optional formSel As String = "") As Boolean
        ''' <summary>
        ''' swFormAliasSet and swFormAliasClear are Subs that report nothing. swFormAlias returns
        ''' the resolved field as a String, and swFormAliasClear with no argument passes an empty
        ''' aliasName.
        ''' </summary>
        Sub swFormAliasSet(aliasName As String, fieldName As String)
        Sub swFormAliasClear(Optional aliasName As String = "")
        Function swFormAlias(fieldOrAlias As String, Optional formSel As String = "") As String
        '批量遍历查询结果
        Function swTraverseBatch(Optional queryDataList As Object = Nothing, Optional detailAction As String = "list", Optional appName As String = "", Optional clickCol As Object = Nothing, Optional waitSel As String = Nothing, Optional detailWaitSeconds As Integer = 40, Optional cleanupEveryN As Integer = 3, Optional intervalMs As Integer = 0, Optional healthCheckEveryN As Integer = 10, Optional condSets As Object = Nothing, Optional fillSheet As String = "", Optional autoSaveEveryN As Integer = 0, Optional jsonDir As String = "") As DictionaryCOM.DictionaryCOM
        ''' <summary>
        ''' fieldName defaults to the text goodsTargetInput, and the result is a String.
        ''' </summary>
        Function PopupFieldLegend(Optional fieldName As String = "goodsTargetInput") As String

    End Interface


End Namespace
