' Wraps one page element that is reached only through the controller's JavaScript execution. Each
' property or method rebuilds a JS expression with QueryExpr from the selector, the index and an
' optional collection expression, then sends a script through ExecuteJS and parses the string it
' returns. No DOM reference is held between calls, so every call queries the current page again.
' Relative lookups (Parent, Find, Children, Parents, Siblings and so on) return new wrappers or
' collections that carry a JS expression built from this element's query, so chained calls stay
' anchored to it. The wait methods poll those same reads in sleep loops on the calling thread.
Option Strict On
Option Explicit On

Imports System.Text.RegularExpressions
Imports Newtonsoft.Json

Namespace SWWebView2
    ''' <summary>
    ''' IJSWebElement 的单元素实现（VB.NET Late Binding 安全）
    ''' </summary>
    ''' <remarks>
    ''' 实现要点：
    ''' 1. 所有 IJSWebElement 接口方法完全实现（TagName/Click/Focus/GetAttribute/...）
    ''' 2. jsExpr 可选参数：支持相对查找（Find/Children/Parents/PrevAll/NextAll/Siblings）
    ''' 3. jsExpr 不为空时，Query 使用精确 DOM 索引：(jsExpr)[index]
    ''' 4. 相对查找使用 jsExpr 构建新的 JS 表达式，生成正确的集合
    ''' 5. [ComVisible(True)] 使方法在 VB.NET Late Binding 下可见
    ''' 6. COM GUID 734220C9-30B1-4D49-B6B4-E2DD903AF9FC 唯一标识
    ''' </remarks>
    <System.Runtime.InteropServices.ComVisible(True)>
    <System.Runtime.InteropServices.Guid("734220C9-30B1-4D49-B6B4-E2DD903AF9FC")>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDispatch)>
    Public Class SWWebElementJSWrapper
        Implements IJSWebElement

        ''' <summary>
        ''' Controller that runs every script and network wait; it is passed unchanged to each
        ''' wrapper and collection derived from this one.
        ''' </summary>
        Private _ctrl As SWWebView2Controller
        ''' <summary>
        ''' CSS or jQuery selector used by QueryExpr when _jsExpr is empty. For wrappers built from
        ''' an expression it only serves as a label returned by Selector.
        ''' </summary>
        Private _selector As String
        ''' <summary>
        ''' Position in the match list. A negative value means the first match (querySelector). A
        ''' value above 0 also makes Find, FindAll and Children switch to expression-based
        ''' subqueries.
        ''' </summary>
        Private _index As Integer
        Private _jsExpr As String = ""   ' 非空时表示元素集合的 JS 表达式，按 _index 取元素

        ''' <summary>
        ''' Index 0 makes QueryExpr use querySelectorAll(...)[0] rather than querySelector.
        ''' </summary>
        Friend Sub New(ctrl As SWWebView2Controller, selector As String)
            Me.New(ctrl, selector, 0)
        End Sub

        Friend Sub New(ctrl As SWWebView2Controller, selector As String, index As Integer)
            _ctrl = ctrl
            _selector = selector
            _index = index
        End Sub

        ''' <summary>子类构造函数（直接传 jsExpr，用于相对路径查找）</summary>
        Friend Sub New(ctrl As SWWebView2Controller, selector As String, index As Integer, jsExpr As String)
            ' The two-argument base constructor sets selector and index first. Nothing becomes "",
            ' so every `_jsExpr <> ""` check treats it as absent.
            Me.New(ctrl, selector, index)
            _jsExpr = If(jsExpr, "")
        End Sub

        ''' <summary>按 FE 规则建包装器：模式号/表头名/带搜索文本时经 GetSel 换算为 CSS 选择器（取换算结果的首个匹配），
        ''' 否则 baseSelector 即 CSS、取第 index 个；waitS>0 时先等元素出现。页面只在用到时才查询。</summary>
        Friend Sub New(ctrl As SWWebView2Controller, baseSelector As String, searchText As String, index As Integer, R As Integer, C As Integer, base2 As String, Optional waitS As Single = 0, Optional mode As Integer = 0, Optional multi As String = "and或or")
            _ctrl = ctrl
            _index = index
            ' _index is assigned before this call because ResolveSelector takes it ByRef and may
            ' overwrite it with -1.
            _selector = ResolveSelector(ctrl, baseSelector, searchText, _index, R, C, base2, mode, multi)
            ' The wait is skipped when no selector was resolved; otherwise waitS is handed to the
            ' controller's WaitForElement before any later query.
            If waitS > 0 AndAlso _selector <> "" Then ctrl.WaitForElement(_selector, waitS)
        End Sub

        ''' <summary>FE/FEs 参数换算为选择器；经 GetSel 换算时 index 已用于换算，置为 -1（首个匹配）。</summary>
        Friend Shared Function ResolveSelector(ctrl As SWWebView2Controller, baseSelector As String, searchText As String, ByRef index As Integer, R As Integer, C As Integer, base2 As String, mode As Integer, multi As String) As String
            ' Example: baseSelector "3", or any mode above 0, or a non-blank searchText goes
            ' through GetSel. "div.item" with mode 0 and blank search text is returned unchanged,
            ' and index is kept.
            If IsNumeric(baseSelector) OrElse mode > 0 OrElse Not String.IsNullOrWhiteSpace(searchText) Then
                Dim sel As String = ctrl.GetSel(baseSelector, searchText, index, R, C, base2, mode, multi)
                ' GetSel has already used index to build the selector, so -1 makes QueryExpr take
                ' the first match of the resolved selector instead of applying the index a second
                ' time.
                index = -1
                Return sel
            End If
            Return baseSelector
        End Function

        ''' <summary>判断是否为 jQuery 特有的选择器语法</summary>
        Private Function IsJQuerySelector(selector As String) As Boolean
            If String.IsNullOrEmpty(selector) Then Return False
            ' The (?!-) lookahead keeps CSS pseudo-classes such as :first-child or :last-of-type
            ' from being taken as jQuery. Patterns ending in $ only count at the end of the
            ' selector, and a leading $ also counts. Matching ignores case.
            Dim jqPatterns() As String = {
                "^\$",
                ":contains\(", ":eq\(", ":gt\(", ":lt\(", ":first(?!-)", ":last(?!-)",
                ":even(?!-)", ":odd(?!-)", ":has\(", ":visible(?!-)", ":hidden(?!-)",
                ":input$", ":button$", ":checkbox$", ":radio$", ":submit$", ":file$",
                ":text$", ":password$", ":header$", ":parent$", ":animated$"
            }
            ' The first matching pattern routes the whole selector through jQuery.
            For Each pattern In jqPatterns
                If Regex.IsMatch(selector, pattern, RegexOptions.IgnoreCase) Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>生成查询元素的 JS 表达式（条件包含 index/jsExpr）</summary>
        Private Function QueryExpr() As String
            ' 有 jsExpr 时，按索引从该集合取元素（如 (expr)[0]）
            If _jsExpr <> "" Then
                ' Example: _jsExpr "[a.parentElement]" with _index 0 gives
                ' "([a.parentElement])[0]", the single element stored in that array.
                If _index >= 0 Then
                    Return "(" & _jsExpr & ")[" & CStr(_index) & "]"
                Else
                    ' A negative index takes the first item of the collection.
                    Return "(" & _jsExpr & ")[0]"
                End If
            End If

            ' 默认：原有 selector 逻辑
            If IsJQuerySelector(_selector) Then
                ' JSON serialization produces a double-quoted JS string literal with its own
                ' escaping, so EscapeJS is not used on this path.
                Dim jqSelector As String = JsonConvert.SerializeObject(_selector)
                If _index >= 0 Then
                    ' When $ is not defined on the page the expression yields null, which callers
                    ' treat as a missing element. Example: "li:eq(2)" with index 1 gives (typeof
                    ' $!=='undefined'? $("li:eq(2)")[1] : null).
                    Return "(typeof $!==" & Chr(39) & "undefined" & Chr(39) & "? $(" & jqSelector & ")[" & CStr(_index) & "] : null)"
                Else
                    Return "(typeof $!==" & Chr(39) & "undefined" & Chr(39) & "? $(" & jqSelector & ")[0] : null)"
                End If
            Else
                If _index >= 0 Then
                    ' Example: "#list li" with index 2 gives document.querySelectorAll('#list
                    ' li')[2], which is undefined when there are fewer than three matches.
                    Return "document.querySelectorAll('" & EscapeJS(_selector) & "')[" & CStr(_index) & "]"
                Else
                    Return "document.querySelector('" & EscapeJS(_selector) & "')"
                End If
            End If
        End Function

        ''' <summary>在 querySelector 返回的元素上执行自定义脚本（this = 元素本身）</summary>
        Private Function ExecuteOnElement(script As String) As String
            ' Runs script as a function with this bound to the element. A missing element and a
            ' thrown error both produce ''. SetBool relies on this for both its write and its
            ' read-back.
            Dim js As String = "(function(el){ if(!el) return ''; try{ return (function(){ " & script & " }).call(el); }catch(e){ return ''; } })(" & QueryExpr() & ")"
            Return _ctrl.ExecuteJS(js)
        End Function

        ' ====== 基本属性 ======

        Public ReadOnly Property TagName As String Implements IJSWebElement.TagName
            Get
                ' Each property read sends a fresh script, so two reads of the same property can
                ' differ if the page changed between them.
                Return _ctrl.ExecuteJS(QueryExpr() & ".tagName")
            End Get
        End Property

        ''' <summary>
        ''' Text and InnerText both read innerText and return the same string.
        ''' </summary>
        Public ReadOnly Property Text As String Implements IJSWebElement.Text
            Get
                Return _ctrl.ExecuteJS(QueryExpr() & ".innerText")
            End Get
        End Property

        Public ReadOnly Property InnerText As String Implements IJSWebElement.InnerText
            Get
                Return _ctrl.ExecuteJS(QueryExpr() & ".innerText")
            End Get
        End Property

        Public ReadOnly Property InnerHtml As String Implements IJSWebElement.InnerHtml
            Get
                Return _ctrl.ExecuteJS(QueryExpr() & ".innerHTML")
            End Get
        End Property

        Public ReadOnly Property OuterHtml As String Implements IJSWebElement.OuterHtml
            Get
                Return _ctrl.ExecuteJS(QueryExpr() & ".outerHTML")
            End Get
        End Property

        Public Property Value As String Implements IJSWebElement.Value
            Get
                Return _ctrl.ExecuteJS(QueryExpr() & ".value")
            End Get
            Set(value As String)
                ' EscapeJSString quotes the value, or emits JS null for Nothing. Unlike SetText,
                ' no input or change event is fired, so page listeners do not see this assignment.
                _ctrl.ExecuteJS(QueryExpr() & ".value = " & EscapeJSString(value))
            End Set
        End Property

        Public ReadOnly Property ClassName As String Implements IJSWebElement.ClassName
            Get
                Return _ctrl.ExecuteJS(QueryExpr() & ".className")
            End Get
        End Property

        Public ReadOnly Property Exists As Boolean Implements IJSWebElement.Exists
            Get
                ' "!!" coerces the element, or null/undefined, to a boolean. An index past the end
                ' of the matches therefore reports False.
                Dim result As String = _ctrl.ExecuteJS("!!" & QueryExpr())
                Return (result.ToLower() = "true")
            End Get
        End Property

        Public ReadOnly Property Selector As String Implements IJSWebElement.Selector
            Get
                Return _selector
            End Get
        End Property

        ' ====== 状态 ======

        Public ReadOnly Property IsDisplayed As Boolean Implements IJSWebElement.IsDisplayed
            Get
                ' Visible requires all four checks: a non-null offsetParent, display not 'none',
                ' visibility not 'hidden' and opacity not exactly '0'. A missing element returns
                ' 'false'.
                Dim js As String = "
                    var el=" & QueryExpr() & ";
                    if(!el) return 'false';
                    var style=window.getComputedStyle(el);
                    return (el.offsetParent!==null && style.display!=='none' && style.visibility!=='hidden' && style.opacity!=='0').toString();
                "
                Dim result As String = _ctrl.ExecuteJS(js)
                Return (result.ToLower() = "true")
            End Get
        End Property

        Public ReadOnly Property IsEnabled As Boolean Implements IJSWebElement.IsEnabled
            Get
                Dim result As String = _ctrl.ExecuteJS(QueryExpr() & ".disabled")
                ' Only a literal "true" counts as disabled. 'false', or an undefined disabled
                ' property on elements without one, counts as enabled.
                Return (result.ToLower() <> "true")
            End Get
        End Property

        Public ReadOnly Property IsSelected As Boolean Implements IJSWebElement.IsSelected
            Get
                ' The element is queried twice. The result is true if it is checked (checkbox or
                ' radio) or selected (option).
                Dim result As String = _ctrl.ExecuteJS(QueryExpr() & ".checked || " & QueryExpr() & ".selected")
                Return (result.ToLower() = "true")
            End Get
        End Property

        ' ====== 交互 ======

        Public Function Click(Optional wait As Boolean = False) As IJSWebElement Implements IJSWebElement.Click
            ' The trailing 'ok' gives the script a string value instead of click()'s undefined.
            ' With wait, the controller waits for network idle using fixed arguments 30.0, 300 and
            ' 200. Returning Me allows chaining.
            _ctrl.ExecuteJS(QueryExpr() & ".click(); 'ok'")
            If wait Then _ctrl.WaitForNetworkIdle(30.0, 300, 200)
            Return Me
        End Function

        Public Sub Focus() Implements IJSWebElement.Focus
            _ctrl.ExecuteJS(QueryExpr() & ".focus(); 'ok'")
        End Sub

        Public Sub Blur() Implements IJSWebElement.Blur
            _ctrl.ExecuteJS(QueryExpr() & ".blur(); 'ok'")
        End Sub

        Public Sub ScrollIntoView() Implements IJSWebElement.ScrollIntoView
            ' scrollIntoViewIfNeeded is a Chromium extension rather than standard DOM, and it is
            ' available in the WebView2 engine this controller drives.
            _ctrl.ExecuteJS(QueryExpr() & ".scrollIntoViewIfNeeded(); 'ok'")
        End Sub

        Public Sub EnsureFocus() Implements IJSWebElement.EnsureFocus
            ' Focus comes before scrolling. For INPUT and TEXTAREA the caret is then placed after
            ' the last character, so later typing appends. The 'no'/'ok' reply is discarded.
            Dim js As String = "
                var el=" & QueryExpr() & ";
                if(!el) return 'no';
                el.focus();
                el.scrollIntoViewIfNeeded();
                if(el.tagName==='INPUT' || el.tagName==='TEXTAREA'){
                    el.setSelectionRange(el.value.length, el.value.length);
                }
                return 'ok';
            "
            _ctrl.ExecuteJS(js)
        End Sub

        ' ====== DOM 操作 ======

        Public Function GetAttribute(name As String) As String Implements IJSWebElement.GetAttribute
            ' getAttribute returns null for an absent attribute, which `|| ''` turns into ''. The
            ' try/catch also maps a missing element to ''. The name is escaped for the
            ' single-quoted literal.
            Dim js As String = "try { return " & QueryExpr() & ".getAttribute('" & EscapeJS(name) & "') || ''; } catch(e) { return ''; }"
            Return _ctrl.ExecuteJS(js)
        End Function

        Public Sub SetAttribute(name As String, value As String) Implements IJSWebElement.SetAttribute
            _ctrl.ExecuteJS(QueryExpr() & ".setAttribute('" & EscapeJS(name) & "', " & EscapeJSString(value) & "); 'ok'")
        End Sub

        Public Function HasAttribute(name As String) As Boolean Implements IJSWebElement.HasAttribute
            ' Only the exact reply "true" (any case) counts as present.
            Dim result As String = _ctrl.ExecuteJS(QueryExpr() & ".hasAttribute('" & EscapeJS(name) & "')")
            Return (result.ToLower() = "true")
        End Function

        Public Function GetProperty(name As String) As String Implements IJSWebElement.GetProperty
            ' String(value || '') turns any falsy property into ''. Example: 'checked' on an
            ' unchecked box gives '', and a numeric 0 also gives '' rather than '0'.
            Dim js As String = "try { return String(" & QueryExpr() & "['" & EscapeJS(name) & "'] || ''); } catch(e) { return ''; }"
            Return _ctrl.ExecuteJS(js)
        End Function

        Public Function GetComputedStyle(propertyName As String) As String Implements IJSWebElement.GetComputedStyle
            ' Reads the property with bracket syntax on the computed style, so names written as
            ' 'backgroundColor' or as 'background-color' are both looked up as given.
            Dim js As String = "try { return window.getComputedStyle(" & QueryExpr() & ")['" & EscapeJS(propertyName) & "'] || ''; } catch(e) { return ''; }"
            Return _ctrl.ExecuteJS(js)
        End Function

        ' ====== 关系查找 ======

        Public Function Parent() As IJSWebElement Implements IJSWebElement.Parent
            ' The first script builds only a short label, tag plus #id plus first class token.
            ' Example: <div id="main" class="box wide"> gives "div#main.box". An empty reply means
            ' no element or no parent, and the method returns Nothing.
            Dim js As String = "
                var el=" & QueryExpr() & ";
                if(!el || !el.parentElement) return '';
                var p=el.parentElement;
                return p.tagName.toLowerCase() + (p.id?'#'+p.id:'') + (p.className?'.'+p.className.split(' ')[0]:'');
            "
            Dim result As String = _ctrl.ExecuteJS(js)
            If String.IsNullOrEmpty(result) Then Return Nothing
            ' The label becomes the new wrapper's selector. Querying goes through the array
            ' expression "[<this query>.parentElement]", which QueryExpr indexes with [0], so the
            ' parent is re-resolved from this element on every call.
            Return New SWWebElementJSWrapper(_ctrl, result, 0, "[" & QueryExpr() & ".parentElement]")
        End Function

        Public Function PrevElement() As IJSWebElement Implements IJSWebElement.PrevElement
            ' Same scheme as Parent: the label test detects a missing sibling, and the new wrapper
            ' reaches the sibling through this element's previousElementSibling.
            Dim js As String = "
                var el=" & QueryExpr() & ";
                if(!el || !el.previousElementSibling) return '';
                var s=el.previousElementSibling;
                return s.tagName.toLowerCase() + (s.id?'#'+s.id:'') + (s.className?'.'+s.className.split(' ')[0]:'');
            "
            Dim result As String = _ctrl.ExecuteJS(js)
            If String.IsNullOrEmpty(result) Then Return Nothing
            Return New SWWebElementJSWrapper(_ctrl, result, 0, "[" & QueryExpr() & ".previousElementSibling]")
        End Function

        Public Function NextElement() As IJSWebElement Implements IJSWebElement.NextElement
            ' Same scheme as PrevElement, using nextElementSibling.
            Dim js As String = "
                var el=" & QueryExpr() & ";
                if(!el || !el.nextElementSibling) return '';
                var s=el.nextElementSibling;
                return s.tagName.toLowerCase() + (s.id?'#'+s.id:'') + (s.className?'.'+s.className.split(' ')[0]:'');
            "
            Dim result As String = _ctrl.ExecuteJS(js)
            If String.IsNullOrEmpty(result) Then Return Nothing
            Return New SWWebElementJSWrapper(_ctrl, result, 0, "[" & QueryExpr() & ".nextElementSibling]")
        End Function

        ''' <summary>
        ''' 生成用于子元素查找的 JS 表达式（this = 父元素）
        ''' </summary>
        Private Function BuildSubFindExpr(selector As String) As String
            ' 基于当前元素的查询表达式构建：(jsExpr)[index]，或选择器的第 index 个匹配
            Dim elExpr As String = QueryExpr()
            ' this = parent。表达式不含分号，ExecuteJS 才会把 "(expr)[i].x" 当作单个表达式返回其值
            Return "(function(el){ return el&&el.querySelectorAll? Array.prototype.slice.call(el.querySelectorAll('" & EscapeJS(selector) & "')) : [] })(" & elExpr & ")"
        End Function

        ''' <summary>
        ''' Returns the direct children as a collection whose count is taken once, when this method
        ''' runs.
        ''' </summary>
        Public Function Children() As IJSWebElementCollection Implements IJSWebElement.Children
            Dim cnt As Integer = 0
            ' The expression path keeps the lookup scoped to the one element this wrapper resolves
            ' to. The selector path builds "_selector > *", which matches children of every
            ' element the selector matches.
            If _jsExpr <> "" OrElse _index > 0 Then
                ' ":scope > *" inside el.querySelectorAll limits the match to direct children of
                ' el. A missing element yields an empty array.
                Dim jsExpr2 As String = BuildSubFindExpr(":scope > *")
                ' A reply that does not parse leaves cnt at 0.
                Integer.TryParse(_ctrl.ExecuteJS("return (" & jsExpr2 & ").length.toString()"), cnt)
                Return New SWWebElementJSWrapperCollection(_ctrl, _selector, cnt, jsExpr2)
            Else
                ' Counts children of the single resolved element, while the collection receives
                ' the combined selector.
                Dim result As String = _ctrl.ExecuteJS(QueryExpr() & ".children.length.toString()")
                Integer.TryParse(result, cnt)
                Dim childSelector As String = _selector & " > *"
                Return New SWWebElementJSWrapperCollection(_ctrl, childSelector, cnt)
            End If
        End Function

        Public Function Find(selector As String) As IJSWebElement Implements IJSWebElement.Find
            ' Expression path: the descendant array is built once to test for at least one match,
            ' then built again as the new wrapper's expression. Index 0 selects the first
            ' descendant match.
            If _jsExpr <> "" OrElse _index > 0 Then
                Dim countResult = _ctrl.ExecuteJS("(" & BuildSubFindExpr(selector) & ").length > 0")
                If countResult.ToLower() <> "true" Then Return Nothing
                Return New SWWebElementJSWrapper(_ctrl, _selector, 0, BuildSubFindExpr(selector))
            Else
                ' A descendant combinator. Example: "#form" plus "input.name" gives "#form
                ' input.name".
                Dim combinedSelector As String = _selector & " " & selector
                ' If the combined selector uses jQuery syntax, existence is checked through $.
                ' With no $ on the page the reply is "false" and Nothing is returned.
                If IsJQuerySelector(combinedSelector) Then
                    Dim jqSelector As String = JsonConvert.SerializeObject(combinedSelector)
                    Dim js As String = "(typeof $!=='undefined'? $(" & jqSelector & ").length>0 : false).toString()"
                    Dim result As String = _ctrl.ExecuteJS(js)
                    If result.ToLower() <> "true" Then Return Nothing
                Else
                    Dim js As String = "document.querySelector('" & EscapeJS(combinedSelector) & "') !== null"
                    Dim result As String = _ctrl.ExecuteJS(js)
                    If result.ToLower() <> "true" Then Return Nothing
                End If
                ' The two-argument constructor means index 0, that is, the first match of the
                ' combined selector.
                Return New SWWebElementJSWrapper(_ctrl, combinedSelector)
            End If
        End Function

        Public Function FindAll(selector As String) As IJSWebElementCollection Implements IJSWebElement.FindAll
            Dim cnt As Integer = 0
            If _jsExpr <> "" OrElse _index > 0 Then
                ' The array expression is evaluated once for the count and rebuilt identically for
                ' the collection.
                Integer.TryParse(_ctrl.ExecuteJS("(" & BuildSubFindExpr(selector) & ").length.toString()"), cnt)
                Return New SWWebElementJSWrapperCollection(_ctrl, _selector, cnt, BuildSubFindExpr(selector))
            Else
                Dim combinedSelector As String = _selector & " " & selector
                Dim result As String
                If IsJQuerySelector(combinedSelector) Then
                    Dim jqSelector As String = JsonConvert.SerializeObject(combinedSelector)
                    result = _ctrl.ExecuteJS("(typeof $!=='undefined'? $(" & jqSelector & ").length : 0).toString()")
                Else
                    result = _ctrl.ExecuteJS("document.querySelectorAll('" & EscapeJS(combinedSelector) & "').length.toString()")
                End If
                ' A non-numeric reply leaves cnt at 0, so the collection is empty.
                Integer.TryParse(result, cnt)
                Return New SWWebElementJSWrapperCollection(_ctrl, combinedSelector, cnt)
            End If
        End Function

        ' ====== 等待 ======

        Public Function WaitForVisible(Optional timeoutSeconds As Single = 10.0) As Boolean Implements IJSWebElement.WaitForVisible
            ' Polls IsDisplayed every 200 ms, each poll being a full script round trip. A timeout
            ' of 0 or less returns False without checking once.
            Dim start As DateTime = DateTime.Now
            While (DateTime.Now - start).TotalSeconds < timeoutSeconds
                If IsDisplayed Then Return True
                System.Threading.Thread.Sleep(200)
            End While
            Return False
        End Function

        Public Function WaitForHidden(Optional timeoutSeconds As Single = 10.0) As Boolean Implements IJSWebElement.WaitForHidden
            Dim start As DateTime = DateTime.Now
            While (DateTime.Now - start).TotalSeconds < timeoutSeconds
                ' A missing element counts as hidden, because IsDisplayed returns False when the
                ' element is absent.
                If Not IsDisplayed Then Return True
                System.Threading.Thread.Sleep(200)
            End While
            Return False
        End Function

        ' ====== 杂项 ======

        Public Function GetValue() As String Implements IJSWebElement.GetValue
            ' `|| ''` turns undefined or null values into ''. Unlike the Value property, this
            ' gives "" for elements without a value property.
            Return _ctrl.ExecuteJS(QueryExpr() & ".value || ''")
        End Function

        ''' <summary>
        ''' 获取纯文字（文本过滤，只返回文字部分）
        ''' 使用 JS 脚本处理文本：去空格、换行、标点符号
        ''' </summary>
        ''' <param name="options">过滤选项 (Integer, 默认 7 = 去所有)
        ''' <list type="bullet">
        ''' <item>值 1: 去首尾空格 (RemoveWhiteSpace)</item>
        ''' <item>值 2: 去换行符 (RemoveLineBreaks)</item>
        ''' <item>值 4: 去中文标点符号 (RemoveChinesePunctuation)</item>
        ''' <item>值 8: 去所有空白 (Remove_S)</item>
        ''' <item>默认 7 = 1+2+4 (去空格+换行+标点)</item>
        ''' </list>
        ''' </param>
        ''' <returns>过滤后的纯文字</returns>
        Public Function GetPureText(Optional options As Integer = 7) As String Implements IJSWebElement.GetPureText
            ' options is inlined as a number and tested bit by bit in the order 1, 2, 4, 8.
            ' Example: options 3 on " a\nb " trims to "a\nb" and then removes the line break,
            ' giving "ab". Bit 8 also removes inner spaces and tabs.
            Dim js As String = "
                var el=" & QueryExpr() & ";
                if(!el) return '';
                var t=(el.innerText||el.textContent||'').toString();
                if(" & options & " & 1) t=t.trim();
                if(" & options & " & 2) t=t.replace(/[\r\n]/g,'');
                if(" & options & " & 4) t=t.replace(/\?/g,'');
                if(" & options & " & 8) t=t.replace(/\s/g,'');
                return t;
            "
            Return _ctrl.ExecuteJS(js)
        End Function

        Public Function GetIdOrPath() As String Implements IJSWebElement.GetIdOrPath
            ' Describes only the element itself: tag, #id, and the first class token from split('
            ' '). No ancestors are included. Example: <input id="q" class="big red"> gives
            ' "input#q.big".
            Dim js As String = "
                var el=" & QueryExpr() & ";
                if(!el) return '';
                var path=el.tagName.toLowerCase();
                if(el.id) path+='#'+el.id;
                if(el.className) path+='.'+el.className.split(' ')[0];
                return path;
            "
            Return _ctrl.ExecuteJS(js)
        End Function

        Public Function GetIndex() As Integer Implements IJSWebElement.GetIndex
            ' Zero-based position among the parent's element children. A missing element or parent
            ' gives '-1'. A reply that does not parse makes TryParse set idx to 0.
            Dim result As String = _ctrl.ExecuteJS("
                var el=" & QueryExpr() & ";
                if(!el || !el.parentElement) return '-1';
                return Array.prototype.indexOf.call(el.parentElement.children, el).toString();
            ")
            Dim idx As Integer = -1
            Integer.TryParse(result, idx)
            Return idx
        End Function

        Public Function GetIndexOfType() As Integer Implements IJSWebElement.GetIndexOfType
            ' 同标签名索引（:nth-of-type 逻辑）
            Dim result As String = _ctrl.ExecuteJS("
                var el=" & QueryExpr() & ";
                if(!el || !el.parentElement) return '-1';
                var tag=el.tagName;
                var siblings=el.parentElement.children;
                var idx=0;
                for(var i=0;i<siblings.length;i++){
                    if(siblings[i]===el) return idx.toString();
                    if(siblings[i].tagName===tag) idx++;
                }
                return '-1';
            ")
            Dim idx As Integer = -1
            Integer.TryParse(result, idx)
            Return idx
        End Function

        Public Function SendKeys(text As String, Optional delayMs As Integer = 5, Optional wait As Boolean = False, Optional clearBeforeInput As Boolean = True) As IJSWebElement Implements IJSWebElement.SendKeys
            ' The query expression is built once and embedded in every keystroke script; each
            ' script still resolves the element afresh.
            Dim q As String = QueryExpr()
            ' 默认每次输入前先清空
            If clearBeforeInput Then
                ' Clearing fires no events; the first text segment's input and change events
                ' follow it.
                _ctrl.ExecuteJS(q & ".value='';")
            End If
            ' 处理占位符
            Dim str As String = text
            ' {ENTER} becomes CR and {TAB} becomes a tab, then all remaining braces are stripped,
            ' so "{x}" types "x". A raw CR or tab already in text is also treated as Enter or Tab.
            str = str.Replace("{ENTER}", vbCr).Replace("{TAB}", vbTab)
            str = str.Replace("{", "").Replace("}", "")

            ' 分段（按 \x0d \t 拆分）
            Dim segments As New List(Of String)
            Dim cur As String = ""
            ' Example: "ab{ENTER}cd" gives segments ["ab", "__ENTER__", "cd"]. Typed text that is
            ' literally "__ENTER__" or "__TAB__" is handled as that key.
            For i As Integer = 0 To str.Length - 1
                Dim c As Char = str(i)
                If c = vbCr OrElse c = vbTab Then
                    If cur.Length > 0 Then segments.Add(cur) : cur = ""
                    If c = vbCr Then segments.Add("__ENTER__")
                    If c = vbTab Then segments.Add("__TAB__")
                Else
                    cur &= c
                End If
            Next
            If cur.Length > 0 Then segments.Add(cur)

            For Each seg In segments
                If seg = "__ENTER__" Then
                    ' Dispatches synthetic keydown and keyup (no keypress). For INPUT elements it
                    ' then calls submit() on the enclosing form, which by DOM rules does not fire
                    ' the form's submit event.
                    _ctrl.ExecuteJS("
                        var el=" & q & ";
                        el.dispatchEvent(new KeyboardEvent('keydown',{key:'Enter',code:'Enter',keyCode:13,bubbles:true}));
                        el.dispatchEvent(new KeyboardEvent('keyup',{key:'Enter',code:'Enter',keyCode:13,bubbles:true}));
                        if(el.tagName==='INPUT' && el.type!=='textarea'){
                            var form=el.closest('form'); if(form) form.submit();
                        }
                    ")
                ElseIf seg = "__TAB__" Then
                    _ctrl.ExecuteJS("
                        var el=" & q & ";
                        el.dispatchEvent(new KeyboardEvent('keydown',{key:'Tab',code:'Tab',keyCode:9,bubbles:true}));
                        el.dispatchEvent(new KeyboardEvent('keyup',{key:'Tab',code:'Tab',keyCode:9,bubbles:true}));
                    ")
                Else
                    ' Each text segment is appended whole rather than character by character, with
                    ' one input and one change event per segment.
                    Dim js As String = "
                        var el=" & q & ";
                        el.value+=(" & EscapeJSString(seg) & ");
                        el.dispatchEvent(new Event('input',{bubbles:true}));
                        el.dispatchEvent(new Event('change',{bubbles:true}));
                    "
                    _ctrl.ExecuteJS(js)
                End If
                ' delayMs is applied after each segment, not after each character.
                If delayMs > 0 Then System.Threading.Thread.Sleep(delayMs)
            Next

            If wait Then _ctrl.WaitForNetworkIdle(30.0, 300, 200)
            Return Me
        End Function

        ''' <summary>直接清空输入框内容（不输入任何新字符），fire input/change 事件</summary>
        Public Function SendKeysClear(Optional wait As Boolean = False) As IJSWebElement Implements IJSWebElement.SendKeysClear
            ' Unlike the clearBeforeInput step in SendKeys, this clear fires input and change, so
            ' page listeners see the empty value.
            Dim js As String = "
                var el=" & QueryExpr() & ";
                if(!el) return 'no';
                el.value='';
                el.dispatchEvent(new Event('input',{bubbles:true}));
                el.dispatchEvent(new Event('change',{bubbles:true}));
                return 'ok';
            "
            _ctrl.ExecuteJS(js)
            If wait Then _ctrl.WaitForNetworkIdle(30.0, 300, 200)
            Return Me
        End Function

        ''' <summary>
        ''' 让 DOM 元素的 checkbox 达到目标状态（支持实时保持监控）
        ''' ★ 必须用 script() 类调用，this=DOM元素
        ''' </summary>
        ''' <param name="value">目标状态 "true"/"false"</param>
        ''' <param name="timeoutMs">保持时间(毫秒)。0=检查一次，>0=循环保持直到时间到</param>
        ''' <returns>成功返回 True，超时返回 False</returns>
        Public Function SetBool(Optional value As String = "true", Optional timeoutMs As Integer = 0) As Boolean Implements IJSWebElement.SetBool
            ' The target is False for Nothing, "", "false" (any case) or "0", and True otherwise.
            ' Example: "False" gives False and "yes" gives True.
            Dim target As Boolean = (Not String.IsNullOrEmpty(value) AndAlso value.ToLower() <> "false" AndAlso value <> "0")
            Dim setScript As String = "this.checked=" & If(target, "true", "false") & "; this.dispatchEvent(new Event('change',{bubbles:true})); return 'ok';"
            Dim readScript As String = "return String(this.checked);"

            ' Start time of the holding period, measured against timeoutMs below.
            Dim dtTo = DateTime.Now

            ' Each pass writes the state, fires change and reads it back. Writing on every pass
            ' re-applies the state if the page flips it back during the holding period.
            Do
                ExecuteOnElement(setScript)
                Dim v = ExecuteOnElement(readScript)
                If (v.ToLower() = "true") = target Then Return True

                ' With timeoutMs 0 or less there is exactly one attempt. Otherwise the loop
                ' retries every 100 ms until timeoutMs has elapsed.
                If timeoutMs <= 0 Then Return False
                If (DateTime.Now - dtTo).TotalMilliseconds >= timeoutMs Then Return False

                Threading.Thread.Sleep(100)
            Loop
        End Function

        Public Function SendKeysNextValue(values As Object, Optional wait As Boolean = False) As IJSWebElement Implements IJSWebElement.SendKeysNextValue
            Dim vals As New List(Of String)
            If TypeOf values Is String Then
                ' Splits on ASCII and full-width commas and semicolons, then trims and drops blank
                ' items. Example: "A, B；C" gives [A, B, C].
                Dim arrs() As String = CStr(values).Split(New Char() {","c, "，"c, ";"c, "；"c}, StringSplitOptions.RemoveEmptyEntries)
                For Each s In arrs
                    Dim t = s.Trim()
                    If t <> "" Then vals.Add(t)
                Next
            ElseIf TypeOf values Is Array Then
                ' Array items that are Nothing or blank are skipped; the rest are trimmed.
                For Each item In DirectCast(values, Array)
                    If item IsNot Nothing AndAlso item.ToString().Trim() <> "" Then vals.Add(item.ToString().Trim())
                Next
            ElseIf values IsNot Nothing Then
                vals.Add(values.ToString().Trim())
            End If

            ' Returns Nothing when no usable value remains, so callers cannot chain on that
            ' result.
            If vals.Count = 0 Then Return Nothing

            Dim cur As String = GetValue().Trim()
            ' Finds the first option that contains the current value as a substring, ignoring
            ' case. An empty current value matches the first option, because IndexOf("") returns
            ' 0.
            Dim idx As Integer = vals.FindIndex(Function(x) x.IndexOf(cur, StringComparison.OrdinalIgnoreCase) >= 0)
            ' Example: options [A, B, C] with current "b" gives idx 1 and types "C". Current "C"
            ' wraps to "A", and an unmatched "x" falls back to "A".
            Dim nextVal As String = If(idx >= 0, vals((idx + 1) Mod vals.Count), vals(0))
            ' SendKeys clears first by default, so the chosen value replaces the content. Delay is
            ' 0 and the wait flag is passed through.
            Return SendKeys(nextVal, 0, wait)
        End Function

        Public Function SetText(value As String, Optional IsSendkeys As Boolean = False, Optional wait As Boolean = False) As IJSWebElement Implements IJSWebElement.SetText
            If IsSendkeys Then
                ' SendKeys is called without wait, so the network wait below runs only once on
                ' both paths.
                SendKeys(value, 0)
            Else
                Dim js As String = "
                    var el=" & QueryExpr() & ";
                    if(!el) return 'no';
                    el.value=" & EscapeJSString(value) & ";
                    el.dispatchEvent(new Event('input',{bubbles:true}));
                    el.dispatchEvent(new Event('change',{bubbles:true}));
                    return 'ok';
                "
                _ctrl.ExecuteJS(js)
            End If
            If wait Then _ctrl.WaitForNetworkIdle(30.0, 300, 200)
            Return Me
        End Function

        Public Function Exec(script As String, Optional wait As Boolean = False) As IJSWebElement Implements IJSWebElement.Exec
            ' The 'no' or '__ERR__' reply is discarded; the method always returns Me for chaining.
            Dim js As String = "
                var el=" & QueryExpr() & ";
                if(!el) return 'no';
                try {
                    (function(){ " & script & " }).call(el);
                    return 'ok';
                } catch(e) { return '__ERR__'+e.message; }
            "
            _ctrl.ExecuteJS(js)
            If wait Then _ctrl.WaitForNetworkIdle(30.0, 300, 200)
            Return Me
        End Function

        Public Function ExecAll(script As String, Optional wait As Boolean = False) As IJSWebElementCollection Implements IJSWebElement.ExecAll
            Try
                ' 临时全局变量名（保持 $ 原生触发链）
                Dim collKey As String = "__cdpExecAll_" & System.Guid.NewGuid().ToString("N").Substring(0, 8)
                Dim baseQuery As String = BuildJqBase()
                ' 步骤1: 用 $() 选中所有匹配元素
                ' 步骤2: 调用用户 script（this=第一个元素，触发原生事件链）
                ' 步骤3: 将结果收集成数组存入 window.__cdpExecAll_xxx
                Dim js2 As String = "(function(){ try{ var el=" & baseQuery & "[0]; if(!el){ window." & collKey & "=null; return '0'; } var r=(function(){ " & script & " }).call(el); var arr=[]; if(r&&r.jquery){ r.each(function(i,e){ arr.push(e); }); } else if(r&&typeof r==='object'&&r.length!==undefined){ for(var i=0;i<r.length;i++) arr.push(r[i]); } else if(r){ arr.push(r); } window." & collKey & "=arr; return arr.length.toString(); }catch(e){ window." & collKey & "=null; return '0'; } })()"
                Dim cnt As Integer = 0
                Integer.TryParse(_ctrl.ExecuteJS(js2), cnt)
                If wait Then _ctrl.WaitForNetworkIdle(30.0, 300, 200)
                ' The key doubles as the collection's selector label, and the count is the array
                ' length reported by the script.
                Return New SWWebElementJSWrapperCollection(_ctrl, collKey, cnt, "window." & collKey)
            Catch ex As System.Exception
                ' Any .NET exception yields an empty collection labelled with this wrapper's
                ' selector.
                Return New SWWebElementJSWrapperCollection(_ctrl, _selector, 0)
            End Try
        End Function

        ''' <summary>
        ''' 构建从原始 DOM 元素出发的 jQuery 基础表达式（不含任何 .each / .hide 调用）
        ''' jsExpr 非空时返回 "(function(el){ return el? $(el) : $() })(expr)"
        ''' 否则返回 "$(\"selector\").eq(index)"
        ''' </summary>
        Private Function BuildJqBase() As String
            ' The expression path wraps the single resolved element, or an empty $() when it is
            ' missing. The selector path takes the match of _selector at _index (the first for a
            ' negative index). Both paths need $ on the page.
            If _jsExpr <> "" Then
                ' The element is resolved through QueryExpr, so index and expression rules match
                ' the rest of the class.
                Return "(function(el){ return el? $(el) : $() })(" & QueryExpr() & ")"
            Else
                ' Math.Max maps -1 to 0. Example: "ul li" with index 2 gives $("ul li").eq(2).
                Return "$(" & JsonConvert.SerializeObject(_selector) & ").eq(" & CStr(Math.Max(_index, 0)) & ")"
            End If
        End Function

        ''' <summary>
        ''' 在 DOM 元素上执行 script（this = DOM 元素），返回其 return 值的字符串
        ''' </summary>
        Public Function ExecValue(script As String) As String Implements IJSWebElement.ExecValue
            ' String() converts the script's return value, so a script with no return gives
            ' "undefined". Errors give '__ERR__' plus the message, and a missing element gives ''.
            Dim js As String = "
                var el=" & QueryExpr() & ";
                if(!el) return '';
                try {
                    return String((function(){ " & script & " }).call(el));
                } catch(e) { return '__ERR__'+e.message; }
            "
            Return _ctrl.ExecuteJS(js)
        End Function

        ' ====== 集合方法（返回仅含该方法的集合，由调用者继续链式调用） ======

        Public Function Parents(Optional expr As String = Nothing) As IJSWebElementCollection Implements IJSWebElement.Parents
            ' Without expr this returns all ancestors; with expr, ancestors matching it. The same
            ' pattern applies to the three methods below.
            Return BuildRelativeCollection(".parents", expr)
        End Function

        Public Function PrevAll(Optional expr As String = Nothing) As IJSWebElementCollection Implements IJSWebElement.PrevAll
            Return BuildRelativeCollection(".prevAll", expr)
        End Function

        Public Function NextAll(Optional expr As String = Nothing) As IJSWebElementCollection Implements IJSWebElement.NextAll
            Return BuildRelativeCollection(".nextAll", expr)
        End Function

        Public Function Siblings(Optional expr As String = Nothing) As IJSWebElementCollection Implements IJSWebElement.Siblings
            Return BuildRelativeCollection(".siblings", expr)
        End Function

        Private Function BuildRelativeCollection(jqMethod As String, expr As String) As IJSWebElementCollection
            Try
                ' Example: Parents("div") on "#x" with index 0 builds
                ' $("#x").eq(0).parents('div').
                Dim jq As String = BuildJqBase()
                If String.IsNullOrEmpty(expr) Then
                    jq = jq & jqMethod & "()"
                Else
                    ' expr is escaped for a single-quoted JS literal.
                    jq = jq & jqMethod & "('" & EscapeJS(expr) & "')"
                End If
                Dim cnt As Integer = 0
                ' A non-numeric reply, for example when $ is missing, leaves the count at 0.
                Integer.TryParse(_ctrl.ExecuteJS("(" & jq & ").length.toString()"), cnt)
                ' jsExpr = jq：Collection 重新求值 $(jsExpr..) = 原始 jq
                Return New SWWebElementJSWrapperCollection(_ctrl, _selector, cnt, jq)
            Catch ex As System.Exception
                ' A .NET exception gives an empty collection on this wrapper's selector.
                Return New SWWebElementJSWrapperCollection(_ctrl, _selector, 0)
            End Try
        End Function

        ' ====== 等待扩展 ======

        Public Function WaitForEnabled(Optional timeoutSeconds As Single = 10.0, Optional pollIntervalMs As Integer = 200) As Boolean Implements IJSWebElement.WaitForEnabled
            ' Same polling scheme as WaitForVisible, but with a caller-chosen interval; it depends
            ' on IsEnabled's rule that only "true" counts as disabled.
            Dim start As DateTime = DateTime.Now
            While (DateTime.Now - start).TotalSeconds < timeoutSeconds
                If IsEnabled Then Return True
                System.Threading.Thread.Sleep(pollIntervalMs)
            End While
            Return False
        End Function

        Public Function WaitForTextEquals(expectedText As String, Optional timeoutSeconds As Single = 10.0, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False, Optional pureText As Boolean = False) As Boolean Implements IJSWebElement.WaitForTextEquals
            Dim start As DateTime = DateTime.Now
            Dim expected As String = expectedText
            ' Lower-casing uses the current culture on both sides. It is done once for the
            ' expected text and on every poll for the current text.
            If Not caseSensitive Then expected = expected.ToLower()
            While (DateTime.Now - start).TotalSeconds < timeoutSeconds
                ' With pureText the default filter 7 is applied. Otherwise raw innerText is
                ' compared, so whitespace and line breaks must match exactly.
                Dim current As String = If(pureText, GetPureText(), Text)
                If Not caseSensitive Then current = current.ToLower()
                If current = expected Then Return True
                System.Threading.Thread.Sleep(pollIntervalMs)
            End While
            Return False
        End Function

        Public Function WaitForValueEquals(expectedValue As String, Optional timeoutSeconds As Single = 10.0, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False) As Boolean Implements IJSWebElement.WaitForValueEquals
            Dim start As DateTime = DateTime.Now
            Dim expected As String = expectedValue
            If Not caseSensitive Then expected = expected.ToLower()
            While (DateTime.Now - start).TotalSeconds < timeoutSeconds
                ' Compares against GetValue, so a missing or undefined value compares as "".
                Dim current As String = GetValue()
                If Not caseSensitive Then current = current.ToLower()
                If current = expected Then Return True
                System.Threading.Thread.Sleep(pollIntervalMs)
            End While
            Return False
        End Function

        Public Function WaitForAttributeEquals(attributeName As String, expectedValue As String, Optional timeoutSeconds As Single = 10.0, Optional pollIntervalMs As Integer = 200, Optional caseSensitive As Boolean = False) As Boolean Implements IJSWebElement.WaitForAttributeEquals
            Dim start As DateTime = DateTime.Now
            Dim expected As String = expectedValue
            If Not caseSensitive Then expected = expected.ToLower()
            While (DateTime.Now - start).TotalSeconds < timeoutSeconds
                ' GetAttribute returns '' for an absent attribute, so an expected value of "" is
                ' also met when the attribute does not exist.
                Dim current As String = GetAttribute(attributeName)
                If Not caseSensitive Then current = current.ToLower()
                If current = expected Then Return True
                System.Threading.Thread.Sleep(pollIntervalMs)
            End While
            Return False
        End Function

        ' ====== JS 转义工具 ======

        ''' <summary>转义用于单引号 JS 字符串的特殊字符（选择器/属性名/CSS）</summary>
        Private Shared Function EscapeJS(s As String) As String
            ' Backslashes are doubled first so the backslashes added by the later replacements are
            ' not doubled again. The caller supplies the surrounding quotes.
            Return s.Replace("\", "\\").Replace("'", "\'").Replace(vbCr, "\r").Replace(vbLf, "\n")
        End Function

        ''' <summary>将文本值安全嵌入单引号 JS 字符串表达式</summary>
        Private Shared Function EscapeJSString(s As String) As String
            ' Nothing becomes the JS null literal. Otherwise the text is escaped like EscapeJS and
            ' wrapped in single quotes. Example: It's becomes 'It\'s'.
            If s Is Nothing Then Return "null"
            Dim escaped As String = s.Replace("\", "\\").Replace("'", "\'").Replace(vbCr, "\r").Replace(vbLf, "\n")
            Return "'" & escaped & "'"
        End Function

    End Class

End Namespace
