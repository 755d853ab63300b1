' Runs file downloads on background threads and hands the caller a task id to poll, then turns the
' downloaded bytes into a file on disk. The two public starters build an AsyncDownloadTask,
' register it in _asyncDownloads and start a thread on AsyncWorker. AsyncWorker sends the task to
' the single-file or the merge path. The caller polls GetDownloadStatus, reads GetDownloadResult,
' and may call CancelDownload and ClearDownloadTask. Status and ResultMessage on the shared task
' object are the only channel between caller and worker, and cancellation works only because
' workers re-read Status between steps. The Sw-prefixed helpers inspect bytes and files for HTML,
' PDF headers and text, and merge PDF files from disk.
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports WebSocket4Net
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports System.Threading
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Drawing.Imaging
Imports Microsoft.Web.WebView2.WinForms
Imports itextsharp.text
Imports itextsharp.text.pdf
Imports itextsharp.text.pdf.parser

Namespace CDPWebSocket
Partial Public Class CDPWebSocket

    Implements ICDPWebSocket
#Region "异步下载任务管理"

#End Region

#Region "异步下载公共方法"

    ' [DownloadFileByHttpAsync] 启动异步单个文件下载，立即返回taskId
    ' 内部逻辑：创建AsyncDownloadTask存入_asyncDownloads字典，启动后台Thread执行AsyncWorker
    ' Workflow调用：第一步调用此函数获取taskId，然后轮询GetDownloadStatus直到完成
    ' 参数：url=文件URL，savePath=保存路径，watermarkPdfPath=水印PDF路径（可选），
    '        useCookie=是否使用Cookie，timeoutMs=超时毫秒
    ' 返回：taskId字符串，失败时返回空字符串
    Public Function DownloadFileByHttpAsync(url As String, savePath As String, Optional watermarkPdfPath As String = "", Optional useCookie As Object = True, Optional timeoutMs As Object = Nothing) As String Implements ICDPWebSocket.DownloadFileByHttpAsync
        ' Rejecting empty input here means no task is ever registered, so callers must treat an
        ' empty return as "nothing started" and must not poll it.
        If String.IsNullOrEmpty(url) OrElse String.IsNullOrEmpty(savePath) Then
            DebugLog("[WARN:DownloadFileByHttpAsync] 执行失败，返回空字符串")
            Return ""
        End If

        ' The cookie flag arrives as Object so scripts can pass strings; "false" gives False,
        ' while an unparsable value such as "yes" throws, is logged and falls back to True.
        Dim useCookieBool As Boolean = True
        If useCookie IsNot Nothing Then
            Try
                useCookieBool = Convert.ToBoolean(useCookie)
            Catch DLLCatchEx As Exception
                DebugLog($"[Phase2a-Catch] {DLLCatchEx.GetType().Name}: {DLLCatchEx.Message}")
                useCookieBool = True
            End Try
        End If

        ' The timeout is also untyped; "30000" becomes 30000 ms, and anything Convert.ToInt32
        ' rejects falls back to the 60000 ms default.
        Dim timeoutInt As Integer = 60000
        If timeoutMs IsNot Nothing Then
            Try
                timeoutInt = Convert.ToInt32(timeoutMs)
            Catch DLLCatchEx As Exception
                DebugLog($"[Phase2a-Catch] {DLLCatchEx.GetType().Name}: {DLLCatchEx.Message}")
                timeoutInt = 60000
            End Try
        End If

        ' The "N" format gives 32 hex digits with no hyphens, which keeps the id easy to pass back
        ' through the polling calls.
        Dim taskId As String = Guid.NewGuid().ToString("N")

        Dim task As New AsyncDownloadTask With {
            .Id = taskId,
            .Url = url,
            .SavePath = savePath,
            .UseCookie = useCookieBool,
            .WatermarkPdfPath = watermarkPdfPath,
            .TimeoutMs = timeoutInt,
            .StartTime = DateTime.Now
        }

        ' The task must be in the dictionary before the thread starts, so that a status poll made
        ' right after this call returns finds it.
        _asyncDownloads(taskId) = task

        ' Marking the thread as background keeps an unfinished download from keeping the process
        ' alive on exit.
        Dim worker As New Thread(AddressOf AsyncWorker)
        worker.IsBackground = True
        worker.Start(task)

        DebugLog($"[DownloadFileByHttpAsync] 任务 {taskId} 已启动: {url}")
        Return taskId
    End Function

    ' [DownloadAndMergePdfsAsync] 启动异步多文件下载+合并，立即返回taskId
    ' 内部逻辑：创建AsyncDownloadTask存入_asyncDownloads字典，启动后台Thread执行AsyncWorker，
    '   AsyncWorker检测到Urls不为空时自动切换到合并模式
    ' Workflow调用：第一步调用此函数获取taskId，然后轮询GetDownloadStatus直到完成
    ' 参数：urls=URL列表(List/Array/逗号分隔)，savePath=保存路径，
    '        watermarkPdfPath=水印PDF路径（可选，默认""，只生成无水印文件），
    '        useCookie=是否使用Cookie(Boolean，默认True)，
    '        timeoutMs=超时毫秒(Integer/Object，默认60000)
    ' 返回：taskId字符串，失败时返回空字符串
    Public Function DownloadAndMergePdfsAsync(urls As Object, savePath As String, Optional watermarkPdfPath As String = "", Optional useCookie As Boolean = True, Optional timeoutMs As Object = Nothing) As String Implements ICDPWebSocket.DownloadAndMergePdfsAsync
        ' Only null is rejected here; an empty list or string still creates a task, which
        ' AsyncMergeWorkerInternal then marks failed.
        If urls Is Nothing OrElse String.IsNullOrEmpty(savePath) Then
            DebugLog("[WARN:DownloadAndMergePdfsAsync] 执行失败，返回空字符串")
            Return ""
        End If

        Dim timeoutInt As Integer = 60000
        If timeoutMs IsNot Nothing Then
            Try
                timeoutInt = Convert.ToInt32(timeoutMs)
            Catch DLLCatchEx As Exception
                DebugLog($"[Phase2a-Catch] {DLLCatchEx.GetType().Name}: {DLLCatchEx.Message}")
                timeoutInt = 60000
            End Try
        End If

        ' The input is reduced to a plain string list and then passed through NormalizeUrlList
        ' before it is stored, so the worker only ever sees the result of both steps.
        Dim urlList As List(Of String) = ParseUrlList(urls)
        urlList = NormalizeUrlList(urlList)

        Dim taskId As String = Guid.NewGuid().ToString("N")

        ' Url is left unset, and AsyncWorker uses that together with a non-empty Urls to choose
        ' the merge path.
        Dim task As New AsyncDownloadTask With {
            .Id = taskId,
            .Urls = urlList,
            .SavePath = savePath,
            .UseCookie = useCookie,
            .WatermarkPdfPath = watermarkPdfPath,
            .TimeoutMs = timeoutInt,
            .StartTime = DateTime.Now
        }

        _asyncDownloads(taskId) = task

        Dim worker As New Thread(AddressOf AsyncWorker)
        worker.IsBackground = True
        worker.Start(task)

        DebugLog($"[DownloadAndMergePdfsAsync] 任务 {taskId} 已启动，共 {urlList.Count} 个URL")
        Return taskId
    End Function

    ' [AsyncWorker] 异步下载工作线程，由DownloadFileByHttpAsync或DownloadAndMergePdfsAsync在后台Thread中启动
    ' 内部逻辑：将Status设为downloading，然后根据task是单文件还是多文件分发到不同的内部工作函数，
    '        出现异常且任务未被取消时将Status设为"failed"
    ' Workflow调用：不直接调用，通过Threading.Thread内部启动
    Private Sub AsyncWorker(state As Object)
        ' The thread start passes the task as Object, so it is cast back to the same instance the
        ' dictionary holds; all status changes are therefore visible to the polling methods.
        Dim task As AsyncDownloadTask = CType(state, AsyncDownloadTask)

        Try
            ' Checking and setting under the task lock closes the gap where CancelDownload could
            ' mark the task cancelled just before the worker switches it to downloading.
            SyncLock task
                If task.Status = "cancelled" Then Return
                task.Status = "downloading"
            End SyncLock

            ' A non-empty Urls list takes priority over Url, so a task carrying both is always
            ' merged.
            If task.Urls IsNot Nothing AndAlso task.Urls.Count > 0 Then
                AsyncMergeWorkerInternal(task)
            ElseIf Not String.IsNullOrEmpty(task.Url) Then
                AsyncSingleFileWorkerInternal(task)
            Else
                task.Status = "failed"
                task.ResultMessage = "没有指定URL"
            End If

        Catch DLLCatchEx As Exception
            ' A cancelled status is kept even when the worker later throws, so the caller still
            ' sees "cancelled" and the message "用户取消".
            If task.Status <> "cancelled" Then
                task.Status = "failed"
                task.ResultMessage = DLLCatchEx.Message
                DebugLog($"[AsyncWorker] 任务 {task.Id} 异常: {DLLCatchEx.Message}")
            End If
        End Try
    End Sub

    ' [AsyncSingleFileWorkerInternal] 异步单文件下载内部逻辑，由AsyncWorker在后台线程中调用
    ' 内部逻辑：调用DownloadPdfBytesByHttp下载文件→写入磁盘→校验内容→添加水印→更新任务状态
    ' Workflow调用：不直接调用，通过AsyncWorker调用
    Private Sub AsyncSingleFileWorkerInternal(ByRef task As AsyncDownloadTask)
        ' This early return leaves Status unchanged, so a task cancelled here keeps its cancelled
        ' state and message.
        If task.Status = "cancelled" Then Return

        ' The download itself is not interruptible; a cancel that arrives during this call only
        ' takes effect at the next status check.
        Dim fileBytes As Byte() = DownloadPdfBytesByHttp(task.Url, task.UseCookie, task.TimeoutMs)

        If fileBytes Is Nothing OrElse fileBytes.Length = 0 Then
            task.Status = "failed"
            task.ResultMessage = "下载失败或响应为空"
            Return
        End If

        Dim dirPath As String = System.IO.Path.GetDirectoryName(task.SavePath)
        If Not String.IsNullOrEmpty(dirPath) AndAlso Not System.IO.Directory.Exists(dirPath) Then
            System.IO.Directory.CreateDirectory(dirPath)
        End If

        ' The bytes are written before validation, and ValidateDownloadedFile receives both the
        ' path and the bytes. On a failed check an existing file's content is restored.
        Dim previousBytes() As Byte = If(File.Exists(task.SavePath), File.ReadAllBytes(task.SavePath), Nothing)
        File.WriteAllBytes(task.SavePath, fileBytes)

        If Not ValidateDownloadedFile(task.SavePath, fileBytes) Then
            If previousBytes IsNot Nothing Then File.WriteAllBytes(task.SavePath, previousBytes)
            task.Status = "failed"
            task.ResultMessage = "下载内容校验失败（可能是HTML错误页或文件格式异常）"
            Return
        End If

        ' Watermarking runs after validation and before completion, so a completed task's path
        ' points at the watermarked file; AddWatermarkToFile returns False on failure instead of
        ' throwing, so the task still completes.
        If Not String.IsNullOrEmpty(task.WatermarkPdfPath) AndAlso task.Status <> "cancelled" Then
            AddWatermarkToFile(task.SavePath, task.WatermarkPdfPath)
        End If

        ' The final check and the switch to completed are done under the lock so that a concurrent
        ' CancelDownload and this worker cannot both succeed; if cancel wins, the written file
        ' stays on disk.
        SyncLock task
            If task.Status = "cancelled" Then Return

            task.Status = "completed"
            task.ResultMessage = task.SavePath
            task.CompletedTime = DateTime.Now
        End SyncLock

        DebugLog($"[AsyncSingleFileWorkerInternal] 任务 {task.Id} 完成: {task.SavePath} ({fileBytes.Length} 字节)")
    End Sub

    ' [AsyncMergeWorkerInternal] 异步多文件下载合并内部逻辑，由AsyncWorker在后台线程中调用
    ' 内部逻辑：遍历Urls逐个下载→PDF验证→iTextSharp合并写入磁盘→添加水印→更新任务状态
    ' Workflow调用：不直接调用，通过AsyncWorker调用
    Private Sub AsyncMergeWorkerInternal(ByRef task As AsyncDownloadTask)
        ' This repeats the dispatcher's check so the method also handles an empty list safely when
        ' called directly.
        If task.Urls Is Nothing OrElse task.Urls.Count = 0 Then
            task.Status = "failed"
            task.ResultMessage = "URL列表为空"
            Return
        End If

        ' The directory is created up front because FileStream with FileMode.Create will not
        ' create missing folders.
        Dim dirPath As String = System.IO.Path.GetDirectoryName(task.SavePath)
        If Not String.IsNullOrEmpty(dirPath) AndAlso Not System.IO.Directory.Exists(dirPath) Then
            System.IO.Directory.CreateDirectory(dirPath)
        End If

        ' Every part is held in memory until all downloads finish, so the merged file is written
        ' in one pass only when at least one part is valid.
        Dim pdfPartBytes As New List(Of Byte())()

        For i As Integer = 0 To task.Urls.Count - 1
            ' Cancellation is checked before each URL, so a cancel takes effect at the next part
            ' boundary and no merged file is written.
            If task.Status = "cancelled" Then Return

            Dim currentUrl = task.Urls(i)
            If String.IsNullOrEmpty(currentUrl) Then Continue For

            DebugLog($"[AsyncMergeWorkerInternal] 任务 {task.Id} 下载第 {i + 1}/{task.Urls.Count} 个: {currentUrl}")

            Dim fileBytes As Byte() = DownloadPdfBytesByHttp(currentUrl, task.UseCookie, task.TimeoutMs)

            ' A part is kept only if its first five bytes read "%PDF-"; an HTML error page or a
            ' response with leading whitespace before the header is skipped, not failed.
            If fileBytes IsNot Nothing AndAlso fileBytes.Length >= 5 AndAlso
           Encoding.ASCII.GetString(fileBytes, 0, 5) = "%PDF-" Then
                pdfPartBytes.Add(fileBytes)
                DebugLog($"[AsyncMergeWorkerInternal] 任务 {task.Id} 第 {i + 1} 个成功 ({fileBytes.Length} 字节)")
            Else
                If fileBytes Is Nothing OrElse fileBytes.Length = 0 Then
                    DebugLog($"[AsyncMergeWorkerInternal] 任务 {task.Id} 第 {i + 1} 个下载失败，跳过")
                Else
                    DebugLog($"[AsyncMergeWorkerInternal] 任务 {task.Id} 第 {i + 1} 个不是有效PDF，跳过")
                End If
            End If
        Next

        ' Skipped parts do not fail the task; with urls [a, b, c] where only b is a PDF, the
        ' merged file contains just b's pages.
        If pdfPartBytes.Count = 0 Then
            task.Status = "failed"
            task.ResultMessage = "所有文件下载失败或均非有效PDF，不生成合并文件"
            Return
        End If

        ' This is the last cancellation point before the output file is created, so a cancel
        ' during the downloads never leaves a merged file behind.
        If task.Status = "cancelled" Then Return

        DebugLog($"[AsyncMergeWorkerInternal] 任务 {task.Id} 开始合并 {pdfPartBytes.Count} 个PDF...")

        Try
            ' FileMode.Create truncates any existing file at SavePath, so an earlier result at
            ' that path is replaced even if the merge later fails and the file is deleted.
            Using fs As New FileStream(task.SavePath, FileMode.Create)
                Dim pdfdocument As New iTextSharp.text.Document()
                Dim pdfCopy As New iTextSharp.text.pdf.PdfCopy(pdfdocument, fs)
                pdfdocument.Open()

                Dim mergedPageCount As Integer = 0
                ' Pages are imported from 1 to NumberOfPages because iTextSharp page numbers are
                ' 1-based.
                For Each fileBytes In pdfPartBytes
                    Try
                        Using reader As New iTextSharp.text.pdf.PdfReader(fileBytes)
                            Dim numPages As Integer = reader.NumberOfPages
                            For j As Integer = 1 To numPages
                                pdfCopy.AddPage(pdfCopy.GetImportedPage(reader, j))
                            Next
                        End Using
                        ' This counts source documents whose pages were all copied, not pages, so
                        ' one good three-page part gives 1.
                        mergedPageCount += 1
                    Catch ex As Exception
                        DebugLog($"[AsyncMergeWorkerInternal] 任务 {task.Id} 合并时读取单个PDF失败，跳过: {ex.Message}")
                    End Try
                Next

                ' Closing the document writes the PDF trailer to the stream; it must happen before
                ' the Using block closes the stream.
                pdfdocument.Close()

                ' If every part fails to parse, the file would hold no usable pages, so it is
                ' removed and the task fails instead of reporting an empty result.
                If mergedPageCount = 0 Then
                    DebugLog($"[AsyncMergeWorkerInternal] 任务 {task.Id} 所有PDF在合并阶段读取失败")
                    SafeDeleteFile(task.SavePath)
                    task.Status = "failed"
                    task.ResultMessage = "所有PDF在合并阶段读取失败"
                    Return
                End If
            End Using
        Catch ex As Exception
            DebugLog($"[AsyncMergeWorkerInternal] 任务 {task.Id} 合并过程异常: {ex.Message}")
            SafeDeleteFile(task.SavePath)
            task.Status = "failed"
            task.ResultMessage = "合并过程异常: " & ex.Message
            Return
        End Try

        ' As in the single-file path, a watermark failure is only logged and the merge is still
        ' reported as completed.
        If Not String.IsNullOrEmpty(task.WatermarkPdfPath) AndAlso task.Status <> "cancelled" Then
            AddWatermarkToFile(task.SavePath, task.WatermarkPdfPath)
        End If

        ' Same lock and final check as the single-file path, so cancel and completion cannot both
        ' be recorded.
        SyncLock task
            If task.Status = "cancelled" Then Return

            task.Status = "completed"
            task.ResultMessage = task.SavePath
            task.CompletedTime = DateTime.Now
        End SyncLock

        DebugLog($"[AsyncMergeWorkerInternal] 任务 {task.Id} 合并完成: {task.SavePath}")
    End Sub

    ' [GetDownloadStatus] 获取异步下载任务的当前状态
    ' 内部逻辑：从_asyncDownloads字典中查找taskId对应的任务，返回其Status字段
    ' Workflow调用：第二步轮询调用，传入第一步返回的taskId，返回状态用于判断是否完成
    ' 参数：taskId=异步下载任务ID
    ' 返回：状态字符串："pending"/"downloading"/"completed"/"failed"/"cancelled"/"not_found"
    Public Function GetDownloadStatus(taskId As String) As String Implements ICDPWebSocket.GetDownloadStatus
        ' An empty id maps to "not_found" instead of throwing, so a failed start's empty return
        ' can be polled without a special case.
        If String.IsNullOrEmpty(taskId) Then
            Return "not_found"
        End If

        Dim task As AsyncDownloadTask = Nothing
        If _asyncDownloads.TryGetValue(taskId, task) Then
            ' The value returned is whatever the worker last wrote; until AsyncWorker switches it
            ' to "downloading" it is the task's initial Status.
            Return task.Status
        End If

        Return "not_found"
    End Function

    ' [GetDownloadResult] 获取异步下载任务的结果消息
    ' 内部逻辑：从_asyncDownloads字典中查找taskId对应的任务，返回其ResultMessage字段；
    '          未找到时返回空字符串
    ' Workflow调用：第三步获取结果调用，传入taskId，返回下载后的文件路径或错误信息
    ' 参数：taskId=异步下载任务ID
    ' 返回：成功时为文件路径，失败时为错误描述，未找到时返回空字符串
    Public Function GetDownloadResult(taskId As String) As String Implements ICDPWebSocket.GetDownloadResult
        If String.IsNullOrEmpty(taskId) Then
            Return ""
        End If

        Dim task As AsyncDownloadTask = Nothing
        If _asyncDownloads.TryGetValue(taskId, task) Then
            ' After completion this is the saved path; after failure or cancel it is the error
            ' text or "用户取消", so callers must check the status first to tell them apart.
            Return task.ResultMessage
        Else
            DebugLog("[WARN:GetDownloadResult] 执行失败，返回空字符串")
            Return ""
        End If
    End Function

    ' [CancelDownload] 取消一个正在进行的异步下载任务
    ' 内部逻辑：查找taskId对应的任务，仅当状态为pending或downloading时设为cancelled
    ' Workflow调用：用户想提前终止下载时调用，传入taskId
    ' 参数：taskId=异步下载任务ID
    ' 返回：True=取消成功；False=任务不存在或状态不支持取消
    Public Function CancelDownload(taskId As String) As Boolean Implements ICDPWebSocket.CancelDownload
        If String.IsNullOrEmpty(taskId) Then
            Return False
        End If

        Dim task As AsyncDownloadTask = Nothing
        If _asyncDownloads.TryGetValue(taskId, task) Then
            ' Locking the task keeps the status test and the change to cancelled atomic against
            ' the workers' own locked completion step, so a completed task cannot be turned into
            ' cancelled.
            SyncLock task
                If task.Status = "pending" OrElse task.Status = "downloading" Then
                    task.Status = "cancelled"
                    task.ResultMessage = "用户取消"
                    Return True
                End If
            End SyncLock
        End If

        Return False
    End Function

    ' [ClearDownloadTask] 清除已完成的异步下载任务记录
    ' 内部逻辑：传入taskId时清除指定任务，不传时清除所有completed/failed/cancelled状态任务，
    '        从_asyncDownloads字典中删除
    ' Workflow调用：下载完成后调用清理内存，传入taskId或留空清理所有已完成任务
    ' 参数：taskId=要清除的任务ID（可选），默认空字符串=清除所有已完成任务
    Public Sub ClearDownloadTask(Optional taskId As String = "") Implements ICDPWebSocket.ClearDownloadTask
        If String.IsNullOrEmpty(taskId) Then
            ' The candidate keys are collected into a list first so the dictionary is not changed
            ' while it is being enumerated; pending and downloading tasks are never removed this
            ' way.
            Dim toRemove = (From kvp In _asyncDownloads
                            Where kvp.Value.Status = "completed" OrElse
                                  kvp.Value.Status = "failed" OrElse
                                  kvp.Value.Status = "cancelled"
                            Select kvp.Key).ToList()

            For Each id In toRemove
                Dim removed As AsyncDownloadTask = Nothing
                _asyncDownloads.TryRemove(id, removed)
            Next
        Else
            ' With an explicit id the task is removed whatever its status; a running worker keeps
            ' its own reference and finishes, but its result can no longer be queried.
            Dim removed As AsyncDownloadTask = Nothing
            _asyncDownloads.TryRemove(taskId, removed)
        End If
    End Sub

#End Region


#Region "水印辅助方法"
    ' [AddWatermarkToFile] 为已保存到磁盘的PDF文件添加水印
    ' 内部逻辑：检查目标PDF和水印PDF是否存在→调用PdfHelper.AddPdfWatermark添加水印→
    '   成功返回True，失败返回False且输出日志
    ' Workflow调用：不直接调用（由AsyncMergeWorkerInternal和AsyncSingleFileWorkerInternal异步下载完成后内部静默调用）
    ' 参数：pdfPath=已保存的PDF文件完整路径，watermarkPdfPath=水印PDF文件完整路径
    ' 返回：True=水印添加成功，False=添加失败
    Private Function AddWatermarkToFile(pdfPath As String, watermarkPdfPath As String) As Boolean
        ' The existence checks return False before PdfHelper is created, so a missing watermark
        ' file is logged and never raises an exception.
        Try
            If Not File.Exists(pdfPath) Then
                DebugLog($"[AddWatermarkToFile] 目标PDF不存在: {pdfPath}")
                Return False
            End If
            If Not File.Exists(watermarkPdfPath) Then
                DebugLog($"[AddWatermarkToFile] 水印PDF不存在: {watermarkPdfPath}")
                Return False
            End If

            DebugLog($"[AddWatermarkToFile] 正在添加水印: {watermarkPdfPath} → {pdfPath}")

            ' The same pdfPath is passed as input, and the final "*.pdf" argument is passed
            ' unchanged to PdfHelper.AddPdfWatermark.
            Dim watermarkHelper As New PdfHelper.PdfHelper()
            watermarkHelper.AddPdfWatermark(pdfPath, watermarkPdfPath, Nothing, "*.pdf")

            DebugLog($"[AddWatermarkToFile] 水印添加完成: {pdfPath}")
            Return True

        Catch ex As Exception
            ' Any exception from the watermark step is turned into False, which is why both
            ' workers can call this without a Try block.
            DebugLog($"[AddWatermarkToFile] 水印添加异常（原文件已保留）: {ex.Message}")
            Return False
        End Try
    End Function

#End Region

#Region "URL列表解析"
    ' [ParseUrlList] 将多种格式的URL输入统一解析为字符串列表
    ' 内部逻辑：检测输入类型(List/IList/IEnumerable/Array/分隔符字符串)→统一转为List(Of String)→
    '   支持逗号/分号/竖线分隔符自动拆分→空值跳过→空白字符自动Trim
    ' Workflow调用：不直接调用（由DownloadAndMergePdfsAsync内部调用）
    ' 参数：urls=支持List(Of String)/IList/IEnumerable/Array/字符串(逗号分隔)
    ' 返回：解析后的List(Of String)，输入为Nothing时返回空列表
    Private Function ParseUrlList(urls As Object) As List(Of String)
        Dim result As New List(Of String)
        If urls Is Nothing Then Return result

        ' Strings are excluded because a String is enumerable as characters; without this check
        ' "a.pdf" would become five one-character entries.
        Dim list As IList = TryCast(urls, IList)
        If list IsNot Nothing AndAlso Not (TypeOf urls Is String) Then
            For i As Integer = 0 To list.Count - 1
                Dim item = list(i)
                If item IsNot Nothing Then
                    Dim url As String = item.ToString()
                    If Not String.IsNullOrEmpty(url) Then
                        result.Add(url.Trim())
                    End If
                End If
            Next
            Return result
        End If

        ' This branch covers sequences that are not IList, such as LINQ query results, using the
        ' same null, empty and Trim rules.
        Dim enumerable As IEnumerable = TryCast(urls, IEnumerable)
        If enumerable IsNot Nothing AndAlso Not (TypeOf urls Is String) Then
            For Each item In enumerable
                If item IsNot Nothing Then
                    Dim url As String = item.ToString()
                    If Not String.IsNullOrEmpty(url) Then
                        result.Add(url.Trim())
                    End If
                End If
            Next
            Return result
        End If

        If TypeOf urls Is Array Then
            For Each item In CType(urls, Array)
                If item IsNot Nothing Then
                    Dim url As String = item.ToString()
                    If Not String.IsNullOrEmpty(url) Then
                        result.Add(url.Trim())
                    End If
                End If
            Next
            Return result
        End If

        ' A single string is split on comma, semicolon and pipe; "a.pdf; b.pdf|c.pdf" yields three
        ' entries, and parts that are only spaces are dropped after Trim.
        If TypeOf urls Is String Then
            Dim str As String = CType(urls, String)
            ' RemoveEmptyEntries drops runs of separators, so "a.pdf,,b.pdf" gives two items, not
            ' three.
            Dim parts = str.Split(New Char() {","c, ";"c, "|"c}, StringSplitOptions.RemoveEmptyEntries)
            result.AddRange(parts.Select(Function(s) s.Trim()).Where(Function(s) Not String.IsNullOrEmpty(s)))
            Return result
        End If

        ' Any other object is taken as one URL through ToString, with no split and no Trim.
        result.Add(urls.ToString())
        Return result
    End Function

#End Region

#Region "软文件下载"
    ' [SwExtractHtmlTitle] 从字节数组中解析HTML标题（最多60个字符）
    Private Function SwExtractHtmlTitle(bytes As Byte()) As String
        Try
            If bytes Is Nothing Then Return ""

            ' Only the first 4096 bytes are decoded because the title is expected near the top of
            ' the page, which keeps large bodies cheap to scan.
            Dim sampleLen As Integer = Math.Min(bytes.Length, 4096)
            Dim html As String = ""
            Try
                html = Encoding.UTF8.GetString(bytes, 0, sampleLen)
            Catch
                html = Encoding.ASCII.GetString(bytes, 0, sampleLen)
            End Try

            ' The lazy group with Singleline matches a title that spans lines and stops at the
            ' first closing tag; inner whitespace runs are then collapsed to single spaces.
            Dim titleMatch As Match = Regex.Match(html, "<title[^>]*>(.*?)</title>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If titleMatch.Success Then
                Dim title As String = Regex.Replace(titleMatch.Groups(1).Value, "\s+", " ").Trim()
                If title.Length > 60 Then title = title.Substring(0, 60)
                Return title
            End If

            Return ""
        Catch
            Return ""
        End Try
    End Function

    ' [SwPdfEmptyReason] 判断PDF字节数组为空的具体原因（字节数过少 vs 有页数但全文无文本）
    Private Function SwPdfEmptyReason(bytes As Byte()) As String
        ' Sizes are checked before parsing: 0 bytes is an empty response and anything under 1024
        ' bytes is reported with its byte count, e.g. "字节过少(512B)".
        If bytes Is Nothing OrElse bytes.Length = 0 Then
            Return "空响应"
        ElseIf bytes.Length < 1024 Then
            Return "字节过少(" & CStr(bytes.Length) & "B)"
        End If

        ' A parse error returns "" just like a PDF that has text, so an empty result does not mean
        ' the bytes are a valid PDF.
        Try
            Using reader As New iTextSharp.text.pdf.PdfReader(bytes)
                If Not (reader.NumberOfPages > 0) Then
                    Return "0页"
                End If

                Dim textLen As Integer = 0
                ' Extraction stops at the first page with non-blank text, so a long PDF with text
                ' on page 1 costs only one page of parsing.
                For pageNo As Integer = 1 To reader.NumberOfPages
                    textLen += iTextSharp.text.pdf.parser.PdfTextExtractor.GetTextFromPage(reader, pageNo).Trim().Length
                    If textLen > 0 Then Exit For
                Next

                ' Reached only when every page yielded no text after Trim, which is typical of a
                ' scanned image-only PDF; e.g. "3页全文无文本".
                If textLen = 0 Then
                    Return CStr(reader.NumberOfPages) & "页全文无文本"
                End If
            End Using
        Catch
            Return ""
        End Try

        Return ""
    End Function

    ' [SwLooksCustomsNo] 判断字符串是否为18位海关申报单号
    Private Function SwLooksCustomsNo(s As String) As Boolean
        ' The check is purely structural: exactly 18 characters, all ASCII digits 0–9.
        If s Is Nothing OrElse Not (s.Length = 18) Then Return False

        For i As Integer = 0 To 17
            If s(i) < "0"c OrElse s(i) > "9"c Then Return False
        Next

        Dim year As Integer
        ' Characters 4 to 7 must be a year from 2010 to 2050; a string whose digits there read
        ' 2024 passes, 2009 fails.
        If Not Integer.TryParse(s.Substring(4, 4), year) Then Return False
        If year < 2010 OrElse year > 2050 Then Return False

        ' The digit after the year must be 0 or 1, so "…2024 1…" passes and "…2024 2…" fails.
        Return s(8) = "0"c OrElse s(8) = "1"c
    End Function

    ' [SwParamEcho] 安全地将传入参数回显为字符串，Nothing时返回空，非字符串时规范化为列表后以逗号连接，出错时返回空
    Private Function SwParamEcho(o As Object) As String
        If o Is Nothing Then
            Return ""
        ElseIf TypeOf o Is String Then
            Return CStr(o)
        End If

        ' Non-string input is turned into a comma-joined list by SwNormalizeList; any exception
        ' there gives "" rather than failing the caller.
        Try
            Return String.Join(",", SwNormalizeList(o))
        Catch
            Return ""
        End Try
    End Function

    ' [SwBytesLookHtml] 判断字节数组是否为HTML错误页而非二进制文件（通过检测<!DOCTYPE html>、<html>、<head>等标签）
    Private Function SwBytesLookHtml(bytes As Byte()) As Boolean
        If bytes Is Nothing OrElse bytes.Length = 0 Then Return False

        ' Only the first 2048 bytes are decoded, and leading whitespace is trimmed so an indented
        ' "<!DOCTYPE" is still found.
        Dim sampleLen As Integer = Math.Min(bytes.Length, 2048)
        Dim head As String = ""
        Try
            head = Encoding.UTF8.GetString(bytes, 0, sampleLen).TrimStart()
        Catch
            head = Encoding.ASCII.GetString(bytes, 0, sampleLen).TrimStart()
        End Try

        ' The prefix tests are case-insensitive through ToLower; the final Contains also catches
        ' pages where "<html" comes after a preamble such as a comment.
        Dim lowerHead As String = head.ToLower()
        If lowerHead.StartsWith("<!doctype") OrElse lowerHead.StartsWith("<html") OrElse
           lowerHead.StartsWith("<head") OrElse lowerHead.StartsWith("<body") OrElse
           lowerHead.StartsWith("<script") OrElse lowerHead.StartsWith("<meta") OrElse
           lowerHead.StartsWith("<?xml") OrElse lowerHead.Contains("<html") Then
            Return True
        End If

        Return False
    End Function

    ' [SwFileIsPdf] 通过读取文件头（%PDF-标记）判断文件是否为真实PDF格式
    Private Function SwFileIsPdf(filePath As String) As Boolean
        Try
            If Not File.Exists(filePath) Then Return False

            ' FileShare.ReadWrite allows the header to be read even while another handle still has
            ' the file open for writing.
            Using fs As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                If fs.Length < 5 Then Return False

                ' header(4) declares five bytes (indexes 0 to 4), exactly the length of "%PDF-"; a
                ' short read returns False instead of comparing partial data.
                Dim header(4) As Byte
                If Not (fs.Read(header, 0, 5) = 5) Then Return False

                Return Encoding.ASCII.GetString(header) = "%PDF-"
            End Using
        Catch
            Return False
        End Try
    End Function

    ' [SwMergePdfFiles] 将多个PDF文件逐个读入并追加合并为一个完整PDF，全部读取失败或异常时删除输出文件
    Private Function SwMergePdfFiles(partPaths As List(Of String), savePath As String) As Boolean
        Try
            If partPaths Is Nothing OrElse partPaths.Count = 0 Then Return False

            Dim mergedCount As Integer = 0
            ' This reads parts from disk paths rather than byte arrays, but otherwise follows the
            ' same copy-and-count steps as the merge in AsyncMergeWorkerInternal.
            Using fs As New FileStream(savePath, FileMode.Create)
                Dim pdfdocument As New iTextSharp.text.Document()
                Dim pdfCopy As New iTextSharp.text.pdf.PdfCopy(pdfdocument, fs)
                pdfdocument.Open()

                For Each partPath In partPaths
                    Try
                        Using reader As New iTextSharp.text.pdf.PdfReader(partPath)
                            Dim numPages As Integer = reader.NumberOfPages
                            For k As Integer = 1 To numPages
                                pdfCopy.AddPage(pdfCopy.GetImportedPage(reader, k))
                            Next
                        End Using
                        mergedCount += 1
                    Catch ex As Exception
                        DebugLog($"[SwMergePdfFiles] 读分件失败跳过: {partPath} {ex.Message}")
                    End Try
                Next

                pdfdocument.Close()
            End Using

            ' A zero count means no part could be read, so the output is deleted and False is
            ' returned; errors from the delete are ignored so the result stays False.
            If mergedCount = 0 Then
                Try
                    If File.Exists(savePath) Then File.Delete(savePath)
                Catch
                End Try
                Return False
            End If

            ' Success is confirmed by checking that the file exists after the stream is closed,
            ' not only by the merge count.
            Return File.Exists(savePath)
        Catch ex As Exception
            DebugLog($"[SwMergePdfFiles] 合并异常: {ex.Message}")
            Try
                If File.Exists(savePath) Then File.Delete(savePath)
            Catch
            End Try
            Return False
        End Try
    End Function
#End Region

End Class
End Namespace
