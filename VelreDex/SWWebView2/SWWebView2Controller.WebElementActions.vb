' Locates page elements and acts on them by running small JavaScript functions in the page through
' the core that SafeInvoke hands to each lambda. The finders build a selector string from an
' XPath, link text or search criteria and store it in an SWWebElementJSWrapper without holding any
' DOM node. The action and property methods read that Selector back, turn it into a lookup
' expression with GetElementJs and embed it in an immediately invoked function, so the element is
' looked up again on every call. Yes/no results come back as script output text and count as True
' only when that text is exactly "true".
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Net.NetworkInformation
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Web
Imports VelreDex.RegexCOM
Imports Microsoft.VisualBasic.Devices
Imports Newtonsoft.Json

Namespace SWWebView2
    Partial Public Class SWWebView2Controller
        Implements ISWWebView2Controller

        ' ==================== XPath/CSS Extensions ====================

#Region "Web Element"

        ''' <summary>通过 XPath 获取第一个匹配的 IJSWebElement</summary>
        Public Function FindXPathFirst(xpath As String) As IJSWebElement
            ' The XPath is encoded with JsonConvert.ToString, so quotes and backslashes in it stay
            ' inside a valid JS string literal. The returned wrapper holds the computed CSS path,
            ' not the XPath, and later actions resolve that path. If siblings are inserted before
            ' the element afterwards, an nth-of-type index can then point at a different element.
            Return SafeInvoke(Function(core As SWWebView2Core) As IJSWebElement
                              ' Converts the first XPath match into a CSS-style path. It walks up
                              ' element ancestors up to body and stops early at the first one with
                              ' an id, which becomes the path root. ':nth-of-type(n)' is added
                              ' only when n > 1 among same-tag siblings. Example: the second li
                              ' under ul under div id "main" gives "#main > ul > li:nth-of-type(2)".
                              ' An invalid XPath is caught and gives '', as does a match that is
                              ' not an element.
                              Dim pathStr = core.ExecuteJS($"(function(){{ try{{ var r=document.evaluate({JsonConvert.ToString(xpath)}, document, null, XPathResult.FIRST_ORDERED_NODE_TYPE, null); var el=r.singleNodeValue; if(!el||el.nodeType!==1) return ''; var path=[]; var cur=el; while(cur&&cur.nodeType===1&&cur!==document.documentElement){{ var sel=cur.tagName.toLowerCase(); if(cur.id&&cur.id.length>0){{ path.unshift('#'+CSS.escape(cur.id)); break; }} var p=cur.parentElement; if(p){{ var same=0; for(var i=0;i<p.children.length;i++){{ if(p.children[i].tagName===cur.tagName){{ same++; if(p.children[i]===cur){{ if(same>1) sel+=':nth-of-type('+same+')'; break; }} }} }} }} path.unshift(sel); cur=cur.parentElement; }} return path.join(' > '); }}catch(e){{ return ''; }} }})()")
                              ' IsNullOrEmpty also covers a Nothing result from ExecuteJS, so a
                              ' script that returned nothing gives Nothing as well.
                              If String.IsNullOrEmpty(pathStr) Then
                                  Return Nothing
                              Else
                                  Return New SWWebElementJSWrapper(Me, pathStr)
                              End If
                          End Function)
        End Function

        ''' <summary>通过链接文本查找第一个 a 元素</summary>
        Public Function FindByLinkText(text As String) As IJSWebElement
            Return SafeInvoke(Function(core As SWWebView2Core) As IJSWebElement
                              ' The wrapper holds the links whose trimmed text equals text
                              ' exactly, and takes the first. The page is not queried here, so a
                              ' link that does not exist is not reported.
                              Dim linksExpr = $"Array.prototype.filter.call(document.querySelectorAll('a'),function(a){{return (a.textContent||'').trim()==='{EscapeJS(text)}'}})"
                              ' The wrapper gets tag "a", index 0 and the filter expression. text
                              ' is escaped with EscapeJS and compared with === after trimming only
                              ' the ends, so the match is case-sensitive and inner spacing must be
                              ' identical: link text "  Sign in " matches "Sign in", but "Sign
                              ' in" does not.
                              Return New SWWebElementJSWrapper(Me, "a", 0, linksExpr)
                          End Function)
        End Function

        ''' <summary>通过部分链接文本查找第一个 a 元素</summary>
        Public Function FindByPartialLinkText(text As String) As IJSWebElement
            Return SafeInvoke(Function(core As SWWebView2Core) As IJSWebElement
                              ' No query runs here. The escaped text goes inside ':contains(...)',
                              ' ':first' limits the result to one element, and the selector is
                              ' only evaluated when an action later uses the wrapper.
                              Dim selector = $"a:contains('{EscapeJS(text)}'):first"
                              Return New SWWebElementJSWrapper(Me, selector)
                          End Function)
        End Function

        ''' <summary>按搜索条件查找第一个匹配元素，找不到时返回 Nothing</summary>
        Public Function FindBySearchFirst(search As String, scope As String, isElementTextOrAttr As Integer, append As String) As IJSWebElement
            Return SafeInvoke(Function(core As SWWebView2Core) As IJSWebElement
                              ' searchType 1 and matchType 2 are fixed, with 24 in the seventh
                              ' position. An empty selector means none could be built and gives
                              ' Nothing, unlike FindBySearch, which always returns a wrapper.
                              Dim selector = core.GetDefaultSelector(search, scope, isElementTextOrAttr, 1, 2, "", 24, append)
                              If String.IsNullOrEmpty(selector) Then
                                  Return Nothing
                              Else
                                  Return New SWWebElementJSWrapper(Me, selector)
                              End If
                          End Function)
        End Function

        ''' <summary>按搜索条件生成选择器并返回对应元素</summary>
        Public Function FindBySearch(search As String, scope As String, isElementTextOrAttr As Integer, append As String) As IJSWebElement
            Return SafeInvoke(Function(core As SWWebView2Core) As IJSWebElement
                              ' Same call as FindBySearchFirst except 0 in the seventh position.
                              ' The selector is wrapped even when empty, so the caller cannot tell
                              ' a miss from a hit by the return value.
                              Dim selector = core.GetDefaultSelector(search, scope, isElementTextOrAttr, 1, 2, "", 0, append)
                              Return New SWWebElementJSWrapper(Me, selector)
                          End Function)
        End Function

        ''' <summary>按搜索条件查找所有匹配元素</summary>
        Public Function FindBySearchAll(search As String, scope As String, isElementTextOrAttr As Integer, searchType As Integer, matchType As Integer, append As String) As IJSWebElementCollection
            Return SafeInvoke(Function(core As SWWebView2Core) As IJSWebElementCollection
                              ' searchType and matchType come from the caller, with 11 in the
                              ' seventh position. The matching elements are gathered by the
                              ' wrapper's FindAll, not by this method.
                              Dim selector = core.GetDefaultSelector(search, scope, isElementTextOrAttr, searchType, matchType, "", 11, append)
                              Return New SWWebElementJSWrapper(Me, selector).FindAll("")
                          End Function)
        End Function

        ''' <summary>通过文本和父元素获取匹配文本的元素
        ''' parentXPath: 父元素选择器
        ''' text: 要匹配的文本
        ''' </summary>
        Public Function FindByTextAndParentFirst(parentXPath As String, text As String, Optional tagName As String = "button") As IJSWebElement Implements ISWWebView2Controller.FindByTextAndParentFirst
            ' A blank or whitespace tagName falls back to "button"; any other value is
            ' lower-cased, so "DIV" becomes "div".
            Dim tag = If(String.IsNullOrWhiteSpace(tagName), "button", tagName.ToLower())
            Return SafeInvoke(Function(core As SWWebView2Core) As IJSWebElement
                              ' parentXPath is joined to the tag with a space (a descendant
                              ' combinator), so it must be selector text, not an XPath. Example:
                              ' "#form", tag button and text "OK" give "#form
                              ' button:contains('OK')".
                              Dim selector = $"{parentXPath} {tag}:contains('{EscapeJS(text)}')"
                              Return New SWWebElementJSWrapper(Me, selector)
                          End Function)
        End Function

#End Region

        ' ==================== Mouse Extensions ====================

        ''' <summary>鼠标左键点击（WebView2无法获取光标位置，原生click事件）</summary>
#Region "Mouse Action"

        ''' <summary>点击元素（通过 IJSWebElement）</summary>
        Public Function Click(webElement As IJSWebElement, Optional restoreCursor As Boolean = False, Optional checkIdle As Boolean = True) As IJSWebElement Implements ISWWebView2Controller.Click
            ' The selector is read before SafeInvoke runs. A Nothing webElement yields a Nothing
            ' selector through ?., which is then passed to NormalizeSelector.
            Dim rawSelector As String = webElement?.Selector
            Return SafeInvoke(Function(core As SWWebView2Core) As IJSWebElement
                              Dim selector As String = NormalizeSelector(rawSelector)
                              ' Bubbling mousedown and mouseup are dispatched before the native
                              ' click() and focus(), so listeners on any of them fire in that
                              ' order. The events carry no coordinates. The script's result is
                              ' ignored, so a missing element is not reported and a wrapper is
                              ' still returned.
                              core.ExecuteJS($"(function(){{ var el={GetElementJs(selector)}; if(!el) return null; el.dispatchEvent(new MouseEvent('mousedown',{{bubbles:true}})); el.dispatchEvent(new MouseEvent('mouseup',{{bubbles:true}})); el.click(); el.focus(); return 'ok'; }})()")
                              ' With checkIdle True, the method waits in WaitForNetworkIdle with
                              ' the arguments 30.0, 300 and 200 so requests started by the click
                              ' can finish first. Passing False returns right after the script.
                              If checkIdle Then WaitForNetworkIdle(30.0F, 300, 200)
                              ' The returned wrapper is built from the normalized selector, not
                              ' from the element passed in.
                              Return New SWWebElementJSWrapper(Me, selector)
                          End Function)
        End Function

        ''' <summary>双击元素（通过 IJSWebElement）</summary>
        Public Function DoubleClick(webElement As IJSWebElement) As Boolean Implements ISWWebView2Controller.DoubleClick
            Dim selector As String = NormalizeSelector(webElement?.Selector)
            Return SafeInvoke(Function(core As SWWebView2Core)
                              ' Only a dblclick event is dispatched; no click, mousedown or
                              ' mouseup precede it, so handlers waiting for those do not run.
                              Dim res = core.ExecuteJS($"(function(){{ var el={GetElementJs(selector)}; if(!el) return false; el.dispatchEvent(new MouseEvent('dblclick',{{bubbles:true}})); return true; }})()")
                              ' The script returns a JS boolean as text. Any other output,
                              ' including false for a missing element, gives False.
                              Return res = "true"
                          End Function)
        End Function

        ''' <summary>右键单击（通过 IJSWebElement），触发 contextmenu 事件（无法获取光标位置，触发常规事件）</summary>
        Public Function RightClick(webElement As IJSWebElement) As Boolean Implements ISWWebView2Controller.RightClick
            Dim selector As String = NormalizeSelector(webElement?.Selector)
            Return SafeInvoke(Function(core As SWWebView2Core)
                              ' MouseEvent defaults to button 0 and has no coordinates, so
                              ' handlers that read the button or the position see those defaults.
                              Dim res = core.ExecuteJS($"(function(){{ var el={GetElementJs(selector)}; if(!el) return false; el.dispatchEvent(new MouseEvent('contextmenu',{{bubbles:true}})); return true; }})()")
                              Return res = "true"
                          End Function)
        End Function

        ''' <summary>鼠标悬停（通过 IJSWebElement），触发 mouseenter/mouseover 事件（无法获取光标位置，触发常规事件）</summary>
        Public Function MouseOver(webElement As IJSWebElement) As Boolean Implements ISWWebView2Controller.MouseOver
            Dim selector As String = NormalizeSelector(webElement?.Selector)
            Return SafeInvoke(Function(core As SWWebView2Core)
                              ' mouseenter is dispatched with bubbles true, although a real one
                              ' does not bubble, followed by mouseover. No mouseleave or mouseout
                              ' is sent later, so hover state set by handlers stays.
                              Dim res = core.ExecuteJS($"(function(){{ var el={GetElementJs(selector)}; if(!el) return false; el.dispatchEvent(new MouseEvent('mouseenter',{{bubbles:true}})); el.dispatchEvent(new MouseEvent('mouseover',{{bubbles:true}})); return true; }})()")
                              Return res = "true"
                          End Function)
        End Function

#End Region

        ' ==================== Keyboard SendKeys ====================

        ''' <summary>发送键盘输入（通过 IJSWebElement）
        ''' clearFirst: True 时先清空再逐字输入并触发 keydown/input/keyup 等事件；False 时直接设置 value
        ''' text: 要输入的文字
        ''' </summary>
#Region "ClearFirst SendKeys"

        ''' <summary>
        ''' Two modes: with clearFirst the value is emptied and the text is typed one character at a
        ''' time with key events; otherwise the whole value is set in one script.
        ''' </summary>
        Public Function SendKeys(webElement As IJSWebElement, text As String, Optional clearFirst As Boolean = False) As IJSWebElement Implements ISWWebView2Controller.SendKeys
            Dim rawSelector As String = webElement?.Selector
            Return SafeInvoke(Function(core As SWWebView2Core) As IJSWebElement
                              Dim selector As String = NormalizeSelector(rawSelector)
                              If clearFirst Then
                                  ' change and input fire right after clearing, so listeners see
                                  ' the empty value before any typed character.
                                  core.ExecuteJS($"(function(){{ var el={GetElementJs(selector)}; if(el){{ el.value=''; el.dispatchEvent(new Event('change',{{bubbles:true}})); el.dispatchEvent(new Event('input',{{bubbles:true}})); }} }})()")

                                  ' Each character is its own ExecuteJS call and the element is
                                  ' looked up again each time, so n characters cost n + 2 script
                                  ' runs. Empty text only clears the field and fires change.
                                  For Each c As Char In text
                                      ' Encodes the character as a complete JS string literal,
                                      ' quotes and line breaks included, for use below.
                                      Dim s As String = JsonConvert.ToString(c.ToString())
                                      ' The KeyboardEvents are built without a key or bubbles, so
                                      ' they carry no key data and reach only the element itself.
                                      ' The character is appended to value directly, because
                                      ' synthetic key events do not insert text.
                                      core.ExecuteJS($"(function(){{ var el={GetElementJs(selector)}; if(!el) return; el.value+={s}; el.dispatchEvent(new KeyboardEvent('keydown')); el.dispatchEvent(new KeyboardEvent('keypress')); el.dispatchEvent(new Event('input',{{bubbles:true}})); el.dispatchEvent(new KeyboardEvent('keyup')); }})()")
                                  Next

                                  ' A final change after the loop marks the end of the edit, as a
                                  ' user edit would.
                                  core.ExecuteJS($"(function(){{ var el={GetElementJs(selector)}; if(el) el.dispatchEvent(new Event('change',{{bubbles:true}})); }})()")
                              Else
                                  ' The text is escaped with EscapeJS inside single quotes and
                                  ' replaces the whole value; change then input fire, and no key
                                  ' events are sent.
                                  Dim js As String = $"(function(){{ var el={GetElementJs(selector)}; if(!el) return null; el.value='{EscapeJS(text)}'; el.dispatchEvent(new Event('change',{{bubbles:true}})); el.dispatchEvent(new Event('input',{{bubbles:true}})); return 'ok'; }})()"
                                  core.ExecuteJS(js)
                              End If
                              Return New SWWebElementJSWrapper(Me, selector)
                          End Function)
        End Function

#End Region

        ' ==================== IJSWebElement Property Extensions ====================

#Region "IJSWebElement Property"

        ''' <summary>获取元素的 Rect 坐标（IElement 版本）
        ''' 返回 Rect Object with X, Y, Width, Height properties
        ''' </summary>
        Public Function GetRect(webElement As IJSWebElement) As DictionaryCOM.DictionaryCOM Implements ISWWebView2Controller.GetRect
            ' This and the other property readers below use webElement.Selector without ?., so
            ' webElement must not be Nothing.
            Dim selector As String = webElement.Selector
            Dim skipError = SafeInvoke(Function(core As SWWebView2Core)
                                       ' The coordinates are viewport-relative from
                                       ' getBoundingClientRect, with keys x, y, w and h; a missing
                                       ' element gives all zeros. Example: left 10, top 20, size
                                       ' 100×30 gives {x:10,y:20,w:100,h:30}, which
                                       ' JsonToDictionaryCOM then parses.
                                       Return core.JsonToDictionaryCOM(core.ExecuteJS($"(function(){{ var el={GetElementJs(selector)}; if(!el) return JSON.stringify({{x:0,y:0,w:0,h:0}}); var r=el.getBoundingClientRect(); return JSON.stringify({{x:r.left,y:r.top,w:r.width,h:r.height}}); }})()"))
                                   End Function)
            ' Whatever SafeInvoke produced is returned unchanged.
            Return skipError
        End Function

        ''' <summary>获取元素文本（通过 IJSWebElement）</summary>
        Public Function GetText(webElement As IJSWebElement) As String Implements ISWWebView2Controller.GetText
            Dim selector As String = webElement.Selector
            Return SafeInvoke(Function(core As SWWebView2Core) core.GetElementText(selector))
        End Function

        ''' <summary>获取元素 HTML（通过 IJSWebElement）</summary>
        Public Function GetHtml(webElement As IJSWebElement) As String Implements ISWWebView2Controller.GetHtml
            Dim selector As String = webElement.Selector
            Return SafeInvoke(Function(core As SWWebView2Core) core.GetElementHtml(selector))
        End Function

        ''' <summary>获取元素的值（用于输入框、下拉菜单等）
        ''' 读取 DOM 元素的 value 属性
        ''' 适用于：input、textarea、select 元素
        ''' </summary>
        Public Function GetValue(webElement As IJSWebElement) As String Implements ISWWebView2Controller.GetValue
            Dim selector As String = webElement.Selector
            ' A missing element gives the empty string rather than null.
            Return SafeInvoke(Function(core As SWWebView2Core) core.ExecuteJS($"(function(){{ var el={GetElementJs(selector)}; return el?el.value:''; }})()"))
        End Function

        ''' <summary>获取元素属性（通过 IJSWebElement）</summary>
        Public Function GetAttribute(webElement As IJSWebElement, attr As String) As String Implements ISWWebView2Controller.GetAttribute
            Dim selector As String = webElement.Selector
            Return SafeInvoke(Function(core As SWWebView2Core) core.GetElementAttribute(selector, attr))
        End Function

        ''' <summary>设置元素属性（通过 IJSWebElement）</summary>
        Public Function SetAttribute(webElement As IJSWebElement, attributeName As String, attributeValue As String) As Boolean Implements ISWWebView2Controller.SetAttribute
            Dim selector As String = webElement.Selector
            Return SafeInvoke(Function(core As SWWebView2Core)
                              ' Both the attribute name and the value are escaped and
                              ' single-quoted. A missing element makes the script return false.
                              Dim res = core.ExecuteJS($"(function(){{ var el={GetElementJs(selector)}; if(!el) return false; el.setAttribute('{EscapeJS(attributeName)}','{EscapeJS(attributeValue)}'); return true; }})()")
                              Return res = "true"
                          End Function)
        End Function

        ''' <summary>检查元素是否可见（通过 IJSWebElement）</summary>
        Public Function IsVisible(webElement As IJSWebElement) As Boolean Implements ISWWebView2Controller.IsVisible
            Dim selector As String = webElement.Selector
            Return SafeInvoke(Function(core As SWWebView2Core)
                              ' Only the element's own computed display, visibility and opacity
                              ' are read. Zero size, a position outside the viewport and
                              ' display:none on an ancestor do not change the result.
                              Dim res = core.ExecuteJS($"(function(){{ var el={GetElementJs(selector)}; if(!el) return false; var s=window.getComputedStyle(el); return s.display!=='none' && s.visibility!=='hidden' && s.opacity!=='0'; }})()")
                              Return res = "true"
                          End Function)
        End Function

        ''' <summary>检查元素是否可用（通过 IJSWebElement）</summary>
        Public Function IsEnabled(webElement As IJSWebElement) As Boolean Implements ISWWebView2Controller.IsEnabled
            Dim selector As String = webElement.Selector
            Return SafeInvoke(Function(core As SWWebView2Core)
                              ' Elements without a disabled property, such as a div, give
                              ' !undefined, which is true, so they count as enabled.
                              Dim res = core.ExecuteJS($"(function(){{ var el={GetElementJs(selector)}; return el?!el.disabled:false; }})()")
                              Return res = "true"
                          End Function)
        End Function

        ''' <summary>检查复选框是否已勾选（通过 IJSWebElement）</summary>
        Public Function IsChecked(webElement As IJSWebElement) As Boolean Implements ISWWebView2Controller.IsChecked
            Dim selector As String = webElement.Selector
            Return SafeInvoke(Function(core As SWWebView2Core)
                              ' On elements without a checked property, checked is undefined, and
                              ' any output other than "true" gives False.
                              Dim res = core.ExecuteJS($"(function(){{ var el={GetElementJs(selector)}; return el?el.checked:false; }})()")
                              Return res = "true"
                          End Function)
        End Function

#End Region

        ' ==================== Selection/Text Selection ====================
#Region "Selection/Text Selection"

        ''' <summary>获取元素中的选中文本（通过 IJSWebElement）</summary>
        Public Function GetSelectedText(webElement As IJSWebElement) As String Implements ISWWebView2Controller.GetSelectedText
            Dim selector As String = webElement.Selector
            Return SafeInvoke(Function(core As SWWebView2Core) core.GetSelectedText(selector))
        End Function

#End Region

        ' ==================== Focus/Active Element ====================

        ''' <summary>激活元素：获得焦点并执行激活样式（通过 ActiveElement）
        ''' 模拟 focus 事件和鼠标激活样式
        ''' </summary>
#Region "Focus Active Element"

        Public Function ActivateElement(webElement As IJSWebElement) As IJSWebElement Implements ISWWebView2Controller.ActivateElement
            ' A Nothing webElement is allowed here through ?.; its Nothing selector is passed on
            ' to core.ActivateElement.
            Dim selector As String = webElement?.Selector
            ' 返回 body 的包装对象
            Return SafeInvoke(Function(core As SWWebView2Core) As IJSWebElement
                              Dim el = core.ActivateElement(selector)
                              ' Only whether core.ActivateElement returned Nothing matters here;
                              ' its result is not passed on.
                              If el Is Nothing Then
                                  Return Nothing
                              Else
                                  Return New SWWebElementJSWrapper(Me, "body")
                              End If
                          End Function)
        End Function

#End Region

        ' ==================== File Input ====================

        ''' <summary>设置文件输入元素的文件路径（file input element）</summary>
#Region "File Input"

        Public Function SetFileInputFile(webElement As IJSWebElement, filePath As String, Optional timeoutMs As Integer = 0) As Boolean Implements ISWWebView2Controller.SetFileInputFile
            Dim selector As String = webElement?.Selector
            ' filePath and timeoutMs are passed to the core unchanged, with timeoutMs defaulting
            ' to 0.
            Return SafeInvoke(Function(core As SWWebView2Core) core.SetFileInputFile(selector, filePath, timeoutMs))
        End Function

#End Region

#Region "Select Attribute"

        ''' <summary>选择 select 元素中的选项
        ''' selectBy: "text" 根据文本，"index" 根据索引，其他根据值
        ''' selectValue: 选择的值
        ''' </summary>
        Public Function SelectOption(webElement As IJSWebElement, selectBy As String, selectValue As String) As Boolean Implements ISWWebView2Controller.SelectOption
            Dim selector As String = webElement?.Selector
            Return SafeInvoke(Function(core As SWWebView2Core)
                              ' This prefix leaves the function body open. One branch below
                              ' appends its statement and the closing tail is added afterwards, so
                              ' all three parts must be joined before the script runs. A missing
                              ' element or a non-SELECT element returns false.
                              Dim js As String = $"(function(){{ var sel={GetElementJs(selector)}; if(!sel||sel.tagName!=='SELECT') return false; "

                              ' selectBy must not be Nothing. The comparison ignores case, so
                              ' "Text" acts like "text", and any other word, including "value",
                              ' falls to Case Else.
                              Select Case selectBy.ToLower()
                                  Case "text"
                                      ' Option text is compared exactly and the first match wins.
                                      ' With no match the selection is left as it was.
                                      js &= $"for(var i=0;i<sel.options.length;i++){{ if(sel.options[i].text==='{EscapeJS(selectValue)}'){{ sel.selectedIndex=i; break; }} }}"
                                  Case "index"
                                      ' parseInt turns the escaped text into an index, so "2"
                                      ' selects the third option.
                                      js &= $"sel.selectedIndex=parseInt('{EscapeJS(selectValue)}');"
                                  Case Else
                                      ' The option whose value equals the escaped string becomes
                                      ' selected.
                                      js &= $"sel.value='{EscapeJS(selectValue)}';"
                              End Select

                              ' change and input fire, and true is returned, for any SELECT
                              ' element, whether or not the selection actually changed.
                              js &= "sel.dispatchEvent(new Event('change',{bubbles:true})); sel.dispatchEvent(new Event('input',{bubbles:true})); return true; })()"

                              Dim res = core.ExecuteJS(js)
                              Return res = "true"
                          End Function)
        End Function

#End Region

        ' ==================== Checkbox/Radio Status ====================
#Region "Checkbox/Radio Status"

        ''' <summary>将复选框或单选框设为勾选</summary>
        Public Function SetChecked(webElement As IJSWebElement) As Boolean Implements ISWWebView2Controller.SetChecked
            Dim selector As String = webElement?.Selector
            Return SafeInvoke(Function(core As SWWebView2Core)
                              ' checked is set directly and only change fires, so click and input
                              ' handlers do not run. For a radio button the browser clears the
                              ' others in its group.
                              Dim res = core.ExecuteJS($"(function(){{ var el={GetElementJs(selector)}; if(!el) return false; el.checked=true; el.dispatchEvent(new Event('change',{{bubbles:true}})); return true; }})()")
                              Return res = "true"
                          End Function)
        End Function

        ''' <summary>取消复选框或单选框的勾选</summary>
        Public Function SetUnChecked(webElement As IJSWebElement) As Boolean Implements ISWWebView2Controller.SetUnChecked
            Dim selector As String = webElement?.Selector
            Return SafeInvoke(Function(core As SWWebView2Core)
                              ' Same as SetChecked, but it sets false, which for a radio button
                              ' can leave its group with nothing selected.
                              Dim res = core.ExecuteJS($"(function(){{ var el={GetElementJs(selector)}; if(!el) return false; el.checked=false; el.dispatchEvent(new Event('change',{{bubbles:true}})); return true; }})()")
                              Return res = "true"
                          End Function)
        End Function

#End Region


    End Class
End Namespace
