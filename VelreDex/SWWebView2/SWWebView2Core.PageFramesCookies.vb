' Browser automation helpers for a WinForms WebView2 control: page reload and history, HTML and
' screenshot capture, viewport control, waiting for list tables, switching between the top
' document and an iframe, cookies, page timing, and synchronous HTTP requests sent from inside the
' page. Page reads run JavaScript through ExecuteJS. ExecuteTopJS calls the core's
' ExecuteScriptAsync directly. Screenshot, viewport and cookie work goes through SendCommandSync
' as DevTools Protocol commands, each with its own timeout. Frame state (_currentFrame,
' _currentFrameSelector, _frameExecutionContextId, _currentFrameInternalId) is set by SwitchTo and
' SwitchToFrame, cleared by SwitchToDocument or on failure, and read by
' BuildScriptWithFrameContext and the CurrentFrame* properties. Most methods catch every
' exception, log it, and return a neutral value such as False, "", "[]" or zeros.
Imports System.Collections.Generic
Imports System.IO
Imports System.Management
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading.Tasks
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Threading
Namespace SWWebView2
Partial Public Class SWWebView2Core

    ''' <summary>
    ''' Frame list that GetFirstLevelFrames reads under SyncLock on the list itself, so any code
    ''' that changes it should take the same lock.
    ''' </summary>
    Private ReadOnly _frames As List(Of CoreWebView2Frame)
    ''' <summary>
    ''' Cleared to "" by SwitchToDocument together with the other frame fields.
    ''' </summary>
    Public _currentFrameInternalId As String
    ''' <summary>
    ''' Named stopwatches; TimerWaitIfLessThan only reads entries that already exist and are
    ''' running.
    ''' </summary>
    Private _timers As Dictionary(Of String, System.Diagnostics.Stopwatch) ' 计时

    ' ═══════════════════════════════════════════════════════════════
    ' WebView2 等价实现
    ' ═══════════════════════════════════════════════════════════════

    ''' <summary>
    ''' 刷新页面（WebView2 版）。
    ''' </summary>
    ''' <param name="ignoreCache">保留参数签名兼容，WebView2 Reload 不支持忽略缓存</param>
    Public Overloads Function Reload(Optional ignoreCache As Boolean = False) As Boolean
        ' The ignoreCache argument is never used; every call does a plain reload. Returns True
        ' once the reload has been requested, not after the page has loaded.
        Try
            If _core Is Nothing Then Return False
            _core.Reload()
            Return True
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 获取完整 HTML（documentElement.outerHTML）
    ''' </summary>
    Public Function GetHtml() As String
        Return ExecuteJS("return document.documentElement.outerHTML;")
    End Function

    ''' <summary>
    ''' 获取完整 HTML（GetHtml 的兼容别名，返回 documentElement.outerHTML）
    ''' </summary>
    Public Function GetOuterHtml() As String
        Return GetHtml()
    End Function

    ''' <summary>
    ''' 截当前页面截图（Base64 PNG）
    ''' </summary>
    ''' <param name="savePath">可选保存路径；提供时写文件并返回路径</param>
    Public Function GetScreenshot(Optional savePath As String = "") As String
        Try
            Dim params As New JObject() From {{"format", "png"}}
            ' Page.captureScreenshot returns the PNG as base64 in result.data. The 10-second
            ' timeout is longer than the 3 seconds the other commands in this file use.
            Dim resp = SendCommandSync("Page.captureScreenshot", params, 10000)
            If resp Is Nothing Then Return ""
            Dim dataTok = resp.SelectToken("result.data")
            If dataTok Is Nothing Then Return ""
            Dim b64 = dataTok.ToString()
            If Not String.IsNullOrEmpty(savePath) Then
                ' Invalid base64 or an unwritable path throws here, and the catch below turns that
                ' into "". WriteAllBytes replaces an existing file.
                Dim bytes = Convert.FromBase64String(b64)
                System.IO.File.WriteAllBytes(savePath, bytes)
                Return savePath
            End If
            Return b64
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 获取视口尺寸（window.innerWidth / innerHeight）
    ''' </summary>
    ''' <returns>Dictionary 含 width / height</returns>
    Public Function GetViewportSize() As Dictionary(Of String, Integer)
        Try
            ' The page builds the JSON text itself, so the .NET side only parses one flat object
            ' with two numbers.
            Dim js As String = "(function(){ return JSON.stringify({width:window.innerWidth,height:window.innerHeight}); })()"
            Dim result As String = ExecuteJS(js)
            ' An empty or non-JSON result from ExecuteJS makes Parse throw, so the caller gets
            ' width 0 and height 0. That looks the same as a zero-sized viewport.
            Dim obj As JObject = JObject.Parse(result)
            Return New Dictionary(Of String, Integer)() From {
                {"width", CInt(obj("width"))},
                {"height", CInt(obj("height"))}
            }
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return New Dictionary(Of String, Integer)() From {
                {"width", 0},
                {"height", 0}
            }
        End Try
    End Function

    ''' <summary>
    ''' 设置视口大小（Emulation.setDeviceMetricsOverride）
    ''' </summary>
    ''' <param name="width">宽（像素）</param>
    ''' <param name="height">高（像素）</param>
    Public Function SetViewportSize(width As Integer, height As Integer) As Boolean
        Try
            ' deviceScaleFactor 1 and mobile False are fixed, so only the CSS size can be changed;
            ' for example 1280 and 720 emulates a 1280×720 desktop viewport.
            Dim readyParams As New JObject() From {
                {"width", width},
                {"height", height},
                {"deviceScaleFactor", 1},
                {"mobile", False}
            }
            Dim resp = SendCommandSync("Emulation.setDeviceMetricsOverride", readyParams, 3000)
            ' Success means only that a response arrived within 3 seconds; the response content is
            ' not checked.
            Return resp IsNot Nothing
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 获取第 index 个匹配 form[id] 的ID（同 table[id][style] 原理）
    ''' </summary>
    ''' <param name="selector">默认“form[id]”</param>
    ''' <returns>前缀 + id；无匹配返回空</returns>
    Public Function CurrentFormId(Optional selector As String = "form[id]",Optional 前缀 As String = "#",Optional index As Integer = 0) As String
        Try
            ' JsonConvert.ToString turns the selector into a quoted JS string literal, so quotes
            ' in it cannot break the script. The index is an integer inserted as is; an index out
            ' of range, including a negative one, finds no element and gives ''.
            Dim js As String = $"(function(){{ var forms=document.querySelectorAll({JsonConvert.ToString(selector)}); " &
                               $"if(forms[{index}]) return forms[{index}].id||''; return ''; }})()"
            Dim result As String = ExecuteJS(js)
            ' For example, forms[0].id = "login" with the default prefix gives "#login". A
            ' matching form whose id is empty also gives "", never the bare prefix.
            Return If(String.IsNullOrEmpty(result), "", 前缀 & result)
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 返回第 index 个匹配 table[id][style] 元素的ID属性（同 form 原理）
    ''' </summary>
    ''' <param name="selector">默认查找有内联样式的table</param>
    ''' <returns>前缀 + id；若无表格返回空</returns>
    Public Function CurrentTableId(Optional selector As String = "table[id][style]",Optional 前缀 As String = "#",Optional index As Integer = 0) As String
        Try
            ' Same lookup as CurrentFormId, but by default it picks tables that have both an id
            ' and an inline style attribute.
            Dim js As String = $"(function(){{ var tbls=document.querySelectorAll({JsonConvert.ToString(selector)}); " &
                               $"if(tbls[{index}]) return tbls[{index}].id||''; return ''; }})()"
            Dim result As String = ExecuteJS(js)
            Return If(String.IsNullOrEmpty(result), "", 前缀 & result)
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 后退
    ''' </summary>
    ''' <param name="wait">是否等待网络空闲</param>
    Public Function GoBack(Optional wait As Boolean = False) As Boolean
        Try
            If _core Is Nothing Then Return False
            ' When there is no history entry the call still returns True without navigating, so
            ' True does not prove that the page changed.
            If _core.CanGoBack Then
                _core.GoBack()
                ' The second argument is the idle window, 500 ms.
                If wait Then WaitForNetworkIdle(10.0F, 500, 200)
            End If
            Return True
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 前进
    ''' </summary>
    ''' <param name="wait">是否等待网络空闲</param>
    Public Function GoForward(Optional wait As Boolean = False) As Boolean
        Try
            If _core Is Nothing Then Return False
            If _core.CanGoForward Then
                _core.GoForward()
                ' The result of the idle wait is ignored; a timeout there still returns True.
                If wait Then WaitForNetworkIdle(10.0F, 500, 200)
            End If
            Return True
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' 始终在主文档执行 JS，不继承当前 iframe 上下文，返回原值
    ''' </summary>
    ''' <param name="script">JS 脚本（支持 return / 完整语句 / 表达式）</param>
    <ComVisible(False)>
    Public Function ExecuteTopJS(script As String) As String
        Try
            Dim wrapped As String
            ' Three shapes are recognised. A script starting with "return " (any letter case) is
            ' used as a function body. Any other script containing ";" is also used as a body, so
            ' it must contain its own return or the result is undefined. Anything else is treated
            ' as one expression and returned. For example "'a;b'" holds a semicolon, lands in the
            ' body branch and yields undefined.
            Dim trimmed = script.Trim()
            If trimmed.ToLower().StartsWith("return ") Then
                ' The try/catch inside the page turns a script error into '', so a page exception
                ' does not reach the catch below.
                wrapped = $"(function(){{ try{{ {trimmed} }}catch(e){{ return ''; }} }})()"
            ElseIf trimmed.Contains(";") Then
                wrapped = $"(function(){{ try{{ {trimmed} }}catch(e){{ return ''; }} }})()"
            Else
                wrapped = $"(function(){{ try{{ return ({trimmed}); }}catch(e){{ return ''; }} }})()"
            End If
            ' Runs on _core directly and never goes through BuildScriptWithFrameContext, so a
            ' selected iframe has no effect. ExecuteScriptAsync gives the result as JSON text;
            ' UnwrapWebView2Result can turn that into a plain string.
            Return PumpWaitAsync(Function() _core.ExecuteScriptAsync(wrapped), 8000)
        Catch ex As Exception
            Log("[ExecuteTopJS] " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' 最近一次 WaitListReady 成功匹配到的列表指纹（可用于决定是否采集）
    ''' </summary>
    Public ReadOnly Property LastListFingerprint() As String
        Get
            Return _lastListFingerprint
        End Get
    End Property
    ''' <summary>
    ''' Written on every poll where WaitListReady sees phase 'ok', including polls where it keeps
    ''' waiting, so after a timeout it holds the last fingerprint seen.
    ''' </summary>
    Private _lastListFingerprint As String

    ''' <summary>
    ''' 等待列表渲染就绪（第一道：网络空闲；第二道：DOM 数据行存在 + loading 消失）
    ''' </summary>
    Public Function WaitListReady(Optional targetPage As Integer = 0,Optional containerSelector As String = ".fixed-table-pagination",Optional tableSelector As String = "table[id][style]",Optional timeoutSeconds As Single = 20.0F,Optional requireChangeFrom As String = "") As Boolean
        Try
            ' Zero or negative timeouts fall back to 20 seconds.
            If timeoutSeconds <= 0 Then timeoutSeconds = 20.0F
            ' The network stage gets 60% of the timeout, for example 12 seconds out of 20. The DOM
            ' budget below starts only after this call returns, so the whole wait can run past
            ' timeoutSeconds.
            Dim net = WaitForNetworkIdle(CSng(timeoutSeconds * 0.6), 500, 150)
            If Not net Then Log("[WaitListReady] 网络空闲未达成，转入 DOM 校验")

            ' Concatenating "" turns Nothing into an empty string. Its JS literal "" is falsy, so
            ' the script skips the container or table lookup instead of failing.
            Dim cSafe = JsonConvert.ToString(containerSelector & "")
            Dim tSafe = JsonConvert.ToString(tableSelector & "")

            ' Three checks in order. First, any visible loading overlay with a non-zero size
            ' reports 'loading'. Next, the page number comes from the digits in the active
            ' pagination link, with 0 if there is none. Last, the first visible table candidate
            ' (or the first candidate) gives a tbody row count without 'no-records-found' rows,
            ' plus the first row's text with whitespace collapsed and cut to 120 characters.
            Dim checkJs As String =
                "(function(){try{var loads=document.querySelectorAll('.fixed-table-loading,.skeleton,.el-loading-mask,.dataTables_processing');" &
                "for(var i=0;i<loads.length;i++){var s=window.getComputedStyle(loads[i]);" &
                "if(s.display!=='none'&&s.visibility!=='hidden'){var r=loads[i].getBoundingClientRect();" &
                "if(r.width>0&&r.height>0)return JSON.stringify({phase:'loading'});}}" &
                "var c=(" & cSafe & ")?document.querySelector(" & cSafe & "):null;var pg=0;" &
                "if(c){var a=c.querySelector('.page-item.active a,.pagination li.active a');" &
                "if(a){var m=(a.textContent||'').replace(/\D/g,'');if(m)pg=parseInt(m,10);}}" &
                "var t=null;var cands=(" & tSafe & ")?document.querySelectorAll(" & tSafe & "):[];" &
                "for(var i=0;i<cands.length;i++){var r2=cands[i].getBoundingClientRect();" &
                "if(r2.width>0&&r2.height>0){t=cands[i];break;}}if(!t&&cands.length)t=cands[0];" &
                "var rows=0,first='';if(t){var tb=t.querySelector('tbody');if(tb){var trs=tb.querySelectorAll('tr');" &
                "for(var i=0;i<trs.length;i++){if(trs[i].classList.contains('no-records-found'))continue;rows++;" &
                "if(!first)first=(trs[i].innerText||'').replace(/\s+/g,' ').trim().substring(0,120);}}}" &
                "return JSON.stringify({phase:'ok',page:pg,rows:rows,fp:pg+'#'+rows+'#'+first});" &
                "}catch(e){return JSON.stringify({phase:'error',msg:e.message});}})()"

            Dim sw = Stopwatch.StartNew()
            Dim budget = CLng(timeoutSeconds * 1000)
            ' Polls every 150 ms. 'loading' and 'error' results and empty replies just wait for
            ' the next poll until the budget runs out.
            Do
                Dim json As String = ExecuteJS(checkJs)
                If Not String.IsNullOrEmpty(json) AndAlso json.StartsWith("{") Then
                    ' Input that starts with "{" but is not valid JSON throws here; the catch ends
                    ' the whole wait with False.
                    Dim o = JObject.Parse(json)
                    Dim phase As String = If(o("phase") IsNot Nothing, o("phase").ToString(), "")
                    If phase = "ok" Then
                        ' The fingerprint is page#rows#firstRowText. For example page 3 with 10
                        ' rows whose first row reads "A  B" gives "3#10#A B".
                        _lastListFingerprint = If(o("fp") IsNot Nothing, o("fp").ToString(), "")
                        ' Passing the fingerprint captured before a page change makes the wait go
                        ' on until the table content differs from it.
                        If requireChangeFrom <> "" AndAlso _lastListFingerprint = requireChangeFrom Then
                            ' 继续等
                        Else
                            ' A page number of 0 means no active pagination link was found, and
                            ' that is accepted as a match. A table with zero rows also counts as
                            ' ready.
                            If targetPage > 0 Then
                                Dim pg As Integer = 0
                                Integer.TryParse(If(o("page") IsNot Nothing, o("page").ToString(), "0"), pg)
                                If pg > 0 AndAlso pg <> targetPage Then
                                    If sw.ElapsedMilliseconds >= budget Then Return False
                                    Thread.Sleep(150)
                                    Continue Do
                                End If
                            End If
                            Return True
                        End If
                    End If
                End If
                If sw.ElapsedMilliseconds >= budget Then
                    Log("[WaitListReady] 超时(" & timeoutSeconds & "s)")
                    Return False
                End If
                Thread.Sleep(150)
            Loop
        Catch ex As Exception
            Log("[WaitListReady] 异常: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 若计时器已走时间少于基数秒，则等待补足差额（最长 60 秒）；否则不阻塞
    ''' </summary>
    ''' <param name="key">计时器key值</param>
    ''' <param name="minSeconds">秒数基数</param>
    Public Function TimerWaitIfLessThan(key As String, minSeconds As Double) As Boolean
        If Not _timers.ContainsKey(key) Then Return False
        If Not _timers(key).IsRunning Then Return False
        ' For example minSeconds 5 with 3200 ms elapsed gives remain = 1800, so it sleeps 1.8 s. A
        ' missing or stopped timer, or one already past the minimum, returns False without
        ' waiting.
        Dim remain As Long = CLng(minSeconds * 1000) - _timers(key).ElapsedMilliseconds
        If remain <= 0 Then Return False
        ' Any wait is capped at 60 seconds, whatever minSeconds is.
        SleepWithDoEvents(CInt(Math.Min(remain, 60000)))
        Return True
    End Function


    ''' <summary>
    ''' 切换到 iframe（优先 CSS 选择器，可选 name 降级），最多等待 10 秒
    ''' </summary>
    Public Function SwitchToFrame(Optional forceReconnect As Boolean = False, Optional frameSelector As String = "iframe[name]:not([style*=""display: none""])", Optional name As String = Nothing) As Boolean
        Try
            ' The async work is started here and then polled with DoEvents, so the UI thread keeps
            ' pumping messages while it waits for up to 10 seconds.
            Dim task = SwitchToFrameAsync(forceReconnect, frameSelector, name)
            Dim sw = Stopwatch.StartNew()
            Do While Not task.IsCompleted
                ' On timeout the task keeps running and frame state is not cleared, so it can
                ' still change that state after False has been returned.
                If sw.ElapsedMilliseconds > 10000 Then Log("[SwitchToFrame] 超时（后台继续）") : Return False
                Application.DoEvents()
                Thread.Sleep(10)
            Loop
            ' A faulted task reports only its first inner exception before frame state is reset. A
            ' canceled task makes task.Result throw, which lands in the catch below.
            If task.IsFaulted Then
                Log($"[SwitchToFrame] 失败: {task.Exception.InnerExceptions(0).Message}")
                ClearFrameState()
                Return False
            End If
            Return task.Result
        Catch ex As Exception
            Log($"[SwitchToFrame] 异常: {ex.Message}")
            ClearFrameState()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Resets every frame field so later scripts target the top document. _frames is left
    ''' unchanged.
    ''' </summary>
    Public Function SwitchToDocument() As Boolean
        _currentFrame = Nothing
        _currentFrameSelector = ""
        _frameExecutionContextId = 0
        _currentFrameInternalId = ""
        Log("[SwitchToDocument] 已回退到主文档")
        Return True
    End Function

    ''' <summary>
    ''' 把脚本包装到当前 iframe 上下文：已缓存 _currentFrame 时返回原始脚本；
    ''' 仅有选择器时经 iframe.contentWindow 执行。
    ''' </summary>
    Private Function BuildScriptWithFrameContext(script As String) As String
        ' A cached frame object takes priority over the selector: the script is returned
        ' unchanged, so this method adds no wrapping in that case.
        If _currentFrame IsNot Nothing Then
            ' 框架可能是异域的，不进行跨域执行
            Log("[BuildScriptWithFrameContext] _currentFrame 已缓存，返回原始脚本（跨域安全模式）")
            Return script
        End If
        '检测 _currentFrameSelector 字符串，作为兜底
        If String.IsNullOrEmpty(_currentFrameSelector) Then
            ' With no frame cached and no selector set, scripts run in the top document unchanged.
            Return script
        Else
            ' _currentFrameSelector 存在但 _currentFrame 为 Nothing，用字符串拼接兜底
            ' 跨域 iframe 的写操作（setSelectValue/setInputValue）不会成功
            ' Fallback path: the script becomes the body of "return ...", so it must be a single
            ' expression. It runs with this bound to the iframe's window. Plain document inside it
            ' still refers to the top document. The result is null when the iframe, its document
            ' or its body is missing. Single quotes in the selector are escaped because it is
            ' embedded in a single-quoted literal.
            Return $"(function(){{ var frame=document.querySelector('{_currentFrameSelector.Replace("'", "\'")}'); " &
                   $"if(frame&&frame.contentWindow){{ var cw=frame.contentWindow; var doc=cw.document; " &
                   $"if(!doc) return null; if(!doc.body) return null; " &
                   $"var __f=function(){{ return {script}; }}; " &
                   $"return __f.call(cw); }} return null; }})()"
        End If
    End Function


    ''' <summary>
    ''' 统一切换函数(SwitchTo = SwitchToFrame)
    ''' </summary>
    ''' <param name="identifier">iframe选择器字符串</param>
    ''' <param name="matchMode">任意值（统一行为，不影响结果）</param>
    ''' <param name="matchMode_0自动识别1索引2标题3URL">可省略</param>
    ''' <returns>是否切换成功</returns>
    Public Function SwitchTo(identifier As Object, Optional matchMode As Integer = 0, Optional matchMode_0自动识别1索引2标题3URL As String = "") As Boolean
        ' Only string identifiers are handled. The selector is stored before the switch is tried,
        ' so if SwitchToFrame times out it stays set and IsFrameSwitchedSuccessfully returns
        ' False. Both matchMode parameters are ignored, and any other type returns False without
        ' touching frame state.
        If TypeOf identifier Is String Then
            _currentFrameSelector = CStr(identifier)
            Return SwitchToFrame(, _currentFrameSelector)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' 切换窗口（单窗口模型）
    ''' 当前页 URL 或标题已匹配时不切换。
    ''' 否则 No=1 打开完整网址/当前页面，No=2 兼容别名：WebView2 不支持新开标签，按 No=1 处理。
    ''' </summary>
    Public Function SwitchToWindow(url As String, Optional timeoutSeconds As Single = 30.0F, Optional No As Integer = 1, Optional No若完整网址_当前页面1新开页面2 As String = "", Optional 可匹配url或title切换_支持星号通配符 As String = "") As Boolean
        Try
            If _core Is Nothing Then Return False
            Dim currentUrl = If(_core.Source, "")
            Dim currentTitle = If(_core.DocumentTitle, "")
            ' The wildcard pattern, when given, replaces url for matching only; navigation still
            ' uses url.
            Dim matchTarget = If(Not String.IsNullOrEmpty(可匹配url或title切换_支持星号通配符), 可匹配url或title切换_支持星号通配符, url)

            ' 判断当前页是否已匹配
            If Not String.IsNullOrEmpty(matchTarget) Then
                If matchTarget.Contains("*") Then
                    Dim reg As String = System.Text.RegularExpressions.Regex.Escape(matchTarget).Replace("\*", ".*")
                    If System.Text.RegularExpressions.Regex.IsMatch(currentUrl, reg, System.Text.RegularExpressions.RegexOptions.IgnoreCase) OrElse System.Text.RegularExpressions.Regex.IsMatch(currentTitle, reg, System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then
                        Log("[SwitchToWindow] 当前页已匹配，无需切换: " & currentUrl)
                        Return True
                    End If
                Else
                    ' Without "*" this is a case-insensitive substring test against both the URL
                    ' and the title.
                    If currentUrl.IndexOf(matchTarget, StringComparison.OrdinalIgnoreCase) >= 0 OrElse currentTitle.IndexOf(matchTarget, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Log("[SwitchToWindow] 当前页已匹配，无需切换: " & currentUrl)
                        Return True
                    End If
                End If
            End If

            ' WebView2 单窗口模型不支持新开标签；保留参数仅兼容外部调用。
            If No = 2 Then
                Log("[SwitchToWindow] WebView2 单窗口模型不支持新开标签，No=2 按 No=1 处理")
            End If

            Dim navUrl = (If(url, "")).Trim()
            If navUrl.Length = 0 Then
                Log("[SwitchToWindow] 未提供网址且当前页不匹配")
                Return False
            End If
            ' Only absolute http or https addresses are navigated to; a relative path or bare host
            ' returns False.
            If Not navUrl.StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso Not navUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                Log("[SwitchToWindow] 非完整网址且当前页不匹配，无法切换: " & navUrl)
                Return False
            End If
            Return Navigate(navUrl, timeoutSeconds, 1, "")
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' 当前 iframe CSS 选择器（未切换时为空）
    ''' </summary>
    Public ReadOnly Property CurrentFrameSelector As String
        Get
            Return _currentFrameSelector
        End Get
    End Property

    ''' <summary>
    ''' 当前 iframe 名称（从缓存的 _currentFrame 读取）
    ''' </summary>
    Public ReadOnly Property CurrentFrameName As String
        Get
            ' Empty whenever no frame object is cached, including selector-only fallback mode.
            If _currentFrame Is Nothing Then Return ""
            Return _currentFrame.Name
        End Get
    End Property

    ''' <summary>
    ''' 当前 frame 信息（标签 + 选择器）
    ''' </summary>
    Public ReadOnly Property CurrentFrameInfo As String
        Get
            If String.IsNullOrEmpty(_currentFrameSelector) Then Return "顶层文档"
            Return $"框架[{_currentFrameSelector}]"
        End Get
    End Property

    Public Function IsFrameSwitchedSuccessfully() As Boolean
        ' The top document always counts as success. With a selector set, success requires the
        ' cached frame object, so selector-only fallback counts as a failure.
        If String.IsNullOrEmpty(_currentFrameSelector) Then Return True
        Return _currentFrame IsNot Nothing
    End Function

    Public Function GetFirstLevelFrames() As String
        Dim result As New List(Of String)
        ' Entries are joined with "; "; an empty list gives "".
        SyncLock _frames
            For Each f In _frames
                result.Add($"Frame Name={f.Name}, Source={GetFrameSource(f)}")
            Next
        End SyncLock
        Return String.Join("; ", result)
    End Function


    Public Function GetFrameTree() As String
        Try
            ' 先探测
            Return ProbeFrames()
        Catch ex As Exception
            ' Any exception from probing comes back as a small JSON object with an error field
            ' instead of being thrown.
            Return "{""error"":""" & ex.Message & """}"
        End Try
    End Function

    Public Function UnwrapWebView2Result(rawResult As String) As String
        ' Empty text and the literals null and undefined all become "".
        If String.IsNullOrEmpty(rawResult) OrElse rawResult = "null" OrElse rawResult = "undefined" Then Return ""
        Try
            Dim token As JToken = JToken.Parse(rawResult)
            ' JSON strings are unquoted and unescaped, for example "\"abc\"" becomes abc. Numbers,
            ' objects and arrays are re-serialised compactly, for example {"a": 1} becomes
            ' {"a":1}. Text that is not JSON is returned as it is.
            If token.Type = JTokenType.String Then Return token.Value(Of String)()
            Return token.ToString(Newtonsoft.Json.Formatting.None)
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return rawResult
        End Try
    End Function

    Public Function GetCookiesJson() As String
        Try
            Dim params As New JObject()
            ' Only cookies that apply to the current page URL are requested. A missing _core
            ' throws and gives "[]".
            params.Add("urls", New JArray() From {_core.Source})
            Dim resp = SendCommandSync("Network.getCookies", params, 3000)
            If resp Is Nothing Then Return "[]"
            Dim cookiesTok = resp.SelectToken("result.cookies")
            Return If(cookiesTok IsNot Nothing, cookiesTok.ToString(Newtonsoft.Json.Formatting.None), "[]")
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return "[]"
        End Try
    End Function

    Public Function GetCookie(name As String) As String
        Try
            Dim jsonStr = GetCookiesJson()
            Dim arr As JArray = JArray.Parse(jsonStr)
            For Each c As JToken In arr
                ' The name comparison is exact and case-sensitive. If several cookies share a name
                ' (different paths or domains), the first in the array wins. A missing cookie and
                ' an empty value both give "".
                If c("name") IsNot Nothing AndAlso c("name").ToString() = name Then
                    Return c("value").ToString()
                End If
            Next
            Return ""
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return ""
        End Try
    End Function

    Public Function SetCookie(name As String, value As String, Optional domain As String = "", Optional path As String = "/", Optional expires As Double = 0) As Boolean
        Try
            Dim url As String = _core.Source
            ' 如果 domain 为空则取当前域名
            If String.IsNullOrEmpty(domain) Then
                Try
                    ' If the current URL cannot be parsed, domain stays empty and the command is
                    ' still sent.
                    Dim u As New Uri(url) : domain = u.Host
                Catch ex As Exception : Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message) : End Try
            End If
            Dim params As New JObject() From {
                {"name", name}, {"value", value}, {"url", url}, {"domain", domain}, {"path", path}
            }
            ' Without a positive expires the cookie is a session cookie. The DevTools Protocol
            ' reads expires as seconds since the Unix epoch.
            If expires > 0 Then params("expires") = expires
            Dim resp = SendCommandSync("Network.setCookie", params, 3000)
            If resp Is Nothing Then Return False
            Dim successTok = resp.SelectToken("result.success")
            ' Only an explicit success=true in the response counts.
            Return successTok IsNot Nothing AndAlso successTok.ToObject(Of Boolean)()
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return False
        End Try
    End Function

    Public Function DeleteCookie(name As String, Optional domain As String = "", Optional path As String = "/") As Boolean
        Try
            Dim url As String = _core.Source
            Dim params As New JObject() From {
                {"name", name}
            }
            ' With the defaults, deletion is matched by the current URL. Otherwise domain
            ' (defaulting to the current host) and path filter it; for example ("sid", "", "/app")
            ' sends the current host and "/app".
            If String.IsNullOrEmpty(domain) AndAlso (String.IsNullOrEmpty(path) OrElse path = "/") Then
                params("url") = url
            Else
                If String.IsNullOrEmpty(domain) Then domain = New Uri(url).Host
                params("domain") = domain
                If Not String.IsNullOrEmpty(path) Then params("path") = path
            End If
            ' The response is ignored, so True only means no exception was thrown.
            SendCommandSync("Network.deleteCookies", params, 3000)
            Return True
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return False
        End Try
    End Function

    Public Function ClearCookies() As Boolean
        Try
            ' Clears the cookies of the whole browser, not only the current site. Returns True
            ' whether or not a response arrived.
            SendCommandSync("Network.clearBrowserCookies", New JObject(), 3000)
            Return True
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return False
        End Try
    End Function

    Public Function EvaluatePerformance() As Dictionary(Of String, Object)
        Try
            ' 从 window.performance.timing 读
            Dim js As String = "(function(){ var t=performance.timing; return JSON.stringify({dns:t.domainLookupEnd-t.domainLookupStart,connect:t.connectEnd-t.connectStart,response:t.responseEnd-t.responseStart,dom:t.domComplete-t.domLoading,load:t.loadEventEnd-t.loadEventStart}); })()"
            Dim result As String = ExecuteJS(js)
            Dim obj As JObject = JObject.Parse(result)
            ' Json.NET stores whole numbers as Long, so callers should not cast the Object values
            ' straight to Integer.
            Return obj.ToObject(Of Dictionary(Of String, Object))()
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return New Dictionary(Of String, Object)()
        End Try
    End Function



    ''' <summary>
    ''' 发送自定义 HTTP 请求（页面内同步 XHR）
    ''' </summary>
    Public Function HttpRequest(url As String, Optional method As String = "GET", Optional postData As String = "", Optional contentType As String = "", Optional customHeaders As Object = Nothing, Optional timeoutMs As Integer = 30000, Optional returnBinary As Boolean = False) As Object
        Try
            ' The XHR is synchronous (third argument false), so ExecuteJS gets the response
            ' directly. Being made from the page, it runs under the page's origin and cookies. An
            ' empty contentType becomes the falsy literal "", so no header is set.
            Dim js As String = $"(function(){{ var xhr=new XMLHttpRequest(); xhr.open({JsonConvert.ToString(method)},{JsonConvert.ToString(url)},false); " &
                               $"if({JsonConvert.ToString(contentType)}) xhr.setRequestHeader('Content-Type',{JsonConvert.ToString(contentType)}); " &
                               $"if({returnBinary.ToString().ToLower()}) xhr.overrideMimeType('text/plain; charset=x-user-defined'); " &
                               $"xhr.send({JsonConvert.ToString(postData)}); " &
                               $"if(xhr.status>=200&&xhr.status<300){{ " &
                               $"if({returnBinary.ToString().ToLower()}){{ var s=xhr.responseText,b=''; for(var i=0;i<s.length;i++) b+=String.fromCharCode(s.charCodeAt(i)&255); return btoa(b); }} return xhr.responseText; }} " &
                               $"return '__ERROR__:'+xhr.status+' '+xhr.statusText; }})()"
            Dim result As String = ExecuteJS(js)
            ' A successful binary call returns a Byte() array. Every other outcome is a String:
            ' the body, or "__ERROR__:" with status and status text.
            If returnBinary AndAlso Not result.StartsWith("__ERROR__") Then
                Return Convert.FromBase64String(result)
            End If
            Return result
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return "__ERROR__: exception"
        End Try
    End Function

    Public Function HttpGet(url As String, Optional timeoutMs As Integer = 30000) As String
        ' returnBinary stays False, so HttpRequest always returns a String here and CStr does not
        ' fail.
        Return CStr(HttpRequest(url, "GET", "", "", Nothing, timeoutMs))
    End Function

    Public Function HttpPost(url As String, postData As String, Optional contentType As String = "application/json", Optional timeoutMs As Integer = 30000) As String
        Return CStr(HttpRequest(url, "POST", postData, contentType, Nothing, timeoutMs))
    End Function

    Public Function FetchByXHR(url As String, Optional method As String = "POST", Optional payload As String = "", Optional headers As Object = Nothing, Optional contentType As String = "application/json;charset=UTF-8", Optional timeoutMs As Integer = 15000) As String
        Try
            Dim headersJs As String = "{}"
            ' The headers object is serialised to JSON; each of its own properties becomes one
            ' request header, set after Content-Type so that a Content-Type entry in it is set as
            ' well.
            If headers IsNot Nothing Then headersJs = Newtonsoft.Json.JsonConvert.SerializeObject(headers)
            ' Content-Type is always sent, unlike HttpRequest, and any non-2xx status comes back
            ' as "__ERROR__:" with status and text.
            Dim js As String = $"(function(){{ var xhr=new XMLHttpRequest(); xhr.open({Newtonsoft.Json.JsonConvert.ToString(method)},{Newtonsoft.Json.JsonConvert.ToString(url)},false); " & $"xhr.setRequestHeader('Content-Type',{Newtonsoft.Json.JsonConvert.ToString(contentType)}); " & $"var h={headersJs}; for(var k in h){{ if(h.hasOwnProperty(k)) xhr.setRequestHeader(k,h[k]); }} " & $"xhr.send({Newtonsoft.Json.JsonConvert.ToString(payload)}); " & $"if(xhr.status>=200&&xhr.status<300) return xhr.responseText; " & $"return '__ERROR__:'+xhr.status+' '+xhr.statusText; }})()"
            Return ExecuteJS(js)
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
            Return "__ERROR__: exception"
        End Try
    End Function

End Class
End Namespace
