' Downloads a batch of customs documents as PDF files through an already logged-in browser
' session, one file per code and document type, and reports the outcome as a keyed dictionary plus
' a 1-based seven-column array. The inputs are normalized and expanded into parallel per-item
' arrays (code, type, import/export flag, rename). Each item then goes through code conversion,
' URL building, a skip-if-present check, a retried HTTP fetch with PDF validation, and a disk
' write with an optional watermark. Repeated HTML responses trigger health checks, and a failed
' check interrupts every remaining item. Merge mode combines the parts only when nothing failed,
' and the round's failures are cached so a later retryFailed call can replay them.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Windows.Forms
Imports System.Threading
Imports VelreDex.DictionaryCOM
Imports System.Collections.Generic
Imports System.Linq
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Management


Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket


    ''' <summary>
    ''' Every key of the returned dictionary is filled before any work starts, so early returns
    ''' still carry the full key set. Echoed parameters appear twice, under a Chinese key and under
    ''' the parameter name. The optional parameters are Object so a caller can pass a single value,
    ''' a comma list or a range.
    ''' </summary>
    Public Function SwDownloadDocs(Optional code As Object = Nothing,
                                   Optional No As Object = "1",
                                   Optional path As String = "D:\Chrome下载",
                                   Optional rename As Object = "",
                                   Optional ie As Object = "I",
                                   Optional merge As Boolean = False,
                                   Optional watermarkPath As String = "",
                                   Optional skipExisting As Boolean = True,
                                   Optional perItemMs As Integer = 1500,
                                   Optional retryTimes As Integer = 2,
                                   Optional password As String = "88888888",
                                   Optional appName As String = "",
                                   Optional retryFailed As Boolean = False) As Global.VelreDex.DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.SwDownloadDocs

        ' Only used for the 耗时 seconds figure, which covers the whole call, including the waits
        ' and backoffs.
        Dim startTime As DateTime = DateTime.Now
        Dim result As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
        result("错误") = ""
        result("汇总") = ""
        ' This placeholder is a 0-based 1×7 array, so callers reading 数据 after an early error get
        ' one empty row. A completed run replaces it with a 1-based array.
        result("数据") = New Object(,) {{"", "", "", "", "", "", ""}}
        result("失败编号") = ""
        result("失败类型") = ""
        result("总数") = 0
        result("成功") = 0
        result("失败") = 0
        result("跳过") = 0
        result("中断") = 0
        result("耗时") = 0
        result("成功编号") = ""
        result("成功类型") = ""
        ' Uses the same default-and-trailing-slash rule that is applied to path later, so the echo
        ' matches the real folder, e.g. "D:\out" becomes "D:\out\".
        result("目录") = If(String.IsNullOrEmpty(path), "D:\Chrome下载", If(path.EndsWith("\"), path, path & "\"))
        result("path") = result("目录")
        result("重命名") = SwParamEcho(rename)
        result("rename") = result("重命名")
        result("进出口") = SwParamEcho(ie)
        result("ie") = result("进出口")
        result("合并") = merge
        result("merge") = result("合并")
        result("水印") = watermarkPath
        result("watermarkPath") = result("水印")
        result("跳过已存在") = skipExisting
        result("skipExisting") = result("跳过已存在")
        result("节奏毫秒") = perItemMs
        result("perItemMs") = result("节奏毫秒")
        result("重试次数") = retryTimes
        result("retryTimes") = result("重试次数")

        ' 失败回补（两种）：
        '   1) 模拟注入：SwSimFailSet 登记的编号（类型可省略，按最近一轮下载记录补全）→ 一次性补下载，用完清空。
        '   2) 上轮失败补下载：本方法末尾缓存真实失败集，下一次同进程调用 retryFailed 即按原参数补下。
        If retryFailed AndAlso _simFailSet.Count > 0 Then
            ' The set is copied, so the Clear below cannot disturb the list being replayed.
            Dim simCodes As New List(Of String)(_simFailSet)
            Dim simTypes As New List(Of String)
            ' Supplied types are used only when their count matches the codes exactly. Otherwise
            ' every type is looked up from the last round, even if some types were given.
            If _simFailTypes.Count = simCodes.Count Then
                simTypes.AddRange(_simFailTypes)
            Else
                ' 类型省略：按编号在最近一轮下载记录中查类型，查不到即返回错误
                For Each sc In simCodes
                    ' IndexOf returns the first match, so a code that was downloaded with several
                    ' types last round is replayed with the first of those types only.
                    Dim ix As Integer = _lastRoundCodes.IndexOf(sc)
                    ' A missing or empty type aborts the whole replay. It returns before the
                    ' injection is cleared, so the registered codes stay in place for another try.
                    If ix < 0 OrElse _lastRoundTypes(ix) = "" Then
                        result("错误") = "注入编号 " & sc & " 未提供类型且不在最近一轮下载记录中（最近一轮 " & _lastRoundCodes.Count.ToString() & " 票）——请 SwSimFailSet 第二参传类型（如 3,3），或先正常下载一轮含该编号（缓存进程内有效，重开 Excel 需重跑）"
                        Return result
                    End If
                    simTypes.Add(_lastRoundTypes(ix))
                Next
            End If
            ' Renames come from the same last-round position. An empty rename later falls back to
            ' the code as the file prefix.
            Dim simRenames As New List(Of String)
            For Each sc In simCodes
                Dim ix As Integer = _lastRoundCodes.IndexOf(sc)
                simRenames.Add(If(ix >= 0 AndAlso ix < _lastRoundRenames.Count, _lastRoundRenames(ix), ""))
            Next
            ' The recursive call passes retryFailed False, so it cannot re-enter these replay
            ' branches. It reuses the cached path, flag, merge, watermark, skip, pacing and retry
            ' settings, but takes the current password and appName.
            Dim rSim As Global.VelreDex.DictionaryCOM.DictionaryCOM = SwDownloadDocs(String.Join(",", simCodes), String.Join(",", simTypes),
                                                       _lastFailPath, String.Join(",", simRenames), _lastFailIe,
                                                       _lastFailMerge, _lastFailWatermark, _lastFailSkip,
                                                       _lastFailPerMs, _lastFailRetryTimes, password, appName, False)
            rSim("汇总") = CStr(rSim("汇总")) & "（模拟注入补下载 " & simCodes.Count.ToString() & " 票，注入已清空）"
            _simFailSet.Clear() : _simFailTypes.Clear()   ' 用完即清，不残留污染后续真下载
            Return rSim
        End If
        ' Reached only when nothing is injected. The real last-round failure cache is replayed
        ' with its cached arguments, again with retryFailed False so it cannot recurse further.
        If retryFailed AndAlso _lastFailHas AndAlso _lastFailCodes <> "" Then
            ' 真实上轮失败：用缓存的原参数重新调用自身
            Return SwDownloadDocs(_lastFailCodes, _lastFailNos, _lastFailPath, _lastFailRename, _lastFailIe,
                                  _lastFailMerge, _lastFailWatermark, _lastFailSkip, _lastFailPerMs,
                                  _lastFailRetryTimes, password, appName, False)
        End If
        ' A retry request with nothing to replay returns here, before the license check and
        ' browser login.
        If retryFailed Then result("错误") = "无失败数据可补：未注入模拟失败（SwSimFailSet）且上轮全部成功或本进程尚无失败记录" : Return result

        Try
            ' 授权校验
            If Not mApi.CheckLicenseFast(appName, 0, 0, False, True) Then
                result("错误") = "授权校验失败"
                Return result
            End If
            ' 确保浏览器已连接并登录
            If Not SwLogin("1", True, "", "88888888", "", 2, True, 1, 0) Then
                ' 无法连接浏览器→中止并反馈
                result("错误") = "浏览器/连接未就绪：无法连接单一窗口浏览器（请确认已登录单一窗口后重试）"
                ' The summary is zeroed so callers that parse 汇总 still get the usual shape.
                result("汇总") = "总数:0 成功:0 失败:0 跳过:0 中断:0"
                Return result
            End If
            ' 编号规范化：支持逗号分列，平铺
            Dim codeList As List(Of String) = SwNormalizeList(code)
            ' An empty code list stops the call before any directory or download work is done.
            If codeList.Count = 0 Then
                result("错误") = "编号参数为空"
                Return result
            End If
            ' 目录规范化：默认目录 + 末尾斜杠
            If String.IsNullOrEmpty(path) Then path = "D:\Chrome下载"
            If Not path.EndsWith("\") Then path = path & "\"
            ' A failure to create the folder is ignored here. It surfaces later as 写盘失败 on each
            ' item that reaches the write.
            Try
                System.IO.Directory.CreateDirectory(path)
            Catch

            End Try
            ' total is the last index, not the count. Three codes give total = 2, and the arrays
            ' below are sized 0..total.
            Dim total As Integer = codeList.Count - 1
            Dim noList As List(Of String) = SwNormalizeList(No)
            ' 类型参数含「|」或「｜」→每个编号都下载全部所列类型
            Dim hasSep As Boolean = False
            ' One entry with a half-width or full-width bar is enough to switch the whole call
            ' into cross-product mode.
            For Each n In noList
                If n.Contains("|") OrElse n.Contains("｜") Then hasSep = True : Exit For
            Next
            Dim dcList As New List(Of String)
            If hasSep Then
                For Each v In noList
                    ' Full-width separators are converted first, and every entry is split on both
                    ' bar and comma. For example, "3|5,7" yields the types 3, 5 and 7.
                    For Each d In v.Replace("｜", "|").Replace("，", ",").Split("|"c, ","c)
                        Dim dt = d.Trim()
                        If dt <> "" Then dcList.Add(dt)
                    Next
                Next
                ' If splitting left no usable type, the call falls back to one-type-per-code mode.
                If dcList.Count = 0 Then hasSep = False
            End If
            Dim codeCount As Integer = codeList.Count
            Dim nPerC As Integer = If(hasSep, dcList.Count, 1)
            ' For example, 2 codes × 3 types gives 6 items, so total = 5.
            If hasSep Then total = codeCount * nPerC - 1
            ' 展开：编号按 p \ nPerC 取，类型按 p Mod nPerC 取
            Dim codes(total) As String      ' 展开编号
            For t As Integer = 0 To total
                ' With nPerC = 3, item 4 takes code index 4 \ 3 = 1. Its type below is taken from
                ' index 4 Mod 3 = 1.
                codes(t) = If(hasSep, codeList(t \ nPerC), codeList(t))
            Next
            Dim docNosE(total) As String    ' 展开类型（类型号或*前缀）
            Dim ies(total) As String        ' 展开进出口
            Dim renames(total) As String    ' 展开重命名
            Dim cList As List(Of String) = If(hasSep, dcList, noList)
            Dim ieList As List(Of String) = SwNormalizeList(ie)
            Dim renList As List(Of String) = SwNormalizeList(rename)
            Dim resList As New List(Of String)
            ' 类型名解析为类型号
            For ri As Integer = 0 To cList.Count - 1
                ' A resolved value starting with "*" marks an ambiguous type name, and the loop
                ' turns it into a failure.
                resList.Add(SwDocNoResolve(cList(ri)))
            Next
            ' 只给一个值时对所有项生效
            Dim docSingle As Boolean = (resList.Count = 1 AndAlso resList(0) <> "")
            Dim ieSingle As Boolean = (ieList.Count = 1 AndAlso ieList(0) <> "")
            ' In one-type-per-code mode, types, flags and renames pair with codes by position. A
            ' missing or empty entry gives type "1", flag "I" and no rename.
            For p As Integer = 0 To total
                If hasSep Then
                    ' In cross-product mode the flag priority is: a single value, then one per
                    ' input code when the list length equals the code count, then one per expanded
                    ' position, then "I". For example, codes A,B with types 1|2 and ie "E,I" give
                    ' both A items E and both B items I.
                    Dim ix As Integer = p \ nPerC    ' 对应的输入编号序号
                    ' 类型：按 p Mod nPerC 轮取
                    docNosE(p) = resList(p Mod nPerC)
                    ' 进出口：单值→全部；按编号序号对应；按展开序号对应；默认 I
                    ies(p) = If(ieSingle, ieList(0).ToUpper(), If(ieList.Count = codeCount AndAlso ix < ieList.Count AndAlso ieList(ix) <> "", ieList(ix).ToUpper(), If(p < ieList.Count AndAlso ieList(p) <> "", ieList(p).ToUpper(), "I")))
                    ' 重命名：按编号序号对应；或按展开序号对应
                    renames(p) = If(renList.Count = codeCount AndAlso ix < renList.Count, renList(ix), If(p < renList.Count, renList(p), ""))
                Else
                    ' 类型：单值→全部；或序号对应；默认 1
                    docNosE(p) = If(docSingle, resList(0), If(p < resList.Count AndAlso resList(p) <> "", resList(p), "1"))
                    ' 进出口：单值→全部；或序号对应；默认 I
                    ies(p) = If(ieSingle, ieList(0).ToUpper(), If(p < ieList.Count AndAlso ieList(p) <> "", ieList(p).ToUpper(), "I"))
                    ' 重命名：序号对应
                    renames(p) = If(p < renList.Count, renList(p), "")
                End If
            Next
            ' 结果数组（返回给 VBA，7列）：0=编号 1=类型 2=状态 3=原由 4=大小 5=重试 6=路径
            Dim data(total, 6) As Object
            ' fail counts hard failures. brk counts interrupted items, which are excluded from
            ' fail but still listed in failCodes.
            Dim succ As Integer = 0, fail As Integer = 0, skip As Integer = 0
            ' consecHtml is not reset by a successful item, only by a health check that recovers.
            ' consecHtmlDiagCount caps the health checks at three per call.
            Dim brk As Integer = 0, consecHtml As Integer = 0, consecHtmlDiagCount As Integer = 0
            ' Once set, every later item is marked 中断 without any network request.
            Dim forceSessionLost As Boolean = False
            Dim failCodes As New List(Of String)
            Dim failTypes As New List(Of String)
            Dim succCodes As New List(Of String)
            Dim succTypes As New List(Of String)
            For i As Integer = 0 To total
                ' The timer starts before any work on the item, so the pacing wait below counts
                ' the lookups, retries and disk writes.
                Dim swTick As Stopwatch = Stopwatch.StartNew()   ' 每项计时，用于节奏控制
                ' 预填失败，成功再覆盖
                data(i, 0) = codes(i)
                data(i, 1) = docNosE(i) & "-" & SwDocTypeName(docNosE(i))
                data(i, 2) = "失败"
                data(i, 3) = ""
                data(i, 4) = 0
                data(i, 5) = 0
                data(i, 6) = ""
                ' 从第 2 项起先回报上一项终态
                If i > 0 Then SwDownloadTick(String.Format("已完成 {0}/{1}：{2} {3} {4}", i, total + 1, data(i - 1, 0), data(i - 1, 1), data(i - 1, 2)) & IIf(data(i - 1, 2).ToString() = "成功" OrElse data(i - 1, 2).ToString() = "跳过", "", "｜" & data(i - 1, 3).ToString()))
                SwDownloadTick(String.Format("下载 {0}/{1}：{2} {3}", i + 1, total + 1, data(i, 0), data(i, 1)))
                ' *前缀=类型多义须写全名
                If docNosE(i).StartsWith("*") Then
                    ' The "*" is stripped for display, and the stripped name is what goes into
                    ' failTypes.
                    data(i, 1) = docNosE(i).Substring(1)
                    data(i, 3) = "类型多义需写全名"
                    fail += 1
                    failCodes.Add(codes(i)) : failTypes.Add(docNosE(i).Substring(1))
                    Continue For
                End If
                ' 会话丢失且体检未恢复→剩余项中断
                If forceSessionLost Then
                    ' Interrupted items keep their unconverted code and type in failCodes, so
                    ' replaying the failures retries them in full.
                    data(i, 2) = "中断"
                    data(i, 3) = "会话丢失且体检未恢复"
                    brk += 1
                    failCodes.Add(codes(i)) : failTypes.Add(docNosE(i))
                    Continue For
                End If
                ' 编号转换：类型要求的编号种类与传入的不同时自动转换
                Dim useCode As String = codes(i)
                Dim expectCol As String = Nothing
                ' Only types listed in SwPackNoToCol get code conversion or a code-kind check.
                ' Other types use the code exactly as given.
                If SwPackNoToCol.TryGetValue(docNosE(i), expectCol) Then
                    ' 以 I/E 开头视为统一编号
                    Dim usIsNoDoc As Boolean = useCode.StartsWith("I", StringComparison.OrdinalIgnoreCase) OrElse useCode.StartsWith("E", StringComparison.OrdinalIgnoreCase)
                    If expectCol = "统一编号" AndAlso useCode <> "" AndAlso Not usIsNoDoc Then
                        Dim decNo As String = QueryDecNoByXHR(useCode, 1)
                        If (decNo.StartsWith("I", StringComparison.OrdinalIgnoreCase) OrElse decNo.StartsWith("E", StringComparison.OrdinalIgnoreCase)) Then
                            useCode = decNo
                            ' The flag is reset from the converted code's prefix, overriding the
                            ' value expanded earlier. This check is case-sensitive, unlike the
                            ' test above.
                            If useCode.StartsWith("E") Then
                                ies(i) = "E"
                            ElseIf useCode.StartsWith("I") Then
                                ies(i) = "I"
                            End If
                        Else
                            data(i, 3) = "编号转换失败: 报关单号转统一编号未查到"
                            fail += 1
                            failCodes.Add(codes(i)) : failTypes.Add(docNosE(i))
                            Continue For
                        End If
                        ' A short pause after each lookup, applied only when conversion succeeded.
                        Thread.Sleep(100)
                    ElseIf expectCol = "报关单号" AndAlso useCode <> "" AndAlso usIsNoDoc Then
                        Dim dv As String = QueryDecNoByXHR(useCode, 2)
                        ' Answers starting with "__" are treated as failure markers. An answer is
                        ' accepted only if it is non-empty and numeric.
                        Dim dvOk As Boolean = dv <> "" AndAlso Not dv.StartsWith("__")
                        If dvOk AndAlso dv.Trim().Length > 0 AndAlso IsNumeric(dv) Then   ' 必须是数字编号，不是任意文本
                            useCode = dv.Trim()
                        Else
                            data(i, 3) = "编号转换失败: 统一编号转报关单号未查到"
                            fail += 1
                            failCodes.Add(codes(i)) : failTypes.Add(docNosE(i))
                            Continue For
                        End If
                        Thread.Sleep(100)
                    End If
                    ' 需专用编号的类型却传入统一编号或报关单号→中断该项并反馈
                    If expectCol <> "统一编号" AndAlso expectCol <> "报关单号" AndAlso useCode <> "" Then
                        If usIsNoDoc Then
                            data(i, 3) = "编号类型不符: " & expectCol & "需通知书专用编号，传入的是统一编号(" & useCode & ")"
                            fail += 1
                            failCodes.Add(codes(i)) : failTypes.Add(docNosE(i))
                            Continue For
                        ElseIf SwLooksCustomsNo(useCode) Then
                            data(i, 3) = "编号类型不符: " & expectCol & "需通知书专用编号，传入的是报关单号(" & useCode & ")"
                            fail += 1
                            failCodes.Add(codes(i)) : failTypes.Add(docNosE(i))
                            Continue For
                        End If
                    End If
                End If
                ' 类型号解析：非数字且非空→未知类型
                Dim nameNo As Integer = 0
                ' A non-numeric type fails the item. An empty type falls back to type 1.
                If Not Integer.TryParse(docNosE(i), nameNo) Then
                    If docNosE(i).Trim() <> "" Then
                        data(i, 3) = "未知单据类型: " & docNosE(i) & "（用类型号或 SwDocUserAlias 加别名）"
                        fail += 1
                        failCodes.Add(codes(i)) : failTypes.Add(docNosE(i))
                        Continue For
                    End If
                    nameNo = 1
                End If
                ' 构造url（附带返回文件名后缀）
                Dim appName3 As String = ""
                ' appName3 starts empty and is read afterwards as the filename suffix. An empty
                ' URL means the type number is unknown.
                Dim url As String = SwDocUrl(nameNo, useCode, ies(i), appName3)
                If url = "" Then data(i, 3) = "未知单据类型" & docNosE(i) : fail += 1 : failCodes.Add(codes(i)) : failTypes.Add(docNosE(i)) : Continue For
                ' The file prefix uses the rename or the original input code, never the converted
                ' code, so file names stay stable across conversions.
                Dim badPrefix As String = If(renames(i) <> "", renames(i), codes(i))
                ' 多类型展开且不合并时，文件名未带后缀→用类型名区分
                If hasSep AndAlso Not merge AndAlso appName3 = "" Then appName3 = SwDocTypeName(docNosE(i))
                ' 下载路径
                Dim badPath As String
                If merge Then
                    ' Merge parts carry _P plus the type number, so parts of the same code stay
                    ' distinct until they are merged.
                    badPath = path & badPrefix & appName3 & "_P" & docNosE(i) & ".pdf"
                Else
                    badPath = path & badPrefix & appName3 & ".pdf"
                End If
                data(i, 6) = badPath
                ' Skipped items still record their path in column 6, so the merge step includes
                ' them.
                If skipExisting AndAlso SwFileIsPdf(badPath) Then
                    data(i, 2) = "跳过"
                    data(i, 3) = "磁盘已有有效文件"
                    data(i, 4) = (New FileInfo(badPath)).Length
                    skip += 1
                Else
                    ' 下载
                    Dim pdfBytes As Byte() = Nothing
                    Dim attempt As Integer = 0, isPdf As Boolean = False, consecHtmlItem As Boolean = False
                    Dim finalReason As String = "下载失败", serverEmptyConfirmed As Boolean = False
                    ' The loop makes up to retryTimes + 1 fetches, e.g. three when retryTimes = 2.
                    ' An HTML response stops it at once, without retrying.
                    While Not isPdf AndAlso Not consecHtmlItem AndAlso attempt <= retryTimes
                        If attempt > 0 Then
                            ' The wait is 1 s before the second fetch and 3 s before each later
                            ' one.
                            Dim backoff As Integer = If(attempt = 1, 1000, 3000)
                            DebugLog(String.Format("[SwDownloadDocs] 第{0}项第{1}次尝试，退避{2}ms", i + 1, attempt + 1, backoff))
                            Thread.Sleep(backoff)
                        End If
                        pdfBytes = DownloadPdfBytesByHttp(url, True, 60000)
                        ' The "%PDF-" signature is required. Anything shorter than 5 bytes counts
                        ' as non-PDF.
                        If pdfBytes IsNot Nothing AndAlso pdfBytes.Length >= 5 AndAlso Encoding.ASCII.GetString(pdfBytes, 0, 5) = "%PDF-" Then
                            isPdf = True
                            ' PDF 签名正确仍需判实质空
                            Dim emptyReason As String = SwPdfEmptyReason(pdfBytes)
                            If emptyReason <> "" Then
                                ' 字节过少可重试，其余为服务器确定性空，不再重试
                                isPdf = False : finalReason = "空文件(" & emptyReason & ")"
                                ' Only a reason starting with 字节过少 retries. Any other empty reason
                                ' ends the loop as a confirmed server-side empty file.
                                If emptyReason.StartsWith("字节过少") Then attempt += 1 Else serverEmptyConfirmed = True : Exit While
                            End If
                        ElseIf SwBytesLookHtml(pdfBytes) Then
                            consecHtmlItem = True
                            finalReason = "HTML页面[" & SwExtractHtmlTitle(pdfBytes) & "]"
                        Else
                            attempt += 1
                            finalReason = If(pdfBytes Is Nothing, "空响应", "非PDF字节")
                        End If
                    End While
                    If consecHtmlItem Then
                        consecHtml += 1
                        ' 登录页→直接体检；其他 HTML 连续≥3 项才体检；体检最多 3 次
                        Dim isLoginPage As Boolean = (finalReason.Contains("登录") OrElse finalReason.ToLower().Contains("login") OrElse finalReason.ToLower().Contains("cas"))

                        ' A login page triggers a check at once. Other HTML triggers one when the
                        ' running count reaches 3, and no more than three checks run per call.
                        If (isLoginPage OrElse consecHtml >= 3) AndAlso consecHtmlDiagCount < 3 Then
                            consecHtmlDiagCount += 1
                            DebugLog(String.Format("[SwDownloadDocs] HTML{0} → EnsurePageHealth 服务级体检", If(isLoginPage, "登录页", "连续" & consecHtml & "项")))
                            If EnsurePageHealth("1", False, "", False, 1, password, isLoginPage) Then
                                consecHtml = 0   ' 体检证明在线，后续项继续下载
                                DebugLog("[SwDownloadDocs] 体检自愈恢复，后续项继续")
                            Else
                                ' The item that triggered the failed check is counted in fail.
                                ' Only the items after it become 中断.
                                forceSessionLost = True
                                DebugLog("[SwDownloadDocs] 体检未恢复，剩余项中断")
                            End If
                        End If
                        ' The recovered note is added only when the check run for this item
                        ' succeeded.
                        data(i, 3) = finalReason & If(consecHtmlDiagCount > 0 AndAlso consecHtml = 0 AndAlso Not forceSessionLost, "(已体检恢复)", "")
                        fail += 1
                        failCodes.Add(codes(i)) : failTypes.Add(docNosE(i))
                    ElseIf Not isPdf Then
                        ' attempt counts the fetches that were retried. For a confirmed
                        ' server-side empty file it stays at the count before that fetch.
                        data(i, 3) = finalReason & If(serverEmptyConfirmed, "(服务器确定性空，未重试)", "(重试" & retryTimes & "次仍失败)")
                        data(i, 5) = attempt
                        fail += 1
                        failCodes.Add(codes(i)) : failTypes.Add(docNosE(i))
                    Else
                        ' A failed write counts as a failure, even though the bytes were fetched.
                        Dim written As Boolean = True
                        Try
                            ' 文件已经生成，可以不管水印是否失败
                            IO.File.WriteAllBytes(badPath, pdfBytes)
                            data(i, 4) = pdfBytes.Length
                            data(i, 5) = attempt
                        Catch ex As Exception
                            data(i, 3) = "写盘失败:" & ex.Message
                            fail += 1
                            failCodes.Add(codes(i)) : failTypes.Add(docNosE(i))
                            written = False
                        End Try
                        If written Then
                            ' 水印（非合并时；水印失败不影响已存文件）
                            If Not merge AndAlso watermarkPath <> "" Then
                                Try
                                    ' A failed watermark keeps the status 成功 and only changes the
                                    ' reason text. The file without the watermark stays on disk.
                                    If Not AddWatermarkToFile(badPath, watermarkPath) Then data(i, 3) = "成功(水印失败,文件已存)"
                                Catch
                                    data(i, 3) = "成功(水印异常,文件已存)"
                                End Try
                            End If
                            data(i, 2) = "成功"
                            ' "-" marks a clean success, so the reason column is never blank for
                            ' successful rows.
                            If data(i, 3).ToString() = "" Then data(i, 3) = "-"
                            succ += 1
                            succCodes.Add(codes(i)) : succTypes.Add(docNosE(i))
                        End If
                    End If
                End If
                ' 防拥堵：每项至少占满节奏毫秒
                If perItemMs > 0 Then
                    Dim wait As Integer = perItemMs - CInt(swTick.ElapsedMilliseconds)
                    If wait > 0 Then Thread.Sleep(wait)
                End If
            Next
            ' 最后一项终态回报（循环内只报上一项，末项在这补）
            SwDownloadTick(String.Format("已完成 {0}/{1}：{2} {3} {4}", total + 1, total + 1, data(total, 0), data(total, 1), data(total, 2)) & IIf(data(total, 2).ToString() = "成功" OrElse data(total, 2).ToString() = "跳过", "", "｜" & data(total, 3).ToString()))
            SwDownloadTick(String.Format("本轮下载结束：成功 {0}，失败 {1}，跳过 {2}，中断 {3}", succ, fail, skip, brk) & If(merge, "（合并收尾中…）", ""))
            ' 合并模式宁缺毋滥：有任一项失败/中断即不出成品，分件留盘
            If merge Then
                ' Skipped items count as present and are merged with the downloaded ones.
                If fail = 0 AndAlso brk = 0 Then
                    ' The merged file is named after the first expanded item only.
                    Dim mergeOut As String = If(renames(0) <> "", renames(0), codes(0))   ' 合并成品命名：重命名（空则编号）.pdf
                    Dim mergeOutPath As String = path & mergeOut & ".pdf"
                    Dim pdfList As New List(Of String)
                    ' The parts are merged in expansion order: code-major, then type-minor.
                    For p As Integer = 0 To total : pdfList.Add(CStr(data(p, 6))) : Next
                    If SwMergePdfFiles(pdfList, mergeOutPath) Then
                        Dim wMark As String = "-"
                        If watermarkPath <> "" Then
                            If AddWatermarkToFile(mergeOutPath, watermarkPath) Then wMark = "含水印" Else wMark = "水印失败(成品已生成)"
                        End If
                        ' Every row now points at the merged file. Each row keeps its 成功 or 跳过
                        ' status, while its reason becomes the merge result. Part files are
                        ' deleted, including pre-existing ones that were skipped.
                        For p As Integer = 0 To total
                            data(p, 6) = mergeOutPath
                            data(p, 3) = "合并成功" & wMark
                            ' 成品生成后删除分件，只留成品
                            If IO.File.Exists(pdfList(p)) Then
                                Try : IO.File.Delete(pdfList(p)) : Catch : End Try
                            End If
                        Next
                        DebugLog(String.Format("[SwDownloadDocs] 合并完成: {0}", mergeOutPath))
                    Else
                        ' A partial merged file is removed so that a rerun cannot skip it as an
                        ' existing file.
                        If IO.File.Exists(mergeOutPath) Then
                            Try : IO.File.Delete(mergeOutPath) : Catch : End Try
                        End If
                        For p As Integer = 0 To total
                            data(p, 2) = "失败" : data(p, 3) = "合并阶段失败(分件留盘,重跑可补)"
                        Next
                        succ = 0
                        skip = 0
                        ' All items count as failed and the skip count is cleared, so a replay of
                        ' the failures rebuilds every part.
                        fail = total + 1  ' 合并失败：全部计为失败
                        failCodes.Clear() : failTypes.Clear() : succCodes.Clear() : succTypes.Clear()
                        For p As Integer = 0 To total : failCodes.Add(codes(p)) : failTypes.Add(docNosE(p)) : Next
                    End If
                Else
                    ' 有失败/中断项→不出成品，分件留盘待补
                    DebugLog(String.Format("[SwDownloadDocs] 合并模式有{0}个失败/中断项，宁缺毋滥不出成品；分件留盘待补", fail + brk))
                End If
            End If
            ' data 转 object 二维（1起标，方便 VBA Range.Value 写出）
            Dim dataReturn As Object = Array.CreateInstance(GetType(Object), {total + 1, 7}, {1, 1})
            For dj As Integer = 0 To total
                dataReturn(dj + 1, 1) = data(dj, 0)
                dataReturn(dj + 1, 2) = data(dj, 1)
                dataReturn(dj + 1, 3) = data(dj, 2)
                dataReturn(dj + 1, 4) = data(dj, 3)
                dataReturn(dj + 1, 5) = data(dj, 4)
                dataReturn(dj + 1, 6) = data(dj, 5)
                dataReturn(dj + 1, 7) = data(dj, 6)
            Next
            result("数据") = dataReturn
            ' 耗时
            Dim totalSeconds As Integer = CInt((DateTime.Now - startTime).TotalSeconds)
            result("汇总") = String.Format("总数:{0} 成功:{1} 失败:{2} 跳过:{3} 中断:{4} 耗时:{5}s",
                                           total + 1, succ, fail, skip, brk, totalSeconds)
            result("失败编号") = String.Join(",", failCodes)
            result("失败类型") = String.Join(",", failTypes)
            ' 缓存真实失败集：供下轮 retryFailed 一键原参补下载
            SwCacheLastFail(result, codes, docNosE, renames)
            result("总数") = total + 1
            result("成功") = succ
            result("失败") = fail
            result("跳过") = skip
            result("中断") = brk
            result("耗时") = totalSeconds
            result("成功编号") = String.Join(",", succCodes)
            result("成功类型") = String.Join(",", succTypes)
            ' Interrupted items alone are also enough to set this message.
            If fail + brk > 0 Then result("错误") = "部分项失败，可将失败编号/失败类型原样回喂同方法补缺"
            DebugLog("[SwDownloadDocs] " & CStr(result("汇总")))
            Return result
        Catch ex As Exception
            result("错误") = "异常:" & ex.Message
            Return result
        End Try
    End Function


End Class
End Namespace
