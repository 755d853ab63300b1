' Reads, closes, waits on and scripts layui popup layers in the page, including layers nested in
' same-origin iframes, by building JavaScript strings and running them through ExecuteScript. Most
' methods first resolve a layer record with FindLayerInContext or GetAllLayersCrossFrame. That
' record's "context" path (such as "top/frame[0]"), "index" (the layer's times attribute) and
' "hasIframe" fields then drive the rest of the work. From there a method either embeds a selector
' built by BuildLayerSelectorJS in a script, or moves the current frame with SwitchToDocument or
' SwitchToFrameByContext and queries through FindElementByCss or FindElementsByCss. Methods that
' move the frame first save _currentFrameSelector and restore it afterwards, so the caller's frame
' selection is kept. Failures are mostly swallowed and reported as "", False, 0, an empty
' collection or a JSON error object.
Imports System.Net.WebSockets
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml.Schema
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

#Region "layer系列：layui弹窗操作模块"

    ''' <summary>
    ''' Returns at most maxLength characters of one layer's visible text, or "" when the layer, its
    ''' element or its content cannot be found. The layer comes from FindLayerInContext, so an empty
    ''' context and -1 index leave the choice to that helper.
    ''' </summary>
    Public Function GetLayerContent(Optional maxLength As Integer = 500, Optional context As String = "", Optional layerIndex As Integer = -1) As String Implements ICDPWebSocket.GetLayerContent
        Try
            Dim layer As JObject = FindLayerInContext(context, layerIndex)
            If layer Is Nothing Then Return ""
            Dim layerContext As String = layer("context").ToString()
            ' The "index" field holds the layer's times value, which is what the selectors below
            ' match on.
            Dim timesIndex As Integer = CInt(layer("index"))
            ' For example an index of 3 gives ".layui-layer[times='3']", which
            ' BuildLayerSelectorJS resolves inside the frame named by layerContext.
            Dim timesSelector As String = $".layui-layer[times='{timesIndex}']"
            ' When the content holds an iframe whose document is reachable, that body's innerText
            ' is cut to maxLength as is. Otherwise a clone of the content is used, so removing
            ' script and style does not touch the live page, and whitespace runs are collapsed to
            ' single spaces before cutting. With maxLength 500 and 1200 characters of text, the
            ' first 500 are returned.
            Dim jq As String =
                $"(function(){{
                            try {{
                                var layerEl = {BuildLayerSelectorJS(timesSelector, layerContext)};
                                if (!layerEl) return '';
                                var content = layerEl.querySelector('.layui-layer-content');
                                if (!content) return '';
                                var iframe = content.querySelector('iframe');
                                if (iframe && iframe.contentDocument) {{
                                    var body = iframe.contentDocument.body;
                                    if (body) return (body.innerText || '').substring(0, {maxLength});
                                }}
                                var clone = content.cloneNode(true);
                                clone.querySelectorAll('script,style').forEach(function(s){{ s.remove(); }});
                                return (clone.innerText || '').replace(/\s+/g, ' ').trim().substring(0, {maxLength});
                            }} catch(e) {{ return ''; }}
                        }})()"
            Return ExecuteScript(jq, Nothing, 15000, False)
        Catch ex As Exception
            ' Errors are logged and turned into "", so a caller cannot tell a failure from an
            ' empty layer.
            DebugLog($"[WARN:GetLayerContent] Catch块静默返回: {ex.Message}")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 通过标题文本查找弹窗编号
    ''' </summary>
    ''' <param name="title">弹窗标题文本</param>
    ''' <param name="partialMatch">是否部分匹配（默认true）</param>
    ''' <returns>JSON字符串，包含found、index、context、title；未找到时index为-1</returns>
    Public Function GetLayerIndexByTitle(title As String, Optional partialMatch As Boolean = True) As String Implements ICDPWebSocket.GetLayerIndexByTitle
        ' Layers are checked in the order GetAllLayersCrossFrame lists them, and the first match
        ' wins. Both modes ignore case: "user" matches a title "Edit User" in partial mode but not
        ' in exact mode.
        Try
            Dim result As String = GetAllLayersCrossFrame()
            ' A result beginning with {"error is treated the same as no layers at all.
            If String.IsNullOrEmpty(result) OrElse result.StartsWith("{""error") Then Return "{""found"":false, ""index"":-1}"
            Dim layers As JArray = JArray.Parse(result)
            Dim titleLiteral As String = JsonConvert.ToString(title)
            For Each layer In layers
                Dim layerTitle As String = layer("title").ToString()
                Dim match As Boolean = False
                If partialMatch Then
                    ' IndexOf returns 0 for an empty search string, so an empty title in partial
                    ' mode matches the first layer listed.
                    match = layerTitle.IndexOf(title, StringComparison.OrdinalIgnoreCase) >= 0
                Else
                    match = String.Equals(layerTitle, title, StringComparison.OrdinalIgnoreCase)
                End If
                If match Then
                    ' The context token is copied unchanged from the layer entry, so it can be
                    ' passed back to the methods that take a context.
                    Dim found As JObject = New JObject From {
                        {"found", True},
                        {"index", CInt(layer("index"))},
                        {"context", layer("context")},
                        {"title", layerTitle}
                    }
                    Return found.ToString(Formatting.None)
                End If
            Next
            Return "{""found"":false, ""index"":-1}"
        Catch ex As Exception
            ' Any parse or lookup exception is reported as found false with the exception message.
            Return $"{{""found"":false, ""error"":""{ex.Message}""}}"
        End Try
    End Function

    ''' <summary>
    ''' 获取页面所有弹窗信息（支持iframe内部弹窗）
    ''' </summary>
    ''' <returns>JSON格式字符串，包含所有弹窗信息</returns>
    Public Function GetAllLayersInfo() As String Implements ICDPWebSocket.GetAllLayersInfo
        ' Passes straight through to GetAllLayersCrossFrame, so it returns the same JSON array, or
        ' an error object, that the other methods parse.
        Return GetAllLayersCrossFrame()
    End Function

    ''' <summary>
    ''' [层3] 获取弹窗调试信息（用于排查定位问题）
    ''' </summary>
    Public Function GetLayerDebugInfo(Optional context As String = "", Optional layerIndex As Integer = -1) As String Implements ICDPWebSocket.GetLayerDebugInfo
        Try
            ' 安全字符串转义：处理反斜杠和引号
            Dim safeContext As String = If(context Is Nothing, "", context)
            ' The context is placed inside a single-quoted JS literal. Backslashes are doubled
            ' first so the backslashes added for quotes are not doubled again; for example a'b
            ' becomes a\'b.
            Dim escapedContext As String = safeContext.Replace("\", "\\").Replace("'", "\'").Replace("""", "\""")

            ' Walks the top document and every reachable iframe document, collecting each
            ' .layui-layer that matches both filters. It then keeps the candidate with the highest
            ' inline z-index. An empty context matches every frame and an index of -1 matches
            ' every layer. Frame contexts are built as parent + '/frame[i]', where i is the
            ' iframe's position in its document, so the second iframe inside the first gives
            ' top/frame[0]/frame[1]. processedDocs stops a document from being scanned twice.
            ' Frames that throw on access are skipped silently.
            Dim js As String =
                $"(function(){{
                        try {{
                            var targetContext = '{escapedContext}';
                            var targetIndex = {layerIndex};
                            var processedDocs = new Set();
                            var candidates = [];  // 收集所有候选
        
                            function scanDocument(doc, currentContext) {{
                                if (!doc || processedDocs.has(doc)) return;
                                processedDocs.add(doc);
            
                                try {{
                                    var layers = doc.querySelectorAll('.layui-layer');
                                    layers.forEach(function(layer, idx){{
                                        var timesAttr = layer.getAttribute('times');
                                        var layerIdx = timesAttr ? parseInt(timesAttr) : (idx + 1);
                                        if (isNaN(layerIdx)) layerIdx = idx + 1;
                    
                                        var zIndex = parseInt(layer.style.zIndex) || 0;
                    
                                        // 关键修复：context为空时匹配所有框架，否则精确匹配
                                        var contextMatch = (targetContext === '') || (currentContext === targetContext);
                                        var indexMatch = (targetIndex === -1) || (layerIdx === targetIndex);
                    
                                        if (contextMatch && indexMatch) {{
                                            var content = layer.querySelector('.layui-layer-content');
                                            var iframe = content ? content.querySelector('iframe') : null;
                                            var titleEl = layer.querySelector('.layui-layer-title');
                        
                                            candidates.push({{
                                                layerIndex: layerIdx,
                                                layerContext: currentContext,
                                                layerType: layer.getAttribute('type') || 'dialog',
                                                layerTitle: titleEl ? titleEl.textContent.trim() : '',
                                                hasIframe: !!iframe,
                                                zIndex: zIndex,
                                                id: layer.id || '',
                                                className: layer.className || '',
                                                element: layer  // 临时保存DOM引用
                                            }});
                                        }}
                                    }});
                                }} catch(e) {{}}
            
                                // 递归扫描子iframe（与GetAllLayersCrossFrame完全一致）
                                try {{
                                    var iframes = doc.querySelectorAll('iframe');
                                    for (var i = 0; i < iframes.length; i++) {{
                                        var frame = iframes[i];
                                        var frameContext = currentContext + '/frame[' + i + ']';
                                        try {{
                                            if (frame.contentDocument && frame.contentDocument !== doc) {{
                                                scanDocument(frame.contentDocument, frameContext);
                                            }}
                                        }} catch(crossDomainErr) {{}}
                                    }}
                                }} catch(e) {{}}
                            }}
        
                            scanDocument(window.top.document, 'top');
        
                            if (candidates.length === 0) {{
                                return JSON.stringify({{
                                    error: 'layer_not_found',
                                    requestedContext: targetContext || '(任意框架)',
                                    requestedIndex: targetIndex,
                                    scannedDocuments: processedDocs.size,
                                    hint: '未找到匹配弹窗，请先用GetAllLayersInfo()确认弹窗位置'
                                }});
                            }}
        
                            // 参照GetAllLayersInfo：按z-index降序，确保获取最上层弹窗
                            candidates.sort(function(a, b){{ return b.zIndex - a.zIndex; }});
                            var result = candidates[0];  // 取最上层
        
                            // 提取详细内容
                            var layerEl = result.element;
                            var content = layerEl.querySelector('.layui-layer-content');
                            var iframe = content ? content.querySelector('iframe') : null;
        
                            // 清理DOM引用（避免序列化错误）
                            delete result.element;
                            result.timestamp = new Date().toISOString();
                            result.searchMode = targetContext === '' ? 'auto_search_all_frames' : 'specific_context';
        
                            // 获取文本内容
                            if (content) {{
                                try {{
                                    var clone = content.cloneNode(true);
                                    clone.querySelectorAll('script,style').forEach(function(s){{ s.remove(); }});
                                    result.contentText = (clone.innerText || '').replace(/\s+/g, ' ').trim().substring(0, 300);
                                    result.contentLength = (clone.innerText || '').length;
                                }} catch(e) {{
                                    result.contentText = '获取失败: ' + e.message;
                                }}
                            }}
        
                            // 获取iframe内部信息
                            if (iframe) {{
                                try {{
                                    var win = iframe.contentWindow;
                                    var doc2 = iframe.contentDocument || win.document;
                                    result.iframe = {{
                                        src: iframe.src || '',
                                        name: iframe.name || '',
                                        id: iframe.id || '',
                                        readyState: doc2.readyState,
                                        title: doc2.title || '',
                                        url: doc2.location ? doc2.location.href : '',
                                        contentLength: doc2.body ? doc2.body.innerHTML.length : 0
                                    }};
                                }} catch(e) {{ 
                                    result.iframeError = e.message;
                                    result.iframeAccessible = false;
                                }}
                            }}
        
                            return JSON.stringify(result, null, 0);
                        }} catch(e) {{ 
                            return JSON.stringify({{error: e.message, stack: e.stack}}); 
                        }}
                    }})()"
            ' The script's JSON, either the layer details or an error object, is returned
            ' unchanged.
            Return ExecuteScript(js, Nothing, 15000, False)
        Catch ex As Exception
            ' Exceptions on the .NET side become an error object naming this method.
            Return $"{{""error"":""{ex.Message}"", ""method"":""GetLayerDebugInfo""}}"
        End Try
    End Function

    ''' <summary>
    ''' Closes one layer in the way closeMode selects ("button", "x"/"close", "force" or "api") and
    ''' returns whether the chosen action reported success. The frame that was current on entry is
    ''' restored in every case.
    ''' </summary>
    Public Function CloseLayer(Optional buttonText As String = "关闭",
                               Optional closeMode As String = "button", Optional context As String = "", Optional layerIndex As Integer = -1, Optional wait As Boolean = False) As Boolean Implements ICDPWebSocket.CloseLayer
        Try
            Dim activeLayer As JObject = Nothing
            ' With neither a context nor an index, the first entry in GetAllLayersCrossFrame's
            ' array is taken. If that string is not a JSON array, parsing throws and the outer
            ' Catch returns False.
            If String.IsNullOrEmpty(context) AndAlso layerIndex < 0 Then
                Dim layersJson As String = GetAllLayersCrossFrame()
                If Not String.IsNullOrEmpty(layersJson) Then
                    Dim layers As JArray = JArray.Parse(layersJson)
                    If layers.Count > 0 Then activeLayer = CType(layers(0), JObject)
                End If
            Else
                activeLayer = FindLayerInContext(context, layerIndex)
            End If
            If activeLayer Is Nothing Then
                DebugLog("CloseLayer: 未找到弹窗")
                Return False
            End If
            Dim layerContext As String = activeLayer("context").ToString()
            Dim layerIdx As Integer = CInt(activeLayer("index"))
            ' Saved before switching so the Finally block below can put the caller's frame back.
            Dim savedSelector As String = _currentFrameSelector
            Try
                ' The button and close lookups run in the current frame, so the frame that holds
                ' the layer must be made current first.
                If layerContext = "top" Then
                    SwitchToDocument()
                Else
                    SwitchToFrameByContext(layerContext, "")
                End If
                Dim success As Boolean = False
                ' ToLower lets "Button" or "FORCE" work. An unknown mode matches no case and
                ' returns False after the frame is restored.
                Select Case closeMode.ToLower()
                    Case "button"
                        ' In button mode an empty buttonText does nothing, so success stays False.
                        If Not String.IsNullOrEmpty(buttonText) Then
                            ' buttonText is placed unescaped inside single quotes in a :contains()
                            ' filter, scoped to this layer's button bar.
                            Dim btnSelector As String = $".layui-layer[times='{layerIdx}'] .layui-layer-btn a:contains('{buttonText}')"
                            DebugLog($"CloseLayer: 尝试查找选择器: {btnSelector}")
                            Dim btn As IWebElement = FindElementByCss(btnSelector, "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                            If btn IsNot Nothing Then
                                ' A click counts as a success only when Click returns a
                                ' non-Nothing value.
                                success = (btn.Click(False) IsNot Nothing)
                                DebugLog($"CloseLayer: 通过FindElementByCss点击按钮: {buttonText}")
                            Else
                                ' Only the text "确定" gets this fallback to the first button's
                                ' class, layui-layer-btn0.
                                If buttonText = "确定" Then
                                    btn = FindElementByCss($".layui-layer[times='{layerIdx}'] .layui-layer-btn0", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                                    If btn IsNot Nothing Then
                                        success = (btn.Click(False) IsNot Nothing)
                                        DebugLog("CloseLayer: 通过类名点击确定按钮")
                                    End If
                                End If
                                ' Last resort: click the first a or button in this layer's button
                                ' bar, whatever its text.
                                If Not success Then
                                    Dim btns As IWebElementCollection = FindElementsByCss($".layui-layer[times='{layerIdx}'] .layui-layer-btn a, .layui-layer[times='{layerIdx}'] .layui-layer-btn button", "", -1, 1, 2, "", 0F, 0, "and或or", "", "")
                                    If btns.Count > 0 Then
                                        success = (btns(0, "").Click(False) IsNot Nothing)
                                        DebugLog("CloseLayer: 点击第一个可用按钮")
                                    End If
                                End If
                            End If
                        End If
                    Case "x", "close"
                        ' Targets the layer's title-bar close control, which is separate from the
                        ' button bar.
                        Dim closeBtn As IWebElement = FindElementByCss($".layui-layer[times='{layerIdx}'] .layui-layer-close", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                        If closeBtn IsNot Nothing Then
                            success = (closeBtn.Click(False) IsNot Nothing)
                        End If
                    Case "force"
                        ' Removes the layer element by times attribute, or by the id layui-layer
                        ' plus the index. It also removes every .layui-layer-shade in that
                        ' document, not only this layer's mask. The script runs after the frame
                        ' switch above.
                        Dim removeJs As String =
                            $"(function(){{
                                        var el = document.querySelector('.layui-layer[times=""{layerIdx}""]') || document.getElementById('layui-layer{layerIdx}');
                                        if(el) {{
                                            el.remove();
                                            document.querySelectorAll('.layui-layer-shade').forEach(s=>s.remove());
                                            return 'removed';
                                        }}
                                        return 'not_found';
                                    }})()"
                        Dim result As String = ExecuteScript(removeJs, Nothing, 15000, False)
                        ' Success depends only on the script's returned text containing "removed".
                        success = result.Contains("removed")
                    Case "api"
                        ' Calls the page's own layer.close with the times index, and only when a
                        ' global layer object exists.
                        Dim apiJs As String = $"if(typeof layer!=='undefined'){{layer.close({layerIdx});return 'closed';}}return 'no_api';"
                        success = ExecuteScript(apiJs, Nothing, 15000, False).Contains("closed")
                End Select
                ' This wait uses the same fixed WaitForNetworkIdle arguments as the other methods
                ' here.
                If wait Then WaitForNetworkIdle(30F, 300, 100)
                Return success
            Finally
                ' Runs on every return and exception path. An empty saved selector means the
                ' caller was on the top document.
                If String.IsNullOrEmpty(savedSelector) Then
                    SwitchToDocument()
                Else
                    SwitchToFrame(False, savedSelector, Nothing)
                End If
            End Try
        Catch ex As Exception
            DebugLog($"CloseLayer异常: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 根据context路径构建获取window层级的JS表达式
    ''' 例如: context="top/frame[0]/frame[1]" 返回 "window.top.document.querySelectorAll('iframe')[0].contentWindow.document.querySelectorAll('iframe')[1].contentWindow"
    ''' </summary>
    Private Function BuildFrameWindowPath(context As String) As String
        ' Converts a context path into a JS expression that reaches that frame's window. For
        ' "top/frame[0]/frame[1]", the parts are top, frame[0] and frame[1]. The first part is
        ' skipped and each later one adds .document.querySelectorAll('iframe')[n].contentWindow.
        If String.IsNullOrEmpty(context) OrElse context = "top" Then
            Return "window.top"
        End If
        Dim parts As String() = context.Split("/"c)
        Dim sb As New StringBuilder("window.top")
        For i As Integer = 1 To parts.Length - 1
            ' Takes the first run of digits in a segment, so "frame[12]" yields 12.
            Dim frameNumber As String = System.Text.RegularExpressions.Regex.Match(parts(i), "\d+").Value
            ' 使用contentWindow而不是contentDocument.defaultView
            sb.Append($".document.querySelectorAll('iframe')[{frameNumber}].contentWindow")
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' 关闭所有弹窗
    ''' </summary>
    ''' <returns>是否成功</returns>
    Public Function CloseAllLayers(Optional wait As Boolean = False) As Boolean Implements ICDPWebSocket.CloseAllLayers
        ' In the top document and each reachable iframe, calls layer.closeAll on that document's
        ' window when the API is present. It then removes every remaining .layui-layer and
        ' .layui-layer-shade. closedCount adds one per closeAll call and one per removed element,
        ' so a document with the API and two layers still present after closeAll adds 3.
        Try
            Dim js As String =
                "(function(){
                        try {
                            var closedCount = 0;
                            var processedDocs = new Set();
                
                            function closeAllInDoc(doc) {
                                if (!doc || processedDocs.has(doc)) return;
                                processedDocs.add(doc);
                    
                                // 尝试API关闭
                                try {
                                    if (doc.defaultView && doc.defaultView.layer) {
                                        doc.defaultView.layer.closeAll();
                                        closedCount++;
                                    }
                                } catch(e) {}
                    
                                // 强制移除所有layer
                                var layers = doc.querySelectorAll('.layui-layer');
                                layers.forEach(function(l){ 
                                    l.remove(); 
                                    closedCount++;
                                });
                    
                                var shades = doc.querySelectorAll('.layui-layer-shade');
                                shades.forEach(function(s){ s.remove(); });
                    
                                // 递归子框架
                                var iframes = doc.querySelectorAll('iframe');
                                for (var i = 0; i < iframes.length; i++) {
                                    try {
                                        if (iframes[i].contentDocument) {
                                            closeAllInDoc(iframes[i].contentDocument);
                                        }
                                    } catch(e) {}
                                }
                            }
                
                            closeAllInDoc(window.top.document);
                            return closedCount.toString();
                        } catch(e) { return '0'; }
                    })()"
            ' The count is only logged. The method returns True whenever the script runs without
            ' an exception, even if nothing was closed.
            Dim result As String = ExecuteScript(js, Nothing, 15000, False)
            DebugLog($"CloseAllLayers关闭了 {result} 个弹窗")
            If wait Then WaitForNetworkIdle(30F, 300, 100)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' [层2] 等待弹窗关闭（检测弹窗是否消失）
    ''' 用于处理CloseLayer后弹窗关闭的显示效果需要时间的场景
    ''' </summary>
    Public Function WaitForLayerClose(Optional timeoutSeconds As Single = 10, Optional context As String = "", Optional layerIndex As Integer = -1) As Boolean Implements ICDPWebSocket.WaitForLayerClose
        ' Polls every 200 ms until the layer is gone or timeoutSeconds passes (10 seconds gives
        ' 10000 ms), returning True on disappearance and False on timeout. There is no Try here,
        ' so an exception from the lookups reaches the caller.
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' With a context or an index, the wait is for that one layer, and FindLayerInContext
        ' returning Nothing counts as closed.
        If Not String.IsNullOrEmpty(context) OrElse (layerIndex >= 0) Then
            Do While sw.ElapsedMilliseconds < (timeoutSeconds * 1000)
                Dim layer As JObject = FindLayerInContext(context, layerIndex)
                If layer Is Nothing Then Return True
                Threading.Thread.Sleep(200)
            Loop
        Else
            Do While sw.ElapsedMilliseconds < (timeoutSeconds * 1000)
                Dim result As String = GetAllLayersCrossFrame()
                ' Without filters, the wait is for all layers. An empty result, "[]" or "{}"
                ' counts as closed at once.
                If Not String.IsNullOrEmpty(result) AndAlso result <> "[]" AndAlso result <> "{}" Then
                    ' A non-empty result that is not an array, such as an error object, neither
                    ' returns nor throws, so polling goes on until the timeout.
                    If result.StartsWith("[") Then
                        Dim layers As JArray = JArray.Parse(result)
                        If layers.Count = 0 Then Return True
                    End If
                Else
                    Return True
                End If
                Threading.Thread.Sleep(200)
            Loop
        End If
        Return False
    End Function

    ''' <summary>
    ''' 在弹窗内查找元素（支持跨iframe）
    ''' </summary>
    ''' <param name="selector">CSS选择器</param>
    ''' <param name="context">弹窗所在context名称</param>
    ''' <param name="layerIndex">弹窗编号，-1表示自动选择z-index最高的</param>
    ''' <returns>找到的元素，未找到返回Nothing</returns>
    Public Function FindElementInLayer(selector As String, Optional context As String = "", Optional layerIndex As Integer = -1) As IWebElement Implements ICDPWebSocket.FindElementInLayer
        Try
            Dim elements As IWebElementCollection = FindElementsInLayer(selector, context, layerIndex)
            ' Takes the first element of FindElementsInLayer's result, which is already empty
            ' rather than Nothing on failure.
            Return If(elements IsNot Nothing AndAlso elements.Count > 0, elements(0, ""), Nothing)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 在弹窗内查找所有匹配元素（支持跨iframe）
    ''' </summary>
    ''' <param name="selector">CSS选择器</param>
    ''' <param name="context">弹窗所在context名称</param>
    ''' <param name="layerIndex">弹窗编号，-1表示自动选择z-index最高的</param>
    ''' <returns>找到的元素集合</returns>
    Public Function FindElementsInLayer(selector As String, Optional context As String = "", Optional layerIndex As Integer = -1) As IWebElementCollection Implements ICDPWebSocket.FindElementsInLayer
        Try
            Dim layer As JObject = FindLayerInContext(context, layerIndex)
            ' Every failure path returns an empty collection instead of Nothing, so callers can
            ' read Count directly.
            If layer Is Nothing Then Return New WebElementCollection(New IWebElement() {}, "")
            Dim layerContext As String = layer("context").ToString()
            Dim timesIndex As Integer = CInt(layer("index"))
            Dim hasIframe As Boolean = CBool(layer("hasIframe"))
            Dim savedSelector As String = _currentFrameSelector
            Try
                Dim cssSelector As String = selector
                ' For an iframe layer, the frame is switched into that iframe and the selector
                ' runs unchanged against the iframe document.
                If hasIframe Then
                    Dim iframeSelector As String = $".layui-layer[times='{timesIndex}'] .layui-layer-content iframe"
                    If Not SwitchToFrameByContext(layerContext, iframeSelector) Then Return New WebElementCollection(New IWebElement() {}, "")
                Else
                    ' For a plain layer, the selector is prefixed by the layer's content selector.
                    ' For example, input with times 2 becomes .layui-layer[times='2']
                    ' .layui-layer-content input.
                    cssSelector = $".layui-layer[times='{timesIndex}'] .layui-layer-content {selector}"
                    If layerContext = "top" Then
                        SwitchToDocument()
                    Else
                        SwitchToFrameByContext(layerContext, "")
                    End If
                End If
                Dim result As IWebElementCollection = FindElementsByCss(cssSelector, "", -1, 1, 2, "", 0F, 0, "and或or", "", "")
                ' The caller's frame is restored before returning, because later calls on this
                ' object run in the current frame.
                If String.IsNullOrEmpty(savedSelector) Then
                    SwitchToDocument()
                Else
                    SwitchToFrame(False, savedSelector, Nothing)
                End If
                Return result
            Catch
                ' Any exception during the search still restores the saved frame before returning
                ' an empty collection.
                If String.IsNullOrEmpty(savedSelector) Then
                    SwitchToDocument()
                Else
                    SwitchToFrame(False, savedSelector, Nothing)
                End If
                Return New WebElementCollection(New IWebElement() {}, "")
            End Try
        Catch ex As Exception
            Return New WebElementCollection(New IWebElement() {}, "")
        End Try
    End Function

    ''' <summary>
    ''' 点击弹窗内的按钮（简化版，本质上是调用CloseLayer）
    ''' </summary>
    ''' <param name="buttonText">按钮文本</param>
    ''' <param name="context">弹窗所在context名称</param>
    ''' <param name="layerIndex">弹窗编号，-1表示自动选择z-index最高的</param>
    ''' <param name="wait">是否等待</param>
    ''' <returns>是否成功</returns>
    Public Function ClickLayerButton(buttonText As String, Optional context As String = "", Optional layerIndex As Integer = -1, Optional wait As Boolean = False) As Boolean Implements ICDPWebSocket.ClickLayerButton
        Try
            ' The button search is delegated to CloseLayer with wait False, and the wait happens
            ' here, so it runs at most once.
            Dim result As Boolean = CloseLayer(buttonText, "button", context, layerIndex, False)
            If wait Then WaitForNetworkIdle(30F, 300, 100)
            Return result
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 设置弹窗内表单元素值
    ''' </summary>
    ''' <param name="selector">选择器</param>
    ''' <param name="value">值</param>
    ''' <param name="context">弹窗所在context名称</param>
    ''' <param name="layerIndex">弹窗编号</param>
    ''' <returns>是否成功</returns>
    Public Function SetLayerValue(selector As String, value As String, Optional context As String = "", Optional layerIndex As Integer = -1) As Boolean Implements ICDPWebSocket.SetLayerValue
        Try
            ' The value is set through the element first. Change and input events are then fired
            ' from page script so listeners see the new value.
            Dim el As IWebElement = FindElementInLayer(selector, context, layerIndex)
            If el Is Nothing Then Return False
            el.SetValue(value, False)
            ' The layer is looked up a second time to build the selector for the event script.
            Dim layer As JObject = FindLayerInContext(context, layerIndex)
            Dim layerContext As String = layer("context").ToString()
            Dim timesIndex As Integer = CInt(layer("index"))
            Dim timesSelector As String = $".layui-layer[times='{timesIndex}']"
            ' The selector's single quotes are escaped because it sits inside a single-quoted
            ' querySelector argument. Change is dispatched before input, and both bubble.
            Dim triggerJs As String =
                $"(function(){{
                            var layerEl = {BuildLayerSelectorJS(timesSelector, layerContext)};
                            if (!layerEl) return;
                            var el = layerEl.querySelector('{selector.Replace("'", "\'")}');
                            if (el) {{
                                el.dispatchEvent(new Event('change', {{bubbles:true}}));
                                el.dispatchEvent(new Event('input', {{bubbles:true}}));
                            }}
                        }})()"
            ExecuteScript(triggerJs, Nothing, 15000, False)
            ' Returns True once the event script has run, without checking whether the element was
            ' found in it.
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 序列化弹窗内的表单（通过baseSelector直接筛选form）
    ''' </summary>
    ''' <param name="baseSelector">基础选择器，默认适配所有layui弹窗内的有id的form</param>
    ''' <param name="searchText">搜索关键字，为空则处理所有form</param>
    ''' <param name="fieldList">字段清单，控制输出字段和顺序</param>
    ''' <param name="includeHidden">是否包含隐藏域</param>
    ''' <param name="includeDisabled">是否包含禁用元素</param>
    ''' <returns>form的JSON数组</returns>
    Public Function SerializeLayerForm(Optional baseSelector As String = "div[class*='layui-layer'] form[id]",
                                           Optional searchText As String = "",
                                           Optional fieldList As String = "",
                                           Optional includeHidden As Boolean = True,
                                           Optional includeDisabled As Boolean = True) As String Implements ICDPWebSocket.SerializeLayerForm
        Try
            ' Forwards to SerializeForm. The default base selector picks forms with an id inside
            ' any element whose class contains layui-layer, whatever frame or layer index they are
            ' in.
            Return SerializeForm(baseSelector, searchText, fieldList, includeHidden, includeDisabled, 0F, "")
        Catch ex As Exception
            Return "{}"
        End Try
    End Function

    ''' <summary>
    ''' [层3] 在弹窗上下文中执行JS（便捷函数）
    ''' </summary>
    Public Function ExecInLayer(script As String,
                                Optional returnByValue As Boolean = True,
                                        Optional context As String = "", Optional layerIndex As Integer = -1) As String Implements ICDPWebSocket.ExecInLayer
        ' Runs caller script in one layer's scope. There is no outer Try, so an exception from
        ' FindLayerInContext reaches the caller.
        Dim layer As JObject = FindLayerInContext(context, layerIndex)
        If layer Is Nothing Then Return "{""error"":""layer_not_found""}"
        Dim layerContext As String = layer("context").ToString()
        Dim timesIndex As Integer = CInt(layer("index"))
        Dim hasIframe As Boolean = CBool(layer("hasIframe"))
        ' An iframe layer runs the script raw in the iframe's document after switching to it, and
        ' returns ExecuteScript's output unchanged.
        If hasIframe Then
            Dim savedSelector As String = _currentFrameSelector
            Try
                Dim iframeSelector As String = $".layui-layer[times='{timesIndex}'] .layui-layer-content iframe"
                ' A failed switch returns an error object at once.
                If Not SwitchToFrameByContext(layerContext, iframeSelector) Then Return "{""error"":""switch_failed""}"
                Dim execResult As String = ExecuteScript(script, Nothing, 15000, False)
                If String.IsNullOrEmpty(savedSelector) Then
                    SwitchToDocument()
                Else
                    SwitchToFrame(False, savedSelector, Nothing)
                End If
                Return execResult
            Catch ex As Exception
                ' On an exception the saved frame is restored, and the message is returned in an
                ' error object.
                If String.IsNullOrEmpty(savedSelector) Then
                    SwitchToDocument()
                Else
                    SwitchToFrame(False, savedSelector, Nothing)
                End If
                Return $"{{""error"":""{ex.Message}""}}"
            End Try
        Else
            ' 非iframe弹窗：使用JSON编码正确处理脚本中的所有特殊字符
            Dim timesSelector As String = $".layui-layer[times='{timesIndex}']"
            ' JsonConvert.ToString yields a double-quoted, escaped literal that is valid
            ' JavaScript, so quotes and newlines in the script cannot break out of the Function
            ' body.
            Dim escapedScript As String = JsonConvert.ToString(script)  ' 使用JSON序列化处理特殊字符
            ' The script becomes the body of a function given layer, content, window and document,
            ' so it must use return to give a value. For example, "return content.children.length"
            ' yields {"success":true,"result":N}, and no return yields result null.
            Dim js As String =
                $"(function(){{
                        try {{
                                var layerEl = {BuildLayerSelectorJS(timesSelector, layerContext)};
                                if (!layerEl) return JSON.stringify({{error:'layer_not_found'}});
                                var content = layerEl.querySelector('.layui-layer-content');
                                var fn = new Function('layer', 'content', 'window', 'document', {escapedScript});
                                var result = fn(layerEl, content, window, document);
                                if (result === undefined) return JSON.stringify({{success:true, result:null}});
                                return JSON.stringify({{success:true, result:result}});
                            }} catch(e) {{
                                return JSON.stringify({{error:e.message}});
                            }}
                        }})()"
            Return ExecuteScript(js, Nothing, 15000, False)
        End If
    End Function

    ''' <summary>
    ''' 在弹窗内查找table元素（语义化封装）
    ''' </summary>
    ''' <param name="tableSelector">table选择器</param>
    ''' <param name="context">弹窗所在context名称</param>
    ''' <param name="layerIndex">弹窗编号</param>
    ''' <returns>table元素</returns>
    Public Function FindTableInLayer(Optional tableSelector As String = "table", Optional context As String = "", Optional layerIndex As Integer = -1) As IWebElement Implements ICDPWebSocket.FindTableInLayer
        ' Returns the first match of tableSelector inside the layer, using the same
        ' iframe-or-prefix rules as FindElementsInLayer.
        Return FindElementInLayer(tableSelector, context, layerIndex)
    End Function

    ''' <summary>
    ''' 在弹窗内序列化表格（支持跨iframe）
    ''' </summary>
    ''' <param name="tableSelector">表格选择器</param>
    ''' <param name="context">弹窗所在context名称</param>
    ''' <returns>JSON格式的表格数据</returns>
    Public Function SerializeLayerTable(Optional tableSelector As String = "div[class*='layui-layer'] table[id]",
                                            Optional part As String = "body",
                                            Optional fieldList As String = "",
                                            Optional mode As Object = "alldata",
                                        Optional context As String = "") As String Implements ICDPWebSocket.SerializeLayerTable
        Try
            ' 从弹窗内读取，直接复用SerializeTable
            Return SerializeTable(tableSelector, context, part, fieldList, False, mode, 1, 0F, "", "", "", "")
        Catch ex As Exception
            ' Exceptions are turned into an error object carrying the message.
            Return $"{{""error"":""{ex.Message}""}}"
        End Try
    End Function

    ''' <summary>
    ''' 获取弹窗内表格行数（适配带iframe的弹窗，含外层iframe定位优先）
    ''' </summary>
    ''' <param name="tableSelector">表格选择器（默认"table"）</param>
    ''' <param name="context">弹窗上下文名称</param>
    ''' <param name="layerIndex">弹窗编号，-1表示自动选择z-index最高的</param>
    ''' <returns>表格行数</returns>
    Public Function GetLayerTableRows(Optional tableSelector As String = "table", Optional context As String = "", Optional layerIndex As Integer = -1) As Integer Implements ICDPWebSocket.GetLayerTableRows
        ' Counts the tr elements under the first tbody of the first table matching tableSelector.
        ' Rows in thead or tfoot are not counted, but rows of tables nested inside that tbody are.
        Try
            Dim layer As JObject = FindLayerInContext(context, layerIndex)
            If layer Is Nothing Then Return 0
            Dim layerContext As String = layer("context").ToString()
            Dim timesIndex As Integer = CInt(layer("index"))
            Dim timesSelector As String = $".layui-layer[times='{timesIndex}']"
            ' When the layer content holds a reachable iframe, the table is searched in the
            ' iframe's document. Otherwise it is searched within the content element itself. A
            ' missing layer, content, table or tbody gives '0'.
            Dim js As String =
                $"(function(){{
                            try {{
                                var layerEl = {BuildLayerSelectorJS(timesSelector, layerContext)};
                                if (!layerEl) return '0';
                                var content = layerEl.querySelector('.layui-layer-content');
                                if (!content) return '0';
                
                                var iframe = content.querySelector('iframe');
                                var targetDoc = iframe && iframe.contentDocument ? iframe.contentDocument : null;
                
                                if (targetDoc) {{
                                    var table = targetDoc.querySelector('{tableSelector.Replace("'", "\'")}');
                                    if (!table) return '0';
                                    var tbody = table.querySelector('tbody');
                                    return tbody ? tbody.querySelectorAll('tr').length.toString() : '0';
                                }} else {{
                                    var table = content.querySelector('{tableSelector.Replace("'", "\'")}');
                                    if (!table) return '0';
                                    var tbody = table.querySelector('tbody');
                                    return tbody ? tbody.querySelectorAll('tr').length.toString() : '0';
                                }}
                            }} catch(e) {{ return '0'; }}
                        }})()"
            Dim result As String = ExecuteScript(js, Nothing, 15000, False)
            Dim count As Integer = 0
            ' TryParse leaves count at 0 when the script returns anything non-numeric.
            Integer.TryParse(result, count)
            Return count
        Catch ex As Exception
            Return 0
        End Try
    End Function

#End Region

End Class
End Namespace
