Imports System.IO
Imports System.Net.Http
Imports System.Threading
Imports Newtonsoft.Json.Linq

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

    ''' <summary>
    ''' PreConnect 的后台体：需要时先确保调试 Chrome 已运行，再建立连接；结束后清除"预建中"标记。
    ''' </summary>
    Private Sub PreConnect_Run(port As Integer, ensureChrome As Boolean)
        Try
            ' Chrome is started only when the port does not answer within 500 ms, so a browser
            ' that is already listening is reused rather than launched again.
            If ensureChrome AndAlso Not IsPortReady(port, 500) Then EnsureChromeRunning(port)
            If Connect(False, port, 0) Then
                DebugLog("PreConnect: 后台连接完成")
            Else
                DebugLog("PreConnect: 后台连接未成功")
            End If
        Catch ex As Exception
            DebugLog($"PreConnect: 后台连接异常 - {ex.Message}")
        Finally
            ' The flag is cleared in Finally under _preConnectLock, so a failed or throwing
            ' attempt still lets a later pre-connect run.
            SyncLock _preConnectLock
                _preConnecting = False
            End SyncLock
        End Try
    End Sub

    ''' <summary>
    ''' 读页面输入框的当前值：宿主给了 EmbedPageValue 时用它；勾选框/单选框返回 "1"/"0"，其它返回 value。
    ''' </summary>
    Private Function INPUT_(selector As String) As String
        ' When the host supplies EmbedPageValue, it replaces the page lookup entirely and the
        ' element branch below is never reached.
        If EmbedPageValue IsNot Nothing Then Return EmbedPageValue(selector)
        Dim e As IWebElement = FE(selector, "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
        If e Is Nothing Then Return ""
        Dim t As String = LCase(e.GetAttribute("type"))
        ' The checked state is read as a property rather than an attribute, so it reflects the
        ' current tick, and these inputs yield "1" or "0", never their value.
        If t = "checkbox" OrElse t = "radio" Then Return If(LCase(e.GetProperty("checked")) = "true", "1", "0")
        Return e.GetValue()
    End Function

    ''' <summary>
    ''' 以 HTTP GET 取文件字节（PDF 等）。useCookie 时带上浏览器对该网址的全部 Cookie（含 HttpOnly）与浏览器 UA。
    ''' 非 2xx、超时或异常返回 Nothing。
    ''' </summary>
    Private Function DownloadPdfBytesByHttp(url As String, useCookie As Boolean, timeoutMs As Integer) As Byte()
        Try
            If String.IsNullOrEmpty(url) Then Return Nothing
            Using req As New HttpRequestMessage(HttpMethod.Get, url)
                ' Cookies and the user agent are added only when useCookie is set and a connection
                ' exists; otherwise the request goes out without them.
                If useCookie AndAlso IsConnected("") Then
                    ' Network.getCookies for this URL returns the cookies the browser would send
                    ' to it, including HttpOnly ones that page script cannot read.
                    Dim rsp As JObject = SendCommandSync("Network.getCookies", New JObject From {{"urls", New JArray(url)}}, 5000)
                    Dim cookies As JArray = TryCast(rsp?.SelectToken("result.cookies"), JArray)
                    If cookies IsNot Nothing AndAlso cookies.Count > 0 Then
                        ' Cookies are joined as name=value pairs with "; " to form a single Cookie
                        ' header, and TryAddWithoutValidation sends values without header parsing.
                        req.Headers.TryAddWithoutValidation("Cookie", String.Join("; ", cookies.Select(Function(c) CStr(c("name")) & "=" & CStr(c("value")))))
                    End If
                    Dim ua As String = ExecuteScript("navigator.userAgent", Nothing, 3000, False)
                    If Not String.IsNullOrEmpty(ua) Then req.Headers.TryAddWithoutValidation("User-Agent", ua)
                End If
                ' A timeout of zero or less falls back to 60000 ms; for example, -1 gives 60000.
                Using cts As New CancellationTokenSource(If(timeoutMs > 0, timeoutMs, 60000))
                    Using resp As HttpResponseMessage = _httpClientLong.SendAsync(req, cts.Token).GetAwaiter().GetResult()
                        ' A non-2xx status returns Nothing, which DownloadAndMergePdfs logs as a
                        ' failed download and skips.
                        If Not resp.IsSuccessStatusCode Then
                            DebugLog($"[DownloadPdfBytesByHttp] HTTP {CInt(resp.StatusCode)}: {url}")
                            Return Nothing
                        End If
                        Return resp.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult()
                    End Using
                End Using
            End Using
        Catch ex As Exception
            DebugLog($"[DownloadPdfBytesByHttp] 异常: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 下载后内容校验：过短、HTML/XML/JSON 错误页，或 .pdf 文件头不是 %PDF- 均判失败，并删除已写入的错误文件。
    ''' </summary>
    Private Function ValidateDownloadedFile(filePath As String, bytes As Byte()) As Boolean
        Dim reason As String = ""
        ' Anything under 100 bytes fails, Nothing included; a 99-byte file is deleted.
        If bytes Is Nothing OrElse bytes.Length < 100 Then
            reason = "内容过短"
        Else
            ' At most 512 leading bytes are decoded, stripped of leading whitespace and
            ' lowercased, so both "<HTML" and "  {" count as error pages.
            Dim head As String = System.Text.Encoding.ASCII.GetString(bytes, 0, Math.Min(bytes.Length, 512)).TrimStart().ToLower()
            If head.StartsWith("<") OrElse head.StartsWith("{") Then
                reason = "内容为网页或接口报文"
            ElseIf filePath.ToLower().EndsWith(".pdf") AndAlso Not head.StartsWith("%pdf-") Then
                reason = "不是 PDF 文件"
            End If
        End If
        If reason = "" Then Return True
        DebugLog($"[ValidateDownloadedFile] {reason}: {filePath}")
        SafeDeleteFile(filePath)
        Return False
    End Function

    ''' <summary>删除文件，文件不存在或删除失败时静默。</summary>
    Private Sub SafeDeleteFile(filePath As String)
        Try
            ' An empty path or a missing file does nothing, and a delete failure is only logged,
            ' not rethrown.
            If Not String.IsNullOrEmpty(filePath) AndAlso File.Exists(filePath) Then File.Delete(filePath)
        Catch ex As Exception
            DebugLog($"[SafeDeleteFile] {filePath}: {ex.Message}")
        End Try
    End Sub

    ''' <summary>网址清单规整：去首尾空白与引号，丢弃空项。</summary>
    Private Function NormalizeUrlList(urls As List(Of String)) As List(Of String)
        Dim result As New List(Of String)()
        If urls Is Nothing Then Return result
        For Each u As String In urls
            Dim s As String = If(u, "").Trim().Trim(""""c, "'"c).Trim()
            If s <> "" Then result.Add(s)
        Next
        Return result
    End Function

End Class
End Namespace
