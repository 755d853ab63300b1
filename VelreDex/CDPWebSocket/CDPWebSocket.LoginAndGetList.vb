' Automates a Chromium page over the DevTools protocol to log into a single-window site, using
' either a card password or account credentials. It also classifies the current page by URL and
' host, repairs page health without leaving the current page, and lists debugger targets from the
' /json/list HTTP endpoint. The login methods locate fields with CSS lookups, fall back to
' injected scripts, then poll Url and Title until the page leaves the login path. SwHttpTopPageUrl
' and GetList share _httpClient and FilterTabSearch, and GetList may launch chrome.exe on port
' 9222 when its first request fails. Status for callers goes into _pubInfo, and diagnostics go to
' DebugLog.
Imports System.Runtime.InteropServices
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Reflection
Imports System.Threading
Imports WebSocket4Net
Imports System.Collections.Concurrent
Imports System.Net.Sockets
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

    '=== 全局 HttpClient 单例 ===
    '当前控制的页面端口（避免与_port冲突，记录本DLL当前管理的端口，用于与ActivePort对齐）

    '=== 公共信息返回通道 ===
    '用于返回一些情况下的特殊信息。方法运行过程中产生的状态信息应尽量写入实例的_pubInfo字段，通过该字段开放上抛。

    Private Function PerformCardLogin(cardPassword As String, maxWaitSeconds As Integer) As Boolean
        ' Card login switches the page to the card tab, types the card password and ticks the
        ' agreement box. It then presses a login button and polls until the URL shows the business
        ' page. Every failure path, including exceptions, returns False rather than throwing, so
        ' the caller decides whether to retry.
        Try
            Dim pwdInput As IWebElement = Nothing
            ' The injected script shows #cardLogin, hides #userLogin and marks the card tab as
            ' selected. It then checks #checkboxIntel and fires a bubbling change event so
            ' listeners on the page see the tick, and returns 'ok' or 'err:' plus the message.
            Dim activateScript As String = "(function(){try{var card=document.getElementById('cardLogin');var user=document.getElementById('userLogin');if(card&&user){card.style.display='block';user.style.display='none';var liA=document.getElementById('loginByAccount');var liC=document.getElementById('loginByCA');if(liC)liC.className='firstLi tabSelect';if(liA)liA.className='firstLi';}var cb=document.getElementById('checkboxIntel');if(cb&&!cb.checked){cb.checked=true;cb.dispatchEvent(new Event('change',{bubbles:true}));}return 'ok';}catch(e){return 'err:'+e.message;}})()"
            Dim activateResult As String = ExecuteScript(activateScript, Nothing, 1000, False)
            ' A failed activation is only logged, and the password lookup below still runs.
            If activateResult.StartsWith("err:") Then DebugLog("【PerformCardLogin】卡签激活/协议勾选异常: " & activateResult)
            ' A short pause lets the page react to the tab switch before elements are queried.
            Thread.Sleep(200)
            ' Lookup order is #password scoped to #cardLogin first, so the account form's field is
            ' not picked when both exist. Next comes any #password, then any password input inside
            ' #cardLogin.
            If ElementExists("#cardLogin #password") Then
                pwdInput = FindElementByCss("#cardLogin #password", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
            ElseIf ElementExists("#password") Then
                pwdInput = FindElementByCss("#password", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
            End If
            If pwdInput Is Nothing AndAlso ElementExists("#cardLogin input[type='password']") Then pwdInput = FindElementByCss("#cardLogin input[type='password']", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
            If pwdInput Is Nothing Then
                ' As a last resort, the script scans password inputs for a placeholder mentioning
                ' a password. A non-empty result only signals that one exists, and the element is
                ' then fetched with the generic password selector inside #cardLogin.
                Dim findScript As String = "
                                (function(){
                                    var c = document.querySelector('#cardLogin') || document.body;
                                    var inputs = c.querySelectorAll('input[type=""password""]');
                                    for (var i=0; i<inputs.length; i++) {
                                        var ph = inputs[i].placeholder || '';
                                        if (ph.indexOf('口令') >= 0 || ph.indexOf('密码') >= 0) return 'pwd_' + i;
                                    }
                                    return '';
                                })()"
                Dim findResult As String = ExecuteScript(findScript, Nothing, 15000, False)
                If Not String.IsNullOrEmpty(findResult) Then pwdInput = FindElementByCss("#cardLogin input[type='password']", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
            End If
            If pwdInput Is Nothing Then
                DebugLog("【PerformCardLogin】未找到卡口令输入框")
                Return False
            End If
            ' Waits up to 3000 ms for the field to be both displayed and enabled, checking roughly
            ' every 150 ms plus lookup time.
            Dim inputReady As Boolean = False
            Dim readyWatch As Stopwatch = Stopwatch.StartNew()
            While readyWatch.ElapsedMilliseconds < 3000
                ' Exceptions from a stale element are swallowed, and the element is looked up
                ' again below so the next pass uses a fresh handle.
                Try
                    If pwdInput.IsDisplayed() AndAlso pwdInput.IsEnabled() Then
                        inputReady = True
                        Exit While
                    End If
                Catch ex As Exception
                End Try
                Thread.Sleep(150)
                ' The field is found again after each sleep because the page may have replaced the
                ' node while re-rendering the form.
                If ElementExists("#cardLogin #password") Then
                    pwdInput = FindElementByCss("#cardLogin #password", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                ElseIf ElementExists("#password") Then
                    pwdInput = FindElementByCss("#password", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                End If
            End While
            ' Returning False here leaves any retry to the caller.
            If Not inputReady Then
                DebugLog("【PerformCardLogin】卡口令输入框 1s 内未就绪，放弃本次（由上层 EnsurePageHealth 兜底重试）")
                Return False
            End If
            ' Clearing first keeps a prefilled value from being joined to the new password.
            pwdInput.SendKeysClear(False)
            pwdInput.SendKeys(cardPassword, 0, False, True)
            ' Clicking the checkbox instead of setting its property lets the page's own click
            ' handlers run. Only an unchecked box is clicked, so an already ticked one is not
            ' toggled off.
            ExecuteScript("
                    (function(){
                        var c = document.querySelector('#cardLogin') || document.body;
                        var cb = c.querySelector('#checkboxIntel, input[type=""checkbox""]');
                        if (cb && !cb.checked) cb.click();
                    })()", Nothing, 15000, False)
            ' clicked records whether a button was pressed. The #loginbutton path counts as
            ' clicked without checking the outcome.
            Dim clicked As Boolean = False
            If ElementExists("#loginbutton") Then
                FindElementByCss("#loginbutton", "", 0, 1, 2, "", 0F, 0, "and或or", "", "").Click(False)
                clicked = True
            Else
                ' The fallback finds, inside #cardLogin, the first button-like element whose value
                ' or text contains the login word, clicks it and returns 'ok'.
                Dim clickScript As String = "
                            (function(){
                                var c = document.querySelector('#cardLogin') || document.body;
                                var btns = c.querySelectorAll('input[type=""button""], button, .loginBtn');
                                for (var i=0; i<btns.length; i++) {
                                    var v = (btns[i].value || btns[i].textContent || '').trim();
                                    if (v.indexOf('登录') >= 0) { btns[i].click(); return 'ok'; }
                                }
                                return '';
                            })()"
                If ExecuteScript(clickScript, Nothing, 15000, False) = "ok" Then clicked = True
            End If
            ' When no button was found, the page's doCAIdentify function is called directly if it
            ' is defined.
            If Not clicked Then
                DebugLog("【PerformCardLogin】未定位到登录按钮，执行 doCAIdentify()")
                ExecuteScript("if (typeof doCAIdentify === 'function') doCAIdentify();", Nothing, 15000, False)
            End If
            ' Polls about every 300 ms within a budget of maxWaitSeconds. For example,
            ' maxWaitSeconds = 10 gives 10000 ms, which is at most about 33 checks before script
            ' time is counted.
            Dim loginWatch As Stopwatch = Stopwatch.StartNew()
            While loginWatch.ElapsedMilliseconds < maxWaitSeconds * 1000
                Dim currentUrl As String = Url().ToLower()
                Dim currentTitle As String = Title().ToLower()
                ' Success requires a URL with neither 'login' nor 'cas' but with 'singlewindow',
                ' and a title without the login word. For example, a .../singlewindow/... business
                ' page passes, while any URL still containing 'cas' fails.
                If currentUrl.IndexOf("login") < 0 AndAlso currentUrl.IndexOf("cas") < 0 AndAlso currentUrl.IndexOf("singlewindow") >= 0 AndAlso currentTitle.IndexOf("登录") < 0 Then
                    DebugLog("【PerformCardLogin】卡登录成功，已回到业务页面")
                    ' The method re-attaches to the main document before returning so later
                    ' element calls target the business page.
                    SwitchToDocument()
                    Return True
                End If
                ' Reads the first non-empty text from the known message elements. Failing that,
                ' when #modalOverlay is displayed as flex, it reads the whitespace-collapsed text
                ' of #divContext.
                Dim message As String = ExecuteScript(" (function(){ var e = document.querySelector('#errorMsg, #info, #lg_res_msg, #server_error_para'); if (e) { var t = (e.textContent || '').trim(); if (t) return t; } var ov = document.getElementById('modalOverlay'); if (ov && ov.style.display === 'flex') { var c = document.getElementById('divContext'); if (c) { var t2 = (c.innerText || '').replace(/\s+/g, ' ').trim(); if (t2) return t2; } } return ''; })()", Nothing, 15000, False)
                If Not String.IsNullOrEmpty(message) Then
                    DebugLog("【PerformCardLogin】登录页提示: " & message)
                    ' Messages about card media, card connection, unlocking, card reissue,
                    ' certificate expiry or loss reports end the wait at once, because waiting
                    ' cannot change them. Other messages are only logged, and polling continues.
                    If message.IndexOf("卡介质") >= 0 OrElse message.IndexOf("连接卡") >= 0 OrElse message.IndexOf("解锁") >= 0 OrElse message.IndexOf("补卡") >= 0 OrElse message.IndexOf("证书过期") >= 0 OrElse message.IndexOf("挂失") >= 0 Then
                        DebugLog("【PerformCardLogin】检测到卡介质硬错误，提前结束本次卡登录")
                        Return False
                    End If
                End If
                Thread.Sleep(300)
            End While
            DebugLog("【PerformCardLogin】等待登录完成超时")
            Return False
        Catch ex As Exception
            DebugLog("【PerformCardLogin】异常: " & ex.Message)
            Return False
        End Try
    End Function

    Private Function PerformAccountLogin(username As String, password As String, maxWaitSeconds As Integer) As Boolean
        ' Account login fills the username and password, ticks the agreement box, submits, then
        ' polls every 500 ms until the URL leaves the login/cas paths and contains 'singlewindow'.
        ' A missing field is skipped silently, so the form is still submitted and the wait may
        ' simply time out.
        Try
            Dim userInput As IWebElement = Nothing
            ' Prefers the #swy id, then any text input inside #userLogin.
            If ElementExists("#swy") Then
                userInput = FindElementByCss("#swy", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
            ElseIf ElementExists("#userLogin input[type='text']") Then
                userInput = FindElementByCss("#userLogin input[type='text']", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
            End If
            If userInput IsNot Nothing Then
                userInput.SendKeysClear(False)
                userInput.SendKeys(username, 0, False, True)
            End If
            Dim pwdInput As IWebElement = Nothing
            ' The password field is chosen the same way: #swm2 first, then any password input
            ' inside #userLogin.
            If ElementExists("#swm2") Then
                pwdInput = FindElementByCss("#swm2", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
            ElseIf ElementExists("#userLogin input[type='password']") Then
                pwdInput = FindElementByCss("#userLogin input[type='password']", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
            End If
            If pwdInput IsNot Nothing Then
                pwdInput.SendKeysClear(False)
                pwdInput.SendKeys(password, 0, False, True)
            End If
            ' A captcha is only logged, and the attempt continues.
            If ElementExists("#verifyCode") Then DebugLog("【PerformAccountLogin】检测到图形验证码，自动账号登录受限")
            ExecuteScript("
                        (function(){
                            var c = document.querySelector('#checkboxIntelUser, #userLogin input[type=""checkbox""]');
                            if (c && !c.checked) c.click();
                        })()", Nothing, 15000, False)
            If ElementExists("#userLogin input[type='submit']") Then
                FindElementByCss("#userLogin input[type='submit']", "", 0, 1, 2, "", 0F, 0, "and或or", "", "").Click(False)
            Else
                ' Without a submit input, the page's userCheckPrivacy is called, and the
                ' #userLogin form is submitted only when that call returns a truthy value.
                ExecuteScript("
                            (function(){
                                if (typeof userCheckPrivacy === 'function') {
                                    if (userCheckPrivacy()) {
                                        var f = document.querySelector('#userLogin form');
                                        if (f) f.submit();
                                    }
                                }
                            })()", Nothing, 15000, False)
            End If
            Dim loginWatch As Stopwatch = Stopwatch.StartNew()
            While loginWatch.ElapsedMilliseconds < maxWaitSeconds * 1000
                Dim currentUrl As String = Url().ToLower()
                ' Unlike card login, the page title is not checked here.
                If currentUrl.IndexOf("login") < 0 AndAlso currentUrl.IndexOf("cas") < 0 AndAlso currentUrl.IndexOf("singlewindow") >= 0 Then
                    SwitchToDocument()
                    Return True
                End If
                Thread.Sleep(500)
            End While
            Return False
        Catch ex As Exception
            DebugLog("【PerformAccountLogin】异常: " & ex.Message)
            Return False
        End Try
    End Function

    Public Function IsSingleValue(args As Object, Optional treatDelimitedAsMulti As Boolean = False) As Boolean Implements ICDPWebSocket.IsSingleValue
        ' Returns True for a String or any boxed value type, and False for Nothing or other
        ' reference types such as arrays. For example, 5 gives True, "a,b" with
        ' treatDelimitedAsMulti gives False, and New Object() {} gives False.
        If args Is Nothing Then
            Return False
        ElseIf TypeOf args Is String Then
            If treatDelimitedAsMulti Then
                Dim text As String = CStr(args)
                ' Both the ASCII and full-width comma and bar count as separators. Without
                ' treatDelimitedAsMulti, any string counts as a single value.
                If text.Contains(",") OrElse text.Contains("，") OrElse text.Contains("|") OrElse text.Contains("｜") Then Return False
            End If
            Return True
        Else
            If TypeOf args Is ValueType Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    Public Function IsSingleWindowURL(Optional url_ As Object = Nothing) As Boolean Implements ICDPWebSocket.IsSingleWindowURL
        Dim inputUrl As String = ""
        ' Reflection's Missing, as passed for an omitted optional argument, is treated like
        ' Nothing. Both fall back to the live page URL.
        If url_ Is Nothing OrElse TypeOf url_ Is Missing Then
            inputUrl = ""
        Else
            Try
                ' A value that CStr cannot convert also falls back to the live page URL.
                inputUrl = CStr(url_).Trim()
            Catch ex As Exception
                inputUrl = ""
            End Try
        End If
        DebugLog(String.Format("[IsSingleWindowURL] 入参 url_=[{0}]", inputUrl))
        Dim checkUrl As String
        If Not String.IsNullOrEmpty(inputUrl) Then
            checkUrl = inputUrl
        Else
            SwitchToDocument()
            checkUrl = Url()
        End If
        Dim isMatch As Boolean = Not String.IsNullOrEmpty(checkUrl) AndAlso checkUrl.IndexOf("singlewindow", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso checkUrl.IndexOf("menu_id", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso (checkUrl.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse checkUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
        If isMatch Then
            DebugLog("[IsSingleWindowURL] 文本判定命中标准版 → True")
            Return True
        Else
            DebugLog("[IsSingleWindowURL] 文本判定未命中 → False")
            Return False
        End If
    End Function

    Public Function SwIsAutoSwitchable() As Boolean Implements ICDPWebSocket.SwIsAutoSwitchable
        ' A host listed in SwStandardHosts is auto-switchable outright. Any other page is probed
        ' for both #userInfo and #menu_li.
        SwitchToDocument()
        Dim host As String = SwHostOf(Url())
        If host <> "" AndAlso Array.IndexOf(SwStandardHosts, host) >= 0 Then
            DebugLog("[SwIsAutoSwitchable] 标准版 host(" & host & ") → True")
            Return True
        Else
            SwitchToDocument()
            Dim hasFeatures As Boolean = False
            Try
                ' String(...) makes the script return the text 'true' or 'false'. A null result is
                ' coalesced to an empty string, and a script exception counts as no features.
                Dim result As String = ExecuteScript("String(document.getElementById('userInfo')!==null && document.getElementById('menu_li')!==null)", Nothing, 15000, False)
                hasFeatures = If(result, "").Trim().ToLower() = "true"
            Catch ex As Exception
                hasFeatures = False
            End Try
            ' The outcome is inverted here: a page lacking both features returns True, while one
            ' having both returns False so the current page stays fixed.
            If Not hasFeatures Then
                DebugLog("[SwIsAutoSwitchable] 非标准版且无双特征 → 非单一窗口页面，视同标准版（允许自动切换）")
                Return True
            Else
                DebugLog("[SwIsAutoSwitchable] 非标准版但有双特征 → 单一窗口家族页（地方版），固定当前页")
                Return False
            End If
        End If
    End Function

    Private Shared Function SwHostOf(url As String) As String
        Try
            If String.IsNullOrEmpty(url) Then
                Return ""
            End If
            Dim trimmed As String = url.Trim()
            If Not trimmed.StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso Not trimmed.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                Return ""
            End If
            Dim host As String = trimmed.Substring(trimmed.IndexOf("://") + 3)
            Dim slashPos As Integer = host.IndexOf("/"c)
            If slashPos >= 0 Then host = host.Substring(0, slashPos)
            Dim colonPos As Integer = host.IndexOf(":"c)
            If colonPos >= 0 Then host = host.Substring(0, colonPos)
            Return host.ToLower()
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Decides whether a URL is a local-portal page. Standard hosts are excluded first. Then a URL
    ''' containing menu_id= or deskserver, a host containing singlewindow, or a host ending in a
    ''' SwLocalPortalHosts suffix returns True.
    ''' </summary>
    Private Shared Function SwIsLocalSwPage(url As String) As Boolean
        Try
            Dim host As String = SwHostOf(url)
            If host = "" Then
                Return False
            End If
            For Each standardHost As String In SwStandardHosts
                If host = standardHost Then
                    Return False
                End If
            Next
            If url.IndexOf("menu_id=", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If
            If url.IndexOf("deskserver", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If
            If host.Contains("singlewindow") Then
                Return True
            End If
            For Each suffix As String In SwLocalPortalHosts
                ' The host is already lower-case from SwHostOf, so this ordinal comparison matches
                ' only lower-case suffixes.
                If host.EndsWith(suffix, StringComparison.Ordinal) Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the URL of the first 'page' target with a non-empty URL on the debugging port, or ""
    ''' on any error.
    ''' </summary>
    Private Function SwHttpTopPageUrl() As String
        Dim port As Integer
        Dim listJson As String
        Dim tabs As JArray
        Try
            ' Port preference is _currentPort, then _port, then 9222 when both are 0.
            port = If(_currentPort = 0, If(_port = 0, 9222, _port), _currentPort)
            listJson = _httpClient.GetStringAsync("http://127.0.0.1:" & port & "/json/list").Result
            ' Browser-internal tabs are dropped first, so they are not returned unless every
            ' target is internal.
            tabs = JArray.Parse(FilterTabSearch(listJson))
            For Each tab As JToken In tabs
                If If(tab("type"), CType("", JToken)).ToString() = "page" Then
                    Dim pageUrl As String = If(tab("url"), CType("", JToken)).ToString()
                    If pageUrl <> "" Then Return pageUrl
                End If
            Next
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Runs up to two rounds of CheckPageHealth in current-page mode, acting on the returned code,
    ''' then makes one final check. It never navigates elsewhere itself, and failures leave an
    ''' explanation in _pubInfo.
    ''' </summary>
    Private Function EnsurePageHealthKeepCurrent(Optional verbose As Boolean = False) As Boolean
        Dim finalHealth As Global.VelreDex.DictionaryCOM.IDictionaryCOM
        For round As Integer = 1 To 2
            Dim health As Global.VelreDex.DictionaryCOM.IDictionaryCOM = CheckPageHealth()
            Dim code As Integer = HealthCode(health)
            Dim state As String = Convert.ToString(health("state"))
            If verbose Then DebugLog("[EnsurePageHealth-当前页] 第" & round & "轮 code=" & code & " state=" & state)
            Select Case code
                Case 0
                    ' Code 0 while still loading waits 2000 ms, but only on the first round. On
                    ' round two, a loading page is accepted.
                    If state = "loading" AndAlso round = 1 Then
                        SleepWithDoEvents(2000)
                    Else
                        Return True
                    End If
                Case 1
                    ' Code 1 fails at once with no login attempt.
                    _pubInfo = "地方版会话已过期——请手动重新登录地方版单一窗口后重试（当前页模式不自动登录）"
                    DebugLog("[EnsurePageHealth-当前页] " & _pubInfo)
                    Return False
                Case 2
                    ' Code 2 reconnects to the current page and moves on to the next round.
                    ConnectCurrent(True)
                Case 3
                    ' For code 3 on the first round, the method reloads on 'crash' or handles a
                    ' dialog on 'unresponsive', then waits 1000 ms. A second code 3 fails and
                    ' records the state in _pubInfo.
                    If round = 1 Then
                        If state = "crash" Then
                            ' Reload errors are ignored, and the next round's health check decides
                            ' the outcome.
                            Try
                                Reload(True)
                            Catch ex As Exception
                            End Try
                        ElseIf state = "unresponsive" Then
                            HandleDialog(True, "")
                        End If
                        SleepWithDoEvents(1000)
                    Else
                        _pubInfo = "地方版页面异常(" & state & ")——请手动处理页面后重试"
                        DebugLog("[EnsurePageHealth-当前页] " & _pubInfo)
                        Return False
                    End If
                Case 4
                    ' Code 4 calls SwLogin with fixed arguments and ignores its return value. The
                    ' next round or the final check judges the result.
                    SwLogin("1", True, "", "88888888", "", 2, True, 1, 0)
            End Select
        Next
        ' Reached after two rounds without an early return. Only code 0 with a state other than
        ' 'loading' counts as ready.
        finalHealth = CheckPageHealth()
        If HealthCode(finalHealth) = 0 AndAlso Convert.ToString(finalHealth("state")) <> "loading" Then
            Return True
        Else
            _pubInfo = "地方版当前页模式：页面未就绪(code=" & HealthCode(finalHealth) & "/" & Convert.ToString(finalHealth("state")) & ")——请确认已登录地方版并停留在目标业务页"
            DebugLog("[EnsurePageHealth-当前页] " & _pubInfo)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the first space-separated token of the element's text, or "" when that text is empty
    ''' or cannot be read.
    ''' </summary>
    Private Function GetUsernameFromWelcome() As String
        Dim welcomeText As String = ""
        Dim userName As String
        Try
            welcomeText = FindElementByCss("61", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")(True)
        Catch ex As Exception
            DebugLog("[WARN:GetUsername] 61(#userInfo) 取 Text 异常: " & ex.Message)
        End Try
        ' VB's Split on an empty string yields one empty element, so indexing (0) does not throw,
        ' and the empty check below handles it.
        userName = Split(welcomeText, " ")(0)
        If String.IsNullOrEmpty(userName) Then
            DebugLog("[WARN:GetUsername] 61(#userInfo) Text 为空或首段空（原始=[" & welcomeText & "]）——判定为未提取使用帐户")
            Return ""
        Else
            Return userName
        End If
    End Function

    Private Sub EnableDomain(domain As String)
        Try
            ' Blocks until EnableDomainAsync finishes. Any failure is logged rather than raised.
            EnableDomainAsync(domain).GetAwaiter().GetResult()
        Catch ex As Exception
            DebugLog(String.Format("启用 {0} 域失败: {1}", domain, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' A WebSocket listener that logs only messages whose method begins with 'Network.'. It logs
    ''' the request or response URL for the two common events and the method name for any other
    ''' event. Parse errors are logged and swallowed.
    ''' </summary>
    Private Sub NetworkMessageHandler(sender As Object, e As MessageReceivedEventArgs)
        Try
            Dim message As String = e.Message
            If String.IsNullOrEmpty(message) Then Return
            Dim json As JObject = JObject.Parse(message)
            ' Null-conditional access keeps messages without a method field from throwing and lets
            ' them fall through unlogged.
            Dim method As String = json("method")?.ToString()
            If method IsNot Nothing AndAlso method.StartsWith("Network.") Then
                Select Case method
                    Case "Network.requestWillBeSent"
                        DebugLog(String.Format("[Network] 请求发送: {0}", json("params")?("request")?("url")))
                    Case "Network.responseReceived"
                        DebugLog(String.Format("[Network] 响应接收: {0}", json("params")?("response")?("url")))
                    Case Else
                        DebugLog(String.Format("[Network] 事件: {0}", method))
                End Select
            End If
        Catch ex As Exception
            DebugLog(String.Format("Network消息处理异常: {0}", ex.Message))
        End Try
    End Sub

    Public Function Start(Optional 强制连接9222_平替selenium功能 As String = "") As Boolean Implements ICDPWebSocket.Start
        ' The optional argument is ignored, and the call always connects with the same fixed
        ' arguments.
        Return Connect(True, 0, 0)
    End Function

    ''' <summary>
    ''' Fetches /json/list from the given port and drops internal tabs. For No above 2, it collects
    ''' the indexes of targets that match type_ and the case-insensitive URL substring arg. No then
    ''' picks the return shape, and qh may activate the first match.
    ''' </summary>
    Public Function GetList(Optional No As Integer = 7, Optional arg As String = Nothing, Optional type_ As String = "page", Optional qh As Boolean = False, Optional port As Integer = 9222, Optional No_返json字符串1返对象2_返id数组3url数组4title数组5四项二维数组6_返当前标签id7_url8_title9_无筛选url返当前id10返当前网址11 As Integer = 0, Optional arg筛选二维数组中url_全局对象http1处理 As Object = Nothing) As Object Implements ICDPWebSocket.GetList
        Dim listJson As String = String.Empty
        Dim tabs As JArray
        Dim tabCount As Integer
        Dim matched As List(Of Integer)
        Dim lastIndex As Integer
        Dim matchedIds As Long()
        Dim result As Object
        Try
            ' If the first request fails, chrome.exe is launched with debugging on 9222 and the
            ' request is retried once. A second failure throws to the caller.
            listJson = _httpClient.GetStringAsync(String.Format("http://127.0.0.1:{0}/json/list", port)).Result
        Catch ex As Exception
            确保Chrome带参数启动()
            listJson = _httpClient.GetStringAsync(String.Format("http://127.0.0.1:{0}/json/list", port)).Result
        End Try
        listJson = FilterTabSearch(listJson)
        tabs = JArray.Parse(listJson)
        tabCount = tabs.Count
        matched = New List(Of Integer)()
        lastIndex = -1
        matchedIds = New Long() {}
        ' For No 1 and 2, matching is skipped and matched stays empty, while No 7 to 9 do not use
        ' the match list.
        If No > 2 Then
            Dim indexList As New List(Of Integer)()
            Dim idList As New List(Of Long)()
            For n As Integer = 0 To tabCount - 1
                Dim tab As JObject = CType(tabs(n), JObject)
                Dim tabType As String = tab("type").ToString()
                Dim tabUrl As String = tab("url").ToString()
                ' Empty arg and empty type_ match every target. Empty arg matches by type only,
                ' empty type_ matches by URL only, and otherwise both must hold. Because of the
                ' OrElse order, arg.ToLower() is only reached when arg is non-empty. For example,
                ' type_="page" with arg="menu_id" keeps page targets whose URL contains "menu_id".
                Dim isMatch As Boolean = (String.IsNullOrEmpty(arg) AndAlso String.IsNullOrEmpty(type_)) OrElse (String.IsNullOrEmpty(arg) AndAlso tabType = type_) OrElse (String.IsNullOrEmpty(type_) AndAlso tabUrl.ToLower().Contains(arg.ToLower())) OrElse (tabType = type_ AndAlso tabUrl.ToLower().Contains(arg.ToLower()))
                If isMatch Then
                    indexList.Add(n)
                    idList.Add(CLng(n + 1))
                End If
            Next
            lastIndex = indexList.Count - 1
            matched = indexList
            matchedIds = idList.ToArray()
        End If
        ' No selects the shape. 1 is the filtered JSON text, 2 is the JsonParseToVba result, and 3
        ' to 5 are id, url or title arrays of the matches. 6 is a table, 7 to 9 are fields of the
        ' first listed target, and 10 and 11 give the first match's id or url, falling back to the
        ' first target.
        Select Case No
            Case 1
                result = listJson
            Case 2
                result = JsonParseToVba(listJson)
            Case 3
                result = 提取列(tabs, matched, "id")
            Case 4
                result = 提取列(tabs, matched, "url")
            Case 5
                result = 提取列(tabs, matched, "title")
            Case 6
                If lastIndex = -1 Then
                    result = Nothing
                Else
                    ' VB array bounds are inclusive, so table(lastIndex, 4) holds lastIndex+1 rows
                    ' and five columns: id, url, title, type and webSocketDebuggerUrl. For
                    ' example, three matches give a 3×5 array.
                    Dim table(lastIndex, 4) As String
                    For x As Integer = 0 To lastIndex
                        Dim tab As JObject = CType(tabs(matched(x)), JObject)
                        table(x, 0) = tab("id").ToString()
                        table(x, 1) = tab("url").ToString()
                        table(x, 2) = tab("title").ToString()
                        table(x, 3) = tab("type").ToString()
                        table(x, 4) = tab("webSocketDebuggerUrl").ToString()
                    Next
                    result = table
                End If
            Case 7
                ' Cases 7 to 9 read tabs(0) regardless of arg or type_.
                result = tabs(0)("id").ToString()
            Case 8
                result = tabs(0)("url").ToString()
            Case 9
                result = tabs(0)("title").ToString()
            Case 10
                If lastIndex = -1 Then
                    result = tabs(0)("id").ToString()
                Else
                    result = tabs(matched(0))("id").ToString()
                End If
            Case 11
                If lastIndex = -1 Then
                    result = tabs(0)("url").ToString()
                Else
                    result = tabs(matched(0))("url").ToString()
                End If
            Case Else
                result = Nothing
        End Select
        ' With qh, the first match is activated through /json/activate only when its URL differs
        ' from the first listed target's URL. A match that already shares that URL sends no
        ' request.
        If qh AndAlso lastIndex >= 0 Then
            Dim firstIndex As Integer = matched(0)
            If tabs(firstIndex)("url").ToString() <> tabs(0)("url").ToString() Then
                Dim targetId As String = tabs(firstIndex)("id").ToString()
                _httpClient.GetAsync(String.Format("http://127.0.0.1:{0}/json/activate/{1}", port, targetId)).Wait()
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns a zero-based string array holding column col from each selected index, or Nothing
    ''' when no index was selected.
    ''' </summary>
    Private Function 提取列(arr As JArray, idx As List(Of Integer), col As String) As Object
        If idx.Count = 0 Then
            Return Nothing
        Else
            Dim values(idx.Count - 1) As String
            For d As Integer = 0 To idx.Count - 1
                values(d) = arr(idx(d))(col).ToString()
            Next
            Return values
        End If
    End Function

    Private Function FilterTabSearch(json As String) As String
        Try
            Dim tabs As JArray = JArray.Parse(json)
            Dim filtered As New JArray()
            For Each tab As JToken In tabs
                Dim urlToken As JToken = tab("url")
                Dim tabUrl As String = If(urlToken Is Nothing, "", urlToken.ToString())
                Dim skip As Boolean = False
                If tabUrl.Equals("chrome://tab-search.top-chrome/", StringComparison.OrdinalIgnoreCase) Then
                    skip = True
                ElseIf tabUrl.StartsWith("chrome://", StringComparison.OrdinalIgnoreCase) Then
                    skip = True
                ElseIf tabUrl.StartsWith("edge://", StringComparison.OrdinalIgnoreCase) Then
                    skip = True
                ElseIf tabUrl.StartsWith("https://ntp.msn.", StringComparison.OrdinalIgnoreCase) OrElse tabUrl.StartsWith("http://ntp.msn.", StringComparison.OrdinalIgnoreCase) Then
                    skip = True
                ElseIf tabUrl.StartsWith("devtools://", StringComparison.OrdinalIgnoreCase) Then
                    skip = True
                ElseIf tabUrl.Equals("about:blank", StringComparison.OrdinalIgnoreCase) Then
                    skip = True
                End If
                If Not skip Then filtered.Add(tab)
            Next
            ' Returning the unfiltered list keeps at least one entry for callers that read tabs(0)
            ' when only internal tabs are open.
            If filtered.Count = 0 Then
                Return json
            End If
            Return filtered.ToString(Newtonsoft.Json.Formatting.None)
        Catch ex As Exception
            Return json
        End Try
    End Function

    ''' <summary>
    ''' Starts chrome.exe through the shell with remote debugging on port 9222, then waits 1500 ms
    ''' for the endpoint. Failures are only logged.
    ''' </summary>
    Private Sub 确保Chrome带参数启动()
        Try
            ' With UseShellExecute, the shell resolves the bare file name, so no full path to
            ' chrome.exe is given.
            Dim startInfo As New ProcessStartInfo() With {.FileName = "chrome.exe", .Arguments = "--remote-debugging-port=9222", .UseShellExecute = True}
            Dim chromeProcess As Process = Process.Start(startInfo)
            If chromeProcess IsNot Nothing Then
                Thread.Sleep(1500)
            Else
                DebugLog("无法启动 Chrome 进程")
            End If
        Catch ex As Exception
            DebugLog(String.Format("启动 Chrome 异常: {0}", ex.Message))
        End Try
    End Sub
End Class
End Namespace
