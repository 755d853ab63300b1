' Wraps one DOM element of a WebView2 page for COM callers and drives it through the
' SWWebView2Core host, which runs scripts against the element's remote object ID. In frame mode
' the host instead finds the element again by CSS selector inside the current frame. Most members
' go through ExecuteOnElement, which runs the script once more after RefreshElement resolves a
' fresh object ID from _selector. GetProperty, ExecValue, Exec, ExecAll and GetTagNameInternal
' call the host directly and get no such retry. Typing uses DevTools protocol Input commands after
' the field is cleared and focused, and traversal builds jQuery expressions on $(this) and wraps
' each node found in a new SWWebElement. Wait methods poll on a Stopwatch and refresh each round,
' while table and form export pass the element's id, or its GetIdOrPath selector, to host
' serializers.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms

Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace SWWebView2

    ''' <summary>
    ''' AutoDispatch exposes the class to COM clients only through IDispatch, so late-bound callers
    ''' reach every public member by name, and the fixed Guid keeps the class identity stable across
    ''' registrations.
    ''' </summary>
    <ComVisible(True)>
    <Guid("EC57005D-A92F-45C5-9A87-A6A0ED6825CA")>
    <ClassInterface(ClassInterfaceType.AutoDispatch)>
    Public Class SWWebElement
        Implements ISWWebElement

        ''' <summary>
        ''' 宿主核心
        ''' </summary>
        Friend _host As SWWebView2Core

        ''' <summary>
        ''' DOM 对象 ID
        ''' </summary>
        Friend _objectId As String

        ''' <summary>
        ''' CSS 选择器（可为空）
        ''' </summary>
        Friend _selector As String
        ''' <summary>
        ''' Nothing in this class sets this flag, and the constructor leaves it False. When it is
        ''' True and _selector is non-empty, ExecuteOnElement ignores _objectId entirely and looks
        ''' the element up by selector on every call.
        ''' </summary>
        Friend _isFrameMode As Boolean = False  ' true=frame内元素，JS在frame逻辑世界执行


        ''' <summary>
        ''' 标签名（延迟初始化）
        ''' </summary>
        Private _tagName As String = Nothing
        ''' <summary>
        ''' A separate flag is needed so that an empty tag name is cached too; RefreshElement clears
        ''' it because a new object ID may point at a different node.
        ''' </summary>
        Private _tagNameInitialized As Boolean = False

        ''' <summary>
        ''' 构造函数
        ''' </summary>
        Public Sub New(host As SWWebView2Core, objectId As String, Optional selector As String = Nothing)
            ' No argument is checked here. ExecuteOnElement returns "" for a Nothing host, but
            ' members that call _host directly either catch the resulting exception or let it
            ' reach the caller.
            _host = host
            _objectId = objectId
            _selector = selector
        End Sub

#Region "属性"

        ''' <summary>
        ''' This value can change under the caller, because RefreshElement overwrites it whenever it
        ''' finds the selector's node again.
        ''' </summary>
        Public ReadOnly Property ObjectId As String
            Get
                Return _objectId
            End Get
        End Property

        ''' <summary>
        ''' Kept out of the COM view so that COM clients only see this class's own members and not
        ''' the host type.
        ''' </summary>
        <ComVisible(False)>
        Public ReadOnly Property Host As SWWebView2Core
            Get
                Return _host
            End Get
        End Property

        ''' <summary>
        ''' For elements created by Exec or ExecAll this holds the script text, for example
        ''' "$(this).children()[2]", and not a plain CSS selector. RefreshElement and GetIndex use
        ''' it exactly as stored.
        ''' </summary>
        Public ReadOnly Property Selector As String
            Get
                Return _selector
            End Get
        End Property

        Public ReadOnly Property IsFrameMode As Boolean
            Get
                Return _isFrameMode
            End Get
        End Property

#End Region

#Region "内部辅助方法"

        ''' <summary>
        ''' This is the common path for element scripts. A Nothing host gives "". Frame mode with a
        ''' selector goes to the frame path. An empty object ID gives "". Otherwise the script runs,
        ''' and an empty result leads to one refresh and one more run.
        ''' </summary>
        Private Function ExecuteOnElement(jsCode As String) As String
            Try
                If _host Is Nothing Then Return ""
                ' Frame mode needs a selector, because an object ID from the main world cannot be
                ' used inside the frame's script context. Without a selector the call falls
                ' through to the object ID path.
                If _isFrameMode AndAlso Not String.IsNullOrEmpty(_selector) Then
                    Return ExecuteOnElementViaFrame(jsCode)
                End If
                ' The object ID is the only handle outside frame mode, so without one there is
                ' nothing to run the script on.
                If String.IsNullOrEmpty(_objectId) Then Return ""
                Dim result = _host.ExecuteScriptOnElement(_objectId, jsCode)
                ' An empty result is taken to mean the node went stale. A script that really
                ' returned '' also triggers the refresh and the second run, which costs two more
                ' host round trips.
                If String.IsNullOrEmpty(result) Then
                    If RefreshElement() Then
                        ' The second run only happens when RefreshElement found a new ID. If the
                        ' refresh fails, the empty first result is returned.
                        result = _host.ExecuteScriptOnElement(_objectId, jsCode)
                    End If
                End If
                ' The host result may be Nothing; callers compare against strings such as "true",
                ' so Nothing is turned into "".
                Return If(result, "")
            Catch ex As Exception
                ' Every failure reads as an empty string, which callers cannot tell apart from a
                ' script that returned ''.
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' frame 模式下，通过 currentFrame.ExecuteScriptAsync 执行元素脚本
        ''' </summary>
        Private Function ExecuteOnElementViaFrame(jsCode As String) As String
            Try
                ' With no current frame the lookup cannot start, so the call reports "" like any
                ' other failure.
                Dim targetFrame = _host.CurrentFrameRef
                If targetFrame Is Nothing Then Return ""
                ' frame.ExecuteScriptAsync 执行在 frame 世界
                ' 用 document.querySelector(selector) 代替 this 上下文
                Dim wrappedJs = $"(function(){{
var el=document.querySelector({JsonConvert.ToString(_selector)});
if(!el) return '';
try{{ {jsCode.Replace("this.", "el.")} }}catch(e){{ return ''; }}
}})()"
                ' The selector is embedded as a JSON string literal, so quotes and backslashes in
                ' it cannot break the script. Every literal "this." in jsCode, including inside
                ' strings, is rewritten to "el.", for example "return this.value;" becomes "return
                ' el.value;". A bare "this" without a dot is left as is. A missing node or a
                ' thrown error both give ''.
                Dim scriptTask = _host.ExecuteScriptInFrameContextAsync(wrappedJs)

                ' 同步等待（带超时）
                Dim sw As Stopwatch = Stopwatch.StartNew()
                ' The task is awaited by polling instead of blocking on Result.
                ' Application.DoEvents pumps window messages so that completions posted back to
                ' this thread can run; the 10 ms sleep keeps the loop from spinning.
                While Not scriptTask.IsCompleted
                    ' After 5000 ms the caller gets "" even though the script may still finish
                    ' later in the page.
                    If sw.ElapsedMilliseconds > 5000 Then Return ""
                    Application.DoEvents()
                    Thread.Sleep(10)
                End While

                ' A cancelled task is not faulted, so it reaches Result, which throws. The Catch
                ' then returns "".
                If scriptTask.IsFaulted Then Return ""
                Return scriptTask.Result
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Re-finds the element by selector in two round trips. The first confirms that
        ''' querySelector matches, with a 15000 ms timeout. The second gets a remote object for the
        ''' match, and its object ID becomes the new _objectId. The result is False without a
        ''' selector or host, when there is no match, when no ID comes back, or when anything
        ''' throws.
        ''' </summary>
        Private Function RefreshElement() As Boolean
            If String.IsNullOrEmpty(_selector) OrElse _host Is Nothing Then Return False
            Try
                Dim checkJs = $"return document.querySelector({_host.EscapeJsString(_selector)}) !== null;"
                ' The existence check must return exactly the text "true"; any other reply,
                ' including a timeout, ends the refresh without touching _objectId.
                If _host.ExecuteScript(checkJs, Nothing, 15000, False) <> "true" Then Return False
                Dim checkResult As JObject = _host.ExecuteScriptWithResult($"document.querySelector({_host.EscapeJsString(_selector)})")
                Dim newObjectId As String = _host.ExtractObjectIdFromResult(checkResult)
                If String.IsNullOrEmpty(newObjectId) Then Return False
                ' The tag name cache is reset together with the ID, because the selector may now
                ' match a node of a different kind.
                _objectId = newObjectId
                _tagNameInitialized = False
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Calls the host directly, so there is no refresh retry and no frame mode. An element with
        ''' a stale ID caches "" until RefreshElement clears the flag.
        ''' </summary>
        Private Function GetTagNameInternal() As String
            Try
                Dim result = _host.ExecuteScriptOnElement(_objectId, "return this.tagName ? this.tagName.toLowerCase() : '';")
                Return If(String.IsNullOrEmpty(result), "", result)
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' The output is meant to sit between single quotes in the jQuery calls below: "a'b"
        ''' becomes "a\'b", and line breaks become \r and \n. Nothing and "" come back unchanged,
        ''' which is what routes an empty filter to the no-argument branches.
        ''' </summary>
        Private Shared Function EscapeJsString(str As String) As String
            If String.IsNullOrEmpty(str) Then Return str
            Return str.Replace("\", "\\").Replace("'", "\'").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n")
        End Function

#End Region

#Region "基本操作"

        ''' <summary>
        ''' Frame mode passes "el." directly because the frame wrapper binds the node to el.
        ''' Otherwise this is bound to the element. Focus follows the click so that later typed keys
        ''' reach the element.
        ''' </summary>
        Public Function Click(Optional wait As Boolean = False) As ISWWebElement Implements ISWWebElement.Click
            If _isFrameMode Then
                ExecuteOnElement("el.click(); el.focus(); return true;")
            Else
                ExecuteOnElement("this.click(); this.focus(); return true;")
            End If
            ' With wait set, the call waits for network idle using the same arguments as every
            ' other wait in this class, and then returns Me for chaining.
            If wait Then _host.WaitForNetworkIdle(30.0F, 300, 200)
            Return Me
        End Function

        Public Sub EnsureFocus() Implements ISWWebElement.EnsureFocus
            ' scrollIntoViewIfNeeded brings the field into view, and for INPUT and TEXTAREA the
            ' caret is moved to the end so typed text is appended after any existing value.
            ExecuteOnElement("return (function(){ this.focus(); this.scrollIntoViewIfNeeded(); if(this.tagName==='INPUT'||this.tagName==='TEXTAREA'){this.setSelectionRange(this.value.length,this.value.length);} return 'focused'; }).call(this);")
            ' The short pause gives page focus handlers time to run before the caller sends keys.
            Thread.Sleep(20)
        End Sub

        Public Sub Blur() Implements ISWWebElement.Blur
            ' The script and the 20 ms pause match EnsureFocus, so blur handlers get the same
            ' settling time.
            ExecuteOnElement("this.blur(); return true;")
            Thread.Sleep(20)
        End Sub

        ''' <summary>
        ''' The direct path assigns value and fires only an input event, so handlers that listen for
        ''' change or key events do not run. The SendKeys path clears the field, types, and waits
        ''' for network idle.
        ''' </summary>
        Public Sub SetValue(value As String, Optional IsSendkeys As Boolean = False) Implements ISWWebElement.SetValue
            If IsSendkeys Then
                ' SendKeys returns early on empty text before clearing, so SetValue("", True)
                ' leaves the current value in place.
                SendKeys(value, 5, True, True)
            Else
                ' JsonConvert.ToString yields a quoted JS string literal, so quotes and newlines
                ' in value cannot end the assignment early.
                ExecuteOnElement($"this.value = {Newtonsoft.Json.JsonConvert.ToString(value)}; this.dispatchEvent(new Event('input',{{bubbles:true}})); return true;")
            End If
        End Sub

        ''' <summary>
        ''' This only differs from SetValue in returning Me for chaining.
        ''' </summary>
        Function SetText(value As String, Optional IsSendkeys As Boolean = False) As ISWWebElement Implements ISWWebElement.SetText

            SetValue(value, IsSendkeys)
            Return Me

        End Function

        Public Function GetValue() As String Implements ISWWebElement.GetValue
            ' The || '' fallback covers elements without a value property, so they read as ""
            ' instead of "undefined".
            Return ExecuteOnElement("return (this.value || '').toString();")
        End Function

        Public Property [Text](Optional pureText As Boolean = False) As String Implements ISWWebElement.Text
            Get

                ' TagName already lowercases in JS; ToLower here also turns the cached Nothing
                ' case into a usable string only when TagName returned "". Selection depends on
                ' this: input reads by type, textarea and select read value, and everything else
                ' reads text content.
                Dim elementTag As String = TagName().ToLower()
                Dim result As String
                ' ========== INPUT 元素处理（根据 type 区分）==========
                If elementTag = "input" Then
                    ' GetAttribute returns "" for a missing type, so an input without one takes
                    ' the value branch, as a text input would.
                    Dim inputType As String = GetAttribute("type").ToLower()

                    ' checkbox / radio：返回 "true"/"false"（选中状态）
                    If inputType = "checkbox" OrElse inputType = "radio" Then
                        ' Checkbox and radio inputs report their checked state as the text "true"
                        ' or "false" instead of their value attribute.
                        result = If(IsSelected(), "true", "false")
                    Else
                        ' 文本类型：返回 value 属性（用户可见值）
                        result = GetValue()
                    End If

                    ' ========== TEXTAREA/SELECT 元素：返回 value 属性 ==========
                ElseIf elementTag = "textarea" OrElse elementTag = "select" Then
                    result = GetValue()

                    ' ========== 其他元素：返回标签内原始内容 ==========
                Else
                    ' textContent is tried first and includes hidden text. innerText is only
                    ' reached when textContent is empty, and the result is trimmed.
                    result = ExecuteOnElement("return (this.textContent || this.innerText || '').trim();")

                End If


                ' ========== 如果需要过滤 HTML，调用接口 ==========
                If pureText Then
                    ' The options argument 7 matches the default of GetPureText, so Text(True) and
                    ' GetPureText() clean text the same way.
                    result = _host.CleanText(result, 7, "")
                End If
                Return result
            End Get

            Set(value As String)

                ' The setter branches on the same tag and type rules as the getter, so a value
                ' written here reads back through the matching getter branch.
                Dim elementTag As String = TagName().ToLower()

                ' ========== INPUT 元素处理（根据 type 区分）==========
                If elementTag = "input" Then
                    Dim inputType As String = GetAttribute("type").ToLower()

                    ' checkbox / radio：设置选中状态
                    If inputType = "checkbox" OrElse inputType = "radio" Then
                        ' Only "true" in any case or "1" checks the box; for example "TRUE"
                        ' produces "this.checked = true;" and "yes" produces false. No change or
                        ' input event is fired.
                        ExecuteOnElement($"this.checked = {(value.ToLower() = "true" OrElse value = "1").ToString().ToLower()};")

                    Else
                        ' 文本类型：设置 value 属性
                        SetValue(value)
                    End If

                    ' ========== TEXTAREA/SELECT：设置 value 属性 ==========
                ElseIf elementTag = "textarea" OrElse elementTag = "select" Then
                    SetValue(value)

                    ' ========== 其他元素：设置 textContent ==========
                Else
                    ' Assigning textContent replaces all child nodes with a single text node, so
                    ' any markup inside the element is lost.
                    ExecuteOnElement($"this.textContent = {Newtonsoft.Json.JsonConvert.ToString(value)};")

                End If


            End Set
        End Property

        ''' <summary>默认属性：e(pureText) 即 e.Text(pureText)。</summary>
        Default Public ReadOnly Property Item(pureText As Boolean) As String Implements ISWWebElement.Item
            Get
                ' Being the default member, it lets COM callers write e(True) for Text(True).
                Return [Text](pureText)
            End Get
        End Property

        ''' <summary>元素是否仍在文档中（节点被替换时按选择器重新定位后再判断）。</summary>
        Public ReadOnly Property Exists As Boolean Implements ISWWebElement.Exists
            Get
                ' Going through ExecuteOnElement means a detached node with a selector is found
                ' again first. Any failure returns "", which does not contain "yes" and so reads
                ' as False.
                Return ExecuteOnElement("return this.isConnected ? 'yes' : '';").Contains("yes")
            End Get
        End Property

        Public Function GetPureText(Optional options As Integer = 7) As String Implements ISWWebElement.GetPureText
            ' Text(False) is read raw and cleaned with the caller's options, so this is Text(True)
            ' with a selectable cleaning mode.
            Return _host.CleanText(Me.Text(False), options, "")
        End Function

        Public Function GetAttribute(Optional name As String = "id") As String Implements ISWWebElement.GetAttribute
            If String.IsNullOrEmpty(name) Then Return ""
            ' getAttribute gives null for a missing attribute, which || '' turns into "", so a
            ' missing attribute and an empty attribute look the same.
            Return ExecuteOnElement($"try{{ return this.getAttribute({Newtonsoft.Json.JsonConvert.ToString(name)}) || ''; }}catch(e){{ return ''; }}")
        End Function

        Public Function SetAttribute(name As String, value As String) As Boolean Implements ISWWebElement.SetAttribute
            ' The result counts as success only when the script's reply is exactly "true"; a
            ' thrown setAttribute, for example with an invalid name, gives "" and so False.
            Return ExecuteOnElement($"this.setAttribute({Newtonsoft.Json.JsonConvert.ToString(name)}, {Newtonsoft.Json.JsonConvert.ToString(value)}); return true;") = "true"
        End Function

        ''' <summary>
        ''' Reads a JS property instead of an attribute, with two host calls: typeof first, then a
        ''' conversion chosen by type. It uses _objectId directly, so it neither refreshes nor works
        ''' in frame mode.
        ''' </summary>
        Public Function GetProperty(Optional attrName As String = "value") As String Implements ISWWebElement.GetProperty
            Try
                ' A Nothing attrName fails at the escaping step; the exception is caught and "" is
                ' returned.
                If String.IsNullOrEmpty(_objectId) Then Return ""

                ' 先检查属性类型（只返回一个字符串）
                ' 转义属性名中的特殊字符
                Dim escapedAttrName As String = attrName.Replace("\", "\\").Replace("""", "\""").Replace("'", "\'")

                ' 第一次调用：获取属性类型 typeof this['attrName']
                Dim typeOfJs = $"return typeof this['{escapedAttrName}'];"
                ' The name is placed inside this['...'] after its backslashes and quotes are
                ' escaped, so a name such as "data-x" can be read too.
                Dim propType As String = _host.ExecuteScriptOnElement(_objectId, typeOfJs)

                ' Undefined properties, and failed calls that give "", both return "" without a
                ' second round trip.
                If String.IsNullOrEmpty(propType) OrElse propType = "undefined" Then
                    Return ""
                End If

                ' 根据类型决定如何处理
                Dim result As String = ""

                ' Primitives are converted with String(), so for example checked gives "true" and
                ' tabIndex gives "0".
                If propType = "string" OrElse propType = "number" OrElse propType = "boolean" Then
                    ' 简单类型：直接转字符串
                    ' 第二次调用：获取字符串值 String(this['attrName'])
                    Dim jsCode = $"return String(this['{escapedAttrName}']);"
                    result = _host.ExecuteScriptOnElement(_objectId, jsCode)

                ElseIf propType = "object" Then
                    ' 对象类型：JSON 序列化
                    ' 第二次调用：序列化为 JSON JSON.stringify(this['attrName'] || {})
                    Dim jsCode = $"return JSON.stringify(this['{escapedAttrName}'] || {{}});"
                    ' typeof null is "object", so null passes through || {} and comes back as
                    ' "{}". Objects that cannot be serialized make the script throw, and the
                    ' result is then whatever the host returns for that failure.
                    result = _host.ExecuteScriptOnElement(_objectId, jsCode)

                ElseIf propType = "function" Then
                    ' 函数类型：返回标记
                    result = "[Function]"

                Else
                    ' 其他类型（symbol 等）：尝试字符串转换
                    ' 第二次调用：兜底处理
                    Dim jsCode = $"return String(this['{escapedAttrName}']);"
                    result = _host.ExecuteScriptOnElement(_objectId, jsCode)
                End If

                ' The second call's result may be Nothing, so it is turned into "".
                Return If(result, "")

            Catch ex As Exception
                Return ""
            End Try
        End Function

        Public Function GetCssClass() As String Implements ISWWebElement.GetCssClass
            ' For SVG elements className is an object and not a string; what comes back then
            ' depends on how the host converts it.
            Return ExecuteOnElement("return this.className || '';")
        End Function

        Public Function HasAttribute(name As String) As Boolean Implements ISWWebElement.HasAttribute
            If String.IsNullOrEmpty(name) Then Return False
            ' An invalid attribute name makes hasAttribute throw, and the catch turns that into
            ' false rather than an empty reply.
            Return ExecuteOnElement($"try{{ return this.hasAttribute({Newtonsoft.Json.JsonConvert.ToString(name)}); }}catch(e){{ return false; }}") = "true"
        End Function

        Public Function GetComputedStyle(propertyName As String) As String Implements ISWWebElement.GetComputedStyle
            If String.IsNullOrEmpty(propertyName) Then Return ""
            ' Computed values come back in resolved form, for example colours as rgb(...), so
            ' callers should compare against that form.
            Return ExecuteOnElement($"try{{ return window.getComputedStyle(this).getPropertyValue({Newtonsoft.Json.JsonConvert.ToString(propertyName)}) || ''; }}catch(e){{ return ''; }}")
        End Function

        ''' <summary>
        ''' The tag name is fetched once and then cached. The cache, including an empty result,
        ''' lasts until RefreshElement clears the flag.
        ''' </summary>
        Public Function TagName() As String Implements ISWWebElement.TagName
            If Not _tagNameInitialized Then
                _tagName = GetTagNameInternal()
                _tagNameInitialized = True
            End If
            Return _tagName
        End Function

        Public Function OuterHtml() As String Implements ISWWebElement.OuterHtml
            Return ExecuteOnElement("return this.outerHTML || '';")
        End Function

        Public Function InnerHtml() As String Implements ISWWebElement.InnerHtml
            Return ExecuteOnElement("return this.innerHTML || '';")
        End Function

        ''' <summary>
        ''' 检查元素是否可见
        ''' 可见条件：offsetHeight > 0 && display != 'none' && visibility != 'hidden'
        ''' </summary>
        ''' <returns>可见返回 True，隐藏返回 False</returns>
        Public Function IsDisplayed() As Boolean Implements ISWWebElement.IsDisplayed
            ' All three conditions must hold. offsetHeight is 0 for display:none elements and for
            ' those inside hidden ancestors, while the visibility check catches visibility:hidden,
            ' which keeps its layout height.
            Return ExecuteOnElement("return !!(this.offsetHeight > 0 && window.getComputedStyle(this).display !== 'none' && window.getComputedStyle(this).visibility !== 'hidden');") = "true"
        End Function

        ''' <summary>
        ''' 检查元素是否可用（非 disabled 且 readOnly = false）
        ''' </summary>
        ''' <returns>可用返回 True，不可用返回 False</returns>
        Public Function IsEnabled() As Boolean Implements ISWWebElement.IsEnabled
            ' 检查 disabled 属性
            Dim isDisabled = ExecuteOnElement("return !!this.disabled;") = "true"
            ' 检查 readOnly 属性
            Dim isReadOnly = ExecuteOnElement("return !!this.readOnly;") = "true"
            ' readOnly also counts as not enabled. Elements without these properties give
            ' !!undefined, which is false, so a div reads as enabled.
            Return Not isDisabled AndAlso Not isReadOnly
        End Function

        ''' <summary>
        ''' 检查元素是否被选中（仅 checkbox/radio 有效）
        ''' </summary>
        ''' <returns>选中返回 True，未选中返回 False</returns>
        Public Function IsSelected() As Boolean Implements ISWWebElement.IsSelected
            ' Elements without a checked property read as not selected.
            Return ExecuteOnElement("return !!this.checked;") = "true"
        End Function

        ''' <summary>
        ''' 获取元素在页面中的索引（用于区分多个相同元素）
        ''' </summary>
        ''' <returns>索引号（从0开始）</returns>
        Public Function GetIndex() As Integer Implements ISWWebElement.GetIndex
            Try
                ' Without a stored selector the GetIdOrPath result is used, which depends on the
                ' current DOM position.
                Dim baseSelector As String = If(String.IsNullOrEmpty(_selector), GetIdOrPath(), _selector)
                If String.IsNullOrEmpty(baseSelector) Then Return 0

                ' 调用接口获取索引（索引0-based）
                Return _host.GetElementIndex(baseSelector)
            Catch ex As Exception
                ' 0 is both the first index and the value on any failure, so a 0 result alone does
                ' not prove the element was found.
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' 获取元素在同类型中的索引（按标签类型分类）
        ''' 例如：所有 input 类型的元素的索引
        ''' </summary>
        ''' <returns>索引号（从0开始）</returns>
        Public Function GetIndexOfType() As Integer Implements ISWWebElement.GetIndexOfType
            ' Uses the same selector choice and failure value as GetIndex, but passes it to the
            ' host's by-type count.
            Try
                Dim baseSelector As String = If(String.IsNullOrEmpty(_selector), GetIdOrPath(), _selector)
                If String.IsNullOrEmpty(baseSelector) Then Return 0

                ' 调用接口获取同类型索引（索引0-based）
                Return _host.GetElementIndexOfType(baseSelector)
            Catch ex As Exception
                Return 0
            End Try
        End Function

#End Region

#Region "输入操作"
        ''' <summary>
        ''' Parses text into plain runs and {KEY} tokens, then sends them in order through DevTools
        ''' protocol input. A clear and focus come first and an optional network wait comes last.
        ''' The result is Me on success and Nothing on empty _objectId or on any exception, but Me
        ''' without doing anything when text is empty.
        ''' </summary>
        Public Function SendKeys(text As String, Optional delayMs As Integer = 5, Optional wait As Boolean = False, Optional clearBeforeInput As Boolean = True) As ISWWebElement Implements ISWWebElement.SendKeys
            Try
                If String.IsNullOrEmpty(text) Then Return Me
                ' A frame-mode element built without an object ID always stops here, even though
                ' ExecuteOnElement could reach it by selector.
                If String.IsNullOrEmpty(_objectId) Then Return Nothing

                '  根据 clearBeforeInput 参数决定是否清空
                If clearBeforeInput Then
                    ' Clearing sets value directly and fires no event, so the page only sees the
                    ' keys that follow.
                    ExecuteOnElement("this.value = ''; return true;")
                End If
                ' Key events go to whichever element has focus, so the element must be focused
                ' before any event is sent.
                EnsureFocus()

                ' 1. 解析文本中的按键标记，生成操作序列
                ' 特殊键语法：{KEY}, ^{KEY} (Ctrl), +{KEY} (Shift), %{KEY} (Alt), #{KEY} (Meta)
                ' 普通文本：直接输入
                Dim operations As New List(Of Tuple(Of Boolean, String)) ' Boolean: True=特殊键, False=普通文本

                ' Parse example: "ab{ENTER}^{A}c" gives plain "ab", key "{ENTER}", combo "^{A}"
                ' and plain "c". Each pass finds the next tag start from pos, stores the text
                ' before it, then stores the tag and moves pos past its closing brace.
                Dim pos As Integer = 0
                While pos < text.Length
                    ' 查找下一个特殊标记
                    Dim tagStart As Integer = -1
                    Dim isAltCombo As Boolean = False

                    ' A modifier prefix is checked before a bare brace at the same index, so "^{"
                    ' is taken as one combo and not as "^" plus a key.
                    For i As Integer = pos To text.Length - 1
                        ' 查找修饰键组合：^{, +{, %{, #{
                        If i < text.Length - 1 Then
                            If text(i) = "^"c AndAlso text(i + 1) = "{"c Then
                                tagStart = i
                                isAltCombo = True
                                Exit For
                            ElseIf text(i) = "+"c AndAlso text(i + 1) = "{"c Then
                                tagStart = i
                                isAltCombo = True
                                Exit For
                            ElseIf text(i) = "%"c AndAlso text(i + 1) = "{"c Then
                                tagStart = i
                                isAltCombo = True
                                Exit For
                            ElseIf text(i) = "#"c AndAlso text(i + 1) = "{"c Then
                                tagStart = i
                                isAltCombo = True
                                Exit For
                            End If
                        End If

                        ' 查找普通特殊键：{
                        If text(i) = "{"c Then
                            ' 确保不是修饰键组合的一部分
                            If i = pos OrElse Not text(i - 1) = "^"c AndAlso Not text(i - 1) = "+"c AndAlso Not text(i - 1) = "%"c AndAlso Not text(i - 1) = "#"c Then
                                ' A brace preceded by ^, +, % or # was already seen as a combo at
                                ' the earlier index. The i = pos test keeps that check from
                                ' reaching back to text that was consumed before this pass.
                                tagStart = i
                                isAltCombo = False
                                Exit For
                            End If
                        End If
                    Next

                    ' No tag remains, so the rest of the string is one plain run.
                    If tagStart = -1 Then
                        ' 没有更多标记，剩余全部是普通文本
                        If pos < text.Length Then
                            operations.Add(Tuple.Create(False, text.Substring(pos)))
                        End If
                        Exit While
                    End If

                    ' 添加标记前的普通文本
                    If tagStart > pos Then
                        ' Text between pos and the tag is queued first, so it is typed before the
                        ' key.
                        operations.Add(Tuple.Create(False, text.Substring(pos, tagStart - pos)))
                    End If

                    ' 查找结束大括号
                    Dim searchStart As Integer = If(isAltCombo, tagStart + 2, tagStart + 1)
                    ' For a combo the search starts after the two-character "^{" prefix. In both
                    ' cases the nearest closing brace ends the tag, so nested braces are not
                    ' supported.
                    Dim tagEnd As Integer = text.IndexOf("}"c, searchStart)

                    ' With no closing brace, IndexOf gives -1. Only the opening character is then
                    ' queued as plain text and parsing goes on after it: "a{b" gives "a", "{" and
                    ' "b".
                    If tagEnd > tagStart Then
                        ' 找到完整的标记
                        operations.Add(Tuple.Create(True, text.Substring(tagStart, tagEnd - tagStart + 1)))
                        pos = tagEnd + 1
                    Else
                        ' 没有找到结束大括号，视为普通文本
                        operations.Add(Tuple.Create(False, text.Substring(tagStart, 1)))
                        ' Moving just one character keeps the rest of an unclosed tag as ordinary
                        ' text for the next pass.
                        pos = tagStart + 1
                    End If
                End While

                ' 2. 按顺序执行操作（已废弃全文本发送@CDP.V.202602122，因为无法监控单字符发送-原逻辑：先发送所有普通文本,再发送所有特殊键，顺序错乱会导致输入框的事件回调以一种混乱的顺序出现）
                For Each op As Tuple(Of Boolean, String) In operations
                    ' Operations are sent strictly in parse order, so page handlers see keys and
                    ' text in the same sequence as in the input string.
                    If op.Item1 = True Then
                        ' 特殊键，检查是修饰键组合还是单独的特殊键

                        Dim combo = op.Item2

                        ' 检查是否以修饰键组合标记开头
                        If combo.StartsWith("^{") OrElse combo.StartsWith("+{") OrElse combo.StartsWith("%{") OrElse combo.StartsWith("#{") Then
                            ' 这是修饰键组合，形式为 ^{KEY}, +{KEY}, %{KEY}, #{KEY}

                            Dim modifierChar = combo.Substring(0, 1)  ' ^, +, %, #
                            ' 从索引2到倒数第二个字符（排除 {...}）
                            Dim keyName = combo.Substring(2, combo.Length - 3)  ' 去掉 ^{ 和 }

                            ' "^{A}" has length 4, so Substring(2, 1) gives "A" and finalCombo is
                            ' "^A", which SendSpecialKeyViaJS splits again into modifier and key.
                            Dim finalCombo As String = modifierChar & keyName

                            ' 发送修饰键组合
                            SendSpecialKeyViaJS(finalCombo, delayMs)
                        Else
                            ' 这是单独的特殊键 {KEY}
                            ' 提取 {ENTER} 中的 ENTER
                            Dim keyName = combo.Substring(1, combo.Length - 2)
                            ' "{ENTER}" gives "ENTER". An empty tag "{}" gives "", which makes the
                            ' key sender fail on its first character; SendKeys then catches the
                            ' error and returns Nothing.
                            SendSpecialKeyViaJS(keyName, delayMs)
                        End If
                    Else
                        ' 普通文本：使用 Input.insertText 发送全文本（除最后一个字符）
                        Dim textToSend = op.Item2

                        ' All but the last character are inserted at once with Input.insertText,
                        ' which inserts text without key events. The last character goes through a
                        ' real keyDown and keyUp, so key handlers fire at least once per run.
                        If textToSend.Length > 1 Then
                            ' 多字符：除最后一个字符外，全部用 Input.insertText 瞬时发送
                            Dim allButLast = textToSend.Substring(0, textToSend.Length - 1)
                            ' Each command waits up to 2000 ms. Timeouts are handled inside the
                            ' host, and this method does not check the reply.
                            _host.SendCommandSync("Input.insertText",
                                               New JObject() From {
                                                    {"text", allButLast}
                                                },
                                               2000)

                            ' 最后一个字符单独发送，管理 onchange 和 onblur 等事件的触发
                            Dim lastChar = textToSend.Substring(textToSend.Length - 1)
                            ' For "hello", "hell" is inserted at once and "o" is typed as a key.
                            SendCharViaCDP(lastChar, delayMs)
                            If delayMs > 0 Then Thread.Sleep(delayMs)

                        ElseIf textToSend.Length = 1 Then
                            ' 单字符：按键方式发送（确保 onchange 和 onblur 事件触发）
                            SendCharViaCDP(textToSend, delayMs)
                            If delayMs > 0 Then Thread.Sleep(delayMs)
                        End If
                    End If
                Next

                ' 3. 等待网络空闲
                If wait Then
                    ' The network wait runs only after the last key, so requests started by any
                    ' keystroke are covered by one wait.
                    _host.WaitForNetworkIdle(30.0F, 300, 200)
                End If

                ' Returning Me allows SendKeys calls to be chained; Nothing means typing stopped
                ' part way or never started.
                Return Me

            Catch ex As Exception
                ' Text that was already typed stays in the field when a later step throws.
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Clears the field with one script that fires synthetic focus, Delete key, input, change
        ''' and blur events, so validation tied to those events runs without real input.
        ''' </summary>
        Public Function SendKeysClear(Optional wait As Boolean = False) As ISWWebElement Implements ISWWebElement.SendKeysClear

            ' 清空输入框 + 触发 focus + blur 事件（用于验证失焦触发的 onblur 事件）
            '  - 模拟失焦确保 onblur 事件触发
            Dim js As New StringBuilder()
            ' hadValue is taken before clearing so that change fires only when the value actually
            ' changed; for example an already empty field gets no change event.
            js.AppendLine("return (function() { var el = this; if (!el) return false; var hadValue = el.value && el.value.length > 0; el.value = '';")
            js.AppendLine("el.dispatchEvent(new Event('focus', {bubbles: true}));")
            ' 发送 Delete 键事件（代替 Backspace）
            js.AppendLine("var keyEventInit = { bubbles: true, cancelable: true, key: 'Delete', code: 'Delete', keyCode: 46, which: 46, charCode: 0 };")
            ' These are synthetic KeyboardEvents, so they reach listeners but make no edit of
            ' their own; the earlier value assignment does the clearing.
            js.AppendLine("el.dispatchEvent(new KeyboardEvent('keydown', keyEventInit));")
            js.AppendLine("el.dispatchEvent(new KeyboardEvent('keypress', keyEventInit));")
            js.AppendLine("el.dispatchEvent(new KeyboardEvent('keyup', keyEventInit));")
            js.AppendLine("el.dispatchEvent(new Event('input', {bubbles: true}));")
            ' change comes after input and before blur, in the order a user edit followed by
            ' leaving the field would produce.
            js.AppendLine("if (hadValue) { el.dispatchEvent(new Event('change', {bubbles: true})); }")
            js.AppendLine("el.dispatchEvent(new Event('blur', {bubbles: true})); return true; }).call(this);")

            ' The result is not checked, so the method returns Me even when the script failed or
            ' the node was gone.
            ExecuteOnElement(js.ToString())

            ' 等待网络空闲
            If wait Then
                _host.WaitForNetworkIdle(30.0F, 300, 200)
            End If

            Return Me

        End Function

        ''' <summary>
        ''' 发送单个文本字符
        ''' </summary>
        ''' <remarks>
        ''' 使用 GetCodeForChar 获取字符对应的 code
        ''' </remarks>
        Private Sub SendCharViaCDP(charStr As String, delayMs As Integer)
            ' 以字符编码作为键码
            Dim charCode As Integer = AscW(charStr(0))
            If Not Char.IsLetterOrDigit(charStr(0)) AndAlso Not Char.IsWhiteSpace(charStr(0)) Then charCode = 0
            ' The UTF-16 code unit of a letter, digit or whitespace first character doubles as the
            ' virtual key code; other characters send 0 so they are not read as navigation keys.
            ' Only charStr(0) feeds the codes, while key and text carry the whole string.
            Dim code As String = _host.GetCodeForChar(charStr(0))

            ' 发送keyDown
            Dim keyDown As New JObject() From {
                {"type", "keyDown"},
                {"key", charStr},
                {"code", code},
                {"windowsVirtualKeyCode", charCode},
                {"nativeVirtualKeyCode", charCode},
                {"text", charStr},
                {"unmodifiedText", charStr},
                {"autoRepeat", False},
                {"isKeypad", False},
                {"location", 0}
            }
            ' The keyDown carries text, so this one event both reports the key and inserts the
            ' character; the keyUp below carries no text.
            _host.SendCommandSync("Input.dispatchKeyEvent", keyDown, 2000)

            ' The caller's delay sits between down and up to mimic a keypress that lasts a moment;
            ' zero or less sends both events back to back.
            If delayMs > 0 Then
                Thread.Sleep(delayMs)
            End If

            ' 发送keyUp
            Dim keyUp As New JObject() From {
                {"type", "keyUp"},
                {"key", charStr},
                {"code", code},
                {"windowsVirtualKeyCode", charCode},
                {"nativeVirtualKeyCode", charCode},
                {"location", 0}
            }
            ' keyUp repeats the same key, code and key codes so that handlers matching down and up
            ' events see one keystroke.
            _host.SendCommandSync("Input.dispatchKeyEvent", keyUp, 2000)

        End Sub

        ''' <summary>
        ''' 通过后台 CDP 发送特殊键（有焦点）
        ''' Input.dispatchKeyEvent keyDown/keyUp（{ESCAPE} {ENTER} {TAB} {BACK} 等）
        ''' </summary>
        ''' <param name="token">特殊键名称，如 ENTER, TAB, ESCAPE 等</param>
        ''' <param name="delayMs">延迟毫秒数</param>
        ''' <remarks>
        ''' 支持修饰键组合，如 ^{A}, +{HOME}, %{F4}, #{Z}
        ''' #{} = Meta 键
        ''' </remarks>
        Private Sub SendSpecialKeyViaJS(token As String, delayMs As Integer)
            ' token 可能是 "LEFT" 或 "^LEFT" 之类的形式（已提取 {...} 内容）

            ' 手动解析修饰键：token 可能以 ^（Ctrl）、+（Shift）、%（Alt）、#（Meta）开头
            Dim keyName As String = token
            ' Modifier bits follow the DevTools protocol Input.dispatchKeyEvent mask: Alt is 1,
            ' Ctrl is 2, Meta is 4 and Shift is 8.
            Dim modifiers As Integer = 0

            ' 以 ^ 开头：Ctrl 键（修饰符代码 2）
            If token.StartsWith("^") Then
                ' Each check reads the original token and not keyName, so only its first character
                ' can set a modifier. "^A" gives 2 and "A"; in "^+A" only Ctrl is set and keyName
                ' is "+A".
                modifiers = modifiers Or 2
                keyName = token.Substring(1)
            End If

            ' 以 + 开头：Shift 键（修饰符代码 8）
            If token.StartsWith("+") Then
                modifiers = modifiers Or 8
                keyName = token.Substring(1)
            End If

            ' 以 % 开头：Alt 键（修饰符代码 1）
            If token.StartsWith("%") Then
                modifiers = modifiers Or 1
                keyName = token.Substring(1)
            End If

            ' 以 # 开头：Meta 键（修饰符代码 4）
            If token.StartsWith("#") Then
                modifiers = modifiers Or 4
                keyName = token.Substring(1)
            End If

            ' 转换为大写便于查表
            Dim specialKeys As String = keyName.ToUpper()

            ' 获取虚拟键码
            Dim virtualKeyCode = _host.GetKeyCode(specialKeys)
            ' Only single letters and digits carry text. "^A" sends text "A" with the Ctrl bit,
            ' while "ENTER" or "F4" send no text and act purely as keys.
            Dim charText As String = If(keyName.Length = 1 AndAlso Char.IsLetterOrDigit(keyName(0)), keyName, "")

            ' 先设置焦点，确保特殊键直接发送到当前元素
            ExecuteOnElement("this.focus(); this.scrollIntoViewIfNeeded(); return true;")
            ' Focus is set again before each special key, because an earlier key such as TAB may
            ' have moved focus away from this element.
            Thread.Sleep(10)

            ' 发送 keyDown 事件
            Dim keyDown As New JObject() From {
                {"type", "keyDown"},
                {"modifiers", modifiers},
                {"windowsVirtualKeyCode", virtualKeyCode},
                {"nativeVirtualKeyCode", virtualKeyCode},
                {"key", keyName},
                {"code", _host.GetCodeForChar(keyName(0))},
                {"text", charText},
                {"autoRepeat", False},
                {"location", 0}
            }
            ' The DOM code comes from the first character of keyName alone, while the virtual key
            ' code comes from the full uppercase name.
            _host.SendCommandSync("Input.dispatchKeyEvent", keyDown, 2000)

            ' Unlike SendCharViaCDP, this sleep has no guard, so the delay passes straight to
            ' Thread.Sleep and zero returns at once.
            Thread.Sleep(delayMs)

            ' 发送 keyUp 事件
            Dim keyUp As New JObject() From {
                {"type", "keyUp"},
                {"modifiers", modifiers},
                {"windowsVirtualKeyCode", virtualKeyCode},
                {"nativeVirtualKeyCode", virtualKeyCode},
                {"key", keyName},
                {"code", _host.GetCodeForChar(keyName(0))},
                {"location", 0}
            }
            ' keyUp keeps the modifier mask, so the page sees the modifier held for the whole
            ' keystroke.
            _host.SendCommandSync("Input.dispatchKeyEvent", keyUp, 2000)
        End Sub

#End Region

#Region "查找相关"
        ''' <summary>
        ''' 在当前元素上下文中执行脚本表达式，返回结果中的第一个元素
        ''' </summary>
        ''' <param name="script">脚本表达式（this 指向当前元素，如 "$(this).find('div')"）</param>
        ''' <param name="wait">调用后是否等待网络空闲</param>
        ''' <returns>ISWWebElement，执行失败返回 Nothing</returns>
        Public Function Exec(script As String, Optional wait As Boolean = False) As ISWWebElement Implements ISWWebElement.Exec
            ' Runs script with this bound to the element, through a host call that returns an
            ' object ID instead of a value, and wraps the first node found in a new SWWebElement.
            ' It returns Nothing for empty input, an empty ID, or any exception.
            Try
                If String.IsNullOrEmpty(script) OrElse String.IsNullOrEmpty(_objectId) Then
                    Return Nothing
                End If

                ' 检查是否使用 jQuery 语法（包含 $）
                Dim hasDollar = script.Contains("$")

                Dim callJs As String
                ' Any "$" in the script selects the jQuery form, including a "$" inside a string
                ' literal. That form returns null when no $ is defined on the page.
                If hasDollar Then
                    ' jQuery 选择器：调用者脚本已包含 $()，直接执行
                    callJs = $"try{{ if(typeof $==='undefined') return null; var result={script}; if(result&&result.jquery&&result.length>0) return result[0]; if(result&&!result.nodeType&&result.length>0) return result[0]; return result; }}catch(e){{ return null; }}"
                Else
                    ' 普通 JS 表达式：直接执行
                    callJs = $"try{{ var result={script}; if(result&&!result.nodeType&&result.length>0) return result[0]; return result; }}catch(e){{ return null; }}"
                End If

                ' A jQuery or other array-like result is reduced to its first item, so
                ' ".find('td')" yields the first cell. A null result gives no ID, so the method
                ' returns Nothing.
                Dim objectId As String = _host.ExecuteScriptOnElementAndGetId(_objectId, callJs)
                If String.IsNullOrEmpty(objectId) Then
                    Return Nothing
                End If

                If wait Then
                    _host.WaitForNetworkIdle(30.0F, 300, 200)
                End If

                ' 返回新的 Element，保留 script 作为选择器
                Return New SWWebElement(_host, objectId, script)

            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 对当前元素执行脚本并返回多个元素
        ''' </summary>
        ''' <param name="script">脚本内容</param>
        ''' <param name="wait">调用后是否等待网络空闲</param>
        ''' <returns>ISWWebElementCollection</returns>
        Public Function ExecAll(script As String, Optional wait As Boolean = False) As ISWWebElementCollection Implements ISWWebElement.ExecAll
            ' Collects every node the script returns in a page-side array, reads its length, and
            ' fetches each item by index through Runtime.callFunctionOn. Each item becomes a child
            ' element, and the page array is released afterwards.
            Try
                If String.IsNullOrEmpty(script) OrElse String.IsNullOrEmpty(_objectId) Then
                    ' New ISWWebElement(-1) {} creates a zero-length array, so callers always get
                    ' a collection and never Nothing.
                    Return New SWWebElementCollection(New ISWWebElement(-1) {})
                End If

                ' 检查是否使用 jQuery 语法（包含 $）
                Dim hasDollar = script.Contains("$")

                Dim callJs As String
                ' A jQuery object is copied with each(). Other array-likes are copied by index,
                ' and a single non-array value is wrapped as [result]. Falsy or throwing results
                ' give [].
                If hasDollar Then
                    ' jQuery 选择器：返回数组
                    callJs = $"try{{ if(typeof $==='undefined') return []; var result={script}; var arr=[]; if(result&&result.jquery){{ result.each(function(idx,el){{ arr.push(el); }}); return arr; }} if(result&&typeof result.length==='number'){{ for(var i=0;i<result.length;i++) arr.push(result[i]); return arr; }} if(Array.isArray(result)) return result; if(result) return [result]; return []; }}catch(e){{ return []; }}"
                Else
                    ' 普通 JS 表达式：返回数组
                    callJs = $"try{{ var result={script}; var arr=[]; if(result&&typeof result.length==='number'){{ for(var i=0;i<result.length;i++) arr.push(result[i]); return arr; }} if(Array.isArray(result)) return result; if(result) return [result]; return []; }}catch(e){{ return []; }}"
                End If

                ' The array stays in the page as a remote object, so it must be released below on
                ' every path that got an ID.
                Dim arrayObjectId As String = _host.ExecuteScriptOnElementAndGetId(_objectId, callJs)

                If String.IsNullOrEmpty(arrayObjectId) Then
                    Return New SWWebElementCollection(New ISWWebElement(-1) {})
                End If

                ' 获取数组长度，然后逐个索引访问
                Dim getLengthJs As New JObject() From {
                    {"objectId", arrayObjectId},
                    {"functionDeclaration", "function() { return this.length; }"},
                    {"returnByValue", True}
                }
                ' The length call and each item call below are passed through
                ' EnsureExecutionContextId before they are sent.
                _host.EnsureExecutionContextId(getLengthJs)

                Dim lengthResult As JObject = _host.SendCommandSync("Runtime.callFunctionOn", getLengthJs, 3000)

                Dim length As Integer = 0
                If lengthResult IsNot Nothing Then
                    Dim lengthValue = lengthResult.SelectToken("result.result.value")
                    If lengthValue IsNot Nothing Then
                        ' With returnByValue the length arrives as a plain number. A missing or
                        ' unparsable value leaves length at 0, which takes the empty branch.
                        Integer.TryParse(lengthValue.ToString(), length)
                    End If
                End If

                ' 如果数组为空，释放对象并返回空集合
                If length = 0 Then
                    ' The array is released before returning, so the empty case leaves no remote
                    ' object behind.
                    _host.SendCommandSync("Runtime.releaseObject", New JObject() From {{"objectId", arrayObjectId}}, 1000)
                    Return New SWWebElementCollection(New ISWWebElement(-1) {})
                End If

                ' 逐个获取数组中的每个 DOM 元素
                Dim elements As New List(Of ISWWebElement)
                ' At most 1000 items are wrapped; with 1500 matches only indexes 0 to 999 are
                ' returned.
                Dim maxItems As Integer = Math.Min(length, 1000)  ' 限制最多1000个元素

                For i As Integer = 0 To maxItems - 1
                    Try
                        Dim getItemJs As New JObject()
                        getItemJs.Add("objectId", arrayObjectId)
                        getItemJs.Add("functionDeclaration", $"function() {{ return this[{i}]; }}")
                        ' returnByValue False makes the reply carry a remote object with its own
                        ' objectId, which is what an element wrapper needs.
                        getItemJs.Add("returnByValue", False)
                        _host.EnsureExecutionContextId(getItemJs)

                        Dim itemResult As JObject = _host.SendCommandSync("Runtime.callFunctionOn", getItemJs, 3000)

                        If itemResult IsNot Nothing Then
                            ' Non-node items such as strings have no object ID and are skipped, so
                            ' the collection can be shorter than length.
                            Dim elemObjectId As String = _host.ExtractObjectIdFromResult(itemResult)
                            If Not String.IsNullOrEmpty(elemObjectId) Then
                                ' Each child stores the script with its index, for example
                                ' "$(this).children()[1]", as its selector text.
                                elements.Add(New SWWebElement(_host, elemObjectId, $"{script}[{i}]"))
                            End If
                        End If
                    Catch
                        ' 继续处理其他元素
                    End Try
                Next

                ' 释放数组对象
                _host.SendCommandSync("Runtime.releaseObject", New JObject() From {{"objectId", arrayObjectId}}, 1000)

                ' The network wait comes after the remote array is released and before the
                ' collection is built.
                If wait Then _host.WaitForNetworkIdle(30.0F, 300, 200)
                Return New SWWebElementCollection(elements.ToArray())

            Catch ex As Exception
                Return New SWWebElementCollection(New ISWWebElement(-1) {})
            End Try
        End Function

        ''' <summary>
        ''' 对当前元素执行脚本并返回字符串值
        ''' </summary>
        ''' <param name="script">脚本内容</param>
        ''' <returns>字符串结果</returns>
        Public Function ExecValue(script As String) As String Implements ISWWebElement.ExecValue
            ' Runs script on the element and returns its value as text through
            ' Runtime.callFunctionOn with returnByValue. There is no refresh retry and no frame
            ' mode, and it returns "" on empty input, a failed call, a reported exception, or a
            ' missing value.
            Try
                If String.IsNullOrEmpty(script) OrElse String.IsNullOrEmpty(_objectId) Then
                    Return ""
                End If

                ' 检查是否使用 jQuery 语法（包含 $）
                Dim hasDollar = script.Contains("$")

                ' 直接返回字符串值，不创建元素
                Dim callJs As String
                ' For a jQuery result, val() is tried first, then text() and then html(). An empty
                ' match gives "", objects become JSON, and errors inside the script come back as
                ' text starting with "Error: ".
                If hasDollar Then
                    ' jQuery 语法（脚本已含 $()，直接执行）
                    callJs = $"try{{ if(typeof $==='undefined') return 'Error: jQuery not loaded'; var result={script}; if(result&&result.jquery){{ if(result.length===0) return ''; var val=result.val(); if(val!==undefined&&val!==null) return String(val); return result.text()||result.html()||''; }} if(result===null||result===undefined) return ''; if(typeof result==='object') return JSON.stringify(result); return String(result); }}catch(e){{ return 'Error: '+e.message; }}"
                Else
                    ' 纯 JavaScript 语法
                    callJs = $"try{{ var result={script}; if(result===null||result===undefined) return ''; if(typeof result==='object') return JSON.stringify(result); return String(result); }}catch(e){{ return 'Error: '+e.message; }}"
                End If

                ' 包装为 function() { callJs } 并绑定到元素的 objectId
                Dim wrappedCall = "function() { " & callJs & " }"

                ' 绑定到当前元素的 objectId
                Dim callParams As New JObject() From {
                    {"objectId", _objectId},
                    {"functionDeclaration", wrappedCall},
                    {"returnByValue", True},
                    {"silent", False}
                }

                ' silent False lets the protocol report exceptions in exceptionDetails instead of
                ' suppressing them.
                Dim callResult As JObject = _host.SendCommandSync("Runtime.callFunctionOn", callParams, 3000)

                If callResult Is Nothing Then
                    Return ""
                End If

                ' 检查异常
                Dim exceptionResult = callResult.SelectToken("result.exceptionDetails")

                ' Errors thrown inside the inner try never reach this check, because they are
                ' returned as "Error: ..." text; this branch covers a failure of the wrapped
                ' function itself.
                If exceptionResult IsNot Nothing Then
                    Dim exceptionDesc As JToken = exceptionResult.SelectToken("exception.description")
                    If exceptionDesc IsNot Nothing Then
                        Return ""
                    End If
                End If

                ' The value sits under result.result because the host reply wraps the protocol
                ' response in one more result object.
                Dim valueToken As JToken = callResult.SelectToken("result.result.value")

                If valueToken Is Nothing Then
                    Return ""
                End If

                ' The value is always text from the script, so ToString just copies it out of the
                ' token.
                Return valueToken.ToString()

            Catch ex As Exception
                Return ""
            End Try
        End Function


        ''' <summary>
        ''' 获取父元素（相当于 $(this).parent()）
        ''' </summary>
        ''' <param name="expr">可选的过滤表达式</param>
        ''' <returns>ISWWebElementCollection</returns>
        Public Function Parent(Optional expr As String = Nothing) As ISWWebElementCollection Implements ISWWebElement.Parent
            ' With no filter the plain $(this).parent() runs; a filter is escaped and quoted so it
            ' reaches jQuery as one selector string.
            Dim safe = EscapeJsString(expr)
            If String.IsNullOrEmpty(safe) Then
                Return ExecAll("$(this).parent()", False)
            Else
                Return ExecAll($"$(this).parent('{safe}')", False)
            End If
        End Function

        ''' <summary>
        ''' 获取所有祖先元素（相当于 $(this).parents()）
        ''' </summary>
        ''' <param name="expr">可选的过滤表达式</param>
        ''' <returns>ISWWebElementCollection</returns>
        Public Function Parents(Optional expr As String = Nothing) As ISWWebElementCollection Implements ISWWebElement.Parents
            Dim safe = EscapeJsString(expr)
            If String.IsNullOrEmpty(safe) Then
                Return ExecAll("$(this).parents()", False)
            Else
                Return ExecAll($"$(this).parents('{safe}')", False)
            End If
        End Function

        ''' <summary>
        ''' 获取所有子元素（相当于 $(this).children()）
        ''' </summary>
        ''' <param name="expr">可选的过滤表达式</param>
        ''' <returns>ISWWebElementCollection</returns>
        Public Function Children(Optional expr As String = Nothing) As ISWWebElementCollection Implements ISWWebElement.Children
            Dim safe = EscapeJsString(expr)
            If String.IsNullOrEmpty(safe) Then
                Return ExecAll("$(this).children()", False)
            Else
                Return ExecAll($"$(this).children('{safe}')", False)
            End If
        End Function

        ''' <summary>
        ''' 获取前一个兄弟元素（相当于 $(this).prev()）
        ''' </summary>
        ''' <param name="expr">可选的过滤表达式</param>
        ''' <returns>ISWWebElement</returns>
        Public Function [Prev](Optional expr As String = Nothing) As ISWWebElement Implements ISWWebElement.Prev
            ' jQuery's prev(filter) only tests the immediately preceding sibling, so with a filter
            ' prevAll(filter).first() is used to find the nearest preceding sibling that matches.
            ' The trailing [0] turns the jQuery object into a DOM node.
            Dim safe = EscapeJsString(expr)
            If String.IsNullOrEmpty(safe) Then
                Return Exec("$(this).prev()[0]", False)
            Else
                Return Exec($"$(this).prevAll('{safe}').first()[0]", False)
            End If
        End Function

        ''' <summary>
        ''' 获取所有前面的兄弟元素（相当于 $(this).prevAll()）
        ''' </summary>
        ''' <param name="expr">可选的过滤表达式</param>
        ''' <returns>ISWWebElementCollection</returns>
        Public Function PrevAll(Optional expr As String = Nothing) As ISWWebElementCollection Implements ISWWebElement.PrevAll
            Dim safe = EscapeJsString(expr)
            If String.IsNullOrEmpty(safe) Then
                Return ExecAll("$(this).prevAll()", False)
            Else
                Return ExecAll($"$(this).prevAll('{safe}')", False)
            End If
        End Function

        ''' <summary>
        ''' 获取下一个兄弟元素（相当于 $(this).next()）
        ''' </summary>
        ''' <param name="expr">可选的过滤表达式</param>
        ''' <returns>ISWWebElement</returns>
        Public Function [Next](Optional expr As String = Nothing) As ISWWebElement Implements ISWWebElement.Next
            ' Mirrors Prev: nextAll(filter).first() finds the nearest following match, where
            ' next(filter) would only test the adjacent sibling.
            Dim safe = EscapeJsString(expr)
            If String.IsNullOrEmpty(safe) Then
                Return Exec("$(this).next()[0]", False)
            Else
                Return Exec($"$(this).nextAll('{safe}').first()[0]", False)
            End If
        End Function

        ''' <summary>
        ''' 获取所有后面的兄弟元素（相当于 $(this).nextAll()）
        ''' </summary>
        ''' <param name="expr">可选的过滤表达式</param>
        ''' <returns>ISWWebElementCollection</returns>
        Public Function NextAll(Optional expr As String = Nothing) As ISWWebElementCollection Implements ISWWebElement.NextAll
            Dim safe = EscapeJsString(expr)
            If String.IsNullOrEmpty(safe) Then
                Return ExecAll("$(this).nextAll()", False)
            Else
                Return ExecAll($"$(this).nextAll('{safe}')", False)
            End If
        End Function

        ''' <summary>
        ''' 获取所有兄弟元素（相当于 $(this).siblings()）
        ''' </summary>
        ''' <param name="expr">可选的过滤表达式</param>
        ''' <returns>ISWWebElementCollection</returns>
        Public Function Siblings(Optional expr As String = Nothing) As ISWWebElementCollection Implements ISWWebElement.Siblings
            Dim safe = EscapeJsString(expr)
            If String.IsNullOrEmpty(safe) Then
                Return ExecAll("$(this).siblings()", False)
            Else
                Return ExecAll($"$(this).siblings('{safe}')", False)
            End If
        End Function

        ''' <summary>
        ''' 在当前元素内查找子元素（相当于 $(this).find(expr)）
        ''' </summary>
        ''' <param name="expr">查找表达式（支持 jQuery 选择器）</param>
        ''' <returns>ISWWebElementCollection</returns>
        Public Function Find(expr As String) As ISWWebElementCollection Implements ISWWebElement.Find
            ' Unlike the other traversal helpers, an empty expr returns an empty collection
            ' instead of running find with no argument.
            Dim safe = EscapeJsString(expr)
            If String.IsNullOrEmpty(safe) Then
                Return New SWWebElementCollection(New ISWWebElement(-1) {})
            Else
                Return ExecAll($"$(this).find('{safe}')", False)
            End If
        End Function

        ''' <summary>
        ''' 在当前元素内查找基于 $ 转换的子元素（映射 ...find($("table")) 逻辑）
        ''' </summary>
        ''' <param name="baseSelector">基础选择器片段（不携带 $(this) 前缀），将调用 GetDefaultSelector 转换后再通过 jQuery find 查找</param>
        ''' <param name="index">索引，传递给 GetDefaultSelector</param>
        ''' <returns>ISWWebElement 的第一个匹配元素；失败时返回 Nothing</returns>
        Public Function FindElement(baseSelector As String, Optional index As Integer = -1, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional mode As Integer = 0, Optional multi As String = "and或or") As ISWWebElement Implements ISWWebElement.FindElement
            ' baseSelector and the other arguments are handed to the host's selector builder as
            ' given, and the result is used inside a jQuery find.
            Dim jqSelector As String = _host.GetDefaultSelector(baseSelector, "", index, R, C, base2, mode, multi)

            ' In Visual Basic, = between strings treats Nothing as "", so a Nothing selector from
            ' the host also returns Nothing here.
            If jqSelector = "" Then
                Return Nothing
            End If

            ' first()[0] limits the result to one DOM node, so Exec wraps the first match found
            ' under this element.
            Return Exec($"$(this).find('{EscapeJsString(jqSelector)}').first()[0]", False)
        End Function

        ''' <summary>
        ''' 在当前元素内查找所有匹配的基于 $ 转换的子元素（映射 ...find($("table")).each(...) 逻辑）
        ''' </summary>
        ''' <param name="baseSelector">基础选择器片段（不携带 $(this) 前缀），将调用 GetDefaultSelector 转换后再通过 jQuery find 查找</param>
        ''' <param name="index">索引，传递给 GetDefaultSelector</param>
        ''' <returns>ISWWebElementCollection，包含所有匹配的元素；失败时返回空集合</returns>
        Public Function FindElements(baseSelector As String, Optional index As Integer = -1, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional mode As Integer = 0, Optional multi As String = "and或or") As ISWWebElementCollection Implements ISWWebElement.FindElements
            ' Same selector building as FindElement, but every match is returned through ExecAll
            ' and the 1000-item limit applies.
            Dim jqSelector As String = _host.GetDefaultSelector(baseSelector, "", index, R, C, base2, mode, multi)

            If jqSelector = "" Then
                Return New SWWebElementCollection(New ISWWebElement(-1) {})
            End If

            Return ExecAll($"$(this).find('{EscapeJsString(jqSelector)}')", False)
        End Function

        ''' <summary>
        ''' 获取元素的 ID 或生成一个基于标签名的选择器（当元素无 ID 时）
        ''' </summary>
        ''' <returns>元素 ID 或 标签名选择器</returns>
        Public Function GetIdOrPath() As String Implements ISWWebElement.GetIdOrPath
            ' Returns "#id" when the element has a usable id. Otherwise it builds a
            ' child-combinator path of at most 8 levels upward, and falls back to the lowercase
            ' tag name when the script fails.
            Try
                ' 尝试先获取元素 ID（最直接的标识方法）
                Dim elementId As String = GetAttribute("id")
                ' An id starting with a digit is skipped because "#1abc" is not a valid CSS
                ' selector without escaping, so such elements get a path instead.
                If Not String.IsNullOrEmpty(elementId) AndAlso Not Char.IsDigit(elementId(0)) Then
                    Return "#" & elementId
                End If

                ' 没有ID，则使用相对于父元素的 CSS 选择器
                Dim idJs As String = "
                                var el = this; if(!el||el.nodeType!==1) return ''; var path=[];
                                var curr=el, maxLevels=8;
                                while(curr&&curr.nodeType===1&&maxLevels-->0){
                                var tag=curr.tagName.toLowerCase(); var selector=tag;
                                if(curr.id&&curr.id.length>0&&!/^\d/.test(curr.id)){ path.unshift('#'+curr.id); break; }
                                if(curr.className&&typeof curr.className==='string'){
                                var classes=curr.className.split(/\s+/).filter(function(c){
                                return c&&c.length>0&&!/^\d+$/.test(c)&&!/^(active|selected|hover|focus|disabled|checked)$/i.test(c);
                                });
                                if(classes.length>0) selector+='.'+classes[0];
                                }
                                var parent=curr.parentElement; if(parent){
                                var allChildren=parent.children, myIndex=-1;
                                for(var i=0;i<allChildren.length;i++) if(allChildren[i]===curr){ myIndex=i+1; break; }
                                if(myIndex>0) selector+=':nth-child('+myIndex+')';
                                }
                                path.unshift(selector); curr=curr.parentElement;
                                }
                                return path.join(' > ');"

                ' 在元素上下文执行 JS
                Dim idResult = _host.ExecuteScriptOnElement(_objectId, idJs)

                ' 如果执行失败，尝试重新获取 objectId
                If String.IsNullOrEmpty(idResult) Then
                    ' The path script bypasses ExecuteOnElement, so it repeats that method's
                    ' single refresh and retry by hand.
                    If RefreshElement() Then
                        idResult = _host.ExecuteScriptOnElement(_objectId, idJs)
                    End If
                End If

                ' 如果仍失败，返回标签名小写形式作为兜底
                If String.IsNullOrEmpty(idResult) Then
                    ' The tag name alone is only a broad fallback and can match many elements.
                    Return TagName().ToLower()
                End If

                Return idResult

            Catch ex As Exception
                ' 异常时返回标签名作为兜底
                Return TagName().ToLower()
            End Try
        End Function

#End Region

#Region "等待相关方法"

        ''' <summary>
        ''' Each poll refreshes by selector and then checks IsDisplayed. A failed refresh ends the
        ''' wait at once with False, so an element without a selector, or one whose node is gone,
        ''' cannot be waited on. With the defaults, checks run about every 200 ms for up to 10 s.
        ''' </summary>
        Public Function WaitForVisible(Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200) As Boolean Implements ISWWebElement.WaitForVisible
            Dim sw As Stopwatch = Stopwatch.StartNew()
            While sw.ElapsedMilliseconds < timeoutSeconds * 1000.0F
                ' RefreshElement runs two selector queries on every poll, so each round costs
                ' several host calls on top of the sleep.
                If RefreshElement() Then
                    If IsDisplayed() Then Return True
                Else
                    Return False
                End If
                Thread.Sleep(pollIntervalMs)
            End While
            Return False
        End Function

        ''' <summary>
        ''' Returns True as soon as the element is not displayed. Unlike WaitForVisible, a failed
        ''' refresh does not end the wait, because a missing node also counts as hidden.
        ''' </summary>
        Public Function WaitForHidden(Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200) As Boolean Implements ISWWebElement.WaitForHidden
            Dim sw As Stopwatch = Stopwatch.StartNew()
            While sw.ElapsedMilliseconds < timeoutSeconds * 1000.0F
                If RefreshElement() Then
                    If Not IsDisplayed() Then Return True
                Else
                    ' A failed refresh checks the cached node; a node that is gone reads as
                    ' hidden.
                    If Not IsDisplayed() Then Return True
                End If
                Thread.Sleep(pollIntervalMs)
            End While
            Return False
        End Function

        ''' <summary>
        ''' Same loop as WaitForVisible, so a failed refresh returns False at once instead of
        ''' waiting out the timeout.
        ''' </summary>
        Public Function WaitForEnabled(Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200) As Boolean Implements ISWWebElement.WaitForEnabled
            Dim sw As Stopwatch = Stopwatch.StartNew()
            While sw.ElapsedMilliseconds < timeoutSeconds * 1000.0F
                If RefreshElement() Then
                    If IsEnabled() Then Return True
                Else
                    Return False
                End If
                Thread.Sleep(pollIntervalMs)
            End While
            Return False
        End Function

        ''' <summary>
        ''' A failed refresh skips the comparison and keeps polling until the timeout. Without
        ''' caseSensitive both sides are compared after ToLower, so "OK" matches "ok".
        ''' </summary>
        Public Function WaitForTextEquals(expectedText As String, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False, Optional pureText As Boolean = False) As Boolean Implements ISWWebElement.WaitForTextEquals
            Dim sw As Stopwatch = Stopwatch.StartNew()
            While sw.ElapsedMilliseconds < timeoutSeconds * 1000.0F
                If RefreshElement() Then
                    Dim currentText As String = Me.Text(pureText)
                    ' The text follows the Text getter rules, so for a checkbox expectedText
                    ' should be "true" or "false".
                    Dim matches = If(caseSensitive, currentText = expectedText, currentText.ToLower() = expectedText.ToLower())
                    If matches Then Return True
                End If
                Thread.Sleep(pollIntervalMs)
            End While
            Return False
        End Function

        ''' <summary>
        ''' The same loop as WaitForTextEquals, reading GetValue, so it suits inputs, textareas and
        ''' selects.
        ''' </summary>
        Public Function WaitForValueEquals(expectedValue As String, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False) As Boolean Implements ISWWebElement.WaitForValueEquals
            Dim sw As Stopwatch = Stopwatch.StartNew()
            While sw.ElapsedMilliseconds < timeoutSeconds * 1000.0F
                If RefreshElement() Then
                    Dim currentValue As String = GetValue()
                    Dim matches = If(caseSensitive, currentValue = expectedValue, currentValue.ToLower() = expectedValue.ToLower())
                    If matches Then Return True
                End If
                Thread.Sleep(pollIntervalMs)
            End While
            Return False
        End Function

        ''' <summary>
        ''' A missing attribute reads as "", so waiting for "" also succeeds when the attribute is
        ''' absent.
        ''' </summary>
        Public Function WaitForAttributeEquals(attributeName As String, expectedValue As String, Optional timeoutSeconds As Single = 10, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False) As Boolean Implements ISWWebElement.WaitForAttributeEquals
            Dim sw As Stopwatch = Stopwatch.StartNew()
            While sw.ElapsedMilliseconds < timeoutSeconds * 1000.0F
                If RefreshElement() Then
                    Dim currentValue As String = GetAttribute(attributeName)
                    Dim matches = If(caseSensitive, currentValue = expectedValue, currentValue.ToLower() = expectedValue.ToLower())
                    If matches Then Return True
                End If
                Thread.Sleep(pollIntervalMs)
            End While
            Return False
        End Function
#End Region

#Region "表格数据提取"
        ''' <summary>
        ''' 将表格结构转换为JSON数组格式
        ''' </summary>
        Function asTableToJSON(Optional fieldList As String = "", Optional mode As Object = "visible") As String Implements ISWWebElement.asTableToJSON

            ' 获取当前元素的 id，如果有则委托给 SerializeTable
            Dim tableId As String = ExecuteOnElement("return this.id || '';").ToString()
            ' Without an id the table is read directly from the DOM, and fieldList and mode are
            ' then not used.
            If String.IsNullOrEmpty(tableId) Then
                Return ParseTableViaDOMJSON()
            Else
                ' With an id, the table is located again through "#" plus that id and serialized
                ' by the host, which receives fieldList and mode.
                Return _host.SerializeTable("#" & tableId, "", "body", fieldList, False, mode, 1, 0.0F, "", "", "", "")
            End If
        End Function

        ''' <summary>
        ''' 将表格结构转换为2D数组
        ''' </summary>
        Function asTableTo2DArray(Optional fieldList As String = "", Optional mode As Object = "visible") As Object Implements ISWWebElement.asTableTo2DArray
            ' 先获取JSON格式
            Dim jsonResult As String = asTableToJSON(fieldList, mode)

            ' 再转换为2D数组
            Dim arrayResult As Object = _host.JsonTo2DArray(jsonResult)

            ' The host conversion receives whichever JSON shape asTableToJSON produced, so tables
            ' with and without an id are both handled by JsonTo2DArray.
            Return arrayResult
        End Function
#End Region

#Region "序列化表单"

        ''' <summary>
        ''' 将表单序列化为 JSON 对象
        ''' </summary>
        ''' <param name="fieldList">字段提取表达式</param>
        ''' <param name="includeHidden">是否包括隐藏域（hidden input）</param>
        ''' <param name="includeDisabled">是否包括 disabled 元素</param>
        ''' <returns>JSON 对象字符串</returns>
        Function asFormToJSON(Optional fieldList As String = "",
                           Optional includeHidden As Boolean = True,
                           Optional includeDisabled As Boolean = True) As String Implements ISWWebElement.asFormToJSON
            ' The form is located again by "#" plus its id attribute, or by the GetIdOrPath
            ' selector when it has no id.
            Dim formId As String = ExecuteOnElement("return this.id || '';").ToString()
            Return _host.SerializeForm(If(String.IsNullOrEmpty(formId), GetIdOrPath(), "#" & formId), "", fieldList, includeHidden, includeDisabled, 0.0F, "")
        End Function

        ''' <summary>
        ''' 将表单序列化为 Dictionary（用于 VBA）
        ''' </summary>
        ''' <param name="fieldList">字段提取表达式</param>
        ''' <param name="includeHidden">是否包括隐藏域</param>
        ''' <param name="includeDisabled">是否包括禁用元素</param>
        ''' <returns>VBA Dictionary 对象</returns>
        Function asFormToDict(Optional fieldList As String = "",
                            Optional includeHidden As Boolean = True,
                            Optional includeDisabled As Boolean = True) As Object Implements ISWWebElement.asFormToDict

            ' The form is located again the same way as in asFormToJSON, and the JSON is then
            ' converted by the host into an object for the COM caller.
            Dim formId As String = ExecuteOnElement("return this.id || '';").ToString()
            Dim jsonData As String = _host.SerializeForm(If(String.IsNullOrEmpty(formId), GetIdOrPath(), "#" & formId), "", fieldList, includeHidden, includeDisabled, 0.0F, "")
            Return _host.JsonParseToVba(jsonData)

        End Function
#End Region

#Region "表格数据提取（内部实现）"

        ''' <summary>
        ''' Reads this table's rows and cells straight from the DOM and returns them as JSON, with
        ''' no host serializer and no field selection.
        ''' </summary>
        Private Function ParseTableViaDOMJSON() As String

            ' The first row sets the column count, and each level stores its own length at index
            ' 0. A 2 by 2 table with cells a, b and c, d gives [2,[2,"a","b"],[2,"c","d"]]. Cell
            ' text is innerText, trimmed.
            Dim resultJson = ExecuteOnElement("return (function(t){ var R=t.rows, C=R[0]?R[0].cells.length:0, arr=new Array(R.length+1); arr[0]=R.length; for(var i=0;i<R.length;i++){ arr[i+1]=new Array(C+1); arr[i+1][0]=C; for(var j=0;j<C;j++){ arr[i+1][j+1]=R[i].cells[j].innerText.trim(); } } return JSON.stringify(arr); })(this);")

            Return resultJson
        End Function


#End Region


    End Class
End Namespace
