' Exposes a COM-visible controller that drives one embedded WebView2 browser window shared by
' every controller instance in the process. Initialize builds that shared form either on a
' dedicated background STA thread or, under Mono, on the first open form's UI thread, and records
' it in the Shared fields under _defaultLock. OnFormWebView2Ready and OnFormWebView2InitFailed set
' the shared ManualResetEventSlim and the calling instance's status. Later callers reuse the form
' after waiting on that event, and Dispose tears it down for all of them. Page, frame and element
' methods pass lambdas over SWWebView2Core to SafeInvoke, and window methods pass lambdas over the
' form to SafeInvokeOnForm, while status and error text stay per instance.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports VelreDex.ListCOM
Imports Newtonsoft.Json

Namespace SWWebView2
   ''' <summary>
   ''' WebView2 控制器 COM 组件 (重构版)
   ''' 采用 UI线程强制分配 + STA线程包装器 的现代架构
   ''' 提供灵活的初始化选项（立即返回/等待初始化完成）、查询状态和超时支持
   ''' 职责分层：控制器层（编排）→ 核心层（工作线程）→ 窗体层（UI线程）
   ''' </summary>
   <ComVisible(True)>
   <Guid("5268F6A6-7671-4EB9-B4B5-2A54CB5C43C8")>
   <ClassInterface(ClassInterfaceType.None)>
   <ProgId("VelreDex.SWWebView2Controller")>
   <ComSourceInterfaces(GetType(RegexCOM.IRegexEvents))>
   Partial Public Class SWWebView2Controller
      Implements ISWWebView2Controller

      Private _form As SWWebView2Form = Nothing        ' 单实例模式下的窗体自存引用（登出重登时优先使用）
      ''' <summary>
      ''' Points at the shared _defaultInitCompleted event once this instance has started or joined
      ''' the shared form; it is Nothing before Initialize and after a reset or Dispose.
      ''' </summary>
      Private _initCompleted As Threading.ManualResetEventSlim = Nothing
      ''' <summary>
      ''' Set True by OnFormWebView2Ready when the browser is ready, or by the reuse path of
      ''' Initialize; IsReady returns it as is, and InitializeAndWait polls it before probing the
      ''' page.
      ''' </summary>
      Private _isReady As Boolean = False
      ''' <summary>
      ''' Exposes _statusValue as text, read and written with Interlocked so the STA thread's event
      ''' handlers and COM callers see a whole value. The write names differ from the read names:
      ''' setting "running" reads back as "busy", "completed" reads back as "idle", and any
      ''' unrecognised string is stored as 0 and reads as "idle".
      ''' </summary>
      Private Property _status() As String
         Get
            ' CompareExchange with the values 0, 0 never changes the field and serves only as an
            ' atomic read.
            Select Case Threading.Interlocked.CompareExchange(_statusValue, 0, 0)
               Case 0 : Return "idle"
               Case 1 : Return "initializing"
               Case 2 : Return "busy"
               Case 3 : Return "error"
               Case 4 : Return "disposed"
               Case Else : Return "unknown"
            End Select
         End Get
         Set(value As String)
            Dim state As Integer
            Select Case value
               Case "idle" : state = 0
               Case "initializing" : state = 1
               Case "running" : state = 2
               Case "completed" : state = 0
               Case "error" : state = 3
               Case "disposed" : state = 4
               Case Else : state = 0
            End Select
            Threading.Interlocked.Exchange(_statusValue, state)
         End Set
      End Property
      ''' <summary>
      ''' Backing integer for _status: 0 idle, 1 initializing, 2 busy, 3 error, 4 disposed. It is
      ''' per instance, so each controller sharing the form keeps its own state.
      ''' </summary>
      Private _statusValue As Integer
      ''' <summary>
      ''' Holds text from the last operation that reports one, such as the JSON from StartGetTable
      ''' or the timing message from InitializeAndWait.
      ''' </summary>
      Private _lastResult As String = ""
      ''' <summary>
      ''' Filled by failure paths here and in the form event handlers; several messages prefix the
      ''' earlier value, so InitializeAndWait chains its own text in front of the text Initialize
      ''' left.
      ''' </summary>
      Private _lastError As String = ""


      Private _uiManager As SWWebView2UIManager
      Private _dialogAction As String = "accept"
      Private _dialogPromptText As String = ""
      Private _autoHandleDialog As Boolean = False
      ''' <summary>
      ''' Title and debug-button choice captured by the creating call and applied later by
      ''' OnFormWebView2Ready once the browser is ready; the title is cleared after it has been
      ''' applied.
      ''' </summary>
      Private _pendingTitle As String = ""
      Private _pendingShowBts As Boolean = False
      ''' <summary>
      ''' Read by StaThreadProc to choose between the hidden path, where the form stays hidden until
      ''' RevealWindow, and the normal Show path.
      ''' </summary>
      Private _showOnInit As Boolean = True

      ' 单窗口模式: 所有实例共享一个 STA 窗体
      Private Shared _defaultForm As SWWebView2Form = Nothing
      ''' <summary>
      ''' Background STA thread that runs the shared form's message loop; it stays Nothing when the
      ''' form lives on a Mono host loop, so teardown then has no thread to join.
      ''' </summary>
      Private Shared _defaultStaThread As Threading.Thread = Nothing
      ''' <summary>
      ''' Signalled when the shared form reports ready or failed, or when StaThreadProc throws;
      ''' every instance that joins the shared form waits on this one event.
      ''' </summary>
      Private Shared _defaultInitCompleted As Threading.ManualResetEventSlim = Nothing
      Private Shared _onHostLoop As Boolean = False   ' Mono: the shared form lives on the host form's UI thread (see Initialize)

      ''' <summary>Mono: whether this thread runs the host form's loop. Mono's Application.MessageLoop turns False on the UI
      ''' thread once a modal dialog has closed, so the UI thread (STA, not pooled, owning the first open form) counts too.</summary>
      Private Shared Function OnLoopThread() As Boolean
         ' Example: after a modal dialog closes under Mono, MessageLoop is False on the UI thread,
         ' but that thread is STA, not pooled, and owns OpenForms(0) without needing Invoke, so
         ' the second test still returns True; a thread-pool worker fails it.
         Dim t = Threading.Thread.CurrentThread
         Return Application.MessageLoop OrElse (t.GetApartmentState() = Threading.ApartmentState.STA AndAlso Not t.IsThreadPoolThread AndAlso
                Application.OpenForms.Count > 0 AndAlso Application.OpenForms(0).IsHandleCreated AndAlso Not Application.OpenForms(0).InvokeRequired)
      End Function
      ''' <summary>
      ''' Guards the Shared fields across instances; Initialize, Dispose and StaThreadProc take it
      ''' before replacing _defaultForm.
      ''' </summary>
      Private Shared ReadOnly _defaultLock As New Object()

      ' ================================================================
      '   初始化
      ' ================================================================
      Public Function Initialize(Optional url As String = "https://swapp.singlewindow.cn/deskserver/sw/deskIndex?menu_id=dec001", Optional userDataSuffix As String = "Default", Optional ShowBts As Boolean = True, Optional title As String = "内嵌浏览器（昕熙软件）", Optional showWindow As Boolean = True) As Boolean Implements ISWWebView2Controller.Initialize
         ' The whole create-or-reuse sequence runs under the lock, so two callers cannot both find
         ' no shared form and each start one. A reuse caller also waits inside the lock, so other
         ' callers queue behind it.
         SyncLock _defaultLock
            ' 共享实例处于错误/已释放状态时，先清理再重建
            If _defaultForm IsNot Nothing Then
               ' This instance's own status is read, and a shared form whose start has finished
               ' without a browser counts as an error too, whichever instance started it.
               Select Case If(_defaultInitCompleted IsNot Nothing AndAlso _defaultInitCompleted.IsSet AndAlso Not _defaultForm.IsBrowserReady, "error", _status)
                  ' Teardown closes the old form on its own thread, waits for its STA thread and
                  ' then clears both shared and instance fields, so the code below finds no form
                  ' and builds a new one.
                  Case "error", "disposed"
                     Try
                        Dim oldForm As SWWebView2Form = _defaultForm
                        If oldForm IsNot Nothing AndAlso Not oldForm.IsDisposed Then
                           If oldForm.InvokeRequired Then
                              ' Invoke is synchronous here, so CloseForm has finished before the
                              ' thread join below starts.
                              oldForm.Invoke(New Action(Sub() oldForm.CloseForm()))
                           Else
                              Try
                                 oldForm.CloseForm()
                              Catch ex As Exception
                              End Try
                           End If
                        End If
                        Dim oldThread As Threading.Thread = _defaultStaThread
                        ' Joining the current thread would never return, hence the identity check;
                        ' the 3000 ms cap keeps a hung loop from blocking Initialize longer than
                        ' that.
                        If oldThread IsNot Nothing AndAlso oldThread IsNot Threading.Thread.CurrentThread Then
                           Try
                              oldThread.Join(3000)
                           Catch ex As Exception
                           End Try
                        End If
                     Catch ex As Exception
                     End Try
                     ' These resets run even if closing or joining threw, because both steps sit
                     ' in Try blocks that swallow errors.
                     _defaultForm = Nothing
                     _defaultStaThread = Nothing
                     _defaultInitCompleted = Nothing
                     _form = Nothing
                     _initCompleted = Nothing
                     _isReady = False
                     _status = "idle"
               End Select
            End If

            ' 已存在共享实例：直接复用
            If _defaultForm IsNot Nothing AndAlso Not _defaultForm.IsDisposed Then
               ' Reuse path: this instance adopts the shared form and event, then blocks until the
               ' first caller's startup has signalled.
               _form = _defaultForm
               _initCompleted = _defaultInitCompleted
               If _initCompleted IsNot Nothing Then
                  ' A second caller waits at most 5 s for the first caller's WebView2 startup. On
                  ' timeout it fails without touching the shared instance.
                  ' Mono: on the UI thread the wait pumps, so the first caller's startup (posted to this loop, or
                  ' sharing its display connection) can finish.
                  Dim pumpSw As Stopwatch = Stopwatch.StartNew()
                  ' Runs only under Mono and only on a thread that runs the host loop; elsewhere
                  ' the plain Wait below blocks without pumping. The loop exits once the event is
                  ' set or after 5000 ms, so on this thread the total wait can reach about 10 s
                  ' together with the Wait that follows.
                  Do While Type.GetType("Mono.Runtime") IsNot Nothing AndAlso OnLoopThread() AndAlso Not _initCompleted.IsSet AndAlso pumpSw.ElapsedMilliseconds < 5000
                     Application.DoEvents() : Threading.Thread.Sleep(10)
                  Loop
                  If _initCompleted.Wait(5000) Then
                     ' Even with the event set, the first startup may have failed; this instance's
                     ' status or the form's IsBrowserReady flag decides, and the failed form is
                     ' left for the error branch above to rebuild on the next call.
                     If _status = "error" OrElse _status = "disposed" OrElse Not _form.IsBrowserReady Then
                        _lastError = "共享实例初始化失败: " & _lastError
                        Return False
                     End If
                     _isReady = True
                     _status = "idle"
                  Else
                     _lastError = "共享实例未就绪"
                     Return False
                  End If
               Else
                  ' With no event to wait on, the existing form is taken as ready at once.
                  _isReady = True
                  _status = "idle"
               End If
               ' The shared form is handed this controller's UI, replacing the previous caller's;
               ' title and debug buttons are applied directly because the browser is already up.
               _form.UIManager = UI
               UI.SetFormTitle(title)
               If ShowBts Then UI.ShowDebugButtons()
               Return True
            End If

            ' 创建新的共享实例（STA 线程）
            _defaultInitCompleted = New Threading.ManualResetEventSlim(False)
            _initCompleted = _defaultInitCompleted
            _isReady = False
            _pendingTitle = title
            _pendingShowBts = ShowBts
            _showOnInit = showWindow
            ' Initialize returns True below as soon as the form's start has been scheduled;
            ' readiness arrives later through OnFormWebView2Ready or OnFormWebView2InitFailed,
            ' which is what InitializeAndWait polls for.
            _status = "initializing"
            ' Mono: its X11 driver serves every thread from one display connection, and a second message loop takes
            ' X events that the first loop waits for (the program's main window froze). Under Mono the form is
            ' therefore built on the UI thread of the first open form, whose loop then serves it too (from another
            ' thread once that form's handle is bound to its thread, under Mono only after its Load has run, and
            ' only when that thread does run a loop).
            Dim host As Form = If(Type.GetType("Mono.Runtime") IsNot Nothing AndAlso Application.OpenForms.Count > 0, Application.OpenForms(0), Nothing)
            ' From another thread, first wait up to 30 s for the host form's handle to belong to
            ' its thread, then post an empty action and wait up to 5 s for it to run; if that
            ' fails or throws, the host loop is judged unusable and a dedicated STA thread is used
            ' instead.
            If host IsNot Nothing AndAlso Not OnLoopThread() Then
               Try
                  Threading.SpinWait.SpinUntil(Function() host.InvokeRequired, 30000)
                  If Not host.BeginInvoke(New Action(Sub() Exit Sub)).AsyncWaitHandle.WaitOne(5000) Then host = Nothing
               Catch ex As Exception
                  host = Nothing
               End Try
            End If
            ' Kept in a Shared field because StaThreadProc and InitializeAndWait both change
            ' behaviour when the form runs on the host loop.
            _onHostLoop = host IsNot Nothing
            If _onHostLoop Then
               ' On the loop thread StaThreadProc runs inline and skips Application.Run, because
               ' the existing loop already serves the form; no STA thread is stored in this case.
               If OnLoopThread() Then StaThreadProc(url, userDataSuffix) Else host.BeginInvoke(New Action(Sub() StaThreadProc(url, userDataSuffix)))
               Return True
            End If
            Dim staThread As New Threading.Thread(Sub() StaThreadProc(url, userDataSuffix))
            staThread.SetApartmentState(Threading.ApartmentState.STA)
            ' A background thread does not keep the process alive after the host exits.
            staThread.IsBackground = True
            staThread.Name = "SWWebView2_STA"
            _defaultStaThread = staThread
            ' _defaultStaThread is assigned before Start so that a later Dispose or rebuild can
            ' join it.
            staThread.Start()
            Return True
         End SyncLock
      End Function

      Public Function InitializeAndWait(Optional url As String = "https://swapp.singlewindow.cn/deskserver/sw/deskIndex?menu_id=dec001", Optional userDataSuffix As String = "Default", Optional contentSelector As String = "body", Optional waitForNetworkIdle As Boolean = True, Optional timeoutMs As Integer = 20000, Optional ShowBts As Boolean = True, Optional title As String = "内嵌浏览器（昕熙软件）", Optional showWindow As Boolean = True) As Boolean Implements ISWWebView2Controller.InitializeAndWait
         ' Only this instance's disposed status blocks here; Initialize itself has no such check.
         If _status = "disposed" Then
            _lastError = "InitializeAndWait: 控制器已释放"
            Return False
         End If

         Dim ok As Boolean = Initialize(url, userDataSuffix, ShowBts, title, showWindow)
         If Not ok Then
            _lastError = "InitializeAndWait: Initialize 失败 — " & _lastError
            Return False
         End If

         ' Polls until timeoutMs: an "error" status ends the wait at once, an unready browser
         ' keeps it waiting, and a ready browser is probed with a script until the selector
         ' matches.
         Dim sw As Stopwatch = Stopwatch.StartNew()
         Do While sw.ElapsedMilliseconds < timeoutMs
            If _status = "error" Then
               _lastError = "InitializeAndWait: WebView2 初始化失败 — " & _lastError
               Return False
            End If
            If Not IsReady() Then
               ' On the form's own thread (Mono host loop) the wait pumps, so the form can come up.
               If _onHostLoop AndAlso OnLoopThread() Then Application.DoEvents()
               ' On a dedicated STA thread the form pumps its own loop, so a plain Sleep is
               ' enough; only on the Mono host loop must this wait pump messages itself.
               Threading.Thread.Sleep(100)
            Else
               ' GetElementJs yields a JavaScript expression for the selector; appending the
               ' ternary turns its truthiness into the literal 'yes' or 'no' that ExecuteJS
               ' returns.
               Dim js As String = GetElementJs(contentSelector) & " ? 'yes' : 'no'"
               Dim res As String = ExecuteJS(js)
               If res = "yes" Then
                  _lastResult = "InitializeAndWait: 元素 '" & contentSelector & "' 已出现 (" & sw.ElapsedMilliseconds & "ms)"
                  If waitForNetworkIdle Then
                     ' Example: timeoutMs 20000 with the element found at 3200 ms leaves 16.8 s,
                     ' which exceeds 0.5 s, so WaitForNetworkIdle gets 16.8 with the arguments 500
                     ' and 200; with 0.5 s or less left the idle wait is skipped.
                     Dim remainingSec As Single = CSng(Math.Max(0.0, (timeoutMs - sw.ElapsedMilliseconds) / 1000.0))
                     If remainingSec > 0.5 Then
                        If Me.WaitForNetworkIdle(remainingSec, 500, 200) Then
                           _lastResult = "InitializeAndWait: 元素就绪且网络空闲 (" & sw.ElapsedMilliseconds & "ms)"
                        Else
                           _lastResult = "InitializeAndWait: 元素就绪但网络未完全空闲 (" & sw.ElapsedMilliseconds & "ms)"
                        End If
                     End If
                  End If
                  ' The element's appearance alone decides success; an idle wait that does not
                  ' finish only changes the _lastResult message.
                  Return True
               End If
               Threading.Thread.Sleep(100)
            End If
         Loop
         _lastError = "InitializeAndWait: 等待元素 '" & contentSelector & "' 超时 (" & sw.ElapsedMilliseconds & "ms)"
         Return False
      End Function

      ' ================================================================
      '   状态查询
      ' ================================================================
      Public Function IsReady() As Boolean Implements ISWWebView2Controller.IsReady
         ' Reflects the last ready or failure event rather than checking the form now.
         Return _isReady
      End Function

      Public Function GetStatus() As String Implements ISWWebView2Controller.GetStatus
         Return _status
      End Function

      Public Function GetLastResult() As String Implements ISWWebView2Controller.GetLastResult
         Return _lastResult
      End Function

      Public Function GetLastError() As String Implements ISWWebView2Controller.GetLastError
         Return _lastError
      End Function

      ' ================================================================
      '   脚本与业务
      ' ================================================================
      Public Function ExecuteJS(script As String) As String Implements ISWWebView2Controller.ExecuteJS
         ' Hands the script to SafeInvoke with "" as the fallback value and 180000 as the last
         ' argument, the same pattern the page methods below follow.
         Return SafeInvoke(Of String)(Function(core As SWWebView2Core) core.ExecuteJS(script), "", 180000)
      End Function

      Public Function AutoLogin(Optional url As String = "", Optional cardPwd As String = "88888888", Optional timeoutSec As Integer = 60) As Boolean Implements ISWWebView2Controller.AutoLogin
         ' Unlike its neighbours, this call leaves SafeInvoke's last argument at its default.
         Return SafeInvoke(Of Boolean)(Function(core As SWWebView2Core) core.AutoLogin(url, cardPwd, timeoutSec), False)
      End Function

      Public Function StartGetTable() As Boolean Implements ISWWebView2Controller.StartGetTable
         ' Setting "running" makes GetStatus report "busy" while the table is fetched.
         _status = "running"
         _lastResult = ""
         ' The selector picks named iframes whose inline style does not contain "display: none".
         Dim json As String = SafeInvoke(Of String)(Function(core As SWWebView2Core) core.GetBootstrapTableJson("iframe[name]:not([style*=""display: none""])"), "", 180000)
         _lastResult = json
         ' The JSON is stored even when the call fails; success is decided only by whether
         ' _lastError is empty afterwards, and the status ends as "completed", read back as
         ' "idle", or as "error".
         If String.IsNullOrEmpty(_lastError) Then
            _status = "completed"
            Return True
         Else
            _status = "error"
            Return False
         End If
      End Function

      ' ================================================================
      '   窗口控制
      ' ================================================================
      Public Sub ShowWindow() Implements ISWWebView2Controller.ShowWindow
         ' Prefers this instance's form and falls back to the shared one, the same lookup
         ' BringToFront and IsWindowVisible use.
         Dim curForm As SWWebView2Form = If(_form, _defaultForm)
         If curForm Is Nothing OrElse curForm.IsDisposed OrElse Not curForm.IsHandleCreated Then
            ' With no usable form, a default Initialize starts one and the loop waits up to 10 s,
            ' checking every 100 ms, for a window handle; after the timeout the reveal is still
            ' attempted.
            Initialize()
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Do While sw.ElapsedMilliseconds < 10000L
               Dim waitForm As SWWebView2Form = If(_form, _defaultForm)
               If waitForm IsNot Nothing AndAlso Not waitForm.IsDisposed AndAlso waitForm.IsHandleCreated Then
                  Exit Do
               End If
               Threading.Thread.Sleep(100)
            Loop
         End If
         ' RevealWindow lifts the hidden-until-reveal state that StaThreadProc sets when
         ' showWindow was False.
         SafeInvokeOnForm(Of Boolean)(Function(frm As SWWebView2Form)
                                         frm.RevealWindow()
                                         Return True
                                      End Function, False)
      End Sub

      Public Sub HideWindow() Implements ISWWebView2Controller.HideWindow
         SafeInvokeOnForm(Of Boolean)(Function(frm As SWWebView2Form)
                                         frm.Hide()
                                         Return True
                                      End Function, False)
      End Sub

      Public Sub BringToFront() Implements ISWWebView2Controller.BringToFront
         Dim curForm As SWWebView2Form = If(_form, _defaultForm)
         If curForm Is Nothing OrElse curForm.IsDisposed OrElse Not curForm.IsHandleCreated Then
            ShowWindow()
         Else
            SafeInvokeOnForm(Of Boolean)(Function(frm As SWWebView2Form)
                                            Dim ok As Boolean
                                            Try
                                               frm.RevealWindow()
                                               ' Switching TopMost on and straight off raises the
                                               ' window above others without leaving it pinned on
                                               ' top.
                                               frm.TopMost = True
                                               frm.Activate()
                                               frm.TopMost = False
                                               ok = True
                                            Catch ex As Exception
                                               ' Exceptions are kept in _lastError and turned into
                                               ' a False result instead of leaving the lambda.
                                               _lastError = "BringToFront 异常: " & ex.Message
                                               ok = False
                                            End Try
                                            Return ok
                                         End Function, False)
         End If
      End Sub

      Public Function IsWindowVisible() As Boolean Implements ISWWebView2Controller.IsWindowVisible
         Dim curForm As SWWebView2Form = If(_form, _defaultForm)
         If curForm Is Nothing OrElse curForm.IsDisposed Then
            Return False
         Else
            ' A minimized window counts as not visible; a missing or disposed form returns False
            ' without calling SafeInvokeOnForm.
            Return SafeInvokeOnForm(Of Boolean)(Function(ff As SWWebView2Form) ff.Visible AndAlso ff.WindowState <> FormWindowState.Minimized, False)
         End If
      End Function

      Public Function ToggleNav() As Boolean Implements ISWWebView2Controller.ToggleNav
         Return SafeInvokeOnForm(Of Boolean)(Function(frm As SWWebView2Form)
                                                frm.ToggleNavBar()
                                                Return True
                                             End Function, False)
      End Function

      Public Sub Dispose() Implements ISWWebView2Controller.Dispose
         ' Dispose acts on the Shared form, so it ends the browser for every controller sharing
         ' it, not only this one.
         SyncLock _defaultLock
            Try
               Try
                  Dim oldForm As SWWebView2Form = _defaultForm
                  If oldForm IsNot Nothing AndAlso Not oldForm.IsDisposed Then
                     If oldForm.InvokeRequired Then
                        ' BeginInvoke only posts the close, so the 3000 ms join below gives the
                        ' STA loop time to run it and exit.
                        oldForm.BeginInvoke(New Action(Sub() oldForm.CloseForm()))
                     Else
                        Try
                           oldForm.CloseForm()
                        Catch ex As Exception
                        End Try
                     End If
                  End If
                  Dim oldThread As Threading.Thread = _defaultStaThread
                  If oldThread IsNot Nothing Then oldThread.Join(3000)
               Catch ex As Exception
               End Try
            Finally
               ' The Finally resets every field even if closing or joining threw; the "disposed"
               ' status then makes InitializeAndWait refuse, while a later Initialize finds no
               ' shared form and builds a new one.
               _defaultForm = Nothing
               _defaultStaThread = Nothing
               _defaultInitCompleted = Nothing
               _form = Nothing
               _initCompleted = Nothing
               _isReady = False
               _status = "disposed"
            End Try
         End SyncLock
      End Sub

      ' ================================================================
      '   导航与页面
      ' ================================================================
      Public Function Navigate(url As String, Optional timeoutSeconds As Single = 30.0F, Optional No As Integer = 1, Optional No仅完整网址_当前页面1新开页面2 As String = "") As Boolean Implements ISWWebView2Controller.Navigate
         Return SafeInvoke(Of Boolean)(Function(core As SWWebView2Core) core.Navigate(url, timeoutSeconds, No), False, 180000)
      End Function

      Public Function Url() As String Implements ISWWebView2Controller.Url
         Return SafeInvoke(Of String)(Function(core As SWWebView2Core) core.Url(), "", 180000)
      End Function

      Public Function Urls() As ListCOM.ListCOM Implements ISWWebView2Controller.Urls
         Dim result As New ListCOM.ListCOM()
         Try
            ' The core result is added to a new ListCOM; a Nothing result or any exception leaves
            ' the list empty rather than failing the COM call.
            Dim obj As Object = SafeInvoke(Of Object)(Function(core As SWWebView2Core) core.Urls(), Nothing, 180000)
            If obj IsNot Nothing Then result.AddRange(obj, False, False, False, 0, "")
         Catch ex As Exception
         End Try
         Return result
      End Function

      Public Function Title() As String Implements ISWWebView2Controller.Title
         Return SafeInvoke(Of String)(Function(core As SWWebView2Core) core.Title(), "", 180000)
      End Function

      Public Function Titles() As ListCOM.ListCOM Implements ISWWebView2Controller.Titles
         Dim result As New ListCOM.ListCOM()
         Try
            Dim obj As Object = SafeInvoke(Of Object)(Function(core As SWWebView2Core) core.Titles(), Nothing, 180000)
            If obj IsNot Nothing Then result.AddRange(obj, False, False, False, 0, "")
         Catch ex As Exception
         End Try
         Return result
      End Function

      Public Function Reload(Optional ignoreCache As Boolean = False) As Boolean Implements ISWWebView2Controller.Reload
         Return SafeInvoke(Of Boolean)(Function(core As SWWebView2Core) core.Reload(ignoreCache), False, 180000)
      End Function

      Public Function GetHtml() As String Implements ISWWebView2Controller.GetHtml
         Return SafeInvoke(Of String)(Function(core As SWWebView2Core) core.GetHtml(), "", 180000)
      End Function

      Public Function GetOuterHtml() As String Implements ISWWebView2Controller.GetOuterHtml
         Return SafeInvoke(Of String)(Function(core As SWWebView2Core) core.GetOuterHtml(), "", 180000)
      End Function

      Public Function DetectPageStatus() As String Implements ISWWebView2Controller.DetectPageStatus
         Return SafeInvoke(Of String)(Function(core As SWWebView2Core) core.DetectPageStatus(), "unknown", 180000)
      End Function

      Public Function IsPageLoading() As Boolean Implements ISWWebView2Controller.IsPageLoading
         ' True is passed as SafeInvoke's fallback value, so when the core call cannot run the
         ' page is treated as still loading and WaitForReadyState keeps polling until its timeout.
         Return SafeInvoke(Of Boolean)(Function(core As SWWebView2Core)
                                          ' Only the exact text "true" from ExecuteJS counts as
                                          ' loading.
                                          Dim state As String = core.ExecuteJS("(function(){ return document.readyState !== 'complete'; })()")
                                          Return state = "true"
                                       End Function, True, 180000)
      End Function

      Public Function WaitForReadyState(Optional timeoutSeconds As Single = 30.0F) As Boolean Implements ISWWebView2Controller.WaitForReadyState
         Dim sw As Stopwatch = Stopwatch.StartNew()
         ' Example: the default 30 s becomes a 30000 ms limit, checked every 200 ms, so at most
         ' about 150 probes are made.
         Do While sw.ElapsedMilliseconds < timeoutSeconds * 1000.0F
            If Not IsPageLoading() Then Return True
            Threading.Thread.Sleep(200)
         Loop
         Return False
      End Function

      Public Function WaitForUrlChange(Optional timeoutSeconds As Single = 10.0F) As Boolean Implements ISWWebView2Controller.WaitForUrlChange
         ' The baseline URL is read once before polling; any later URL that differs and is not
         ' empty counts as a change, so an empty read during navigation is ignored.
         Dim oldUrl As String = Url()
         Dim sw As Stopwatch = Stopwatch.StartNew()
         Do While sw.ElapsedMilliseconds < timeoutSeconds * 1000.0F
            Dim curUrl As String = Url()
            If curUrl <> oldUrl AndAlso Not String.IsNullOrEmpty(curUrl) Then Return True
            Threading.Thread.Sleep(200)
         Loop
         Return False
      End Function

      Public Function DownloadCurrentPage(Optional savePath As String = "", Optional format As String = "html") As String Implements ISWWebView2Controller.DownloadCurrentPage
         Return SafeInvoke(Of String)(Function(core As SWWebView2Core) core.DownloadCurrentPage(savePath, format), "", 180000)
      End Function

      ' ================================================================
      '   框架与窗口切换
      ' ================================================================
      Public Function SwitchToFrame(Optional forceReconnect As Boolean = False, Optional frameSelector As String = "iframe[name]:not([style*=""display: none""])", Optional name As String = Nothing) As Boolean Implements ISWWebView2Controller.SwitchToFrame
         ' The default selector matches named iframes without an inline "display: none";
         ' forceReconnect and name pass through unchanged.
         Return SafeInvoke(Of Boolean)(Function(core As SWWebView2Core) core.SwitchToFrame(forceReconnect, frameSelector, name), False, 180000)
      End Function

      Public Function SwitchToDocument() As Boolean Implements ISWWebView2Controller.SwitchToDocument
         Return SafeInvoke(Of Boolean)(Function(core As SWWebView2Core) core.SwitchToDocument(), False, 180000)
      End Function

      Public Function IsInFrame() As Boolean Implements ISWWebView2Controller.IsInFrame
         Return SafeInvoke(Of Boolean)(Function(core As SWWebView2Core) core.IsInFrameMode, False, 180000)
      End Function

      Public Function SwitchToWindow(url As String, Optional timeoutSeconds As Single = 30.0F, Optional No As Integer = 1, Optional No若完整网址_当前页面1新开页面2 As String = "", Optional 可匹配url或title切换_支持星号通配符 As String = "") As Boolean Implements ISWWebView2Controller.SwitchToWindow
         Return SafeInvoke(Of Boolean)(Function(core As SWWebView2Core) core.SwitchToWindow(url, timeoutSeconds, No, No若完整网址_当前页面1新开页面2, 可匹配url或title切换_支持星号通配符), False, 180000)
      End Function

      Public Function GetFrameTree() As String Implements ISWWebView2Controller.GetFrameTree
         Return SafeInvoke(Of String)(Function(core As SWWebView2Core) core.GetFrameTree(), "", 180000)
      End Function

      Public Function GetFirstLevelFrames() As String Implements ISWWebView2Controller.GetFirstLevelFrames
         Return SafeInvoke(Of String)(Function(core As SWWebView2Core) core.GetFirstLevelFrames(), "", 180000)
      End Function

      Public Function ProbeFrames() As String Implements ISWWebView2Controller.ProbeFrames
         Return SafeInvoke(Of String)(Function(core As SWWebView2Core) core.ProbeFrames(), "", 180000)
      End Function

      ' ================================================================
      '   元素查找
      ' ================================================================
      Public Function FE(Optional baseSelector As String = "11", Optional searchText As String = "", Optional index As Integer = 0, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional waitS As Single = 0.0F, Optional mode As Integer = 0, Optional multi As String = "and或or", Optional mode_当前列表1基础table10指定行列11指定行名称列110指定行列链接12列表抬头名称13报关查询列表14报关单表体列表15当前列表整表16税费单列表17_当前表单2基础form20文本input21报关查询表单元素24税费表单元素25报关详情表头文本框27商品信息文本框28_侧边栏31顶标签栏32顶标签栏关闭33当前顶标签34侧边栏主模块名35当前顶标签关闭36_layer41layer抬头42内容43按钮44_统一编号51海关编号52提运单号53商品名称54商品编码55规格型号56_公司名称61介质有效期62当前框架63 As String = "") As IJSWebElement Implements ISWWebView2Controller.FE
         ' Forwards the first nine arguments to FindElementByCss with an empty string as its last
         ' argument.
         Return FindElementByCss(baseSelector, searchText, index, R, C, base2, waitS, mode, multi, "")
      End Function

   End Class
End Namespace
