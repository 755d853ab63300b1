''' <summary>
''' 官方下载桶（对象存储）客户端：列桶（list-type=2 的 ListBucketResult XML）、下载文件、整理下载清单。
''' 桶地址默认 XxConstants.OBS_BUCKET_URL；quabeNor.exe.config 的 appSettings「ObsBucketUrl」可改指他处。
''' </summary>
Module ObsClient

    ''' <summary>桶内一个文件</summary>
    Public Class ObsItem
        Public Property Key As String
        Public Property FileName As String
        Public Property Size As Long
        Public Property LastModified As DateTime
        Public Property Url As String
        Public ReadOnly Property SizeMB As Double
            Get
                Return Size / 1024.0 / 1024.0
            End Get
        End Property
    End Class

    ''' <summary>下载响应（Content 为响应体；用毕 Dispose）</summary>
    Public Class DownloadResponse
        Implements IDisposable
        Private ReadOnly _resp As Net.Http.HttpResponseMessage
        Public Sub New(resp As Net.Http.HttpResponseMessage)
            _resp = resp
        End Sub
        Public ReadOnly Property Content As Net.Http.HttpContent
            Get
                Return If(_resp Is Nothing, Nothing, _resp.Content)
            End Get
        End Property
        Public Sub Dispose() Implements IDisposable.Dispose
            If _resp IsNot Nothing Then _resp.Dispose()
        End Sub
    End Class

    Public BucketUrl As String = If(Configuration.ConfigurationManager.AppSettings("ObsBucketUrl"), OBS_BUCKET_URL)
    Private ReadOnly _http As New Net.Http.HttpClient() With {.Timeout = TimeSpan.FromMinutes(30)}

    Public Sub EnableTls12()
        Net.ServicePointManager.SecurityProtocol = Net.ServicePointManager.SecurityProtocol Or Net.SecurityProtocolType.Tls12
    End Sub

    ''' <summary>列出桶内全部文件（按续传标记翻页）；网络/格式错误抛异常</summary>
    Public Function GetObsBucketList() As List(Of ObsItem)
        Dim list As New List(Of ObsItem)
        Dim baseUrl As String = BucketUrl.TrimEnd("/"c) & "/"
        Dim token As String = ""
        Do
            Dim url As String = If(baseUrl = OBS_BUCKET_URL, OBS_LIST_URL, baseUrl & "?list-type=2")
            If token <> "" Then url &= "&continuation-token=" & Uri.EscapeDataString(token)
            Dim xml As String = _http.GetStringAsync(url).Result
            Dim doc As XDocument = XDocument.Parse(xml)
            For Each c In doc.Root.Elements().Where(Function(x) x.Name.LocalName = "Contents")
                Dim key As String = c.Elements().Where(Function(x) x.Name.LocalName = "Key").Select(Function(x) x.Value).FirstOrDefault()
                If String.IsNullOrEmpty(key) OrElse key.EndsWith("/") Then Continue For
                Dim it As New ObsItem With {.Key = key, .FileName = key.Substring(key.LastIndexOf("/"c) + 1), .Url = baseUrl & String.Join("/", key.Split("/"c).Select(Function(s) Uri.EscapeDataString(s)))}
                Dim sz As Long
                If Long.TryParse(c.Elements().Where(Function(x) x.Name.LocalName = "Size").Select(Function(x) x.Value).FirstOrDefault(), sz) Then it.Size = sz
                Dim lm As DateTime
                If DateTime.TryParse(c.Elements().Where(Function(x) x.Name.LocalName = "LastModified").Select(Function(x) x.Value).FirstOrDefault(), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal, lm) Then it.LastModified = lm
                list.Add(it)
            Next
            Dim truncated As Boolean = doc.Root.Elements().Any(Function(x) x.Name.LocalName = "IsTruncated" AndAlso x.Value.Trim().ToLower() = "true")
            token = doc.Root.Elements().Where(Function(x) x.Name.LocalName = "NextContinuationToken").Select(Function(x) x.Value).FirstOrDefault()
            If Not truncated OrElse String.IsNullOrEmpty(token) Then Exit Do
        Loop
        Return list
    End Function

    ''' <summary>GET 一个地址，响应头到达即返回（不成功的状态码返回 Nothing）</summary>
    Public Function DownloadStream(url As String) As DownloadResponse
        Dim resp As Net.Http.HttpResponseMessage = _http.GetAsync(url, Net.Http.HttpCompletionOption.ResponseHeadersRead).Result
        If Not resp.IsSuccessStatusCode Then
            resp.Dispose()
            Return Nothing
        End If
        Return New DownloadResponse(resp)
    End Function

    ''' <summary>下载桶内文件到 targetPath（先写 .part 再改名）；失败再试 retries 次。返回是否成功</summary>
    Public Function DownloadObsFile(item As ObsItem, targetPath As String, retries As Integer) As Boolean
        For attempt As Integer = 0 To Math.Max(0, retries)
            Dim part As String = targetPath & ".part"
            Try
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(targetPath))
                Using r = DownloadStream(item.Url)
                    If r Is Nothing Then Continue For
                    Using s = r.Content.ReadAsStreamAsync().Result, fs As New IO.FileStream(part, IO.FileMode.Create, IO.FileAccess.Write)
                        s.CopyTo(fs)
                    End Using
                End Using
                If item.Size > 0 AndAlso New IO.FileInfo(part).Length <> item.Size Then Continue For
                If IO.File.Exists(targetPath) Then IO.File.Delete(targetPath)
                IO.File.Move(part, targetPath)
                Return True
            Catch ex As Exception
                XxMaintain.XxLog.Invoke("[下载] " & item.FileName & " 第 " & (attempt + 1) & " 次失败：" & ex.Message)
            Finally
                Try
                    If IO.File.Exists(part) Then IO.File.Delete(part)
                Catch
                End Try
            End Try
        Next
        Return False
    End Function

    ''' <summary>下载列表：去掉含过滤词的文件；安装文件在前、工作簿（.xls*）在后，各按官方文件表序号、再按名称排列</summary>
    Public Function BuildDownloadList(all As List(Of ObsItem)) As List(Of ObsItem)
        If all Is Nothing Then Return New List(Of ObsItem)
        Dim rank As Func(Of ObsItem, Integer) = Function(x)
                                                      For Each kv In FileKeyTable
                                                          If x.FileName.IndexOf(kv.Value, StringComparison.OrdinalIgnoreCase) >= 0 Then Return kv.Key
                                                      Next
                                                      Return Integer.MaxValue
                                                  End Function
        Return all.Where(Function(x) Not DownloadFilterWords.Any(Function(w) x.FileName.IndexOf(w, StringComparison.OrdinalIgnoreCase) >= 0)) _
                  .OrderBy(Function(x) If(x.FileName.ToLower().Contains(".xls"), 1, 0)) _
                  .ThenBy(rank) _
                  .ThenBy(Function(x) x.FileName, StringComparer.Ordinal).ToList()
    End Function

End Module
