' Gives the WebView2 controller its shared helpers and thin public wrappers. SafeInvokeOnForm runs
' a delegate on the thread that owns the browser form and waits up to 180 seconds for the result,
' storing any error in _lastError. Several helpers turn a selector into a JavaScript expression:
' IsJQuerySelector picks between a jQuery lookup and document.querySelector, and EscapeJS makes
' the text fit inside a single-quoted literal. The browser-setting methods forward to SafeInvoke,
' and the tab methods forward to the UI manager, which is created on first use.
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Windows.Forms
Imports SuperSocket.ClientEngine
Imports WebSocket4Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Drawing.Imaging
Imports System.Drawing
Imports System.IO
Imports System.ComponentModel
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json.Linq
Imports System.Text.RegularExpressions
Imports System.Management
Imports System.Runtime.CompilerServices


Namespace SWWebView2

Partial Public Class SWWebView2Controller
    Implements ISWWebView2Controller

#Region "SafeInvokeOnForm - 统一线程安全辅助方法"

    ''' <summary>
    ''' Uses _form if set, otherwise _defaultForm. On any failure it returns defaultValue, or
    ''' whatever result holds at that point, and records the reason in _lastError; it never clears
    ''' _lastError when a call succeeds.
    ''' </summary>
    Friend Function SafeInvokeOnForm(Of T)(ByVal func As Func(Of SWWebView2Form, T), Optional ByVal defaultValue As T = Nothing) As T
        Dim targetForm As SWWebView2Form = If(_form, _defaultForm)
        If targetForm Is Nothing OrElse targetForm.IsDisposed Then
            _lastError = "未初始化或已释放"
            Return defaultValue
        End If
        Dim result As T = defaultValue
        Dim errMsg As String = ""
        ' If the caller already owns the form's thread, the delegate runs inline, because queuing
        ' it and then waiting here would block the very thread that has to run it.
        If Not targetForm.InvokeRequired Then
            Try
                result = func(targetForm)
            Catch ex As Exception
                errMsg = "SafeInvokeOnForm 内部异常: " & ex.Message
            End Try
            If Not String.IsNullOrEmpty(errMsg) Then _lastError = errMsg
            Return result
        End If
        ' UI 线程上直接阻塞等待会导致死锁,因此在 UI 线程上带消息泵等待,超时 180 秒
        Try
            Dim waitHandle As New ManualResetEventSlim(False)
            ' result and errMsg are captured by the queued lambda and written from the UI thread.
            ' If the wait times out first, the method returns defaultValue, and any later write by
            ' the lambda is lost.
            targetForm.BeginInvoke(New System.Action(
                Sub()
                    Try
                        result = func(targetForm)
                    Catch ex As Exception
                        errMsg = "SafeInvokeOnForm 内部异常: " & ex.Message
                    Finally
                        waitHandle.Set()
                    End Try
                End Sub))
            ' A WindowsFormsSynchronizationContext on the calling thread means the caller is
            ' itself a message-loop thread, so it must keep pumping while it waits.
            Dim onUi As Boolean = (TypeOf SynchronizationContext.Current _
                Is WindowsFormsSynchronizationContext)
            Dim sw As Stopwatch = Stopwatch.StartNew()
            If onUi Then
                If Not MsgPumpWaitDone(waitHandle, sw, 180000) Then
                    errMsg = "内嵌浏览器窗体通道超时（180秒无响应——渲染器挂起，稍后重试或重启内嵌浏览器页签）"
                End If
            Else
                ' Waits in 30 ms slices, so the elapsed-time check runs about every 30 ms. After
                ' 180000 ms it gives up without cancelling the queued delegate.
                While Not waitHandle.IsSet
                    If sw.ElapsedMilliseconds > 180000 Then
                        errMsg = "内嵌浏览器窗体通道超时（180秒无响应——渲染器挂起，稍后重试或重启内嵌浏览器页签）"
                        Exit While
                    End If
                    waitHandle.Wait(30)
                End While
            End If
        Catch ex As Exception
            errMsg = "Invoke 调度失败: " & ex.Message
        End Try
        If Not String.IsNullOrEmpty(errMsg) Then _lastError = errMsg
        Return result
    End Function

#End Region

#Region "私有辅助方法"

    ''' <summary>
    ''' Backslashes are doubled first, so the backslashes added for quotes and line breaks are not
    ''' escaped again. For example, a'b becomes a\'b. The output is only valid inside a quoted
    ''' JavaScript literal, and Nothing becomes an empty string.
    ''' </summary>
    Private Function EscapeJS(ByVal s As String) As String
        If s Is Nothing Then Return ""
        Return s.Replace("\", "\\"). _
                 Replace("'", "\'"). _
                 Replace(Chr(34), "\" & Chr(34)). _
                 Replace(vbCr, "\r"). _
                 Replace(vbLf, "\n"). _
                 Replace("`", "\`")
    End Function

    ''' <summary>
    ''' Any matching pattern marks the selector as jQuery-only. Matching ignores case, so
    ''' ":Contains(" also counts.
    ''' </summary>
    Private Function IsJQuerySelector(ByVal selector As String) As Boolean
        If String.IsNullOrEmpty(selector) Then Return False
        ' The (?!-) lookahead keeps standard CSS such as ":first-child" from matching ":first".
        ' Patterns ending in "$" match only at the end of the selector, so "form :input" matches
        ' but "input:text.x" does not.
        Dim patterns As String() = {
            "^\$", ":contains\(",
            ":eq\(", ":gt\(", ":lt\(",
            ":first(?!-)", ":last(?!-)",
            ":even(?!-)", ":odd(?!-)",
            ":has\(", ":visible(?!-)", ":hidden(?!-)",
            ":input$", ":button$", ":checkbox$", ":radio$",
            ":submit$", ":file$", ":text$", ":password$",
            ":header$", ":parent$", ":animated$"
        }
        For Each p In patterns
            If System.Text.RegularExpressions.Regex.IsMatch(selector, p, System.Text.RegularExpressions.RegexOptions.IgnoreCase) Then Return True
        Next
        Return False
    End Function

    Private Function GetElementJs(ByVal selector As String) As String
        If IsJQuerySelector(selector) Then
            ' JsonConvert produces a double-quoted, fully escaped literal, so the selector can go
            ' straight into the $(...) call.
            Dim jsSelector As String = JsonConvert.SerializeObject(selector)
            ' If jQuery is not loaded on the page, the expression evaluates to null rather than
            ' throwing a reference error.
            Return "(typeof $!=='undefined'? $(" & jsSelector & ")[0] : null)"
        Else
            Return "document.querySelector('" & EscapeJS(selector) & "')"
        End If
    End Function

    Private Function GetElementAllJs(ByVal selector As String) As String
        If IsJQuerySelector(selector) Then
            Dim jsSelector As String = JsonConvert.SerializeObject(selector)
            ' .get() turns the jQuery set into a plain array, and the fallback is an empty array.
            ' The querySelectorAll branch gives a NodeList instead, so callers should rely only on
            ' length and indexing.
            Return "(typeof $!=='undefined'? $(" & jsSelector & ").get() : [])"
        Else
            Return "document.querySelectorAll('" & EscapeJS(selector) & "')"
        End If
    End Function

    ''' <summary>
    ''' An empty or Nothing selector becomes "body". The prefix tests are plain string prefixes, so
    ''' "username" becomes "#username", while "address" and "trade" are returned unchanged because
    ''' they start with "a" and "tr".
    ''' </summary>
    Private Function NormalizeSelector(ByVal selector As String) As String
        If String.IsNullOrEmpty(selector) Then Return "body"
        If Not (Not selector.StartsWith("#") AndAlso _
           Not selector.StartsWith(".") AndAlso _
           Not selector.StartsWith("[") AndAlso _
           Not selector.StartsWith("body") AndAlso _
           Not selector.StartsWith("div") AndAlso _
           Not selector.StartsWith("input") AndAlso _
           Not selector.StartsWith("select") AndAlso _
           Not selector.StartsWith("button") AndAlso _
           Not selector.StartsWith("a") AndAlso _
           Not selector.StartsWith("table") AndAlso _
           Not selector.StartsWith("form") AndAlso _
           Not selector.StartsWith("span") AndAlso _
           Not selector.StartsWith("td")) OrElse _
           selector.StartsWith("tr") Then
            Return selector
        End If
        Return "#" & selector
    End Function

#End Region

#Region "UI 管理器"
    Public ReadOnly Property UI As ISWWebView2UIManager Implements ISWWebView2Controller.UI
        Get
            ' The manager is built on first access and then reused. Every tab wrapper below goes
            ' through this property.
            If _uiManager Is Nothing Then
                _uiManager = New SWWebView2UIManager(Me)
            End If
            Return _uiManager
        End Get
    End Property

#End Region

#Region "下载与浏览器设置"

    ''' <summary>设置 PDF 打开行为</summary>
    Public Function SetPdfBehavior(ByVal mode As Integer) As Boolean Implements ISWWebView2Controller.SetPdfBehavior
        ' Each setting call passes False or Nothing as the default argument and 180000 as the last
        ' argument to SafeInvoke, and the lambda receives core from it.
        Return SafeInvoke(Of Boolean)(Function(core) core.SetPdfBehavior(mode), False, 180000)
    End Function

    ''' <summary>修改浏览器设置</summary>
    Public Function SetBrowserSetting(ByVal settingName As String, ByVal value As Object) As Boolean Implements ISWWebView2Controller.SetBrowserSetting
        Return SafeInvoke(Of Boolean)(Function(core) core.SetBrowserSetting(settingName, value), False, 180000)
    End Function

    ''' <summary>获取浏览器设置</summary>
    Public Function GetBrowserSetting(ByVal settingName As String) As Object Implements ISWWebView2Controller.GetBrowserSetting
        Return SafeInvoke(Of Object)(Function(core) core.GetBrowserSetting(settingName), Nothing, 180000)
    End Function

#End Region

#Region "确保窗体有效"

    ''' <summary>
    ''' Checks the form before the browser, because a missing or disposed form makes the browser
    ''' field meaningless. Each failure leaves a distinct message in _lastError so the caller can
    ''' tell "not initialized" from "not ready yet".
    ''' </summary>
    Private Function EnsureForm() As Boolean
        Dim form As SWWebView2Form = If(_form, _defaultForm)
        If form Is Nothing OrElse form.IsDisposed Then
            _lastError = "未初始化或已释放，请调用 Initialize()"
            Return False
        End If
        If form.browser Is Nothing Then
            _lastError = "WebView2 尚未就绪，请等待 IsReady=True 后再操作"
            Return False
        End If
        Return True
    End Function

#End Region

#Region "辅助函数"
    ''' <summary>
    ''' Unlike EscapeJS, this adds the surrounding quotes itself and escapes only backslashes and
    ''' single quotes. For example, it's becomes 'it\'s', and Nothing becomes the bare JavaScript
    ''' literal null, with no quotes.
    ''' </summary>
    Private Function EscapeJSString(ByVal s As String) As String
        If s Is Nothing Then Return "null"
        Return "'" & s.Replace("\", "\\").Replace("'", "\'") & "'"
    End Function
#End Region

#Region "版本信息"

    ''' <summary>
    ''' Returns a fixed literal; nothing else in this class reads it.
    ''' </summary>
    Public Function GetDllVersion() As String
        Return "Phase3d_Full_20260524"
    End Function

#End Region

#Region "测试方法"

    ''' <summary>
    ''' These methods return Me, a new SWWebElementJSWrapper, or a constant string, each typed as
    ''' Object, so callers can check what each kind of value looks like to them.
    ''' </summary>
    Public Function TestReturnMe() As Object
        Return Me
    End Function

    Public Function TestReturnWrapper(ByVal selector As String) As Object
        Dim wrapper As New SWWebElementJSWrapper(Me, selector)
        Return wrapper
    End Function

    Public Function TestReturnString() As Object
        Return "TEST_STRING"
    End Function

#End Region

#Region "Tab 管理 - 公开包装方法"

    ''' <summary>
    ''' Every tab method from here on passes its arguments straight to the UI manager and returns
    ''' its result. Name-based and text-based variants differ only in which UI method they call.
    ''' </summary>
    Public Function AddTabPage(name As String, text As String) As Integer Implements ISWWebView2Controller.AddTabPage
        Return UI.AddTabPage(name, text)
    End Function

    Public Function RemoveTabPage(name As String) As Boolean Implements ISWWebView2Controller.RemoveTabPage
        Return UI.RemoveTabPage(name)
    End Function

    Public Function RemoveTabPageByText(text As String) As Boolean Implements ISWWebView2Controller.RemoveTabPageByText
        Return UI.RemoveTabPageByText(text)
    End Function

    Public Function SwitchToTabPage(name As String) As Boolean Implements ISWWebView2Controller.SwitchToTabPage
        Return UI.SwitchToTabPage(name)
    End Function

    Public Function SwitchToTabPageByText(text As String) As Boolean Implements ISWWebView2Controller.SwitchToTabPageByText
        Return UI.SwitchToTabPageByText(text)
    End Function

    Public Function GetActiveTabPage() As String Implements ISWWebView2Controller.GetActiveTabPage
        Return UI.GetActiveTabPage()
    End Function

    Public Function GetActiveTabPageText() As String Implements ISWWebView2Controller.GetActiveTabPageText
        Return UI.GetActiveTabPageText()
    End Function

    Public Function GetTabPageNames() As String Implements ISWWebView2Controller.GetTabPageNames
        Return UI.GetTabPageNames()
    End Function

    Public Function GetTabPageTexts() As String Implements ISWWebView2Controller.GetTabPageTexts
        Return UI.GetTabPageTexts()
    End Function

    Public Function SetTabPageText(name As String, text As String) As Boolean Implements ISWWebView2Controller.SetTabPageText
        Return UI.SetTabPageText(name, text)
    End Function

    Public Function SetTabPageTextByText(currentText As String, newText As String) As Boolean Implements ISWWebView2Controller.SetTabPageTextByText
        Return UI.SetTabPageTextByText(currentText, newText)
    End Function

    Public Function SetTabPageVisible(name As String, visible As Boolean) As Boolean Implements ISWWebView2Controller.SetTabPageVisible
        Return UI.SetTabPageVisible(name, visible)
    End Function

    Public Function SetTabPageVisibleByText(text As String, visible As Boolean) As Boolean Implements ISWWebView2Controller.SetTabPageVisibleByText
        Return UI.SetTabPageVisibleByText(text, visible)
    End Function

    Public Function GetTabPageCount() As Integer Implements ISWWebView2Controller.GetTabPageCount
        Return UI.GetTabPageCount()
    End Function

    Public Function GetTabPageIndex(name As String) As Integer Implements ISWWebView2Controller.GetTabPageIndex
        Return UI.GetTabPageIndex(name)
    End Function

    Public Function GetTabPageIndexByText(text As String) As Integer Implements ISWWebView2Controller.GetTabPageIndexByText
        Return UI.GetTabPageIndexByText(text)
    End Function

    Public Function SetTabHeaderFont(fontName As String, fontSize As Single, Optional bold As Boolean = False) As Boolean Implements ISWWebView2Controller.SetTabHeaderFont
        Return UI.SetTabHeaderFont(fontName, fontSize, bold)
    End Function

    Public Function SetTabHeaderSize(width As Integer, height As Integer) As Boolean Implements ISWWebView2Controller.SetTabHeaderSize
        Return UI.SetTabHeaderSize(width, height)
    End Function

#Region "Tab 样式功能"

    ''' <summary>
    ''' Colors are passed to the UI manager as strings without any parsing here, so the accepted
    ''' formats depend on the UI manager.
    ''' </summary>
    Public Function SetTabPageForeColor(name As String, color As String) As Boolean Implements ISWWebView2Controller.SetTabPageForeColor
        Return UI.SetTabPageForeColor(name, color)
    End Function

    Public Function SetTabPageBackColor(name As String, color As String) As Boolean Implements ISWWebView2Controller.SetTabPageBackColor
        Return UI.SetTabPageBackColor(name, color)
    End Function

    Public Function SetTabPageForeColorByText(text As String, color As String) As Boolean Implements ISWWebView2Controller.SetTabPageForeColorByText
        Return UI.SetTabPageForeColorByText(text, color)
    End Function

    Public Function SetTabPageBackColorByText(text As String, color As String) As Boolean Implements ISWWebView2Controller.SetTabPageBackColorByText
        Return UI.SetTabPageBackColorByText(text, color)
    End Function

    Public Function ResetTabPageColor(name As String) As Boolean Implements ISWWebView2Controller.ResetTabPageColor
        Return UI.ResetTabPageColor(name)
    End Function

#End Region

#End Region

End Class

End Namespace
