' Keeps a CDP-driven browser session usable: it reports pre-connect and session-expiry state,
' sends a periodic synthetic mouse-move as a heartbeat, exposes network in-flight and idle
' figures, and drives an automatic re-login. AutoRelogin is the main path: it passes a per-process
' rate gate, makes sure the browser and CDP link are up, tries to reuse an open tab matching the
' target URL or else navigates, then polls until a login context is found before choosing card or
' account login. Every page probe runs through ExecuteScript in whatever document or frame is
' currently selected, so the SwitchToDocument and SwitchToFrame calls decide what each probe sees.
' The rate gate and the jitter sleeps share _autoLoginLock, which guards both the timestamp list
' and the random generator.
Imports System.Threading
Imports System.Collections.Concurrent
Imports Newtonsoft.Json

Namespace CDPWebSocket
Partial Public Class CDPWebSocket : Implements ICDPWebSocket

    ' PreConnect 并发保护：同一时刻仅允许 1 个 PreConnect 在跑，实例级锁。

    ''' <summary>
    ''' 预建连接状态：connecting=正在预建；done=已连接；idle=空闲。
    ''' </summary>
    Public Function PreConnectStatus() As String Implements ICDPWebSocket.PreConnectStatus
        ' The lock is held only to read _preConnecting. "connecting" is checked first, so a
        ' pre-connect in progress is reported as connecting even while a link already exists.
        SyncLock _preConnectLock
            If _preConnecting Then Return "connecting"
        End SyncLock
        If IsConnected("") Then
            Return "done"
        Else
            Return "idle"
        End If
    End Function

    ''' <summary>
    ''' 只读检测当前页面会话是否已过期（URL、标题、登录表单、提示文字、域名）。
    ''' </summary>
    ''' <returns>空串=会话有效；以 expired: 开头=已过期及其原因</returns>
    Public Function CheckSessionExpired() As String Implements ICDPWebSocket.CheckSessionExpired
        Try
            ' The script tests in a fixed order and returns on the first hit: URL keywords, title
            ' keywords, a password field together with a submit/login button, body-text keywords,
            ' and last the domain. A login URL on the business domain therefore yields
            ' 'expired:url', not 'expired:domain'. The timeout is 500 ms.
            Dim res As String = ExecuteScript(" (function(){ var url = location.href.toLowerCase(); var title = document.title.toLowerCase(); var body = document.body ? document.body.innerText.toLowerCase() : ''; if (url.indexOf('login') > -1 || url.indexOf('auth') > -1 || url.indexOf('signin') > -1 || url.indexOf('relog') > -1) return 'expired:url'; if (title.indexOf('登录') > -1 || title.indexOf('log in') > -1 || title.indexOf('用户认证') > -1) return 'expired:title'; var pwd = document.querySelector('input[type=""password""], #password, .password'); var loginBtn = document.querySelector('button[type=""submit""], #login, .login-btn, .btn-login'); if (pwd && loginBtn) return 'expired:dom'; var keywords = ['重新登录','会话过期','请登录','登录超时','未登录','身份验证失败','session timeout','请重新登录','您的会话已过期','需要登录','认证失败']; for (var i=0; i<keywords.length; i++) { if (body.indexOf(keywords[i]) > -1) return 'expired:text:' + keywords[i]; } if (url.indexOf('singlewindow') === -1 && url.indexOf('swapp') === -1) return 'expired:domain'; return ''; })()", Nothing, 500, False)
            ' A Nothing result counts as expired, so only an empty string means the session is
            ' valid.
            Return If(res Is Nothing, "expired:null", res)
        Catch ex As Exception
            DebugLog("CheckSessionExpired 异常: " & ex.Message)
            ' Any exception also counts as expired, so a caller that tests for the "expired"
            ' prefix handles probe failures the same way as a lost session.
            Return "expired:error"
        End Try
    End Function

    ''' <summary>
    ''' 启动心跳保活定时器（无操作时间过长导致会话失效的场景）
    ''' </summary>
    ''' <param name="intervalMinutes">心跳间隔（分钟），默认 5 分钟</param>
    Public Sub StartHeartbeat(Optional intervalMinutes As Integer = 5)
        ' Stopping first means _heartbeatTimer holds at most one timer, so calling StartHeartbeat
        ' twice replaces the timer instead of stacking a second one.
        StopHeartbeat()
        ' The default of 5 minutes gives 300000 ms, used as both due time and period, so the first
        ' beat comes after one full interval. Zero fires once at once and does not repeat. Integer
        ' arithmetic raises OverflowException above about 35791 minutes.
        Dim intervalMs = intervalMinutes * 60 * 1000
        _heartbeatTimer = New System.Threading.Timer(
            Sub(state)
                Try
                    ' The callback runs on a thread-pool thread. Returning early when disconnected
                    ' keeps ticks from scripting a dead link.
                    If Not IsConnected("") Then Exit Sub
                    ' Dispatches a bubbling mousemove at (1,1) on the document, so page-level
                    ' activity listeners see input without any real pointer movement.
                    ExecuteScript("
                                (function(){
                                    var evt = new MouseEvent('mousemove', {
                                        bubbles: true, clientX: 1, clientY: 1
                                    });
                                    document.dispatchEvent(evt);
                                    return 'heartbeat:mousemove';
                                })()
                            ", Nothing, 2000, False)
                    DebugLog("心跳保活已发送")
                Catch ex As Exception
                    ' The exception is logged and swallowed so it never escapes the timer
                    ' callback, and the next tick tries again.
                    DebugLog(String.Format("[Phase2a-Catch] {0}: {1}", ex.GetType().Name, ex.Message))
                End Try
            End Sub, Nothing, intervalMs, intervalMs)
    End Sub

    ''' <summary>
    ''' 停止心跳保活定时器
    ''' </summary>
    Public Sub StopHeartbeat()
        If _heartbeatTimer IsNot Nothing Then
            ' Dispose stops future ticks, but a callback that is already running may still finish
            ' after this.
            _heartbeatTimer.Dispose()
            _heartbeatTimer = Nothing
        End If
    End Sub

    ' ──────────────────── 网络感知（NetworkIdle / NetInFlight） ────────────────────

    Public ReadOnly Property NetInFlightCount As Integer
        Get
            ' Passes a 120000 ms (two-minute) age to PurgeStaleInFlight before the count of
            ' _inFlightReqs is read, so reading this property is not a pure read.
            PurgeStaleInFlight(120000L)
            Return _inFlightReqs.Count
        End Get
    End Property

    ''' <summary>是否已为本会话开启 Network 域（true 表示 NetworkIdle 判定可信）</summary>
    Public ReadOnly Property NetTrackingEnabled As Boolean
        Get
            Return _networkDomainEnabledForSession
        End Get
    End Property

    Public ReadOnly Property NetTrackTypes As String
        Get
            Return _netTrackTypes
        End Get
    End Property

    Public ReadOnly Property NetIdleMs As Long
        Get
            ' Idle time is the _netClock reading minus the last-activity stamp, both on the same
            ' clock. CompareExchange with 0 and 0 is an atomic 64-bit read that never changes the
            ' value. For example, a clock of 9000 and a last activity of 7500 give 1500 ms idle.
            Return _netClock.ElapsedMilliseconds - Interlocked.CompareExchange(_lastNetActivityMs, 0L, 0L)
        End Get
    End Property

    ' ========== 自动重新登录（频控 + 人类化节奏）==========
    ' 1) 频控：同一进程内 5 分钟最多自动登录 3 次，超过拒绝（静默跳过，等用户人工登录）。
    ' 2) 人类化节奏：随机 jitter 延时 + 关键步骤间加 Sleep，避免亚秒级机器人连发。

    ''' <summary>频控检查 + 登记：5 分钟内最多 3 次。通过返回 True 并记录时间，超限返回 False。线程安全。</summary>
    Private Function AutoLoginRateAllow() As Boolean
        SyncLock _autoLoginLock
            Dim now = Date.Now
            ' Sliding 300-second window. With attempts at 0 s, 100 s and 200 s, a call at 250 s
            ' sees three entries and is refused. At 301 s the first entry drops out and the call
            ' is allowed.
            _autoLoginTimes.RemoveAll(Function(t) (now - t).TotalSeconds > 300)
            If _autoLoginTimes.Count >= 3 Then
                DebugLog("[频控] 5 分钟内自动登录已达 3 次上限，本次拒绝（防风控升级）——请人工登录或稍后再试")
                ' _pubInfo carries a user-facing reason for the refusal.
                _pubInfo = "自动登录频控：5分钟内已达3次上限，请人工登录"
                Return False
            End If
            ' The time is recorded inside the same lock as the check, so two concurrent callers
            ' cannot both pass on a count of 2.
            _autoLoginTimes.Add(now)
            Return True
        End SyncLock
    End Function

    ''' <summary>人类化随机休眠：基于基数 ±40% 抖动（最少 50 毫秒），线程安全。</summary>
    Private Sub SleepJitterHuman(baseMs As Integer)
        Dim ms As Integer
        SyncLock _autoLoginLock
            ' The factor lies in [0.6, 1.4), so a base of 800 gives 480 ms up to just under 1120
            ' ms. The Random draw is made under the lock, and the sleep itself happens outside it,
            ' so other threads are not blocked while this one waits.
            ms = CInt(baseMs * (0.6 + _autoLoginRng.NextDouble() * 0.8))
        End SyncLock
        ' The 50 ms floor matters only for small bases. For example, base 60 can draw 36, which is
        ' raised to 50.
        If ms < 50 Then ms = 50
        Thread.Sleep(ms)
    End Sub

    ''' <summary>
    ''' 会话过期后自动重新登录。
    ''' 流程：频控 → 确保浏览器与 CDP 连接 → 复用已有标签页或导航到目标 URL（会话仍有效则直接返回）
    ''' → 等待登录页 → 卡口令登录（失败时用账号兜底）或账号登录。
    ''' </summary>
    Public Function AutoRelogin(
            Optional cardPassword As String = "88888888",
            Optional accountUser As String = "",
            Optional accountPass As String = "",
            Optional maxWaitSeconds As Integer = 30,
            Optional useCardLogin As Boolean = True,
            Optional url As String = "https://swapp.singlewindow.cn/deskserver/sw/deskIndex?menu_id=dec001") As Boolean Implements ICDPWebSocket.AutoRelogin
        Try
            ' 频控检查：5 分钟内最多 3 次自动登录，超限拒绝
            If Not AutoLoginRateAllow() Then Return False

            DebugLog("【AutoRelogin】会话过期，尝试智能重新登录...")

            ' A port of 0 means none has been set, and 9222 is used.
            If _port = 0 Then _port = 9222
            ' If the browser cannot be ensured on this port, the whole re-login gives up at once.
            If Not EnsureChromeRunning(_port, "C:\Temp\chrome_debug") Then
                DebugLog("【AutoRelogin】浏览器拉起失败 → 放弃自动登录")
                Return False
            End If

            If Not IsConnected("") Then
                Connect(False, _port, 0)
            End If

            Dim skipNavigation As Boolean = False
            ' ═══ 第二步：导航到目标 URL 前，先尝试复用已有标签页，避免产生重复标签 ═══
            If Not String.IsNullOrEmpty(url) Then
                Dim targetUrl = url.Trim()
                Dim targetLower = targetUrl.ToLower()

                ' 先尝试按 URL 匹配已存在的标签页
                Dim existingList = GetList(6, Nothing, "page", False, _port, 0, Nothing)
                If existingList IsNot Nothing Then
                    Dim targets = TryCast(existingList, String(,))
                    If targets IsNot Nothing AndAlso targets.GetLength(0) > 0 Then
                        Dim matchIdx As Integer = -1
                        Dim matchUrl As String = ""
                        For i = 0 To targets.GetLength(0) - 1
                            Dim tUrl = If(targets(i, 1), "").ToLower().Trim()
                            ' Blank and about:blank tabs are skipped, because an empty string is
                            ' contained in every URL and would always match.
                            If String.IsNullOrEmpty(tUrl) OrElse tUrl = "about:blank" Then Continue For
                            ' 匹配：目标 URL 包含在已打开 URL 中，或反之
                            If targetLower.Contains(tUrl) OrElse tUrl.Contains(targetLower) Then
                                matchIdx = i
                                matchUrl = tUrl
                                Exit For
                            End If
                        Next
                        If matchIdx >= 0 Then
                            DebugLog("【AutoRelogin】发现已有匹配标签页: " & matchUrl)
                            Dim matchTargetId As String = targets(matchIdx, 0)
                            If Not String.IsNullOrEmpty(matchTargetId) Then
                                Dim alreadyOnTarget As Boolean = False
                                ' When the match is the tab already bound and the link is alive,
                                ' only the frame context is reset. No activation or reconnect is
                                ' needed.
                                If matchTargetId = _targetId AndAlso IsConnectedAlive("") Then
                                    alreadyOnTarget = True
                                    SwitchToDocument()
                                    DebugLog("【AutoRelogin】匹配标签即当前绑定目标且连接存活，跳过激活+重连")
                                Else
                                    ' Activates the tab, pauses about 800 ms, then reconnects. The
                                    ' Connect(True, …) result alone decides whether reuse goes on
                                    ' or falls back to navigation.
                                    ActivateTarget(matchTargetId)
                                    SleepJitterHuman(800)
                                    Dim useP = If(_currentPort = 0, 9222, _currentPort)
                                    alreadyOnTarget = Connect(True, useP, 0)
                                    If alreadyOnTarget Then
                                        SwitchToDocument()
                                        DebugLog("【AutoRelogin】复用标签页后 CDP 已重新连接")
                                    End If
                                End If
                                If alreadyOnTarget Then
                                    Dim ncU = Me.Url().ToLower()
                                    DebugLog("【AutoRelogin】切换后当前URL: " & ncU)
                                    ' The tab counts as logged in only when its URL has no
                                    ' login/cas/auth keyword, lies on the business domain and
                                    ' shows no login DOM. The biz probe then confirms it.
                                    If ncU.IndexOf("login") < 0 AndAlso ncU.IndexOf("cas") < 0 AndAlso ncU.IndexOf("auth") < 0 AndAlso ncU.IndexOf("singlewindow") >= 0 AndAlso Not IsLoginPageDetected() Then
                                        ' "biz" means any of these: a menu or sidebar element, an
                                        ' iframe, a desk/menu_id URL, or more than 100 characters
                                        ' of body text.
                                        Dim c As String = ExecuteScript(" (function(){ var hasMenu = !!document.querySelector('.nav-menu, #menu, .sidebar, .layui-side, [class*=""menu""], [class*=""desk""]'); var hasFrame = !!document.querySelector('iframe'); var hasDesk = location.href.indexOf('menu_id') >= 0 || location.href.indexOf('desk') >= 0; var hasContent = document.body && document.body.innerText.length > 100; return (hasMenu || hasFrame || hasDesk || hasContent) ? 'biz' : ''; })()", Nothing, 15000, False)
                                        If c = "biz" Then
                                            DebugLog("【AutoRelogin】复用已有标签页成功，会话有效，直接进入业务页面")
                                            Return True
                                        End If
                                    End If
                                    DebugLog("【AutoRelogin】复用标签页后检测到需登录，跳过重新导航，直接执行登录流程")
                                    ' A reused tab that is not a business page is assumed to be at
                                    ' login, so navigation is skipped rather than reloading the
                                    ' login page.
                                    skipNavigation = True
                                Else
                                    DebugLog("【AutoRelogin】复用标签页后重新连接 CDP 失败，fallback 到重新导航")
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' 标签页复用失败/未找到匹配时，才执行重新导航
            If Not String.IsNullOrEmpty(url) AndAlso Not skipNavigation Then
                Dim targetUrl = url.Trim()
                Dim currentUrl = Me.Url().ToLower()
                ' At this point only an empty or about:blank URL forces navigation. The checks
                ' below may still set the flag.
                Dim needsNavigation As Boolean = String.IsNullOrEmpty(currentUrl) OrElse currentUrl = "about:blank"

                ' 已停留在登录页：不做重复导航，只有停留超过 180 秒才刷新重登
                If Not needsNavigation AndAlso SwIsLoginUrl(currentUrl) Then
                    Dim stayedSec As Double = -1
                    Try
                        ' The page's server-date field is read as 14 digits in yyyyMMddHHmmss form
                        ' and compared with the local clock. When it is missing or cannot be
                        ' parsed, stayedSec stays at -1 and no reload happens.
                        Dim serverDateStr = ExecuteScript("(function(){var e=document.querySelector('.serverDateFm2')||document.querySelector('#serverDate');return e?(e.value||''):'';})()", Nothing, 2000, False)
                        If serverDateStr IsNot Nothing AndAlso serverDateStr.Length = 14 Then
                            Dim serverDt As Date
                            If Date.TryParseExact(serverDateStr, "yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, serverDt) Then
                                stayedSec = (Date.Now - serverDt).TotalSeconds
                            End If
                        End If
                    Catch
                    End Try

                    ' Only a stay longer than 180 seconds triggers a reload and a DOM-ready wait.
                    ' Reload errors are ignored.
                    If stayedSec > 180 Then
                        DebugLog("【AutoRelogin】登录页已停留" & CInt(stayedSec) & "秒，token 可能过期 → 刷新后重新登录")
                        Try : Reload(True) : Catch : End Try
                        WaitAsync(ws.DomReady_2, "", 10, 200, 200, False, "")
                    Else
                        DebugLog("【AutoRelogin】当前已在登录页，跳过重复导航")
                    End If
                ElseIf Not needsNavigation Then
                    ' 非登录页，检查是否已经在目标页
                    Dim targetLower = targetUrl.ToLower()
                    ' The same two-way containment test as for tab reuse. It fails for any
                    ' unrelated page, which forces navigation.
                    If Not currentUrl.Contains(targetLower) AndAlso Not targetLower.Contains(currentUrl) Then
                        needsNavigation = True
                        DebugLog("【AutoRelogin】当前URL与目标URL不同，需要导航")
                    End If
                End If

                ' 停留在业务域非登录页，但实际可能 Session 过期：重新导航触发登录流程
                If Not needsNavigation Then
                    Dim ncUrl = currentUrl
                    Dim hasLoginKeyword = ncUrl.IndexOf("login") >= 0 OrElse ncUrl.IndexOf("cas") >= 0 OrElse ncUrl.IndexOf("auth") >= 0
                    ' A business-domain page without login keywords may still hide an expired
                    ' session, so it is navigated again. The navigation loop's biz probe then
                    ' returns True if the session turns out to be valid.
                    If Not hasLoginKeyword AndAlso ncUrl.IndexOf("singlewindow") >= 0 Then
                        needsNavigation = True
                        DebugLog("【AutoRelogin】当前在业务域但非登录页，重新导航以触发登录流程")
                    End If
                End If

                ' URL 与目标相似时：用 IsLoginPageDetected() 交叉验证
                If Not needsNavigation Then
                    ' Reached only when the URL has a login keyword or lies off the business
                    ' domain. The top document must then show login DOM, or navigation is forced.
                    SwitchToDocument()
                    If Not IsLoginPageDetected() Then
                        needsNavigation = True
                        DebugLog("【AutoRelogin】当前URL虽相似但无登录特征，重新导航")
                    End If
                End If

                If needsNavigation Then
                    DebugLog("【AutoRelogin】准备导航到: " & targetUrl)
                    ' 用 _targetId 绑定的标签跳转
                    ExecuteScript("window.location.href = " & JsonConvert.ToString(targetUrl), Nothing, 15000, False)
                    Dim swNav As New Stopwatch()
                    swNav.Start()
                    Dim navOk As Boolean = False
                    ' Polls for up to 15 s. Each pass waits for DOM ready, sleeps about 600 ms and
                    ' resets to the top document before reading the URL.
                    While swNav.ElapsedMilliseconds < 15000
                        WaitAsync(ws.DomReady_2, "", 3, 200, 200, False, "")
                        SleepJitterHuman(600)
                        SwitchToDocument()
                        Dim curUrl = Me.Url().ToLower()
                        ' 会话复用检查：URL 已在业务域（不含 login/cas/auth），且非 about:blank → 先检查是否已认证
                        If curUrl.IndexOf("singlewindow") >= 0 AndAlso curUrl.IndexOf("login") < 0 AndAlso curUrl.IndexOf("cas") < 0 AndAlso curUrl.IndexOf("auth") < 0 AndAlso curUrl <> "about:blank" AndAlso Not IsLoginPageDetected() Then
                            Dim multiSessionCheck As String = ExecuteScript("
                                                (function(){
                                                    var hasMenu = !!document.querySelector('.nav-menu, #menu, .sidebar, .layui-side, [class*=""menu""], [class*=""desk""]');
                                                    var hasFrame = !!document.querySelector('iframe');
                                                    var hasDesk = location.href.indexOf('menu_id') >= 0 || location.href.indexOf('desk') >= 0;
                                                    var hasContent = document.body && document.body.innerText.length > 100;
                                                    return (hasMenu || hasFrame || hasDesk || hasContent) ? 'biz' : '';
                                                })()", Nothing, 15000, False)
                            If multiSessionCheck = "biz" Then
                                DebugLog("【AutoRelogin】会话有效，已直接进入业务页面，无需登录")
                                Return True
                            End If
                        End If

                        If IsLoginPageDetected() Then
                            navOk = True
                            Exit While
                        End If
                        ' 兜底：URL 含 login/cas/auth 也视为命中（部分登录页 DOM 特征延迟加载）
                        If curUrl.IndexOf("login") >= 0 OrElse curUrl.IndexOf("cas") >= 0 OrElse curUrl.IndexOf("auth") >= 0 Then
                            navOk = True
                            Exit While
                        End If
                    End While
                    If Not navOk Then
                        DebugLog("【AutoRelogin】导航后仍未检测到登录页特征")
                        Return False
                    End If
                    DebugLog("【AutoRelogin】导航成功，已检测到登录页特征")
                Else
                    DebugLog("【AutoRelogin】当前已在目标登录页，跳过导航")
                End If
            End If

            ' ═══ 第三步：等待登录页出现（最多 10 秒）
            Dim loginReady As Boolean = False
            Dim swWait As New Stopwatch()
            swWait.Start()
            ' Polls for up to 10 s. A successful EnsureLoginContext may leave the context inside
            ' an iframe, and the later login steps rely on that context.
            Do While swWait.ElapsedMilliseconds < 10000
                If EnsureLoginContext() Then
                    loginReady = True
                    Exit Do
                End If
                Dim curWU = Me.Url().ToLower()
                ' 会话复用检查：URL 已在业务域（不含 login/cas），非 about: 页 → 检查是否已进入业务页面
                If curWU.IndexOf("singlewindow") >= 0 AndAlso curWU.IndexOf("login") < 0 AndAlso curWU.IndexOf("cas") < 0 AndAlso Not curWU.StartsWith("about:") Then
                    Dim semWU As String = ExecuteScript(" (function(){ var hasMenu = !!document.querySelector('.nav-menu, #menu, .sidebar, .layui-side, [class*=""menu""], [class*=""desk""]'); var hasFrame = !!document.querySelector('iframe'); var hasDesk = location.href.indexOf('menu_id') >= 0 || location.href.indexOf('desk') >= 0; var hasContent = document.body && document.body.innerText.length > 100; return (hasMenu || hasFrame || hasDesk || hasContent) ? 'biz' : ''; })()", Nothing, 2000, False)
                    If semWU = "biz" Then
                        DebugLog("【AutoRelogin】等待期间确认已进入业务页面（会话有效），无需登录")
                        Return True
                    End If
                End If
                WaitAsync(ws.DomReady_2, "", 3, 200, 200, False, "")
                SleepJitterHuman(300)
            Loop

            If Not loginReady Then
                DebugLog("【AutoRelogin】10秒内未检测到登录页特征，无法自动重登")
                Return False
            End If

            ' 等待卡登录面板的口令框、勾选框与登录按钮就绪（最多 5 秒）
            WaitAsync(ws.DomReady_2, "", 10, 200, 200, False, "")
            Dim ldWait As New Stopwatch()
            ldWait.Start()
            ' Returns true only when #cardLogin holds a password input, a checkbox and a button.
            ' If the 5 s wait ends without this, the flow still continues.
            Dim cardLoginReadyJs As String = "(function(){try{var c=document.querySelector('#cardLogin');return !!(c&&c.querySelector('input[type=""password""]')&&c.querySelector('#checkboxIntel,input[type=""checkbox""]')&&c.querySelector('#loginbutton,input[type=""button""],button'));}catch(e){return false;}})()"
            Do While ldWait.ElapsedMilliseconds < 5000
                ' ExecuteScript returns a JavaScript boolean as the string "true".
                If ExecuteScript(cardLoginReadyJs, Nothing, 1000, False) = "true" Then Exit Do
                SleepJitterHuman(200)
            Loop


            ' ═══ 第四步：检测当前登录 tab 状态，确保切换到目标 tab ═══
            Dim cardTabActive As Boolean = IsCardLoginTabActive()

            If useCardLogin Then
                If Not cardTabActive Then
                    ' SwitchToCardLoginTab returns False only on an exception. In that case
                    ' account login is tried, but only when both user name and password are given.
                    If Not SwitchToCardLoginTab() Then
                        DebugLog("【AutoRelogin】无法切换到卡登录标签，尝试账号 fallback")
                        If Not String.IsNullOrEmpty(accountUser) AndAlso Not String.IsNullOrEmpty(accountPass) Then
                            Return PerformAccountLogin(accountUser, accountPass, maxWaitSeconds)
                        End If
                        Return False
                    End If
                    SleepJitterHuman(400)
                    WaitAsync(ws.DomReady_2, "", 5, 200, 200, False, "")
                End If
                ' ═══ 第五步A：卡口令登录 ═══
                If Not String.IsNullOrEmpty(cardPassword) Then
                    ' On card success the method returns at once. Otherwise it falls through to
                    ' the account fallback below.
                    Dim ok = PerformCardLogin(cardPassword, maxWaitSeconds)
                    If ok Then Return True
                    ' 卡登录失败 → 账号 fallback
                    If Not String.IsNullOrEmpty(accountUser) AndAlso Not String.IsNullOrEmpty(accountPass) Then
                        DebugLog("【AutoRelogin】卡登录失败，尝试账号登录兜底")
                        ' The result of the tab switch is not checked. Account login is attempted
                        ' either way.
                        SwitchToAccountLoginTab()
                        Return PerformAccountLogin(accountUser, accountPass, maxWaitSeconds)
                    End If
                    DebugLog("【AutoRelogin】卡登录失败且未提供账号密码，无法兜底")
                    Return False
                Else
                    DebugLog("【AutoRelogin】未提供卡口令，无法自动卡登录")
                    Return False
                End If
            Else
                ' ═══ 第五步B：账号登录（UseCardLogin=0 时）═══
                If cardTabActive Then
                    ' In account mode the account tab is selected only when the card panel was
                    ' detected as active.
                    SwitchToAccountLoginTab()
                End If
                If String.IsNullOrEmpty(accountUser) OrElse String.IsNullOrEmpty(accountPass) Then
                    DebugLog("【AutoRelogin】账号模式但未提供账号密码")
                    Return False
                End If
                Return PerformAccountLogin(accountUser, accountPass, maxWaitSeconds)
            End If

        Catch ex As Exception
            ' Any exception ends the attempt with False. The rate slot taken at the start stays
            ' used.
            DebugLog("【AutoRelogin】异常: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 确保 CDP 上下文在登录页所在的文档或 iframe 内。
    ''' 流程：先 SwitchToDocument → 检测外层 → 未命中则扫描所有 iframe 找含登录特征的 → SwitchToFrame。
    ''' 找不到 → 返回 False。
    ''' </summary>
    Private Function EnsureLoginContext() As Boolean
        Try
            ' Resetting to the top document first keeps the probes from running inside a frame
            ' left selected by an earlier call.
            SwitchToDocument()
            If IsLoginPageDetected() Then Return True

            ' Walks the iframes and reads each contentDocument. Cross-origin frames throw and are
            ' skipped. The first frame holding a login or tab element returns an
            ' iframe:nth-of-type selector built from its position in the document-wide list.
            Dim loginIframe As String = ExecuteScript("
                            (function(){
                                var iframes = document.querySelectorAll('iframe');
                                for (var i=0; i<iframes.length; i++) {
                                    try {
                                        var doc = iframes[i].contentDocument || iframes[i].contentWindow.document;
                                        if (!doc) continue;
                                        var feat = doc.querySelector('#loginByAccount, #loginByCA, #userLogin, #cardLogin, #userTabBtn, #cardTabBtn');
                                        if (feat) return 'iframe:nth-of-type(' + (i+1) + ')';
                                    } catch(e) {}
                                }
                                return '';
                            })()", Nothing, 15000, False)

            If Not String.IsNullOrEmpty(loginIframe) Then
                DebugLog("【EnsureLoginContext】在 iframe 内发现登录页: " & loginIframe)
                If SwitchToFrame(False, loginIframe, Nothing) Then Return True
            End If

            ' 兜底：按常见 iframe src/id/name 属性逐一匹配
            Dim iframeSelectors() As String = {
                "iframe[src*='login']", "iframe[src*='cas']", "iframe[src*='auth']",
                "iframe[name*='login']", "iframe[id*='login']"
            }
            ' Each fallback selector starts again from the top document. The first frame that can
            ' be entered and shows login features wins, and the context is left inside it.
            For Each sel In iframeSelectors
                SwitchToDocument()
                If SwitchToFrame(False, sel, Nothing) Then
                    If IsLoginPageDetected() Then
                        DebugLog("【EnsureLoginContext】通过通用选择器定位登录 iframe: " & sel)
                        Return True
                    End If
                End If
            Next

            Return False
        Catch ex As Exception
            DebugLog("【EnsureLoginContext】异常: " & ex.Message)
            Return False
        End Try
    End Function

    ' 单窗口登录页特征选择器：任一命中即视为登录页

    ''' <summary>
    ''' 检测当前页面是否是登录页（账号登录/卡登录 Tab + 卡介质模式）
    ''' </summary>
    Private Function IsLoginPageDetected() As Boolean
        Try
            ' SW_LOGIN_DOM_PROBE is placed inside a single-quoted JavaScript string. A JavaScript
            ' error from an invalid selector is caught in the script and returns false.
            Dim result As String = ExecuteScript("(function(){try{return !!document.querySelector('" & SW_LOGIN_DOM_PROBE & "');}catch(e){return false;}})()", Nothing, 1000, False)
            Return (result = "true")
        Catch ex As Exception
            DebugLog(String.Format("[Phase2a-Catch] {0}: {1}", ex.GetType().Name, ex.Message))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 检测当前是否在卡介质登录标签页
    ''' </summary>
    Private Function IsCardLoginTabActive() As Boolean
        Try
            ' Returns the computed display of #cardLogin, or 'none' when it is absent. block, flex
            ' or an empty string, including an empty script result, count as the card panel being
            ' shown.
            Dim display As String = ExecuteScript("
                                (function(){
                                    var el = document.querySelector('#cardLogin');
                                    if (!el) return 'none';
                                    return window.getComputedStyle(el).display;
                                })()", Nothing, 15000, False)
            ' display 为 block/flex（或取不到值）视为卡介质面板可见
            If display = "block" OrElse display = "flex" OrElse display = "" Then Return True

            ' display 不可见时，看 tabSelect 是否在 loginByCA（备用 tab 状态指示器）
            Dim tabClass As String = ExecuteScript("
                            (function(){
                                var li = document.querySelector('#loginByCA');
                                return li ? li.className : '';
                            })()", Nothing, 15000, False)
            ' A fallback on the tab element's class: "tabSelect" or "active" anywhere in className
            ' counts as the card tab being selected.
            If tabClass.IndexOf("tabSelect") >= 0 OrElse tabClass.IndexOf("active") >= 0 Then Return True

            Return False
        Catch ex As Exception
            DebugLog(String.Format("[Phase2a-Catch] {0}: {1}", ex.GetType().Name, ex.Message))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 切换到卡介质登录标签：先直接改写 DOM 显示状态与 tabSelect 类名，
    ''' 不成功再依次尝试点击 #cardTabBtn、按文字点击卡介质标签、调用 cardTabClick()。
    ''' </summary>
    Private Function SwitchToCardLoginTab() As Boolean
        Try
            ' 直接 DOM 强制切换
            Dim directSwitchJs As String = "(function(){try{var card=document.getElementById('cardLogin');var user=document.getElementById('userLogin');if(card&&user){card.style.display='block';user.style.display='none';var liC=document.getElementById('loginByCA');var liA=document.getElementById('loginByAccount');if(liC)liC.className='firstLi tabSelect';if(liA)liA.className='firstLi';return 'ok';}return 'noel';}catch(e){return 'err';}})()"
            ' Forces the card panel visible, hides the account panel and rewrites both tab class
            ' names. It returns 'noel' unless both panels exist, and then the click fallbacks run.
            Dim directResult As String = ExecuteScript(directSwitchJs, Nothing, 2000, False)
            If directResult = "ok" Then
                DebugLog("【SwitchToCardLoginTab】直接 DOM 切换到卡介质登录成功")
                Return True
            End If

            ' 回退：三种方式
            If ElementExists("#cardTabBtn") Then
                ' Returns True right after the click, without checking that the panel actually
                ' changed.
                ClickElement("#cardTabBtn", False)
                Return True
            End If

            ' Clicks the first a/li/span/label whose text contains a card-login phrase, in
            ' document order.
            Dim clicked = ExecuteScript("
                                (function(){
                                    var all = document.querySelectorAll('a, li, span, label');
                                    for (var i=0; i<all.length; i++) {
                                        var t = (all[i].textContent || '').trim();
                                        if (t.indexOf('卡介质') >= 0 || t.indexOf('卡登录') >= 0) {
                                            all[i].click();
                                            return 'clicked';
                                        }
                                    }
                                    return '';
                                })()", Nothing, 15000, False)
            If clicked = "clicked" Then Return True

            ' 兜底：cardTabClick()
            ExecuteScript("if (typeof cardTabClick === 'function') cardTabClick();", Nothing, 15000, False)
            ' Returns True even when cardTabClick is not defined, so the caller cannot tell
            ' whether this last path switched anything.
            Return True
        Catch ex As Exception
            DebugLog("【SwitchToCardLoginTab】异常: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 切换到账号登录标签
    ''' </summary>
    Private Function SwitchToAccountLoginTab() As Boolean
        Try
            ' Clicks #userTabBtn when present, otherwise calls userTabClick if the page defines
            ' it. Both paths return True, so False means only an exception.
            If ElementExists("#userTabBtn") Then
                ClickElement("#userTabBtn", False)
                Return True
            End If
            ExecuteScript("if (typeof userTabClick === 'function') userTabClick();", Nothing, 15000, False)
            Return True
        Catch ex As Exception
            DebugLog(String.Format("[Phase2a-Catch] {0}: {1}", ex.GetType().Name, ex.Message))
            Return False
        End Try
    End Function

End Class
End Namespace
