' Declares the COM contract through which outside callers drive an embedded web browser: starting
' and showing its window, navigating, finding and acting on page elements, reading forms and
' tables into JSON, lists or dictionaries, handling layer dialogs and pagers, cookies, HTTP
' transfers, downloads and tab pages. Arguments are strings, numbers, Booleans or Object values.
' Results come back as Booleans, strings, arrays or the ListCOM, DictionaryCOM, IJSWebElement and
' IJSWebElementCollection types. Element finders return IJSWebElement values, and those can be
' passed to the element-taking overloads near the end, such as Click, GetText and SendKeys. FE,
' FEs, Text and GetSel repeat one locator argument set (baseSelector, searchText, index, R, C,
' base2, mode, multi), so a locator worked out for one can be reused with the others.
Namespace SWWebView2

    ''' <summary>
    ''' ComVisible(True) exposes the interface to COM whatever the assembly default is. The fixed
    ''' Guid keeps the same interface ID across builds, so registered clients keep binding.
    ''' InterfaceIsDual gives callers both early-bound vtable calls and late-bound IDispatch calls.
    ''' Under COM rules, changing a signature or removing a member while keeping this Guid breaks
    ''' early-bound clients already compiled against it.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("ADFA71BE-A0A1-4DCA-8364-362A1996E0A6")>
    <System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
    Public Interface ISWWebView2Controller
        ''' <summary>
        ''' Optional defaults are written into the exported type library, so COM callers may drop
        ''' trailing arguments. VB.NET callers get the default copied into their own call site at
        ''' compile time, so a changed default reaches them only after they are rebuilt. Boolean
        ''' maps to COM VARIANT_BOOL, where True travels as -1.
        ''' </summary>
        Function Initialize(Optional url As String = "https://swapp.singlewindow.cn/deskserver/sw/deskIndex?menu_id=dec001", Optional userDataSuffix As String = "Default", Optional ShowBts As Boolean = True, Optional title As String = "内嵌浏览器（昕熙软件）", Optional showWindow As Boolean = True) As Boolean
        ''' <summary>
        ''' The five parameters shared with Initialize sit in a different order here, after the
        ''' waiting options, so positional calls do not carry over. Initialize(u, s, False) sets
        ''' ShowBts, but InitializeAndWait(u, s, False) hands False to the String parameter
        ''' contentSelector; named arguments avoid this. timeoutMs is in milliseconds: the default
        ''' 20000 is 20 seconds, and Integer caps it at 2,147,483,647 ms, about 24.8 days.
        ''' </summary>
        Function InitializeAndWait(Optional url As String = "https://swapp.singlewindow.cn/deskserver/sw/deskIndex?menu_id=dec001", Optional userDataSuffix As String = "Default", Optional contentSelector As String = "body", Optional waitForNetworkIdle As Boolean = True, Optional timeoutMs As Integer = 20000, Optional ShowBts As Boolean = True, Optional title As String = "内嵌浏览器（昕熙软件）", Optional showWindow As Boolean = True) As Boolean
        Function IsReady() As Boolean
        Function GetStatus() As String
        Function GetLastResult() As String
        Function GetLastError() As String
        ''' <summary>
        ''' timeoutSec is a whole number of seconds, unlike the Single second counts used elsewhere,
        ''' so a fraction such as 0.5 cannot be passed.
        ''' </summary>
        Function AutoLogin(Optional url As String = "", Optional cardPwd As String = "88888888", Optional timeoutSec As Integer = 60) As Boolean
        Function ExecuteJS(script As String) As String
        Function StartGetTable() As Boolean
        Sub ShowWindow()
        Sub HideWindow()
        Sub BringToFront()
        ''' <summary>
        ''' Dispose is declared directly rather than inherited from IDisposable, so COM clients call
        ''' it by name, and a VB Using block cannot take a variable typed as this interface.
        ''' </summary>
        Sub Dispose()

        ''' <summary>
        ''' timeoutSeconds is a Single, so fractional waits such as 2.5 seconds can be expressed.
        ''' The millisecond parameters across this interface are Integer, so the same wait there is
        ''' written 2500.
        ''' </summary>
        Function Navigate(url As String, Optional timeoutSeconds As Single = 30, Optional No As Integer = 1, Optional No仅完整网址_当前页面1新开页面2 As String = "") As Boolean
        Function Url() As String
        Function Urls() As ListCOM.ListCOM
        Function Title() As String
        Function Titles() As ListCOM.ListCOM
        Function Reload(Optional ignoreCache As Boolean = False) As Boolean
        Function GetHtml() As String
        Function GetOuterHtml() As String
        Function DetectPageStatus() As String
        Function IsPageLoading() As Boolean
        Function WaitForReadyState(Optional timeoutSeconds As Single = 30) As Boolean
        Function WaitForUrlChange(Optional timeoutSeconds As Single = 10) As Boolean
        Function DownloadCurrentPage(Optional savePath As String = "", Optional format As String = "html") As String
        ''' <summary>
        ''' The doubled quotes in the frameSelector default are VB escapes, so the selector text is
        ''' iframe[name]:not([style*="display: none"]). The same default appears on
        ''' GetBootstrapTableJson. name defaults to Nothing, so an omitted name arrives as a null
        ''' reference, not as a zero-length string.
        ''' </summary>
        Function SwitchToFrame(Optional forceReconnect As Boolean = False, Optional frameSelector As String = "iframe[name]:not([style*=""display: none""])", Optional name As String = Nothing) As Boolean
        Function SwitchToDocument() As Boolean
        Function IsInFrame() As Boolean
        ''' <summary>
        ''' url, timeoutSeconds and No occupy the same first three positions as in Navigate, with
        ''' the same defaults, so those positional arguments carry over between the two calls.
        ''' </summary>
        Function SwitchToWindow(url As String, Optional timeoutSeconds As Single = 30, Optional No As Integer = 1, Optional No若完整网址_当前页面1新开页面2 As String = "", Optional 可匹配url或title切换_支持星号通配符 As String = "") As Boolean
        Function GetFrameTree() As String
        Function GetFirstLevelFrames() As String
        Function ProbeFrames() As String

        ''' <summary>
        ''' FE and FindElementByCss declare identical parameter lists with identical defaults, and
        ''' so do FEs and FindElementsByCss on the next two lines, so either name of a pair accepts
        ''' the same call. The single-element pair defaults index to 0, while the collection pair
        ''' defaults it to -1, so omitting index means something different between them.
        ''' </summary>
        Function FE(Optional baseSelector As String = "11", Optional searchText As String = "", Optional index As Integer = 0, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional waitS As Single = 0, Optional mode As Integer = 0, Optional multi As String = "and或or", Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "") As IJSWebElement
        Function FindElementByCss(Optional baseSelector As String = "11", Optional searchText As String = "", Optional index As Integer = 0, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional waitS As Single = 0, Optional mode As Integer = 0, Optional multi As String = "and或or", Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "") As IJSWebElement
        Function FEs(Optional baseSelector As String = "11", Optional searchText As String = "", Optional index As Integer = -1, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional waitS As Single = 0, Optional mode As Integer = 0, Optional multi As String = "and或or", Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "") As IJSWebElementCollection
        Function FindElementsByCss(Optional baseSelector As String = "11", Optional searchText As String = "", Optional index As Integer = -1, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional waitS As Single = 0, Optional mode As Integer = 0, Optional multi As String = "and或or", Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "") As IJSWebElementCollection
        ''' <summary>
        ''' Unlike FE, whose baseSelector defaults to "11", the name and XPath finders require
        ''' baseSelector.
        ''' </summary>
        Function FindElementByName(baseSelector As String, Optional searchText As String = "") As IJSWebElement
        Function FindElementByXpath(baseSelector As String, Optional searchText As String = "") As IJSWebElement
        Function FindElementByLinkText(linkText As String) As IJSWebElement
        Function FindElementByPartialLinkText(partialLinkText As String) As IJSWebElement

        ''' <summary>
        ''' labelText is the only required argument among these four text finders. FindTextForInput
        ''' defaults index to 0, while FindTextForButton, FindTextForOption and FindTextForCells
        ''' default it to -1. Each finder has its own baseSelector default, so a call aimed at
        ''' another page region must pass baseSelector explicitly.
        ''' </summary>
        Function FindTextForInput(labelText As String, Optional baseSelector As String = "form[id]", Optional index As Integer = 0, Optional multi As String = "and或or") As IJSWebElement
        Function FindTextForButton(Optional searchText As String = "查询", Optional baseSelector As String = "body button", Optional index As Integer = -1, Optional multi As String = "and或or") As IJSWebElement
        Function FindTextForOption(Optional optionText As String = "月", Optional baseSelector As String = "form[id]", Optional index As Integer = -1, Optional labelTag As String = "i") As IJSWebElement
        ''' <summary>
        ''' R and C default to -1 here, whereas the FE family defaults them to 1 and 2.
        ''' </summary>
        Function FindTextForCells(Optional searchText As String = "", Optional R As Integer = -1, Optional C As Integer = -1, Optional index As Integer = -1, Optional baseSelector As String = "table[id][style]", Optional multi As String = "and或or") As IJSWebElementCollection
        ''' <summary>
        ''' QuerySelectorAll returns a ListCOM, not the IJSWebElementCollection that FEs returns.
        ''' </summary>
        Function QuerySelectorAll(selector As String) As ListCOM.ListCOM
        Function ElementExists(selector As String) As Boolean
        Function ElementExistsForEle(selector As String, Optional 元素同步赋给变量LastFoundElement As String = "") As Boolean
        Function IsElementVisible(selector As String) As Boolean
        Function IsElementEnabled(selector As String) As Boolean
        Function IsElementSelected(selector As String) As Boolean
        Function GetElementRect(selector As String) As DictionaryCOM.DictionaryCOM
        Function GetElementText(selector As String) As String
        Function GetElementHtml(selector As String) As String
        Function GetElementValue(selector As String) As String
        Function GetElementAttribute(selector As String, attributeName As String) As String

        Function SetElementAttribute(selector As String, attributeName As String, value As String) As Boolean
        ''' <summary>
        ''' ClickElement, SetElementValue, SendKeys and SendKeysClear return an IJSWebElement, so
        ''' their result can be passed straight to element-taking overloads such as GetText.
        ''' DoubleClickElement, RightClickElement and HoverElement return only a Boolean.
        ''' </summary>
        Function ClickElement(selector As String, Optional wait As Boolean = False) As IJSWebElement
        Function ClickTitleSidebar(Optional title As String = "报关数据查询") As IJSWebElement
        Function ClickTitleTopbar(Optional title As String = "报关数据查询") As IJSWebElement
        Function DoubleClickElement(selector As String) As Boolean
        Function RightClickElement(selector As String) As Boolean
        Function HoverElement(selector As String) As Boolean
        Function SetElementValue(selector As String, value As String, Optional IsSendkeys As Boolean = False) As IJSWebElement
        ''' <summary>
        ''' Two SendKeys members exist. When .NET exports overloads to a type library, it keeps the
        ''' bare name for the first declaration and gives later ones a suffixed name such as
        ''' SendKeys_2. Late-bound COM callers therefore reach this all-optional form as SendKeys.
        ''' GetHtml, GetSelectedText, ActivateElement, SetFileInputFile, SelectOption and FetchByXHR
        ''' follow the same rule, since their second forms are declared later.
        ''' </summary>
        Function SendKeys(Optional selector As String = "当前", Optional text As String = "", Optional delayMs As Integer = 5, Optional wait As Boolean = False) As IJSWebElement
        Function SendKeysClear(Optional selector As String = "", Optional wait As Boolean = False) As IJSWebElement
        Function GetSelectedText(Optional 基本只能获取焦点元素的选择文本 As String = "") As String
        Function ActivateElement(Optional 基本只能获取焦点元素 As String = "") As IJSWebElement
        ''' <summary>
        ''' postDelayMs defaults to 100 here. The element-taking SetFileInputFile near the end
        ''' instead takes timeoutMs, defaulting to 0, so the two forms share no timing parameter.
        ''' </summary>
        Function SetFileInputFile(selector As String, filePath As String, Optional postDelayMs As Integer = 100) As Boolean
        ''' <summary>
        ''' selectBy comes last here, with default "value". The element-taking SelectOption near the
        ''' end puts selectBy before the value and gives it no default, so the calls are
        ''' SelectOption(sel, "A", "text") versus SelectOption(el, "text", "A").
        ''' </summary>
        Function SelectOption(selector As String, value As String, Optional selectBy As String = "value") As Boolean
        Function CheckCheckbox(selector As String) As Boolean
        Function UncheckCheckbox(selector As String) As Boolean
        Function IsCheckboxChecked(selector As String) As Boolean
        Function SelectRadio(selector As String, value As String) As Boolean
        Function IsRadioSelected(selector As String) As Boolean
        Function GetSelectOptions(selector As String) As ListCOM.ListCOM
        Function GetSelectValue(selector As String) As String
        Function GetSelectText(selector As String) As String
        Function SetSelectByValue(selector As String, value As String) As Boolean
        Function SetSelectByText(selector As String, text As String) As Boolean
        Function SetSelectByIndex(selector As String, index As Integer) As Boolean
        Function GetSelectedOption(selector As String) As String
        ''' <summary>
        ''' fieldValueMap is an Object, which COM passes as a VARIANT, so this declaration does not
        ''' fix the argument's type.
        ''' </summary>
        Function BatchSetValues(fieldValueMap As Object, Optional baseSelector As String = "form[id]") As Integer
        ''' <summary>
        ''' Waits mix units: timeoutSeconds is a Single count of seconds, while preSleepMs is an
        ''' Integer count of milliseconds. A 1.5-second timeout with a quarter-second pre-sleep is
        ''' passed as 1.5 and 250.
        ''' </summary>
        Function WaitForElement(baseSelector As String, Optional timeoutSeconds As Single = 10, Optional searchText As String = "", Optional preSleepMs As Integer = 100, Optional mode As Integer = 0, Optional multi As String = "and或or") As Boolean
        ''' <summary>
        ''' These four waits share the defaults timeoutSeconds 10 and pollIntervalMs 200, so the
        ''' default timeout spans 50 intervals of 200 ms.
        ''' </summary>
        Function WaitForElementVisible(selector As String, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200) As Boolean
        Function WaitForElementHidden(selector As String, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200) As Boolean
        Function WaitForTextChange(selector As String, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200) As Boolean
        Function WaitForElementCount(selector As String, expectedCount As Integer, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200) As Boolean
        ''' <summary>
        ''' idleTimeMS (300) and preSleepMs (200) are milliseconds, while timeoutSeconds (30) is
        ''' seconds, so the default timeout equals 100 windows of 300 ms.
        ''' </summary>
        Function WaitForNetworkIdle(Optional timeoutSeconds As Single = 30, Optional idleTimeMS As Integer = 300, Optional preSleepMs As Integer = 200) As Boolean
        Function CloseAllLayers(Optional wait As Boolean = False) As Boolean
        ''' <summary>
        ''' Most layer methods here take a context string defaulting to empty and a layerIndex
        ''' defaulting to -1, so the same layer can be aimed at by passing those two values as named
        ''' arguments. IsLayerExists takes layerIndex but no context.
        ''' </summary>
        Function CloseLayer(Optional buttonText As String = "关闭", Optional closeMode As String = "button", Optional context As String = "", Optional layerIndex As Integer = -1, Optional wait As Boolean = False) As Boolean
        Function WaitLayerDialog(Optional timeoutSeconds As Single = 10, Optional expectedTitle As String = "", Optional preSleepMs As Integer = 100) As Boolean
        Function GetLayerTitle(Optional context As String = "", Optional layerIndex As Integer = -1) As String

        Function GetLayerContent(Optional maxLength As Integer = 500, Optional context As String = "", Optional layerIndex As Integer = -1) As String

        Function IsLayerExists(Optional searchAllFrames As Boolean = True, Optional layerIndex As Integer = -1) As Boolean
        Function ClickLayerButton(buttonText As String, Optional context As String = "", Optional layerIndex As Integer = -1, Optional wait As Boolean = False) As Boolean
        Function GetLayerTableRows(Optional tableSelector As String = "table", Optional context As String = "", Optional layerIndex As Integer = -1) As Integer

        Function SerializeLayerForm(Optional fieldList As String = "", Optional context As String = "", Optional layerIndex As Integer = -1) As String

        Function HandleDialog(Optional action As String = "accept", Optional promptText As String = "") As Boolean

        ''' <summary>
        ''' The result is an Integer array. VB Integer is 32 bits, so COM receives a SAFEARRAY of
        ''' Long, indexed from 0.
        ''' </summary>
        Function SubPageInfo(Optional containerSelector As String = ".fixed-table-pagination", Optional 返数组_0总记录数1当前页码2每页条数3总页数 As String = "") As Integer()

        ''' <summary>
        ''' The pager methods from SubPageGoTo to SubPageSetSize share the defaults
        ''' containerSelector ".fixed-table-pagination" and wait True. pageNum and targetSize are
        ''' the only required arguments among them.
        ''' </summary>
        Function SubPageGoTo(pageNum As Integer, Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True) As Boolean

        Function SubPageNext(Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True) As Boolean

        Function SubPagePrev(Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True) As Boolean

        Function SubPageFirst(Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True) As Boolean

        Function SubPageLast(Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True) As Boolean

        Function SubPageSetSize(targetSize As Integer, Optional selectionMode As Integer = 0, Optional minSize As Integer = 0, Optional maxSize As Integer = 0, Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True) As Boolean

        ''' <summary>
        ''' Unlike the other pager methods, this one returns a String. staySeconds is a Single, so a
        ''' dwell such as 0.5 seconds can be expressed.
        ''' </summary>
        Function SubPageIterateAllPages(Optional No As Integer = 1, Optional staySeconds As Single = 1, Optional maxPages As Integer = 100, Optional containerSelector As String = ".fixed-table-pagination", Optional No_遍历分页_提取列表json1 As String = "") As String

        ''' <summary>
        ''' SerializeFormToDic inserts No before waitS, so positions differ from SerializeForm: a
        ''' sixth positional argument of 5 is a waitS of 5 in SerializeForm but sets No to 5 in
        ''' SerializeFormToDic.
        ''' </summary>
        Function SerializeForm(Optional baseSelector As String = "form[id]", Optional searchText As String = "", Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True, Optional waitS As Single = 0, Optional baseSelector_当前表单1税费当前表单2 As String = "") As String
        Function SerializeFormToDic(Optional baseSelector As String = "form[id]", Optional searchText As String = "", Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True, Optional No As Integer = 2, Optional waitS As Single = 0, Optional baseSelector_当前表单1税费当前表单2 As String = "", Optional No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "") As DictionaryCOM.DictionaryCOM

        ''' <summary>
        ''' mode is declared as Object with default "alldata", so COM passes it as a VARIANT and
        ''' either a string or a number binds to it.
        ''' </summary>
        Function SerializeTable(Optional baseSelector As String = "table[id][style]", Optional searchText As String = "", Optional part As String = "body", Optional fieldList As String = "", Optional useDisplayTitle As Boolean = False, Optional mode As Object = "alldata", Optional No2 As Integer = 1, Optional waitS As Single = 0, Optional baseSelector_当前列表1税费单列表2 As String = "", Optional No2_所有行1选中行2 As String = "", Optional mode_visible0_alldom1_alldata2 As String = "", Optional part_header_body_all As String = "") As String

        ''' <summary>
        ''' Compared with SerializeTable, this adds No before No2 and shifts positions. A seventh
        ''' positional argument of 1 sets No2 in SerializeTable but No in SerializeTableToList.
        ''' </summary>
        Function SerializeTableToList(Optional baseSelector As String = "table[id][style]", Optional searchText As String = "", Optional part As String = "body", Optional fieldList As String = "", Optional useDisplayTitle As Boolean = False, Optional mode As Object = "alldata", Optional No As Integer = 2, Optional No2 As Integer = 1, Optional waitS As Single = 0, Optional baseSelector_当前列表1税费单列表2 As String = "", Optional No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "", Optional No2_所有行1选中行2 As String = "", Optional mode_visible0_alldom1_alldata2 As String = "", Optional part_header_body_all As String = "") As ListCOM.ListCOM
        ''' <summary>
        ''' waitS defaults to 10 here but to 0 in the other serializers, so omitting it passes 10
        ''' here and 0 there. The jsonPath default is a JSONPath filter expression.
        ''' </summary>
        Function SerializeTableWaitText(Optional baseSelector As String = "table[id][style]", Optional searchText As String = "", Optional jsonPath As String = "$[?(@.arg0=='arg1')]", Optional field As String = "preNo", Optional waitText As String = "", Optional Slice As String = "*", Optional waitS As Single = 10, Optional baseSelectorAlt As String = "") As Boolean

        Function GetFormEmptyJson(Optional baseSelector As String = "form[id]", Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True) As String

        Function GetTableEmptyJson(Optional baseSelector As String = "table[id][style]", Optional fieldList As String = "", Optional useDisplayTitle As Boolean = False) As String

        Function ExtractRowsTextDic(rowsSelector As String, fieldSelectors As DictionaryCOM.DictionaryCOM) As ListCOM.ListCOM

        ''' <summary>
        ''' ExtractRowsTextDic takes field selectors as a DictionaryCOM. This form takes field names
        ''' and selectors as two strings plus a delimiter parameter that defaults to a comma.
        ''' </summary>
        Function ExtractRowsText(rowsSelector As String, fieldNames As String, fieldSelectors As String, Optional delimiter As String = ",") As ListCOM.ListCOM

        Function GetBootstrapTableJson(Optional frameSelector As String = "iframe[name]:not([style*=""display: none""])") As String

        Function ImportToForm(data As Object, Optional fieldMapping As Object = Nothing, Optional baseSelector As String = "form[id]", Optional matchStrategy As Integer = 0) As Object
        Function ImportToTable(data As Object, Optional tableSelector As String = "table[id][style]", Optional append As Boolean = True, Optional keyMapping As Object = Nothing, Optional insertIndex As Integer = -1) As Integer
        Function UpdateTableRow(data As Object, Optional tableSelector As String = "table[id][style]", Optional startIndex As Integer = 1, Optional keyMapping As Object = Nothing, Optional applyToAll As Boolean = False) As Integer
        ''' <summary>
        ''' startIndex defaults to 1 in both UpdateTableRow and DeleteTableRow.
        ''' </summary>
        Function DeleteTableRow(Optional tableSelector As String = "table[id][style]", Optional startIndex As Integer = 1, Optional endIndex As Integer = -999999) As Integer
        ''' <summary>
        ''' 前缀 defaults to "#", the character that marks an id in CSS selectors. index defaults to 0
        ''' in both CurrentFormId and CurrentTableId.
        ''' </summary>
        Function CurrentFormId(Optional selector As String = "form[id]", Optional 前缀 As String = "#", Optional index As Integer = 0) As String
        Function CurrentTableId(Optional selector As String = "table[id][style]", Optional 前缀 As String = "#", Optional index As Integer = 0) As String
        Function GetTableRowCount(Optional tableSelector As String = "table[id][style]") As Integer
        Function GetTableCellText(tableSelector As String, rowIndex As Integer, colIndex As Integer) As String
        Function GetTableHeaderText(tableSelector As String, colIndex As Integer) As String
        Function GetTableColumnValues(tableSelector As String, columnIndex As Integer, Optional includeHeader As Boolean = False) As ListCOM.ListCOM
        Function GetCookiesJson() As String
        Function GetCookie(name As String) As String
        ''' <summary>
        ''' expires is a Double defaulting to 0. The domain and path defaults match DeleteCookie's
        ''' defaults on the next line.
        ''' </summary>
        Function SetCookie(name As String, value As String, Optional domain As String = "", Optional path As String = "/", Optional expires As Double = 0) As Boolean
        Function DeleteCookie(name As String, Optional domain As String = "", Optional path As String = "/") As Boolean
        Function ClearCookies() As Boolean
        Function GetScreenshot(Optional savePath As String = "") As String

        ''' <summary>
        ''' A String array is exported to COM as a SAFEARRAY of BSTR.
        ''' </summary>
        Function GetConsoleLog() As String()

        Function GetNetworkRequestsJson() As String

        Function EvaluatePerformance() As DictionaryCOM.DictionaryCOM

        ''' <summary>
        ''' GetSel and GetDefaultSelector declare identical parameters and defaults and leave waitS
        ''' out of the FE list. Their baseSelector defaults to empty and index to -1, where FE uses
        ''' "11" and 0.
        ''' </summary>
        Function GetSel(Optional baseSelector As String = "", Optional searchText As String = "", Optional index As Integer = -1, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional mode As Integer = 0, Optional multi As String = "and或or") As String

        Function GetDefaultSelector(Optional baseSelector As String = "", Optional searchText As String = "", Optional index As Integer = -1, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional mode As Integer = 0, Optional multi As String = "and或or") As String
        Function GetColumnIndex(tableSelector As String, headerText As String) As Integer

        Function CleanText(text As String, Optional options As Integer = 7, Optional options_1Trim2去换行4去问号8去所有空白_7为124_15为1248_31为全部 As String = "") As String
        Function JsonParseToVba(jsonText As String) As Object
        Function CallCdp(methodName As String, paramsJson As String) As String

        Function ExecuteScriptToDicListCOM(script As String, Optional args As Object = Nothing, Optional wait As Boolean = False) As Object

        ''' <summary>
        ''' HttpRequest's result is typed Object, unlike HttpGet and HttpPost, which return String.
        ''' All three default timeoutMs to 30000, that is 30 seconds.
        ''' </summary>
        Function HttpRequest(url As String, Optional method As String = "GET", Optional postData As String = "", Optional contentType As String = "", Optional customHeaders As Object = Nothing, Optional timeoutMs As Integer = 30000, Optional returnBinary As Boolean = False) As Object
        Function HttpGet(url As String, Optional timeoutMs As Integer = 30000) As String
        Function HttpPost(url As String, postData As String, Optional contentType As String = "application/json", Optional timeoutMs As Integer = 30000) As String
        ''' <summary>
        ''' This FetchByXHR and the later one share a name and a first parameter but differ
        ''' otherwise. Here method defaults to "POST" and timeoutMs to 15000 (15 seconds). There,
        ''' method defaults to empty and waitTime to Nothing, which for an Integer is 0.
        ''' </summary>
        Function FetchByXHR(url As String, Optional method As String = "POST", Optional payload As String = "", Optional headers As Object = Nothing, Optional contentType As String = "application/json;charset=UTF-8", Optional timeoutMs As Integer = 15000) As String
        Function QueryDecListByXHR(Optional ie As String = "", Optional dateStart As String = "", Optional dateEnd As String = "") As DictionaryCOM.DictionaryCOM

        Function swGetQueryList(Optional appName As String = "", Optional fieldList As String = "", Optional No2_所有行1选中行2 As Integer = 1, Optional full As Boolean = False) As DictionaryCOM.DictionaryCOM

        ''' <summary>
        ''' maxWaitMs 90000 is 90 seconds and intervalMs 2000 is 2 seconds, a ratio of 45 intervals.
        ''' SwEmbedReadyCheck below defaults its own timeoutMs to 2500.
        ''' </summary>
        Function SwEmbedWaitReady(Optional maxWaitMs As Integer = 90000, Optional intervalMs As Integer = 2000) As Boolean

        Function SwEmbedReadyCheck(Optional timeoutMs As Integer = 2500) As String
        ''' <summary>
        ''' ie is an Integer here, while QueryDecListByXHR takes ie as a String.
        ''' </summary>
        Function swEmbedExportSingleDeclaration(Optional appName As String = "", Optional ie As Integer = 0) As DictionaryCOM.DictionaryCOM

        Function swEmbedEnterDetail(cusCiqNo As String, Optional waitSeconds As Integer = 40) As Boolean

        Function swEmbedReadEntryNos() As DictionaryCOM.DictionaryCOM

        ''' <summary>
        ''' The first six parameters are required Strings, so dateStart and dateEnd arrive as text
        ''' rather than as COM DATE values.
        ''' </summary>
        Function swEmbedDecQueryExecute(declType As String, ieFlag As String, closedFlag As String, etpsCategory As String, dateStart As String, dateEnd As String, Optional appName As String = "", Optional keepUnset As Boolean = False) As String
        ''' <summary>
        ''' timeoutS is an Integer count of seconds, default 60, so fractions cannot be passed.
        ''' FastDownloadBatch types urls and localPaths as Object, which COM passes as any VARIANT,
        ''' and defaults maxConcurrency to 3.
        ''' </summary>
        Function FastDownload(url As String, localPath As String, Optional timeoutS As Integer = 60, Optional autoCreateDir As Boolean = True) As String

        Function FastDownloadBatch(urls As Object, localPaths As Object, Optional maxConcurrency As Integer = 3, Optional timeoutS As Integer = 60) As DictionaryCOM.DictionaryCOM

        ''' <summary>
        ''' useCookie and timeoutMs are Object, so an omitted timeoutMs arrives as Nothing rather
        ''' than a number, and useCookie defaults to the Boolean True held in a VARIANT.
        ''' DownloadAndMergePdfs and DownloadViaBrowser type their timing options the same way.
        ''' </summary>
        Function DownloadFileByHttp(url As String, savePath As String, Optional watermarkPdfPath As String = "", Optional useCookie As Object = True, Optional timeoutMs As Object = Nothing) As Boolean

        Function DownloadAndMergePdfs(urls As Object, savePath As String, Optional watermarkPdfPath As String = "", Optional useCookie As Object = True, Optional timeoutMs As Object = Nothing, Optional intervalMs As Object = Nothing) As Boolean

        Function DownloadViaBrowser(url As String, savePath As String, Optional timeoutMs As Object = Nothing, Optional checkIntervalMs As Object = Nothing, Optional stableThreshold As Object = Nothing, Optional browserDownloadDir As String = "") As Boolean

        Function GetViewportSize() As DictionaryCOM.DictionaryCOM

        Function SetViewportSize(width As Integer, height As Integer) As Boolean

        Function ScrollTo(Optional selector As String = "", Optional x As Integer = 0, Optional y As Integer = 0, Optional smooth As Boolean = True) As Boolean

        ''' <summary>
        ''' Both sleep members are Subs, so they return no status. ms, minMs and maxMs are Integer
        ''' milliseconds.
        ''' </summary>
        Sub SleepWithDoEvents(ms As Integer)

        Sub SleepRandomWithDoEvents(minMs As Integer, maxMs As Integer)

        ''' <summary>
        ''' The timer members take a caller-chosen string key, and the same key is passed to
        ''' TimerStart, TimerStop and the two elapsed readers. Both elapsed readers return Double.
        ''' </summary>
        Function TimerStart(key As String) As Boolean

        Function TimerStop(key As String) As Boolean

        Function TimerElapsedMs(key As String) As Double
        Function TimerElapsedSeconds(key As String) As Double

        ''' <summary>
        ''' UI has only a getter, so COM callers can read the ISWWebView2UIManager object but cannot
        ''' replace it through this interface.
        ''' </summary>
        ReadOnly Property UI As ISWWebView2UIManager

        Function SetDownloadPath(path As String) As Boolean

        Function SetPdfBehavior(mode As Integer) As Boolean
        Function SetBrowserSetting(settingName As String, value As Object) As Boolean
        Function GetBrowserSetting(settingName As String) As Object

        Function GetFormControlsInfo(Optional includeWebView2 As Boolean = True) As Object

        ''' <summary>
        ''' Tab pages are addressed either by name or by displayed text, and most operations come in
        ''' both forms, such as RemoveTabPage and RemoveTabPageByText. ResetTabPageColor takes a
        ''' name only, and AddTabPage takes both and returns an Integer.
        ''' </summary>
        Function AddTabPage(name As String, text As String) As Integer
        Function RemoveTabPage(name As String) As Boolean
        Function RemoveTabPageByText(text As String) As Boolean
        Function SwitchToTabPage(name As String) As Boolean
        Function SwitchToTabPageByText(text As String) As Boolean
        Function GetActiveTabPage() As String
        Function GetActiveTabPageText() As String
        Function GetTabPageNames() As String
        Function GetTabPageTexts() As String
        Function SetTabPageText(name As String, text As String) As Boolean
        Function SetTabPageTextByText(currentText As String, newText As String) As Boolean
        Function SetTabPageVisible(name As String, visible As Boolean) As Boolean
        Function SetTabPageVisibleByText(text As String, visible As Boolean) As Boolean
        Function GetTabPageCount() As Integer
        Function GetTabPageIndex(name As String) As Integer
        Function GetTabPageIndexByText(text As String) As Integer
        ''' <summary>
        ''' fontSize is a Single, while all four color setters take their color as a String.
        ''' </summary>
        Function SetTabHeaderFont(fontName As String, fontSize As Single, Optional bold As Boolean = False) As Boolean
        Function SetTabHeaderSize(width As Integer, height As Integer) As Boolean
        Function SetTabPageForeColor(name As String, color As String) As Boolean
        Function SetTabPageBackColor(name As String, color As String) As Boolean
        Function SetTabPageForeColorByText(text As String, color As String) As Boolean
        Function SetTabPageBackColorByText(text As String, color As String) As Boolean
        Function ResetTabPageColor(name As String) As Boolean
        Function IsWindowVisible() As Boolean
        Function ToggleNav() As Boolean

        Function CheckSessionExpired() As String
        ''' <summary>
        ''' Parameter order differs from AutoLogin: AutoLogin takes url, password, timeout, while
        ''' AutoRelogin takes password, timeout, url. Positional arguments therefore do not carry
        ''' over between them.
        ''' </summary>
        Function AutoRelogin(Optional cardPassword As String = "88888888", Optional timeoutSec As Integer = 60, Optional url As String = "") As Boolean

        ''' <summary>
        ''' url is a String defaulting to "1", while No_url is an Integer defaulting to 1.
        ''' </summary>
        Function SwLogin(Optional url As String = "1", Optional clickSidebar As Boolean = True, Optional moduleName As String = "", Optional password As String = "88888888", Optional sidebarTitle As String = "", Optional newTab As Integer = 2, Optional keepCurrent As Boolean = False, Optional No_url As Integer = 1) As Boolean
        Function IsSingleValue(args As Object, Optional treatDelimitedAsMulti As Boolean = False) As Boolean
        Function GetElementIndexInfo(selector As String) As String
        ''' <summary>
        ''' Text repeats FE's argument list without the final string parameter, but defaults index
        ''' to -1 where FE uses 0.
        ''' </summary>
        Function Text(Optional baseSelector As String = "11", Optional searchText As String = "", Optional index As Integer = -1, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional waitS As Single = 0, Optional mode As Integer = 0, Optional multi As String = "and或or") As String
        Function ImportToElements(data As Object, Optional triggerEvents As Boolean = True) As Integer
        Function GetVisibleTexts(Optional containerSelector As String = "body", Optional unique As Boolean = True) As ListCOM.ListCOM
        Function WaitListReady(Optional targetPage As Integer = 0, Optional containerSelector As String = ".fixed-table-pagination", Optional tableSelector As String = "table[id][style]", Optional timeoutSeconds As Single = 20, Optional requireChangeFrom As String = "") As Boolean
        ''' <summary>
        ''' New members go at the end of the interface so existing slot positions are kept.
        ''' </summary>
        ReadOnly Property LastListFingerprint As String
        Sub ShowWindowNoActivate()
        Function IsForegroundWindow() As Boolean
        ' Members of the controller pieces SWWebView2Controller.PageScripts/.FormAndProperties/.WebElementActions.vb, added at the end.
        Function ReadTableRowCount(xpath As String) As Integer
        ''' <summary>
        ''' ReadTableRowCount, ReadCellText and GetColumnName mirror GetTableRowCount,
        ''' GetTableCellText and GetTableHeaderText. After the table locator they take the same
        ''' arguments, but the locator is named as an XPath instead of a selector.
        ''' </summary>
        Function ReadCellText(tableXpath As String, rowIndex As Integer, colIndex As Integer) As String
        Function GetColumnName(tableXpath As String, colIndex As Integer) As String
        ''' <summary>
        ''' includeHeader and colIndex are required here, whereas GetTableColumnValues makes
        ''' includeHeader optional with default False.
        ''' </summary>
        Function GetColumnNames(tableXpath As String, includeHeader As Boolean, colIndex As Integer) As ListCOM.ListCOM
        ''' <summary>
        ''' All eight parameters are required, so COM callers supply every one.
        ''' readElementValueDefaultSelector below has the same eight-parameter shape, with readyEl
        ''' in place of xpath.
        ''' </summary>
        Function readSelector(xpath As String, iframeUrl As String, shadowRootId As Integer, childIndex As Integer, parentIndex As Integer, fullText As String, waitMs As Integer, newXpath As String) As String
        Function JsonToComMap(script As String) As DictionaryCOM.DictionaryCOM
        Function JsonToComMapList(script As String, Optional args As Object = Nothing, Optional returnsJson As Boolean = True) As Object
        Function getSessionStorageComMapList() As Object
        Function getLocalStorageComMapList() As Object
        Function FetchByXHR(url As String, Optional method As String = "", Optional data As String = "", Optional referer As String = "", Optional kwargs As Object = Nothing, Optional expectResponseType As String = "html", Optional waitTime As Integer = Nothing) As String
        Function scroll(elementXpath As String, smoothy As Boolean, leftX As Integer, topY As Integer) As Boolean
        ''' <summary>
        ''' executeTopJS and executeTopScript declare identical signatures.
        ''' </summary>
        Function executeTopJS(script As String) As String
        Function executeTopScript(script As String) As String
        Function getLauchFormId(id As String, pass As String, msg As String, needLoginQuery As Boolean, Optional waitDialogIncludeXpath As String = "") As Boolean
        Function getCssSelector(xpath As String) As String
        Function readElementValueDefaultSelector(readyEl As String, iframeUrl As String, shadowRootId As Integer, childIndex As Integer, parentIndex As Integer, fullText As String, waitMs As Integer, newXpath As String) As String
        ''' <summary>
        ''' triggerEvent is required here, whereas ImportToElements makes triggerEvents optional
        ''' with default True.
        ''' </summary>
        Function assignEleBySerialize(comMapSerialized As Object, triggerEvent As Boolean) As Integer
        ''' <summary>
        ''' filterDuplicated is required, whereas GetVisibleTexts makes unique optional with default
        ''' True. containerCss defaults to empty, whereas GetVisibleTexts defaults containerSelector
        ''' to "body".
        ''' </summary>
        Function getContainerTextListCOM(filterDuplicated As Boolean, Optional containerCss As String = "") As ListCOM.ListCOM
        Function SetProperty(propName As String, value As Object) As Boolean
        Function GetProperty(propName As String) As Object
        ''' <summary>
        ''' These window members are Subs, so callers get no success flag back.
        ''' </summary>
        Sub ShowForm()
        Sub HideForm()
        Sub CloseForm()
        Sub SetForegroundWindow()
        Sub CloseFormAsync()
        ''' <summary>
        ''' Despite the suffix, NavigateAsync returns a Boolean rather than a task, so the COM
        ''' caller has the value when the call returns. delayMS is a Single while ResourceTimeoutMS
        ''' is an Integer.
        ''' </summary>
        Function NavigateAsync(url As String, delayMS As Single, ResourceTimeoutMS As Integer) As Boolean
        ''' <summary>
        ''' New is bracketed because it is a VB keyword; the brackets only escape the name, so
        ''' named-argument callers still see a parameter called New.
        ''' </summary>
        Function ReloadAsync([New] As Boolean) As Boolean
        Function GetHtmlAsync(path As String, mode As String) As String
        ''' <summary>
        ''' All eight parameters are required, four of them Integers.
        ''' </summary>
        Function GetDefaultSelectorAll(wildcard As String, tagname As String, pos As Integer, using_find As Integer, using_nv As Integer, selvalue As String, ispattern As Integer, filter As String) As IJSWebElementCollection
        Function GetDefaultSelectorByName(nametext As String) As IJSWebElement
        Function FindByTextAndParentFirst(parentXPath As String, text As String, Optional tagName As String = "button") As IJSWebElement
        ''' <summary>
        ''' Click returns the IJSWebElement, so a further element call can follow directly.
        ''' restoreCursor defaults to False and checkIdle to True.
        ''' </summary>
        Function Click(webElement As IJSWebElement, Optional restoreCursor As Boolean = False, Optional checkIdle As Boolean = True) As IJSWebElement
        Function DoubleClick(webElement As IJSWebElement) As Boolean
        Function RightClick(webElement As IJSWebElement) As Boolean
        Function MouseOver(webElement As IJSWebElement) As Boolean
        ''' <summary>
        ''' This form is exported to COM under a suffixed name because the all-optional SendKeys is
        ''' declared first. clearFirst defaults to False.
        ''' </summary>
        Function SendKeys(webElement As IJSWebElement, text As String, Optional clearFirst As Boolean = False) As IJSWebElement
        Function GetRect(webElement As IJSWebElement) As DictionaryCOM.DictionaryCOM
        Function GetText(webElement As IJSWebElement) As String
        Function GetHtml(webElement As IJSWebElement) As String
        Function GetValue(webElement As IJSWebElement) As String
        Function GetAttribute(webElement As IJSWebElement, attr As String) As String
        Function SetAttribute(webElement As IJSWebElement, attributeName As String, attributeValue As String) As Boolean
        Function IsVisible(webElement As IJSWebElement) As Boolean
        Function IsEnabled(webElement As IJSWebElement) As Boolean
        Function IsChecked(webElement As IJSWebElement) As Boolean
        Function GetSelectedText(webElement As IJSWebElement) As String
        Function ActivateElement(webElement As IJSWebElement) As IJSWebElement
        Function SetFileInputFile(webElement As IJSWebElement, filePath As String, Optional timeoutMs As Integer = 0) As Boolean
        Function SelectOption(webElement As IJSWebElement, selectBy As String, selectValue As String) As Boolean
        ''' <summary>
        ''' SetChecked and SetUnChecked act on an IJSWebElement, while CheckCheckbox and
        ''' UncheckCheckbox take a selector string.
        ''' </summary>
        Function SetChecked(webElement As IJSWebElement) As Boolean
        Function SetUnChecked(webElement As IJSWebElement) As Boolean

    End Interface

End Namespace
