' Turns a user's page choice into a target URL and a sidebar title, then handles tab closing,
' cookie clearing, a worksheet fill helper and reading of health replies. SwResolveInput is the
' entry point: a 1–3 digit number goes through ResolveIndexChain (built-in index table, then
' DeclarationCategory, then SwUrlMapping), a full http(s) URL passes as is, and other text is
' marked as a keyword. The page-name dictionary and the index table are Shared, so registrations
' from any instance affect every instance. Both are filled lazily under a lock on first use.
Imports System.Net.Http
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq
Imports VelreDex.DictionaryCOM

Namespace CDPWebSocket
Partial Public Class CDPWebSocket

    '  报关相关页面的"页名 → URL"映射；首次访问时由 SwModuleUrlDict 建立，运行期可用 AddSwModuleUrl 追加。

    '  免登录入口页的 URL 前缀

    '  序号 → [URL, 标题]

    '  序号 → UrlCategory 登录兜底时使用的标题

    '  清空第 3 行起的旧数据区，再把二维数组中的非空单元格以文本格式写回（自第 3 行第 1 列起）。
    Private Shared Function SwTrFillArea(ws As Object, arr As Object, cols As Integer, ByRef shape As String) As Integer
        ' shape is cleared first so that a Nothing input returns 0 with an empty shape, unlike
        ' DBNull or Missing, which get a label.
        shape = ""

        Dim ur As Object = ws.UsedRange

        ' This is the last used row despite its name, so rows 3 down to that row are cleared
        ' across the first cols columns before any new data is written.
        Dim firstDataRow As Integer = ur.Row + ur.Rows.Count - 1
        If firstDataRow >= 3 Then
            '  第1行：菜单标题
            '  第2行：数据表头
            With ws.Range(ws.Cells(3, 1), ws.Cells(firstDataRow, cols))
                .ClearContents()
            End With
        End If

        ' Clearing runs before these checks, so an empty or invalid array still leaves the data
        ' area blank; -1 marks a non-array or non-2D input, and 0 means nothing was written.
        If arr Is Nothing Then Return 0
        If TypeOf arr Is DBNull Then shape = "DBNull(空)" : Return 0
        If TypeOf arr Is Missing Then shape = "Missing(空)" : Return 0

        Dim a As Array = TryCast(arr, Array)
        If a Is Nothing Then shape = "非数组" : Return -1
        If a.Rank <> 2 Then shape = "Rank=" & a.Rank.ToString() : Return -1

        Dim r1, r2, c1, c2 As Integer
        r1 = a.GetLowerBound(0) : r2 = a.GetUpperBound(0)
        c1 = a.GetLowerBound(1) : c2 = a.GetUpperBound(1)
        ' For example, bounds 1..2 and 1..3 give "2D[1..2,1..3]" and a 2×3 block written to rows
        ' 3–4, columns 1–3.
        shape = "2D[" & r1.ToString() & ".." & r2.ToString() & "," &
                c1.ToString() & ".." & c2.ToString() & "]"

        '  —— 按源数组形状新建二维数组
        Dim nr As Integer = r2 - r1 + 1
        Dim nc As Integer = c2 - c1 + 1
        Dim out(nr - 1, nc - 1) As Object
        Dim filled As Integer = 0
        For i As Integer = r1 To r2            '  源数组下界行写到目标数组第 1 行
            For j As Integer = c1 To c2
                ' Cells that are Nothing or only whitespace stay Nothing in out, so they write as
                ' blank and are not counted in filled.
                If a(i, j) IsNot Nothing Then
                    Dim t As String = CStr(a(i, j)).Trim()
                    If t <> "" Then
                        out(i - r1, j - c1) = t
                        filled += 1
                    End If
                End If
            Next
        Next

        With ws.Range(ws.Cells(3, 1), ws.Cells(2 + nr, nc))
            .NumberFormat = "@"     '  文本格式，避免编号被转数字
            .Value = out
        End With
        Return filled
    End Function

    ''' <summary>
    ''' A missing key and a JSON null both give ""; any other token is returned as its trimmed
    ''' string form.
    ''' </summary>
    Private Shared Function JStr(jo As JObject, key As String) As String
        If jo Is Nothing Then Return ""
        Dim t As JToken = jo(key)
        If t Is Nothing OrElse t.Type = JTokenType.Null Then Return ""
        Return t.ToString().Trim()
    End Function

    Private Shared Function RdV(rd As Dictionary(Of String, String), key As String) As String
        Dim v As String = Nothing
        ' A key stored with a Nothing value reads as "", the same as an absent key.
        If rd.TryGetValue(key, v) Then Return If(v, "")
        Return ""
    End Function

    '  报关目标页模块名 → 完整 URL 字典（延迟建立，默认只含货物申报条目）
    Private Shared Function SwModuleUrlDict() As System.Collections.Concurrent.ConcurrentDictionary(Of String, String)
        ' Double-checked locking: the fast path skips the lock once the dictionary exists, and the
        ' field is assigned only after all entries are in place, so readers never see a partly
        ' filled dictionary.
        If _swModuleUrls IsNot Nothing Then Return _swModuleUrls
        SyncLock _swModuleUrlLock
            If _swModuleUrls Is Nothing Then
                ' Keys compare case-insensitively, so "DEC001" and "dec001" find the same entry.
                Dim d As New System.Collections.Concurrent.ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                d("货物申报") = "https://swapp.singlewindow.cn/deskserver/sw/deskIndex?menu_id=dec001"
                d("报关") = d("货物申报")
                d("dec001") = d("货物申报")
                _swModuleUrls = d
            End If
        End SyncLock
        Return _swModuleUrls
    End Function

    Public Sub AddSwModuleUrl(moduleName As String, url As String) Implements ICDPWebSocket.AddSwModuleUrl
        ' Blank names or URLs are ignored; a name that is already present has its URL replaced.
        If String.IsNullOrWhiteSpace(moduleName) OrElse String.IsNullOrWhiteSpace(url) Then Return
        SwModuleUrlDict()(moduleName.Trim()) = url.Trim()
        DebugLog($"[AddSwModuleUrl] {moduleName.Trim()} 已登记")
    End Sub

    '  报关入口解析：默认货物申报
    Private Shared Function SwResolveBizUrl(bizUrl As String) As String
        ' Only a blank input is looked up; a non-blank one is returned trimmed and is not looked
        ' up in the dictionary.
        Dim result = (If(bizUrl, "")).Trim()
        If result = "" Then SwModuleUrlDict().TryGetValue("货物申报", result)
        Return result
    End Function

    '  目标 URL 是否属于免登录入口
    Private Shared Function SwIsNoLoginTarget(targetUrl As String) As Boolean
        ' The target is lower-cased but prefixes are compared as stored, so only prefixes written
        ' in lower case can match.
        Dim u = (If(targetUrl, "")).ToLower()
        If u = "" Then Return False
        For Each prefix As String In _swNoLoginUrlPrefixes
            If u.StartsWith(prefix) Then Return True
        Next
        Return False
    End Function

    '  首次使用时登记内置序号入口
    Private Shared Sub SwIndexEnsureInit()
        If _swIndexInited Then Return
        SyncLock _swIndexInitLock
            ' Rechecked inside the lock so that two threads racing past the first check fill the
            ' table only once.
            If _swIndexInited Then Return
            ' These writes overwrite keys 1, 18 and 25, so an entry added earlier with
            ' AddSwModuleIndex under one of those numbers is replaced when the first lookup
            ' triggers this init.
            _swIndexUrls(1) = {"https://swapp.singlewindow.cn/deskserver/sw/deskIndex?menu_id=dec001", "报关数据查询"}
            _swIndexUrls(18) = {"https://www.singlewindow.cn/#/", ""}
            _swIndexUrls(25) = {"http://query.customs.gov.cn/MNFTQ/MQuery.aspx", ""}
            _swIndexInited = True
        End SyncLock
    End Sub

    '  动态扩展数字序号映射
    Public Sub AddSwModuleIndex(No_url As Integer, url As String, Optional sidebarTitle As String = "") Implements ICDPWebSocket.AddSwModuleIndex
        ' Zero, negative numbers and blank URLs are ignored; a repeated number replaces the
        ' earlier URL and title.
        If No_url <= 0 OrElse String.IsNullOrWhiteSpace(url) Then Return
        _swIndexUrls(No_url) = {url.Trim(), If(sidebarTitle, "").Trim()}
        DebugLog($"[AddSwModuleIndex] No_url={No_url} 已登记: {url.Trim()}")
    End Sub

    '  [1] 序号 → 预设字典
    Private Shared Function SwResolveIndex(No_url As Integer, ByRef outUrl As String, ByRef outTitle As String) As Boolean
        outUrl = "" : outTitle = ""
        SwIndexEnsureInit()
        Dim v As String() = Nothing
        If No_url > 0 AndAlso _swIndexUrls.TryGetValue(No_url, v) AndAlso v IsNot Nothing Then
            outUrl = If(v(0), "") : outTitle = If(v(1), "")
            ' An entry counts as a hit only if its URL is non-empty; an empty title is allowed, as
            ' in entries 18 and 25.
            Return outUrl <> ""
        End If
        Return False
    End Function

    '  [2] 序号 → DeclarationCategory 登录表
    Private Function SwDeclCatResolveIndex(idxNo As Integer, ByRef outUrl As String, ByRef outTitle As String) As Boolean
        ' Only numbers that are defined values of the enum are tried, so an undefined number never
        ' reaches GetDeclarationUrl.
        If Not [Enum].IsDefined(GetType(DeclarationCategory), idxNo) Then Return False
        Dim cat = CType(idxNo, DeclarationCategory)
        Dim u As String = ""
        Try
            u = New SwUrlMapping().GetDeclarationUrl(cat, Region.Standard, False)
        Catch ex As Exception
            DebugLog($"[SwDeclCatResolveIndex] GetDeclarationUrl 异常(编号{idxNo}): {ex.Message}") : Return False
        End Try
        ' Only desk-index URLs carrying a menu_id are accepted; any other URL makes this step a
        ' miss, so the chain moves on.
        If String.IsNullOrEmpty(u) OrElse Not u.Contains("/deskserver/sw/deskIndex?menu_id=") Then Return False
        outUrl = u
        ' The title lookup is a second call with the flag set to True, and its failure is
        ' swallowed: the URL still counts as a hit, with an empty title.
        If outTitle = "" Then
            Try
                outTitle = New SwUrlMapping().GetDeclarationUrl(cat, Region.Standard, True)
            Catch
            End Try
        End If
        Return True
    End Function

    '  [3] 序号 → SwUrlMapping 登录表（UrlCategory 兜底）
    Private Function SwUrlCatResolveIndex(idxNo As Integer, ByRef outUrl As String, ByRef outTitle As String) As Boolean
        Try
            Dim m = New SwUrlMapping().SwUrlOp(idxNo, Nothing, Nothing)
            Dim s As String = If(TypeOf m Is String, CStr(m), "")
            ' Only a String result counts; strings that start with "=" or lack the desk-index
            ' menu_id path are misses, not errors.
            If String.IsNullOrEmpty(s) OrElse s.StartsWith("=") Then Return False
            If Not s.Contains("/deskserver/sw/deskIndex?menu_id=") Then Return False
            outUrl = s
            Dim t As String = Nothing
            ' The title comes only from the local index-to-title table and only fills an empty
            ' outTitle.
            If _swUrlCatIndexTitles.TryGetValue(idxNo, t) Then If outTitle = "" Then outTitle = t
            Return True
        Catch ex As Exception
            DebugLog($"[SwUrlCatResolveIndex] SwUrlMapping 查询异常(编号{idxNo}): {ex.Message}") : Return False
        End Try
    End Function

    '  解析链：[1] 预设字典 → [2] DeclarationCategory → [3] SwUrlMapping；都未命中返回 False（由调用方回落默认 dec001）。
    Private Function ResolveIndexChain(idxNo As Integer, ByRef outUrl As String, ByRef outTitle As String) As Boolean
        If idxNo <= 0 Then Return False
        ' u and t are reset by each resolver, and outTitle is written only when empty, so a title
        ' the caller passed in always wins over a table title.
        Dim u As String = "", t As String = ""
        If SwResolveIndex(idxNo, u, t) Then
            outUrl = u : If outTitle = "" Then outTitle = t
            Return True
        End If
        If SwDeclCatResolveIndex(idxNo, u, t) Then
            outUrl = u : If outTitle = "" Then outTitle = t
            DebugLog($"[SwResolveInput] 序号{idxNo} 经 DeclarationCategory 登录表解析: {u} [{t}]")
            Return True
        End If
        If SwUrlCatResolveIndex(idxNo, u, t) Then
            outUrl = u : If outTitle = "" Then outTitle = t
            DebugLog($"[SwResolveInput] 序号{idxNo} 经 UrlCategory 登录兜底解析: {u}")
            Return True
        End If
        ' No message is logged for number 1, since a miss there is expected to end in the same
        ' default page.
        If idxNo <> 1 Then DebugLog($"[SwResolveInput] 序号{idxNo} 未登记且 SwUrlMapping 未收录登录页，回落默认 dec001")
        Return False
    End Function

    ' 由 URL 中的 menu_id 反查 DeclarationCategory，取 GetDeclarationUrl(cat, Standard, True)
    ' 返回的目标页面标题；无 menu_id 或反查不到 → 返回空串（由调用方兜底）。
    Private Function SwDefaultTitleByUrl(targetUrl As String) As String
        Try
            If String.IsNullOrEmpty(targetUrl) Then Return ""
            ' The capture stops at & or #, so "…?menu_id=dec001#top" yields "dec001".
            Dim m = Regex.Match(targetUrl, "[?&]menu_id=([^&#]+)", RegexOptions.IgnoreCase)
            If Not m.Success Then Return ""
            Dim wantMenu = m.Groups(1).Value.Trim()
            If wantMenu = "" Then Return ""
            Dim mapper = New SwUrlMapping()
            ' Every enum value is tried in order, and the first category with the same menu_id
            ' (compared case-insensitively) and a non-empty title wins; categories whose lookup
            ' throws are skipped.
            For Each cat As DeclarationCategory In [Enum].GetValues(GetType(DeclarationCategory))
                Dim u As String = ""
                Try
                    u = mapper.GetDeclarationUrl(cat, Region.Standard, False)
                Catch
                    Continue For
                End Try
                Dim mu = Regex.Match(u, "[?&]menu_id=([^&#]+)", RegexOptions.IgnoreCase)
                If mu.Success AndAlso String.Equals(mu.Groups(1).Value.Trim(), wantMenu, StringComparison.OrdinalIgnoreCase) Then
                    Dim tt As String = ""
                    Try
                        tt = mapper.GetDeclarationUrl(cat, Region.Standard, True)
                    Catch
                    End Try
                    If Not String.IsNullOrEmpty(tt) Then Return tt
                End If
            Next
            Return ""
        Catch ex As Exception
            DebugLog($"[SwDefaultTitleByUrl] 异常: {ex.Message}") : Return ""
        End Try
    End Function

    '  [1] 序号 → 解析链；完整 URL 直接使用；其它按关键字; [2] No_url 序号兜底; [3] 默认货物申报。
    Private Function SwResolveInput(rawInput As String, No_url As Integer, ByRef outUrl As String, ByRef outTitle As String, ByRef isKeyword As Boolean) As Boolean
        ' outTitle is not reset, so a non-empty title from the caller survives every branch below.
        outUrl = "" : isKeyword = False
        Dim s = (If(rawInput, "")).Trim()
        ' Only 1–3 digits count as an index: "18" goes through the chain, while "1234" is treated
        ' as a keyword; "0" parses to 0, which the chain rejects.
        If s <> "" AndAlso Regex.IsMatch(s, "^\d{1,3}$") Then
            Dim n As Integer = 0
            Integer.TryParse(s, n)
            If ResolveIndexChain(n, outUrl, outTitle) Then Return True
            ' A failed numeric lookup falls through to the No_url fallback instead of being
            ' treated as a keyword.
            outUrl = ""
        ElseIf s <> "" AndAlso (s.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse s.StartsWith("https://", StringComparison.OrdinalIgnoreCase)) Then
            outUrl = s : Return True  '  完整URL直接交CDP
        ElseIf s <> "" Then
            outUrl = s : isKeyword = True : Return True  '  关键字交系统功能模块匹配
        End If
        '  未命中 → 按 No_url 序号解析；仍无 → dec001
        If outUrl = "" AndAlso No_url > 0 Then
            If ResolveIndexChain(No_url, outUrl, outTitle) Then Return True
        End If
        If outUrl = "" Then
            Dim u = SwResolveBizUrl("")
            If u = "" Then Return False
            outUrl = u
            ' The default title is applied only when neither the chain nor the caller supplied
            ' one.
            If outTitle = "" Then outTitle = "报关数据查询"
        End If
        Return True
    End Function

    Public Function CloseCurrentTab() As Boolean Implements ICDPWebSocket.CloseCurrentTab
        Dim targetId = _targetId
        ' The port is the current port if set, else the configured port, else 9222, the usual
        ' DevTools port.
        Dim port = If(_currentPort = 0, (If(_port = 0, 9222, _port)), _currentPort)

        ' 优先走 CDP 关闭
        If IsConnected("") AndAlso Not String.IsNullOrEmpty(targetId) Then
            Try
                ' Any non-Nothing reply is taken as success, and the internal connection is
                ' dropped because the tab it was bound to is gone.
                Dim resp = SendCommandSync("Target.closeTarget", New JObject From {{"targetId", targetId}}, 3000)
                If resp IsNot Nothing Then
                    ' 关闭成功，主动断开内部连接状态
                    DisconnectInternal()
                    DebugLog("[CloseCurrentTab] CDP 关闭成功")
                    Return True
                End If
            Catch ex As Exception
                DebugLog($"[CloseCurrentTab] Target.closeTarget 失败: {ex.Message}")
            End Try
        End If

        ' 先探端口：无监听说明浏览器已关，无页可关，避免 HTTP 请求卡到超时。
        If Not IsPortReady(port, 300) Then
            DebugLog("[CloseCurrentTab] 端口无监听（浏览器已关）→ 无页可关，跳过 HTTP 兜底")
            Return False
        End If

        ' 兜底：走 HTTP close
        Try
            ' 优先用存储的 targetId，否则按 URL 找系统相关标签
            If String.IsNullOrEmpty(targetId) Then
                ' With no stored id, the first tab of type "page" whose URL contains either
                ' checked substring is chosen; the list is passed through FilterTabSearch before
                ' parsing.
                Dim listJson = _httpClient.GetStringAsync($"http://127.0.0.1:{port}/json/list").Result
                Dim tabs = JArray.Parse(FilterTabSearch(listJson))
                For Each tab As JObject In tabs
                    Dim tabType = If(tab("type") IsNot Nothing, tab("type").ToString(), "")
                    Dim tabUrl = If(tab("url") IsNot Nothing, tab("url").ToString(), "").ToLower()
                    If tabType = "page" AndAlso (tabUrl.Contains("singlewindow") OrElse tabUrl.Contains("chrome-error")) Then
                        targetId = If(tab("id") IsNot Nothing, tab("id").ToString(), "")
                        Exit For
                    End If
                Next
            End If

            If Not String.IsNullOrEmpty(targetId) Then
                ' .Result blocks the calling thread; only a success status counts as closed, and
                ' any exception ends in the False return below.
                Dim closeResp = _httpClient.GetAsync($"http://127.0.0.1:{port}/json/close/{targetId}").Result
                If closeResp.IsSuccessStatusCode Then
                    ' Tab 已销毁，WS 内部连接同步断开
                    DisconnectInternal()
                    DebugLog($"[CloseCurrentTab] HTTP 关闭成功: {targetId.Substring(0, 8)}...")
                    Return True
                End If
            End If
        Catch ex As Exception
            DebugLog($"[CloseCurrentTab] HTTP 兜底失败: {ex.Message}")
        End Try

        Return False
    End Function

    Public Function ClearBrowserCookies() As Boolean Implements ICDPWebSocket.ClearBrowserCookies
        Try
            ' Without a live session this returns False instead of throwing, so callers in the
            ' re-login flow can continue.
            If Not IsConnected("") Then
                DebugLog("[ClearBrowserCookies] 无 CDP 会话，跳过（不阻断重登流程）")
                Return False
            End If
            ' Network monitoring is set up before the clear command is sent; a Nothing reply after
            ' the 3000 ms wait counts as failure.
            EnsureNetworkMonitoring()
            Dim resp = SendCommandSync("Network.clearBrowserCookies", New JObject(), 3000)
            DebugLog($"[ClearBrowserCookies] {If(resp IsNot Nothing, "成功", "失败")}")
            Return resp IsNot Nothing
        Catch ex As Exception
            DebugLog($"[ClearBrowserCookies] 异常: {ex.Message}")
            Return False
        End Try
    End Function

    Private Shared Function HealthCode(h As IDictionaryCOM) As Integer
        Try
            Dim c As Integer = 0
            ' A Nothing dictionary, a missing or non-integer "code", or an exception from the
            ' indexer all give 4.
            If h IsNot Nothing AndAlso Integer.TryParse(Convert.ToString(h("code")), c) Then Return c
        Catch
        End Try
        Return 4
    End Function

    Private Shared Function HealthIsBiz(h As IDictionaryCOM) As Boolean
        Try
            Dim b As Boolean = False
            ' Only a value whose text parses as a Boolean, such as "True" or "true", gives True;
            ' anything else gives False.
            If h IsNot Nothing Then Boolean.TryParse(Convert.ToString(h("isBusinessPage")), b)
            Return b
        Catch
            Return False
        End Try
    End Function

    ' 健康端响应：窗口仍指向目标 URL（前缀匹配或规整后相同均算命中）
    Private Function HealthOnTarget(h As IDictionaryCOM, targetUrl As String) As Boolean
        Try
            Dim gu As String = If(h IsNot Nothing, Convert.ToString(h("url")), "")
            If gu = "" OrElse targetUrl = "" Then Return False
            ' Checks run from cheapest to costliest: an exact match or one with a trailing "#",
            ' then a case-insensitive prefix (so "…menu_id=dec001&x=1" matches "…menu_id=dec001"),
            ' and last NormalizeUrl on both sides.
            If gu = targetUrl OrElse gu = (targetUrl & "#") Then Return True
            If gu.StartsWith(targetUrl, StringComparison.OrdinalIgnoreCase) Then Return True

            Return NormalizeUrl(gu).Equals(NormalizeUrl(targetUrl), StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

End Class
End Namespace
