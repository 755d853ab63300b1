' Downloads a list of PDF URLs one at a time over HTTP, keeps only responses that begin with a PDF
' header, and merges their pages with iTextSharp into one file at savePath, optionally
' watermarking it afterwards. Failure at any merge stage deletes the partial output and returns
' False. Two other members drive a separate test path. SwSimFailSet records simulated failure
' codes and types in _simFailSet/_simFailTypes for later download calls to read. SwCacheLastFail
' copies a finished round's result dictionary into the _lastFail* fields and rebuilds the
' _lastRound* lists, so a later call can replay failed items.
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Text

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

    ''' <summary>
    ''' 下载目录下整理生成一个PDF文件
    ''' </summary>
    ''' <param name="urls">logNet JSON数组字符串或数组，建议用js_api jsons模式传参</param>
    ''' <param name="savePath">合并后PDF保存路径</param>
    ''' <param name="watermarkPdfPath">水印pdf路径，可为空</param>
    ''' <param name="useCookie">是否在请求中自动带上该Browser URL对应域名的浏览器Cookie</param>
    ''' <param name="timeoutMs">单个PDF下载超时，默认60000毫秒</param>
    ''' <param name="intervalMs">可选：每个PDF下载节奏间隔毫秒数，默认500</param>
    Public Function DownloadAndMergePdfs(urls As Object,
                                        savePath As String,
                                        Optional watermarkPdfPath As String = "",
                                        Optional useCookie As Object = True,
                                        Optional timeoutMs As Object = Nothing,
                                        Optional intervalMs As Object = Nothing) As Boolean Implements ICDPWebSocket.DownloadAndMergePdfs

        ' Each optional argument arrives as Object so callers may pass strings or numbers. A value
        ' that cannot be converted is logged and falls back to its default instead of aborting the
        ' call.
        Dim requestWithCookie As Boolean = True
        If useCookie IsNot Nothing Then
            Try
                requestWithCookie = Convert.ToBoolean(useCookie)
            Catch ex As Exception
                DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                requestWithCookie = True
            End Try
        End If

        ' The timeout is passed to DownloadPdfBytesByHttp unchanged, with no lower or upper clamp
        ' applied here.
        Dim requestTimeoutMs As Integer = 60000
        If timeoutMs IsNot Nothing Then
            Try
                requestTimeoutMs = Convert.ToInt32(timeoutMs)
            Catch ex As Exception
                DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                requestTimeoutMs = 60000
            End Try
        End If

        ' A negative interval is clamped to 0, which turns off the pause between downloads.
        Dim intervalMilliseconds As Integer = 500
        If intervalMs IsNot Nothing Then
            Try
                intervalMilliseconds = Convert.ToInt32(intervalMs)
                If intervalMilliseconds < 0 Then intervalMilliseconds = 0
            Catch ex As Exception
                DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                intervalMilliseconds = 500
            End Try
        End If

        Try
            ' The list is normalized before the count check, so input that normalizes to nothing
            ' returns False before any directory or file is touched.
            Dim urlList As List(Of String) = ParseUrlList(urls)
            urlList = NormalizeUrlList(urlList)
            If urlList.Count = 0 Then
                DebugLog("[DownloadAndMergePdfs] URL列表为空或解析失败")
                Return False
            End If

            DebugLog($"[DownloadAndMergePdfs] 解析到 {urlList.Count} 个URL，useCookie={requestWithCookie}, interval={intervalMilliseconds}ms")

            ' Only the parent folder is created. A bare file name has an empty directory part, so
            ' no directory is created.
            Dim saveDir As String = System.IO.Path.GetDirectoryName(savePath)
            If Not String.IsNullOrEmpty(saveDir) AndAlso Not IO.Directory.Exists(saveDir) Then
                IO.Directory.CreateDirectory(saveDir)
            End If

            ' Downloaded bytes are held in memory until every download has finished. Nothing is
            ' written to disk before the merge.
            Dim successfulStreams As New List(Of Byte())()

            For downloadIdx As Integer = 0 To urlList.Count - 1
                Dim url = urlList(downloadIdx)
                If String.IsNullOrEmpty(url) Then Continue For

                ' The first URL is never delayed. Example: three URLs at 500 ms means two waits,
                ' 1000 ms in total. An empty URL skipped earlier still counts toward the index, so
                ' the next URL still waits.
                If downloadIdx > 0 AndAlso intervalMilliseconds > 0 Then
                    DebugLog($"[DownloadAndMergePdfs] 等待 {intervalMilliseconds}ms 后进行第 {downloadIdx + 1} 个下载...")
                    System.Threading.Thread.Sleep(intervalMilliseconds)
                End If

                DebugLog($"[DownloadAndMergePdfs] 下载第 {downloadIdx + 1}/{urlList.Count} 个: {url}")
                Dim pdfData As Byte() = DownloadPdfBytesByHttp(url, requestWithCookie, requestTimeoutMs)
                ' A response is accepted only if its first five bytes read as the ASCII text
                ' "%PDF-". Error pages or HTML returned with status 200 are dropped here.
                If pdfData IsNot Nothing AndAlso pdfData.Length >= 5 AndAlso
                   System.Text.Encoding.ASCII.GetString(pdfData, 0, 5) = "%PDF-" Then
                    successfulStreams.Add(pdfData)
                    DebugLog($"[DownloadAndMergePdfs] 第 {downloadIdx + 1} 个成功 ({pdfData.Length} 字节)")
                Else
                    ' Null or zero-length data is logged as a download failure. Any other rejected
                    ' data is logged as a bad file header.
                    If pdfData Is Nothing OrElse pdfData.Length = 0 Then
                        DebugLog($"[DownloadAndMergePdfs] 第 {downloadIdx + 1} 个下载失败，跳过")
                    Else
                        DebugLog($"[DownloadAndMergePdfs] 第 {downloadIdx + 1} 个不是有效PDF（文件头异常），跳过")
                    End If
                End If
            Next

            ' If every download failed, the method returns before savePath is created, so no empty
            ' file is left behind.
            If successfulStreams.Count = 0 Then
                DebugLog("[DownloadAndMergePdfs] 所有文件下载失败或均非有效PDF，不生成合并文件")
                Return False
            End If

            DebugLog($"[DownloadAndMergePdfs] 开始合并 {successfulStreams.Count} 个PDF...")

            Try
                ' FileMode.Create truncates any existing file at savePath. PdfCopy writes straight
                ' into that stream as pages are added.
                Using fs As New IO.FileStream(savePath, IO.FileMode.Create)
                    Dim pdfDoc As New iTextSharp.text.Document()
                    Dim pdfCopy As New iTextSharp.text.pdf.PdfCopy(pdfDoc, fs)
                    pdfDoc.Open()

                    Dim successfulCount As Integer = 0
                    For Each pdfData In successfulStreams
                        Try
                            Using pdfReader As New iTextSharp.text.pdf.PdfReader(pdfData)
                                ' PdfReader numbers pages from 1, so the loop covers 1 through
                                ' NumberOfPages inclusive.
                                For pageNum As Integer = 1 To pdfReader.NumberOfPages
                                    pdfCopy.AddPage(pdfCopy.GetImportedPage(pdfReader, pageNum))
                                Next
                            End Using
                            ' The count goes up only when every page of that PDF was copied
                            ' without an exception.
                            successfulCount += 1
                        Catch ex As Exception
                            DebugLog($"[DownloadAndMergePdfs] 合并时读取单个PDF失败，跳过: {ex.Message}")
                        End Try
                    Next

                    pdfDoc.Close()

                    ' Data can pass the header check and still fail to parse. When none of it
                    ' parses, the output is removed.
                    If successfulCount = 0 Then
                        DebugLog("[DownloadAndMergePdfs] 所有PDF在合并阶段读取失败")
                        SafeDeleteFile(savePath)
                        Return False
                    End If
                End Using
            Catch ex As Exception
                ' This catches failures from opening the stream, Document, PdfCopy or Close, and
                ' clears whatever part of the file was written.
                DebugLog($"[DownloadAndMergePdfs] 合并过程异常: {ex.Message}")
                SafeDeleteFile(savePath)
                Return False
            End Try

            ' This is a final check on disk after the stream is closed, and it comes before any
            ' optional watermark step.
            If Not IO.File.Exists(savePath) Then
                DebugLog($"[DownloadAndMergePdfs] 合并完成但文件未生成: {savePath}")
                Return False
            End If

            DebugLog($"[DownloadAndMergePdfs] 合并完成: {savePath}")

            ' With a watermark path given, the result depends on AddWatermarkToFile returning True
            ' and on savePath still existing afterwards.
            If Not String.IsNullOrEmpty(watermarkPdfPath) Then
                If Not IO.File.Exists(savePath) Then
                    DebugLog($"[DownloadAndMergePdfs] 加水印前源文件丢失: {savePath}")
                    Return False
                End If
                Dim watermarkSuccess = AddWatermarkToFile(savePath, watermarkPdfPath)
                If watermarkSuccess AndAlso IO.File.Exists(savePath) Then
                    DebugLog($"[DownloadAndMergePdfs] 水印添加成功: {savePath}")
                    Return True
                Else
                    DebugLog($"[DownloadAndMergePdfs] 水印添加失败或水印后文件丢失: {savePath}")
                    Return False
                End If
            End If

            ' Without a watermark, success simply means the merged file exists.
            Return IO.File.Exists(savePath)

        Catch ex As Exception
            ' An exception thrown by the watermark step also lands here and deletes the merged
            ' file.
            DebugLog($"[DownloadAndMergePdfs] 异常: {ex.Message}")
            SafeDeleteFile(savePath)
            Return False
        End Try
    End Function



    ' 模拟失败注入集（独立测试线）：SwSimFailSet登记，SwDownloadDocs相应分支读取，用后清空，不碰真实下载轮次

    ' 最近一轮下载的编号/类型/重命名序列——缓存失败轮次详情用

    ''' <summary>
    ''' 模拟失败注入登记（独立测试线，仿逗号多票·一一对应）——SwDownloadDocs的mode=2注入分支读取，跑一轮后自动清空。
    ''' </summary>
    ''' <param name="codes">失败票据编号，逗号分隔支持多票</param>
    ''' <param name="types">失败类型，与编号一一对应仿SwDownloadDocs逗号多票类型格式；可留空，单值则复用到全部编号</param>
    Public Function SwSimFailSet(codes As String, Optional types As String = "") As String Implements ICDPWebSocket.SwSimFailSet
        ' Every call replaces the earlier registration. Passing an empty codes string only clears
        ' both lists.
        _simFailSet.Clear() : _simFailTypes.Clear()
        If Not String.IsNullOrEmpty(codes) Then
            ' Both the ASCII comma and the full-width comma act as separators. Entries are
            ' trimmed, and repeats keep only their first position, so "a, b,a" registers [a, b].
            For Each c In codes.Split(","c, "，"c)
                Dim cd = c.Trim() : If cd <> "" AndAlso Not _simFailSet.Contains(cd) Then _simFailSet.Add(cd)
            Next
        End If
        ' Types are matched against the de-duplicated code count. Example: codes "a,a,b" leaves
        ' two codes, so types must hold one value or two, not three.
        If _simFailSet.Count = 0 Then Return "模拟失败注入已清空"
        '类型集：跟编号集逗号多票一一对应同一格式（仿SwDownloadDocs代码集/类型集对称）
        '单值广播（类型1值复用全编号，如codes="a,b,c"配types="审单退回"）/一一对应（类型数=编号数；如codes="a,b,c"配types="审单退回,领药应答,已出库"；类型数≠编号数且≠1则整批拒登）
        If Not String.IsNullOrEmpty(types) Then
            ' When types is empty, _simFailTypes stays empty and the types are chosen later, as
            ' the returned message describes.
            Dim tl = SwNormalizeList(types)
            ' A single type is copied once for each code, so _simFailTypes ends up the same length
            ' as _simFailSet.
            If tl.Count = 1 Then '单值复用
                For i As Integer = 1 To _simFailSet.Count : _simFailTypes.Add(tl(0)) : Next
            ElseIf tl.Count = _simFailSet.Count Then
                _simFailTypes.AddRange(tl) '一一对应
            Else
                ' On a count mismatch the codes are cleared as well. Nothing stays registered, and
                ' the message reports both counts.
                Dim n = _simFailSet.Count : _simFailSet.Clear()
                Return "模拟失败注入失败：类型数 " & tl.Count.ToString() & " 与编号数 " & n.ToString() & " 不一致——单值广播或一一对应，本次未登记"
            End If
        End If
        Return "模拟失败注入: " & _simFailSet.Count.ToString() & " 票已登记（独立测试线，不影响正常下载轮次）——调 SwDownloadDocs(retryFailed:=True) 或 SwDownloadPack(retryFailed:=True) 即用注入数据补下载（类型取注入参数或最近一轮记录，用后自动清空）；空串清空"
    End Function

    '--- 私有实现 ---

    Private Sub SwCacheLastFail(r As Global.VelreDex.DictionaryCOM.DictionaryCOM, allCodes As String(), allNos As String(), allRenames As String())
        ' The dictionary values are cast one by one. If a key is missing or fails to convert, the
        ' exception is swallowed: fields assigned before it keep their new values and _lastFailHas
        ' is not set.
        Try
            ' The failure type string from the result is stored in _lastFailNos.
            _lastFailCodes = CStr(r("失败编号"))
            _lastFailNos = CStr(r("失败类型"))
            _lastFailPath = CStr(r("目录"))
            _lastFailRename = CStr(r("重命名"))
            _lastFailIe = CStr(r("进出口"))
            _lastFailMerge = CBool(r("合并"))
            _lastFailWatermark = CStr(r("水印"))
            _lastFailSkip = CBool(r("跳过已存在"))
            _lastFailPerMs = CInt(r("节奏毫秒"))
            _lastFailRetryTimes = CInt(r("重试次数"))
            _lastFailHas = True
            ' The three lists are rebuilt together, one entry per code, so the same index lines up
            ' a code with its type and rename.
            _lastRoundCodes.Clear()
            _lastRoundTypes.Clear()
            _lastRoundRenames.Clear()
            ' allCodes sets the length. A shorter allNos or allRenames is padded with empty
            ' strings so the three lists stay aligned.
            For i As Integer = 0 To allCodes.Length - 1
                _lastRoundCodes.Add(allCodes(i))
                _lastRoundTypes.Add(If(i < allNos.Length, allNos(i), ""))
                _lastRoundRenames.Add(If(i < allRenames.Length, allRenames(i), ""))
            Next
        Catch ex As Exception
        End Try
    End Sub

End Class
End Namespace
