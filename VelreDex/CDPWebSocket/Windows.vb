' Exposes the browser's page targets, reached through a shared CDPWebSocket connection, as a
' COM-visible window collection. Nearly every member starts from GetAllTargets, which fetches the
' target list as JSON, can filter it to user-facing pages, and sorts it by title. Indexes used by
' Item, SwitchToByIndex and GetHandles therefore refer to that sorted order, and the list is
' fetched again on each call rather than cached. The switching methods resolve a target id and
' pass it to ActivateTarget, which calls the HTTP activate endpoint and then reconnects the shared
' connection to that target. Close sends Target.closeTarget over the socket, and NewWindow opens a
' page by script and finds it by comparing target lists taken before and after.
Imports System
Imports System.Collections.Generic
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CDPWebSocket

''' <summary>
''' 页面级理解窗口集合
''' 通过 Target.* CDP 方法管理浏览器窗口/标签页
''' </summary>
<ComVisible(True)>
<Guid("4FA2421A-1173-417B-80B4-011AA3D8D6C8")>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(IWindows))>
Public Class Windows
    Implements IWindows

    ''' <summary>
    ''' The one connection every member queries; Window objects built here receive the same
    ''' instance, and ActivateTarget rebinds it to another target.
    ''' </summary>
    Private ReadOnly _cdp As CDPWebSocket

    Friend Sub New(cdp As CDPWebSocket)
        Me._cdp = cdp
    End Sub

    ''' <summary>
    ''' 获取所有 target（窗口/标签页）的原始数据
    ''' Chrome DevTools HTTP API 返回所有 target 类型；此处过滤后仅返回用户可见的页面
    ''' </summary>
    Private Function GetAllTargets(Optional visibleOnly As Boolean = True) As JArray
        ' Any failure while fetching, parsing or sorting (for example a page with no "title"
        ' field) yields an empty array, so callers see no windows rather than an exception.
        Try
            ' The result is parsed as a JSON array of targets; a Port of 0 falls back to 9222.
            Dim listJson As Object = _cdp.GetList(1, Nothing, "page", False, If(_cdp.Port = 0, 9222, _cdp.Port), 0, Nothing)
            Dim json As String = If(listJson Is Nothing, "", CStr(listJson))
            If String.IsNullOrEmpty(json) Then Return New JArray()
            Dim arr As JArray = JArray.Parse(json)
            ' Unfiltered callers get the list in the order the source returned it, with no sorting
            ' applied.
            If Not visibleOnly Then Return arr

            ' 过滤：只保留用户可见页面
            ' 过滤掉 chrome 内部页面（chrome://）、扩展页面（chrome-extension://）、
            ' DevTools 页面（devtools://）、空白页（排除 about:blank 之外的情况时）
            Dim filtered As New List(Of JObject)
            For Each item As JToken In arr
                Dim type As String = If(item("type") IsNot Nothing, item("type").ToString(), "")
                Dim url As String = If(item("url") IsNot Nothing, item("url").ToString(), "").ToLower()

                ' Non-page targets are dropped whatever their URL, so the filtered list only ever
                ' holds pages.
                If type = "page" Then
                    ' 保留：about:blank、空URL、chrome-search://
                    Dim isUserVisible As Boolean = (url = "about:blank" OrElse url = "" OrElse url.StartsWith("chrome://newtab") OrElse url.StartsWith("chrome-search://"))
                    ' 排除：chrome-extension://、devtools://、chrome://（内部页面）、blob:、data:
                    Dim isInternal As Boolean = (url.StartsWith("chrome-extension://") OrElse url.StartsWith("devtools://") OrElse url.StartsWith("blob:") OrElse url.StartsWith("data:") OrElse (url.StartsWith("chrome://") AndAlso Not url.StartsWith("chrome://newtab")))

                    If isUserVisible OrElse Not isInternal Then
                        filtered.Add(CType(item, JObject))
                    End If
                End If
            Next

            ' 按标题排序
            filtered.Sort(Function(a, b) String.Compare(a("title").ToString(), b("title").ToString()))
            ' The sort is culture-sensitive by title, so index 0 is the alphabetically first
            ' title, not the active or newest tab.
            Return New JArray(filtered)
        Catch ex As Exception
            Return New JArray()
        End Try
    End Function

    ''' <summary>
    ''' 判断一个 target 是否为用户可见页面
    ''' </summary>
    Private Function IsVisibleTarget(target As JToken) As Boolean
        Dim type As String = If(target("type") IsNot Nothing, target("type").ToString(), "")
        Dim url As String = If(target("url") IsNot Nothing, target("url").ToString(), "").ToLower()

        If type <> "page" Then Return False
        ' 排除扩展页面、devtools、内部页面
        If url.StartsWith("chrome-extension://") Then Return False
        If url.StartsWith("chrome://") Then Return False
        If url.StartsWith("devtools://") Then Return False
        Return True
    End Function

    ''' <summary>可见窗口数量</summary>
    Public ReadOnly Property Count As Integer Implements IWindows.Count
        Get
            ' Each read fetches and filters again, so the count can change between calls; an index
            ' taken from it may not match a later Item lookup.
            Return GetAllTargets(True).Count
        End Get
    End Property

    ''' <summary>
    ''' 当前连接绑定的 target ID
    ''' Browser 级别连接时返回空字符串
    ''' </summary>
    Public ReadOnly Property CurrentHandle As String Implements IWindows.CurrentHandle
        Get
            ' The call with selector 7 is read as the id of the bound target; Nothing becomes "",
            ' which Current treats as having no page.
            Dim tid As Object = _cdp.GetList(7, Nothing, "page", False, If(_cdp.Port = 0, 9222, _cdp.Port), 0, Nothing)
            If tid Is Nothing Then Return ""
            Return CStr(tid)
        End Get
    End Property

    ''' <summary>当前绑定的页面 IWindow 封装</summary>
    Public ReadOnly Property Current As IWindow Implements IWindows.Current
        Get
            ' Goes through CurrentHandle, so each read issues its own query to the connection.
            Dim tid As String = CurrentHandle
            If String.IsNullOrEmpty(tid) Then Return Nothing
            Return New Window(_cdp, tid)
        End Get
    End Property

    ''' <summary>按索引访问可见窗口</summary>
    Public ReadOnly Property Item(index As Integer) As IWindow
        Get
            Try
                ' The index is into the title-sorted visible list: with titles "B" and "A", index
                ' 0 is "A". Out-of-range indexes or a missing id give Nothing instead of throwing.
                Dim targets As JArray = GetAllTargets(True)
                If index >= 0 AndAlso index < targets.Count Then
                    Dim tid As String = targets(index)("id")?.ToString()
                    If Not String.IsNullOrEmpty(tid) Then
                        Return New Window(_cdp, tid)
                    End If
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Get
    End Property

    ''' <summary>按页面ID精准获取 IWindow（O(1)，不遍历列表）</summary>
    Public Function GetById(windowId As String) As IWindow Implements IWindows.GetById
        ' No existence check is made: any non-empty string becomes a Window, so Exists is needed
        ' to confirm the page is real.
        If String.IsNullOrEmpty(windowId) Then Return Nothing
        Return New Window(_cdp, windowId)
    End Function

    ''' <summary>
    ''' 智能切换：自动判断传入值类型并选择最佳切换方式
    ''' 参数可以是：整数(索引) / ID比较字符串(ID) / 标题页面名称
    ''' </summary>
    ''' <param name="identifier">索引值(Integer) / ID比较字符串(String) / 标题页面名称(String)</param>
    ''' <param name="可自动按_网址抬头id索引_匹配切换">默认空;为空时必须传入identifier参数,是匹配的目标,可以是:A页面完整网址或部分/A页面id或id部分匹配/标题部分匹配,成功会返回True,自动切换.</param>
    ''' <returns>切换成功返回 True</returns>
    Public Function SwitchTo(identifier As Object, Optional 可自动按_网址抬头id索引_匹配切换 As String = "") As Boolean Implements IWindows.SwitchTo
        Try
            ' A connection is ensured before matching begins.
            If Not _cdp.IsConnected("") Then _cdp.ConnectCurrent(False)

            If identifier Is Nothing Then Return False

            ' 数字类型：当作索引
            If TypeOf identifier Is Integer OrElse TypeOf identifier Is Double OrElse TypeOf identifier Is Long OrElse TypeOf identifier Is Int16 Then
                ' Convert.ToInt32 rounds doubles to even (2.5 becomes 2). Values below 20,
                ' negatives included, go to SwitchToByIndex; 20 or more fall through to the final
                ' CStr fallback, so 25 is searched as the URL fragment "25".
                Dim idx As Integer = Convert.ToInt32(identifier)
                ' 如果索引值小于 20，当作索引切换
                If idx < 20 Then
                    Return SwitchToByIndex(idx)
                End If
            End If

            ' 字符串类型
            If TypeOf identifier Is String Then
                ' Only identifier is read; the optional second parameter plays no part in the
                ' matching.
                Dim s As String = CStr(identifier).Trim()

                ' URL 形式
                If s.StartsWith("http://") OrElse s.StartsWith("https://") Then
                    Return SwitchToByUrl(s)
                End If

                ' 32位ID的特征：包含横杠的长串
                If s.Contains("-") AndAlso s.Length >= 32 Then
                    Return ActivateTarget(s)
                End If

                ' 先尝试当作URL
                If SwitchToByUrl(s) Then Return True

                ' 再尝试当作标题
                Return SwitchToByTitle(s)
            End If

            ' Window 对象
            If TypeOf identifier Is Window Then
                Return ActivateTarget(CType(identifier, Window).Id)
            End If

            ' 无法推断类型，尝试转为字符串再试URL
            Return SwitchToByUrl(CStr(identifier).Trim())
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>按索引切换（0 = 第一个窗口）</summary>
    Public Function SwitchToByIndex(index As Integer, Optional index_0当前页面_1上一页面_2及后表示更久远页面 As String = "") As Boolean Implements IWindows.SwitchToByIndex
        Try
            ' GetAllTargets(True) already keeps only pages, so the loop below copies every entry
            ' and the index follows title order.
            Dim targets As JArray = GetAllTargets(True)
            Dim pageTargets As New List(Of JObject)

            ' 只保留 page 类型的可见 target，不包含 background_page / service_worker / webview
            ' index=0: 当前页面, =1: 上一页面, >=2: 更久远
            For Each t In targets
                Dim type As String = If(t("type") IsNot Nothing, t("type").ToString(), "")
                If type = "page" Then
                    pageTargets.Add(CType(t, JObject))
                End If
            Next

            ' An out-of-range index returns False without activating anything.
            If index >= 0 AndAlso index < pageTargets.Count Then
                Dim tid As String = pageTargets(index)("id")?.ToString()
                If Not String.IsNullOrEmpty(tid) Then
                    Return ActivateTarget(tid)
                End If
            Else
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>按标题切换</summary>
    Public Function SwitchToByTitle(titlePattern As String, Optional partialMatch As Boolean = True) As Boolean Implements IWindows.SwitchToByTitle
        Try
            Dim targets As JArray = GetAllTargets(True)
            ' The first match in title order wins: the pattern "mail" against titles "Gmail" and
            ' "Hotmail" picks "Gmail". An empty pattern matches at position 0 in every title, so
            ' the first page is chosen.
            For Each win In targets
                Dim title As String = If(win("title") IsNot Nothing, win("title").ToString(), "")
                Dim matched As Boolean = False
                If partialMatch Then
                    matched = (title.IndexOf(titlePattern, StringComparison.OrdinalIgnoreCase) >= 0)
                Else
                    matched = String.Equals(title, titlePattern, StringComparison.OrdinalIgnoreCase)
                End If
                If matched Then
                    Dim tid As String = win("id")?.ToString()
                    If Not String.IsNullOrEmpty(tid) Then Return ActivateTarget(tid)
                End If
            Next
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>按 URL 切换</summary>
    Public Function SwitchToByUrl(urlPattern As String, Optional partialMatch As Boolean = True) As Boolean Implements IWindows.SwitchToByUrl
        Try
            Dim targets As JArray = GetAllTargets(True)
            For Each win In targets
                Dim url As String = If(win("url") IsNot Nothing, win("url").ToString(), "")
                Dim matched As Boolean = False
                If partialMatch Then
                    ' Matching works as in SwitchToByTitle: a case-insensitive substring test, or
                    ' exact equality ignoring case when partialMatch is False.
                    matched = (url.IndexOf(urlPattern, StringComparison.OrdinalIgnoreCase) >= 0)
                Else
                    matched = String.Equals(url, urlPattern, StringComparison.OrdinalIgnoreCase)
                End If
                If matched Then
                    Dim tid As String = win("id")?.ToString()
                    If Not String.IsNullOrEmpty(tid) Then Return ActivateTarget(tid)
                End If
            Next
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' 激活指定 target（切换/聚焦到该标签页）
    ''' 通过 HTTP /json/activate/{targetId} 实现真正的切页
    ''' </summary>
    Private Function ActivateTarget(targetId As String) As Boolean
        Try
            ' 从当前连接信息提取端口，不硬编码 9222
            Dim port As Integer = 0
            Try
                Dim connInfo As String = _cdp.ConnectionInfo()
                ' Reads the number that follows the "端口:" label up to the next comma, so "端口:
                ' 9333, ..." gives 9333. With no comma after the label, or text that fails to
                ' parse, port stays 0.
                Dim portIdx = connInfo.IndexOf("端口:")
                If portIdx >= 0 Then
                    Dim endIdx = connInfo.IndexOf(",", portIdx)
                    If endIdx > portIdx Then
                        Dim portStr = connInfo.Substring(portIdx + 3, endIdx - portIdx - 3).Trim()
                        Integer.TryParse(portStr, port)
                    End If
                End If
            Catch
            End Try

            ' Port resolution order: the value from ConnectionInfo, then the configured Port, then
            ' 9222.
            If port = 0 Then port = _cdp.Port
            If port = 0 Then port = 9222
            ' HTTP GET /json/activate/{targetId} — Chrome 会激活对应标签页
            Dim activateUrl As String = $"http://127.0.0.1:{port}/json/activate/{targetId}"
            Using hc As New HttpClient()
                hc.Timeout = TimeSpan.FromSeconds(5)
                ' Blocks on .Result with a 5-second timeout; a timeout or refused connection
                ' throws and ends as False.
                Dim resp = hc.GetAsync(activateUrl).Result
                ' The connection is retargeted only after the browser accepts the activation, and
                ' the pending target id is stored before Connect is called with the resolved port.
                If resp.IsSuccessStatusCode Then
                    ' 设置待连接 targetId
                    _cdp._pendingTargetId = targetId
                    ' 使用 Connect() 传递正确的 port（发现的或配置的）
                    _cdp.Connect(True, port, 0)
                    Return True
                End If
            End Using
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>关闭指定窗口</summary>
    Public Function Close(windowId As String) As Boolean Implements IWindows.Close
        Try
            Dim closeArgs As New JObject()
            closeArgs("targetId") = windowId
            ' Closing goes over the socket rather than the HTTP endpoint; any non-Nothing reply
            ' within 5000 ms counts as success.
            Dim result As JObject = _cdp.SendCommandSync("Target.closeTarget", closeArgs, 5000)
            Return (result IsNot Nothing)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>关闭所有窗口，仅保留指定窗口</summary>
    Public Function CloseAllExcept(windowId As String) As Boolean Implements IWindows.CloseAllExcept
        Try
            Dim targets As JArray = GetAllTargets(True)
            For Each t In targets
                Dim tid As String = t("id")?.ToString()
                ' Only visible pages are closed, and the id comparison is case-sensitive, unlike
                ' Exists. True is returned even when individual Close calls fail, because their
                ' results are ignored.
                If Not String.IsNullOrEmpty(tid) AndAlso tid <> windowId Then
                    Close(tid)
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 新标签页（通过 window.open 在页面内创建新窗口）
    ''' </summary>
    Public Function NewWindow(Optional url As String = "") As IWindow Implements IWindows.NewWindow
        Try
            ' Takes a snapshot of the existing ids so the new page can be recognised by difference
            ' afterwards.
            Dim knownIds As New HashSet(Of String)
            For Each kt In GetAllTargets(True)
                Dim kid As String = kt("id")?.ToString()
                If kid IsNot Nothing Then knownIds.Add(kid)
            Next
            ' JsonConvert.ToString emits a quoted, escaped JavaScript string literal, so the URL
            ' is passed as a single string argument; an empty url yields window.open("",
            ' '_blank').
            Dim script As String = String.Format("window.open({0}, '_blank');", JsonConvert.ToString(url))
            _cdp.ExecuteScript(script, Nothing, 15000, False)

            ' 等待新页面被浏览器初始化
            System.Threading.Thread.Sleep(500)

            ' 刷新列表，找到刚打开的新 target
            Dim targets As JArray = GetAllTargets(True)
            ' After the fixed 500 ms pause, the first id missing from the snapshot is returned; a
            ' page that appears later is not detected.
            For Each nt In targets
                Dim nid As String = nt("id")?.ToString()
                If Not String.IsNullOrEmpty(nid) AndAlso Not knownIds.Contains(nid) Then
                    Return New Window(_cdp, nid)
                End If
            Next
            ' Fallback: the last entry of the title-sorted list, which can be a page that already
            ' existed rather than the new one.
            If targets.Count > 0 Then
                Dim newTarget As JToken = targets(targets.Count - 1) ' 取最后一个
                Dim tid As String = newTarget("id")?.ToString()
                If Not String.IsNullOrEmpty(tid) Then
                    Return New Window(_cdp, tid)
                End If
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>判断指定 ID 的窗口是否存在</summary>
    Public Function Exists(handle As String) As Boolean Implements IWindows.Exists
        Try
            If String.IsNullOrEmpty(handle) Then Return False
            ' Uses the unfiltered list so internal and background targets count as existing; ids
            ' are compared ignoring case.
            Dim targets As JArray = GetAllTargets(False) ' 不过滤
            For Each win In targets
                Dim tid As String = win("id")?.ToString()
                If Not tid Is Nothing AndAlso String.Equals(tid, handle, StringComparison.OrdinalIgnoreCase) Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>获取所有可见窗口 ID 列表</summary>
    Public Function GetHandles() As Object Implements IWindows.GetHandles
        Try
            Dim targets As JArray = GetAllTargets(True)
            ' Declaring with an upper bound of Count - 1 gives an empty array when no targets
            ' exist; the String() is returned as Object for COM callers.
            Dim result(targets.Count - 1) As String
            For i As Integer = 0 To targets.Count - 1
                Dim tid As String = targets(i)("id")?.ToString()
                If Not tid Is Nothing Then
                    result(i) = tid
                Else
                    result(i) = ""
                End If
            Next
            Return result
        Catch ex As Exception
            Return New String() {}
        End Try
    End Function

    ''' <summary>列出所有可见窗口的详细信息（标题、URL、ID等）</summary>
    ''' <param name="visibleOnly">是否只返回可见窗口，默认为 True</param>
    Function ListAll(Optional visibleOnly As Boolean = True) As String Implements IWindows.ListAll
        Try
            Dim targets As JArray = GetAllTargets(visibleOnly)
            Dim sb As New System.Text.StringBuilder()
            sb.AppendLine($"[{targets.Count} 个窗口/标签页]{If(visibleOnly, "", "（含后台页面）")}")
            sb.AppendLine("索引 | ID | 类型 | 标题 | URL")
            sb.AppendLine("-----|----|------|------|-----")
            For i As Integer = 0 To targets.Count - 1
                Dim t As JToken = targets(i)
                Dim id As JToken = t("id")
                Dim title As JToken = t("title")
                Dim url As JToken = t("url")
                Dim type As JToken = t("type")
                Dim idStr As String = ""
                If Not id Is Nothing Then
                    idStr = id.ToString()
                    ' Ids are shortened to 8 characters plus "..." so the table columns stay
                    ' aligned.
                    If idStr.Length > 8 Then
                        idStr = idStr.Substring(0, 8) & "..."
                    End If
                End If
                Dim typeStr As String = If(Not type Is Nothing, type.ToString(), "unknown")
                Dim titleStr As String = "(无标题)"
                If Not title Is Nothing Then
                    titleStr = title.ToString()
                End If
                Dim urlStr As String = "(无URL)"
                If Not url Is Nothing Then
                    urlStr = url.ToString()
                End If
                ' 截断过长的字符串
                If titleStr.Length > 25 Then
                    titleStr = titleStr.Substring(0, 22) & "..."
                End If
                If urlStr.Length > 35 Then
                    urlStr = urlStr.Substring(0, 32) & "..."
                End If
                ' Alignment specifiers pad each column: index right-aligned to 4, id to 8, type to
                ' 6, title to 25.
                sb.AppendLine($"{i,4} | {idStr,-8} | {typeStr,-6} | {titleStr,-25} | {urlStr}")
            Next
            Return sb.ToString()
        Catch ex As Exception
            ' On failure the error message is returned as the listing text instead of raising an
            ' exception.
            Return $"获取列表失败: {ex.Message}"
        End Try
    End Function

End Class
End Namespace
