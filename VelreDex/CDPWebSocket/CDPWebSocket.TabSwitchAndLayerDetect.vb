' Tracks which frame and browser tab the DevTools connection works on, switches tabs by matching
' the browser's /json/list output, and detects layui layer dialogs across nested same-origin
' iframes. Frame state lives in _currentFrameSelector and _currentFrameInfo: SwitchToDocument
' resets them, and reading the frame properties while disconnected clears them. Tab switching goes
' from the HTTP tab list through URL normalization and matching to activation, then to a reconnect
' through Connect; _targetId decides whether that reconnect is needed. Dialog detection runs one
' page script, GetAllLayersCrossFrame, and the existence, wait and title helpers parse the
' z-index-sorted JSON array it returns.
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports WebSocket4Net

Namespace CDPWebSocket
    Partial Public Class CDPWebSocket
        Implements ICDPWebSocket


#Region "状态管理"

        ''' <summary>
        ''' 切换当前执行上下文（frame）到顶层文档(默认) window.document,在 SelectFrame 之后所有JS代码在指定的frame中执行，可以操作里面的元素
        ''' </summary>
        ''' <returns>是否成功切换到顶层文档</returns>
        Public Function SwitchToDocument() As Boolean Implements ICDPWebSocket.SwitchToDocument
            ' A connection is attempted only when none is live, and the outcome of ConnectCurrent
            ' is not checked: switching back to the top document only clears local state, so the
            ' method returns True either way.
            If Not _connected Then ConnectCurrent(False)

            ' An empty selector is what the other members treat as the top-level document;
            ' IsFrameSwitchedSuccessfully returns True for it without running a probe.
            _currentFrameSelector = ""
            _currentFrameInfo = "顶层文档"
            DebugLog("切换回主文档")
            Return True
        End Function

        ''' <summary>
        ''' 检查当前 frame 状态是否正常（用于判断 SelectFrame/SwitchToDocument 是否执行成功）
        ''' </summary>
        Public Function IsFrameSwitchedSuccessfully() As Boolean Implements ICDPWebSocket.IsFrameSwitchedSuccessfully
            ' Without a live connection the frame state cannot be checked, so the answer is False
            ' rather than an exception.
            If Not IsConnected("") Then Return False
            ' No selector means no frame was selected, so there is nothing to probe.
            If String.IsNullOrEmpty(_currentFrameSelector) Then Return True
            Try
                ' The probe only checks that document and document.body are defined. The returned
                ' string must equal the literal "true"; any other text, including an error string
                ' from the script call, counts as failure.
                Dim r As String = ExecuteScript("(function(){ return typeof document !== 'undefined' && typeof document.body !== 'undefined'; })()", Nothing, 15000, False)
                Return r = "true"
            Catch ex As Exception
                ' Exceptions from the script call are logged with their type name and reported as
                ' False instead of being thrown on to the caller.
                DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                Return False
            End Try
        End Function
        ''' <summary>
        ''' 当前frame选择器
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property CurrentFrameSelector As String Implements ICDPWebSocket.CurrentFrameSelector
            Get
                ' Reading this property while disconnected clears the stored selector as a side
                ' effect, so the next connection starts from the top-level document.
                If Not IsConnected("") Then _currentFrameSelector = ""
                ' Turns Nothing into an empty string, so callers can compare the result without a
                ' null check.
                Return If(String.IsNullOrEmpty(_currentFrameSelector), "", _currentFrameSelector)
            End Get
        End Property

        ''' <summary>
        ''' 当前frame信息描述
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property CurrentFrameInfo As String Implements ICDPWebSocket.CurrentFrameInfo
            Get
                ' Same side effect as CurrentFrameSelector. Here the description is wiped to
                ' empty, not to the top-document text that SwitchToDocument sets.
                If Not IsConnected("") Then _currentFrameInfo = ""
                Return _currentFrameInfo
            End Get
        End Property

        Public ReadOnly Property CurrentFrameName As String Implements ICDPWebSocket.CurrentFrameName
            Get
                ' The visible iframe is the first iframe with a name attribute whose inline style
                ' does not contain the exact text "display: none;"; a style written differently,
                ' such as "display:none", does not exclude it.
                Return ExecuteScript("return top.document.querySelector('iframe[name]:not([style*=""display: none;""])').name", Nothing, 15000, False)
            End Get
        End Property

        ''' <summary>
        ''' 获取当前可见iframe内部第一个匹配元素的ID（专用于读取隐藏域等场景）
        ''' </summary>
        ''' <param name="selector">元素选择器，如 "input[name='sys_id']" </param>
        ''' <returns></returns>
        Public Function CurrentTableId(Optional selector As String = "table[id][style]", Optional 前缀 As String = "#", Optional index As Integer = 0) As String Implements ICDPWebSocket.CurrentTableId
            ' The selector goes through JsonConvert.ToString, so quotes in it are escaped into a
            ' JS string literal, and index is inserted as a plain number. The id is returned with
            ' the prefix added, e.g. a match with id "t1" and the default prefix gives "#t1".
            Return 前缀 & ExecuteScript($"
                    var frame = top.document.querySelector('iframe[name]:not([style*=""display: none;""])').contentDocument;
                    var ele = frame.querySelectorAll({JsonConvert.ToString(selector)})[{index}]; 
                    return ele.getAttribute('id')", Nothing, 15000, False)
        End Function

        ''' <summary>
        ''' Same lookup as CurrentTableId, using a form selector. Both search only the visible
        ''' iframe's contentDocument, so that iframe has to be same-origin with the top page.
        ''' </summary>
        Public Function CurrentFormId(Optional selector As String = "form[id]", Optional 前缀 As String = "#", Optional index As Integer = 0) As String Implements ICDPWebSocket.CurrentFormId
            Return 前缀 & ExecuteScript($"
                    var frame = top.document.querySelector('iframe[name]:not([style*=""display: none;""])').contentDocument;
                    var ele = frame.querySelectorAll({JsonConvert.ToString(selector)})[{index}]; 
                    return ele.getAttribute('id')", Nothing, 15000, False)
        End Function

        Public ReadOnly Property LastElement As IWebElement Implements ICDPWebSocket.LastElement
            Get
                If Not IsConnected("") Then _currentFrameInfo = ""
                Return LastFoundElement
            End Get
        End Property

        Public ReadOnly Property LastElements As IWebElementCollection Implements ICDPWebSocket.LastElements
            Get
                If Not IsConnected("") Then _currentFrameInfo = ""
                Return LastFoundElements
            End Get
        End Property
#End Region


#Region "标签管理 (Tab Management)"

        ''' <summary>
        ''' 智能切换到指定标签 (支持Index/Title/URL/ID)
        ''' </summary>
        ''' <param name="identifier">标识符</param>
        ''' <param name="matchMode">匹配模式: 0=自动识别, 1=索引, 2=标题, 3=URL</param>
        ''' <returns>是否成功</returns>
        Public Function SwitchTo(identifier As Object, Optional matchMode As Integer = 0, Optional matchMode_0自动识别1索引2标题3URL As String = "") As Boolean Implements ICDPWebSocket.SwitchTo
            Try
                ' matchMode 0 lets Windows.SwitchTo decide; 1 casts identifier to Integer; 2 and 3
                ' cast it to String. Every value other than 0, 1 and 2 goes to URL matching. A
                ' failed cast, e.g. "abc" with mode 1, throws and ends up in the Catch.
                If matchMode = 0 Then
                    Return Me.Windows.SwitchTo(identifier, "")
                ElseIf matchMode = 1 Then
                    Return Me.Windows.SwitchToByIndex(CInt(identifier), "")
                ElseIf matchMode = 2 Then
                    Return Me.Windows.SwitchToByTitle(CStr(identifier), True)
                Else
                    Return Me.Windows.SwitchToByUrl(CStr(identifier), True)
                End If
            Catch ex As Exception
                ' Every failure, whether a cast error or an exception from a Windows call, becomes
                ' False; only the message is logged.
                DebugLog($"[CDPWebSocket] SwitchTo 失败: {ex.Message}")
                Return False
            End Try
        End Function


        ''' <summary>
        ''' 切换到指定URL的标签，如果不存在则新开标签，并自动连接，切换
        ''' </summary>
        ''' <param name="url">目标URL（可模糊匹配或完整匹配URL）[支持星号通配符：如 *weixin.qq.com* 匹配包含微信域名的URL][(?=目标URL包含http(s)://前缀的完全匹配)：切换到完全匹配的URL，如果不存在则新开；如果目标URL不完整则匹配包含目标URL的网页，如果不存在则新开）]</param>
        ''' <param name="timeoutSeconds">页面加载超时秒数，当新开标签时生效</param>
        ''' <param name="No">未找到完整URL的标签时：为1则在当前标签导航，否则新开标签打开</param>
        Public Function SwitchToWindow(url As String, Optional timeoutSeconds As Single = 30, Optional No As Integer = 1, Optional waitIdle As Boolean = True, Optional No若完整网址_当前页面1新开页面2 As String = "", Optional 可匹配url或title切换_支持星号通配符 As String = "") As Boolean Implements ICDPWebSocket.SwitchToWindow
            ' Requires an existing connection; unlike NewPage, this method makes no attempt to
            ' reconnect first.
            If Not IsConnectedTrue("") Then Return False

            ' The tab list comes from the DevTools HTTP endpoint on the loopback address and the
            ' port of the current connection. Calling .Result blocks the calling thread until the
            ' request finishes.
            Dim listUrl = $"http://127.0.0.1:{_currentPort}/json/list"
            Dim response As String
            Try
                response = _httpClient.GetStringAsync(listUrl).Result
            Catch ex As Exception
                DebugLog("SwitchToWindow 获取列表失败: " & ex.Message)
                Return False
            End Try

            ' FilterTabSearch runs before parsing. An empty array means no tab can match, so the
            ' method returns False before any matching is done.
            response = FilterTabSearch(response)
            Dim tabs = JArray.Parse(response)
            If tabs.Count = 0 Then Return False

            ' isFullUrl chooses the strategy. An absolute http/https input is first compared for
            ' equality after normalization; any other input is matched as a substring or wildcard
            ' against both URL and title.
            Dim isFullUrl As Boolean = Me.isUrl(url)
            Dim normalizedUrl = NormalizeUrl(url)

            Dim foundUrl As String = ""
            Dim foundTargetId As String = Nothing

            ' 第一轮：精确匹配（URL规范化后比较是否相等）
            For Each tab As JToken In tabs
                Dim id = tab("id").ToString()
                Dim tabUrl = tab("url").ToString()
                ' A tab without a title field falls back to an empty string, so the title match
                ' never sees Nothing.
                Dim tabTitle = If(tab("title"), "").ToString()

                If isFullUrl Then
                    ' ========== 完整URL：精确匹配（规范化后） ==========
                    Dim normalizedTabUrl = NormalizeUrl(tabUrl)
                    DebugLog($"比对: 输入[{normalizedUrl}] vs 页面[{normalizedTabUrl}]")
                    ' The first tab in list order that matches wins, and the loop exits at once.
                    If String.Equals(normalizedTabUrl, normalizedUrl, StringComparison.OrdinalIgnoreCase) Then
                        foundTargetId = id
                        foundUrl = tabUrl
                        Exit For
                    End If
                Else
                    ' ========== 非完整URL：模糊匹配（包含即可，支持通配符） ==========
                    Dim isMatch As Boolean = False

                    If url.Contains("*") Then
                        ' 使用通配符匹配（如：*weixin.qq.com*）
                        Dim pattern = Regex.Escape(url).Replace("\*", ".*")
                        isMatch = Regex.IsMatch(tabUrl, pattern, RegexOptions.IgnoreCase) OrElse Regex.IsMatch(tabTitle, pattern, RegexOptions.IgnoreCase)
                    Else
                        ' 普通模糊匹配（包含即可，不区分大小写）
                        isMatch = (tabUrl.IndexOf(url, StringComparison.OrdinalIgnoreCase) >= 0) OrElse (tabTitle.IndexOf(url, StringComparison.OrdinalIgnoreCase) >= 0)
                    End If

                    If isMatch Then
                        foundTargetId = id
                        foundUrl = tabUrl
                        Exit For
                    End If
                End If
            Next

            ' ========== 第二轮：模糊匹配回退（仅完整URL，规范化精确匹配失败时） ==========
            If foundTargetId Is Nothing AndAlso isFullUrl Then
                DebugLog("精确匹配失败，尝试模糊匹配...")
                For Each tab As JToken In tabs
                    Dim id = tab("id").ToString()
                    Dim tabUrl = tab("url").ToString()
                    Dim tabTitle = If(tab("title"), "").ToString()

                    Dim isMatch As Boolean = False

                    ' 用可匹配url或title切换参数（优先于用户传入的url）
                    Dim actualUrl As String = url
                    ' When the override parameter is non-empty, it replaces url for this fallback
                    ' pass only; the first pass and the open-new-tab branch still use url.
                    If Not String.IsNullOrEmpty(可匹配url或title切换_支持星号通配符) Then
                        actualUrl = 可匹配url或title切换_支持星号通配符
                    End If

                    ' 将通配符转换为正则表达式模式
                    If actualUrl.Contains("*") Then
                        Dim pattern = Regex.Escape(actualUrl).Replace("\*", ".*")
                        isMatch = Regex.IsMatch(tabUrl, pattern, RegexOptions.IgnoreCase) OrElse Regex.IsMatch(tabTitle, pattern, RegexOptions.IgnoreCase)
                    Else
                        ' 普通字符串匹配（包含）
                        isMatch = (tabUrl.IndexOf(actualUrl, StringComparison.OrdinalIgnoreCase) >= 0) OrElse (tabTitle.IndexOf(actualUrl, StringComparison.OrdinalIgnoreCase) >= 0)
                    End If

                    If isMatch Then
                        foundTargetId = id
                        foundUrl = tabUrl
                        DebugLog($"模糊匹配成功: [{actualUrl}] -> {tabUrl}")
                        Exit For
                    End If
                Next
            End If

            If foundTargetId IsNot Nothing Then
                ' 找到匹配的标签，激活它

                Try
                    ' DC-1 软接管预检测：用户已正看该页时跳过 ActivateTarget（不激活、不置前）。
                    Dim isSoftTakeover As Boolean = False
                    ' Before activation, the tab's WebSocket URL is looked up and probed. An empty
                    ' URL skips the probe, which leads to normal activation.
                    Dim probeWs As String = GetTargetWsUrl(foundTargetId)
                    If probeWs.Length > 0 Then
                        Dim probeResult As String = ProbeTargetActiveState(probeWs)
                        ' Only a probe result that starts with "true" counts as soft takeover; any
                        ' other text goes on to ActivateTarget.
                        isSoftTakeover = probeResult.StartsWith("true")
                    End If

                    If isSoftTakeover Then
                        ' 软接管：用户正看该页，不激活不置前
                        _pendingTargetId = foundTargetId
                        DebugLog($"软接管（用户正看该页，不激活不置前）: {foundTargetId}")
                    Else
                        ' A failed activation returns False before any reconnect is attempted.
                        If Not ActivateTarget(foundTargetId) Then
                            DebugLog($"激活标签失败: {foundTargetId}")
                            Return False
                        End If
                        DebugLog($"已切换到标签: {foundTargetId}")
                    End If

                    ' A reconnect happens only when the matched tab differs from _targetId, the
                    ' currently bound target. If Connect fails, the switch returns False.
                    If foundTargetId <> _targetId Then
                        ' 需要重新连接到新标签
                        DebugLog("目标窗口与当前CDP绑定不一致，执行重连...")
                        If Not Connect(True, _currentPort, 0) Then
                            DebugLog("重连失败")
                            Return False
                        End If
                    Else
                        DebugLog("目标窗口已是当前CDP绑定，无需重连")
                    End If

                    _pubInfo = "切换窗口"

                    ' This branch waits with a fixed 3; timeoutSeconds is used only on the branch
                    ' where no tab matched.
                    If waitIdle Then Return WaitForNetworkIdle(3, 300, 100)
                    Return True
                Catch ex As Exception
                    DebugLog("激活标签失败: " & ex.Message)
                    Return False
                End Try
            Else
                ' 没有找到匹配的标签
                If isFullUrl Then
                    ' 完整URL：在当前标签导航或新开标签打开
                    Try
                        ' No = 1 navigates the current tab by assigning location.href; any other
                        ' value opens a new tab.
                        If No = 1 Then
                            Dim js = $"window.location.href = {JsonConvert.ToString(url)}"
                            ExecuteScript(js, Nothing, 15000, False)
                        Else
                            ' ===== 定点绑定：记录新开标签切换前已有的 targetId =====
                            Dim existingIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                            Try
                                Dim preListJson = _httpClient.GetStringAsync($"http://127.0.0.1:{_currentPort}/json/list").Result
                                For Each tab As JToken In JArray.Parse(FilterTabSearch(preListJson))
                                    If tab("id") IsNot Nothing Then existingIds.Add(tab("id").ToString())
                                Next
                            Catch
                            End Try

                            ' The trailing 'ok' string makes the script's completion value a plain
                            ' string instead of the Window object returned by window.open.
                            Dim js = $"window.open({JsonConvert.ToString(url)}, '_blank'); 'ok';"
                            ExecuteScript(js, Nothing, 15000, False)

                            ' ===== 定点绑定：短循环拉取新增 targetId =====
                            Dim newTargetId As String = ""
                            ' Polls /json/list every 150 ms for up to 3 seconds. The first target
                            ' of type "page" with a non-empty id that is absent from existingIds
                            ' is taken as the new tab.
                            Dim pollDeadline = DateTime.Now.AddSeconds(3)
                            Do While DateTime.Now < pollDeadline
                                Try
                                    Dim postListJson = _httpClient.GetStringAsync($"http://127.0.0.1:{_currentPort}/json/list").Result
                                    For Each tab As JToken In JArray.Parse(FilterTabSearch(postListJson))
                                        Dim tType = If(tab("type") IsNot Nothing, tab("type").ToString(), "")
                                        Dim tId = If(tab("id") IsNot Nothing, tab("id").ToString(), "")
                                        If tType = "page" AndAlso tId <> "" AndAlso Not existingIds.Contains(tId) Then
                                            newTargetId = tId
                                            Exit For
                                        End If
                                    Next
                                Catch
                                End Try
                                If newTargetId <> "" Then Exit Do
                                Thread.Sleep(150)
                            Loop

                            If newTargetId <> "" Then
                                ' The result of ActivateTarget is not checked here, unlike the
                                ' branch for a matched tab.
                                ActivateTarget(newTargetId)
                                ' Only the first eight characters of the id are logged.
                                DebugLog($"[SwitchToWindow] 定点绑定新标签: {newTargetId.Substring(0, 8)}...")
                            Else
                                DebugLog("[SwitchToWindow] 3秒未发现新标签，退化为无差别重连")
                            End If

                            ' The reconnect runs whether or not a new id turned up within the
                            ' polling window.
                            Connect(True, _currentPort, 0)
                        End If

                        DebugLog($"新开标签并导航到: {url}")
                        _pubInfo = "新开窗口"
                        ' Here timeoutSeconds bounds the idle wait, both for navigating in place
                        ' and for a new tab.
                        If waitIdle Then Return WaitForNetworkIdle(timeoutSeconds, 300, 100)
                        Return True
                    Catch ex As Exception
                        DebugLog("新开标签失败: " & ex.Message)
                        Return False
                    End Try
                Else
                    ' 非完整URL，不新开，只报错
                    Return False
                End If
            End If
        End Function

        ''' <summary>
        ''' 规范化URL（去除尾斜杠、移除默认端口）
        ''' </summary>
        Private Function NormalizeUrl(url As String) As String
            ' Null or empty input is returned unchanged. So is any text that Uri cannot parse
            ' (through the Catch), so such input is compared as typed.
            If String.IsNullOrEmpty(url) Then Return url
            Try
                Dim parsedUri = New Uri(url)

                ' 构建规范化的URI
                Dim builder = New UriBuilder(parsedUri)

                ' 移除默认端口（http:80, https:443）
                If parsedUri.Scheme = "http" AndAlso parsedUri.Port = 80 OrElse
               parsedUri.Scheme = "https" AndAlso parsedUri.Port = 443 Then
                    builder.Port = -1
                End If

                ' 统一使用小写的scheme和host
                builder.Scheme = parsedUri.Scheme.ToLowerInvariant()
                builder.Host = parsedUri.Host.ToLowerInvariant()

                ' 移除尾部斜杠（保留根路径的 /）
                If builder.Path.EndsWith("/") AndAlso builder.Path.Length > 1 Then
                    builder.Path = builder.Path.TrimEnd("/"c)
                End If

                ' 移除fragment（#部分）
                builder.Fragment = ""

                Return builder.ToString()
            Catch
                Return url
            End Try
        End Function

        ''' <summary>
        ''' 新开标签并跳转到目标 URL（默认不等待加载完成）
        ''' 改进版原理：使用 window.open 浏览器原生机制，自动处理所有创建和导航，更可靠。
        '''   不再需要手动调用 /json/new 和 ActivateTarget，因为 window.open 会自动创建新标签页并导航。
        '''   打开后重新连接到新标签页。
        ''' 实测 window.open(固定url,'_blank') 可以1秒内加载完成，而先建立空白标签页，再导航到目标URL，需要约2-3秒。
        ''' </summary>
        ''' <param name="url">目标 URL</param>
        ''' <param name="wait">是否等待页面加载完成，默认 False</param>
        ''' <returns></returns>
        Public Function NewPage(Optional url As String = "", Optional wait As Boolean = False) As Boolean Implements ICDPWebSocket.NewPage
            ' 获取目标端口（如果之前连接过）
            If _currentPort = 0 Then _currentPort = _port
            ' 确保当前连接可用
            If Not IsConnected("") Then
                ' Only one reconnect attempt is made; if the connection is still down, no tab is
                ' opened.
                Connect(False, _currentPort, 0)
                If Not IsConnected("") Then Return False
            End If
            Try
                ' 使用 window.open 在新标签页中打开页面（浏览器原生机制，最可靠）
                Dim js = $"window.open({JsonConvert.ToString(url)}, '_blank'); 'ok';"
                ' Same window.open approach as SwitchToWindow, but it neither records existing ids
                ' nor activates the new target before reconnecting. With the default empty url,
                ' window.open('') opens a blank tab.
                ExecuteScript(js, Nothing, 15000, False)
                DebugLog($"新开标签并导航到: {url}")
                ' 重新连接到新标签页
                Connect(True, _currentPort, 0)
                ' The result of WaitForNetworkIdle is ignored: True is returned as soon as the
                ' open and the reconnect ran without an exception.
                If wait Then WaitForNetworkIdle(30, 300, 100) ' 可选：如果需要等待页面加载完成，则等待
                Return True
            Catch ex As Exception
                DebugLog("新开标签失败: " & ex.Message)
                Return False
            End Try

        End Function

        ''' <summary>
        ''' 判断给定的URL是否是 标准 HTTP 或 HTTPS URL 格式
        ''' </summary>
        ''' <param name="url">要检查的URL字符串</param>
        ''' <returns>True表示是标准URL格式，False表示不是</returns>
        Public Function isUrl(url As String) As Boolean Implements ICDPWebSocket.isUrl
            Dim parsed As Uri = Nothing

            ' 1. 尝试解析
            ' 2. 只匹配 HTTP/HTTPS URL
            If Not Uri.TryCreate(url, UriKind.Absolute, parsed) Then
                Return False
            End If

            Return url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse
                   url.StartsWith("https://", StringComparison.OrdinalIgnoreCase)
        End Function

#Region "弹窗(Layer Dialog)检测"
        ''' <summary>
        ''' 在顶层文档遍历所有layui弹窗层，跨同源iframe递归查找.layui-layer元素
        ''' </summary>
        ''' <returns>JSON数组字符串，每项含：context(所在frame链), index, id, type, title, contentText, hasIframe, hasBtnArea</returns>
        Private Function GetAllLayersCrossFrame() As String
            ' Returns either a JSON array of layer records or an object whose text starts with
            ' {"error"; callers check for that prefix before parsing.
            Try
                ' Braces are doubled because this is an interpolated string. The script visits
                ' each document reachable from window.top once, tracked in a Set, and records
                ' every .layui-layer it finds. Context paths look like "top/frame[1]/frame[0]",
                ' where the number is the iframe's position in its parent document's
                ' querySelectorAll('iframe'). index comes from the "times" attribute, or
                ' position+1 when that attribute is missing or 0. contentText has scripts and
                ' styles removed, whitespace collapsed, and is cut to 200 characters.
                Dim js = $"(function(){{
                                try {{
                                    var allLayers = [];
                                    var processedDocs = new Set();
                                    var docContexts = new Map(); // doc -> context string
                
                                    function scanDocument(doc, context) {{
                                        if (!doc || processedDocs.has(doc)) return;
                                        processedDocs.add(doc);
                                        docContexts.set(doc, context);
                    
                                        try {{
                                            var layers = doc.querySelectorAll('.layui-layer');
                                            layers.forEach(function(layer, idx){{
                                                var info = {{
                                                    context: context,
                                                    index: parseInt(layer.getAttribute('times')) || (idx + 1),
                                                    id: layer.id || '',
                                                    type: layer.getAttribute('type') || 'dialog',
                                                    title: '',
                                                    contentText: '',
                                                    hasIframe: false,
                                                    hasBtnArea: !!layer.querySelector('.layui-layer-btn'),
                                                    zIndex: parseInt(layer.style.zIndex) || 0
                                                }};
                                                var titleEl = layer.querySelector('.layui-layer-title');
                                                if (titleEl) info.title = titleEl.textContent.trim();
                                                var content = layer.querySelector('.layui-layer-content');
                                                if (content) {{
                                                    var iframe = content.querySelector('iframe');
                                                    info.hasIframe = !!iframe;
                                                    var clone = content.cloneNode(true);
                                                    clone.querySelectorAll('script,style').forEach(function(s){{ s.remove(); }});
                                                    info.contentText = (clone.innerText || '').replace(/\s+/g, ' ').trim().substring(0, 200);
                                                }}
                                                allLayers.push(info);
                                            }});
                                        }} catch(e) {{}}
                    
                                        // 递归扫描子iframe（处理跨域）
                                        try {{
                                            var iframes = doc.querySelectorAll('iframe');
                                            for (var i = 0; i < iframes.length; i++) {{
                                                var frame = iframes[i];
                                                var frameContext = context + '/frame[' + i + ']';
                                                try {{
                                                    if (frame.contentDocument && frame.contentDocument !== doc) {{
                                                        scanDocument(frame.contentDocument, frameContext);
                                                    }}
                                                }} catch(crossDomainErr) {{
                                                    // 跨域iframe无法访问，记录跳过
                                                }}
                                            }}
                                        }} catch(e) {{}}
                                    }}
                
                                    scanDocument(window.top.document, 'top');
                
                                    // 按z-index排序，确保层级正确
                                    allLayers.sort(function(a,b){{ return b.zIndex - a.zIndex; }});
                
                                    return JSON.stringify(allLayers);
                                }} catch(e) {{ 
                                    return JSON.stringify({{error: e.message}}); 
                                }}
                            }})()"
                ' Frames whose contentDocument is null or throws on access are skipped inside the
                ' script. The array is sorted by inline z-index, highest first, and layers without
                ' an inline z-index count as 0, so they come last.
                Return ExecuteScript(js, Nothing, 15000, False)
            Catch ex As Exception
                ' A .NET-side failure also yields an object starting with {"error", so callers
                ' handle both error sources with the same prefix test.
                Return $"{{""error"":""{ex.Message}""}}"
            End Try
        End Function

        ''' <summary>
        ''' 在指定上下文中查找layui弹窗（用于SelectFrame场景）
        ''' </summary>
        ''' <param name="context">所在frame上下文，空字符串=顶层</param>
        ''' <param name="layerIndex">弹窗序号，-1表示查找所有</param>
        ''' <returns>找到的弹窗信息JObject，未找到返回Nothing</returns>
        Private Function FindLayerInContext(Optional context As String = "", Optional layerIndex As Integer = -1) As JObject
            Try
                Dim layersJson = GetAllLayersCrossFrame()
                ' The error check must come before JArray.Parse, since an error object would not
                ' parse as an array.
                If String.IsNullOrEmpty(layersJson) OrElse layersJson.StartsWith("{""error") Then
                    Return Nothing
                End If
                Dim layers = JArray.Parse(layersJson)
                If layers.Count = 0 Then Return Nothing

                ' 优先在指定context中查找
                If Not String.IsNullOrEmpty(context) Then
                    For Each item As JObject In layers
                        If item("context").ToString() = context Then
                            If layerIndex = -1 OrElse
                               CInt(item("index")) = layerIndex Then
                                Return item
                            End If
                        End If
                    Next
                End If

                ' 回退：在所有context中找匹配序号
                If layerIndex >= 0 Then
                    For Each item As JObject In layers
                        If CInt(item("index")) = layerIndex Then
                            Return item
                        End If
                    Next
                Else
                    ' 未指定序号，返回第一个
                    Return CType(layers(0), JObject)
                End If

                ' Reached only when a specific non-negative index exists in no context.
                Return Nothing
            Catch ex As Exception
                DebugLog($"FindLayerInContext异常: {ex.Message}")
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 为指定context构建正确的JS选择器前缀
        ''' </summary>
        Private Function BuildLayerSelectorJS(ByVal layerSel As String, ByVal context As String) As String
            layerSel = layerSel.Replace("'", "\'")   ' the selector goes into a single-quoted JS string
            ' An empty context or "top" addresses the top document directly, with no iframe hops.
            If String.IsNullOrEmpty(context) OrElse context = "top" Then
                Return $"window.top.document.querySelector('{layerSel}')"
            Else
                ' Example: "top/frame[1]/frame[0]" builds
                ' window.top.document.querySelectorAll('iframe')[1].contentWindow.document.querySelectorAll('iframe')[0].contentDocument.querySelector(sel),
                ' which follows the same numbering GetAllLayersCrossFrame gives frames.
                Dim parts = context.Split("/"c)
                Dim sb As New System.Text.StringBuilder("window.top")
                For i As Integer = 1 To parts.Length - 1
                    ' Only the first run of digits in each segment is taken as the iframe
                    ' position; the "top" segment at position 0 is skipped by starting the loop at
                    ' 1.
                    Dim frameIdx = System.Text.RegularExpressions.Regex.Match(parts(i), "\d+").Value
                    sb.Append($".document.querySelectorAll('iframe')[{frameIdx}]")
                    If i = parts.Length - 1 Then
                        sb.Append(".contentDocument")
                    Else
                        sb.Append(".contentWindow")
                    End If
                Next
                sb.Append($".querySelector('{layerSel}')")
                Return sb.ToString()
            End If
        End Function

        ''' <summary>
        ''' 检查弹窗存在（跨frame）
        ''' </summary>
        ''' <param name="searchAllFrames">是否跨frame搜索，默认True</param>
        ''' <param name="layerIndex">指定弹窗序号，-1表示任意</param>
        Public Function IsLayerExists(Optional searchAllFrames As Boolean = True, Optional layerIndex As Integer = -1) As Boolean Implements ICDPWebSocket.IsLayerExists
            Try
                ' Top-document-only mode. A non-negative index looks for the id "layui-layer{n}"
                ' and then falls back to the times attribute; -1 checks for any .layui-layer. For
                ' example, index 3 tries '#layui-layer3', then "[times='3']".
                If Not searchAllFrames Then
                    Dim layerSel = If(layerIndex >= 0, $"#layui-layer{layerIndex}", ".layui-layer")
                    Dim js = $"(function(){{
                                try {{
                                    var doc = window.top ? window.top.document : document;
                                    var layer = doc.querySelector('{layerSel}');
                                    if (!layer && {layerIndex} >= 0) layer = doc.querySelector(""[times='{layerIndex}']"");
                                    return layer ? 'true' : 'false';
                                }} catch(e) {{ return 'false'; }}
                            }})()"
                    Return ExecuteScript(js, Nothing, 15000, False) = "true"
                End If

                ' Cross-frame mode passes no context, so the result is True if a layer with that
                ' index exists in any frame, or, for -1, if any layer exists at all.
                Return FindLayerInContext("", layerIndex) IsNot Nothing
            Catch ex As Exception
                DebugLog($"IsLayerExists异常: {ex.Message}")
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 等待弹窗出现（跨frame）
        ''' </summary>
        Public Function WaitLayerDialog(Optional timeoutSeconds As Single = 10, Optional expectedTitle As String = "", Optional preSleepMs As Integer = 100) As Boolean Implements ICDPWebSocket.WaitLayerDialog
            Dim sw = Stopwatch.StartNew()
            ' The stopwatch starts before this sleep, so the pre-sleep counts toward the timeout.
            Thread.Sleep(preSleepMs)
            Try
                ' Each poll rescans every frame. Polls are 200 ms apart plus script time, so a
                ' 10-second timeout allows at most about fifty scans.
                While sw.ElapsedMilliseconds < timeoutSeconds * 1000
                    Dim layersJson = GetAllLayersCrossFrame()
                    If Not String.IsNullOrEmpty(layersJson) AndAlso Not layersJson.StartsWith("{""error") Then
                        Dim layers = JArray.Parse(layersJson)
                        For Each item As JObject In layers
                            ' This check sits inside the loop, so an empty array keeps polling
                            ' even without an expected title; the first layer found then ends the
                            ' wait.
                            If String.IsNullOrEmpty(expectedTitle) Then Return True
                            Dim title = If(item("title"), "").ToString()
                            ' The title match is a case-insensitive substring test; a layer with
                            ' no title element has an empty title and never matches a non-empty
                            ' expectation.
                            If title.IndexOf(expectedTitle, StringComparison.OrdinalIgnoreCase) >= 0 Then
                                Return True
                            End If
                        Next
                    End If
                    Thread.Sleep(200)
                End While
                Return False
            Catch ex As Exception
                ' Any exception, including a parse failure, ends the wait with False instead of
                ' retrying on the next poll.
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 等待弹窗出现（返回详细信息，跨frame）
        ''' </summary>
        Public Function WaitLayerDialogInfo(Optional timeoutSeconds As Single = 10, Optional expectedTitle As String = "") As String Implements ICDPWebSocket.WaitLayerDialogInfo
            Dim sw = Stopwatch.StartNew()
            Dim title_json As String = JsonConvert.ToString(expectedTitle)
            Try
                While sw.ElapsedMilliseconds < timeoutSeconds * 1000
                    Dim layersJson = GetAllLayersCrossFrame()
                    If Not String.IsNullOrEmpty(layersJson) AndAlso Not layersJson.StartsWith("{""error") Then
                        Dim layers = JArray.Parse(layersJson)
                        ' Layers are checked in z-index order, so the topmost matching layer is
                        ' the one reported.
                        For Each item As JObject In layers
                            Dim layerTitle = If(item("title"), "").ToString()
                            Dim layerIndex = CInt(item("index"))
                            Dim layerContext = item("context").ToString()

                            Dim match = True
                            If Not String.IsNullOrEmpty(expectedTitle) Then
                                match = layerTitle.IndexOf(expectedTitle, StringComparison.OrdinalIgnoreCase) >= 0
                            End If

                            If match Then
                                ' context can be passed back to GetLayerTitle to address the same
                                ' layer, and waitedMs is the time since the call began.
                                Dim result = New JObject From {
                                {"found", True},
                                {"index", layerIndex},
                                {"title", layerTitle},
                                {"context", layerContext},
                                {"type", item("type").ToString()},
                                {"hasIframe", CBool(item("hasIframe"))},
                                {"waitedMs", sw.ElapsedMilliseconds}
                            }
                                Return result.ToString(Formatting.None)
                            End If
                        Next
                    End If
                    Thread.Sleep(200)
                End While
                ' Timeout and error results both carry found:false; a "timeout" or "error" key
                ' tells them apart.
                Return $"{{""found"":false,""timeout"":true,""waitedMs"":{sw.ElapsedMilliseconds}}}"
            Catch ex As Exception
                Return $"{{""found"":false,""error"":""{ex.Message}""}}"
            End Try
        End Function

        ''' <summary>
        ''' 获取弹窗标题
        ''' </summary>
        ''' <param name="context">指定弹窗所在frame上下文（如"top"或"top/frame[0]"），空字符串表示任意</param>
        ''' <param name="layerIndex">弹窗序号，不指定时返回第一个</param>
        Public Function GetLayerTitle(Optional context As String = "", Optional layerIndex As Integer = -1) As String Implements ICDPWebSocket.GetLayerTitle
            Try
                ' This inherits FindLayerInContext's fallbacks, so a context that has no layers
                ' can still yield a title from another frame.
                Dim item = FindLayerInContext(context, layerIndex)
                ' A layer without a title element gives "", the same value as the not-found case,
                ' so the return value alone cannot tell the two apart.
                If item IsNot Nothing Then Return item("title").ToString()

                DebugLog(
                    "[WARN:GetLayerTitle] " & "执行失败，返回空字符串")
                Return ""
            Catch ex As Exception
                DebugLog($"[WARN:GetLayerTitle] Catch块静默返回: {ex.Message}")
                Return ""
            End Try
        End Function

#End Region
#End Region

    End Class


End Namespace
