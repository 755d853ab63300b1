' Declares the COM contracts through which a scripting client automates a WebView2 page and a
' companion WinForms panel, plus the SWws enumeration of wait scenes. ISWWebView2Core receives a
' CoreWebView2 through Attach. It then offers script execution, waits, navigation, element lookup
' and selector building, form and table serialization, layer dialogs, pagination, frame switching,
' cookies, HTTP and downloads, JSON conversion, sleeps and named timers. ISWWebView2UIManager
' addresses controls, tab pages and events by name strings, so a script can build a panel and then
' read back what happened. Both interfaces and the enum carry fixed GUIDs, and the two interfaces
' are dual, so their member order and signatures form a binary contract with clients already
' compiled against them.
Option Strict Off
Option Explicit On

Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports System
Imports System.ComponentModel
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Drawing
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.IO
Imports itextsharp.text.pdf
Imports itextsharp.text


Namespace SWWebView2

    ''' <summary>
    ''' ComVisible exposes the interface to COM, and the fixed Guid is its interface ID in the type
    ''' library and registry. InterfaceIsDual publishes it through IDispatch for late-bound callers
    ''' and as a vtable for early-bound ones. Vtable slots follow declaration order, so inserting,
    ''' removing or reordering members, or changing a signature, breaks clients compiled against the
    ''' old layout; new members belong at the end, or the interface needs a new GUID.
    ''' </summary>
    <ComVisible(True)>
    <Guid("60E9B53B-2501-4168-A75D-E077E3EFB75E")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface ISWWebView2Core
        ''' <summary>
        ''' Receives the CoreWebView2 object from the WebView2 library, the handle for navigation,
        ''' script execution and cookie management on one browser view; it arrives as a parameter,
        ''' so the caller supplies the view this contract works on.
        ''' </summary>
        Sub Attach(ByVal core As CoreWebView2)
        Sub Detach()
        Sub ApplyDefaultSettings()
        Function GetFrameNames() As Object ' 返回List<String>, Object以供COM

        ' ============================================
        ' 脚本执行 (Script Execution)
        ' ============================================
        Function ExecuteJS(ByVal script As String) As String
        ''' <summary>
        ''' Task(Of String) lets a .NET caller await the script result instead of blocking;
        ''' ExecuteJS above takes the same script argument and returns the String directly.
        ''' </summary>
        Function ExecuteJSAsync(ByVal script As String) As Task(Of String)
        ''' <summary>
        ''' Same synchronous and Task pairing as ExecuteJS, with the result typed Boolean instead of
        ''' String.
        ''' </summary>
        Function ExecuteJSBool(ByVal script As String) As Boolean
        Function ExecuteJSBoolAsync(ByVal script As String) As Task(Of Boolean)
        ''' <summary>
        ''' args is typed Object so a COM caller can pass any Variant, and timeoutMs is in
        ''' milliseconds, so the default 15000 allows 15 seconds. Omitted optionals take these
        ''' declared defaults from .NET, and COM callers see the same defaults recorded in the type
        ''' library.
        ''' </summary>
        Function ExecuteScript(ByVal script As String, Optional args As Object = Nothing, Optional timeoutMs As Integer = 15000, Optional wait As Boolean = False) As String
        ''' <summary>
        ''' Returns a Newtonsoft JObject, a parsed JSON object tree, so the caller reads properties
        ''' by key instead of parsing text.
        ''' </summary>
        Function ExecuteScriptWithResult(ByVal script As String) As JObject
        ''' <summary>
        ''' args and wait have the same types and defaults as in ExecuteScript, so a call can move
        ''' between the two without changing arguments; the Object return type carries the result to
        ''' COM as a Variant.
        ''' </summary>
        Function ExecuteScriptToDicListCOM(ByVal script As String, Optional args As Object = Nothing, Optional wait As Boolean = False) As Object
        ''' <summary>
        ''' Returns an ISWWebElement wrapper rather than raw data, and the plural form below returns
        ''' ISWWebElementCollection; both keep the args and wait optionals of ExecuteScript but have
        ''' no timeoutMs.
        ''' </summary>
        Function ExecuteScriptToElement(ByVal script As String, Optional args As Object = Nothing, Optional wait As Boolean = False) As ISWWebElement
        Function ExecuteScriptToElements(ByVal script As String, Optional args As Object = Nothing, Optional wait As Boolean = False) As ISWWebElementCollection

        ' ============================================
        ' 页面状态检测 (Page Status)
        ' ============================================
        Function WaitAsync(ByVal scene As SWws, Optional ByVal arg As String = "", Optional ByVal timeoutSeconds As Single = 30.0, Optional ByVal preSleepMs As Integer = 200, Optional ByVal pollIntervalMs As Integer = 200) As Boolean
        ''' <summary>
        ''' The units differ: timeoutSec is whole seconds while intervalMs is milliseconds, so a
        ''' 10-second timeout equals 20 intervals of the default 500 ms. jsCondition is JavaScript
        ''' source text.
        ''' </summary>
        Function WaitForConditionAsync(ByVal jsCondition As String, ByVal timeoutSec As Integer, Optional ByVal intervalMs As Integer = 500) As Task(Of Boolean)
        ''' <summary>
        ''' The Containing and NotContaining pair take the same substring argument and whole-second
        ''' timeout, so one value can be used to wait for arrival at a URL and later for departure
        ''' from it.
        ''' </summary>
        Function WaitForUrlContainingAsync(ByVal part As String, ByVal timeoutSec As Integer) As Task(Of Boolean)
        Function WaitForUrlNotContainingAsync(ByVal part As String, ByVal timeoutSec As Integer) As Task(Of Boolean)
        ''' <summary>
        ''' baseSelector, searchText, mode and multi share names and defaults with FE, so the same
        ''' values can be used to wait for an element and then fetch it. Unlike the wait methods
        ''' above, timeoutSeconds is a Single, so fractional values such as 2.5 are allowed.
        ''' </summary>
        Function WaitForElement(ByVal baseSelector As String, Optional ByVal timeoutSeconds As Single = 10.0, Optional ByVal searchText As String = "", Optional ByVal preSleepMs As Integer = 100, Optional ByVal mode As Integer = 0, Optional ByVal multi As String = "and或or") As Boolean
        ''' <summary>
        ''' idleTimeMS and preSleepMs are milliseconds while timeoutSeconds is seconds, so the
        ''' defaults come to 0.3 s, 0.2 s and 30 s.
        ''' </summary>
        Function WaitForNetworkIdle(Optional ByVal timeoutSeconds As Single = 30.0, Optional ByVal idleTimeMS As Integer = 300, Optional ByVal preSleepMs As Integer = 200) As Boolean

        ' ============================================
        ' 导航 (Navigation)
        ' ============================================
        Function Navigate(ByVal url As String, Optional ByVal timeoutSeconds As Single = 30.0, Optional ByVal No As Integer = 1, Optional ByVal No仅完整网址_当前页面1新开页面2 As String = "") As Boolean
        ''' <summary>
        ''' The singular and plural pairs differ in type: Url and Title return one String each,
        ''' while Urls and Titles return Object, so the multi-value result travels to COM as a
        ''' Variant.
        ''' </summary>
        Function Url() As String
        Function Urls() As Object ' VBA里 As Collection
        Function Title() As String
        Function Titles() As Object ' VBA里 As Collection
        ''' <summary>
        ''' Returns Boolean rather than raising, like Navigate, GoBack and GoForward, so a COM
        ''' script can branch on the result.
        ''' </summary>
        Function Reload(Optional ByVal ignoreCache As Boolean = False) As Boolean

        ' ============================================
        ' 内容获取 (Content)
        ' ============================================
        Function GetHtml() As String
        Function GetOuterHtml() As String
        Function GetScreenshot(Optional ByVal savePath As String = "") As String
        ''' <summary>
        ''' GetViewportSize returns a generic Dictionary(Of String, Integer); SetViewportSize takes
        ''' width and height as separate Integers and reports the outcome as a Boolean.
        ''' </summary>
        Function GetViewportSize() As Dictionary(Of String, Integer)
        Function SetViewportSize(ByVal width As Integer, ByVal height As Integer) As Boolean
        Function DetectPageStatus() As String
        ''' <summary>
        ''' Same synchronous and Task pairing as ExecuteJS, with DetectPageStatusAsync carrying the
        ''' same String result type.
        ''' </summary>
        Function DetectPageStatusAsync() As Task(Of String)

        ' ============================================
        ' 元素查找 (Element Finding)
        ' ============================================
        Function FE(Optional ByVal baseSelector As String = "11", Optional ByVal searchText As String = "", Optional ByVal index As Integer = 0, Optional ByVal R As Integer = 1, Optional ByVal C As Integer = 2, Optional ByVal base2 As String = "", Optional ByVal waitS As Single = 0.0, Optional ByVal mode As Integer = 0, Optional ByVal multi As String = "and或or") As ISWWebElement
        ''' <summary>
        ''' Differs from FE only in the index default, -1 instead of 0, and in the collection return
        ''' type. Every other parameter and default matches, so a call written for FE keeps its
        ''' arguments when moved to FEs, except index.
        ''' </summary>
        Function FEs(Optional ByVal baseSelector As String = "11", Optional ByVal searchText As String = "", Optional ByVal index As Integer = -1, Optional ByVal R As Integer = 1, Optional ByVal C As Integer = 2, Optional ByVal base2 As String = "", Optional ByVal waitS As Single = 0.0, Optional ByVal mode As Integer = 0, Optional ByVal multi As String = "and或or") As ISWWebElementCollection

        ''' <summary>
        ''' FindElementByCss and FindElementsByCss repeat FE and FEs parameter for parameter,
        ''' including the index defaults 0 and -1, so the short and long names accept identical
        ''' calls.
        ''' </summary>
        Function FindElementByCss(Optional ByVal baseSelector As String = "11", Optional ByVal searchText As String = "", Optional ByVal index As Integer = 0, Optional ByVal R As Integer = 1, Optional ByVal C As Integer = 2, Optional ByVal base2 As String = "", Optional ByVal waitS As Single = 0.0, Optional ByVal mode As Integer = 0, Optional ByVal multi As String = "and或or") As ISWWebElement
        Function FindElementsByCss(Optional ByVal baseSelector As String = "11", Optional ByVal searchText As String = "", Optional ByVal index As Integer = -1, Optional ByVal R As Integer = 1, Optional ByVal C As Integer = 2, Optional ByVal base2 As String = "", Optional ByVal waitS As Single = 0.0, Optional ByVal mode As Integer = 0, Optional ByVal multi As String = "and或or") As ISWWebElementCollection

        ''' <summary>
        ''' The Name and XPath finders take only a selector plus an optional searchText, with no
        ''' index, waitS or mode; a caller that needs a timed wait can call WaitForElement first.
        ''' </summary>
        Function FindElementByName(ByVal baseSelector As String, Optional ByVal searchText As String = "") As ISWWebElement
        Function FindElementsByName(ByVal baseSelector As String, Optional ByVal searchText As String = "") As ISWWebElementCollection

        ''' <summary>
        ''' LinkText and PartialLinkText each come in single and plural forms returning
        ''' ISWWebElement and ISWWebElementCollection, the same split as FE and FEs.
        ''' </summary>
        Function FindElementByLinkText(ByVal linkText As String) As ISWWebElement
        Function FindElementsByLinkText(ByVal linkText As String) As ISWWebElementCollection
        Function FindElementByPartialLinkText(ByVal partialLinkText As String) As ISWWebElement
        Function FindElementsByPartialLinkText(ByVal partialLinkText As String) As ISWWebElementCollection
        Function FindElementByXpath(ByVal baseSelector As String, Optional ByVal searchText As String = "") As ISWWebElement
        Function FindElementsByXpath(ByVal baseSelector As String, Optional ByVal searchText As String = "") As ISWWebElementCollection
        ''' <summary>
        ''' labelText is required while baseSelector defaults to form[id], the CSS selector for a
        ''' form element that has an id attribute; SerializeForm and the other form serializers use
        ''' the same default.
        ''' </summary>
        Function FindTextForInput(ByVal labelText As String, Optional ByVal baseSelector As String = "form[id]", Optional ByVal index As Integer = 0, Optional ByVal multi As String = "and或or") As ISWWebElement
        ''' <summary>
        ''' The plural form keeps index with default 0, unlike FEs, whose plural default is -1.
        ''' </summary>
        Function FindTextForInputS(ByVal labelText As String, Optional ByVal baseSelector As String = "form[id]", Optional ByVal index As Integer = 0,
                                   Optional ByVal multi As String = "and或or") As ISWWebElementCollection
        ''' <summary>
        ''' The default baseSelector uses the descendant combinator, so it matches button elements
        ''' at any depth under body. searchText has a non-empty default, so a call with no arguments
        ''' still searches for that text.
        ''' </summary>
        Function FindTextForButton(Optional ByVal searchText As String = "查询", Optional ByVal baseSelector As String = "body button", Optional ByVal index As Integer = -1, Optional ByVal multi As String = "and或or") As ISWWebElement
        ''' <summary>
        ''' R, C and index all default to -1 here, while FE defaults R to 1 and C to 2. The default
        ''' baseSelector table[id][style] matches only table elements that carry both an id and a
        ''' style attribute.
        ''' </summary>
        Function FindTextForCells(Optional ByVal searchText As String = "", Optional ByVal R As Integer = -1, Optional ByVal C As Integer = -1, Optional ByVal index As Integer = -1, Optional ByVal baseSelector As String = "table[id][style]", Optional ByVal multi As String = "and或or") As ISWWebElementCollection
        ''' <summary>
        ''' labelTag defaults to the tag name i, and optionText has a non-empty default, so every
        ''' parameter can be omitted.
        ''' </summary>
        Function FindTextForOption(Optional ByVal optionText As String = "月", Optional ByVal baseSelector As String = "form[id]", Optional ByVal index As Integer = -1, Optional ByVal labelTag As String = "i") As ISWWebElement

        ''' <summary>
        ''' Takes only a selector and answers Boolean, with no wait or index; WaitForElement is the
        ''' variant that takes a timeout.
        ''' </summary>
        Function ElementExists(ByVal selector As String) As Boolean
        Function ElementExistsForEle(ByVal selector As String, Optional ByVal 元素同步赋给变量LastFoundElement As String = "") As Boolean

        ' ============================================
        ' 元素操作 (Element Actions)
        ' ============================================
        Function ClickElement(ByVal selector As String, Optional ByVal wait As Boolean = False) As ISWWebElement
        ''' <summary>
        ''' Returns an ISWWebElement, like ClickElement and SendKeys, while the Get methods that
        ''' follow return plain Strings; IsSendkeys defaults to False.
        ''' </summary>
        Function SetElementValue(ByVal selector As String, ByVal value As String, Optional ByVal IsSendkeys As Boolean = False) As ISWWebElement
        Function GetElementText(ByVal selector As String) As String
        Function GetElementHtml(ByVal selector As String) As String
        Function GetElementAttribute(ByVal selector As String, ByVal attributeName As String) As String
        Function ActivateElement(Optional 基本只能获取焦点元素 As String = "") As ISWWebElement
        ''' <summary>
        ''' The selector default here and in SendKeysClear is the same non-empty text that
        ''' NormalizeSelector uses as its default. delayMs is in milliseconds, default 5.
        ''' </summary>
        Function SendKeys(Optional ByVal selector As String = "当前", Optional ByVal text As String = "", Optional ByVal delayMs As Integer = 5, Optional ByVal wait As Boolean = False) As ISWWebElement
        Function SendKeysClear(Optional ByVal selector As String = "当前", Optional ByVal wait As Boolean = False) As ISWWebElement

        ''' <summary>
        ''' postDelayMs is in milliseconds, default 100, and the outcome comes back as a Boolean.
        ''' </summary>
        Function SetFileInputFile(ByVal selector As String, ByVal filePath As String, Optional ByVal postDelayMs As Integer = 100) As Boolean
        ''' <summary>
        ''' Returns a .NET String array, which COM interop marshals as a SAFEARRAY of BSTR, so a VBA
        ''' caller receives an ordinary array rather than a collection.
        ''' </summary>
        Function QuerySelectorAll(ByVal selector As String) As String()

        ' ============================================
        ' 选择器构建 (Selector Building)
        ' ============================================
        Function GetSel(Optional ByVal baseSelector As String = "",
                        Optional ByVal searchText As String = "",
                        Optional ByVal index As Integer = -1,
                        Optional ByVal R As Integer = 1,
                        Optional ByVal C As Integer = 2,
                        Optional ByVal base2 As String = "",
                        Optional ByVal mode As Integer = 0,
                        Optional ByVal multi As String = "and或or") As String
        ''' <summary>
        ''' Declares the same eight parameters with the same defaults as GetSel, so either name
        ''' accepts the same call. baseSelector defaults to the empty string in both, whereas FE
        ''' gives it non-empty text, so the two families differ when the selector is omitted.
        ''' </summary>
        Function GetDefaultSelector(Optional ByVal baseSelector As String = "",
                                    Optional ByVal searchText As String = "",
                                    Optional ByVal index As Integer = -1,
                                    Optional ByVal R As Integer = 1,
                                    Optional ByVal C As Integer = 2,
                                    Optional ByVal base2 As String = "",
                                    Optional ByVal mode As Integer = 0,
                                    Optional ByVal multi As String = "and或or") As String
        ''' <summary>
        ''' Both parameters are optional; the table default matches FindTextForCells and
        ''' SerializeTable, and the column comes back as an Integer.
        ''' </summary>
        Function GetColumnIndex(Optional ByVal tableSelector As String = "table[id][style]", Optional ByVal headerText As String = "") As Integer
        Function IsJQuerySelector(ByVal selector As String) As Boolean
        Function NormalizeSelector(Optional ByVal selector As String = "当前", Optional ByVal 标准化id选择器 As String = "") As String
        ''' <summary>
        ''' The Base and Search variants each come as a singular String result and a plural String()
        ''' result. Only the plural forms add maxResults, defaulting to 0. searchText is optional
        ''' only in this singular Base form and required in the other three.
        ''' </summary>
        Function FindSelectorBaseByText(ByVal baseSelector As String, Optional ByVal searchText As String = "", Optional ByVal returnIdOnly As Boolean = False, Optional ByVal 返回baseSelector对应元素 As String = "") As String
        Function FindSelectorsBaseByText(ByVal baseSelector As String, ByVal searchText As String, Optional ByVal returnIdOnly As Boolean = False, Optional ByVal maxResults As Integer = 0, Optional ByVal 返回baseSelector对应元素 As String = "") As String()
        Function FindSelectorSearchByText(ByVal baseSelector As String, ByVal searchText As String, Optional ByVal returnIdOnly As Boolean = False, Optional ByVal 返回searchText对应元素 As String = "") As String
        Function FindSelectorsSearchByText(ByVal baseSelector As String, ByVal searchText As String, Optional ByVal returnIdOnly As Boolean = False, Optional ByVal maxResults As Integer = 0, Optional ByVal 返回searchText对应元素 As String = "") As String()

        ' ============================================
        ' 表单/表格序列化 (Form & Table Serialization)
        ' ============================================
        Function SerializeForm(Optional ByVal baseSelector As String = "form[id]", Optional ByVal searchText As String = "", Optional ByVal fieldList As String = "", Optional ByVal includeHidden As Boolean = True, Optional ByVal includeDisabled As Boolean = True, Optional ByVal waitS As Single = 0.0, Optional ByVal baseSelector_当前表单1税费当前表单2 As String = "") As String
        ''' <summary>
        ''' SerializeFormToObj and SerializeFormToDic share every parameter and default, including
        ''' No defaulting to 2, which SerializeForm lacks. Both return Object, so whatever structure
        ''' they build reaches COM callers as a Variant.
        ''' </summary>
        Function SerializeFormToObj(Optional ByVal baseSelector As String = "form[id]", Optional ByVal searchText As String = "", Optional ByVal fieldList As String = "", Optional ByVal includeHidden As Boolean = True, Optional ByVal includeDisabled As Boolean = True, Optional ByVal No As Integer = 2,
                                    Optional ByVal waitS As Single = 0.0, Optional ByVal baseSelector_当前表单1税费当前表单2 As String = "",
                                     Optional ByVal No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "") As Object
        Function SerializeFormToDic(Optional ByVal baseSelector As String = "form[id]", Optional ByVal searchText As String = "", Optional ByVal fieldList As String = "", Optional ByVal includeHidden As Boolean = True, Optional ByVal includeDisabled As Boolean = True, Optional ByVal No As Integer = 2,
                                   Optional ByVal waitS As Single = 0.0, Optional ByVal baseSelector_当前表单1税费当前表单2 As String = "",
                                    Optional ByVal No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "") As Object

        ''' <summary>
        ''' Keeps baseSelector, fieldList, includeHidden and includeDisabled with the same defaults
        ''' as SerializeForm, but has no searchText or waitS.
        ''' </summary>
        Function GetFormEmptyJson(Optional ByVal baseSelector As String = "form[id]", Optional ByVal fieldList As String = "", Optional ByVal includeHidden As Boolean = True, Optional ByVal includeDisabled As Boolean = True) As String


        ''' <summary>
        ''' mode is typed Object with the default alldata, so a COM caller can pass text or a number
        ''' in the same slot; part defaults to body and useDisplayTitle to False.
        ''' </summary>
        Function SerializeTable(Optional ByVal baseSelector As String = "table[id][style]", Optional ByVal searchText As String = "", Optional ByVal part As String = "body", Optional ByVal fieldList As String = "", Optional ByVal useDisplayTitle As Boolean = False, Optional ByVal mode As Object = "alldata",
                                     Optional No2 As Integer = 1,
                                    Optional ByVal waitS As Single = 0.0, Optional ByVal baseSelector_当前列表1税费单列表2 As String = "",
                                    Optional ByVal No2_所有行1选中行2 As String = "",
                                    Optional ByVal mode_visible0_alldom1_alldata2 As String = "",  ' visible - 返回当前页中可见的行, alldom - 返回当前页中的所有行, alldata - 返回所有数据(会遍历全部分页)
                                                       Optional ByVal part_header_body_all As String = "") As String

        ''' <summary>
        ''' Adds No, default 2, ahead of No2 and otherwise follows SerializeTable's parameters. No2
        ''' has no ByVal keyword, which in VB still means by value because ByVal is the default.
        ''' </summary>
        Function SerializeTableToObj(Optional ByVal baseSelector As String = "table[id][style]", Optional ByVal searchText As String = "", Optional ByVal part As String = "body", Optional ByVal fieldList As String = "", Optional ByVal useDisplayTitle As Boolean = False, Optional ByVal mode As Object = "alldata",
                                      Optional ByVal No As Integer = 2,
                                      Optional No2 As Integer = 1,
                                    Optional ByVal waitS As Single = 0.0, Optional ByVal baseSelector_当前列表1税费单列表2 As String = "",
                                    Optional ByVal No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "",
                                    Optional ByVal No2_所有行1选中行2 As String = "",
                                    Optional ByVal mode_visible0_alldom1_alldata2 As String = "",  ' visible - 返回当前页中可见的行, alldom - 返回当前页中的所有行, alldata - 返回所有数据(会遍历全部分页)
                                                Optional ByVal part_header_body_all As String = "") As Object


        ''' <summary>
        ''' Same parameter list and defaults as SerializeTableToObj, differing only in the method
        ''' name, so arguments carry over unchanged.
        ''' </summary>
        Function SerializeTableToList(Optional ByVal baseSelector As String = "table[id][style]", Optional ByVal searchText As String = "", Optional ByVal part As String = "body", Optional ByVal fieldList As String = "", Optional ByVal useDisplayTitle As Boolean = False, Optional ByVal mode As Object = "alldata",
                                      Optional ByVal No As Integer = 2,
                                      Optional No2 As Integer = 1,
                                    Optional ByVal waitS As Single = 0.0, Optional ByVal baseSelector_当前列表1税费单列表2 As String = "",
                                    Optional ByVal No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "",
                                    Optional ByVal No2_所有行1选中行2 As String = "",
                                    Optional ByVal mode_visible0_alldom1_alldata2 As String = "",  ' visible - 返回当前页中可见的行, alldom - 返回当前页中的所有行, alldata - 返回所有数据(会遍历全部分页)
                                            Optional ByVal part_header_body_all As String = "") As Object

        ''' <summary>
        ''' Shares baseSelector, fieldList and useDisplayTitle defaults with SerializeTable, without
        ''' searchText, part, mode or waitS.
        ''' </summary>
        Function GetTableEmptyJson(Optional ByVal baseSelector As String = "table[id][style]", Optional ByVal fieldList As String = "", Optional ByVal useDisplayTitle As Boolean = False) As String
        ''' <summary>
        ''' jsonPath defaults to a JSONPath filter expression, where $ is the root, [?( )] filters
        ''' array items and @ is the current item. Slice is declared without ByVal and defaults to
        ''' *. waitS defaults to 10 seconds here rather than the 0 used by the other serializers.
        ''' </summary>
        Function SerializeTableWaitText(Optional ByVal baseSelector As String = "table[id][style]", Optional ByVal searchText As String = "", Optional ByVal jsonPath As String = "$[?(@.arg0=='arg1')]", Optional ByVal field As String = "preNo", Optional ByVal waitText As String = "", Optional Slice As String = "*", Optional ByVal waitS As Single = 10.0, Optional ByVal baseSelectorAlt As String = "") As Boolean

        ' ============================================
        ' 批量提取 (Batch Extraction)
        ' ============================================
        Function ExtractRowsTextDic(ByVal rowsSelector As String, ByVal fieldSelectors As DictionaryCOM.DictionaryCOM) As ListCOM.ListCOM
        ''' <summary>
        ''' This form takes fieldNames and fieldSelectors as two Strings with a delimiter defaulting
        ''' to a comma, and returns Object; ExtractRowsTextDic above takes a DictionaryCOM and
        ''' returns a ListCOM.
        ''' </summary>
        Function ExtractRowsText(ByVal rowsSelector As String, ByVal fieldNames As String, ByVal fieldSelectors As String, Optional ByVal delimiter As String = ",") As Object

        ' ============================================
        ' Bootstrap 表格支持 (Bootstrap Table)
        ' ============================================
        Function GetBootstrapTableJson(Optional ByVal frameSelector As String = "iframe[name]:not([style*=""display: none""])") As String
        ''' <summary>
        ''' The frameSelector default matches iframe elements that have a name attribute and whose
        ''' style attribute does not contain the substring display: none; inside a VB literal the
        ''' doubled quote is one quote character.
        ''' </summary>
        Function GetBootstrapTableJsonAsync(Optional ByVal frameSelector As String = "iframe[name]:not([style*=""display: none""])") As Task(Of String)

        ' ============================================
        ' 数据导入/更新 (Data Import/Update)
        ' ============================================
        Function ImportToForm(ByVal data As Object, Optional ByVal fieldMapping As Object = Nothing, Optional ByVal baseSelector As String = "form[id]", Optional ByVal matchStrategy As Integer = 0) As Object
        ''' <summary>
        ''' Unlike ImportToForm, which returns Object, the table import, update and delete methods
        ''' return Integer; here append defaults to True and insertIndex to -1.
        ''' </summary>
        Function ImportToTable(ByVal data As Object,
                              Optional ByVal tableSelector As String = "table[id][style]",
                              Optional ByVal append As Boolean = True,
                              Optional ByVal keyMapping As Object = Nothing,
                              Optional ByVal insertIndex As Integer = -1) As Integer
        ''' <summary>
        ''' startIndex defaults to 1, as in DeleteTableRow, and applyToAll to False; keyMapping is
        ''' Object, so any Variant or Nothing can be passed.
        ''' </summary>
        Function UpdateTableRow(ByVal data As Object,
                               Optional ByVal tableSelector As String = "table[id][style]",
                               Optional ByVal startIndex As Integer = 1,
                               Optional ByVal keyMapping As Object = Nothing,
                               Optional ByVal applyToAll As Boolean = False) As Integer
        Function DeleteTableRow(Optional ByVal tableSelector As String = "table[id][style]",
                               Optional ByVal startIndex As Integer = 1,
                               Optional ByVal endIndex As Integer = -999999) As Integer

        ' ============================================
        ' 弹窗/对话框操作 (Layer/Dialog)
        ' ============================================
        Function IsLayerExists(Optional ByVal searchAllFrames As Boolean = True, Optional ByVal layerIndex As Integer = -1) As Boolean
        ''' <summary>
        ''' timeoutSeconds is a Single in seconds and preSleepMs is in milliseconds, so the defaults
        ''' are 10 s and 0.1 s.
        ''' </summary>
        Function WaitLayerDialog(Optional ByVal timeoutSeconds As Single = 10.0, Optional ByVal expectedTitle As String = "", Optional ByVal preSleepMs As Integer = 100) As Boolean
        ''' <summary>
        ''' context (default empty) and layerIndex (default -1) come last on most layer methods, so
        ''' one pair of values can be passed unchanged to every call that declares them.
        ''' </summary>
        Function GetLayerTitle(Optional ByVal context As String = "", Optional ByVal layerIndex As Integer = -1) As String
        Function GetLayerContent(Optional ByVal maxLength As Integer = 500, Optional ByVal context As String = "", Optional ByVal layerIndex As Integer = -1) As String
        ''' <summary>
        ''' buttonText defaults to a non-empty label and closeMode to the text button. wait defaults
        ''' to False here, while the SubPage navigation methods default it to True.
        ''' </summary>
        Function CloseLayer(Optional ByVal buttonText As String = "关闭", Optional ByVal closeMode As String = "button", Optional ByVal context As String = "", Optional ByVal layerIndex As Integer = -1, Optional ByVal wait As Boolean = False) As Boolean
        Function CloseAllLayers(Optional ByVal wait As Boolean = False) As Boolean
        Function FindElementInLayer(ByVal selector As String, Optional ByVal context As String = "", Optional ByVal layerIndex As Integer = -1) As ISWWebElement
        Function FindElementsInLayer(ByVal selector As String, Optional ByVal context As String = "", Optional ByVal layerIndex As Integer = -1) As ISWWebElementCollection
        Function ClickLayerButton(ByVal buttonText As String, Optional ByVal context As String = "", Optional ByVal layerIndex As Integer = -1, Optional ByVal wait As Boolean = False) As Boolean
        Function SetLayerValue(ByVal selector As String, ByVal value As String, Optional ByVal context As String = "", Optional ByVal layerIndex As Integer = -1) As Boolean
        ''' <summary>
        ''' The default selector matches a form with an id attribute nested inside any div whose
        ''' class attribute contains the substring layui-layer. Because it is a substring test, it
        ''' also matches class lists that merely contain that text.
        ''' </summary>
        Function SerializeLayerForm(Optional ByVal baseSelector As String = "div[class*='layui-layer'] form[id]", Optional ByVal searchText As String = "", Optional ByVal fieldList As String = "", Optional ByVal includeHidden As Boolean = True, Optional ByVal includeDisabled As Boolean = True) As String
        ''' <summary>
        ''' Takes context but no layerIndex, and its mode is an Object defaulting to alldata, as in
        ''' SerializeTable.
        ''' </summary>
        Function SerializeLayerTable(Optional ByVal tableSelector As String = "div[class*='layui-layer'] table[id]", Optional ByVal part As String = "body", Optional ByVal fieldList As String = "", Optional ByVal mode As Object = "alldata", Optional ByVal context As String = "") As String
        Function GetLayerTableRows(Optional ByVal tableSelector As String = "table", Optional ByVal context As String = "", Optional ByVal layerIndex As Integer = -1) As Integer
        ''' <summary>
        ''' returnByValue defaults to True, and the result comes back as a String.
        ''' </summary>
        Function ExecInLayer(ByVal script As String, Optional ByVal returnByValue As Boolean = True, Optional ByVal context As String = "", Optional ByVal layerIndex As Integer = -1) As String

        ' ============================================
        ' 分页操作 (Pagination)
        ' ============================================
        Function SubPageInfo(Optional ByVal containerSelector As String = ".fixed-table-pagination", Optional ByVal 返数组_0总记录数1当前页码2每页条数3总页数 As String = "") As Integer()
        ''' <summary>
        ''' targetSize is required, while selectionMode, minSize and maxSize default to 0. Every
        ''' SubPage method defaults containerSelector to the class selector .fixed-table-pagination,
        ''' and each one that has wait defaults it to True.
        ''' </summary>
        Function SubPageSetSize(ByVal targetSize As Integer, Optional ByVal selectionMode As Integer = 0, Optional ByVal minSize As Integer = 0, Optional ByVal maxSize As Integer = 0, Optional ByVal containerSelector As String = ".fixed-table-pagination", Optional ByVal wait As Boolean = True) As Boolean
        ''' <summary>
        ''' optionIndex is an Integer position, and autoAdjust and wait both default to True.
        ''' </summary>
        Function SubPageSetSizeByIndex(ByVal optionIndex As Integer, Optional ByVal containerSelector As String = ".fixed-table-pagination", Optional ByVal autoAdjust As Boolean = True, Optional ByVal wait As Boolean = True) As Boolean
        Function SubPageGoTo(ByVal pageNum As Integer, Optional ByVal containerSelector As String = ".fixed-table-pagination", Optional ByVal wait As Boolean = True) As Boolean
        Function SubPageNext(Optional ByVal containerSelector As String = ".fixed-table-pagination", Optional ByVal wait As Boolean = True) As Boolean
        Function SubPagePrev(Optional ByVal containerSelector As String = ".fixed-table-pagination", Optional ByVal wait As Boolean = True) As Boolean
        Function SubPageFirst(Optional ByVal containerSelector As String = ".fixed-table-pagination", Optional ByVal wait As Boolean = True) As Boolean
        Function SubPageLast(Optional ByVal containerSelector As String = ".fixed-table-pagination", Optional ByVal wait As Boolean = True) As Boolean
        ''' <summary>
        ''' Returns a String, unlike SubPageInfo, which returns Integer(), and the SubPage
        ''' navigation methods, which return Boolean. staySeconds is a Single in seconds, default
        ''' 1.0, and maxPages defaults to 100.
        ''' </summary>
        Function SubPageIterateAllPages(Optional ByVal No As Integer = 1, Optional ByVal staySeconds As Single = 1.0, Optional ByVal maxPages As Integer = 100, Optional ByVal containerSelector As String = ".fixed-table-pagination", Optional ByVal No_遍历分页_提取列表json1 As String = "") As String

        ' ============================================
        ' Frame/Document 操作 (Page Switching)
        ' ============================================
        Function SwitchToFrame(Optional ByVal forceReconnect As Boolean = False, Optional ByVal frameSelector As String = "iframe[name]:not([style*=""display: none;""])", Optional ByVal name As String = Nothing) As Boolean
        Function SwitchToDocument() As Boolean
        ''' <summary>
        ''' identifier is Object, so a COM caller can pass a number or text in the same argument;
        ''' matchMode defaults to 0.
        ''' </summary>
        Function SwitchTo(ByVal identifier As Object, Optional ByVal matchMode As Integer = 0, Optional ByVal matchMode_0自动识别1索引2标题3URL As String = "") As Boolean
        ''' <summary>
        ''' url, timeoutSeconds (30) and No (1) match the first three parameters and defaults of
        ''' Navigate, so a Navigate call's leading arguments fit here too.
        ''' </summary>
        Function SwitchToWindow(ByVal url As String, Optional ByVal timeoutSeconds As Single = 30.0, Optional ByVal No As Integer = 1, Optional ByVal No若完整网址_当前页面1新开页面2 As String = "", Optional ByVal 可匹配url或title切换_支持星号通配符 As String = "") As Boolean
        Function IsFrameSwitchedSuccessfully() As Boolean

        ''' <summary>
        ''' Both return a single String rather than a collection, so frame information reaches COM
        ''' callers as text.
        ''' </summary>
        Function GetFirstLevelFrames() As String
        Function GetFrameTree() As String

        Function GetCookiesJson() As String
        Function GetCookie(ByVal name As String) As String
        ''' <summary>
        ''' path defaults to /, which under standard cookie path matching covers every path on the
        ''' domain. domain defaults to empty and expires is a Double defaulting to 0.0.
        ''' </summary>
        Function SetCookie(ByVal name As String, ByVal value As String, Optional ByVal domain As String = "", Optional ByVal path As String = "/", Optional ByVal expires As Double = 0.0) As Boolean
        ''' <summary>
        ''' Cookies are identified by name, domain and path together, and the domain and path
        ''' defaults here match those of SetCookie.
        ''' </summary>
        Function DeleteCookie(ByVal name As String, Optional ByVal domain As String = "", Optional ByVal path As String = "/") As Boolean
        Function ClearCookies() As Boolean

        ' ============================================
        ' 性能与调试API (Performance & Debugging)
        ' ============================================
        Function EvaluatePerformance() As Dictionary(Of String, Object)
        Function GetConsoleLog() As String()
        Function GetNetworkRequestsJson() As String

        ' ============================================
        ' HTTP请求 (HTTP Request)
        ' ============================================
        Function HttpRequest(ByVal url As String, Optional ByVal method As String = "GET", Optional ByVal postData As String = "", Optional ByVal contentType As String = "", Optional ByVal customHeaders As Object = Nothing, Optional ByVal timeoutMs As Integer = 30000, Optional ByVal returnBinary As Boolean = False) As Object
        ''' <summary>
        ''' timeoutMs 30000 is 30 seconds, the same as HttpRequest; HttpPost's contentType defaults
        ''' to application/json, while HttpRequest's defaults to empty.
        ''' </summary>
        Function HttpGet(ByVal url As String, Optional ByVal timeoutMs As Integer = 30000) As String
        Function HttpPost(ByVal url As String, ByVal postData As String, Optional ByVal contentType As String = "application/json", Optional ByVal timeoutMs As Integer = 30000) As String
        ''' <summary>
        ''' method defaults to POST here but to GET in HttpRequest, and timeoutMs to 15000, half the
        ''' HttpRequest default; headers is Object, so any Variant can be passed.
        ''' </summary>
        Function FetchByXHR(ByVal url As String, Optional ByVal method As String = "POST", Optional ByVal payload As String = "", Optional ByVal headers As Object = Nothing, Optional ByVal contentType As String = "application/json;charset=UTF-8", Optional ByVal timeoutMs As Integer = 15000) As String
        ''' <summary>
        ''' timeoutS is in seconds, so the default 60 equals 60000 ms, twice the 30000 ms default of
        ''' the Http methods above.
        ''' </summary>
        Function FastDownload(ByVal url As String, ByVal localPath As String, Optional ByVal timeoutS As Integer = 60, Optional ByVal autoCreateDir As Boolean = True) As String
        ''' <summary>
        ''' urls and localPaths are typed Object, so any Variant such as an array can be passed;
        ''' maxConcurrency defaults to 3 and timeoutS to 60 seconds.
        ''' </summary>
        Function FastDownloadBatch(ByVal urls As Object, ByVal localPaths As Object, Optional ByVal maxConcurrency As Integer = 3, Optional ByVal timeoutS As Integer = 60) As Object

        ''' <summary>
        ''' useCookie and timeoutMs are Object rather than Boolean and Integer, so a COM caller can
        ''' omit them or pass any Variant. timeoutMs defaults to Nothing, not to a number as in
        ''' HttpRequest.
        ''' </summary>
        Function DownloadFileByHttp(ByVal url As String, ByVal savePath As String, Optional ByVal watermarkPdfPath As String = "", Optional ByVal useCookie As Object = True, Optional timeoutMs As Object = Nothing) As Boolean
        ''' <summary>
        ''' Takes urls as Object but one savePath String, so many sources lead to one output path;
        ''' intervalMs is also Object with default Nothing.
        ''' </summary>
        Function DownloadAndMergePdfs(ByVal urls As Object, ByVal savePath As String, Optional ByVal watermarkPdfPath As String = "", Optional ByVal useCookie As Object = True, Optional timeoutMs As Object = Nothing, Optional intervalMs As Object = Nothing) As Boolean


        ''' <summary>
        ''' The three timing parameters are Object with default Nothing, and browserDownloadDir
        ''' defaults to empty.
        ''' </summary>
        Function DownloadViaBrowser(ByVal url As String, ByVal savePath As String, Optional ByVal timeoutMs As Object = Nothing, Optional ByVal checkIntervalMs As Object = Nothing, Optional ByVal stableThreshold As Object = Nothing, Optional ByVal browserDownloadDir As String = "") As Boolean

        Function CleanText(ByVal text As String, Optional ByVal options As Integer = 7, Optional ByVal options_1Trim2去换行4去问号8去所有空白_7为124_15为1248_31为全部 As String = "") As String

        ' ============================================
        ' Json支持 (Json Support)
        ' ============================================
        Function JsonParseToVba(ByVal jsonText As String) As Object
        ''' <summary>
        ''' JsonParseToVba, JsonToDictionaryCOM, JsonToListCOM and JsonTo2DArray all take JSON text
        ''' and return Object, so at the signature level they differ only by name and their results
        ''' travel to COM as Variants.
        ''' </summary>
        Function JsonToDictionaryCOM(ByVal jsonText As String) As Object
        Function JsonToListCOM(ByVal jsonText As String) As Object
        Function JsonTo2DArray(ByVal jsonText As String) As Object

        ' ============================================
        ' 工具方法 (Utility Helper Methods)
        ' ============================================
        Function EscapeJsString(ByVal input As String) As String
        Function GetElementIndex(ByVal selector As String) As Integer
        Function GetElementIndexOfType(ByVal selector As String) As Integer
        Function GetKeyCode(ByVal keyName As String) As Integer
        Function GetCodeForChar(ByVal c As Char) As String

        ' ============================================
        ' 线程等待 (Thread Waiting)
        ' ============================================
        Sub SleepWithDoEvents(ByVal ms As Integer)
        ''' <summary>
        ''' Both sleeps are Subs taking milliseconds, so a COM caller gets no return value; the
        ''' random variant takes a lower and an upper bound.
        ''' </summary>
        Sub SleepRandomWithDoEvents(ByVal minMs As Integer, ByVal maxMs As Integer)

        ' ============================================
        ' Timer 计时器方法 (Timer Methods)
        ' ============================================
        Function TimerStart(ByVal key As String) As Boolean
        ''' <summary>
        ''' Each timer method takes the same key string, so one key ties TimerStart, TimerStop, both
        ''' elapsed readers and TimerWaitIfLessThan together; the elapsed values are Doubles, so
        ''' fractions survive.
        ''' </summary>
        Function TimerStop(ByVal key As String) As Boolean
        Function TimerElapsedMs(ByVal key As String) As Double
        Function TimerElapsedSeconds(ByVal key As String) As Double

        ' ------------------- 属性 ----------------------------

        ReadOnly Property CurrentFrameSelector As String
        ''' <summary>
        ''' A ReadOnly property in a COM-visible interface is exported with a getter only, so VBA
        ''' can read these values but cannot assign them.
        ''' </summary>
        ReadOnly Property CurrentFrameName As String

        ReadOnly Property CurrentFrameInfo As String

        ''' <summary>
        ''' GoBack and GoForward both default wait to False and report the outcome as Boolean.
        ''' </summary>
        Function GoBack(Optional ByVal wait As Boolean = False) As Boolean
        Function GoForward(Optional ByVal wait As Boolean = False) As Boolean

        ''' <summary>
        ''' Combines the pagination default .fixed-table-pagination with the table default
        ''' table[id][style] and a Single timeout of 20 seconds; targetPage defaults to 0 and
        ''' requireChangeFrom to empty.
        ''' </summary>
        Function WaitListReady(Optional ByVal targetPage As Integer = 0, Optional ByVal containerSelector As String = ".fixed-table-pagination", Optional ByVal tableSelector As String = "table[id][style]", Optional ByVal timeoutSeconds As Single = 20.0, Optional ByVal requireChangeFrom As String = "") As Boolean

        ''' <summary>
        ''' Typed String, the same type as requireChangeFrom in WaitListReady, so a value read here
        ''' can be passed back there.
        ''' </summary>
        ReadOnly Property LastListFingerprint As String

        ''' <summary>
        ''' minSeconds is a Double in seconds, so it can be compared directly with
        ''' TimerElapsedSeconds for the same key.
        ''' </summary>
        Function TimerWaitIfLessThan(ByVal key As String, ByVal minSeconds As Double) As Boolean

    End Interface

    ''' <summary>
    ''' A second dual interface with its own fixed GUID; as with ISWWebView2Core, its vtable follows
    ''' declaration order, so new members belong at the end.
    ''' </summary>
    <ComVisible(True)>
    <Guid("D5D88521-4240-4057-A495-73F5BD1B0EC6")>
    <InterfaceType(ComInterfaceType.InterfaceIsDual)>
    Public Interface ISWWebView2UIManager
        ' 点击已有按钮，触发事件
        Function ClickButton(ByVal name As String) As Boolean
        ''' <summary>
        ''' Takes an event name and returns nothing; the event-handling group below reads events
        ''' back as Strings or counts them.
        ''' </summary>
        Sub EnqueueEvent(ByVal eventName As String)

        ' 添加控件 (旧 AddXX 风格，返回 Boolean)

        Function AddButton(ByVal name As String, text As String, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, Optional ByVal containerName As String = "") As Boolean
        ''' <summary>
        ''' Every Add method takes name first, then x, y, width and height as Integers, with
        ''' containerName as the last optional, defaulting to empty. AddComboBox and AddCheckBox put
        ''' their extra optionals before containerName, so a positional COM call must supply those
        ''' first. text has no ByVal keyword, which in VB is still by value.
        ''' </summary>
        Function AddTextBox(ByVal name As String, text As String, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, Optional ByVal containerName As String = "") As Boolean
        ''' <summary>
        ''' items is a single String rather than an array, and displayValueSeparator defaults to
        ''' empty, the same optional that SetControlItems and SetComboBoxSeparator take.
        ''' </summary>
        Function AddComboBox(ByVal name As String, ByVal items As String, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, Optional ByVal promptText As String = "", Optional ByVal displayValueSeparator As String = "", Optional ByVal containerName As String = "") As Boolean
        Function SetControlDroppedDown(ByVal name As String, ByVal dropped As Boolean) As Boolean
        Function DropDownComboBox(ByVal name As String) As Boolean
        Function SetComboBoxSeparator(ByVal name As String, ByVal separator As String) As Boolean
        ''' <summary>
        ''' SetControlItems is declared a second time in the value group without the separator
        ''' optional. COM type-library export gives overloaded members decorated names, such as a _2
        ''' suffix, so late-bound callers reach one of the two under a different name.
        ''' </summary>
        Function SetControlItems(ByVal name As String, ByVal items As String, Optional ByVal displayValueSeparator As String = "") As Boolean
        Function AddCheckBox(ByVal name As String, text As String, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, Optional ByVal checked As Boolean = False, Optional ByVal containerName As String = "") As Boolean
        Function AddLabel(ByVal name As String, text As String, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, Optional ByVal containerName As String = "") As Boolean
        Function AddListBox(ByVal name As String, ByVal items As String, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, Optional ByVal containerName As String = "") As Boolean
        Function AddGroupBox(ByVal name As String, text As String, ByVal x As Integer, ByVal y As Integer, ByVal width As Integer, ByVal height As Integer, Optional ByVal containerName As String = "") As Boolean

        ' 控件值/属性操作
        Function GetControlValue(ByVal name As String) As String
        Function SetControlValue(ByVal name As String, ByVal value As String) As Boolean
        Function GetControlText(ByVal name As String) As String
        Function SetControlText(ByVal name As String, ByVal text As String) As Boolean
        ''' <summary>
        ''' Checked state travels as Boolean and SelectedIndex as Integer, while values and text
        ''' travel as Strings.
        ''' </summary>
        Function GetControlChecked(ByVal name As String) As Boolean
        Function SetControlChecked(ByVal name As String, ByVal checked As Boolean) As Boolean
        Function GetControlSelectedIndex(ByVal name As String) As Integer
        Function SetControlSelectedIndex(ByVal name As String, ByVal index As Integer) As Boolean
        Function SetControlItems(ByVal name As String, ByVal items As String) As Boolean
        Function SetControlVisible(ByVal name As String, ByVal visible As Boolean) As Boolean
        ''' <summary>
        ''' The only setter in this group whose value is Object, so any Variant can be passed.
        ''' </summary>
        Function SetControlData(ByVal name As String, ByVal value As Object) As Boolean
        Function SetControlEnabled(ByVal name As String, ByVal enabled As Boolean) As Boolean
        Function RemoveControl(ByVal name As String) As Boolean
        Function RemoveAllControls() As Boolean
        Function SetControlLocation(ByVal name As String, ByVal x As Integer, ByVal y As Integer) As Boolean
        Function SetControlSize(ByVal name As String, ByVal width As Integer, ByVal height As Integer) As Boolean
        ''' <summary>
        ''' GetControlLocation and GetControlSize return a String, not two Integers, while
        ''' SetControlLocation and SetControlSize take separate Integer arguments.
        ''' </summary>
        Function GetControlLocation(ByVal name As String) As String
        Function GetControlSize(ByVal name As String) As String
        Function SetControlToolTip(ByVal name As String, ByVal tipText As String) As Boolean
        ''' <summary>
        ''' Colors are passed as Strings, in both the control and the tab-page color setters.
        ''' </summary>
        Function SetControlBackColor(ByVal name As String, ByVal color As String) As Boolean
        Function SetControlForeColor(ByVal name As String, ByVal color As String) As Boolean
        ''' <summary>
        ''' fontSize is a Single, so fractional point sizes such as 10.5 fit; bold defaults to
        ''' False, as in SetTabHeaderFont.
        ''' </summary>
        Function SetControlFont(ByVal name As String, ByVal fontName As String, ByVal fontSize As Single, Optional ByVal bold As Boolean = False) As Boolean
        ''' <summary>
        ''' newText defaults to Nothing rather than an empty string, so an omitted argument can be
        ''' told apart from an explicit empty one; the four offsets default to 0.
        ''' </summary>
        Function CopyControl(ByVal sourceName As String, ByVal newName As String, Optional ByVal newText As String = Nothing, Optional ByVal offsetX As Integer = 0, Optional ByVal offsetY As Integer = 0, Optional ByVal offsetWidth As Integer = 0, Optional ByVal offsetHeight As Integer = 0) As Boolean

        ' 事件处理
        Function PollEvent() As String
        ''' <summary>
        ''' timeoutMs is in milliseconds, so the default 5000 is 5 seconds; PollEvent above takes no
        ''' timeout.
        ''' </summary>
        Function PollEventWait(Optional ByVal timeoutMs As Integer = 5000) As String
        Function GetEventCount() As Integer
        Function ClearEvents() As Boolean

        ' 窗体/面板级操作（整合）
        Function SetFormTitle(ByVal title As String) As Boolean
        Function SetFormSize(ByVal width As Integer, ByVal height As Integer) As Boolean
        Function SetTopPanelVisible(ByVal visible As Boolean) As Boolean
        Function HideDebugButtons() As Boolean
        Function ShowDebugButtons() As Boolean
        ''' <summary>
        ''' anchorRange is Object with a String default, so text or an object reference fits the
        ''' same slot; BindEventMacro declares the same parameter and default.
        ''' </summary>
        Function SetExcelApplication(Optional ByVal anchorRange As Object = "excel") As Boolean
        ''' <summary>
        ''' Binding takes an event name and a macro name, while UnbindEventMacro takes only the
        ''' event name.
        ''' </summary>
        Function BindEventMacro(ByVal eventName As String, ByVal macroName As String, Optional ByVal anchorRange As Object = "excel") As Boolean
        Function UnbindEventMacro(ByVal eventName As String) As Boolean

        ' TabControl 操作
        Function AddTabPage(ByVal name As String, ByVal text As String) As Integer
        ''' <summary>
        ''' Most tab-page operations come in two forms, by name and ByText by display text, and
        ''' ResetTabPageColor exists only by name. AddTabPage returns Integer, while the other tab
        ''' mutators return Boolean.
        ''' </summary>
        Function RemoveTabPage(ByVal name As String) As Boolean
        Function RemoveTabPageByText(ByVal text As String) As Boolean
        Function SwitchToTabPage(ByVal name As String) As Boolean
        Function SwitchToTabPageByText(ByVal text As String) As Boolean
        Function GetActiveTabPage() As String
        Function GetActiveTabPageText() As String
        ''' <summary>
        ''' Names and texts come back as one String each, not as an array.
        ''' </summary>
        Function GetTabPageNames() As String
        Function GetTabPageTexts() As String
        Function SetTabPageText(ByVal name As String, ByVal text As String) As Boolean
        Function SetTabPageTextByText(ByVal currentText As String, ByVal newText As String) As Boolean
        Function SetTabPageVisible(ByVal name As String, ByVal visible As Boolean) As Boolean
        Function SetTabPageVisibleByText(ByVal text As String, ByVal visible As Boolean) As Boolean
        Function GetTabPageCount() As Integer
        Function GetTabPageIndex(ByVal name As String) As Integer
        Function GetTabPageIndexByText(ByVal text As String) As Integer
        ''' <summary>
        ''' SetTabHeaderFont and SetTabHeaderSize take no page name, so they act on the tab headers
        ''' as a whole rather than per page.
        ''' </summary>
        Function SetTabHeaderFont(ByVal fontName As String, ByVal fontSize As Single, Optional ByVal bold As Boolean = False) As Boolean
        Function SetTabHeaderSize(ByVal width As Integer, ByVal height As Integer) As Boolean
        Function SetTabPageForeColor(ByVal name As String, ByVal color As String) As Boolean
        Function SetTabPageBackColor(ByVal name As String, ByVal color As String) As Boolean
        Function SetTabPageForeColorByText(ByVal text As String, ByVal color As String) As Boolean
        Function SetTabPageBackColorByText(ByVal text As String, ByVal color As String) As Boolean
        Function ResetTabPageColor(ByVal name As String) As Boolean

    End Interface

    ''' <summary>
    ''' SWws - WaitAsync等待场景枚举
    ''' </summary>
    <ComVisible(True)>
    <Guid("C2FF06B7-9074-410D-9AA5-0627159EA7FC")>
    Public Enum SWws
        ' ===== WaitAsync 等待场景 =====
        ''' <summary>0: 骨架屏隐藏 - 隐藏.fixed-table-pagination</summary>
        SkeletonHide_0 = 0

        ''' <summary>1: DataTables处理中隐藏 - 隐藏"数据正在处理中..."</summary>
        DataTablesProcessingHide_1 = 1

        ''' <summary>2: DOM就绪 - 等待document.readyState === 'complete'</summary>
        DomReady_2 = 2

        ''' <summary>3: 列表行数大于迭代次数 - 需要加searchText</summary>
        ListRowGe_3 = 3
        ''' <summary>6: 列表列数大于迭代次数</summary>
        ListColGe_6 = 6
        ''' <summary>4: 元素可见 - 需要baseSelector</summary>
        ElementVisible_4 = 4

        ''' <summary>5: 文本包含 - 需要baseSelector和searchText</summary>
        TextContains_5 = 5

        ''' <summary>99: 手写js - 手写js</summary>
        HandWriteJs_99 = 99
    End Enum

End Namespace
