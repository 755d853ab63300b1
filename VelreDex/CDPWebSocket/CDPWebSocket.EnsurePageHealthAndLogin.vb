' Keeps a DevTools-driven browser tab logged in and on a chosen business page, and repairs it when
' it is not. EnsurePageHealth reads a health code through CheckPageHealth and HealthCode, then
' escalates per code: it may wait, reload or dismiss a dialog, then falls back to HealthRelogin.
' HealthRelogin first tries an in-place re-login and otherwise closes or reuses the tab and calls
' SwLogin. SwLogin resolves the target, chooses or launches a debug port, connects, switches to or
' opens the tab, logs in, clears overlays, clicks the sidebar and verifies where it landed. Status
' text is shared through _pubInfo, and port choice through _port and _currentPort.
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports VelreDex.DictionaryCOM

Namespace CDPWebSocket
Partial Public Class CDPWebSocket

    ''' <summary>
    ''' Returns True from inside the loop only when the page is healthy, already on the target and
    ''' the session is not expired. Every other recovery path falls through to the final re-check,
    ''' which alone decides the result.
    ''' </summary>
    Public Function EnsurePageHealth(Optional bizUrl As String = "1", Optional stopOnTabClosed As Boolean = False, Optional sidebarTitle As String = "", Optional verbose As Boolean = False, Optional No_url As Integer = 1, Optional password As String = "88888888", Optional forceRelogin As Boolean = False) As Boolean Implements ICDPWebSocket.EnsurePageHealth
        Try
            ' Local-edition detection reads the URL over the live connection, or over HTTP when
            ' not connected. Any failure here is swallowed, so the standard recovery path runs
            ' instead.
            Try
                Dim currentUrl As String = ""
                If IsConnected("") Then
                    currentUrl = Url()
                Else
                    currentUrl = SwHttpTopPageUrl()
                End If
                If SwIsLocalSwPage(currentUrl) Then
                    DebugLog("[EnsurePageHealth] 非标准版单一窗口（地方版）→ 当前页模式: " & currentUrl)
                    ' Cleared so a status message left by an earlier call cannot be read as this
                    ' call's result.
                    _pubInfo = ""
                    Return EnsurePageHealthKeepCurrent(verbose)
                End If
            Catch ex As Exception
            End Try

            Dim targetUrl As String = ""
            Dim title As String = If(sidebarTitle, "").Trim()
            Dim isKeyword As Boolean = False
            ' SwResolveInput fills targetUrl, title and isKeyword from bizUrl and No_url. When
            ' isKeyword is set, targetUrl holds a keyword rather than a URL.
            SwResolveInput(bizUrl, No_url, targetUrl, title, isKeyword)
            ' A keyword can only match an open tab and cannot be reopened after a close. Recovery
            ' therefore swaps it for the default URL from SwResolveBizUrl(""), adding a default
            ' title when none was given.
            If isKeyword Then
                DebugLog(String.Format("[EnsurePageHealth] 入参'{0}'为关键字，恢复需真实网址 → 回落默认 dec001", targetUrl))
                Dim defaultUrl As String = SwResolveBizUrl("")
                If defaultUrl = "" Then
                    DebugLog("[EnsurePageHealth] 无法解析业务网址")
                    Return False
                End If
                targetUrl = defaultUrl
                If title = "" Then title = "报关数据查询"
            End If
            If title = "" Then
                Dim defaultTitle As String = SwDefaultTitleByUrl(targetUrl)
                If defaultTitle <> "" Then title = defaultTitle
            End If
            If targetUrl = "" Then
                DebugLog("[EnsurePageHealth] 无法解析业务网址")
                Return False
            End If

            Dim health As IDictionaryCOM = Nothing
            Dim code As Integer = 0
            Dim state As String = ""
            ' At most two rounds. Round 1 may wait, reload or accept a dialog and then re-check
            ' with Continue For. Round 2 must escalate. Codes outside 0–4 match no case, so both
            ' rounds just re-check without acting.
            For round As Integer = 1 To 2
                health = CheckPageHealth()
                code = HealthCode(health)
                state = Convert.ToString(health("state"))
                If verbose Then DebugLog(String.Format("[EnsurePageHealth] 第{0}轮 code={1} state={2}", round, code, state))
                Select Case code
                    Case 0
                        ' Only round 1 waits on a loading page. In round 2 a still-loading page is
                        ' judged on its URL like any healthy one.
                        If state = "loading" AndAlso round = 1 Then
                            SleepWithDoEvents(2000)
                            Continue For
                        End If
                        If HealthIsBiz(health) AndAlso HealthOnTarget(health, targetUrl) Then
                            If verbose Then DebugLog("[EnsurePageHealth] 健康且已在目标页")
                            ' A page that looks correct is still confirmed with an HTTP session
                            ' probe unless forceRelogin already says it expired. After the
                            ' relogin, the loop exits to the final check instead of returning
                            ' True.
                            If forceRelogin OrElse SwServerSessionExpired(targetUrl) Then
                                DebugLog(String.Format("[EnsurePageHealth] {0} → 关页重登", If(forceRelogin, "调用方确证会话过期(forceRelogin)", "服务端会话已过期(HTTP探测)")))
                                HealthRelogin(targetUrl, title, verbose, "服务端会话过期(HTTP探测)", True, password)
                                Exit For
                            End If
                            Return True
                        End If
                        If verbose Then DebugLog("[EnsurePageHealth] 页面健康(非目标页/非业务页) → SwLogin 切换或新开直达")
                        ' Healthy but off target: SwLogin switches to or opens the target with
                        ' newTab mode 2, and clicks the sidebar only when a title is known.
                        SwLogin(targetUrl, If(title, "") <> "", "", password, title, 2, False, 1, 0)
                        Exit For
                    Case 1
                        ' Code 1 means the session expired, so the relogin also clears cookies.
                        HealthRelogin(targetUrl, title, verbose, "会话过期", True, password)
                        Exit For
                    Case 2
                        If stopOnTabClosed Then
                            DebugLog("[EnsurePageHealth] 标签被关，返回 False（stopOnTabClosed=True）")
                            Return False
                        End If
                        ' Code 2 is confirmed against the DevTools /json/list endpoint. The tab
                        ' counts as gone only if no "page" entry carries _targetId. A failed
                        ' request counts as still present, which leads to a reconnect rather than
                        ' a close.
                        Dim tabGone As Boolean = True
                        Try
                            ' Port precedence: _currentPort, then _port, then 9222 when both are
                            ' zero.
                            Dim debugPort As Integer = If(_currentPort = 0, If(_port = 0, 9222, _port), _currentPort)
                            Dim listJson As String = _httpClient.GetStringAsync(String.Format("http://127.0.0.1:{0}/json/list", debugPort)).Result
                            Dim tabs As JArray = JArray.Parse(FilterTabSearch(listJson))
                            For Each tab As JToken In tabs
                                If If(tab("type"), CType("", JToken)).ToString() = "page" AndAlso If(tab("id"), CType("", JToken)).ToString() = _targetId Then
                                    tabGone = False
                                    Exit For
                                End If
                            Next
                        Catch ex As Exception
                            tabGone = False
                        End Try
                        ' The tab still exists, so only the socket dropped. ConnectCurrent(True)
                        ' reattaches and the next round re-checks. A repeat in round 2 just ends
                        ' the loop and leaves the verdict to the final check.
                        If Not tabGone Then
                            If verbose Then DebugLog("[EnsurePageHealth] code=2 复核：标签仍在（WS瞬断误诊）→ 仅重连，不关页")
                            ConnectCurrent(True)
                            Continue For
                        End If
                        If verbose Then DebugLog("[EnsurePageHealth] code=2 复核：标签确已关闭 → 关页重开")
                        ' The tab is really closed, so cookies are kept and only a fresh tab is
                        ' needed.
                        HealthRelogin(targetUrl, title, verbose, "标签被关", False, password)
                        Exit For
                    Case 3
                        If state = "neterror" Then
                            HealthRelogin(targetUrl, title, verbose, "neterror 服务器封会话", True, password)
                            Exit For
                        ElseIf state = "crash" Then
                            ' Crash: round 1 reloads, ignoring reload errors, and re-checks after
                            ' 1 s. If it is still crashed in round 2, the tab is relogged without
                            ' clearing cookies.
                            If round = 1 Then
                                If verbose Then DebugLog("[EnsurePageHealth] crash → 重载页面")
                                Try
                                    Reload(True)
                                Catch ex As Exception
                                End Try
                                SleepWithDoEvents(1000)
                                Continue For
                            End If
                            HealthRelogin(targetUrl, title, verbose, "crash 重载无效", False, password)
                            Exit For
                        ElseIf state = "unresponsive" Then
                            ' Unresponsive: round 1 accepts any native dialog via
                            ' HandleDialog(True, "") and re-checks. Round 2 takes one more reading
                            ' before doing anything destructive.
                            If round = 1 Then
                                If verbose Then DebugLog("[EnsurePageHealth] unresponsive → 处理原生弹窗")
                                HandleDialog(True, "")
                                SleepWithDoEvents(1000)
                                Continue For
                            End If
                            ' Any code other than 3 on this extra reading counts as recovered. The
                            ' loop exits without reload or relogin, and the final check judges the
                            ' page.
                            Dim recheck As IDictionaryCOM = CheckPageHealth()
                            If Not (HealthCode(recheck) = 3) Then
                                If verbose Then DebugLog(String.Format("[EnsurePageHealth] unresponsive 复核已恢复(code={0}) → 跳过重载/关页", HealthCode(recheck)))
                                Exit For
                            End If
                            Try
                                Reload(True)
                            Catch ex As Exception
                            End Try
                            SleepWithDoEvents(1000)
                            HealthRelogin(targetUrl, title, verbose, "unresponsive 弹窗/重载无效", False, password)
                            Exit For
                        Else
                            ' An unrecognised code-3 state goes straight to relogin without
                            ' clearing cookies.
                            HealthRelogin(targetUrl, title, verbose, "code3 未知state=" & state, False, password)
                            Exit For
                        End If
                    Case 4
                        ' Code 4 is a browser-level failure. SwLogin is called directly because it
                        ' can adopt a debug port or launch the browser before logging in.
                        If verbose Then DebugLog("[EnsurePageHealth] 浏览器故障 → 直连 SwLogin 拉起并重登")
                        If SwLogin(targetUrl, If(title, "") <> "", "", password, title, 2, False, 1, 0) Then _pubInfo = "EnsurePageHealth: 浏览器故障 → 已恢复并回到业务页"
                        Exit For
                End Select
            Next

            ' Final verdict after any recovery. A non-zero code gets one more reading after 2 s so
            ' a navigation still in progress is not judged too early.
            health = CheckPageHealth()
            Dim finalCode As Integer = HealthCode(health)
            If finalCode <> 0 Then
                SleepWithDoEvents(2000)
                health = CheckPageHealth()
                finalCode = HealthCode(health)
                If verbose Then DebugLog(String.Format("[EnsurePageHealth] 最终复测(复测轮) code={0} state={1}", finalCode, Convert.ToString(health("state"))))
            End If
            If verbose Then DebugLog(String.Format("[EnsurePageHealth] 最终复测 code={0} state={1}", finalCode, Convert.ToString(health("state"))))
            ' Healthy on target gives True. Healthy elsewhere gives False with the current URL in
            ' _pubInfo. Anything else gives False with the code and the health detail.
            If finalCode = 0 Then
                If HealthOnTarget(health, targetUrl) Then
                    _pubInfo = String.Format("EnsurePageHealth: 已恢复并直达 → {0} {1}", If(title, ""), targetUrl)
                    Return True
                End If
                _pubInfo = String.Format("EnsurePageHealth: 页面健康但未达目标页(当前={0})", Convert.ToString(health("url")))
                Return False
            End If
            _pubInfo = String.Format("EnsurePageHealth: 恢复后仍异常 code={0} {1}", finalCode, Convert.ToString(health("detail")))
            Return False
        Catch ex As Exception
            DebugLog(String.Format("[EnsurePageHealth] 异常: {0}", ex.Message))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Order: optional cookie clear, then, only on a live connection, a reload and two in-place
    ''' AutoRelogin attempts 1.5 s apart. Only after that is the tab replaced through SwLogin.
    ''' Returns True if any step reaches a logged-in state.
    ''' </summary>
    Private Function HealthRelogin(targetUrl As String, sidebarTitle As String, verbose As Boolean, reason As String, Optional clearCookies As Boolean = False, Optional password As String = "88888888") As Boolean
        If verbose Then DebugLog(String.Format("[EnsurePageHealth] {0} → 关页重登", reason))
        Dim alive As Boolean = IsConnectedAlive("")
        Dim onLoginPage As Boolean = False
        ' Cookies are left alone when the tab already shows a CAS login URL or a detected login
        ' form. onLoginPage stays False on a dead connection, so cookies are then cleared whenever
        ' clearCookies is set.
        If clearCookies AndAlso alive Then
            Try
                onLoginPage = SwIsLoginUrl(Url()) OrElse IsLoginPageDetected()
            Catch ex As Exception
            End Try
        End If
        If clearCookies AndAlso Not onLoginPage Then
            Try
                ClearBrowserCookies()
            Catch ex As Exception
            End Try
        End If
        If alive Then
            Try
                Reload(True)
            Catch ex As Exception
            End Try
            SleepWithDoEvents(1500)
            If AutoRelogin(password, "", "", 30, True, targetUrl) Then
                If verbose Then DebugLog("[HealthRelogin] 刷新后原地重登成功，跳过关页")
                _pubInfo = String.Format("EnsurePageHealth: {0} → 刷新后原地重登成功", reason)
                Return True
            End If
            SleepWithDoEvents(1500)
            If AutoRelogin(password, "", "", 30, True, targetUrl) Then
                If verbose Then DebugLog("[HealthRelogin] 二次原地重登成功，跳过关页")
                _pubInfo = String.Format("EnsurePageHealth: {0} → 原地重登（二试）成功", reason)
                Return True
            End If
        End If
        ' With exactly one page tab, the tab is navigated in place (mode 1) rather than closed. A
        ' count of 0 or -1 (list unreadable) takes the close-then-open path with mode 2.
        Dim tabCount As Integer = SwCountPageTabs()
        Dim ok As Boolean
        If tabCount = 1 Then
            If verbose Then DebugLog("[HealthRelogin] 窗口仅剩当前标签 → 不关窗，原地换页重登")
            ok = SwLogin(targetUrl, If(sidebarTitle, "") <> "", "", password, sidebarTitle, 1, False, 1, 0)
        Else
            CloseCurrentTab()
            If alive Then SleepWithDoEvents(500)
            ok = SwLogin(targetUrl, If(sidebarTitle, "") <> "", "", password, sidebarTitle, 2, False, 1, 0)
        End If
        If ok Then _pubInfo = String.Format("EnsurePageHealth: {0} → 已恢复并回到业务页", reason)
        Return ok
    End Function

    ''' <summary>
    ''' Case-insensitive substring test for CAS login paths; null or empty gives False. For example,
    ''' "…/CAS/LOGIN?service=…" gives True.
    ''' </summary>
    Private Function SwIsLoginUrl(u As String) As Boolean
        If String.IsNullOrEmpty(u) Then
            Return False
        Else
            Dim lower As String = u.ToLower()
            Return lower.Contains("cas/login") OrElse lower.Contains("spring_cas_security_check")
        End If
    End Function

    ''' <summary>
    ''' Treats null, empty, about:blank and Chrome error pages (URLs containing "chrome-error") as
    ''' dead.
    ''' </summary>
    Private Function SwIsDeadPageUrl(u As String) As Boolean
        Dim lower As String = If(u, "").ToLower()
        Return lower = "" OrElse lower = "about:blank" OrElse lower.Contains("chrome-error")
    End Function

    ''' <summary>
    ''' True for dead, login and Chrome new-tab pages. SwLogin uses this to reuse the current tab
    ''' (mode 1) instead of opening another.
    ''' </summary>
    Private Function SwNeedsInPlaceNav(u As String) As Boolean
        If SwIsDeadPageUrl(u) OrElse SwIsLoginUrl(u) Then
            Return True
        Else
            Dim lower As String = If(u, "").ToLower()
            Return lower.Contains("chrome://new-tab-page") OrElse lower.Contains("chrome://newtab")
        End If
    End Function

    ''' <summary>
    ''' Same port precedence as EnsurePageHealth: _currentPort, then _port, then 9222.
    ''' </summary>
    Private Function SwCountPageTabs() As Integer
        Dim debugPort As Integer = If(_currentPort = 0, If(_port = 0, 9222, _port), _currentPort)
        Return SwCountPageTabsOnPort(debugPort)
    End Function

    ''' <summary>
    ''' Returns -1 when the port is not ready within 300 ms or the list cannot be fetched or parsed.
    ''' Otherwise it counts entries whose type is "page". Callers treat -1 (unknown) differently
    ''' from 0 (no pages).
    ''' </summary>
    Private Function SwCountPageTabsOnPort(p As Integer) As Integer
        If Not IsPortReady(p, 300) Then
            Return -1
        Else
            Try
                Dim listJson As String = _httpClient.GetStringAsync(String.Format("http://127.0.0.1:{0}/json/list", p)).Result
                Dim count As Integer = 0
                For Each tab As JToken In JArray.Parse(FilterTabSearch(listJson))
                    If If(tab("type"), CType("", JToken)).ToString() = "page" Then count += 1
                Next
                Return count
            Catch ex As Exception
                Return -1
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns the port to use, or 0 to tell the caller to launch a browser. The requested port is
    ''' kept when reachable unless it reports exactly 0 pages; an unreadable count of -1 still keeps
    ''' it. Adoption scans a fixed candidate list in order and sets both _port and _currentPort.
    ''' </summary>
    Private Function SwAdoptLiveDebugPort(requestPort As Integer, allowAdopt As Boolean) As Integer
        If requestPort > 0 AndAlso IsPortReady(requestPort, 500) Then
            Dim requestTabs As Integer = SwCountPageTabsOnPort(requestPort)
            If requestTabs <> 0 Then Return requestPort
            DebugLog(String.Format("[端口自愈] 请求端口 {0} TCP 活但 0 个页面（僵尸驻留）→ 不直接采纳，转拉起自愈", requestPort))
        End If
        If Not allowAdopt Then
            Return 0
        Else
            For Each candidate As Integer In New Integer() {9222, 9223, 9333, 9334}
                If candidate <> requestPort AndAlso IsChromeDebugPortAliveWithTimeout(candidate, 100) Then
                    Dim browserName As String = GetDebugPortBrowserName(candidate)
                    If browserName = "Chrome" Then
                        Dim tabCount As Integer = SwCountPageTabsOnPort(candidate)
                        ' A Chrome port with zero pages is skipped. A port whose count is -1 is
                        ' still adopted.
                        If tabCount = 0 Then
                            DebugLog(String.Format("[端口自愈] 端口 {0} Chrome 活着但 0 个页面（关窗后台驻留僵尸）——不接管，判浏览器故障走拉起", candidate))
                            Continue For
                        End If
                        _port = candidate
                        _currentPort = candidate
                        DebugLog(String.Format("[端口自愈] 请求端口 {0} 未就绪，已接管现成 Chrome 调试口 {1}（VBE 停止端口记忆丢失，同 2026-10-09 Connect 病灶）", requestPort, candidate))
                        Return candidate
                    End If
                    ' Only ports that identify as Chrome are taken over; any other browser on a
                    ' candidate port is logged and skipped.
                    DebugLog(String.Format("[端口自愈] 端口 {0} 是 {1}（非 Chrome）不采纳，防串台", candidate, browserName))
                End If
            Next
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns True on landing at the target, or at any non-blank page when the input was a
    ''' keyword. It also returns True early for local-edition pages, no-login targets and
    ''' keepCurrent after connecting.
    ''' </summary>
    Public Function SwLogin(Optional url As String = "1", Optional clickSidebar As Boolean = True, Optional moduleName As String = "", Optional password As String = "88888888", Optional sidebarTitle As String = "", Optional newTab As Integer = 2, Optional keepCurrent As Boolean = False, Optional No_url As Integer = 1, Optional port As Integer = 0) As Boolean Implements ICDPWebSocket.SwLogin
        Try
            Dim targetUrl As String = ""
            Dim title As String = If(sidebarTitle, "").Trim()
            Dim moduleTitle As String = If(moduleName, "").Trim()
            Dim isKeyword As Boolean = False
            SwResolveInput(url, No_url, targetUrl, title, isKeyword)
            If targetUrl = "" Then
                DebugLog("[SwLogin] 无法解析目标网址")
                Return False
            End If
            ' A keyword borrows moduleName as its title. A real URL falls back to the default
            ' title for that URL.
            If isKeyword AndAlso title = "" AndAlso moduleTitle <> "" Then title = moduleTitle
            If title = "" AndAlso Not isKeyword Then
                Dim defaultTitle As String = SwDefaultTitleByUrl(targetUrl)
                If defaultTitle <> "" Then title = defaultTitle
            End If
            ' Local-edition pages are detected before any port work; for them the method only
            ' reports success and performs no login or navigation.
            Try
                Dim currentUrl As String = ""
                If IsConnected("") Then
                    currentUrl = Me.Url()
                Else
                    currentUrl = SwHttpTopPageUrl()
                End If
                If SwIsLocalSwPage(currentUrl) Then
                    DebugLog("[SwLogin] 非标准版单一窗口（地方版）→ 自动当前页模式: " & currentUrl)
                    _pubInfo = "地方版当前页模式：已确保连接，未做任何页面切换（登录/导航不适用地方版）"
                    Return True
                End If
            Catch ex As Exception
            End Try
            ' No-login targets are opened on port 9222 without the port-adoption or connect checks
            ' used below.
            If SwIsNoLoginTarget(targetUrl) Then
                EnsureChromeRunning(9222, "C:\Temp\chrome_debug")
                NewPage(targetUrl, False)
                DebugLog("[SwLogin] 免登录目标（门户/外部查询页），已直接打开返回")
                Return True
            End If
            ' Port order: explicit port argument, then _currentPort, then _port, then 9222.
            ' Adoption of another port is allowed only when no explicit port was passed.
            Dim debugPort As Integer = port
            If debugPort = 0 Then debugPort = If(_currentPort = 0, If(_port = 0, 9222, _port), _currentPort)
            Dim adoptedPort As Integer = SwAdoptLiveDebugPort(debugPort, port = 0)
            If adoptedPort > 0 Then
                debugPort = adoptedPort
            ElseIf Not EnsureChromeRunning(debugPort, "C:\Temp\chrome_debug") Then
                DebugLog("[SwLogin] 浏览器拉起失败")
                Return False
            End If
            If Not Connect(True, debugPort, 0) Then
                DebugLog("[SwLogin] 未能连接浏览器")
                Return False
            End If
            If keepCurrent Then Return True
            SwitchToDocument()
            Dim relogged As Boolean = False
            Dim currentPageUrl As String = Me.Url().ToLower()
            Dim openMode As Integer = newTab
            ' A dead, login or new-tab current page forces mode 1 so that tab is reused; otherwise
            ' the caller's newTab mode applies.
            If SwNeedsInPlaceNav(currentPageUrl) Then openMode = 1
            ' SwitchToWindow reports its outcome through PubInfo, so the field is cleared first
            ' and then compared with the exact texts for "opened new" and "switched".
            _pubInfo = ""
            SwitchToWindow(targetUrl, 30.0F, openMode, False, "", "")
            Dim switchResult As String = PubInfo()
            Dim openedNew As Boolean = switchResult = "新开窗口"
            Dim switched As Boolean = switchResult = "切换窗口"
            ' Neither outcome: a keyword aborts because it cannot be opened as a URL. Otherwise a
            ' dead current tab is closed and the target is opened in a new page, followed by a
            ' reconnect.
            If Not openedNew AndAlso Not switched Then
                If isKeyword Then
                    DebugLog(String.Format("[SwLogin] 关键字'{0}'未匹配到标签，终止（请传序号或完整网址）", targetUrl))
                    Return False
                End If
                Dim isDead As Boolean = False
                Try
                    Dim nowUrl As String = Me.Url().ToLower()
                    isDead = SwIsDeadPageUrl(nowUrl)
                Catch ex As Exception
                    isDead = True
                End Try
                If isDead Then
                    DebugLog("[SwLogin] 当前为死页 → 关闭后重开")
                    CloseCurrentTab()
                Else
                    DebugLog("[SwLogin] SwitchToWindow 失败但当前标签正常 → 保留，直接新开目标标签")
                End If
                If Not NewPage(targetUrl, True) Then Return False
                Connect(True, debugPort, 0)
                openedNew = True
            End If
            ' A freshly opened tab always goes through login, with two 45 s AutoRelogin attempts.
            ' An existing SwLoginFailReason is kept in preference to the generic message.
            If openedNew Then
                If Not AutoRelogin(password, "", "", 45, True, targetUrl) Then
                    DebugLog("[SwLogin] AutoRelogin 失败，1.5秒后原地重试一次")
                    SleepWithDoEvents(1500)
                    If Not AutoRelogin(password, "", "", 45, True, targetUrl) Then
                        DebugLog("[SwLogin] AutoRelogin 重试仍失败")
                        SwLoginFailReason = If(SwLoginFailReason <> "", SwLoginFailReason, "自动登录失败（两次尝试）：卡口令不对/卡未插/页面未就绪——请核对卡口令参数后重试")
                        Return False
                    End If
                End If
                relogged = True
            Else
                ' A switched-to tab is logged in only when it shows a login page, with a single 30
                ' s attempt and no target URL.
                Dim pageUrl As String = Me.Url().ToLower()
                If SwIsLoginUrl(pageUrl) OrElse IsLoginPageDetected() Then
                    If Not AutoRelogin(password, "", "", 30, True, "") Then Return False
                    relogged = True
                End If
            End If
            ' Closes the notice layer by its button text, falling back to closing every layer.
            ' After a layer or a relogin it waits 1 s and sweeps again, since more layers can
            ' appear. Errors here never fail the login.
            Try
                Dim hasLayer As Boolean = IsLayerExists(True, -1)
                If hasLayer Then
                    If Not CloseLayer("已了解，继续访问应用系统", "button", "", -1, False) Then CloseAllLayers(False)
                End If
                If hasLayer OrElse relogged Then
                    SleepWithDoEvents(1000)
                    If IsLayerExists(True, -1) Then CloseAllLayers(False)
                End If
            Catch ex As Exception
            End Try
            Dim sidebarClicked As Boolean = False
            ' Uses title, else moduleName. It waits for the menu links, clicks, and retries once
            ' after 0.8 s. A failed click is only logged, because the URL check below decides the
            ' result.
            If clickSidebar Then
                Dim menuTitle As String = title
                If menuTitle = "" Then menuTitle = moduleTitle
                If menuTitle <> "" Then
                    SwitchToDocument()
                    WaitForElement("#menu_li a[data-href]", 20.0F, "", 0, 0, "and或or", "")
                    If swSidebarTabClick(menuTitle, 1, True, 20.0F, "") Then
                        sidebarClicked = True
                    Else
                        SleepWithDoEvents(800)
                        If swSidebarTabClick(menuTitle, 1, True, 20.0F, "") Then sidebarClicked = True
                    End If
                    If Not sidebarClicked Then DebugLog(String.Format("[SwLogin] 侧边栏点击未确认: {0}（继续落点校验）", menuTitle))
                End If
            End If
            ' Reads the top window's URL by script so a frame URL is not mistaken for the page. An
            ' empty result or a "__JSERR__" result falls back to Url().
            Dim landedUrl As String = ExecuteScript("window.top.location.href", Nothing, 15000, False)
            If String.IsNullOrEmpty(landedUrl) OrElse landedUrl.StartsWith("__JSERR__") Then landedUrl = Me.Url()
            If isKeyword Then
                Return landedUrl <> "" AndAlso landedUrl <> "about:blank"
            End If
            If landedUrl = "" Then Return False
            ' Match ladder: exact, exact plus "#", case-insensitive prefix, then NormalizeUrl
            ' equality. For example, target X with landed X#/home passes at the prefix step.
            If landedUrl = targetUrl OrElse landedUrl = targetUrl & "#" Then Return True
            If landedUrl.StartsWith(targetUrl, StringComparison.OrdinalIgnoreCase) Then Return True
            Try
                If NormalizeUrl(landedUrl).Equals(NormalizeUrl(targetUrl), StringComparison.OrdinalIgnoreCase) Then Return True
            Catch ex As Exception
            End Try
            Return False
        Catch ex As Exception
            DebugLog(String.Format("[SwLogin] 异常: {0}", ex.Message))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the EmbedPageText delegate when one is set; otherwise it finds the element with FE and
    ''' converts element(False) to text. Returns "" when the element is missing or on any exception.
    ''' </summary>
    Private Function ReadElementText(selector As String) As String
        Dim embed As Func(Of String, String) = EmbedPageText
        If embed IsNot Nothing Then
            Try
                Return embed.Invoke(selector)
            Catch ex As Exception
                Return ""
            End Try
        Else
            Try
                Dim element As IWebElement = FE(selector, "", 0, 1, 2, "", 0.0F, 0, "and或or", "", "")
                If element Is Nothing Then Return ""
                Return Convert.ToString(element(False))
            Catch ex As Exception
                DebugLog(String.Format("[Phase2a-Catch] {0}: {1}", ex.GetType().Name, ex.Message))
                Return ""
            End Try
        End If
    End Function

    ''' <summary>
    ''' Pairs an element's text with the element itself.
    ''' </summary>
    Private Class VisibleItem
        Public Property Text As String
        Public Property Element As IWebElement
    End Class

    ' 异步下载任务
    Private Class AsyncDownloadTask
        ''' <summary>
        ''' Url holds one download source and Urls holds several. Status starts as "pending",
        ''' TimeoutMs defaults to 60000 ms, and CompletedTime stays Nothing until it is set.
        ''' </summary>
        Public Id As String
        Public Url As String = ""
        Public Urls As List(Of String) = Nothing
        Public SavePath As String
        Public UseCookie As Boolean = True
        Public WatermarkPdfPath As String = ""
        Public TimeoutMs As Integer = 60000
        Public Status As String = "pending"
        Public ResultMessage As String = ""
        Public StartTime As Date
        Public CompletedTime As Date?
    End Class

End Class
End Namespace
