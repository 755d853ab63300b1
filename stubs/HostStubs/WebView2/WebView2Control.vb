' Stand-in for Microsoft.Web.WebView2.WinForms.WebView2 (the WinForms control): hosts a Chromium page reached over DevTools and paints its screencast frames; mouse and typed text go back to the page.
Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json.Linq

Namespace Microsoft.Web.WebView2.WinForms

    ''' <summary>
    ''' Shows a Chromium page driven over DevTools. Setup opens the channel off the UI thread, sizes
    ''' the page to the control and starts a PNG screencast. Each frame is decoded, swapped under a
    ''' lock, painted and acknowledged, and clicks, wheel and typed text go back to the page as
    ''' DevTools input.
    ''' </summary>
    Public Class WebView2
        Inherits Control

        Private _core As CoreWebView2
        Private _ch As CdpChannel
        Private _frame As Bitmap
        Private ReadOnly _frameLock As New Object()

        Public Sub New()
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.Selectable, True)
            BackColor = Color.White
        End Sub

        ''' <summary>Nothing until EnsureCoreWebView2Async has completed.</summary>
        Public ReadOnly Property CoreWebView2 As CoreWebView2
            Get
                Return _core
            End Get
        End Property

        ''' <summary>Starts (or joins) the Chromium child and opens this control's page. The
        ''' connection is made off the UI thread; the core is bound to the calling thread.</summary>
        Public Async Function EnsureCoreWebView2Async(Optional userDataFolder As String = Nothing) As Task
            If _core IsNot Nothing Then Return
            Dim ui = SynchronizationContext.Current
            Dim w = Math.Max(Width, 200), h = Math.Max(Height, 200)
            Dim core = Await Task.Run(Function()
                                          Dim ch As New CdpChannel(userDataFolder)
                                          _ch = ch
                                          Dim c As New CoreWebView2(ch, ui)
                                          AddHandler ch.EventReceived, AddressOf OnScreencast
                                          ch.SendWait("Emulation.setDeviceMetricsOverride", New JObject From {{"width", w}, {"height", h}, {"deviceScaleFactor", 1}, {"mobile", False}}, 5000)
                                          ch.SendWait("Page.startScreencast", New JObject From {{"format", "png"}, {"everyNthFrame", 1}}, 5000)
                                          Return c
                                      End Function)
            If IsDisposed Then
                core.Channel.Close()
                Return
            End If
            _core = core
        End Function

        Private Sub OnScreencast(method As String, p As JObject)
            If method <> "Page.screencastFrame" Then Return
            Dim ch = _ch
            Try
                Dim bmp As Bitmap
                ' A copy, so the frame does not depend on the stream it was decoded from.
                Using ms As New MemoryStream(Convert.FromBase64String(CStr(p("data")))), img = Image.FromStream(ms)
                    bmp = New Bitmap(img)
                End Using
                SyncLock _frameLock
                    _frame?.Dispose()
                    _frame = bmp
                End SyncLock
                If IsHandleCreated AndAlso Not IsDisposed Then BeginInvoke(New Action(AddressOf Invalidate))
            Catch
            End Try
            If ch IsNot Nothing Then ch.Send("Page.screencastFrameAck", New JObject From {{"sessionId", p("sessionId")}})
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            SyncLock _frameLock
                If _frame IsNot Nothing Then
                    e.Graphics.DrawImageUnscaled(_frame, 0, 0)
                    Return
                End If
            End SyncLock
            e.Graphics.Clear(BackColor)
        End Sub

        Protected Overrides Sub OnResize(e As EventArgs)
            MyBase.OnResize(e)
            If _core IsNot Nothing AndAlso Width > 0 AndAlso Height > 0 Then
                _core.Channel.Send("Emulation.setDeviceMetricsOverride", New JObject From {{"width", Width}, {"height", Height}, {"deviceScaleFactor", 1}, {"mobile", False}})
            End If
        End Sub

        Private Sub SendMouse(type As String, e As MouseEventArgs)
            If _core Is Nothing Then Return
            ' Middle clicks reach the page as left clicks and mouse moves are not sent at all in
            ' this stub, whereas the WebView2 control passes all mouse input on.
            Dim p As New JObject From {{"type", type}, {"x", e.X}, {"y", e.Y}, {"button", If(e.Button = MouseButtons.Right, "right", "left")}, {"clickCount", 1}}
            If type = "mouseWheel" Then
                p("deltaX") = 0 : p("deltaY") = -e.Delta
            End If
            _core.Channel.Send("Input.dispatchMouseEvent", p)
        End Sub

        Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
            MyBase.OnMouseDown(e)
            Focus()
            SendMouse("mousePressed", e)
        End Sub

        Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
            MyBase.OnMouseUp(e)
            SendMouse("mouseReleased", e)
        End Sub

        Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
            MyBase.OnMouseWheel(e)
            SendMouse("mouseWheel", e)
        End Sub

        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            MyBase.OnKeyPress(e)
            If _core Is Nothing Then Return
            ' Only printable characters, Enter and Backspace reach the page here; the WebView2
            ' control forwards every key.
            If e.KeyChar = ChrW(13) OrElse e.KeyChar = ChrW(8) Then
                Dim key = If(e.KeyChar = ChrW(13), "Enter", "Backspace")
                Dim code = If(e.KeyChar = ChrW(13), 13, 8)
                For Each t In {"rawKeyDown", "keyUp"}
                    _core.Channel.Send("Input.dispatchKeyEvent", New JObject From {{"type", t}, {"key", key}, {"code", key}, {"windowsVirtualKeyCode", code}})
                Next
            ElseIf Not Char.IsControl(e.KeyChar) Then
                _core.Channel.Send("Input.insertText", New JObject From {{"text", e.KeyChar.ToString()}})
            End If
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing AndAlso _core IsNot Nothing Then
                _core.Channel.Close()
                _core = Nothing
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
