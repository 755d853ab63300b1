' These are COM-facing wrappers for an embedded WebView2 form, plus a single-window login flow.
' Most public members forward to the browser core through SafeInvoke, which runs the delegate on
' the form's UI thread and returns a fallback value on failure. When the caller is already on that
' thread, the delegate runs directly; otherwise it is posted with BeginInvoke and waited on with a
' timeout. A call that times out leaves its completion event in _zombieDone, and new cross-thread
' calls are refused until that event is set. SwLogin turns its input into a URL or keyword, makes
' sure the form is ready, and runs the form's login chain by polling its status. It then checks
' where the page landed.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.Web.WebView2.WinForms

Namespace SWWebView2
Partial Public Class SWWebView2Controller
    Implements ISWWebView2Controller

    ''' <summary>
    ''' Wake mask for MsgWaitForMultipleObjectsEx, so that queued input and messages end a wait
    ''' slice early as well as the event itself.
    ''' </summary>
    Private Const QS_ALLINPUT_MASK As UInteger = &H4FF
    ''' <summary>
    ''' Completion event of a cross-thread call that timed out. While it is unset, SafeInvoke
    ''' rejects new cross-thread calls. Once the late delegate sets it, the next SafeInvoke clears
    ''' it.
    ''' </summary>
    Private _zombieDone As ManualResetEventSlim

    Public Function DownloadAndMergePdfs(urls As Object,
                                     savePath As String,
                                     Optional watermarkPdfPath As String = "",
                                     Optional useCookie As Object = True,
                                     Optional timeoutMs As Object = Nothing,
                                     Optional intervalMs As Object = Nothing) As Boolean Implements ISWWebView2Controller.DownloadAndMergePdfs
        ' Like the other one-line wrappers, this returns the fallback (False) when the form is
        ' missing or disposed, the core throws, or the call times out; the reason is left in
        ' _lastError.
        Return SafeInvoke(Of Boolean)(Function(core) core.DownloadAndMergePdfs(urls, savePath, watermarkPdfPath, useCookie, timeoutMs, intervalMs), False)
    End Function

    Public Function DownloadViaBrowser(url As String,
                                   savePath As String,
                                   Optional timeoutMs As Object = Nothing,
                                   Optional checkIntervalMs As Object = Nothing,
                                   Optional stableThreshold As Object = Nothing,
                                   Optional browserDownloadDir As String = "") As Boolean Implements ISWWebView2Controller.DownloadViaBrowser
        Return SafeInvoke(Of Boolean)(Function(core) core.DownloadViaBrowser(url, savePath, timeoutMs, checkIntervalMs, stableThreshold, browserDownloadDir), False)
    End Function

    Public Function GetViewportSize() As VelreDex.DictionaryCOM.DictionaryCOM Implements ISWWebView2Controller.GetViewportSize
        Dim resultCOM As New VelreDex.DictionaryCOM.DictionaryCOM()
        Try
            ' Copies the core's dictionary into a COM dictionary. Any failure, or a Nothing
            ' result, yields an empty DictionaryCOM rather than Nothing.
            Dim dict = SafeInvoke(Of Dictionary(Of String, Integer))(Function(core) core.GetViewportSize(), Nothing)
            If dict IsNot Nothing Then
                For Each kvp In dict
                    resultCOM.Add(kvp.Key, kvp.Value, False)
                Next
            End If
        Catch
        End Try
        Return resultCOM
    End Function

    Public Function SetViewportSize(width As Integer, height As Integer) As Boolean Implements ISWWebView2Controller.SetViewportSize
        Return SafeInvoke(Of Boolean)(Function(core) core.SetViewportSize(width, height), False)
    End Function

    Public Function ScrollTo(Optional selector As String = "", Optional x As Integer = 0, Optional y As Integer = 0, Optional smooth As Boolean = True) As Boolean Implements ISWWebView2Controller.ScrollTo
        Return SafeInvoke(Of Boolean)(Function(core) core.ScrollTo(selector, x, y, smooth), False)
    End Function

    Public Sub SleepWithDoEvents(ms As Integer) Implements ISWWebView2Controller.SleepWithDoEvents
        ' The Sub wrappers discard the outcome, so failures appear only in _lastError.
        SafeInvokeSub(Sub(core) core.SleepWithDoEvents(ms))
    End Sub

    Public Sub SleepRandomWithDoEvents(minMs As Integer, maxMs As Integer) Implements ISWWebView2Controller.SleepRandomWithDoEvents
        SafeInvokeSub(Sub(core) core.SleepRandomWithDoEvents(minMs, maxMs))
    End Sub

    Public Function TimerStart(key As String) As Boolean Implements ISWWebView2Controller.TimerStart
        Return SafeInvoke(Of Boolean)(Function(core) core.TimerStart(key), False)
    End Function

    Public Function TimerStop(key As String) As Boolean Implements ISWWebView2Controller.TimerStop
        Return SafeInvoke(Of Boolean)(Function(core) core.TimerStop(key), False)
    End Function

    Public Function TimerElapsedMs(key As String) As Double Implements ISWWebView2Controller.TimerElapsedMs
        ' A failed call returns 0.0, which looks the same as a timer with zero elapsed time.
        Return SafeInvoke(Of Double)(Function(core) core.TimerElapsedMs(key), 0.0)
    End Function

    Public Function TimerElapsedSeconds(key As String) As Double Implements ISWWebView2Controller.TimerElapsedSeconds
        Return SafeInvoke(Of Double)(Function(core) core.TimerElapsedSeconds(key), 0.0)
    End Function

    Public Function CheckSessionExpired() As String Implements ISWWebView2Controller.CheckSessionExpired
        ' The probe checks, in this order, the URL, the title, a password input paired with a
        ' submit or login button, and then the body text keywords, and returns the first tag that
        ' matches. For example, a URL containing "signin" gives "expired:url" before the title is
        ' looked at. An empty string means none of them matched.
        Dim js = " (function(){ var url = location.href.toLowerCase(); var title = document.title.toLowerCase(); var body = document.body ? document.body.innerText.toLowerCase() : ''; if (url.indexOf('login') > -1 || url.indexOf('auth') > -1 || url.indexOf('signin') > -1 || url.indexOf('relog') > -1) return 'expired:url'; if (title.indexOf('登录') > -1 || title.indexOf('log in') > -1 || title.indexOf('用户认证') > -1) return 'expired:title'; var pwd = document.querySelector('input[type=""password""], #password, .password'); var loginBtn = document.querySelector('button[type=""submit""], #login, .login-btn, .btn-login'); if (pwd && loginBtn) return 'expired:dom'; var keywords = ['重新登录','会话过期','请登录','登录超时','未登录','身份验证失败','session timeout','请重新登录','您的会话已过期']; for (var i=0; i<keywords.length; i++) { if (body.indexOf(keywords[i]) > -1) return 'expired:text:' + keywords[i]; } return ''; })()"
        Dim r = SafeInvoke(Of String)(Function(core) core.ExecuteScriptAsync(js).Result, "")
        ' A failed call and an empty script result both become "expired:null", so this method
        ' never returns an empty string.
        If String.IsNullOrEmpty(r) Then Return "expired:null"
        Return r
    End Function

    Public Function AutoRelogin(Optional cardPassword As String = "88888888", Optional timeoutSec As Integer = 60, Optional url As String = "") As Boolean Implements ISWWebView2Controller.AutoRelogin
        Try
            ' This lighter probe answers 'login', 'expired' or 'ok'; only 'ok' skips the relogin.
            Dim js = "(function(){ var u=location.href.toLowerCase(); if(u.indexOf('login')>-1||u.indexOf('cas')>-1||u.indexOf('auth')>-1) return 'login'; var body=document.body?document.body.innerText:''; var ks=['重新登录','会话过期','请登录','未登录']; for(var i=0;i<ks.length;i++){ if(body.indexOf(ks[i])>-1) return 'expired'; } return 'ok'; })()"
            ' If the probe cannot run, the empty default falls through to the login attempt.
            Dim check = SafeInvoke(Of String)(Function(core) core.ExecuteScriptAsync(js).Result, "")
            ' When the page already looks logged in, this returns at once without navigating or
            ' calling the core.
            If check = "ok" Then Return True
            If Not String.IsNullOrEmpty(url) Then
                ' A supplied url is loaded first; if that navigation fails, the core relogin is
                ' never attempted.
                If Not Navigate(url, 30.0F, 1, "") Then
                    _lastError = "AutoRelogin: 导航登录页失败"
                    Return False
                End If
            End If
            Return SafeInvoke(Of Boolean)(Function(core) core.AutoRelogin(cardPassword, timeoutSec), False)
        Catch ex As Exception
            _lastError = "AutoRelogin: " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The login steps run in order: resolve the input, choose a sidebar title, bring up or wait
    ''' for the form, decide whether to navigate, run the login chain, and verify the landing URL.
    ''' Every failure path records a reason in _lastError and returns False.
    ''' </summary>
    Public Function SwLogin(Optional url As String = "1",
                        Optional clickSidebar As Boolean = True,
                        Optional moduleName As String = "",
                        Optional password As String = "88888888",
                        Optional sidebarTitle As String = "",
                        Optional newTab As Integer = 2,
                        Optional keepCurrent As Boolean = False,
                        Optional No_url As Integer = 1) As Boolean Implements ISWWebView2Controller.SwLogin

        Try

            Dim baseUrl As String = ""
            ' Null inputs become empty strings before trimming, so the comparisons below never see
            ' Nothing.
            Dim siTitle As String = (If(sidebarTitle, "")).Trim()
            Dim moduleStr As String = (If(moduleName, "")).Trim()
            Dim isKeywordSearch As Boolean = False
            ' Digits 1 to 3 long map through the category tables; http(s) text is used as given;
            ' any other text becomes a keyword to match against the current page.
            SwEmbedResolveInput(url, No_url, baseUrl, isKeywordSearch)
            If String.IsNullOrEmpty(baseUrl) Then
                _lastError = "SwLogin: 无法解析目标网址"
                Return False
            End If

            ' For a keyword search, moduleName stands in as the sidebar title when none is given.
            If isKeywordSearch AndAlso siTitle = "" AndAlso moduleStr <> "" Then
                siTitle = moduleStr
            End If

            ' For a real URL with no title, the title is derived from the URL's menu_id through
            ' the category mapping.
            If siTitle = "" AndAlso Not isKeywordSearch Then
                Dim defaultT = SwEmbedDefaultTitleByUrl(baseUrl)
                If defaultT <> "" Then siTitle = defaultT
            End If


            ' The instance form is preferred over the default form, matching how SafeInvoke picks
            ' its target.
            Dim f = If(_form, _defaultForm)
            If f Is Nothing OrElse f.IsDisposed Then
                ' A missing or disposed form is recreated at baseUrl and then given up to 20 s to
                ' report IsReady.
                If Not Initialize(baseUrl, "Default", True, "内嵌浏览器（昕熙软件）", True) Then
                    _lastError = "SwLogin: WebView2 窗体拉起失败"
                    Return False
                End If
                If Not SwEmbedWaitFormReady(20000) Then
                    _lastError = "SwLogin: WebView2 初始化超时（20s）"
                    Return False
                End If
            Else
                ' An existing form may still be initializing, so readiness is awaited here too.
                If Not IsReady() Then
                    If Not SwEmbedWaitFormReady(20000) Then
                        _lastError = "SwLogin: WebView2 就绪等待超时（初始化在途）"
                        Return False
                    End If
                End If
            End If


            ' keepCurrent returns once the browser is ready, skipping navigation, the login chain
            ' and the landing check.
            If keepCurrent Then
                Return True
            End If


            Dim curUrl As String = (If(Me.Url(), "")).ToLower()
            Dim curTitle As String = (If(Title(), "")).ToLower()
            Dim needNavigate As Boolean = True
            ' A keyword can't be navigated to, so it must already appear in the current URL or
            ' title (lower-cased substring). For example, the keyword "dec001" matches a current
            ' URL ending in "menu_id=dec001".
            If isKeywordSearch Then

                Dim kw As String = baseUrl.ToLower()
                If curUrl.Contains(kw) OrElse curTitle.Contains(kw) Then
                    needNavigate = False
                Else
                    _lastError = "SwLogin: 关键字未匹配当前页（内嵌单窗口无多标签可搜）: " & kw
                    Return False
                End If
            Else
                ' A URL target skips navigation when the current URL already contains it, ignoring
                ' case.
                If curUrl <> "" AndAlso curUrl.Contains(baseUrl.ToLower()) Then
                    needNavigate = False
                End If
            End If
            ' An empty chainUrl is passed when no navigation is needed.
            Dim chainUrl As String = If(needNavigate, baseUrl, "")

            ' The chain is given at most 150 seconds; its own failure messages are set inside
            ' SwEmbedRunLoginChain.
            If Not SwEmbedRunLoginChain(chainUrl, password, clickSidebar, siTitle, 150) Then
                Return False
            End If

            ' The landing URL is accepted on an exact match, a match with a trailing "#", a prefix
            ' match, or a match after normalization, all ignoring case.
            Dim finalUrl As String = (If(Me.Url(), "")).Trim()
            If String.IsNullOrEmpty(finalUrl) Then
                _lastError = "SwLogin: 落点校验取不到当前 URL"
                Return False
            End If
            If String.Equals(finalUrl, baseUrl, StringComparison.OrdinalIgnoreCase) Then Return True
            If String.Equals(finalUrl, baseUrl & "#", StringComparison.OrdinalIgnoreCase) Then Return True
            If finalUrl.StartsWith(baseUrl, StringComparison.OrdinalIgnoreCase) Then Return True
            ' Any exception in normalization is swallowed and falls through to the mismatch error.
            Try
                If SwEmbedNormalizeUrl(finalUrl).Equals(SwEmbedNormalizeUrl(baseUrl), StringComparison.OrdinalIgnoreCase) Then Return True
            Catch
            End Try
            _lastError = "SwLogin: 落点不符 final=" & finalUrl
            Return False
        Catch ex As Exception
            _lastError = "SwLogin: " & ex.Message
            Return False
        End Try
    End Function
    Private Sub SwEmbedResolveInput(rawInput As String, No_url As Integer, ByRef outUrl As String, ByRef isKeyword As Boolean)
        outUrl = "" : isKeyword = False
        Dim s As String = (If(rawInput, "")).Trim()
        Dim urlNum As Integer = 0
        ' Only one to three digits count as a number; longer digit strings reach the keyword
        ' branch.
        If s <> "" AndAlso System.Text.RegularExpressions.Regex.IsMatch(s, "^\d{1,3}$") Then
            Integer.TryParse(s, urlNum)
        ElseIf s = "" Then
            ' Empty input uses the numeric fallback, which may itself be 0 and so lead to the
            ' fixed default.
            urlNum = No_url
        Else
            If s.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse s.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                outUrl = s
                Return
            End If
            outUrl = s
            isKeyword = True
            Return
        End If
        ' A DeclarationCategory number takes its desk first (2 = 转关查询), as the Chrome login's
        ' index chain does. A number of 0 or less, or a mapping that throws, returns a non-string,
        ' starts with "=", or lacks the deskIndex menu path, falls through to the fixed default URL below.
        If urlNum > 0 Then
            Try
                ' IsDefined guards the cast, so undefined numbers give an empty string here and
                ' move on to SwUrlOp. The False argument selects the URL form;
                ' SwEmbedDefaultTitleByUrl uses the same call with True as a title.
                Dim catUrl As String = If([Enum].IsDefined(GetType(DeclarationCategory), urlNum), New SwUrlMapping().GetDeclarationUrl(CType(urlNum, DeclarationCategory), Region.Standard, False), "")
                If catUrl.Contains("/deskserver/sw/deskIndex?menu_id=") Then outUrl = catUrl : Return
                ' SwUrlOp is consulted only when the category lookup gives no desk-index URL; its
                ' result must be a String.
                Dim res = New SwUrlMapping().SwUrlOp(urlNum, Nothing, Nothing)
                Dim mapped As String = If(TypeOf res Is String, CStr(res), "")
                If Not String.IsNullOrEmpty(mapped) AndAlso Not mapped.StartsWith("=") AndAlso mapped.Contains("/deskserver/sw/deskIndex?menu_id=") Then
                    outUrl = mapped
                    Return
                End If
            Catch
            End Try
        End If
        ' This is reached for numbers 0 or below, for numbers neither lookup resolves, and after
        ' any exception in the lookups.
        outUrl = "https://swapp.singlewindow.cn/deskserver/sw/deskIndex?menu_id=dec001"
    End Sub
    ''' <summary>
    ''' The first category whose URL carries the same menu_id (ignoring case) supplies the title
    ''' from the True variant. Any failure, or no match, returns "".
    ''' </summary>
    Private Function SwEmbedDefaultTitleByUrl(targetUrl As String) As String
        Try
            If String.IsNullOrEmpty(targetUrl) Then Return ""
            ' The capture stops at the next & or #. For example, "...?menu_id=dec001&x=1" gives
            ' "dec001".
            Dim mm = System.Text.RegularExpressions.Regex.Match(targetUrl, "[?&]menu_id=([^&#]+)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            If Not mm.Success Then Return ""
            Dim mid As String = mm.Groups(1).Value.Trim()
            If mid = "" Then Return ""
            Dim urlMapping As New SwUrlMapping()
            For Each cat As DeclarationCategory In [Enum].GetValues(GetType(DeclarationCategory))
                Dim baseUrl As String = ""
                Try
                    baseUrl = urlMapping.GetDeclarationUrl(cat, Region.Standard, False)
                Catch
                    ' Categories whose URL lookup throws are skipped rather than ending the scan.
                    Continue For
                End Try
                Dim dm = System.Text.RegularExpressions.Regex.Match(baseUrl, "[?&]menu_id=([^&#]+)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                If dm.Success AndAlso String.Equals(dm.Groups(1).Value.Trim(), mid, StringComparison.OrdinalIgnoreCase) Then
                    Dim t As String = ""
                    Try
                        t = urlMapping.GetDeclarationUrl(cat, Region.Standard, True)
                    Catch
                    End Try
                    ' An empty title for a matching category does not stop the scan; a later
                    ' category with the same menu_id can still supply one.
                    If Not String.IsNullOrEmpty(t) Then Return t
                End If
            Next
            Return ""
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Polls IsReady in slices of about 300 ms. Each slice runs DoEvents with 50 ms sleeps, so form
    ''' initialization on this thread can still make progress. It fails early if the form disappears
    ''' or is disposed.
    ''' </summary>
    Private Function SwEmbedWaitFormReady(maxWaitMs As Integer) As Boolean
        Dim swGate = Stopwatch.StartNew()
        While Not IsReady()
            Dim f = If(_form, _defaultForm)
            If f Is Nothing OrElse f.IsDisposed Then Return False
            ' The deadline is checked only between slices, so a wait can run up to about 300 ms
            ' past maxWaitMs.
            If swGate.ElapsedMilliseconds >= maxWaitMs Then Return False
            Dim tick = Stopwatch.StartNew()
            While tick.ElapsedMilliseconds < 300
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(50)
            End While
        End While
        Return True
    End Function

    ''' <summary>
    ''' Starts the form's login chain, then polls its status: 2 means success, 3 means failure, and
    ''' 0 means idle. The call stops on success, failure, an idle start, or the overall deadline.
    ''' </summary>
    Private Function SwEmbedRunLoginChain(chainUrl As String, password As String, clickSidebar As Boolean,
                                      sidebarTitle As String, maxWaitSec As Integer) As Boolean
        Dim started = SafeInvokeOnForm(Of Boolean)(Function(f) f.SwLoginChainStartEmbed(
                                                   chainUrl, password, clickSidebar,
                                                   If(String.IsNullOrEmpty(sidebarTitle), "报关数据查询", sidebarTitle)), False)
        If Not started Then
            _lastError = "SwLogin: 登录链触发失败（窗体不可用）"
            Return False
        End If
        Dim sw = Stopwatch.StartNew()
        Do
            ' -1 means the form call failed; this is not treated as a result, so polling goes on
            ' until the deadline.
            Dim st As Integer = SafeInvokeOnForm(Of Integer)(Function(f) f.SwLoginChainStatus(), -1)
            If st = 2 Then Return True
            ' Status 3 returns False without setting _lastError here.
            If st = 3 Then Return False
            ' A status still idle after 8 s means the chain never started, so this fails well
            ' before the full deadline.
            If st = 0 AndAlso sw.ElapsedMilliseconds > 8000 Then
                _lastError = "SwLogin: 登录链未启动（状态恒空闲）"
                Return False
            End If
            If sw.ElapsedMilliseconds >= maxWaitSec * 1000 Then
                _lastError = "SwLogin: 等待登录链超时（" & maxWaitSec.ToString() & "s）"
                Return False
            End If
            ' The wait between polls pumps messages, so the chain can advance when it runs on this
            ' thread.
            Dim tick = Stopwatch.StartNew()
            While tick.ElapsedMilliseconds < 500
                System.Windows.Forms.Application.DoEvents()
                Thread.Sleep(100)
            End While
        Loop
    End Function
    Private Function SwEmbedNormalizeUrl(u As String) As String
        Dim x As String = (If(u, "")).Trim()
        If x = "" Then Return ""
        Dim h As Integer = x.IndexOf("#"c)
        If h >= 0 Then x = x.Substring(0, h)
        If x.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then x = x.Replace(":80/", "/")
        If x.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then x = x.Replace(":443/", "/")
        Return x.TrimEnd("/"c)
    End Function

    ''' <summary>
    ''' Nothing gives False. Strings give True unless treatDelimitedAsMulti is set and the text
    ''' holds an ASCII or full-width comma or pipe. Any value type gives True. Every other
    ''' reference, such as an array or collection, gives False.
    ''' </summary>
    Public Function IsSingleValue(args As Object, Optional treatDelimitedAsMulti As Boolean = False) As Boolean Implements ISWWebView2Controller.IsSingleValue
        If args Is Nothing Then Return False

        If TypeOf args Is String Then
            If treatDelimitedAsMulti Then
                Dim s As String = CStr(args)
                If s.Contains(",") OrElse s.Contains("，") OrElse s.Contains("|") Then Return False
                If s.Contains("｜") Then Return False
            End If
            Return True
        End If

        If TypeOf args Is ValueType Then Return True

        Return False
    End Function

    Public Function GetElementIndexInfo(selector As String) As String Implements ISWWebView2Controller.GetElementIndexInfo
        Return SafeInvoke(Of String)(Function(core) core.GetElementIndexInfo(selector), "{}")
    End Function

    Public Function Text(Optional baseSelector As String = "11",
        Optional searchText As String = "",
        Optional index As Integer = -1,
        Optional R As Integer = 1,
        Optional C As Integer = 2,
        Optional base2 As String = "",
        Optional waitS As Single = 0.0F,
        Optional mode As Integer = 0,
        Optional multi As String = "and或or") As String Implements ISWWebView2Controller.Text
        Return SafeInvoke(Of String)(Function(core) core.ExecuteText(baseSelector, searchText, index, R, C, base2, waitS, mode, multi), "")
    End Function

    Public Function ImportToElements(data As Object, Optional triggerEvents As Boolean = True) As Integer Implements ISWWebView2Controller.ImportToElements
        ' An omitted COM optional argument arrives as Missing; it and Nothing return 0 without
        ' touching the form.
        If data Is Nothing OrElse TypeOf data Is System.Reflection.Missing Then Return 0
        Return SafeInvoke(Of Integer)(Function(core) core.ImportToElements(data, triggerEvents), 0)
    End Function

    Public Function GetVisibleTexts(Optional containerSelector As String = "body", Optional unique As Boolean = True) As VelreDex.ListCOM.ListCOM Implements ISWWebView2Controller.GetVisibleTexts
        ' The empty ListCOM fallback is created on every call, before SafeInvoke runs, so callers
        ' never receive Nothing.
        Return SafeInvoke(Of VelreDex.ListCOM.ListCOM)(Function(core) core.GetVisibleTexts(containerSelector, unique), New VelreDex.ListCOM.ListCOM())
    End Function

    ''' <summary>
    ''' 等待列表指定页加载完毕
    ''' </summary>
    Public Function WaitListReady(Optional targetPage As Integer = 0,
                              Optional containerSelector As String = ".fixed-table-pagination",
                              Optional tableSelector As String = "table[id][style]",
                              Optional timeoutSeconds As Single = 20.0F,
                              Optional requireChangeFrom As String = "") As Boolean Implements ISWWebView2Controller.WaitListReady
        Return SafeInvoke(Of Boolean)(Function(core) core.WaitListReady(targetPage, containerSelector, tableSelector, timeoutSeconds, requireChangeFrom), False)
    End Function

    Public ReadOnly Property LastListFingerprint As String Implements ISWWebView2Controller.LastListFingerprint
        Get
            ' Even this property read goes through SafeInvoke, so it returns "" when the form is
            ' unavailable or the call times out.
            Return SafeInvoke(Of String)(Function(core) core.LastListFingerprint, "")
        End Get
    End Property

    ''' <summary>
    ''' When no form with a created handle exists, one is initialized at the default desk URL. Its
    ''' handle is then polled for up to 10 s with plain 100 ms sleeps.
    ''' </summary>
    Public Sub ShowWindowNoActivate() Implements ISWWebView2Controller.ShowWindowNoActivate
        Dim f As SWWebView2Form = If(_form, _defaultForm)
        If f Is Nothing OrElse f.IsDisposed OrElse Not f.IsHandleCreated Then
            Initialize("https://swapp.singlewindow.cn/deskserver/sw/deskIndex?menu_id=dec001", "Default", True, "内嵌浏览器（昕熙软件）", True)
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Do While sw.ElapsedMilliseconds < 10000
                Dim f2 As SWWebView2Form = If(_form, _defaultForm)
                If f2 IsNot Nothing AndAlso Not f2.IsDisposed AndAlso f2.IsHandleCreated Then Exit Do
                Thread.Sleep(100)
            Loop
        End If
        ' If the form still isn't usable, SafeInvokeOnForm returns its False fallback and the
        ' window is not shown.
        SafeInvokeOnForm(Of Boolean)(Function(ff)
                                         ff.RevealWindowNoActivate()
                                         Return True
                                     End Function, False)
    End Sub

    Public Function IsForegroundWindow() As Boolean Implements ISWWebView2Controller.IsForegroundWindow
        Dim f As SWWebView2Form = If(_form, _defaultForm)
        If f Is Nothing OrElse f.IsDisposed OrElse Not f.IsHandleCreated Then Return False
        ' Compares the foreground window handle with the form's handle on the form's thread; it
        ' returns False when there is no form or handle.
        Return SafeInvokeOnForm(Of Boolean)(Function(ff) GetForegroundWindow() = ff.Handle, False)
    End Function
    ''' <summary>
    ''' Waits for done while keeping this thread's message queue serviced, and returns False once
    ''' timeoutMs passes. The caller's stopwatch is shared, so the timeout covers time that has
    ''' already passed.
    ''' </summary>
    Private Function MsgPumpWaitDone(done As ManualResetEventSlim, ByRef elapsed As Stopwatch, timeoutMs As Integer) As Boolean
        Dim h As IntPtr = IntPtr.Zero
        Try
            h = done.WaitHandle.SafeWaitHandle.DangerousGetHandle()
        Catch
        End Try
        While Not done.IsSet
            If elapsed.ElapsedMilliseconds > timeoutMs Then Return False
            ' Without a usable native handle, or on Unix, it falls back to DoEvents followed by a
            ' 30 ms event wait.
            If h = IntPtr.Zero OrElse Environment.OSVersion.Platform = PlatformID.Unix Then
                System.Windows.Forms.Application.DoEvents()
                done.Wait(30)
            Else
                ' Each slice lasts at most 250 ms and never runs past the deadline. For example,
                ' with timeoutMs 180000 and 179900 elapsed, the slice is 100 ms; a negative
                ' remainder is clamped to 1.
                Dim remaining As Long = Math.Min(250L, timeoutMs - elapsed.ElapsedMilliseconds)
                If remaining <= 0 Then remaining = 1L
                Dim [handles]() As IntPtr = {h}
                Dim ret As UInteger = MsgWaitForMultipleObjectsEx(1UI, [handles], CUInt(remaining), QS_ALLINPUT_MASK, MWMO_INPUTAVAILABLE_FLAG)
                ' 258 is WAIT_TIMEOUT, so the loop re-checks the deadline. 1 (one past the single
                ' handle) means a message is waiting and gets pumped. 0 means the event fired,
                ' which ends the loop.
                If ret = 258UI Then Continue While
                If ret = 1UI Then System.Windows.Forms.Application.DoEvents()
            End If
        End While
        Return True
    End Function

    ''' <summary>
    ''' Runs func against the form's browser core and returns defaultValue when anything fails. The
    ''' error text goes to _lastError. The default timeout is 180 s.
    ''' </summary>
    Private Function SafeInvoke(Of T)(ByVal func As Func(Of SWWebView2Core, T),
                                  Optional ByVal defaultValue As T = Nothing,
                                  Optional timeoutMs As Integer = 180000) As T
        Dim f = If(_form, _defaultForm)
        If f Is Nothing OrElse f.IsDisposed Then
            _lastError = "未初始化或已释放"
            Return defaultValue
        End If
        ' A timed-out call that has since completed no longer blocks new calls.
        If _zombieDone IsNot Nothing AndAlso _zombieDone.IsSet Then
            _zombieDone = Nothing
        End If
        Dim result As T = defaultValue
        Dim exMsg As String = ""
        ' On the form's own thread the delegate runs inline, with no timeout and no zombie
        ' handling.
        If Not f.InvokeRequired Then
            Try
                Dim core = f.browser
                If core Is Nothing Then
                    exMsg = "browser 未初始化"
                Else
                    result = func(core)
                End If
            Catch ex As Exception
                exMsg = "SafeInvoke 内部异常: " & ex.Message
            End Try
            If Not String.IsNullOrEmpty(exMsg) Then _lastError = exMsg
            Return result
        End If
        ' A previous cross-thread call that timed out and is still running blocks new ones, so two
        ' delegates never queue behind a hung renderer.
        If _zombieDone IsNot Nothing AndAlso Not _zombieDone.IsSet Then
            _lastError = "上一内嵌操作仍在执行中（180s 超时后回收中，最长约 1 分钟），请稍后重试"
            Return defaultValue
        End If
        Try
            Dim done As New Threading.ManualResetEventSlim(False)
            ' BeginInvoke is used instead of Invoke so this thread can enforce the timeout. result
            ' and exMsg are closure variables written on the UI thread before done is set.
            f.BeginInvoke(DirectCast(Sub()
                                         Dim core = f.browser
                                         If core Is Nothing Then
                                             exMsg = "browser 未初始化"
                                         Else
                                             Try : result = func(core) : Catch ex As Exception : exMsg = "SafeInvoke 内部异常: " & ex.Message : End Try
                                         End If
                                         done.Set()

                                     End Sub, Action))
            ' Messages are pumped only when the caller is itself a WinForms UI thread; other
            ' threads just wait in 30 ms slices.
            Dim usePump As Boolean = (TypeOf SynchronizationContext.Current Is System.Windows.Forms.WindowsFormsSynchronizationContext)
            Dim sw As Stopwatch = Stopwatch.StartNew()
            If usePump Then
                If Not MsgPumpWaitDone(done, sw, timeoutMs) Then
                    exMsg = "内嵌浏览器通道超时（" & (timeoutMs \ 1000).ToString() & "秒无响应——页面脚本引擎忙或渲染器挂起；稍后重试或重启内嵌浏览器页签）"
                    ' On timeout the event is kept as the zombie and not disposed, because the
                    ' late delegate will still call Set on it.
                    _zombieDone = done
                End If
            Else
                While Not done.IsSet
                    If sw.ElapsedMilliseconds > timeoutMs Then
                        exMsg = "内嵌浏览器通道超时（" & (timeoutMs \ 1000).ToString() & "秒无响应——页面脚本引擎忙或渲染器挂起；稍后重试或重启内嵌浏览器页签）"
                        _zombieDone = done
                        Exit While
                    End If
                    done.Wait(30)
                End While
            End If
            ' The event is disposed only when it was not kept as a zombie.
            If _zombieDone IsNot done Then done.Dispose()
        Catch ex As Exception
            exMsg = "Invoke 调度失败: " & ex.Message
            ' A scheduling failure clears the zombie, so the next call is not blocked.
            Try : _zombieDone = Nothing : Catch : End Try
        End Try
        If Not String.IsNullOrEmpty(exMsg) Then _lastError = exMsg
        ' After a timeout, result normally still holds defaultValue, since the delegate has not
        ' written it yet.
        Return result
    End Function

    ''' <summary>
    ''' Wraps the action as a function returning True and discards the outcome; errors are visible
    ''' only through _lastError.
    ''' </summary>
    Private Sub SafeInvokeSub(action As Action(Of SWWebView2Core))
        Dim a = action
        SafeInvoke(Of Boolean)(Function(core)
                                   a(core)
                                   Return True
                               End Function, False)
    End Sub
End Class
End Namespace
