' Pumps Windows messages while a calling thread waits for tasks or for time to pass, so a UI
' thread stays responsive during a synchronous wait. PumpWaitAsync and PumpWaitTask hand a task to
' PumpMsgWait, then turn a faulted task into a thrown exception or return its result. The rest of
' the file drains captured console output and serializes captured network requests under their
' locks. It also forwards embedded page queries and scripts a card-based login flow in which every
' step is a script run through ExecuteJSAsync.
Imports System.Runtime.InteropServices
Imports System.Runtime.ExceptionServices
Imports System.Threading
Imports System.Windows.Forms

Namespace SWWebView2
Partial Public Class SWWebView2Core

    Private Const QS_ALLINPUT_MASK As UInteger = 1279UI

#Region "Helper"

    ''' <summary>
    ''' 安全转换对象为 Dictionary(Of String, Object)。
    ''' 支持 Dictionary(Of String, Object) 及 IDictionary 接口，无法转换时返回 Nothing。
    ''' </summary>
    Private Function ComObjectToDictionary(obj As Object) As Dictionary(Of String, Object)
        ' Returns the same instance for a typed dictionary, and copies any other IDictionary into
        ' a new one. For example, an input of {1:"a"} becomes {"1":"a"}.
        Try
            If TypeOf obj Is Dictionary(Of String, Object) Then
                Return DirectCast(obj, Dictionary(Of String, Object))
            End If

            If TypeOf obj Is System.Collections.IDictionary Then
                Dim d = New Dictionary(Of String, Object)()
                Dim idc = DirectCast(obj, System.Collections.IDictionary)
                For Each key In idc.Keys
                    ' Keys are stored by ToString, so two keys with the same text collapse into
                    ' one entry and the later value wins.
                    d(key.ToString()) = idc(key)
                Next
                Return d
            End If
        Catch ex As Exception
            Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
        End Try
        ' This is reached for null, for non-dictionary objects, and after any exception, so
        ' callers must check for Nothing.
        Return Nothing
    End Function

#End Region


#Region "消息泵同步 API"

    ''' <summary>
    ''' 消息泵等待 Task 完成。
    ''' 在 STA 线程上循环 MsgWaitForMultipleObjectsEx 等待 Task handle 置位或处理到达的消息。
    ''' </summary>
    Private Sub PumpMsgWait(task As Task, timeoutMs As Integer, tag As String)
        ' One stopwatch bounds the whole wait, and the timeout is checked against it on every loop
        ' pass.
        Dim sw = Stopwatch.StartNew()
        Dim hTaskHandle As IntPtr = IntPtr.Zero
        Try
            ' If the handle cannot be obtained, hTaskHandle stays Zero and the loop below falls
            ' back to DoEvents polling.
            hTaskHandle = DirectCast(task, IAsyncResult).AsyncWaitHandle.SafeWaitHandle.DangerousGetHandle()
        Catch
            ' 若获取 WaitHandle 失败，退化为简单 DoEvents + 轮询
        End Try

        While Not task.IsCompleted
            ' Throwing here leaves the task running; only the caller's wait ends.
            If sw.ElapsedMilliseconds > timeoutMs Then
                Throw New TimeoutException(tag & " 超时: " & timeoutMs & "ms")
            End If

            ' The polling fallback repeats DoEvents every 10 ms until the task completes or the
            ' timeout passes.
            If hTaskHandle = IntPtr.Zero OrElse Environment.OSVersion.Platform = PlatformID.Unix Then
                Application.DoEvents()
                Thread.Sleep(10)
                Continue While
            End If

            ' Each native wait is capped at 250 ms. For example, with a 10000 ms timeout and 9900
            ' ms elapsed, the slice is Math.Min(250, 100) = 100 ms.
            Dim remaining As Long = Math.Min(250L, timeoutMs - sw.ElapsedMilliseconds)
            If remaining <= 0 Then remaining = 1L
            Dim [handles] = New IntPtr() {hTaskHandle}
            Dim rc = MsgWaitForMultipleObjectsEx(1, [handles], CUInt(remaining), QS_ALLINPUT_MASK, 4)

            ' Code 258 only starts another slice, while code 1 runs DoEvents first. Any other code
            ' falls through, and the loop condition re-reads IsCompleted.
            If rc = 258UI Then
                Continue While
            ElseIf rc = 1UI Then
                Application.DoEvents()
            End If
        End While
    End Sub

    ''' <summary>
    ''' 消息泵 Sleep，在等待期间继续处理 Windows 消息。
    ''' 使用 MsgWaitForMultipleObjectsEx(0, ...) 纯粹等待消息到达，最多等待 ms 毫秒。
    ''' </summary>
    Private Sub MsgPumpSleep(ms As Integer)
        ' A zero or negative duration returns at once without pumping.
        If ms <= 0 Then Return
        Dim sw = Stopwatch.StartNew()
        While sw.ElapsedMilliseconds < ms
            ' The wait is split into slices of at most 250 ms. For example, ms = 600 gives slices
            ' of 250, 250 and 100.
            Dim remaining As Integer = CInt(Math.Min(250L, ms - sw.ElapsedMilliseconds))
            If remaining <= 0 Then Exit While
            ' On Unix, the loop runs DoEvents and sleeps at most 10 ms per pass instead of making
            ' the native wait.
            If Environment.OSVersion.Platform = PlatformID.Unix Then Application.DoEvents() : Thread.Sleep(Math.Min(remaining, 10)) : Continue While
            Dim rc = MsgWaitForMultipleObjectsEx(0, Nothing, CUInt(remaining), QS_ALLINPUT_MASK, 4)
            If rc = 258UI Then Continue While ' 本片超时，继续等待
            ' 有消息到达 → 处理后继续泵
            Application.DoEvents()
        End While
    End Sub

    ''' <summary>消息泵等待异步任务完成。 (Func 重载)</summary>
    Private Function PumpWaitAsync(Of T)(asyncFunc As Func(Of Task(Of T)), Optional timeoutMs As Integer = 10000) As T
        Dim task As Task(Of T) = Nothing
        Try
            ' An exception thrown synchronously by asyncFunc is logged and rethrown before any
            ' pumping begins.
            task = asyncFunc.Invoke()
        Catch ex As Exception
            Log("[PumpWaitAsync] 启动异步任务异常: " & ex.Message)
            Throw
        End Try
        PumpMsgWait(task, timeoutMs, "PumpWaitAsync")
        ' A faulted task rethrows its first inner exception with its original stack through
        ' ExceptionDispatchInfo. A cancelled task is not faulted, so it reaches task.Result, which
        ' throws there.
        If task.IsFaulted Then
            If task.Exception IsNot Nothing AndAlso task.Exception.InnerExceptions.Count > 0 Then
                Dim innerEx = task.Exception.InnerExceptions(0)
                ExceptionDispatchInfo.Capture(innerEx).Throw()
            End If
            Throw New Exception("异步任务失败")
        End If
        Return task.Result
    End Function

    ''' <summary>消息泵等待异步任务完成。 (Task 直接传参)</summary>
    Private Function PumpWaitTask(Of T)(task As Task(Of T), Optional timeoutMs As Integer = 10000) As T
        PumpMsgWait(task, timeoutMs, "PumpWaitTask")
        If task.IsFaulted Then
            If task.Exception IsNot Nothing AndAlso task.Exception.InnerExceptions.Count > 0 Then
                ' Here the first inner exception is thrown directly rather than through
                ' ExceptionDispatchInfo as in PumpWaitAsync.
                Throw task.Exception.InnerExceptions(0)
            End If
            Throw New Exception("Task 失败")
        End If
        Return task.Result
    End Function


#End Region


#Region "NetworkRequests"

    ''' <summary>返回已捕获的 console 输出（读取后清空）</summary>
    Public Function GetConsoleLog() As String()
        ' Copying and clearing happen under one lock, so each captured line is returned once. An
        ' empty log gives an empty array, not Nothing.
        SyncLock _consoleLock
            If _consoleLogs.Count = 0 Then Return New String() {}
            Dim arr(_consoleLogs.Count - 1) As String
            _consoleLogs.CopyTo(arr)
            _consoleLogs.Clear()
            Return arr
        End SyncLock
    End Function

    ''' <summary>返回已捕获的网络请求 JSON</summary>
    Public Function GetNetworkRequestsJson() As String
        SyncLock _netLock
            ' The request list is serialized as an array snapshot under its lock and, unlike the
            ' console log, is not cleared.
            Return Newtonsoft.Json.JsonConvert.SerializeObject(_netRequests.ToArray())
        End SyncLock
    End Function


#End Region


#Region "Embedded"

    Private Sub SWWebView2Core_NavigationCompleted(url As String, isSuccess As Boolean)


    End Sub

    Private ReadOnly Property EmbedText(sel As String) As String
        Get
            Return SwEmbedBridgeText(sel)
        End Get
    End Property

    Private ReadOnly Property EmbedValue(id As String) As String
        Get
            Return SwEmbedBridgeValue(id)
        End Get
    End Property

    Private ReadOnly Property EmbedTableData(fl As String) As String
        Get
            ' Passes a fixed set of arguments to SerializeTable, so only the fl value varies
            ' between calls.
            Return SerializeTable("table[id][style]", "", "body", fl, False, "alldata", 1, 0.0F, "", "", "", "")
        End Get
    End Property

    Private ReadOnly Property EmbedCss(sel As String) As String
        Get
            Return SwEmbedBridgeCss(sel)
        End Get
    End Property

#End Region


#Region "AutoLogin"

    ''' <summary>卡介质登录：导航（可选）、识别页面状态、填写口令并触发登录，等待离开登录页。</summary>
    Private Async Function AutoLoginCoreAsync(url As String, Optional cardPwd As String = "88888888", Optional timeoutSec As Integer = 60) As Task(Of Boolean)
        ' A null or empty url skips navigation and works on whatever page is loaded.
        Dim needNavigate As Boolean = Not String.IsNullOrEmpty(url)
        If needNavigate Then
            _core.Navigate(url)
            Log("发起导航: " & url)
        Else
            Log("使用当前页面，不导航")
        End If

        Dim loaded As Boolean = Await WaitForConditionAsync("document.readyState === 'complete'", 30, 500)
        If Not loaded Then
            Log("页面加载超时")
            Return False
        End If

        Await Task.Delay(1500)

        Dim status As String = Await DetectPageStatusAsync()
        Log("页面状态识别: " & status)
        ' Any status other than "login" or "expired" counts as already logged in, and the function
        ' returns True without filling anything.
        If status <> "login" AndAlso status <> "expired" Then
            Return True
        End If

        ' Clicks the card tab by selector if it is not active. Otherwise it clicks the first
        ' link-like element whose text mentions card login or CA.
        Await ExecuteJSAsync("(function(){ var tab=document.querySelector('#loginByCA, .card-tab, [data-type=""card""]'); if(tab&&!tab.classList.contains('active')) tab.click(); else { var all=document.querySelectorAll('a, li, span, label'); for(var i=0;i<all.length;i++){ var t=(all[i].textContent||'').trim(); if(t.indexOf('卡介质')>=0||t.indexOf('卡登录')>=0||t.indexOf('CA')>=0){ all[i].click(); break; } } } })()")

        Await Task.Delay(1000)

        ' The password is escaped with EscapeJsString before it goes into a single-quoted JS
        ' literal, and the braces are doubled for String.Format. Firing input and change events
        ' lets page scripts see the new value.
        Await ExecuteJSAsync(String.Format("(function(){{ var c=document.querySelector('#cardLogin')||document.body; var inputs=c.querySelectorAll('input[type=""password""],#password,#swm2'); for(var i=0;i<inputs.length;i++){{ var ph=inputs[i].placeholder||''; if(inputs[i].type==='password'||ph.indexOf('口令')>=0||ph.indexOf('密码')>=0){{ inputs[i].value='{0}'; inputs[i].dispatchEvent(new Event('input',{{bubbles:true}})); inputs[i].dispatchEvent(new Event('change',{{bubbles:true}})); return 'filled'; }} }} return 'not_found'; }})()", EscapeJsString(cardPwd)))

        Await Task.Delay(200)

        ' Ticks the agreement checkbox only if it is unchecked, since clicking an already checked
        ' box would clear it.
        Await ExecuteJSAsync("(function(){ var cb=document.querySelector('#checkboxIntel, #agree, #cardLogin input[type=""checkbox""]'); if(cb&&!cb.checked){ cb.click(); return 'checked'; } return 'no_checkbox'; })()")

        Log("触发登录...")
        ' Tries three ways to log in, in order: a button in the container whose text contains 登录,
        ' then #loginbutton, then a page-level doCAIdentify function.
        Await ExecuteJSAsync("(function(){ var c=document.querySelector('#cardLogin')||document.body; var btns=c.querySelectorAll('input[type=""button""], button, .loginBtn'); for(var i=0;i<btns.length;i++){ var v=(btns[i].value||btns[i].textContent||'').trim(); if(v.indexOf('登录')>=0){ btns[i].click(); return 'clicked_button'; } } var btn2=document.querySelector('#loginbutton'); if(btn2){ btn2.click(); return 'clicked_id'; } if(typeof doCAIdentify==='function'){ doCAIdentify(); return 'called_doCAIdentify'; } return 'no_button'; })()")

        ' Success at this step only means the URL no longer contains "login" within timeoutSec.
        Dim leftLogin As Boolean = Await WaitForUrlNotContainingAsync("login", timeoutSec)
        If Not leftLogin Then
            Log("超时：仍在登录相关页面")
            Return False
        End If

        Log("已离开登录域，当前: " & _core.Source)
        Await Task.Delay(2000)

        ' Treats the login as complete if the page shows a frame or menu element, or has more than
        ' 300 characters of body text.
        Return Await ExecuteJSBoolAsync("!!(document.querySelector('iframe, .nav-menu, .layui-side, .sidebar, #menu') || document.body.innerText.length>300)")
    End Function

    ''' <summary>列出页面中的 iframe 及其可访问性</summary>
    <ComVisible(False)>
    Public Async Function ProbeFramesAsync() As Task(Of String)
        ' Each frame is probed in its own try, so a cross-origin frame reports its error and the
        ' loop continues. Frame src values are cut to 80 characters.
        Return Await ExecuteJSAsync("(function(){ var fs=document.querySelectorAll('iframe'); if(fs.length===0) return '无 iframe'; var out=[]; for(var i=0;i<fs.length;i++){ var f=fs[i]; var info='['+i+'] id='+(f.id||'')+' name='+(f.name||'')+' src='+(f.src||'').substring(0,80); out.push(info); try{ var d=f.contentWindow.document; out.push(' -> 同域可访问, title='+d.title+' forms='+d.forms.length); }catch(e){ out.push(' -> 跨域/不可访问: '+e.message); } } return out.join('\n'); })()")
    End Function

#End Region
End Class

End Namespace
