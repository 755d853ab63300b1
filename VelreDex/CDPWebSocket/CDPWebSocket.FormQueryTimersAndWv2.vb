Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.ComponentModel
Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Compression


Imports VelreDex.CDPWebSocket.WebSocketCO
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Imports System.Threading
Imports VelreDex.COMHELPER
Imports VelreDex.ReadExcel
Imports VelreDex.ApiHelper

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket
    ''' <summary>
    ''' Clicks the query button found by its visible text among button elements under body, then
    ''' optionally polls until the result list is ready. It returns False when the form frame is
    ''' missing, the button is not found, an exception occurs, or the list never becomes ready.
    ''' Status text for the caller is left in _pubInfo.
    ''' </summary>
    Public Function swFormQuery(Optional btnText As String = "查询", Optional waitList As Boolean = True, Optional tableSel As String = "table[id][style]", Optional containerSel As String = ".fixed-table-pagination") As Boolean Implements ICDPWebSocket.swFormQuery
        Try
            If Not SwFormEnsureFrame() Then Return False
            ' A blank or whitespace caption falls back to the default query caption, so an empty
            ' argument still targets the standard button. The log line below still prints the
            ' caller's original text, which may be blank.
            Dim ele As IWebElement = FindTextForButton(If(String.IsNullOrWhiteSpace(btnText), "查询", btnText), "body button", -1, "and或or")
            If ele Is Nothing Then
                DebugLog($"[swFormQuery] 未找到按钮: {btnText}")
                Return False
            End If
            ele.Click(True)
            _pubInfo = $"已点击[{btnText}]"
            '通过 waitList 参数控制是否等待列表就绪：序列调用器级联运行时应传入 False 保持提速，避免重复轮询
            If Not waitList Then Return True
            '点查询后以确定性条件轮询列表就绪，替换固定 Sleep，提速且不漏抓行项
            Dim listOk As Boolean = WaitListReady(0, containerSel, tableSel, 20, 600, "")
            ' On failure the message wraps whatever _pubInfo holds after the wait, so any detail
            ' left there by the polling step is kept in the final status.
            _pubInfo = If(listOk, $"查询完成（{btnText}，列表已就绪）", $"查询后列表未就绪: {_pubInfo}")
            Return listOk
        Catch ex As Exception
            DebugLog($"[swFormQuery] 异常: {ex.Message}")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when Clear reports at least one field cleared. A form with nothing to
    ''' clear therefore counts as a failure, the same as a missing frame or form.
    ''' </summary>
    Public Function swFormReset(Optional formSel As String = "") As Boolean Implements ICDPWebSocket.swFormReset
        Try
            If Not SwFormEnsureFrame() Then Return False
            Dim fq As IFormQuery = SwFormGetFq(formSel)
            If fq Is Nothing Then Return False
            Return fq.Clear(True) > 0
        Catch ex As Exception
            DebugLog($"[swFormReset] 异常: {ex.Message}")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runtime alias overrides are keyed by the trimmed alias. A later call with the same alias
    ''' replaces the earlier mapping. Blank input is ignored silently and leaves _pubInfo unchanged.
    ''' </summary>
    Public Sub swFormAliasSet(ByVal aliasName As String, ByVal fieldName As String) Implements ICDPWebSocket.swFormAliasSet
        If String.IsNullOrWhiteSpace(aliasName) OrElse String.IsNullOrWhiteSpace(fieldName) Then Return
        _swFormAliasUser(aliasName.Trim()) = fieldName.Trim()
        _pubInfo = $"别名覆盖: {aliasName.Trim()} → {fieldName.Trim()}"
        DebugLog("[swFormAliasSet] " & _pubInfo)
    End Sub
    ''' <summary>
    ''' A blank argument wipes every runtime override. Otherwise one alias is removed, and TryRemove
    ''' makes a missing alias a no-op, so _pubInfo reports it as cleared either way.
    ''' </summary>
    Public Sub swFormAliasClear(Optional ByVal aliasName As String = "") Implements ICDPWebSocket.swFormAliasClear
        If String.IsNullOrWhiteSpace(aliasName) Then
            _swFormAliasUser.Clear()
            _pubInfo = "已清空全部运行期别名"
        Else
            Dim removed As String = Nothing
            _swFormAliasUser.TryRemove(aliasName.Trim(), removed)
            _pubInfo = $"已清除别名: {aliasName.Trim()}"
        End If
        DebugLog("[swFormAliasClear] " & _pubInfo)
    End Sub
    ''' <summary>
    ''' Resolves a field name or alias to a field name. Blank input gives an empty string. A missing
    ''' frame or an exception returns the input unchanged, so callers always get something usable as
    ''' a field name.
    ''' </summary>
    Public Function swFormAlias(fieldOrAlias As String, Optional formSel As String = "") As String Implements ICDPWebSocket.swFormAlias
        Try
            If String.IsNullOrWhiteSpace(fieldOrAlias) Then Return ""
            If Not SwFormEnsureFrame() Then Return fieldOrAlias
            Dim cacheKey As String = ""
            ' SwFormGetFq is called here for the cacheKey it returns by reference, which scopes
            ' resolution to the chosen form's mappings.
            Dim fq As IFormQuery = SwFormGetFq(formSel, cacheKey)
            Return SwFormResolveField(fieldOrAlias, cacheKey)
        Catch ex As Exception
            DebugLog($"[swFormAlias] 异常: {ex.Message}")
            Return fieldOrAlias
        End Try
    End Function
    ''' <summary>
    ''' The stopwatch is created on first use. Restart zeroes it and runs it, so calling this again
    ''' on a running key starts the measurement over rather than continuing it.
    ''' </summary>
    Public Function TimerStart(key As String) As Boolean Implements ICDPWebSocket.TimerStart
        If String.IsNullOrEmpty(key) Then Return False
        If Not _timers.ContainsKey(key) Then _timers.Add(key, New Stopwatch())
        _timers(key).Restart()
        Return True
    End Function
    ''' <summary>
    ''' Stop pauses without clearing, so the elapsed time stays readable and a later TimerStart
    ''' begins again from zero. An unknown key returns False.
    ''' </summary>
    Public Function TimerStop(key As String) As Boolean Implements ICDPWebSocket.TimerStop
        If String.IsNullOrEmpty(key) Then Return False
        If _timers.ContainsKey(key) Then _timers(key).Stop() : Return True
        Return False
    End Function
    ''' <summary>
    ''' Leaves a stopped, zeroed stopwatch, creating one if needed. Elapsed queries then read 0
    ''' until TimerStart runs it.
    ''' </summary>
    Public Function TimerReset(key As String) As Boolean Implements ICDPWebSocket.TimerReset
        If String.IsNullOrEmpty(key) Then Return False
        If Not _timers.ContainsKey(key) Then _timers.Add(key, New Stopwatch())
        _timers(key).Reset()
        Return True
    End Function
    ''' <summary>
    ''' An empty or unknown key returns 0, which looks the same as a key that was just reset.
    ''' </summary>
    Public Function TimerElapsedMs(key As String) As Double Implements ICDPWebSocket.TimerElapsedMs
        If String.IsNullOrEmpty(key) Then Return 0
        If _timers.ContainsKey(key) Then Return _timers(key).ElapsedMilliseconds
        Return 0
    End Function
    Public Function TimerElapsedSeconds(key As String) As Double Implements ICDPWebSocket.TimerElapsedSeconds
        If String.IsNullOrEmpty(key) Then Return 0
        If _timers.ContainsKey(key) Then Return _timers(key).Elapsed.TotalSeconds
        Return 0
    End Function
    ''' <summary>
    ''' Pads an interval up to a minimum duration and returns True only if it actually waited.
    ''' Example: minSeconds 3 with 1.2 s elapsed leaves 1.8 s, so it sleeps 1800 ms. With 3.5 s
    ''' elapsed it returns False at once. An unknown key reads 0 elapsed, so it waits the full
    ''' minimum.
    ''' </summary>
    Public Function TimerWaitIfLessThan(key As String, minSeconds As Double) As Boolean Implements ICDPWebSocket.TimerWaitIfLessThan
        If String.IsNullOrEmpty(key) OrElse minSeconds <= 0 Then Return False
        Dim elapsed = TimerElapsedSeconds(key)
        Dim remains = minSeconds - elapsed
        If remains > 0 Then
            Dim remainsMs As Double = remains * 1000
            Dim ms As Integer
            ' CInt would overflow above Integer.MaxValue. Substituting 60000 matches the cap that
            ' SleepWithDoEvents applies anyway.
            If remainsMs > Integer.MaxValue Then
                ms = 60000 ' Safety cap
            Else
                ms = CInt(remainsMs)
            End If
            SleepWithDoEvents(ms)
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns True the first time a key is seen, when its window has run out, or when forceReset
    ''' is set, and it restarts the stopwatch in each of those cases. Example with seconds=60: a
    ''' call at t=0 gives True, t=30 gives False, and t=61 gives True and opens a new window. An
    ''' empty key always gives True and stores nothing.
    ''' </summary>
    Public Function IsExpired(key As String, Optional seconds As Double = 60, Optional sliding As Boolean = False, Optional forceReset As Boolean = False) As Boolean Implements ICDPWebSocket.IsExpired
        If String.IsNullOrEmpty(key) Then Return True
        Dim sw As Stopwatch = Nothing
        '检查 key 是否存在，存在则使用现有计时器
        If _expiryTimers.ContainsKey(key) Then
            sw = _expiryTimers(key)
            If forceReset Then
                '如果请求强制重置，允许流程在下方继续执行重启计时器
            Else
                '如果计时器正在运行且未超时，则返回否 (未过期)
                If sw.IsRunning AndAlso sw.Elapsed.TotalSeconds < seconds Then
                    '处理滑动窗口：如果是滑动窗口，则重置计时
                    If sliding AndAlso _expirySliding.ContainsKey(key) AndAlso _expirySliding(key) Then
                        sw.Restart()
                    End If
                    Return False
                End If
            End If
        End If
        '如果 key 不存在
        If sw Is Nothing Then
            sw = New Stopwatch()
            _expiryTimers(key) = sw
        End If
        ' The sliding mode is recorded only on expiry or a forced reset. Changing the argument
        ' between expiries does not alter the stored mode until the next one.
        _expirySliding(key) = sliding
        sw.Restart()
        Return True
    End Function
    ''' <summary>
    ''' Waits up to 60 s while keeping the WinForms message queue serviced. Any longer request is
    ''' silently cut to 60 s.
    ''' </summary>
    Public Sub SleepWithDoEvents(ms As Integer) Implements ICDPWebSocket.SleepWithDoEvents
        If ms <= 0 Then Return
        If ms > 60000 Then ms = 60000
        ' DoEvents can dispatch messages whose handlers call back into this method. A nested call
        ' therefore falls back to a plain Thread.Sleep instead of pumping inside a pump. The
        ' Finally below clears the flag even when the wait throws.
        Dim sleeping As Boolean = _sleeping
        If sleeping Then
            '已在 DoEvents Sleep 中，避免重入直接调用系统 Sleep
            Thread.Sleep(ms)
            Return
        End If
        _sleeping = True
        Try
            Dim sw As New Stopwatch()
            sw.Start()
            ' The first pump happens at 100 ms rather than at 0, so waits shorter than 100 ms
            ' never call DoEvents. Example: ms=250 pumps at about 100 ms and about 200 ms.
            Dim lastPumpAt As Long = 100L '首轮 DoEvents 至少在 100ms 时
            '分段 Sleep + 节流 DoEvents：每 100ms 抽泵一次消息
            Do While sw.ElapsedMilliseconds < ms
                Dim elapsed As Long = sw.ElapsedMilliseconds
                If elapsed >= lastPumpAt Then
                    '抽泵一次消息循环
                    Try
                        Application.DoEvents()
                    Catch ex As Exception
                        ' DoEvents 只处理消息泵，catch 只是防御性保护（FC-304，保留）
                        DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                    End Try
                    ' The next pump is scheduled from the actual elapsed time. A slow DoEvents
                    ' call therefore pushes later pumps back instead of causing a burst of
                    ' catch-up pumps.
                    lastPumpAt = elapsed + 100L
                End If
                '排队时间片，避免 busy spin
                Thread.Sleep(10)
            Loop
        Finally
            _sleeping = False
        End Try
    End Sub
    ''' <summary>
    ''' Negative bounds are clamped to 0 and reversed bounds are swapped. maxMs + 1 makes the upper
    ''' bound inclusive, because Random.Next excludes its upper argument. Example: (800, 200)
    ''' becomes a random wait of 200 to 800 ms.
    ''' </summary>
    Public Sub SleepRandomWithDoEvents(minMs As Integer, maxMs As Integer) Implements ICDPWebSocket.SleepRandomWithDoEvents
        If minMs < 0 Then minMs = 0
        If maxMs < 0 Then maxMs = 0
        If minMs > maxMs Then
            Dim tmp = minMs
            minMs = maxMs
            maxMs = tmp
        End If
        Dim ms As Integer = _rnd.Next(minMs, maxMs + 1)
        If ms > 60000 Then ms = 60000
        SleepWithDoEvents(ms)
    End Sub


    ''' <summary>
    ''' Locking on the type object serializes calls across all instances, so only one UI thread is
    ''' started at a time. An existing form is shown and activated on its own thread through Invoke.
    ''' Otherwise a new UI thread is started and this call waits up to 10 s. A timeout returns False
    ''' even though that thread may keep running.
    ''' </summary>
    Public Function wv2Show(Optional url As String = "https://swapp.singlewindow.cn/") As Boolean Implements ICDPWebSocket.wv2Show
        SyncLock GetType(CDPWebSocket)
            '如果窗体已存在且未关闭，则显示并激活
            If _uiForm IsNot Nothing AndAlso Not _uiForm.IsDisposed Then
                _uiForm.Invoke(New Action(Sub()
                                              _uiForm.Show()
                                              _uiForm.Activate()
                                          End Sub))
                Return True
            End If
            '首次调用，创建并显示窗体
            _uiInitEvent.Reset()
            _uiThread = New Thread(New ThreadStart(Sub() UIThreadProc(url)))
            ' WinForms and WebView2 need a single-threaded apartment. Making the thread a
            ' background thread means it does not keep the process alive on exit.
            _uiThread.SetApartmentState(ApartmentState.STA)
            _uiThread.IsBackground = True
            _uiThread.Start()
            '等待UI线程初始化完成（最多10秒）
            If _uiInitEvent.WaitOne(10000) Then
                Return (_uiForm IsNot Nothing AndAlso Not _uiForm.IsDisposed)
            Else
                Return False
            End If
        End SyncLock
    End Function
    ''' <summary>
    ''' _uiInitEvent is set on every exit path (failed init, after navigation, or an exception), so
    ''' the waiting wv2Show is always released. When Application.Run returns because the form
    ''' closed, _uiForm is cleared so the next wv2Show builds a fresh thread.
    ''' </summary>
    Private Sub UIThreadProc(url As String)
        Try
            EnsureWebView2LoaderPath()
            _uiForm = New SWWebView2.SWWebView2Form()
            Dim initTask = _uiForm.InitializeAsync()
            '初始化期间抽泵消息，使异步续体可在本线程执行
            Do While Not initTask.IsCompleted
                Application.DoEvents()
                Thread.Sleep(10)
            Loop
            If Not initTask.Result Then
                _uiInitEvent.Set()
                Return
            End If
            '导航到目标URL
            If Not String.IsNullOrEmpty(url) AndAlso _uiForm.wv.CoreWebView2 IsNot Nothing Then
                _uiForm.wv.CoreWebView2.Navigate(url)
            End If
            ' The signal must come before Application.Run, because Run blocks until the form
            ' closes.
            _uiInitEvent.Set()
            '运行消息循环（阻塞，直到窗体关闭）
            Application.Run(_uiForm)
            _uiForm = Nothing
        Catch ex As Exception
            _uiInitEvent.Set()
        End Try
    End Sub
    ''' <summary>
    ''' Makes the native WebView2 loader findable before the form is created. If the loader is
    ''' missing beside this assembly, it is extracted from an embedded resource. The directory is
    ''' then registered with SetDllDirectory and prepended to the process PATH. Extraction errors
    ''' are only logged.
    ''' </summary>
    Private Sub EnsureWebView2LoaderPath()
        Try
            '获取 DLL 自身所在目录（即 plus 目录，WebView2Loader.dll 应在此目录）
            Dim dllPath As String = Me.GetType().Assembly.Location
            Dim dllDir As String = Path.GetDirectoryName(dllPath)
            If Not String.IsNullOrEmpty(dllDir) Then
                '从嵌入资源提取 WebView2Loader.dll 到插件目录（如果不存在）
                Try
                    Dim loaderDest As String = Path.Combine(dllDir, "WebView2Loader.dll")
                    If Not File.Exists(loaderDest) Then
                        Dim stream As Stream = Nothing
                        Dim resNames = Me.GetType().Assembly.GetManifestResourceNames()
                        ' The first manifest resource whose name ends with the loader file name,
                        ' compared case-insensitively, is taken. If none matches, nothing is
                        ' written.
                        Dim targetRes = resNames.FirstOrDefault(Function(n) n.EndsWith(".WebView2Loader.dll", StringComparison.OrdinalIgnoreCase))
                        If targetRes IsNot Nothing Then
                            stream = Me.GetType().Assembly.GetManifestResourceStream(targetRes)
                        End If
                        If stream IsNot Nothing Then
                            Using stream
                                Using fs As New FileStream(loaderDest, FileMode.Create, FileAccess.Write)
                                    stream.CopyTo(fs)
                                End Using
                            End Using
                            DebugLog($"[EnsureWebView2LoaderPath] 嵌入资源提取 WebView2Loader.dll → {loaderDest}")
                        End If
                    End If
                Catch ex As Exception
                    DebugLog($"[EnsureWebView2LoaderPath] loader提取异常: {ex.Message}")
                End Try
                '设置 DLL 搜索目录，使 WebView2Loader.dll 可被找到
                SetDllDirectory(dllDir)
            End If
            '同时添加到 PATH 环境变量
            Dim currentPath As String = Environment.GetEnvironmentVariable("PATH")
            ' The directory is prepended only when PATH does not already contain it as a
            ' substring, so repeated calls do not grow PATH. The change affects this process only.
            If currentPath Is Nothing OrElse Not currentPath.Contains(dllDir) Then
                Environment.SetEnvironmentVariable("PATH", dllDir & ";" & currentPath, EnvironmentVariableTarget.Process)
            End If
        Catch ex As Exception
            DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
        End Try
    End Sub
    ''' <summary>
    ''' wv2Close, wv2ExecuteJS and the wv2Url, wv2Title and wv2IsOpen properties all work through
    ''' the _swForm field. Each treats a missing or disposed form as closed and returns an empty or
    ''' False result, or does nothing.
    ''' </summary>
    Public Sub wv2Close() Implements ICDPWebSocket.wv2Close
        Try
            If _swForm IsNot Nothing AndAlso Not _swForm.IsDisposed Then
                _swForm.CloseForm()
                ' Clearing the field after CloseForm makes later calls treat the window as closed.
                _swForm = Nothing
            End If
        Catch ex As Exception
            DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
        End Try
    End Sub
    ''' <summary>
    ''' A script error returns an empty string, the same as having no form, so callers cannot tell
    ''' an empty result from a failure.
    ''' </summary>
    Public Function wv2ExecuteJS(script As String) As String Implements ICDPWebSocket.wv2ExecuteJS
        Try
            If _swForm Is Nothing OrElse _swForm.IsDisposed Then Return ""
            Return _swForm.ExecuteJS(script)
        Catch ex As Exception
            DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' If no form is open, it calls wv2Show first and then delegates the login to the form. Any
    ''' exception turns into False.
    ''' </summary>
    Public Function wv2AutoLogin(url As String, Optional cardPwd As String = "88888888", Optional timeoutSec As Integer = 60) As Boolean Implements ICDPWebSocket.wv2AutoLogin
        Try
            If _swForm Is Nothing OrElse _swForm.IsDisposed Then wv2Show(url)
            Return _swForm.AutoLogin(url, cardPwd, timeoutSec)
        Catch ex As Exception
            DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
            Return False
        End Try
    End Function
    Public ReadOnly Property wv2Url As String Implements ICDPWebSocket.wv2Url
        Get
            Try
                If _swForm Is Nothing OrElse _swForm.IsDisposed Then Return ""
                Return _swForm.CurrentUrl
            Catch ex As Exception
                DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property wv2Title As String Implements ICDPWebSocket.wv2Title
        Get
            Try
                If _swForm Is Nothing OrElse _swForm.IsDisposed Then Return ""
                Return _swForm.PageTitle
            Catch ex As Exception
                DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                Return ""
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Also requires the form to be Visible, so a hidden but live form reports False here while
    ''' wv2Url still returns its address.
    ''' </summary>
    Public ReadOnly Property wv2IsOpen As Boolean Implements ICDPWebSocket.wv2IsOpen
        Get
            Return _swForm IsNot Nothing AndAlso Not _swForm.IsDisposed AndAlso _swForm.Visible
        End Get
    End Property

    '报关收发货人公司[限]方法-------------------------
    Public Function swExportSingleDeclaration(Optional appName As String = "", Optional ie As Integer = 0, Optional TransIE As Boolean = False) As DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.swExportSingleDeclaration
        ' swExportSingleDeclaration 合并了 swExportJsonValue(表头合集)+swExportList(表体0,1)
        Dim ds As New DictionaryCOM.DictionaryCOM
        ' Switches to the visible iframe and reads the customs number to pick the direction. It
        ' then fetches header and body field definitions, extracts both parts once and assembles
        ' the result. Every failure returns a dictionary holding only an error-prefixed "status"
        ' entry.
        Try
            '切换到可见iframe（对标 swExportDeclarationSingleCtrl）
            Me.SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
            ' 从表头读取海关编号（含前缀）
            Dim cusCiq As String = ""
            Try
                ' The element's value is read through its default member first, falling back to
                ' the value attribute. Any failure leaves cusCiq empty, which later defaults ie to
                ' 1.
                Dim hdrEle = Me.FE("#cusCiqNo", "", 0, 1, 2, "", 0, 0, "and或or", "", "")
                If hdrEle IsNot Nothing Then
                    cusCiq = Convert.ToString(hdrEle(False))
                    If String.IsNullOrEmpty(cusCiq) Then cusCiq = Convert.ToString(hdrEle.GetAttribute("value"))
                End If
            Catch
            End Try
            ' 推导 ie：前缀为 I 时 ie=1，为 E 时 ie=2，否则为 1
            If ie = 0 Then
                ' Example: "I…" gives ie=1, "E…" gives ie=2, and an empty or other prefix gives 1.
                ' A nonzero ie passed by the caller is kept as is.
                If Left(cusCiq, 1) = "I" Then ie = 1 Else If Left(cusCiq, 1) = "E" Then ie = 2 Else ie = 1
            End If
            '获取字段定义
            Dim hdrFields = Me.mApi.GetSwFields(10, ie, False, appName) '表头
            ' Header definitions depend on ie, but body definitions are always requested with the
            ' same fixed arguments regardless of direction.
            Dim detailFields = Me.mApi.GetSwFields(1, 1, False, appName) '表体
            ' 提取字段列表、列索引、合并列索引
            Dim hFields As ListCOM.ListCOM = Nothing, bFields As ListCOM.ListCOM = Nothing
            Dim hColIndices As ListCOM.ListCOM = Nothing, bColIndices As ListCOM.ListCOM = Nothing
            Dim hMergeColIndices As ListCOM.ListCOM = Nothing, bMergeColIndices As ListCOM.ListCOM = Nothing
            Dim mergeTotalCols As Integer = 0
            ' TryCast leaves a list as Nothing when its key holds a value of another type, so a
            ' malformed definition does not throw here.
            If hdrFields IsNot Nothing AndAlso hdrFields.ContainsKey("fields") Then
                hFields = TryCast(hdrFields("fields"), ListCOM.ListCOM)
                If hdrFields.ContainsKey("col_indices") Then hColIndices = TryCast(hdrFields("col_indices"), ListCOM.ListCOM)
                If hdrFields.ContainsKey("merge_col_indices") Then hMergeColIndices = TryCast(hdrFields("merge_col_indices"), ListCOM.ListCOM)
            End If
            If detailFields IsNot Nothing AndAlso detailFields.ContainsKey("fields") Then
                bFields = TryCast(detailFields("fields"), ListCOM.ListCOM)
                If detailFields.ContainsKey("col_indices") Then bColIndices = TryCast(detailFields("col_indices"), ListCOM.ListCOM)
                If detailFields.ContainsKey("merge_col_indices") Then bMergeColIndices = TryCast(detailFields("merge_col_indices"), ListCOM.ListCOM)
            End If
            ' mergeTotalCols comes from the header definition. The body definition is used only
            ' when the header lacks the key or gives 0. A non-numeric value makes CInt throw,
            ' which the outer Catch turns into an error status.
            If hdrFields IsNot Nothing AndAlso hdrFields.ContainsKey("merge_total_cols") Then
                mergeTotalCols = CInt(hdrFields("merge_total_cols"))
            End If
            If mergeTotalCols = 0 AndAlso detailFields IsNot Nothing AndAlso detailFields.ContainsKey("merge_total_cols") Then
                mergeTotalCols = CInt(detailFields("merge_total_cols"))
            End If
            '源头契约防线：字段定义空时立即返回error，把问题暴露在源头（定位到 GetSwFields/服务器网络），不让流程漂流到后续调用并发散报错
            If hFields Is Nothing OrElse hFields.Count = 0 Then
                ' Only an empty header definition stops the export. Empty body definitions
                ' continue with an empty body field list.
                DebugLog("[WARN:swExportSingleDeclaration] 表头字段定义为空，ie=" & ie.ToString & ", appName=" & appName & "（真因见 [WARN:GetSwFields] 验证屏障拒绝行：使用帐户未通过服务器验证）")
                ds.Add("status", "error: 表头字段定义为空——字段拉取的服务器验证未通过：请退出并重新登录单一窗口后重试（登录会话半失效时业务页正常但用户信息取不到）；仍失败请联系软件提供方核对帐号备案(ie=" & ie.ToString & ")", False)
                Return ds
            End If
            Dim hFieldNames As String = ""
            Dim bFieldNames As String = ""
            If hFields IsNot Nothing Then
                ' Field names are joined into one comma-separated string, which is the form the
                ' header and body extractors take.
                hFieldNames = String.Join(",", ConvertToStringList(hFields))
            End If
            If bFields IsNot Nothing Then
                bFieldNames = String.Join(",", ConvertToStringList(bFields))
            End If
            ' 单次提取表头与表体（对标 swGetDeclarationSingleJson）
            Dim dec_header_json As String = swGetHeaderJson(appName, hFieldNames, TransIE, "")
            ' The raw header and body JSON are handed to SwAssembleDecFromRaw together with the
            ' customs number and the derived ie.
            Dim dec_detail_json As String = swGetBodyJson(appName, bFieldNames, TransIE, 1, "", "")
            ' 组装最终dec（对标 swAnalysisDeclarationSingleJson 的组装层）
            Return SwAssembleDecFromRaw(dec_header_json, dec_detail_json, cusCiq, ie, appName)
        Catch ex As Exception
            DebugLog($"[WARN:swExportSingleDeclaration] 异常: {ex.Message}")
            ds.Add("status", $"error: {ex.Message}", False)
        End Try
        ' This line is reached only after the catch, so the dictionary returned here holds just
        ' the error status.
        Return ds
    End Function
    ' —— 限收发货人验证门：开关=mac表备注字段含关键字「限报关收发货人」（一次查、5分钟内存TTL、重启必重查；无备注不生效）；票面名称与登录账户仅名称比对一致即放行；fail 仅禁导出不崩屏
    Private Function SwConsigneeGateEnabled() As Boolean
        ' The result is cached for 5 minutes. Example: after a lookup at minute 0, calls up to
        ' minute 4.9 reuse it and a call at minute 5 queries again. A successful lookup and an
        ' exception are both cached. A non-row result returns False without caching, so the next
        ' call retries.
        If _consigneeNoteChecked AndAlso (Date.Now - _consigneeNoteTime).TotalMinutes < 5 Then Return _consigneeNoteHit
        Try
            Dim gRow = Me.mApi.DbOp("mac", "查", Nothing, "网卡地址=" & Me.mApi.GetMacAddress(), "备注", "", 1, 1, "")
            If TypeOf gRow IsNot DictionaryCOM.DictionaryCOM Then
                DebugLog("[限收发货人] mac表查询未返回行（授权屏障或网络异常），本次放行不缓存，下次重查")
                Return False
            End If
            Dim gNote As String = Convert.ToString(gRow("备注"))
            ' The gate is on only when the note is non-empty and contains the key phrase, compared
            ' case-insensitively.
            _consigneeNoteHit = (gNote <> "" AndAlso gNote.IndexOf(SW_CONSIGNEE_NOTE_KEY, StringComparison.OrdinalIgnoreCase) >= 0)
            DebugLog("[限收发货人] mac表备注判定(TTL " & 5 & "分钟): hit=" & _consigneeNoteHit.ToString)
        Catch ex As Exception
            ' Unlike the non-row case above, an exception disables the gate and that outcome is
            ' cached for the full 5 minutes.
            _consigneeNoteHit = False
            DebugLog("[限收发货人] mac表备注查询异常放行: " & ex.Message)
        End Try
        _consigneeNoteChecked = True
        _consigneeNoteTime = Date.Now
        Return _consigneeNoteHit
    End Function
    ''' <summary>
    ''' Returns an empty string to allow the export, or an error-prefixed message to block it. Every
    ''' case where something cannot be determined allows: gate off, empty or error header, unknown
    ''' login user, parse failure, or no company name. It blocks only when both names are present
    ''' and differ.
    ''' </summary>
    Private Function SwConsigneeVerifyTicket(ByVal headerJson As String, ByVal kind As String) As String
        Try
            If Not SwConsigneeGateEnabled() Then Return ""
            If String.IsNullOrWhiteSpace(headerJson) OrElse headerJson.StartsWith("error") Then Return ""
            ' 登录账户：先取 GetUsername，未取到再取内嵌注入字段
            Dim gLoginUser As String = ""
            Try
                gLoginUser = GetUsername("")
            Catch
            End Try
            ' The placeholder text that GetUsername returns when no account was found is treated
            ' as empty, which triggers the embedded-user fallback.
            If gLoginUser = "" OrElse gLoginUser = "未提取使用帐户" Then
                Try
                    gLoginUser = ApiHelper.ApiHelper.GetEmbedSwUser()
                Catch
                End Try
            End If
            If String.IsNullOrWhiteSpace(gLoginUser) Then
                DebugLog("[限收发货人] 登录账户无法确认，放行（GetUsername 与内嵌注入均空）")
                Return ""
            End If
            Dim gTicket As String = ""
            Try
                ' The header object is looked up under "表头", then "header", and falls back to the
                ' root object, so both wrapped and flat JSON are accepted.
                Dim gH As JObject = JObject.Parse(headerJson)
                Dim gHdr As JObject = TryCast(gH("表头"), JObject)
                If gHdr Is Nothing Then gHdr = TryCast(gH("header"), JObject)
                If gHdr Is Nothing Then gHdr = gH
                ' For kind "dec", the consignee name is used, falling back to the consignor name.
                ' Any other kind reads bizopEtpsNm.
                If kind = "dec" Then
                    gTicket = Convert.ToString(gHdr("consigneeCname"))
                    If String.IsNullOrWhiteSpace(gTicket) Then gTicket = Convert.ToString(gHdr("consignorCname"))
                Else
                    gTicket = Convert.ToString(gHdr("bizopEtpsNm"))
                End If
            Catch ex As Exception
                DebugLog("[限收发货人] 票面名称解析失败放行: " & ex.Message)
                Return ""
            End Try
            If String.IsNullOrWhiteSpace(gTicket) Then
                DebugLog("[限收发货人] 票面无公司名称键，放行（kind=" & kind & "）")
                Return ""
            End If
            ' 仅名称比对（去首尾空白后严格相等）一致即放行
            If gLoginUser.Trim() = gTicket.Trim() Then Return ""
            ' The message carries the same "error" prefix that swExportSingleDeclaration uses for
            ' failed status values.
            Dim gMsg As String = "error:限报关收发货人验证未通过——请使用 报关收发货人 账户获取单一窗口数据！（登录账户【" & gLoginUser & "】与票面【" & gTicket & "】不一致）" & vbCrLf & "管理员处理后【重启小助理】立即生效；不重启最长 5 分钟自动生效。"
            DebugLog("[限收发货人] 验证拦截: " & gMsg)
            Return gMsg
        Catch ex As Exception
            DebugLog("[限收发货人] 验证异常放行: " & ex.Message)
            Return ""
        End Try
    End Function

End Class
End Namespace
