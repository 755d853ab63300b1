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
#Region "COM可见公共方法——当前表单ID"
        ''' <summary>
        ''' 获取当前表单（div.yi-dialog）的 ID
        ''' 查找逻辑：
        '''   1. 优先用 xpath 定位 div.yi-dialog 元素
        '''   2. 取该元素的 ID，若有 ID 则直接返回
        '''   3. 若 div 本身无 ID，则在该 div 内查找 form 元素，返回其 ID
        ''' </summary>
        ''' <param name="xpath">定位 div.yi-dialog 的 XPath，为空时使用默认路径</param>
        ''' <param name="formXpath">xpath 失效时的备用 div.yi-dialog XPath</param>
        ''' <param name="maxRetry">最大重试次数，默认 3</param>
        ''' <returns>form 元素的 ID（取自 div.yi-dialog 内嵌的 form），未找到时返回空字符串</returns>
        Public Function CurrentFormId(
            xpath As String,
            formXpath As String,
            maxRetry As Integer
        ) As String Implements ISWWebView2Controller.CurrentFormId
            ' Every COM method runs its work inside SafeInvoke, which passes the browser object b
            ' to the lambda.
            Return SafeInvoke(Function(b) b.CurrentFormId(xpath, formXpath, maxRetry))
        End Function

#End Region
#Region "COM可见公共方法——当前表格ID"
        ''' <summary>
        ''' 获取当前表格（table.dataGridView）的 ID
        ''' </summary>
        ''' <param name="xpath">定位 table.dataGridView 的 XPath，为空时使用默认路径</param>
        ''' <param name="htmlXpath">xpath 失效时的备用 XPath</param>
        ''' <param name="maxRetry">最大重试次数，默认 3</param>
        ''' <returns>成功返回表格的 ID，失败返回空字符串</returns>
        Public Function CurrentTableId(
            xpath As String,
            htmlXpath As String,
            maxRetry As Integer
        ) As String Implements ISWWebView2Controller.CurrentTableId
            Return SafeInvoke(Function(b) b.CurrentTableId(xpath, htmlXpath, maxRetry))

        End Function

#End Region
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
        Public Function GetColumnNames(tableXpath As String, includeHeader As Boolean, colIndex As Integer) As ListCOM Implements ISWWebView2Controller.GetColumnNames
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
#Region "COM可见公共方法——获取Cookie"
        ''' <summary>
        ''' 根据名称获取 Cookie 值
        ''' 使用 CDP Network.getCookies 查询
        ''' </summary>
        ''' <param name="name">Cookie 名称</param>
        ''' <returns>Cookie 值，未找到返回空字符串</returns>
        Function GetCookie(name As String) As String Implements ISWWebView2Controller.GetCookie
            Return SafeInvoke(Function(b) b.GetCookie(name))
        End Function

        ''' <summary>
        ''' 设置 Cookie
        ''' </summary>
        ''' <param name="name">Cookie 名称</param>
        ''' <param name="value">Cookie 值</param>
        ''' <param name="domain">域名（可选，默认使用当前域名）</param>
        ''' <param name="path">路径（可选，默认 /）</param>
        ''' <param name="expires">过期时间（可选，默认 0 表示会话级 Cookie）</param>
        ''' <returns>成功返回 True，失败返回 False</returns>
        Function SetCookie(name As String, value As String, domain As String, path As String, expires As Double) As Boolean Implements ISWWebView2Controller.SetCookie
            Return SafeInvoke(Function(b) b.SetCookie(name, value, domain, path, expires))
        End Function

        ''' <summary>
        ''' 删除指定名称的 Cookie（也可删所有）
        ''' </summary>
        ''' <param name="name">要删除的 Cookie 名称，为空则删除所有</param>
        ''' <param name="domain">限定域名（可选）</param>
        ''' <param name="path">限定路径（可选）</param>
        ''' <returns>成功返回 True，失败返回 False</returns>
        Function DeleteCookie(name As String, domain As String, path As String) As Boolean Implements ISWWebView2Controller.DeleteCookie
            Return SafeInvoke(Function(b) b.DeleteCookie(name, domain, path))
        End Function
#End Region
#Region "COM可见公共方法——获取截图，返回base64编码"
        ''' <summary>
        ''' 截取 WebView2 页面，并根据 filepath 尾缀将截图保存为图片、PDF 或 MHTML 文件。
        ''' filepath 为空时增加到base64编码字符串（截图）、整页 HTML、单文件（PDF 或 MHTML）。
        ''' </summary>
        ''' <param name="filepath">目标文件的绝对路径。为空字符串时增加到base64编码字符串（截图）、整页 HTML字符串、单文件（PDF 或 MHTML）</param>
        ''' <returns>执行结果字符串</returns>
        Function GetScreenshot(filepath As String) As String Implements ISWWebView2Controller.GetScreenshot
            Return SafeInvoke(Function(b) b.GetScreenshot(filepath))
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
#Region "COM可见公共方法——获取字段selector"
        ''' <summary>
        ''' 获取字段selector
        ''' </summary>
        ''' <param name="ready">ready评分元素selector</param>
        ''' <param name="iframeUrl">iframe URL</param>
        ''' <param name="shadowRootId">日期时间选择控件id</param>
        ''' <param name="childIndex">子级筛选 [1,5]（0=不筛选）</param>
        ''' <param name="parentIndex">父级筛选 [1,5]（0=不筛选）</param>
        ''' <param name="fullText">完整文本匹配关键词</param>
        ''' <param name="waitMs">最长等待时间(毫秒内，0=不等待)</param>
        ''' <param name="newXpath">行内新 xpath（格式：xpath/new_xpath_content[n...]，可指定局部位置筛选，0=不指定，可用）</param>
        ''' <returns>成功返回selector，失败返回空</returns>
        Public Function getDefaultSelector(ready As String, iframeURl As String, shadowRootId As Integer, childIndex As Integer, parentIndex As Integer, fullText As String, waitMs As Integer, newXpath As String) As String Implements ISWWebView2Controller.getDefaultSelector
            Return SafeInvoke(Function(b) b.GetDefaultSelector(ready, iframeURl, shadowRootId, childIndex, parentIndex, fullText, waitMs, newXpath))
        End Function
#End Region
#Region "COM可见公共方法——获取字段名对应xpath在表格中的列序号"
        ''' <summary>
        ''' 获取字段名对应xpath在表格中的列序号
        ''' </summary>
        ''' <param name="fieldXpath">字段 XPath</param>
        ''' <param name="tableXpath">表格 XPath</param>
        ''' <returns>列序号</returns>
        Public Function getColumnIndex(fieldXpath As String, tableXpath As String) As Integer Implements ISWWebView2Controller.getColumnIndex
            Return SafeInvoke(Function(b) b.GetColumnIndex(fieldXpath, tableXpath))
        End Function
#End Region
#Region "COM可见公共方法——清理文本"
        ''' <summary>
        ''' 清理文本内容
        ''' </summary>
        ''' <param name="rawText">原始文本</param>
        ''' <param name="clearType">清理类型</param>
        ''' <param name="customClearStrList">自定义字符串/正则表达式，英文逗号分隔，双杠号分隔正则表达式</param>
        ''' <returns>成功返回清除后文本，失败返回空(可查询历史错误）</returns>
        Public Function cleanText(rawText As String, clearType As Integer, customClearStrList As String) As String Implements ISWWebView2Controller.cleanText
            Return SafeInvoke(Function(b) b.CleanText(rawText, clearType, customClearStrList))
        End Function
#End Region
#Region "COM可见公共方法——JSON解析为ComMap"
        ''' <summary>
        ''' 将 JSON 解析为 COM 可见的 ComMap（DictionaryCOM）对象。
        ''' </summary>
        ''' <param name="script">要解析的 JSON 内容</param>
        ''' <returns>解析后的 ComMap 对象</returns>
        Public Function JsonToComMap(script As String) As DictionaryCOM Implements ISWWebView2Controller.JsonToComMap
            Return SafeInvoke(Function(b) b.JsonParseToVba(script))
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
#Region "COM可见公共方法——CDP调用"
        ''' <summary>
        ''' 调用 Chrome DevTools Protocol（CDP）命令。
        ''' 通过底层的 WebView2/Chrome 内核发送 CDP 命令，实现浏览器级别的控制，
        ''' 如Browser.setDownloadBehavior设置下载选项
        ''' 例如设置下载行为：callCdp("Browser.setDownloadBehavior", jsonToString({"downloadPath":"c:/test","behavior": "allow"}))
        ''' </summary>
        ''' <param name="commandName">CDP 命令名称，例如 "Browser.setDownloadBehavior"</param>
        ''' <param name="commandParams">CDP 命令参数，JSON 格式字符串</param>
        ''' <returns>CDP 命令执行结果，JSON 格式字符串； 失败返回空</returns>
        Function callCdp(commandName As String, commandParams As String) As String Implements ISWWebView2Controller.callCdp
            Return SafeInvoke(Function(b) b.CallCdp(commandName, commandParams))
        End Function
#End Region
#Region "COM可见公共方法——执行JS并返回当前页面DOM的SessionStorage，返回ComMap list"
        Function getSessionStorageComMapList() As Object Implements ISWWebView2Controller.getSessionStorageComMapList
            Return SafeInvoke(Function(b)
                                  ' Each entry becomes a one-key object, so the result is a list
                                  ' of single-entry maps in sessionStorage.key index order.
                                  Dim script As String = "copy(Array.from({ length: sessionStorage.length }, (_, i) => {
    const key = sessionStorage.key(i);
    const value = sessionStorage.getItem(key);
    return { [key]: value };
}));return '';"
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
                                  Dim script As String = "copy(Object.keys(localStorage).map(key => ({ [key]: localStorage.getItem(key) })));return true;"
                                  Return ExecuteScriptToDicListCOM(script, Nothing, False)
                              End Function)
        End Function
#End Region
#Region "COM可见公共方法——HTTP请求"
        ''' <summary>
        ''' 在浏览器环境中发起 HTTP 请求
        ''' 优先使用 fetch，失败后尝试 XHR，再失败改用隐藏表单提交
        ''' </summary>
        ''' <param name="httpUrl">请求 URL</param>
        ''' <param name="method">请求方法：GET / POST / PUT / DELETE / PATCH 等，默认 GET</param>
        ''' <param name="headers">请求头，JSON 字符串格式，如：{"Content-Type":"application/json","Authorization":"Bearer xxx"}，可为空</param>
        ''' <param name="referer">Referer URL，模拟从哪个页面跳转，可为空</param>
        ''' <param name="body">请求体（JSON / form-data），GET 时忽略，可为空</param>
        ''' <param name="expectResponseType">期望的响应类型：0=自动判断（成功用JSON，失败用HTML），1-16=指定类型（见ResponseDataType枚举），默认16(html)</param>
        ''' <param name="nest">是否嵌套请求（最多一层），默认 false</param>
        ''' <returns>响应 ComMap，包含 success(Boolean) 和 request(请求状态CDP-Code)、responseData(响应数据) 三个键</returns>
        Public Function httpRequest(httpUrl As String, method As String, headers As String, referer As String, body As Object, expectResponseType As Integer, nest As Boolean) As Object Implements ISWWebView2Controller.httpRequest
            Return SafeInvoke(Function(b) b.HttpRequest(httpUrl, method, headers, referer, body, expectResponseType, nest))
        End Function
#End Region
#Region "COM可见公共方法——HTTP GET 请求"
        Public Function httpGet(getUrl As String, waitMs As Integer) As String Implements ISWWebView2Controller.httpGet
            Return SafeInvoke(Function(b) b.HttpGet(getUrl, waitMs))
        End Function
#End Region
#Region "COM可见公共方法——HTTP POST 请求"
        Public Function httpPost(postUrl As String, referer As String, body As String, waitMs As Integer) As String Implements ISWWebView2Controller.httpPost
            Return SafeInvoke(Function(b) b.HttpPost(postUrl, referer, body, waitMs))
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
            ' is 0.
            Return SafeInvoke(Function(b) b.FetchByXHR(url, method, data, kwargs, expectResponseType, waitTime))
        End Function
#End Region
#Region "COM可见公共方法——异步获取内容"
        Public Function fastDownload(url As String, expectResponseType As String, waitMs As Integer, isDownload As Boolean) As String Implements ISWWebView2Controller.fastDownload
            Return SafeInvoke(Function(b) b.FastDownload(url, expectResponseType, waitMs, isDownload))
        End Function
#End Region
#Region "COM可见公共方法——单一窗口查询与嵌入页操作"
        ''' <summary>
        ''' 通过 XHR 查询报关单列表
        ''' </summary>
        Public Function queryDecListByXHR(url As String, data As String, referer As String) As DictionaryCOM Implements ISWWebView2Controller.queryDecListByXHR
            Return SafeInvoke(Function(b) b.QueryDecListByXHR(url, data, referer))
        End Function

        ''' <summary>
        ''' 获取查询列表
        ''' </summary>
        Public Function swGetQueryList(url As String, data As String, waitMs As Integer, nest As Boolean) As DictionaryCOM Implements ISWWebView2Controller.swGetQueryList
            Return SafeInvoke(Function(b) b.swGetQueryList(url, data, waitMs, nest))
        End Function

        ''' <summary>
        ''' 检查嵌入页是否就绪
        ''' </summary>
        Public Function swEmbedReadyCheck(waitMs As Integer) As String Implements ISWWebView2Controller.swEmbedReadyCheck
            Return SafeInvoke(Function(b) b.SwEmbedReadyCheck(waitMs))
        End Function

        ''' <summary>
        ''' 导出单票报关单
        ''' </summary>
        Public Function swEmbedExportSingleDeclaration(decId As String, waitMs As Integer) As DictionaryCOM Implements ISWWebView2Controller.swEmbedExportSingleDeclaration
            Return SafeInvoke(Function(b) b.swEmbedExportSingleDeclaration(decId, waitMs))
        End Function

        ''' <summary>
        ''' 进入报关单详情
        ''' </summary>
        Public Function swEmbedEnterDetail(decId As String, waitMs As Integer) As Boolean Implements ISWWebView2Controller.swEmbedEnterDetail
            Return SafeInvoke(Function(b) b.swEmbedEnterDetail(decId, waitMs))
        End Function

        ''' <summary>
        ''' 执行报关单查询
        ''' </summary>
        Public Function swEmbedDecQueryExecute(condition1 As String, condition2 As String, condition3 As String, condition4 As String, condition5 As String, condition6 As String, condition7 As String, flag As Boolean) As String Implements ISWWebView2Controller.swEmbedDecQueryExecute
            Return SafeInvoke(Function(b) b.swEmbedDecQueryExecute(condition1, condition2, condition3, condition4, condition5, condition6, condition7, flag))
        End Function

        ''' <summary>
        ''' 清理嵌入页顶栏
        ''' </summary>
        Public Function swEmbedTopbarCleanup(keyword As String) As Integer Implements ISWWebView2Controller.swEmbedTopbarCleanup
            Return SafeInvoke(Function(b) b.swEmbedTopbarCleanup(keyword))
        End Function
#End Region
#Region "COM可见公共方法——异步获取内容并保存到文件"
        ''' <summary>
        ''' 批量异步获取资源
        ''' </summary>
        ''' <param name="urlDict">URL字典，键为任务ID，值为目标URL</param>
        ''' <param name="profile">Profile配置字典，可选，包含method,data,referer,kwargs,expectResponseType,waitTime，都有默认值</param>
        ''' <param name="waitMs">总超时毫秒数，达到后中断所有任务，默认0=等待至所有任务完成</param>
        ''' <param name="limit">并发限制，默认0=有多少任务并发多少</param>
        ''' <returns>结果ComMap：SUCCESSFUL=成功列表，FAILED=失败列表</returns>
        Public Function FastDownloadBatch(urlDict As Object, profile As Object, waitMs As Integer, limit As Integer) As DictionaryCOM Implements ISWWebView2Controller.FastDownloadBatch
            Return SafeInvoke(Function(b) b.FastDownloadBatch(urlDict, profile, waitMs, limit))
        End Function

        Public Function downloadFileByHttp(url As String, filepath As String, method As String, headers As Object, data As Object) As Boolean Implements ISWWebView2Controller.downloadFileByHttp
            Return SafeInvoke(Function(b) b.DownloadFileByHttp(url, filepath, method, headers, data))
        End Function
#End Region
#Region "COM可见公共方法——下载PDF 并合并"
        ''' <summary>
        ''' 下载多个pdf
        ''' </summary>
        ''' <param name="urls">包含多个URL的列表</param>
        ''' <param name="folder">存储目的文件夹</param>
        ''' <param name="filename">文件名</param>
        ''' <param name="openFile">是否打开，默认True</param>
        ''' <param name="merge">是否合并，默认False</param>
        ''' <param name="removeFiles">是否下载后删除，默认对merge为True时为True</param>
        ''' <returns>是否成功</returns>
        Function downloadAndMergePdfs(urls As Object, folder As String, filename As String, openFile As Object, merge As Object, removeFiles As Object) As Boolean Implements ISWWebView2Controller.downloadAndMergePdfs
            Return SafeInvoke(Function(b) b.DownloadAndMergePdfs(urls, folder, filename, openFile, merge, removeFiles))
        End Function

        Public Function downloadViaBrowser(url As String, destinationPath As String, openFile As Object, waitForSuccess As Object, consecFilePart As Object, method As String) As Boolean Implements ISWWebView2Controller.downloadViaBrowser
            Return SafeInvoke(Function(b) b.DownloadViaBrowser(url, destinationPath, openFile, waitForSuccess, consecFilePart, method))
        End Function
#End Region
#Region "COM可见公共方法——设置浏览器视图大小"
        Function setViewportSize(width As Integer, height As Integer) As Boolean Implements ISWWebView2Controller.setViewportSize
            Return SafeInvoke(Function(b) b.SetViewportSize(width, height))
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
#Region "COM可见公共方法—延时"
        ''' <summary>
        ''' 定时器延时，毫秒级
        ''' </summary>
        ''' <param name="ms">要睡眠的时长，单位毫秒</param>
        ''' <returns>固定返回 True</returns>
        Public Function sleepWithDoEvents(ms As Integer) As Boolean Implements ISWWebView2Controller.sleepWithDoEvents
            ' The result of SafeInvoke is discarded, so True comes back whether or not the sleep
            ' ran.
            SafeInvoke(Sub(b) b.SleepWithDoEvents(ms))
            Return True
        End Function
        ''' <summary>
        ''' 定时器延时，支持随机降低被快速识别的风险，单位毫秒
        ''' </summary>
        ''' <param name="minMs"> 延时区间的下限，单位毫秒</param>
        ''' <param name="maxMs">延时区间的上限，单位毫秒</param>
        ''' <returns>固定返回 True</returns>
        Public Function sleepRandomWithDoEvents(minMs As Integer, maxMs As Integer) As Boolean Implements ISWWebView2Controller.sleepRandomWithDoEvents
            ' The bounds are passed through unchecked, and True is returned regardless of the
            ' outcome.
            SafeInvoke(Sub(b) b.SleepRandomWithDoEvents(minMs, maxMs))
            Return True
        End Function
#End Region
#Region "COM可见公共方法——定时器核心方法"
        ''' <summary>
        ''' 启动指定名称的定时器
        ''' 如果已存在则重新开始
        ''' </summary>
        ''' <param name="timerName">定时器名称</param>
        ''' <returns>成功返回 True，失败返回 False</returns>
        Public Function timerStart(timerName As String) As Boolean Implements ISWWebView2Controller.timerStart
            Return SafeInvoke(Function(b) b.TimerStart(timerName))
        End Function

        ''' <summary>
        ''' 停止指定名称的定时器
        ''' </summary>
        ''' <param name="timerName">定时器名称</param>
        ''' <returns>成功返回 True（即使定时器本就不存在也返回 True）</returns>
        Public Function timerStop(timerName As String) As Boolean Implements ISWWebView2Controller.timerStop
            Return SafeInvoke(Function(b) b.TimerStop(timerName))
        End Function

        ''' <summary>
        ''' 获取指定名称定时器的已运行毫秒数
        ''' 不存在或未启动返回 0.0
        ''' </summary>
        ''' <param name="timerName">定时器名称</param>
        ''' <returns>毫秒数（Double）</returns>
        Public Function timerElapsedMs(timerName As String) As Double Implements ISWWebView2Controller.timerElapsedMs
            Return SafeInvoke(Function(b) b.TimerElapsedMs(timerName))
        End Function

        ''' <summary>
        ''' 获取指定名称定时器的已运行秒数
        ''' 不存在或未启动返回 0.0
        ''' </summary>
        ''' <param name="timerName">定时器名称</param>
        ''' <returns>秒数（Double）</returns>
        Public Function timerElapsedSeconds(timerName As String) As Double Implements ISWWebView2Controller.timerElapsedSeconds
            Return SafeInvoke(Function(b) b.TimerElapsedSeconds(timerName))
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
#Region "COM可见公共方法——自动登陆，使用sw的id和pass登陆"
        ''' <summary>
        ''' 界面执行自动登陆
        ''' </summary>
        ''' <param name="url">界面URL</param>
        ''' <param name="pageType">网页类型</param>
        ''' <param name="timeoutSec">超时秒数</param>
        ''' <returns>是否成功</returns>
        Function AutoLogin(url As String, pageType As String, timeoutSec As Integer) As Boolean Implements ISWWebView2Controller.AutoLogin
            ' A null or empty url falls back to b.Url, so the login runs against the page already
            ' open.
            Return SafeInvoke(Function(b) b.AutoLogin(If(String.IsNullOrEmpty(url), b.Url, url), pageType, timeoutSec))
        End Function
#End Region
#Region "基于sw的id和pass实现SW登陆，登陆到表单DOM"
        Function getLauchFormId(id As String, pass As String, msg As String, needLoginQuery As Boolean, Optional waitDialogIncludeXpath As String = "") As Boolean Implements ISWWebView2Controller.getLauchFormId

            ' This goes through SafeInvokeOnForm because RunSwLoginChain belongs to
            ' SWWebView2Form, not to the browser object. The 60 is fixed here rather than taken
            ' from the caller. True is returned once RunSwLoginChain returns, without looking at
            ' its outcome.
            Return SafeInvokeOnForm(Function(f As SWWebView2Form)
                                        f.RunSwLoginChain(id, pass, 60, needLoginQuery, waitDialogIncludeXpath)
                                        Return True
                                    End Function)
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
        Function getContainerTextListCOM(filterDuplicated As Boolean, Optional containerCss As String = "") As ListCOM Implements ISWWebView2Controller.getContainerTextListCOM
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
#Region "COM可见公共方法——等待裸xpath列表中所有元素同时出现"
        ''' <summary>
        ''' 轮询等待裸xpath列表中的所有元素同时出现在 DOM 中。
        ''' </summary>
        ''' <param name="waitTime">最长等待毫秒数</param>
        ''' <param name="iframeUrl">需要等待的 iframeUrl写法见接口文档</param>
        ''' <param name="xpath">要等待的裸xpath列表</param>
        ''' <returns>是否在超时前全部出现</returns>
        Public Function waitListReady(waitTime As Integer, iframeUrl As String, xpath As String, shadowRootId As Single, innerXpath As String) As Boolean Implements ISWWebView2Controller.waitListReady
            Return SafeInvoke(Function(b) b.WaitListReady(waitTime, iframeUrl, xpath, shadowRootId, innerXpath))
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
