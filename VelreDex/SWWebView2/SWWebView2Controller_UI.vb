Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports VelreDex.ListCOM

Namespace SWWebView2
   Partial Public Class SWWebView2Controller
      ' 注意： _form 已移至主文件 SWWebView2Controller.vb 中统一定义

      <DllImport("user32.dll", SetLastError:=True)>
      Private Shared Function MsgWaitForMultipleObjectsEx(ByVal nCount As UInteger, ByVal pHandles As IntPtr(), ByVal dwMilliseconds As UInteger, ByVal dwWakeMask As UInteger, ByVal dwFlags As UInteger) As UInteger
      End Function
      <DllImport("user32.dll")>
      Private Shared Function GetForegroundWindow() As IntPtr
      End Function

      Private Const MWMO_INPUTAVAILABLE_FLAG As UInteger = &H4

      ' ================================================================
      '   UI (COM自动化接口属性)    负责UI管理（受多线程保护）
      ' ================================================================

      ' ================================================================
      '   UI 委托方法
      ' ================================================================

      Private Sub StaThreadProc(startUrl As String, userDataSuffix As String)
         ' Everything below runs on the STA thread. An exception marks the controller as failed
         ' and releases anyone waiting on the init event.
         Try
            Dim form As New SWWebView2Form
            form.StartUrl = startUrl
            form.UserDataSuffix = userDataSuffix
            form.UIManager = Me.UI
            form.ShowInTaskbar = True

            ' 订阅 WebView2 完全初始化完成事件
            AddHandler form.WebView2Ready, AddressOf OnFormWebView2Ready
            ' 订阅 WebView2 初始化失败事件（用于及时响应和恢复）
            AddHandler form.WebView2InitFailed, AddressOf OnFormWebView2InitFailed

            ' 记录为单窗口共享实例（加 _defaultLock 保护）
            SyncLock _defaultLock
               ' The shared form becomes visible to other callers only here, after the thread has
               ' started.
               _defaultForm = form
            End SyncLock

            ' 同步判断 showWindow：默认 true 保持现有行为；false 则窗体一直隐藏到 RevealWindow 被调用
            If Not _showOnInit Then
               ' ○ 隐藏模式："permanently hidden until RevealWindow" 契约
               Dim appCtx As New ApplicationContext()
               ' The flag is set before the handle exists, so the form stays hidden until
               ' RevealWindow is called.
               form.HideOnFirstShow = True   ' 强制隐藏，不接受 AcceptingVisible 解禁
               ' 强制创建窗体句柄（不加载 WebView），确保 Application.Run(appCtx) 处理的是
               ' Form 的消息循环。如被隐藏，窗体一直 hidden 直到 RevealWindow 被调用。
               If Not form.IsHandleCreated Then
                  ' Reading Handle forces the window handle to be created.
                  Dim h As IntPtr = form.Handle
               End If
               ' The flag is set again after handle creation in case that step changed it.
               form.HideOnFirstShow = True   ' 二次强制，覆盖任何中间状态（如 OnHandleCreated）
               ' BeginInvoke queues the Hide, which runs once Application.Run starts pumping
               ' messages.
               form.BeginInvoke(New Action(Sub() form.Hide()))
               ' An ApplicationContext without a main form does not end its loop when the form
               ' closes, so the loop is ended here.
               AddHandler form.FormClosed, Sub(s, e) appCtx.ExitThread()
               If Not _onHostLoop Then Application.Run(appCtx)   ' Mono host loop (see Initialize): that loop serves the form

            Else
               ' ○ 显示模式：先加载WebView 后显示窗体
               ' 确保 HideOnFirstShow 被清除（用户可能之前调用过 BringToFront/RevealWindow）
               ' 确保首次 Show 走正常流程（IsBrowserReady=true 时自动 Accept）
               form.HideOnFirstShow = False
               form.Show()
               ' Application.Run(form) ends the message loop, and with it this thread, when the
               ' form closes.
               If Not _onHostLoop Then Application.Run(form)   ' Mono host loop (see Initialize): that loop serves the form
            End If

         Catch ex As Exception
            _lastError = "STA线程异常: " + ex.Message
            _status = "error"
            If _defaultInitCompleted IsNot Nothing Then _defaultInitCompleted.Set()
         End Try
      End Sub

      Private Sub OnFormWebView2Ready()
         ' 优先读取 _form，未设置时回退到共享实例 _defaultForm
         Dim f = If(Me._form, _defaultForm)
         If f Is Nothing OrElse Not f.IsBrowserReady Then
            _isReady = False
            _status = "error"
            _lastError = "WebView2 核心未就绪（初始化失败或被兜底拦截），详见浏览器窗体日志"
         Else
            _isReady = True
            _status = "idle"
         End If
         ' The event is set before the pending title and buttons are applied, so waiters may
         ' resume before the UI is updated.
         If _defaultInitCompleted IsNot Nothing Then _defaultInitCompleted.Set()

         ' ● 异步链（BeginInvoke）在 IsBrowserReady 前完成，导致 SetFormTitle/ShowDebugButtons
         '   被跳过。在此安全点统一补执行一次，确保标题和调试按钮正确显示。
         If _isReady Then
            Try
               If Not String.IsNullOrEmpty(_pendingTitle) Then UI.SetFormTitle(_pendingTitle)
               If _pendingShowBts Then UI.ShowDebugButtons()
               ' Only the title is cleared. _pendingShowBts keeps its value.
               _pendingTitle = ""
            Catch ex As Exception
               ' UI 后置调用失败不影响主流程
            End Try
         End If

      End Sub

      Private Sub OnFormWebView2InitFailed(reason As String)
         ' WebView2 初始化失败（如 WebView2 运行时缺失、兜底超时拦截等）
         ' 与 OnFormWebView2Ready 形成对称：通过事件总线通知控制器层状态变更
         _isReady = False
         ' Setting the event ends the 5 s wait in Initialize early, and the error status makes the
         ' next Initialize rebuild.
         _status = "error"
         _lastError = "WebView2 初始化失败: " + reason
         If _defaultInitCompleted IsNot Nothing Then _defaultInitCompleted.Set()
      End Sub

   End Class
End Namespace
