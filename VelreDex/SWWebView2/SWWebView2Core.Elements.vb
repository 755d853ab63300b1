' Finds, waits for and acts on elements of the page in a WebView2 control, as part of
' SWWebView2Core. Lookups take one of two routes. In frame mode, scripts run through
' ExecuteScriptInFrameContextAsync and return SWWebElement objects that hold only a selector.
' Otherwise a script's result is kept as a remote object whose objectId backs each element. Async
' calls are awaited by pumping Application.DoEvents with 10 ms sleeps under fixed timeouts, so
' every public method blocks its caller. Matches are stored in LastFoundElement or
' LastFoundElements, which SendKeys and SendKeysClear reuse when given "当前" or an empty selector.
Imports System.Diagnostics
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms
Imports VelreDex.SWWebView2
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace SWWebView2
    Partial Public Class SWWebView2Core
        Friend _isFrameMode As Boolean

#Region " C#方法重载扩展 "
        ''' <summary>
        ''' Blocks the calling thread and returns nothing awaitable. It re-runs a boolean script
        ''' chosen by scene until it returns true or the timeout passes.
        ''' </summary>
        Public Function WaitAsync(scene As SWws, Optional arg As String = "", Optional timeoutSeconds As Single = 30, Optional preSleepMs As Integer = 200, Optional pollIntervalMs As Integer = 200) As Boolean

            ' Gives the page time to begin its own changes before the first check. This sleep is
            ' not counted against timeoutSeconds, because the stopwatch starts afterwards.
            Thread.Sleep(preSleepMs)
            Dim sw = Stopwatch.StartNew()

            ' The timeout is in seconds and is compared in milliseconds. With the defaults, 30 ×
            ' 1000 = 30000 ms. Each pass sleeps at least 200 ms, so there are at most 150 checks.
            While sw.ElapsedMilliseconds < timeoutSeconds * 1000
                ' The script is rebuilt on every pass. A scene value not listed below leaves it
                ' empty, so the loop only sleeps until the timeout and returns False.
                Dim js As String = ""
                Select Case scene
                    Case SWws.SkeletonHide_0
                        ' Satisfied once no element with any of the three loading-indicator
                        ' classes remains in the document.
                        js = "return document.querySelectorAll('.skeleton, .loading, .layui-layer-loading').length === 0;"
                    Case SWws.DataTablesProcessingHide_1
                        js = "return document.querySelectorAll('.dataTables_processing, .processing').length === 0;"
                    Case SWws.DomReady_2
                        js = "return document.readyState === 'complete';"
                    Case SWws.ListRowGe_3
                        ' An empty arg means at least 5 rows. A non-numeric arg makes CInt throw
                        ' outside the Try, so the exception leaves WaitAsync instead of being
                        ' logged.
                        Dim n = If(String.IsNullOrEmpty(arg), 5, CInt(arg))
                        js = $"return document.querySelectorAll('table tbody tr').length >= {n};"
                    Case SWws.ElementVisible_4
                        ' Satisfied as soon as querySelector finds any match for arg. The arg goes
                        ' through EscapeJsString because it sits inside a single-quoted JS
                        ' literal.
                        js = $"return !!(document.querySelector('{EscapeJsString(arg)}')); "
                    Case SWws.TextContains_5
                        ' Plain case-sensitive substring test against the body's rendered text.
                        ' For example, arg "Save" does not match a page that shows only "save".
                        js = $"return document.body.innerText.indexOf('{EscapeJsString(arg)}') > -1;"
                    Case SWws.ListColGe_6
                        ' An empty arg means 3. Only the first table in the document is examined.
                        Dim n = If(String.IsNullOrEmpty(arg), 3, CInt(arg))
                        ' Passes when either the header row or the first body row has at least n
                        ' cells. A missing table makes the expression falsy.
                        js = $"var t=document.querySelector('table'); return t && (t.querySelectorAll('thead th').length>={n} || t.querySelectorAll('tbody tr:first-child td').length>={n});"
                    Case SWws.HandWriteJs_99
                        ' The caller's script is used as is, so it must contain its own return
                        ' statement yielding a boolean, like the built-in cases.
                        js = arg
                End Select

                If Not String.IsNullOrEmpty(js) Then
                    Try
                        ' A script error is logged and treated as "not yet". Polling continues,
                        ' and a script that always throws ends in a timeout returning False.
                        If ExecuteJSBool(js) Then Return True
                    Catch ex As Exception
                        Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                    End Try
                End If
                Thread.Sleep(pollIntervalMs)
            End While
            ' A timeout is reported only through this False; no exception is raised.
            Return False

        End Function
#End Region

        ''' <summary>
        ''' Builds a full selector with GetDefaultSelector (index -1, then 1 and 2 for the next two
        ''' arguments) and polls ElementExists until it matches or time runs out.
        ''' </summary>
        Public Function WaitForElement(baseSelector As String, Optional timeoutSeconds As Single = 10, Optional searchText As String = "", Optional preSleepMs As Integer = 100, Optional mode As Integer = 0,
                                    Optional multi As String = "and或or") As Boolean
            Try
                '此方法为弥补其他方法缺少的等待，因为那些等待是固定的等待。
                Thread.Sleep(preSleepMs)

                ' 尝试拼接为完整CSS选择器
                Dim selector = GetDefaultSelector(baseSelector, searchText, -1, 1, 2, "", mode, multi)

                ' An empty selector from GetDefaultSelector means nothing can be waited for, so it
                ' returns at once without polling.
                If selector = "" Then Return False

                ' 轮询等待元素出现
                Dim sw = Stopwatch.StartNew()
                While sw.ElapsedMilliseconds < timeoutSeconds * 1000
                    ' ElementExists catches its own errors and returns False, so script failures
                    ' only extend the wait.
                    If ElementExists(selector) Then
                        Return True
                    End If

                    ' Fixed 200 ms poll; a 10-second timeout allows at most 50 checks.
                    Thread.Sleep(200)
                End While
                Return False

            Catch ex As Exception
                ' Any failure, including one inside GetDefaultSelector, is logged and reported as
                ' not found.
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Classifies the current page with one script. The first matching test wins, so order
        ''' matters.
        ''' </summary>
        Public Function DetectPageStatus() As String
            ' Order of tests: URL keywords give 'login'; a password field together with a submit
            ' button gives 'login'; an expiry phrase in the body text gives 'expired'; an iframe
            ' or navigation container gives 'business'; otherwise 'unknown'. For example, a URL
            ' with "/auth/" returns 'login' before any DOM check runs.
            Dim js As String = "(function(){ var url=location.href.toLowerCase(); var body=document.body?document.body.innerText.toLowerCase():''; if(url.indexOf('login')>-1||url.indexOf('auth')>-1||url.indexOf('cas')>-1) return 'login'; var pwd=document.querySelector('input[type=""password""],#password,#swm2'); var btn=document.querySelector('button[type=""submit""],#loginbutton,.login-btn'); if(pwd&&btn) return 'login'; var keywords=['重新登录','会话过期','请登录','登录超时','未登录','身份验证失败','session timeout']; for(var i=0;i<keywords.length;i++) if(body.indexOf(keywords[i])>-1) return 'expired'; if(document.querySelector('iframe, .nav-menu, .layui-side, #menu')) return 'business'; return 'unknown'; })()"
            ' Returns whatever string ExecuteJS yields for the script's result.
            Return ExecuteJS(js)
        End Function

        ''' <summary>
        ''' Synchronous wrapper around AutoLoginCoreAsync.
        ''' </summary>
        Public Function AutoLogin(url As String, Optional cardPwd As String = "88888888", Optional timeoutSec As Integer = 60) As Boolean
            Try
                ' The same timeoutSec is given to the core routine and also bounds this outer
                ' wait.
                Dim task = AutoLoginCoreAsync(url, cardPwd, timeoutSec)
                ' 简单同步等待
                Dim sw = Stopwatch.StartNew()
                Do While Not task.IsCompleted
                    ' On timeout it returns False and logs. The task is not cancelled here, so it
                    ' may still be running.
                    If sw.ElapsedMilliseconds > timeoutSec * 1000 Then
                        Log("[AutoLogin] 超时")
                        Return False
                    End If
                    ' Pumping the message loop lets UI-thread work, such as WebView2 callbacks the
                    ' task depends on, run while this thread waits.
                    Application.DoEvents()
                    Threading.Thread.Sleep(10)
                Loop
                If task.IsFaulted Then
                    ' Only the first inner exception's message is logged.
                    Log("[AutoLogin异常] " & task.Exception.InnerExceptions(0).Message)
                    Return False
                End If
                Return task.Result
            Catch ex As Exception
                Log("[AutoLogin异常] " & ex.Message)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' The default frame selector picks a named iframe whose inline style does not contain
        ''' "display: none". The wait is capped at a fixed 10 seconds.
        ''' </summary>
        Public Function GetBootstrapTableJson(Optional frameSelector As String = "iframe[name]:not([style*=""display: none""])") As String
            Try
                Dim task = GetBootstrapTableJsonAsync(frameSelector)
                Dim sw = Stopwatch.StartNew()
                Do While Not task.IsCompleted
                    If sw.ElapsedMilliseconds > 10000 Then  ' 10秒超时
                        ' The timeout is thrown only so the Catch below turns it into the same
                        ' error-JSON shape as other failures.
                        Throw New TimeoutException("GetBootstrapTableJson 超时")
                    End If
                    Application.DoEvents()
                    Threading.Thread.Sleep(10)
                Loop
                ' Rethrows the first inner exception, so the error JSON carries its message rather
                ' than the AggregateException wrapper text.
                If task.IsFaulted Then Throw task.Exception.InnerExceptions(0)
                Return task.Result
            Catch ex As Exception
                ' Failures never throw to the caller; they come back as a string of the form
                ' {"error":"message"}.
                Return $"{{""error"":""{ex.Message}""}}"
            End Try
        End Function
        Public Function ClickElement(selector As String, Optional wait As Boolean = False) As ISWWebElement
            ' The route is chosen once from IsInFrameMode. Both routes set LastFoundElement only
            ' on success.
            If IsInFrameMode Then
                ' ========== Frame 模式：脚本注入 ==========
                ' 1. 注入 JS：定位 → 检查 → 点击 → 返回 'clicked'
                Dim js As String = $"(function(){{
var el=document.querySelector('{EscapeJsString(selector)}');
if(!el) return 'not_found';
el.click();
el.focus();
return 'clicked';
}})()"
                ' 2. 执行，等待返回值
                Dim task = ExecuteScriptInFrameContextAsync(js)
                ' Same pumping wait as the other frame-mode calls, with a 5-second limit; a
                ' timeout returns Nothing.
                Dim sw = Stopwatch.StartNew()
                Do While Not task.IsCompleted
                    If sw.ElapsedMilliseconds > 5000 Then Return Nothing
                    Application.DoEvents()
                    Threading.Thread.Sleep(10)
                Loop
                If task.IsFaulted Then Return Nothing

                Dim result = task.Result
                ' The frame result is accepted either JSON-encoded (with quotes) or bare, so both
                ' string forms are checked.
                If result = """clicked""" OrElse result = "clicked" Then
                    ' 3. 点击成功，创建元素对象（CDP 方法自动检测 Frame 模式）
                    Dim elem As New SWWebElement(Me, "", selector)  ' objectId 留空，CDP 方法会自动走脚本注入
                    ' The element has an empty objectId and carries only the selector. Later calls
                    ' such as SendKeys check _isFrameMode and re-query by that selector.
                    elem._isFrameMode = True
                    LastFoundElement = elem
                    ' The numbers 30, 300 and 200 are passed straight to WaitForNetworkIdle.
                    If wait Then WaitForNetworkIdle(30, 300, 200)  ' ClickElement 等待网络空闲
                    Return elem
                Else
                    Return Nothing
                End If
            Else
                ' ========== 主框架模式：CDP ==========
                Dim foundElement = FindElementByCss(selector)
                If foundElement IsNot Nothing Then
                    foundElement.Click(wait)
                    LastFoundElement = foundElement
                End If
                Return foundElement
            End If
        End Function
        ''' <summary>
        ''' 设置元素的值
        ''' </summary>
        ''' <param name="selector">CSS选择器</param>
        ''' <param name="value">要设置的值</param>
        ''' <param name="IsSendkeys">是否模拟按键输入（true=模拟输入，false=直接设置value）</param>
        ''' <returns>找到的元素对象，未找到返回Nothing</returns>
        Public Function SetElementValue(selector As String, value As String, Optional IsSendkeys As Boolean = False) As ISWWebElement
            ' Reads the frame state under _frameStateLock. The frame route is taken only when both
            ' a current frame and a non-empty frame selector are set.
            Dim inFrame As Boolean = False
            SyncLock _frameStateLock
                inFrame = (_currentFrame IsNot Nothing AndAlso Not String.IsNullOrEmpty(_currentFrameSelector))
            End SyncLock

            If inFrame Then
                ' Produces a quoted JS string literal. For example, a"b becomes "a\"b", which is
                ' inserted below as an expression.
                Dim jsonVal As String = JsonConvert.ToString(value)
                Dim js As String
                If IsSendkeys Then
                    ' Assigns value directly, then fires bubbling input and change events so that
                    ' listeners on the page see the new value.
                    js = $"(function(){{
var el=document.querySelector('{EscapeJsString(selector)}');
if(!el) return 'not_found';
el.value={jsonVal};
el.dispatchEvent(new Event('input',{{bubbles:true}}));
el.dispatchEvent(new Event('change',{{bubbles:true}}));
return 'set';
}})()"
                Else
                    js = $"(function(){{
var el=document.querySelector('{EscapeJsString(selector)}');
if(!el) return 'not_found';
el.value={jsonVal};
el.dispatchEvent(new Event('input',{{bubbles:true}}));
el.dispatchEvent(new Event('change',{{bubbles:true}}));
return 'set';
}})()"
                End If
                ' Waits up to 5 seconds. A timeout, a fault, or any result other than 'set'
                ' returns Nothing.
                Dim task = ExecuteScriptInFrameContextAsync(js)
                Dim sw = Stopwatch.StartNew()
                Do While Not task.IsCompleted
                    If sw.ElapsedMilliseconds > 5000 Then Return Nothing
                    Application.DoEvents()
                    Threading.Thread.Sleep(10)
                Loop
                If task.IsFaulted Then Return Nothing

                Dim result = task.Result
                If result = """set""" OrElse result = "set" Then
                    ' Like ClickElement, this returns a selector-only element flagged for frame
                    ' mode.
                    Dim elem As New SWWebElement(Me, "", selector)
                    elem._isFrameMode = True
                    LastFoundElement = elem
                    Return elem
                Else
                    Return Nothing
                End If
            Else
                Dim foundElement = FindElementByCss(selector)
                If foundElement IsNot Nothing Then
                    ' On the main route, SWWebElement.SetValue decides between typing and direct
                    ' assignment from IsSendkeys.
                    foundElement.SetValue(value, IsSendkeys)
                    LastFoundElement = foundElement
                End If
                Return foundElement
            End If
        End Function

        ''' <summary>
        ''' 获取元素文本（便捷方法，直接返回文本值）
        ''' </summary>
        ''' <param name="selector">CSS选择器</param>
        ''' <returns>文本内容，未找到返回空字符串</returns>
        Public Function GetElementText(selector As String) As String
            Dim element = FindElementByCss(selector)
            ' No match yields "", so a missing element and an empty text look the same to the
            ' caller.
            Return If(element IsNot Nothing, element(False), "")
        End Function
        ''' <summary>
        ''' 获取元素内部HTML（便捷方法，直接返回HTML值）
        ''' </summary>
        ''' <param name="selector">CSS选择器</param>
        ''' <returns>内部HTML内容，未找到返回空字符串</returns>
        Public Function GetElementHtml(selector As String) As String
            Dim element = FindElementByCss(selector)
            ' Returns the element's OuterHtml, or "" when nothing matches.
            Return If(element IsNot Nothing, element.OuterHtml(), "")
        End Function
        ''' <summary>
        ''' 获取元素属性值（便捷方法，直接返回属性值）
        ''' </summary>
        ''' <param name="selector">CSS选择器</param>
        ''' <param name="attributeName">属性名</param>
        ''' <returns>属性值，未找到或属性不存在返回空字符串</returns>
        Public Function GetElementAttribute(selector As String, attributeName As String) As String
            Dim element = FindElementByCss(selector)
            ' No match yields "", the same as an attribute that is present but empty.
            Return If(element IsNot Nothing, element.GetAttribute(attributeName), "")
        End Function
        ''' <summary>
        ''' A quick existence check that builds no element and leaves LastFoundElement untouched.
        ''' </summary>
        Public Function ElementExists(selector As String) As Boolean
            Try
                Dim js As String
                If IsJQuerySelector(selector) Then
                    ' On a jQuery-style selector, a page without $ returns false; it does not fall
                    ' back to querySelector.
                    js = $"(function(){{ if(typeof $!=='undefined'){{ return $({JsonConvert.ToString(selector)}).length > 0; }} return false; }})()"
                Else
                    ' The selector is embedded as a JSON string literal, so quotes inside it stay
                    ' within the literal.
                    js = $"(function(){{ return document.querySelector({JsonConvert.ToString(selector)}) !== null; }})()"
                End If
                Return ExecuteJSBool(js)
            Catch ex As Exception
                ' Any failure, including an invalid selector that makes the script fail, ends up
                ' as False.
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                Return False
            End Try
        End Function
        ''' <summary>
        ''' The second parameter is never read. Unlike ElementExists, this goes through
        ''' FindElementByCss (selector building and frame mode) and keeps the match.
        ''' </summary>
        Public Function ElementExistsForEle(selector As String, Optional 元素同步赋给变量LastFoundElement As String = "") As Boolean
            Dim element = FindElementByCss(selector)
            If element IsNot Nothing Then
                LastFoundElement = element
                Return True
            End If
            Return False
        End Function
        Public Function GetSelectedText(Optional 基本只能获取焦点元素的选择文本 As String = "") As String
            ' The parameter is unused. The script uses window.getSelection, falls back to the
            ' older document.selection, and otherwise returns ''.
            Return ExecuteJS("return (window.getSelection ? window.getSelection().toString() : (document.selection ? document.selection.createRange().text : ''));")
        End Function
        Public Function ActivateElement(Optional 基本只能获取焦点元素 As String = "") As ISWWebElement
            ' Wraps document.activeElement with $, so this depends on jQuery being loaded on the
            ' page.
            Return ExecuteScriptToElement("return $(document.activeElement)", Nothing, False)
        End Function
        Public Function SendKeys(Optional selector As String = "当前",
                                 Optional text As String = "",
                                 Optional delayMs As Integer = 5,
                                 Optional wait As Boolean = False
                                 ) As ISWWebElement

            Dim elem As ISWWebElement
            ' "当前" or an empty selector reuses LastFoundElement, so a find or click must come
            ' first. Nothing is returned if none has been stored.
            If selector = "当前" OrElse selector = "" Then
                elem = LastFoundElement
            Else
                elem = FindElementByCss(selector)
            End If
            If elem Is Nothing Then Return Nothing

            Dim isFrame = False
            Dim swElem = TryCast(elem, SWWebElement)
            ' Only SWWebElement carries the frame flag; other ISWWebElement implementations always
            ' take the per-key route below.
            If swElem IsNot Nothing Then isFrame = swElem._isFrameMode

            If isFrame AndAlso swElem IsNot Nothing Then
                ' In frame mode, text replaces the whole value in one assignment, and delayMs and
                ' wait are not used.
                Dim inputValue As String = JsonConvert.ToString(text)   ' 已有的正确转义
                Dim js As String = $"(function(){{
var el=document.querySelector('{EscapeJsString(swElem._selector)}');
if(!el) return 'not_found';
el.value={inputValue};
el.dispatchEvent(new Event('input',{{bubbles:true}}));
el.dispatchEvent(new Event('change',{{bubbles:true}}));
return 'sent';
}})()"
                ' Waits up to 5 seconds; a timeout or a fault returns Nothing.
                Dim task = ExecuteScriptInFrameContextAsync(js)
                Dim sw = Stopwatch.StartNew()
                Do While Not task.IsCompleted
                    If sw.ElapsedMilliseconds > 5000 Then Return Nothing
                    Application.DoEvents()
                    Threading.Thread.Sleep(10)
                Loop
                If task.IsFaulted Then Return Nothing
                Return elem
            Else
                ' On the main route, empty text returns the element without sending anything.
                If String.IsNullOrEmpty(text) Then Return elem
                Return elem.SendKeys(text, delayMs, wait, True)
            End If
        End Function
        Public Function SendKeysClear(Optional selector As String = "当前",
                                      Optional wait As Boolean = False
                                      ) As ISWWebElement
            Dim elem As ISWWebElement
            ' Same target rule as SendKeys: "当前" or "" means LastFoundElement.
            If selector = "当前" OrElse selector = "" Then
                elem = LastFoundElement
            Else
                elem = FindElementByCss(selector)
            End If
            If elem Is Nothing Then Return Nothing
            Return elem.SendKeysClear(wait)
        End Function

        ''' <summary>
        ''' Hands a local file to a file input by rebuilding it inside the page. A missing path
        ''' returns False before any script runs.
        ''' </summary>
        Public Function SetFileInputFile(selector As String, filePath As String, Optional postDelayMs As Integer = 100) As Boolean
            Try
                If Not IO.File.Exists(filePath) Then Return False
                ' The whole file is read into memory and embedded in the script. Base64 grows the
                ' size by a third, so a 3 MB file becomes about 4 MB of script text.
                Dim fullPath = IO.Path.GetFullPath(filePath)
                ' The page receives a File object with the file's name and its bytes, which travel
                ' as base64 and are decoded into a Uint8Array.
                Dim js = $"(function(){{ var el=document.querySelector({JsonConvert.ToString(selector)}); if(!el) return 'not_found'; var b=atob({JsonConvert.ToString(Convert.ToBase64String(IO.File.ReadAllBytes(fullPath)))}), u=new Uint8Array(b.length); for(var i=0;i<b.length;i++) u[i]=b.charCodeAt(i); var dt=new DataTransfer(); dt.items.add(new File([u], {JsonConvert.ToString(IO.Path.GetFileName(fullPath))}, {{type: 'application/octet-stream'}})); el.files=dt.files; el.dispatchEvent(new Event('change',{{bubbles:true}})); return 'ok'; }})()"
                Dim result As String = ExecuteJS(js)
                ' 等待一下，让页面有时间响应
                Thread.Sleep(postDelayMs)
                ' True only when the script reported 'ok'; 'not_found' or any other value gives
                ' False.
                Return result = "ok"
            Catch ex As Exception
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                Return False
            End Try
        End Function

#Region " ClickElement() 旧的方法，不用"
        ''' <summary>
        ''' 统一查找入口：只使用新的 FindElementByCss
        ''' </summary>
        Public Function FE(Optional baseSelector As String = "11",
                           Optional searchText As String = "",
                           Optional index As Integer = 0,
                           Optional R As Integer = 1,
                           Optional C As Integer = 2,
                           Optional base2 As String = "",
                           Optional waitS As Single = 0,
                           Optional mode As Integer = 0,
                           Optional multi As String = "and或or") As ISWWebElement
            ' Forwards every argument unchanged to FindElementByCss.
            Return FindElementByCss(baseSelector, searchText, index, R, C, base2, waitS, mode, multi)
        End Function

        ''' <summary>
        ''' 统一的元素查找方法（支持索引、文本匹配和多条件查询）
        ''' </summary>
        ''' <param name="baseSelector">基础选择器（CSS 或 表头名）</param>
        ''' <param name="searchText">用于在找到的多个匹配项中进一步筛选的文本（普通子串匹配）</param>
        ''' <param name="index">要返回的匹配索引（默认第一项，从0开始）</param>
        ''' <param name="R">搜索范围（默认1，即当前行）</param>
        ''' <param name="C">选择列表（默认2，即 td 和 th）[空字符] table位置重置到当前行]</param>
        ''' <param name="base2">固定坐标表达式（仅当 C = -1 时生效）</param>
        ''' <param name="mode">多关键字匹配的模式（0=严格模式:同列同列兄弟且同校验码才匹配,1=同行模式:只要当前行内存在兄弟关键词即可匹配）</param>
        ''' <returns>找到的元素对象，未找到返回 Nothing</returns>
        Public Function FindElementByCss(Optional baseSelector As String = "11",
                                         Optional searchText As String = "",
                                         Optional index As Integer = 0,
                                         Optional R As Integer = 1,
                                         Optional C As Integer = 2,
                                         Optional base2 As String = "",
                                         Optional waitS As Single = 0,
                                         Optional mode As Integer = 0,
                                         Optional multi As String = "and或or") As ISWWebElement
            Try
                ' Without a core, returns Nothing before any script runs.
                If _core Is Nothing Then Return Nothing

                ' ★★★ 核心：如果是表头名，先拼装成完整选择器 ★★★
                Dim selector As String
                ' A numeric baseSelector (the default "11", for example) or a positive mode is
                ' built by GetDefaultSelector. Only that route uses index, R, C, base2 and multi.
                ' Plain CSS is used as is, or narrowed by searchText through
                ' FindSelectorSearchByText.
                If IsNumeric(baseSelector) OrElse mode > 0 Then
                    selector = GetDefaultSelector(baseSelector, searchText, index, R, C, base2, mode, multi)
                Else
                    ' baseSelector 是标准 CSS 选择器，但若有 searchText 则生成带过滤的选择器
                    selector = If(String.IsNullOrWhiteSpace(searchText), baseSelector, FindSelectorSearchByText(baseSelector, searchText, False, ""))
                End If

                ' An empty built selector means no lookup is attempted.
                If selector = "" Then Return Nothing

                Dim foundElement As ISWWebElement
                ' 执行查找
                If waitS > 0 Then
                    ' The wait's result is ignored; the lookup below runs whether or not the
                    ' element appeared.
                    WaitForElement(selector, waitS, "", 100, 0, "and或or")
                End If

                ' Frame mode is read once, so the whole call uses one route.
                Dim inForceFrameMode As Boolean = IsInFrameMode

                If inForceFrameMode Then
                    ' The frame route only tests existence. The returned element holds the
                    ' selector and an empty objectId.
                    Dim js As String = $"(function(){{
return document.querySelector({JsonConvert.ToString(selector)}) !== null;
}})()"
                    Dim task = ExecuteScriptInFrameContextAsync(js)
                    Dim sw = Stopwatch.StartNew()
                    Do While Not task.IsCompleted
                        If sw.ElapsedMilliseconds > 5000 Then Return Nothing
                        Application.DoEvents()
                        Threading.Thread.Sleep(10)
                    Loop
                    If task.IsFaulted Then Return Nothing

                    Dim result = task.Result
                    ' Only the exact string "true" counts as found.
                    If result = "true" Then
                        Dim elem As New SWWebElement(Me, "", selector)
                        elem._isFrameMode = True
                        LastFoundElement = elem
                        Return elem
                    Else
                        Return Nothing
                    End If
                Else
                    Dim js As String = BuildFindElementScript(selector)
                    ' The main route keeps the script's result as a remote object, so the element
                    ' can be addressed by objectId later.
                    Dim result As JObject = ExecuteScriptWithResult(js)

                    If result Is Nothing Then Return Nothing

                    Dim exception = result.SelectToken("result.exceptionDetails")
                    ' exceptionDetails means the script threw, for example on an invalid selector.
                    ' That is treated as not found.
                    If exception IsNot Nothing Then Return Nothing

                    Dim objectId = ExtractObjectIdFromResult(result)

                    ' An empty objectId means the script returned no object, such as null when
                    ' nothing matched.
                    If String.IsNullOrEmpty(objectId) Then Return Nothing

                    foundElement = New SWWebElement(Me, objectId, selector)
                    LastFoundElement = foundElement
                    Return foundElement
                End If
            Catch ex As Exception
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                ' Only an exception clears LastFoundElement; the plain not-found returns leave the
                ' previous element in place.
                LastFoundElement = Nothing
                Return Nothing
            End Try
        End Function

        Public Function FEs(Optional baseSelector As String = "11",
                            Optional searchText As String = "",
                            Optional index As Integer = -1,
                            Optional R As Integer = 1,
                            Optional C As Integer = 2,
                            Optional base2 As String = "",
                            Optional waitS As Single = 0,
                            Optional mode As Integer = 0,
                            Optional multi As String = "and或or") As ISWWebElementCollection
            ' Forwards everything to FindElementsByCss; index defaults to -1 here.
            Return FindElementsByCss(baseSelector, searchText, index, R, C, base2, waitS, mode, multi)
        End Function

        Public Function FindElementsByCss(Optional baseSelector As String = "11",
                                          Optional searchText As String = "",
                                          Optional index As Integer = -1,
                                          Optional R As Integer = 1,
                                          Optional C As Integer = 2,
                                          Optional base2 As String = "",
                                          Optional waitS As Single = 0,
                                          Optional mode As Integer = 0,
                                          Optional multi As String = "and或or") As ISWWebElementCollection
            Try
                ' 支持以数字开头的表头名
                If IsNumeric(baseSelector) OrElse mode > 0 Then
                    ' ★ 表头名逻辑：先生成具体选择器，再走标准流程
                    Dim specificSelector = GetDefaultSelector(baseSelector, searchText, index, R, C, base2, mode, multi)
                    ' An empty built selector returns Nothing rather than an empty collection.
                    If specificSelector = "" Then Return Nothing

                    If waitS > 0 Then WaitForElement(specificSelector, waitS, "", 100, 0, "and或or")
                    ' The two direct routes return FindElementsFixed's result without updating
                    ' LastFoundElements. Only the text-filter route and the Catch set it.
                    Return FindElementsFixed(specificSelector)
                Else
                    If String.IsNullOrWhiteSpace(searchText) Then
                        If waitS > 0 Then WaitForElement(baseSelector, waitS, "", 100, 0, "and或or")
                        Return FindElementsFixed(baseSelector)
                    End If

                    ' Each candidate selector from the text search contributes at most its first
                    ' match. At most 50 candidates are tried.
                    Dim selectors = FindSelectorsSearchByText(baseSelector, searchText, False, 0, "")
                    Dim dedup As New Dictionary(Of String, ISWWebElement)
                    For Each sel In selectors.Take(50)
                        Try
                            If waitS > 0 Then WaitForElement(sel, waitS, "", 100, 0, "and或or")
                            Dim elems = FindElementsFixed(sel)
                            For Each elem In elems.ToArray().Take(1)
                                Dim sig = GetElementSignature(elem)
                                ' An element without a signature gets a random key, so it is
                                ' always kept and never deduplicated.
                                If String.IsNullOrEmpty(sig) Then sig = $"fallback_{Guid.NewGuid()}"
                                ' Two candidates that resolve to elements with the same signature
                                ' yield a single entry; the first one wins.
                                If Not dedup.ContainsKey(sig) Then dedup.Add(sig, elem)
                            Next
                        Catch ex As Exception
                            ' A failure on one candidate is logged and skipped, so the remaining
                            ' candidates are still tried.
                            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                        End Try
                    Next
                    Dim result = New SWWebElementCollection(dedup.Values.ToArray())
                    LastFoundElements = result
                    Return result
                End If
            Catch ex As Exception
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                ' On failure, both the stored collection and the return value are empty
                ' collections.
                LastFoundElements = New SWWebElementCollection({})
                Return New SWWebElementCollection({})
            End Try
        End Function
        ''' <summary>
        ''' 内部方法：查找所有匹配当前已拼装好的 CSS 选择器的元素
        ''' </summary>
        Private Function FindElementsFixed(selector As String) As ISWWebElementCollection
            Try
                If _core Is Nothing Then Return New SWWebElementCollection({})

                Dim js As String
                ' The jQuery route costs an extra ExecuteJS round trip to confirm $ exists.
                ' Otherwise, querySelectorAll is copied into a real array.
                If IsJQuerySelector(selector) AndAlso ExecuteJS("return typeof $ !== 'undefined'") = "true" Then
                    ' 使用 $() 构造一个包含所有匹配元素的 jQuery 对象，然后转成数组。
                    js = $"(function(){{ var $els=$({JsonConvert.ToString(selector)}); return $els.length>0 ? $els.get() : []; }})()"
                Else
                    js = $"(function(){{ return Array.from(document.querySelectorAll({JsonConvert.ToString(selector)})); }})()"

                End If

                Dim result As JObject = ExecuteScriptWithResult(js)
                If result Is Nothing Then Return New SWWebElementCollection({})

                ' This objectId is a handle to the whole remote array; its items are read from it
                ' below.
                Dim arrayObjectId = ExtractObjectIdFromResult(result)
                If String.IsNullOrEmpty(arrayObjectId) Then Return New SWWebElementCollection({})

                ' ownProperties lists the array's index entries plus "length"; no previews are
                ' needed, only handles.
                Dim getPropsParams As New JObject From {
            {"objectId", arrayObjectId},
            {"ownProperties", True},
            {"generatePreview", False}
        }

                ' The numbers 5000 and 1000 are passed as each command's time limit.
                Dim propsResponse = SendCommandSync("Runtime.getProperties", getPropsParams, 5000)
                ' The array handle is released right after listing, whether or not the listing
                ' succeeded. Each element keeps its own objectId.
                SendCommandSync("Runtime.releaseObject", New JObject From {{"objectId", arrayObjectId}}, 1000)

                If propsResponse Is Nothing Then Return New SWWebElementCollection({})

                ' propsResponse 结构: {"result": {"result": [...], "internalProperties": ...}}
                Dim propsArray = propsResponse.SelectToken("result.result")
                If propsArray Is Nothing Then Return New SWWebElementCollection({})

                Dim elements As New List(Of ISWWebElement)

                For Each propItem In propsArray
                    Try
                        Dim nameToken = propItem.SelectToken("name")
                        If nameToken Is Nothing Then Continue For
                        Dim indexStr = nameToken.ToString()
                        Dim idx As Integer
                        ' Non-numeric names are skipped. A two-element array yields "0", "1" and
                        ' "length", and only the first two are kept.
                        If Not Integer.TryParse(indexStr, idx) Then Continue For

                        Dim valueToken = propItem.SelectToken("value")
                        If valueToken Is Nothing Then Continue For

                        Dim typeToken = valueToken("type")
                        ' Only object values are kept; primitives and nulls in the array are
                        ' skipped.
                        If typeToken Is Nothing OrElse typeToken.ToString() <> "object" Then Continue For

                        Dim objectIdToken = valueToken("objectId")
                        If objectIdToken Is Nothing Then Continue For

                        Dim elementObjectId = objectIdToken.ToString()
                        If String.IsNullOrEmpty(elementObjectId) Then Continue For

                        ' The stored selector is the query followed by the index in brackets; for
                        ' example, "tr" at index 2 becomes "tr[2]".
                        elements.Add(New SWWebElement(Me, elementObjectId, $"{selector}[{idx}]"))
                    Catch ex As Exception
                        Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                        Continue For
                    End Try
                Next

                Return New SWWebElementCollection(elements.ToArray())

            Catch ex As Exception
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                Return New SWWebElementCollection({})
            End Try
        End Function
        ''' <summary>
        ''' （未考虑用数字开头的）
        ''' </summary>
        Public Function FindElementByName(baseSelector As String, Optional searchText As String = "") As ISWWebElement
            ' The value is inserted without quotes; for example, "user" becomes [name=user].
            Return FindElementByCss($"[name={baseSelector}]", searchText)
        End Function
        ''' <summary>
        ''' （未考虑用数字开头的）
        ''' </summary>
        Public Function FindElementsByName(baseSelector As String, Optional searchText As String = "") As ISWWebElementCollection
            Return FindElementsByCss($"[name={baseSelector}]", searchText)
        End Function

        Public Function FindElementByLinkText(linkText As String) As ISWWebElement
            ' Matches links through the text-filter route of FindElementByCss, with "a" as the
            ' base selector.
            Return FindElementByCss("a", linkText)
        End Function

        Public Function FindElementsByLinkText(linkText As String) As ISWWebElementCollection
            Return FindElementsByCss("a", linkText)
        End Function

        Public Function FindElementByPartialLinkText(partialLinkText As String) As ISWWebElement
            ' :contains is a jQuery extension rather than standard CSS. The text is JSON-quoted,
            ' so Next becomes a:contains("Next").
            Return FindElementByCss($"a:contains({JsonConvert.ToString(partialLinkText)})")
        End Function

        Public Function FindElementsByPartialLinkText(partialLinkText As String) As ISWWebElementCollection
            Return FindElementsByCss($"a:contains({JsonConvert.ToString(partialLinkText)})")
        End Function

        Public Function FindElementByXpath(baseSelector As String, Optional searchText As String = "") As ISWWebElement
            ' Evaluated against the main document only, and searchText is not used. The first node
            ' in document order is returned, or null when there is none.
            Dim js As String = $"(function(){{ var r=document.evaluate({JsonConvert.ToString(baseSelector)}, document, null, XPathResult.FIRST_ORDERED_NODE_TYPE, null); return r.singleNodeValue; }})()"
            Return ExecuteScriptToElement(js, Nothing, False)
        End Function

        Public Function FindElementsByXpath(baseSelector As String, Optional searchText As String = "") As ISWWebElementCollection
            ' The ordered snapshot is copied into a plain array so the result can be turned into
            ' an element collection.
            Dim js As String = $"(function(){{ var r=document.evaluate({JsonConvert.ToString(baseSelector)}, document, null, XPathResult.ORDERED_NODE_SNAPSHOT_TYPE, null); var arr=[]; for(var i=0;i<r.snapshotLength;i++) arr.push(r.snapshotItem(i)); return arr; }})()"
            Return ExecuteScriptToElements(js, Nothing, False)
        End Function
#End Region

#Region "未完成测试==================================================================================================================="
        Public Function FindTextForInput(
            labelText As String,
            Optional baseSelector As String = "form[id]",
            Optional index As Integer = 0,
            Optional multi As String = "and或or"
            ) As ISWWebElement

            ' Tries mode 24 first and falls back to mode 27 only when that finds nothing. Neither
            ' attempt waits.
            Dim elem = FindElementByCss(baseSelector, labelText, index, 1, 2, "", 0, 24, multi)
            If elem IsNot Nothing Then Return elem
            Return FindElementByCss(baseSelector, labelText, index, 1, 2, "", 0, 27, multi)
        End Function

        Public Function FindTextForInputS(
            labelText As String,
            Optional baseSelector As String = "form[id]",
            Optional index As Integer = 0,
            Optional multi As String = "and或or"
            ) As ISWWebElementCollection

            Dim collection = FindElementsByCss(baseSelector, labelText, index, 1, 2, "", 0, 24, multi)
            ' The fallback runs when the first result is Nothing or empty.
            If collection IsNot Nothing AndAlso collection.Count > 0 Then Return collection

            Return FindElementsByCss(baseSelector, labelText, index, 1, 2, "", 0, 27, multi)
        End Function

        Public Function FindTextForButton(
            Optional searchText As String = "查询",
            Optional baseSelector As String = "body button",
            Optional index As Integer = -1,
            Optional multi As String = "and或or"
            ) As ISWWebElement
            ' With mode 0 and the default non-numeric selector, this takes the CSS text-filter
            ' route, where the index argument has no effect.
            Return FindElementByCss(baseSelector, searchText, index, 1, 2, "", 0, 0, multi)
        End Function

#End Region

    End Class
End Namespace
