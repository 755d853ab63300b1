Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports VelreDex.CookieCOM
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Imports VelreDex.RegexCOM
Imports VelreDex.WebSocketClient
Imports Newtonsoft.Json
Imports VelreDex.SWWebView2
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Namespace SWWebView2
    Partial Public Class SWWebView2Controller
        Implements ISWWebView2Controller
#Region "COM可见公共方法——读取当前表格行数"
        ''' <summary>
        ''' 不依赖 ID，直接通过 DOM 实时统计当前页表体（tbody）内的行数
        ''' 行数包含所有数据行（每页行数统一，最后一页行数未知）
        ''' </summary>
        ''' <param name="xpath">xpath 定位不到时的备用 Table XPath，默认 body</param>
        ''' <returns>表格的中行数</returns>
        Public Function ReadTableRowCount(xpath As String) As Integer Implements ISWWebView2Controller.ReadTableRowCount
            Return SafeInvoke(Function(b)
                                  Dim tableJs As String = GetElementJs(xpath)
                                  ' 获取所有tbody tr，确保在tbody内（过滤thead的tr）
                                  Dim js As String = $"(function(){{ var tbl={tableJs}; if(!tbl) return 0; return tbl.querySelectorAll('tbody tr').length; }})()"
                                  ' The descendant query also counts rows of any table nested
                                  ' inside body cells.
                                  Dim result As String = b.ExecuteJS(js)
                                  Dim count As Integer = 0
                                  ' TryParse leaves 0 on non-numeric output. So 0 covers a missing
                                  ' table, an empty body and a failed script alike.
                                  Integer.TryParse(result, count)
                                  Return count
                              End Function)
        End Function

#End Region
#Region "COM可见公共方法——(不依赖ID)方式读取单元格文本"
        ''' <summary>
        ''' 不依赖 ID，按行列序号从 DOM 直接读取单元格文本
        ''' </summary>
        ''' <param name="tableXpath">xpath 定位不到时的备用 Table XPath，默认 table.dataGridView</param>
        ''' <param name="rowIndex">行索引（从 0 开始）</param>
        ''' <param name="colIndex">列索引（从 0 开始）</param>
        ''' <returns>单元格文本，失败返回空字符串</returns>
        Public Function ReadCellText(tableXpath As String, rowIndex As Integer, colIndex As Integer) As String Implements ISWWebView2Controller.ReadCellText
            Return SafeInvoke(Function(b)
                                  Dim tableJs As String = GetElementJs(tableXpath)
                                  ' The indexes are interpolated as integer literals. Only td
                                  ' cells are numbered, so a th inside a body row takes no column
                                  ' number: for <th>A</th><td>B</td>, colIndex 0 reads "B". An
                                  ' index past the end returns '', the same as an empty cell.
                                  Dim js As String = $"(function(){{ var tbl={tableJs}; if(!tbl) return ''; var rows=tbl.querySelectorAll('tbody tr'); if({rowIndex}>=rows.length) return ''; var cells=rows[{rowIndex}].querySelectorAll('td'); if({colIndex}>=cells.length) return ''; return cells[{colIndex}].innerText.trim(); }})()"
                                  Return b.ExecuteJS(js)
                              End Function)
        End Function

#End Region
#Region "COM可见公共方法——获取列名"
        ''' <summary>
        ''' 不依赖 ID，读取指定列的列名（取 thead 中对应位置的 th 文本）
        ''' </summary>
        ''' <param name="tableXpath">xpath 定位不到时的备用 Table Xpath ，默认从根开始查找</param>
        ''' <param name="colIndex">列索引（从 0 开始）</param>
        ''' <returns>列名文本，失败返回空字符串</returns>
        Public Function GetColumnName(tableXpath As String, colIndex As Integer) As String Implements ISWWebView2Controller.GetColumnName
            Return SafeInvoke(Function(b)
                                  Dim tableJs As String = GetElementJs(tableXpath)
                                  ' Header cells from every thead row are numbered as one
                                  ' sequence. With two header rows of three cells each, colIndex 3
                                  ' reads the first cell of the second row.
                                  Dim js As String = $"(function(){{ var tbl={tableJs}; if(!tbl) return ''; var ths=tbl.querySelectorAll('thead th, thead td'); if({colIndex}>=ths.length) return ''; return ths[{colIndex}].innerText.trim(); }})()"
                                  Return b.ExecuteJS(js)
                              End Function)

        End Function
#End Region
#Region "COM可见公共方法——获取指定列的所有文本"
        ''' <summary>
        ''' 获取表格指定列的所有单元格文本
        ''' </summary>
        ''' <param name="tableXpath">xpath 定位不到时的备用 Table Xpath ，默认从根开始查找</param>
        ''' <param name="includeHeader">是否包含表头列名</param>
        ''' <param name="colIndex">列索引（从 0 开始）</param>
        ''' <returns>文本列表，失败返回 null</returns>
        Public Function GetColumnNames(tableXpath As String, includeHeader As Boolean, colIndex As Integer) As ListCOM.ListCOM Implements ISWWebView2Controller.GetColumnNames
            Return SafeInvoke(Function(b)
                                  ' A missing table yields the string '[]', which converts to an
                                  ' empty list.
                                  Dim js As String = "(function(){ var tbl=" & GetElementJs(tableXpath) & "; if(!tbl) return '[]'; var vals=[]; "
                                  ' 先取表头列名
                                  If includeHeader Then js = js & "var ths=tbl.querySelectorAll('thead th, thead td'); if(" & colIndex & "<ths.length) vals.push(ths[" & colIndex & "].innerText.trim()); "
                                  ' Rows with fewer than colIndex+1 cells are skipped, so list
                                  ' positions stop lining up with row numbers once any row is
                                  ' short. The header text, when requested, is always first.
                                  js = js & "var rows=tbl.querySelectorAll('tbody tr'); for(var i=0;i<rows.length;i++){ var cells=rows[i].querySelectorAll('td'); if(" & colIndex & "<cells.length) vals.push(cells[" & colIndex & "].innerText.trim()); } return JSON.stringify(vals); })()"
                                  Dim sv As String = b.ExecuteJS(js)

                                  ' 返回ListCOM 所以需要转换
                                  Return b.JsonToListCOM(sv)
                              End Function)
        End Function
#End Region
#Region "表单操作——获取可下拉选项内容的控件值"
        ''' <summary>
        ''' 读取下拉选择控件（可输入型或不可输入型）的文本内容。
        ''' 先通过 GetDefaultSelector 解析出具体控件的 CSS selector，
        ''' 再按控件类型分别读取文本：
        '''   1. 第一种不可输入型下拉（xpath 指向 div 容器且无 input）：
        '''      直接取容器的 innerText。
        '''   2. 第二种可输入型下拉（xpath 指向具有选择类 class 的 span 触发器）：
        '''      找到 span 所在的 td，再在其同级或父级的下拉面板 layui-anim div 中，
        '''      用输入框的 value 精确匹配对应选项的 innerText。匹配趋势是通过 GetDefaultSelector 的默认类名列表判断。
        '''   3. 其他输入/选择类控件（input / select / textarea）：
        '''      优先取 value，为空时再取 placeholder。
        ''' 执行 JS 前若指定了 waitMs 等待时间，会先等待元素出现。
        ''' </summary>
        ''' <param name="xpath">原始 XPath（唯一定位规则，不做修改）</param>
        ''' <param name="iframeUrl">iframe URL 关键字，用于直接进入指定 iframe</param>
        ''' <param name="shadowRootId">Shadow Root 宿主元素 ID</param>
        ''' <param name="childIndex">子级层级 [1,5]</param>
        ''' <param name="parentIndex">父级向上查找层数 [1,5]</param>
        ''' <param name="fullText">完整文本包含匹配，如果有""的话就要注意aria-label限制</param>
        ''' <param name="waitMs">最长等待毫秒数（默认 3000，0=不等待）</param>
        ''' <param name="newXpath">备用 XPath，主路把radio下的data-list，往上找一个div下的层级“../../../../../div”，若有多个div则在后面添加[1,3]</param>
        ''' <returns>元素的选项内容(innerText)，未读到时返回空字符串</returns>
        Function readSelector(xpath As String, iframeUrl As String, shadowRootId As Integer, childIndex As Integer, parentIndex As Integer, fullText As String, waitMs As Integer, newXpath As String) As String Implements ISWWebView2Controller.readSelector
            Return SafeInvoke(Function(b) b.GetSel(xpath, iframeUrl, shadowRootId, childIndex, parentIndex, fullText, waitMs, newXpath))
        End Function
#End Region
#Region "COM可见公共方法——JSON解析为ComMap"
        ''' <summary>
        ''' 将 JSON 解析为 COM 可见的 ComMap（DictionaryCOM）对象。
        ''' </summary>
        ''' <param name="script">要解析的 JSON 内容</param>
        ''' <returns>解析后的 ComMap 对象</returns>
        Public Function JsonToComMap(script As String) As DictionaryCOM.DictionaryCOM Implements ISWWebView2Controller.JsonToComMap
            Return SafeInvoke(Function(b) b.JsonToDictionaryCOM(script))
        End Function
#End Region
#Region "COM可见公共方法——执行JS并返回ComMap list"
        ''' <summary>
        ''' 执行 JavaScript 脚本，将返回的 JSON 数组解析为 COM 可见的 ComMap List。
        ''' </summary>
        ''' <param name="script">要执行的 JS 脚本，返回值应为 JSON 数组字符串</param>
        ''' <param name="args">脚本参数，可为空</param>
        ''' <param name="returnsJson">脚本是否直接返回 JSON，默认 True</param>
        ''' <returns>解析后的 ComMap 列表对象</returns>
        Function JsonToComMapList(script As String, Optional args As Object = Nothing, Optional returnsJson As Boolean = True) As Object Implements ISWWebView2Controller.JsonToComMapList
            ' args defaults to Nothing and returnsJson to True, so a bare script call expects a
            ' JSON array back.
            Return (SafeInvoke(Function(b) b.ExecuteScriptToDicListCOM(script, args, returnsJson)))

        End Function
#End Region
#Region "COM可见公共方法——执行JS并返回当前页面DOM的SessionStorage，返回ComMap list"
        Function getSessionStorageComMapList() As Object Implements ISWWebView2Controller.getSessionStorageComMapList
            Return SafeInvoke(Function(b)
                                  ' Each entry becomes a one-key object, so the result is a list
                                  ' of single-entry maps in sessionStorage.key index order.
                                  Dim script As String = "return JSON.stringify(Array.from({ length: sessionStorage.length }, (_, i) => {
    const key = sessionStorage.key(i);
    const value = sessionStorage.getItem(key);
    return { [key]: value };
}));"
                                  Return ExecuteScriptToDicListCOM(script, Nothing, False)
                              End Function)
        End Function

#End Region
#Region "COM可见公共方法——执行JS并返回当前页面DOM的LocalStorage，返回ComMap list"
        ''' <summary>
        ''' 获取当前页面 DOM 中所有 Local Storage 的内容
        ''' </summary>
        ''' <returns>ComMap list Local Storage</returns>
        Function getLocalStorageComMapList() As Object Implements ISWWebView2Controller.getLocalStorageComMapList
            Return SafeInvoke(Function(b)
                                  ' Same shape as the session storage list: one single-entry map
                                  ' per key, in Object.keys order.
                                  Dim script As String = "return JSON.stringify(Object.keys(localStorage).map(key => ({ [key]: localStorage.getItem(key) })));"
                                  Return ExecuteScriptToDicListCOM(script, Nothing, False)
                              End Function)
        End Function
#End Region
#Region "新增COM可见公共方法——纯 XHR 异步获取资源"
        ''' <summary>
        ''' 纯 XHR 方式获取资源。
        ''' 回调只在 XHR 成功时触发，失败时直接失败，不做隐藏表单回退。
        ''' 调用方式：
        '''   方式1（仅URL，自动POST）：FetchByXHR("https://example.com/api")
        '''   方式2（仅data，自动GET + 字符串字典序排序）：FetchByXHR("", "page=1&limit=10")
        '''   方式3（完整调用，kwargs合并到body排序）：FetchByXHR(url, "GET", "page=1", null, {"t":"2024"})
        '''   方式4（data为字典，自动排序拼接）：FetchByXHR(url, , , , dictObj)
        ''' </summary>
        Function FetchByXHR(url As String, Optional method As String = "", Optional data As String = "",
                    Optional referer As String = "", Optional kwargs As Object = Nothing,
                    Optional expectResponseType As String = "html", Optional waitTime As Integer = Nothing) As String Implements ISWWebView2Controller.FetchByXHR
            ' waitTime is declared with a default of Nothing, which for an Integer in Visual Basic
            ' is 0. Neither it nor expectResponseType has a place in the core's request, which
            ' returns the response text.
            ' kwargs are body fields (方式3/4 above): they follow data as key=value pairs in key order.
            If kwargs IsNot Nothing Then
                For Each p In Newtonsoft.Json.Linq.JObject.Parse(JsonConvert.SerializeObject(kwargs)).Properties().OrderBy(Function(x) x.Name, StringComparer.Ordinal)
                    data &= If(String.IsNullOrEmpty(data), "", "&") & Uri.EscapeDataString(p.Name) & "=" & Uri.EscapeDataString(p.Value.ToString())
                Next
            End If
            Return SafeInvoke(Function(b)
                                  ' The browser drops a Referer set on the XHR itself, so it goes out as an
                                  ' extra header of the page for this one request.
                                  If Not String.IsNullOrEmpty(referer) Then b.SendCommandSync("Network.setExtraHTTPHeaders", New Newtonsoft.Json.Linq.JObject From {{"headers", New Newtonsoft.Json.Linq.JObject From {{"Referer", referer}}}}, 3000)
                                  Try
                                      Return b.FetchByXHR(url, method, data)
                                  Finally
                                      If Not String.IsNullOrEmpty(referer) Then b.SendCommandSync("Network.setExtraHTTPHeaders", New Newtonsoft.Json.Linq.JObject From {{"headers", New Newtonsoft.Json.Linq.JObject()}}, 3000)
                                  End Try
                              End Function)
        End Function
#End Region
#Region "COM可见公共方法——滚动浏览器"
        ''' <summary>
        ''' 滚动到指定元素或页面坐标
        ''' </summary>
        ''' <param name="elementXpath">元素 XPath，为空时滚动整页</param>
        ''' <param name="smoothy">是否平滑滚动，默认 True</param>
        ''' <param name="leftX">横向偏移（仅在 elementXpath 为空时生效）</param>
        ''' <param name="topY">纵向偏移（仅在 elementXpath 为空时生效）</param>
        ''' <returns>成功返回 True，失败返回 False</returns>
        Public Function scroll(elementXpath As String, smoothy As Boolean, leftX As Integer, topY As Integer) As Boolean Implements ISWWebView2Controller.scroll
            Return SafeInvoke(Function(b)
                                  ' "instant" jumps without animation. With "smooth" the browser
                                  ' animates asynchronously, so the True returned only means the
                                  ' scroll was started, not that it has finished.
                                  Dim behavior As String = If(smoothy, "smooth", "instant")
                                  If Not String.IsNullOrEmpty(elementXpath) Then
                                      ' block 'center' puts the element in the vertical middle of
                                      ' the viewport. A missing element returns false without
                                      ' scrolling.
                                      Dim js As String = $"(function(){{ var el={GetElementJs(elementXpath)}; if(!el) return false; el.scrollIntoView({{behavior:'{behavior}',block:'center'}}); return true; }})()"
                                      Dim res As String = b.ExecuteJS(js)
                                      ' Only the exact text "true" from ExecuteJS counts as
                                      ' success.
                                      Return res = "true"
                                  Else
                                      ' window.scrollTo takes absolute page coordinates. So leftX
                                      ' and topY are positions rather than offsets from the
                                      ' current scroll, and 0,0 returns to the top left.
                                      Dim js As String = $"(function(){{ window.scrollTo({{left:{leftX},top:{topY},behavior:'{behavior}'}}); return true; }})()"
                                      Dim res As String = b.ExecuteJS(js)
                                      Return res = "true"
                                  End If
                              End Function)
        End Function

#End Region
#Region "COM可见公共方法——执行顶层js"
        Function executeTopJS(script As String) As String Implements ISWWebView2Controller.executeTopJS
            Return SafeInvoke(Function(b) b.ExecuteTopJS(script))
        End Function

        ''' <summary>
        ''' Same call as executeTopJS; both COM names reach ExecuteTopJS.
        ''' </summary>
        Function executeTopScript(script As String) As String Implements ISWWebView2Controller.executeTopScript
            Return SafeInvoke(Function(b) b.ExecuteTopJS(script))
        End Function
#End Region
#Region "基于sw的id和pass实现SW登陆，登陆到表单DOM"
        Function getLauchFormId(id As String, pass As String, msg As String, needLoginQuery As Boolean, Optional waitDialogIncludeXpath As String = "") As Boolean Implements ISWWebView2Controller.getLauchFormId

            ' The login chain (SwLoginChainStartEmbed) belongs to SWWebView2Form, not to the browser
            ' object; SwEmbedRunLoginChain starts it and waits for its outcome, as SwLogin does. It
            ' logs in on the current page; its 60 s limit is fixed in the chain rather than taken
            ' from the caller, and needLoginQuery opens the query entry of the sidebar afterwards.
            ' True is returned only when the chain reports success.
            Return SwEmbedRunLoginChain("", pass, needLoginQuery, "报关数据查询", 150)
        End Function
#End Region
#Region "基于CSS xpath获取css"
        Public Function getCssSelector(xpath As String) As String Implements ISWWebView2Controller.getCssSelector
            Return SafeInvoke(Function(b)
                                  Dim safeXpath = JsonConvert.ToString(xpath)  ' 用 Newtonsoft 转义引号
                                  ' The parameter is used as a CSS selector for querySelector, not
                                  ' as an XPath. JsonConvert.ToString wraps it in a quoted,
                                  ' escaped JavaScript string, so quotes in the selector cannot
                                  ' break the script. index and indexOfType are 1-based, matching
                                  ' :nth-child and :nth-of-type. For siblings div, span, div with
                                  ' the element being the last div, the result is index 3,
                                  ' indexOfType 2, sameTypeCount 2, totalSiblings 3. A missing
                                  ' element, or one without a parent, gives '{}'. A selector that
                                  ' querySelector rejects gives an object holding the error
                                  ' message.
                                  Dim js As String = " (function() { try { var el = document.querySelector(" & safeXpath & "); if (!el || !el.parentNode) return '{}'; var children = el.parentNode.children; var tagName = el.tagName; var index = 0, indexOfType = 0, sameTypeCount = 0; for (var i = 0; i < children.length; i++) { if (children[i] === el) index = i + 1; if (children[i].tagName === tagName) { sameTypeCount++; if (children[i] === el) indexOfType = sameTypeCount; } } return JSON.stringify({index:index,indexOfType:indexOfType,tagName:tagName,totalSiblings:children.length,sameTypeCount:sameTypeCount}); } catch(e) { return JSON.stringify({error:e.message}); } })()"
                                  Return b.ExecuteJS(js)
                              End Function)
        End Function
#End Region
#Region "COM可见公共方法——读取元素值"
        Public Function readElementValueDefaultSelector(readyEl As String, iframeUrl As String, shadowRootId As Integer, childIndex As Integer, parentIndex As Integer, fullText As String, waitMs As Integer, newXpath As String) As String Implements ISWWebView2Controller.readElementValueDefaultSelector
            ' Captured by the lambda and converted to Single for WaitForElement. A value of 0 or
            ' less skips the element wait.
            Dim waitTimeout As Single = waitMs
            Return SafeInvoke(Function(b)
                                  ' waitMs is passed to GetDefaultSelector as well as to the
                                  ' element wait below, so the two waits can add up. An empty
                                  ' selector returns "" before any element wait.
                                  Dim selector As String = b.GetDefaultSelector(readyEl, iframeUrl, shadowRootId, childIndex, parentIndex, fullText, waitMs, newXpath)
                                  If String.IsNullOrEmpty(selector) Then Return ""
                                  ' The outcome of WaitForElement is not checked. After a timeout
                                  ' the read still runs and returns "" when nothing matches.
                                  If waitTimeout > 0 Then b.WaitForElement(selector, waitTimeout, "", 100, 0, "and或or")
                                  ' The read goes through jQuery, so it depends on $ being defined
                                  ' by the page. Only the first match is read. val() is tried
                                  ' before text(), so a field with an empty value falls back to
                                  ' its text.
                                  Dim js As String =
    "(function(){ var el=$(" & Newtonsoft.Json.JsonConvert.ToString(selector) & ").eq(0); if(!el.length) return ''; return (el.val() || el.text() || ''); })()"

                                  Dim r = b.ExecuteJS(js)

                                  Return r
                              End Function)
        End Function
#End Region

#Region "COM可见公共方法——将 ComMap 的 JSON 序列化字符串批量赋值到页面上的表单元素"
        ''' <summary>
        ''' 将字典(ComMap)的JSON序列化字符串批量赋值到页面上的表单元素。
        ''' 字典json序列化结果，key=跳转CSS路径，value=录入值，如：{"#userName": "admin","#age": 18}
        ''' </summary>
        ''' <param name="comMapSerialized">大字典序列化结果，key=跳转CSS路径，value=录入值，如：{"#userName": "admin","#age": 18}</param>
        ''' <param name="triggerEvent">赋值后是否派发 input/change 事件，默认 False</param>
        ''' <returns>实际赋值成功的元素数量，失败返回 -1</returns>
        Function assignEleBySerialize(comMapSerialized As Object, triggerEvent As Boolean) As Integer Implements ISWWebView2Controller.assignEleBySerialize
            Return SafeInvoke(Function(b)
                                  Dim json As String = b.SerializeComMapJson(comMapSerialized)
                                  ' Null, empty and "{}" return 0 without touching the page. So 0
                                  ' can mean either nothing to assign or no selector matched.
                                  If String.IsNullOrEmpty(json) OrElse json = "null" OrElse json = "{}" Then Return 0

                                  ' 是否派发 input/change 事件
                                  Dim triggerExpr As String = If(triggerEvent, "true", "false")

                                  ' The map is spliced in as a JavaScript object literal, which
                                  ' works because a JSON object is a valid expression. Each
                                  ' matched key counts once, whether or not the page accepts the
                                  ' value. Checkboxes and radios are checked only for boolean true
                                  ' or the strings 'true' and '1'. For example, {"#agree":1}
                                  ' leaves the box unchecked, because the number 1 is not the
                                  ' string '1'. An exception partway, such as an invalid selector,
                                  ' returns -1, but elements set before it keep their new values.
                                  ' Events are input then change, both bubbling, so listeners on
                                  ' ancestors also see them.
                                  Dim js As String =
            "(function(){try{ var map=" & json & "; var trig=" & triggerExpr & "; var n=0;for(var k in map){ if(!map.hasOwnProperty(k))continue; var el=document.querySelector(k); if(!el)continue; var tag=el.tagName.toLowerCase(); var t=(el.getAttribute('type')||'').toLowerCase(); if(t==='checkbox'||t==='radio'){ el.checked=(map[k]===true||map[k]==='true'||map[k]==='1'); } else { el.value=map[k]; } if(trig){ el.dispatchEvent(new Event('input',{bubbles:true})); el.dispatchEvent(new Event('change',{bubbles:true})); } n++; } return String(n);}catch(e){return '-1';}})()"

                                  Dim result As String = b.ExecuteJS(js)
                                  Dim count As Integer = 0
                                  ' A non-numeric result leaves count at 0. "-1" parses, so the
                                  ' script's failure code passes through unchanged.
                                  Integer.TryParse(result, count)
                                  Return count
                              End Function)
        End Function
#End Region
#Region "COM可见公共方法——获取容器内有文本输入的节点"
        ''' <summary>
        ''' 获取容器内所有有文本输入的节点，自动去重（文本相同且有上下级关系时只保留最内层）。
        ''' 无有效文本时返回空数组 []。
        ''' </summary>
        ''' <param name="filterDuplicated">是否过滤重复文本（包含/相同），默认 0=关闭 1=开启</param>
        ''' <returns>文本 ComList（空数组表示未找到）</returns>
        Function getContainerTextListCOM(filterDuplicated As Boolean, Optional containerCss As String = "") As ListCOM.ListCOM Implements ISWWebView2Controller.getContainerTextListCOM
            Return SafeInvoke(Function(b)
                                  Dim flag As String = If(filterDuplicated, "1", "0")

                                  ' An element is skipped when its own computed style is display
                                  ' none or visibility hidden. An element whose direct child has
                                  ' exactly the same trimmed text is dropped, so only the inner
                                  ' one is kept: <div><span>Total</span></div> yields "Total"
                                  ' once. Only direct children are compared, so a parent whose
                                  ' text combines several children is still listed beside them.
                                  ' Form fields contribute their value instead of innerText. With
                                  ' the flag on, later exact repeats are dropped and the first in
                                  ' document order wins; partial matches are not filtered. An
                                  ' empty containerCss falls back to body. A missing container or
                                  ' any exception gives '[]'.
                                  Dim js As String =
            "(function(){try{ var c=document.querySelector(" & Newtonsoft.Json.JsonConvert.ToString(If(String.IsNullOrEmpty(containerCss), "body", containerCss)) & "); if(!c) return '[]'; var seen={}; var out=[]; var els=c.querySelectorAll('*'); for(var i=0;i<els.length;i++){ var el=els[i]; var st=window.getComputedStyle(el); if(st.display==='none'||st.visibility==='hidden') continue; var tag=el.tagName.toLowerCase(); var t=''; if(tag==='input'||tag==='textarea'||tag==='select'){ t=el.value||''; } else { t=el.innerText||''; } t=t.trim(); if(!t) continue; var kids=el.children; var dup=false; for(var j=0;j<kids.length;j++){ if(kids[j].innerText && kids[j].innerText.trim()===t){ dup=true; break; } } if(dup) continue; if(" & flag & "){ if(seen[t]) continue; seen[t]=1; } out.push(t); } return JSON.stringify(out); }catch(e){ return '[]'; }})()"

                                  Dim result As String = b.ExecuteJS(js)

                                  ' A '[]' result becomes an empty list, so no match and a script
                                  ' error look the same to the caller.
                                  Return b.JsonToListCOM(result)
                              End Function)
        End Function
#End Region
#Region "下载相关"
        ''' <summary>
        ''' 设置下载文件的保存路径
        ''' </summary>
        ''' <param name="downloadPath">下载文件保存的 D 盘路径，例如 "D:\2026-3-6"</param>
        ''' <returns>成功返回 True，失败返回 False</returns>
        Public Function SetDownloadPath(downloadPath As String) As Boolean Implements ISWWebView2Controller.SetDownloadPath
            Return SafeInvoke(Function(b)
                                  ' CreateDirectory creates missing parent folders and does
                                  ' nothing if the folder already exists. Invalid or inaccessible
                                  ' paths throw, and the Catch records the message in _lastError.
                                  Try
                                      ' Null and empty are rejected here, before CreateDirectory,
                                      ' which would throw on them.
                                      If String.IsNullOrEmpty(downloadPath) Then
                                          _lastError = "路径不能为空"
                                          Return False
                                      End If

                                      ' 创建目录（如果不存在）
                                      Directory.CreateDirectory(downloadPath)

                                      ' 设置 WebView2 核心下载路径
                                      b.Core.Profile.DefaultDownloadFolderPath = downloadPath

                                      ' 使用 CDP 设置下载行为
                                      ' 注意：路径中的反斜杠需要转义
                                      Dim escapedPath As String = downloadPath.Replace("\", "\\")
                                      ' Only backslashes need escaping in this JSON, because a
                                      ' double quote cannot appear in a Windows path. For example,
                                      ' D:\dl becomes "D:\\dl" inside the parameters.
                                      Dim jsonParams As String = $"{{""behavior"":""allow"",""downloadPath"":""{escapedPath}""}}"
                                      ' The CDP result is not inspected, so True is returned once
                                      ' the call returns without an exception. The profile folder
                                      ' is set first, so it stays changed even if this call
                                      ' throws.
                                      b.CallCdp("Browser.setDownloadBehavior", jsonParams)

                                      _lastResult = "下载路径已设置为: " & downloadPath
                                      Return True
                                  Catch ex As Exception
                                      _lastError = "设置下载路径失败: " & ex.Message
                                      Return False
                                  End Try
                              End Function)

        End Function
#End Region
    End Class
End Namespace
