Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Microsoft.Web.WebView2.WinForms

Namespace SWWebView2
    ''' <summary>
    ''' 内嵌浏览器宿主窗体：顶栏（宿主按钮+调试按钮）、地址栏、页签（首页签承载 WebView2），
    ''' 运行在控制器的 STA 线程上；browser 为绑定到本窗体 WebView2 的核心层。
    ''' 用户点关闭只隐藏窗体（登录态保持），CloseForm 才真正关闭。
    ''' </summary>
    Public Class SWWebView2Form
        Inherits Form

        Public wv As WebView2
        Public browser As SWWebView2Core
        Public topPanel As Panel
        Private navPanel As Panel
        Private txtUrl As TextBox
        Private tabs As TabControl
        Private _debugButtons As New List(Of Button)
        Private _initTask As Task(Of Boolean)
        Private _closing As Boolean
        Private _noActivate As Boolean
        Private _loginStatus As Integer   ' 登录链：0 空闲 1 进行中 2 完成 3 失败

        Public Property StartUrl As String = ""
        Public Property UserDataSuffix As String = "Default"
        Public Property UIManager As ISWWebView2UIManager
        ''' <summary>为 True 时窗体保持隐藏，直到 RevealWindow/RevealWindowNoActivate。</summary>
        Public Property HideOnFirstShow As Boolean
        Public ReadOnly Property IsBrowserReady As Boolean
            Get
                Return browser IsNot Nothing AndAlso wv IsNot Nothing AndAlso wv.CoreWebView2 IsNot Nothing
            End Get
        End Property

        Public Event WebView2Ready()
        Public Event WebView2InitFailed(reason As String)

        Public Sub New()
            Text = "内嵌浏览器"
            ' Visible properties such as HideOnFirstShow are assigned after construction, which is
            ' why everything that depends on them is deferred to handle creation, SetVisibleCore
            ' and InitializeCoreAsync rather than done here.
            ClientSize = New Size(1200, 800)
            StartPosition = FormStartPosition.CenterScreen

            topPanel = New Panel With {.Name = "topPanel", .Dock = DockStyle.Top, .Height = 34}
            ' Each button is 84 pixels wide and x advances by 88, leaving a 4-pixel gap: the seven
            ' buttons start at 4, 92, 180 and so on, up to 532 for the last one.
            Dim x As Integer = 4
            ' 宿主按钮：第三钮逻辑检查、第四钮下载报关单、第五钮导出报关单，点击事件经 UIManager 事件队列回传宿主
            For Each b In {New String() {"btnBack", "后退"}, New String() {"btnRefresh", "刷新"}, New String() {"btnLogicCheck", "逻辑检查"},
                           New String() {"btnDownloadDoc", "下载报关单"}, New String() {"btnExportDec", "导出报关单"},
                           New String() {"btnGetTable", "获取表格"}, New String() {"btnToggleNav", "地址栏"}}
                Dim btn As New Button With {.Name = b(0), .Text = b(1), .Location = New Point(x, 4), .Size = New Size(84, 26)}
                AddHandler btn.Click, AddressOf ToolbarButton_Click
                topPanel.Controls.Add(btn)
                ' The two debug buttons still take their x slot while hidden, so ShowDebugButtons
                ' makes them appear in place without shifting the other buttons.
                If b(0) = "btnGetTable" OrElse b(0) = "btnToggleNav" Then
                    _debugButtons.Add(btn)
                    btn.Visible = False
                End If
                x += 88
            Next

            navPanel = New Panel With {.Name = "navPanel", .Dock = DockStyle.Top, .Height = 28, .Visible = False}
            txtUrl = New TextBox With {.Name = "txtUrl", .Dock = DockStyle.Fill}
            ' Enter navigates to the typed text as-is. Before the core exists the key press is
            ' ignored rather than queued.
            AddHandler txtUrl.KeyDown, Sub(s, e)
                                           If e.KeyCode = Keys.Enter AndAlso IsBrowserReady Then wv.CoreWebView2.Navigate(txtUrl.Text)
                                       End Sub
            navPanel.Controls.Add(txtUrl)

            wv = New WebView2 With {.Name = "wv", .Dock = DockStyle.Fill}
            tabs = New TabControl With {.Name = "tabMain", .Dock = DockStyle.Fill}
            AddHandler tabs.DrawItem, AddressOf Tabs_DrawItem
            Dim page As New TabPage("浏览器") With {.Name = "tabBrowser"}
            page.Controls.Add(wv)
            tabs.TabPages.Add(page)

            ' WinForms docks the controls added last first, so this reverse order puts topPanel at
            ' the very top, navPanel under it, and lets the tab control fill the remaining area.
            Controls.Add(tabs)
            Controls.Add(navPanel)
            Controls.Add(topPanel)
        End Sub

        ''' <summary>
        ''' Only back, refresh and the address-bar toggle act locally. Every button, including those
        ''' three, is also reported to the host as its Name plus "_Click", e.g.
        ''' "btnLogicCheck_Click".
        ''' </summary>
        Private Sub ToolbarButton_Click(sender As Object, e As EventArgs)
            Dim btn = DirectCast(sender, Button)
            Select Case btn.Name
                Case "btnBack"
                    ' CanGoBack is checked so that a click with no history does nothing instead of
                    ' calling GoBack.
                    If IsBrowserReady AndAlso wv.CoreWebView2.CanGoBack Then wv.CoreWebView2.GoBack()
                Case "btnRefresh"
                    If IsBrowserReady Then wv.CoreWebView2.Reload()
                Case "btnToggleNav"
                    ToggleNavBar()
            End Select
            If UIManager IsNot Nothing Then UIManager.EnqueueEvent(btn.Name & "_Click")
        End Sub

#Region "初始化与显示"

        ''' <summary>
        ''' If the handle is recreated this runs again, but InitializeAsync hands back the cached
        ''' task, so the core is built only once per form.
        ''' </summary>
        Protected Overrides Sub OnHandleCreated(e As EventArgs)
            MyBase.OnHandleCreated(e)
            ' 句柄一建立（含隐藏模式）即启动 WebView2 初始化
            BeginInvoke(New Action(Sub() InitializeAsync()))
        End Sub

        ''' <summary>创建 WebView2 核心、绑定 browser 并打开 StartUrl；结果为是否成功，重复调用返回同一任务。</summary>
        Public Function InitializeAsync() As Task(Of Boolean)
            ' The first caller creates the task and every later caller awaits the same result,
            ' including after a failure, so a failed initialization is not retried.
            If _initTask Is Nothing Then _initTask = InitializeCoreAsync()
            Return _initTask
        End Function

        Private Async Function InitializeCoreAsync() As Task(Of Boolean)
            Try
                ' If() only replaces Nothing with "Default", not an empty string. With suffix "A"
                ' the profile folder is LocalApplicationData\SWWebView2\UserData\A, so different
                ' suffixes keep separate cookies and login state.
                Dim dataDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "SWWebView2", "UserData", If(UserDataSuffix, "Default"))
                Await wv.EnsureCoreWebView2Async(dataDir)
                Dim core As New SWWebView2Core()
                core.Attach(wv.CoreWebView2)
                ' browser is assigned only after EnsureCoreWebView2Async has succeeded, which is
                ' what lets IsBrowserReady and the browser-null guards below treat a non-null
                ' browser as a usable core.
                browser = core
                If Not String.IsNullOrEmpty(StartUrl) Then wv.CoreWebView2.Navigate(StartUrl)
                ' The handler copies the address into txtUrl after each completed navigation,
                ' whether or not it succeeded.
                AddHandler core.NavigationCompleted, Sub(u As String, ok As Boolean) txtUrl.Text = u
                RaiseEvent WebView2Ready()
                Return True
            Catch ex As Exception
                RaiseEvent WebView2InitFailed(ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Show reads this while the window is being shown, so it only has an effect during the
        ''' Show call made inside RevealWindowNoActivate.
        ''' </summary>
        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return _noActivate
            End Get
        End Property

        Protected Overrides Sub SetVisibleCore(value As Boolean)
            ' While HideOnFirstShow is True, every attempt to make the form visible is turned into
            ' a hide, not just the first one. This is why both reveal methods clear the flag
            ' before calling Show.
            If value AndAlso HideOnFirstShow Then value = False
            MyBase.SetVisibleCore(value)
        End Sub

        Protected Overrides Sub OnVisibleChanged(e As EventArgs)
            MyBase.OnVisibleChanged(e)
            ' Fires for both hiding and showing, including the hide performed when the user closes
            ' the window.
            If UIManager IsNot Nothing Then UIManager.EnqueueEvent("swWin_VisibilityChanged")
        End Sub

        Public Sub RevealWindow()
            HideOnFirstShow = False
            Show()
            ' Show does not restore a minimized window, so the state is reset explicitly before
            ' Activate brings the window forward.
            If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
            Activate()
        End Sub

        Public Sub RevealWindowNoActivate()
            HideOnFirstShow = False
            ' The flag is set only around Show and is restored in Finally, so later Show calls
            ' activate the window normally even if this one throws.
            _noActivate = True
            Try
                Show()
                If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
            Finally
                _noActivate = False
            End Try
        End Sub

        Public Sub ToggleNavBar()
            navPanel.Visible = Not navPanel.Visible
            ' The text box is refreshed from the current Source only when the bar is opened, and
            ' only if the core is ready.
            If navPanel.Visible AndAlso IsBrowserReady Then txtUrl.Text = wv.CoreWebView2.Source
        End Sub

        Public Sub ShowDebugButtons()
            For Each b In _debugButtons
                b.Visible = True
            Next
        End Sub

        Public Sub HideDebugButtons()
            For Each b In _debugButtons
                b.Visible = False
            Next
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' 用户关窗只隐藏（登录态保持），CloseForm 才真正关闭
            If Not _closing AndAlso e.CloseReason = CloseReason.UserClosing Then
                e.Cancel = True
                Hide()
                Return
            End If
            MyBase.OnFormClosing(e)
        End Sub

        Public Sub CloseForm()
            ' _closing must be set before Close, otherwise OnFormClosing would cancel this close
            ' as a user close. The core is detached before the WebView2 control is disposed.
            _closing = True
            If browser IsNot Nothing Then browser.Detach()
            Close()
            wv.Dispose()
        End Sub

#End Region

#Region "页面便捷访问"

        ''' <summary>
        ''' Returns an empty string, and AutoLogin returns False, when called before initialization
        ''' has bound browser.
        ''' </summary>
        Public Function ExecuteJS(script As String) As String
            If browser Is Nothing Then Return ""
            Return browser.ExecuteJS(script)
        End Function

        Public Function AutoLogin(url As String, Optional cardPwd As String = "88888888", Optional timeoutSec As Integer = 60) As Boolean
            If browser Is Nothing Then Return False
            Return browser.AutoLogin(url, cardPwd, timeoutSec)
        End Function

        Public ReadOnly Property CurrentUrl As String
            Get
                Return If(IsBrowserReady, wv.CoreWebView2.Source, "")
            End Get
        End Property

        Public ReadOnly Property PageTitle As String
            Get
                Return If(IsBrowserReady, wv.CoreWebView2.DocumentTitle, "")
            End Get
        End Property

        ''' <summary>启动登录链（不阻塞）：可选导航 → 卡介质口令登录 → 可选点击侧边栏标题。进度由 SwLoginChainStatus 轮询。</summary>
        Public Function SwLoginChainStartEmbed(chainUrl As String, password As String, clickSidebar As Boolean, sidebarTitle As String) As Boolean
            If browser Is Nothing Then Return False
            _loginStatus = 1
            ' The chain is posted to this form's message loop, so the method returns True right
            ' away with the status at 1. SwLoginChainStatus changes to 2 or 3 only once the posted
            ' work has run on the form's thread.
            BeginInvoke(New Action(Sub()
                                       Try
                                           Dim ok = browser.AutoLogin(chainUrl, password, 60)
                                           ' The sidebar click is attempted only after a
                                           ' successful login. A missing element does not change
                                           ' the outcome, so the status is still 2.
                                           If ok AndAlso clickSidebar Then
                                               Dim el = browser.FindElementByCss("31", sidebarTitle)
                                               If el IsNot Nothing AndAlso el.Exists Then el.Click(True)
                                           End If
                                           _loginStatus = If(ok, 2, 3)
                                       Catch ex As Exception
                                           _loginStatus = 3
                                       End Try
                                   End Sub))
            Return True
        End Function

        Public Function SwLoginChainStatus() As Integer
            Return _loginStatus
        End Function

#End Region

#Region "页签"

        Private Function PageByName(name As String) As TabPage
            ' Only pages currently in the tab collection are searched, so hidden pages are not
            ' found. With duplicate names or texts the first page in tab order wins.
            Return tabs.TabPages.Cast(Of TabPage)().FirstOrDefault(Function(p) p.Name = name)
        End Function

        Private Function PageByText(text As String) As TabPage
            Return tabs.TabPages.Cast(Of TabPage)().FirstOrDefault(Function(p) p.Text = text)
        End Function

        Private Shared Function ToColor(color As String) As Color
            Try
                ' FromHtml is tried first for "#RRGGBB"-style values. If it throws, the value is
                ' passed to Color.FromName instead.
                Return ColorTranslator.FromHtml(color)
            Catch
                Return System.Drawing.Color.FromName(color)
            End Try
        End Function

        ''' <summary>
        ''' This handler runs only once SetPageColor has switched the tab control to OwnerDrawFixed.
        ''' From then on every tab header is painted with its own page's BackColor and ForeColor.
        ''' </summary>
        Private Sub Tabs_DrawItem(sender As Object, e As DrawItemEventArgs)
            Dim p = tabs.TabPages(e.Index)
            Using bg As New SolidBrush(p.BackColor), fg As New SolidBrush(p.ForeColor)
                e.Graphics.FillRectangle(bg, e.Bounds)
                TextRenderer.DrawText(e.Graphics, p.Text, tabs.Font, e.Bounds, p.ForeColor)
            End Using
        End Sub

        ''' <summary>
        ''' Idempotent by name. For an existing page the text argument is ignored and its current
        ''' index is returned, e.g. AddTabPage("tabBrowser", "x") on a fresh form returns 0 and
        ''' leaves the text as 浏览器.
        ''' </summary>
        Public Function AddTabPage(name As String, text As String) As Integer
            Dim p = PageByName(name)
            If p Is Nothing Then
                p = New TabPage(text) With {.Name = name}
                tabs.TabPages.Add(p)
            End If
            Return tabs.TabPages.IndexOf(p)
        End Function

        Public Function RemoveTabPage(name As String) As Boolean
            Dim p = PageByName(name)
            If p Is Nothing Then Return False
            tabs.TabPages.Remove(p)
            Return True
        End Function

        Public Function RemoveTabPageByText(text As String) As Boolean
            Dim p = PageByText(text)
            If p Is Nothing Then Return False
            tabs.TabPages.Remove(p)
            Return True
        End Function

        Public Function SwitchToTabPage(name As String) As Boolean
            Dim p = PageByName(name)
            If p Is Nothing Then Return False
            tabs.SelectedTab = p
            Return True
        End Function

        Public Function SwitchToTabPageByText(text As String) As Boolean
            Dim p = PageByText(text)
            If p Is Nothing Then Return False
            tabs.SelectedTab = p
            Return True
        End Function

        Public Function GetActiveTabPage() As String
            Return If(tabs.SelectedTab Is Nothing, "", tabs.SelectedTab.Name)
        End Function

        Public Function GetActiveTabPageText() As String
            Return If(tabs.SelectedTab Is Nothing, "", tabs.SelectedTab.Text)
        End Function

        Public Function GetTabPageNames() As String
            ' Joins the names with commas in tab order. Pages hidden by SetTabPageVisible are not
            ' included.
            Return String.Join(",", tabs.TabPages.Cast(Of TabPage)().Select(Function(p) p.Name))
        End Function

        Public Function GetTabPageTexts() As String
            Return String.Join(",", tabs.TabPages.Cast(Of TabPage)().Select(Function(p) p.Text))
        End Function

        Public Function SetTabPageText(name As String, text As String) As Boolean
            Dim p = PageByName(name)
            If p Is Nothing Then Return False
            p.Text = text
            Return True
        End Function

        Public Function SetTabPageTextByText(currentText As String, newText As String) As Boolean
            Dim p = PageByText(currentText)
            If p Is Nothing Then Return False
            p.Text = newText
            Return True
        End Function

        ''' <summary>TabPage 无法单独隐藏，隐藏即移出页签集合（记入 _hiddenPages），显示时放回。</summary>
        Private ReadOnly _hiddenPages As New List(Of TabPage)

        ''' <summary>
        ''' Showing appends the page at the end, so its index changes: with A, B, C, hiding B leaves
        ''' A, C and showing it again gives A, C, B. Any page that is found returns True, even if
        ''' nothing changed.
        ''' </summary>
        Private Function SetPageVisible(p As TabPage, visible As Boolean) As Boolean
            If p Is Nothing Then Return False
            If visible Then
                If _hiddenPages.Remove(p) Then tabs.TabPages.Add(p)
            ElseIf tabs.TabPages.Contains(p) Then
                tabs.TabPages.Remove(p)
                _hiddenPages.Add(p)
            End If
            Return True
        End Function

        Public Function SetTabPageVisible(name As String, visible As Boolean) As Boolean
            ' The visible pages are searched first and then the hidden list, so the same name
            ' works in both directions.
            Return SetPageVisible(If(PageByName(name), _hiddenPages.FirstOrDefault(Function(p) p.Name = name)), visible)
        End Function

        Public Function SetTabPageVisibleByText(text As String, visible As Boolean) As Boolean
            Return SetPageVisible(If(PageByText(text), _hiddenPages.FirstOrDefault(Function(p) p.Text = text)), visible)
        End Function

        Public Function GetTabPageCount() As Integer
            ' Counts only visible pages, not those held in _hiddenPages.
            Return tabs.TabPages.Count
        End Function

        Public Function GetTabPageIndex(name As String) As Integer
            Dim p = PageByName(name)
            Return If(p Is Nothing, -1, tabs.TabPages.IndexOf(p))
        End Function

        Public Function GetTabPageIndexByText(text As String) As Integer
            Dim p = PageByText(text)
            Return If(p Is Nothing, -1, tabs.TabPages.IndexOf(p))
        End Function

        Public Function SetTabHeaderFont(fontName As String, fontSize As Single, Optional bold As Boolean = False) As Boolean
            ' The size is in points, and a new Font is created on each call.
            tabs.Font = New Font(fontName, fontSize, If(bold, FontStyle.Bold, FontStyle.Regular))
            Return True
        End Function

        Public Function SetTabHeaderSize(width As Integer, height As Integer) As Boolean
            ' Fixed mode is required for the width part of ItemSize to apply. In this mode every
            ' tab header gets the same size.
            tabs.SizeMode = TabSizeMode.Fixed
            tabs.ItemSize = New Size(width, height)
            Return True
        End Function

        Private Function SetPageColor(p As TabPage, color As String, fore As Boolean) As Boolean
            If p Is Nothing Then Return False
            If fore Then p.ForeColor = ToColor(color) Else p.BackColor = ToColor(color)
            ' Setting any single page's color switches the whole control to owner drawing, so all
            ' tabs are then painted by Tabs_DrawItem.
            tabs.DrawMode = TabDrawMode.OwnerDrawFixed
            tabs.Invalidate()
            Return True
        End Function

        Public Function SetTabPageForeColor(name As String, color As String) As Boolean
            Return SetPageColor(PageByName(name), color, True)
        End Function

        Public Function SetTabPageBackColor(name As String, color As String) As Boolean
            Return SetPageColor(PageByName(name), color, False)
        End Function

        Public Function SetTabPageForeColorByText(text As String, color As String) As Boolean
            Return SetPageColor(PageByText(text), color, True)
        End Function

        Public Function SetTabPageBackColorByText(text As String, color As String) As Boolean
            Return SetPageColor(PageByText(text), color, False)
        End Function

        ''' <summary>
        ''' Restores the system colors but leaves DrawMode at OwnerDrawFixed, so the tab keeps being
        ''' painted by Tabs_DrawItem.
        ''' </summary>
        Public Function ResetTabPageColor(name As String) As Boolean
            Dim p = PageByName(name)
            If p Is Nothing Then Return False
            p.ForeColor = SystemColors.ControlText
            p.BackColor = SystemColors.Control
            tabs.Invalidate()
            Return True
        End Function

#End Region

    End Class
End Namespace
