' Queries customs declaration data from the single-window service and downloads files over HTTP.
' Declaration queries build a JSON body or a query string, send it through FetchByXHR with a 15000
' ms timeout, and return raw or decrypted JSON, a single extracted value, or a DictionaryCOM
' holding tabulated rows. QueryDecNoByXHR first tries QueryCusDecRetByXHR for unified numbers and
' then falls back to the same paged cusQueryNew search that QueryDecListByXHR walks page by page.
' Several query methods report failures as strings starting with "__ERROR__" instead of throwing.
' FastDownload streams one URL to disk through the shared _httpClientLong, and FastDownloadBatch
' runs it on thread-pool tasks throttled by a semaphore.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Threading.Tasks
Imports System.IO
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports SuperSocket.ClientEngine
Imports WebSocket4Net
Imports Newtonsoft.Json.Linq
Imports System.Drawing
Imports MySql.Data.MySqlClient
Imports System.Net.Http
Namespace CDPWebSocket

    Partial Public Class CDPWebSocket

        ' ============================================================
        '  海关单一窗口接口
        ' ============================================================

#Region "擎链 - 查询报关单详情"

        ''' <summary>
        ''' 查询报关单详情
        ''' </summary>
        ''' <param name="cusCiqNo">报关单统一编号（长度 20）</param>
        ''' <param name="encryptString">加密字符串</param>
        Public Function QueryDeclarationDetail(cusCiqNo As String, encryptString As String) As String Implements ICDPWebSocket.QueryDeclarationDetail
            Try
                ' The first character of the unified number is sent as cusIEFlag; a null or empty
                ' cusCiqNo makes Substring throw, and the Catch below turns that into a wrapped
                ' exception.
                Dim cusIEFlag = cusCiqNo.Substring(0, 1)
                ' The doubled braces are String.Format escapes that produce literal JSON braces;
                ' operationType and fromList are fixed values.
                Dim fullData = String.Format("{{""cusCiqNo"":""{0}"",""cusIEFlag"":""{1}"",""operationType"":""cusEdit"",""encryptString"":""{2}"",""fromList"":""1""}}", cusCiqNo, cusIEFlag, encryptString)
                ' The raw response goes straight to DecryptDeclarationJson, and its result is
                ' returned unchanged.
                Dim rawResponse = FetchByXHR("https://swapp.singlewindow.cn/decserver/sw/dec/merge/ddt_0ptxun", "POST", fullData, Nothing, "application/json;charset=UTF-8", 15000)
                Return DecryptDeclarationJson(rawResponse)
            Catch ex As System.Exception
                ' Unlike the methods below, failures are rethrown with cusCiqNo in the message and
                ' the original kept as InnerException, so callers must catch rather than test for
                ' "__ERROR__".
                Throw New System.Exception($"获取报关单详情失败 [cusCiqNo={cusCiqNo}]: {ex.Message}", ex)
            End Try
        End Function

#End Region

        ''' <summary>
        ''' 查询报关单申报回执列表
        ''' </summary>
        ''' <param name="cusCiqNo">报关单统一编号（长度 20）</param>
        ''' <returns>原始 JSON 响应</returns>
        Public Function QueryCusDecRetByXHR(cusCiqNo As String) As String Implements ICDPWebSocket.QueryCusDecRetByXHR
            Try
                ' Input shorter than two characters is rejected before any request is sent, even
                ' though Substring(0, 1) would work on one character.
                If String.IsNullOrEmpty(cusCiqNo) OrElse cusCiqNo.Length < 2 Then
                    Return "__ERROR__: 统一编号不能为空"
                End If
                ' Upper-casing lets a lower-case "i" or "e" prefix select the same cusRemark as
                ' the upper-case one.
                Dim ie As String = cusCiqNo.Substring(0, 1).ToUpper()
                Dim cusRemark As String
                ' The cusRemark strings are sent exactly as written; any other leading character
                ' returns an error string without contacting the server.
                Select Case ie
                    Case "I" : cusRemark = "11000000000000000003"
                    Case "E" : cusRemark = "00010000000"
                    Case Else : Return "__ERROR__: 统一编号首字符必须是 I（进口）或 E（出口）"
                End Select
                ' Ticks divided by 10000 gives local milliseconds since year 1 (e.g.
                ' 638000000000000000 ticks becomes 63800000000000), used only as the "_" query
                ' value, unlike the Unix milliseconds used by the other queries.
                Dim ts As Long = DateTime.Now.Ticks \ 10000
                ' Only the first ten receipts are requested, newest noticeDate first.
                Dim xhrUrl As String =
                    "https://swapp.singlewindow.cn/decserver/sw/dec/common/queryCusDecRet?" &
                    $"cusCiqNo={cusCiqNo}" &
                    $"&cusRemark={cusRemark}" &
                    "&limit=10&offset=0&stName=noticeDate&stOrder=desc" &
                    $"&_={ts}"
                ' The response is returned unparsed; QueryDecNoByXHR reads rows[0] from it.
                Return FetchByXHR(xhrUrl, "GET", "", Nothing, "application/json;charset=UTF-8", 15000)
            Catch ex As System.Exception
                ' The "__ERROR__" prefix is the marker that QueryDecNoByXHR tests with StartsWith
                ' to skip this result.
                Return "__ERROR__: " & ex.Message
            End Try
        End Function

        Public Function QueryDecAcdAgrByXHR(decNo As String, Optional backJson As Boolean = False) As String Implements ICDPWebSocket.QueryDecAcdAgrByXHR

            ' There is no Try here, so exceptions from FetchByXHR or mJson.Get_ reach the caller.
            Dim url As String = "https://swapp.singlewindow.cn/decserver/sw/dec/merge/queryDecAcdAgr"

            ' decNo is placed as the only element of the paraList array.
            Dim payload As String = "{""paraList"":[""" & decNo & """]}"

            Dim res As String = FetchByXHR(
                url, "POST", payload,
                Nothing,
                "application/json;charset=UTF-8",
                15000
            )

            ' With backJson the whole response is returned; otherwise only the first element of
            ' its list array.
            If backJson Then Return res

            Return mJson.Get_(res, ".list[0]")

        End Function

        ''' <summary>
        ''' 查询报关单号：根据输入编号找到对应的报关单号，mode_0互换1返统一编号2返海关编号3返完整json
        ''' </summary>
        Public Function QueryDecNoByXHR(no As String, Optional mode_0互换1返统一编号2返海关编号3返完整json As Integer = 0) As String Implements ICDPWebSocket.QueryDecNoByXHR
            ' Any exception in the body becomes "__ERROR__:" with no space after the colon, unlike
            ' QueryCusDecRetByXHR.
            Try
                ' Null is treated as empty, and empty input returns "" without a request.
                Dim tmpStr As String = If(no, "").Trim()
                If tmpStr = "" Then Return ""

                Dim isCusCiqNo As Boolean = tmpStr.StartsWith("I", StringComparison.OrdinalIgnoreCase) _
                              OrElse tmpStr.StartsWith("E", StringComparison.OrdinalIgnoreCase)
                Dim ie As String = "I"
                If isCusCiqNo Then
                    ie = tmpStr.Substring(0, 1).ToUpper()
                ElseIf tmpStr.Length >= 9 AndAlso tmpStr(8) = "0"c Then
                    ie = "E"
                End If
                ' Exactly one of entryId and cusCiqNo carries the input; the other is sent empty
                ' in the search JSON.
                Dim entryId As String = If(isCusCiqNo, "", tmpStr)
                Dim cusCiqNo As String = If(isCusCiqNo, tmpStr, "")

                Dim mode As Integer = mode_0互换1返统一编号2返海关编号3返完整json
                ' Out-of-range modes fall back to 0, which returns the other kind of number.
                If mode < 0 OrElse mode > 3 Then mode = 0

                ' When the caller asks for the kind of number already supplied, it is echoed back
                ' without any request, e.g. mode 1 with an input starting "I".
                If (mode = 1 AndAlso isCusCiqNo) OrElse (mode = 2 AndAlso Not isCusCiqNo) Then Return tmpStr

                ' Both updateTime and updateTimeEnd in the search JSON are set to today's date.
                Dim today As String = Date.Today.ToString("yyyy-MM-dd")

                Dim decStatusInfoJson As String =
        "{" &
        """cusCiqNoHidden"":"""", " &
        """dclTrnRelFlagHidden"":"""", " &
        """transPreNoHidden"":"""", " &
        """cusIEFlagHidden"":"""", " &
        """cusOrgCode"":"""", " &
        """dclTrnRelFlag"":""0"", " &
        """cusDecStatus"":"""", " &
        """etpsCategory"":""A"", " &
        """cusIEFlag"":""" & ie & """, " &
        """entryId"":""" & entryId & """, " &
        """cusCiqNo"":""" & cusCiqNo & """, " &
        """cnsnTradeCode"":"""", " &
        """billNo"":"""", " &
        """customMaster"":"""", " &
        """tableFlag"":""0"", " &
        """updateTime"":""" & today & """, " &
        """updateTimeEnd"":""" & today & """, " &
        """operateDate"":""1"", " &
        """verifyCode"":"""", " &
        """queryPage"":""cusBasicQuery"", " &
        """operType"":""0""" &
        "}"

                ' The JSON is percent-encoded three times, each pass escaping the '%' of the
                ' previous one, so '{' becomes %7B, then %257B, then %25257B.
                Dim encoded As String = Uri.EscapeDataString(Uri.EscapeDataString(Uri.EscapeDataString(decStatusInfoJson)))
                ' The "_" value is the current Unix time in milliseconds.
                Dim queryUrlBase As String =
        "https://swapp.singlewindow.cn/decserver/sw/dec/merge/cusQueryNew" &
        "?limit=10&offset=0&stName=updateTime&stOrder=desc" &
        "&decStatusInfo=" & encoded &
        "&_=" & DateTimeOffset.Now.ToUnixTimeMilliseconds()

                ' For unified numbers the receipt list is tried first; when it yields an answer,
                ' the search request below is never sent.
                If isCusCiqNo Then
                    Dim retJson As String = QueryCusDecRetByXHR(tmpStr)
                    ' An empty or error receipt response, or one without a usable row, falls
                    ' through to the search.
                    If Not String.IsNullOrEmpty(retJson) AndAlso Not retJson.StartsWith("__ERROR__") Then
                        Try
                            ' Here mode can only be 0, 2 or 3, because mode 1 with a unified
                            ' number returned earlier; mode 3 takes the whole first row only if it
                            ' looks like a JSON object.
                            If mode = 3 Then
                                Dim rowObj As String = mJson.Get_(retJson, ".rows[0]")
                                If Not String.IsNullOrEmpty(rowObj) AndAlso rowObj <> "null" AndAlso rowObj.Trim().StartsWith("{") Then
                                    Return rowObj.Trim()
                                End If
                            Else
                                Dim fromRet As String = mJson.Get_(retJson, ".rows[0].entryId")
                                If Not String.IsNullOrEmpty(fromRet) AndAlso fromRet <> "null" Then
                                    Return fromRet.Trim()
                                End If
                            End If
                        Catch
                        End Try
                    End If
                End If

                ' Fallback search, also used directly for entry numbers.
                Dim rawJson As String = FetchByXHR(queryUrlBase, "GET", "", Nothing, "application/json;charset=UTF-8", 15000)
                If String.IsNullOrEmpty(rawJson) Then Return ""
                ' Error strings from FetchByXHR are passed through unchanged.
                If rawJson.StartsWith("__ERROR__") Then Return rawJson

                Try
                    ' A total of "0" or "null" means no match and returns ""; a failure to read
                    ' total is ignored and the row lookup still runs.
                    Dim total As String = mJson.Get_(rawJson, ".total")
                    If total = "0" OrElse total = "null" Then Return ""
                Catch
                End Try

                ' Candidate array names are tried in order, and the first one that yields a
                ' non-empty, non-"null" value wins.
                Dim rowPaths As String() = {".rows[0]", ".data[0]", ".list[0]", ".result[0]"}

                If mode = 3 Then
                    For Each p In rowPaths
                        Try
                            Dim obj As String = mJson.Get_(rawJson, p)
                            If Not String.IsNullOrEmpty(obj) AndAlso obj <> "null" AndAlso obj.Trim().StartsWith("{") Then
                                Return obj.Trim()
                            End If
                        Catch
                        End Try
                    Next
                Else
                    ' Mode 1 reads cusCiqNo and mode 2 reads entryId; mode 0 reads the opposite of
                    ' the input kind, so an entry number given with mode 0 returns cusCiqNo.
                    Dim fieldName As String
                    Select Case mode
                        Case 1 : fieldName = "cusCiqNo"
                        Case 2 : fieldName = "entryId"
                        Case Else : fieldName = If(isCusCiqNo, "entryId", "cusCiqNo")
                    End Select

                    For Each rp In rowPaths
                        Dim fullPath As String = rp & "." & fieldName
                        Try
                            Dim valStr As String = mJson.Get_(rawJson, fullPath)
                            If Not String.IsNullOrEmpty(valStr) AndAlso valStr <> "null" Then
                                Return valStr.Trim()
                            End If
                        Catch
                        End Try
                    Next
                End If

                ' If no path matched, at most the first 200 characters of the response are
                ' returned behind a "__RAW__:" prefix.
                Dim rawSnippet As String = rawJson
                If rawSnippet.Length > 200 Then rawSnippet = rawSnippet.Substring(0, 200)
                Return "__RAW__:" & rawSnippet

            Catch ex As System.Exception
                Return "__ERROR__:" & ex.Message
            End Try
        End Function

        Public Function QueryDecListByXHR(
    Optional ie As String = "",
    Optional dateStart As String = "",
    Optional dateEnd As String = ""
) As DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.QueryDecListByXHR
            ' D is returned on every path with at least a status key; on most paths each English
            ' key is mirrored by a Chinese key holding the same value.
            Dim D As New DictionaryCOM.DictionaryCOM
            Dim queryStatus As String = "ok"
            D("status") = queryStatus

            Try
                ' 规整 ie 与日期
                Dim ieStr As String = If(ie, "").Trim().ToUpper()
                If ieStr <> "I" AndAlso ieStr <> "E" Then ieStr = ""
                Dim d1 As String = If(dateStart, "").Trim()
                Dim d2 As String = If(dateEnd, "").Trim()
                ' CDate parses with the current culture; an unparseable date returns an error
                ' status before any request is made.
                Try
                    If d1 <> "" Then d1 = CDate(d1).ToString("yyyy-MM-dd")
                    If d2 <> "" Then d2 = CDate(d2).ToString("yyyy-MM-dd")
                Catch
                    D("status") = "error:日期参数无法识别（dateStart=" & d1 & " dateEnd=" & d2 & "，应为 yyyy-MM-dd）"
                    D("状态") = D("status")
                    Return D
                End Try
                ' A missing start date becomes today, and a missing end date equals the start, so
                ' giving neither queries only today.
                If d1 = "" Then d1 = Date.Today.ToString("yyyy-MM-dd")
                If d2 = "" Then d2 = d1

                Dim decStatusInfoJson As String =
                "{""cusCiqNoHidden"":"""", " &
                """dclTrnRelFlagHidden"":"""", " &
                """transPreNoHidden"":"""", " &
                """cusIEFlagHidden"":"""", " &
                """cusOrgCode"":"""", " &
                """dclTrnRelFlag"":""0"", " &
                """cusDecStatus"":"""", " &
                """etpsCategory"":""A"", " &
                """cusIEFlag"":""" & ieStr & """, " &
                """entryId"":"""", " &
                """cusCiqNo"":"""", " &
                """cnsnTradeCode"":"""", " &
                """billNo"":"""", " &
                """customMaster"":"""", " &
                """tableFlag"":""0"", " &
                """updateTime"":""" & d1 & """, " &
                """updateTimeEnd"":""" & d2 & """, " &
                """operateDate"":""1"", " &
                """verifyCode"":"""", " &
                """queryPage"":""cusBasicQuery"", " &
                """operType"":""0""}"

                ' Same triple encoding as in QueryDecNoByXHR.
                Dim encoded As String =
                Uri.EscapeDataString(
                Uri.EscapeDataString(
                Uri.EscapeDataString(decStatusInfoJson)))

                ' offset and "_" are appended for each page inside the loop.
                Dim xhrUrlBase As String =
                "https://swapp.singlewindow.cn/decserver/sw/dec/merge/cusQueryNew" &
                "?limit=10&stName=updateTime&stOrder=desc" &
                "&decStatusInfo=" & encoded

                Dim decList As New List(Of JObject)()
                ' -1 means total has not been read yet.
                Dim total As Integer = -1
                Dim offset As Integer = 0
                Dim requestCount As Integer = 0
                Dim pageBreakMsg As String = ""

                ' At most 500 requests are made; at 10 rows per page that covers up to 5000 rows.
                Do While requestCount < 500
                    Dim url As String =
                    xhrUrlBase &
                    "&offset=" & offset.ToString() &
                    "&_=" & DateTimeOffset.Now.ToUnixTimeMilliseconds()

                    Dim rawJson As String =
                    FetchByXHR(url, "GET", "", Nothing,
                               "application/json;charset=UTF-8", 15000)

                    ' An empty response ends paging; rows already collected are still returned,
                    ' with this note added to "ok".
                    If String.IsNullOrEmpty(rawJson) Then
                        pageBreakMsg = "（第" & (requestCount + 1).ToString() & "页空响应止）"
                        Exit Do
                    End If
                    If rawJson.StartsWith("__ERROR__") Then
                        ' Substring(9) drops the 9-character "__ERROR__" prefix, and this status
                        ' later overrides the "ok" result while keeping the rows already gathered.
                        D("status") = "error:" & rawJson.Substring(9)
                        pageBreakMsg = "（XHR 失败止）"
                        Exit Do
                    End If

                    Dim root As JObject = Nothing
                    Try
                        root = JObject.Parse(rawJson)
                    Catch ex As System.Exception
                        D("status") = "error:响应解析失败 " & ex.Message
                        pageBreakMsg = "（解析失败止）"
                        Exit Do
                    End Try

                    ' total is read only from the first page; a missing or unparseable value
                    ' leaves 0, which turns off the total-based stop below.
                    If total < 0 Then
                        Dim totalTok As JToken = root("total")
                        If totalTok IsNot Nothing AndAlso totalTok.Type <> JTokenType.Null Then
                            Integer.TryParse(totalTok.ToString(), total)
                        End If
                        If total < 0 Then total = 0
                    End If

                    Dim rowsToken As JToken = root("rows")
                    Dim rowsArr As JArray = TryCast(rowsToken, JArray)
                    ' An empty or missing rows array is the normal end of paging.
                    If rowsArr Is Nothing OrElse rowsArr.Count = 0 Then
                        Exit Do
                    End If

                    ' Entries that are not JSON objects are skipped.
                    For Each item As JToken In rowsArr
                        Dim obj As JObject = TryCast(item, JObject)
                        If obj IsNot Nothing Then decList.Add(obj)
                    Next

                    ' offset advances by the rows actually received, not by the fixed limit of 10.
                    offset += rowsArr.Count
                    requestCount += 1

                    ' Paging stops once the collected count reaches total; otherwise it pauses 200
                    ' ms between requests, with no pause after the 500th.
                    If total > 0 AndAlso decList.Count >= total Then Exit Do
                    If requestCount < 500 Then Thread.Sleep(200)
                Loop

                ' The cap note is added only when the cap was hit before total was reached or with
                ' no known total.
                If requestCount >= 500 AndAlso (total <= 0 OrElse decList.Count < total) Then
                    pageBreakMsg = "（达 500 页上限止）"
                End If

                Dim rowCnt As Integer = decList.Count
                ' At least one row is allocated, so an empty result yields a single row of empty
                ' strings instead of a zero-sized array.
                Dim arrRows As Integer = If(rowCnt > 0, rowCnt, 1)
                ' A two-dimensional Object array of rows by QUERY_LIST_FIELDS.Length, with both
                ' dimensions starting at 1.
                Dim rowsArray As Array = Array.CreateInstance(
                    GetType(Object),
                    New Integer() {arrRows, QUERY_LIST_FIELDS.Length},
                    New Integer() {1, 1}
                )
                Dim jsonArray As New JArray()

                ' Every cell is pre-filled with "" so cells that are skipped or never written are
                ' never Nothing.
                For ri As Integer = 1 To arrRows
                    For ci As Integer = 1 To QUERY_LIST_FIELDS.Length
                        rowsArray.SetValue("", ri, ci)
                    Next
                Next

                For srcIdx As Integer = 1 To rowCnt
                    Dim srcObj As JObject = decList(srcIdx - 1)
                    Dim jsonRow As New JObject()
                    For ci As Integer = 1 To QUERY_LIST_FIELDS.Length
                        Dim fld As String = QUERY_LIST_FIELDS(ci - 1)
                        ' An empty first field name makes column 1 hold the 1-based row number,
                        ' which is not copied into the JSON row; other empty names leave their
                        ' column "" and are skipped.
                        If ci = 1 AndAlso fld = "" Then
                            rowsArray.SetValue(srcIdx.ToString(), srcIdx, ci)
                            Continue For
                        End If
                        If fld = "" Then Continue For
                        Dim val As String = ""
                        Dim tok As JToken = Nothing
                        ' Missing or JSON-null fields become "".
                        If srcObj.TryGetValue(fld, tok) AndAlso tok IsNot Nothing AndAlso tok.Type <> JTokenType.Null Then
                            val = tok.ToString()
                        End If
                        val = If(val, "").Trim()
                        rowsArray.SetValue(val, srcIdx, ci)
                        jsonRow(fld) = val
                    Next
                    jsonArray.Add(jsonRow)
                Next

                Dim jsonStr As String = jsonArray.ToString()
                ' The final status is "ok", "ok" plus a stop note, or an earlier error status; for
                ' example, an XHR failure on page 3 yields "error:..." while the rows from pages 1
                ' and 2 are still returned.
                Dim queryStatusFinal As String = "ok"
                If pageBreakMsg <> "" Then queryStatusFinal = "ok" & pageBreakMsg
                If D("status").ToString() <> "ok" Then queryStatusFinal = D("status").ToString()

                D("json") = jsonStr
                D("rows") = rowsArray
                ' Clamping keeps total at 0 rather than -1 when the loop stopped before any page
                ' was parsed.
                D("total") = Math.Max(total, 0)
                D("count") = rowCnt

                D("Json") = jsonStr
                D("数据") = rowsArray
                D("总数") = Math.Max(total, 0)
                D("行数") = rowCnt
                D("status") = queryStatusFinal
                D("状态") = queryStatusFinal

                Return D

            Catch ex As System.Exception
                ' The exception path sets only the status keys, so json, rows, total and count are
                ' absent.
                D("status") = "error:" & ex.Message
                D("状态") = D("status")
                Return D
            End Try
        End Function

        ''' <summary>
        ''' 检查异步请求是否已完成（非阻塞）
        ''' </summary>
        Public Function IsRequestComplete(requestId As String) As Boolean
            ' An unknown requestId returns False, the same as a request that is still running.
            If Not _asyncTasks.ContainsKey(requestId) Then Return False
            Return _asyncTasks(requestId).IsCompleted
        End Function

        ''' <summary>
        ''' 高性能大文件下载（同步调用，直接下载到目标路径）
        ''' </summary>
        ''' <returns>空字符串=成功，否则返回失败原因</returns>
        Public Function FastDownload(url As String, localPath As String,
                                     Optional timeoutS As Integer = 60,
                                     Optional autoCreateDir As Boolean = True) As String Implements ICDPWebSocket.FastDownload
            ' This line is outside the Try, so a null url throws to the caller instead of
            ' returning a reason.
            Dim targetUrl = url.Trim()
            Dim expectedSize As Long = -1
            Dim actualSize As Long = 0
            ' The timeout is converted to milliseconds, so 60 seconds gives 60000.
            Dim ct = timeoutS * 1000

            Try
                If autoCreateDir Then
                    ' A bare file name has an empty directory part, so nothing is created for it.
                    Dim dir = Path.GetDirectoryName(localPath)
                    If Not String.IsNullOrEmpty(dir) AndAlso Not Directory.Exists(dir) Then Directory.CreateDirectory(dir)
                End If

                ' The token is passed only to GetAsync, so it bounds the wait until headers
                ' arrive; the read loop below does not observe it.
                Using cts As New CancellationTokenSource(ct)
                    ' ResponseHeadersRead returns once the headers arrive, so the body is streamed
                    ' rather than buffered; GetAwaiter().GetResult() rethrows the original
                    ' exception, which lets the typed Catch blocks match.
                    Using resp = _httpClientLong.GetAsync(targetUrl, HttpCompletionOption.ResponseHeadersRead, cts.Token).GetAwaiter().GetResult()

                    ' A non-success status returns before the local file is created.
                    If Not resp.IsSuccessStatusCode Then Return $"HTTP错误: {CInt(resp.StatusCode)} {resp.ReasonPhrase}"
                    ' Content-Length is optional; without it expectedSize stays -1 and the size
                    ' check below is skipped.
                    If resp.Content.Headers.ContentLength.HasValue Then
                        expectedSize = resp.Content.Headers.ContentLength.Value
                        Console.WriteLine($"[FastDownload] 预期下载: {expectedSize} bytes ({expectedSize / 1024.0 / 1024.0:F2} MB)")
                    Else
                        Console.WriteLine("[FastDownload] 服务器未提供Content-Length，无法预先验证大小")
                    End If

                    ' FileMode.Create truncates an existing file, and FileShare.None blocks other
                    ' opens while the download is written.
                    Using fs = New FileStream(localPath, FileMode.Create, FileAccess.Write, FileShare.None, 8192, useAsync:=False)
                        Using stream = resp.Content.ReadAsStreamAsync().GetAwaiter().GetResult()
                            Dim buf(8191) As Byte
                            Dim n As Integer
                            ' Copies 8 KB chunks until Read returns 0, counting the bytes written.
                            Do
                                n = stream.Read(buf, 0, buf.Length)
                                If n > 0 Then
                                    fs.Write(buf, 0, n)
                                    actualSize += n
                                End If
                            Loop While n > 0
                            fs.Flush()
                        End Using
                    End Using
                    End Using

                End Using

                ' A size mismatch deletes the partial file; for example, 524288 bytes received
                ' against 1048576 expected returns the incomplete message.
                If expectedSize > 0 AndAlso actualSize <> expectedSize Then
                    Try
                        File.Delete(localPath)
                    Catch ex As Exception
                        ' A failed delete is only logged, and the incomplete message is still
                        ' returned.
                        DebugLog($"[Phase2a-Catch] {ex.GetType().Name}: {ex.Message}")
                    End Try
                    Return $"下载不完整: 预期 {expectedSize} bytes，实际 {actualSize} bytes，已删除残缺文件"
                End If

                Console.WriteLine($"[FastDownload] 下载完成: {actualSize} bytes")
                Return ""

            Catch ex As TaskCanceledException
                ' On timeout any partial file is removed before the reason is returned.
                Try
                    If File.Exists(localPath) Then File.Delete(localPath)
                Catch ex2 As Exception
                    DebugLog($"[Phase2a-Catch] {ex2.GetType().Name}: {ex2.Message}")
                End Try
                Return $"下载超时（{ct}ms），已清理临时文件"

            Catch ex As IOException
                ' Any IOException, not only a full disk or missing rights, is reported with this
                ' text.
                Return $"文件写入失败（磁盘满或权限不足）: {ex.Message}"

            Catch ex As Exception
                ' Other failures are returned as text, so inside the Try callers get reasons
                ' instead of exceptions.
                Return $"下载异常: {ex.Message}"
            End Try
        End Function

        ''' <summary>
        ''' 批量多线程高性能大文件下载（Task.Run 并发启动，同步等待全部完成；返回 DictionaryCOM：key=URL，value=空字符串（成功）或失败原因）
        ''' </summary>
        ''' <param name="urls">URL列表/数组（ListCOM/数组）</param>
        ''' <param name="localPaths">本地路径列表/数组（长度与urls完全一致）</param>
        ''' <param name="maxConcurrency">最大并发数（默认3）</param>
        ''' <param name="timeoutS">单文件超时秒数（默认60）</param>
        ''' <returns>DictionaryCOM（key=URL，value=空字符串或具体失败原因）</returns>
        Public Function FastDownloadBatch(urls As Object, localPaths As Object,
                                Optional maxConcurrency As Integer = 3,
                                 Optional timeoutS As Integer = 60) _
                                 As DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.FastDownloadBatch

            Dim D As New DictionaryCOM.DictionaryCOM
            ' l1 holds the URLs and l2 the local paths, matched by index.
            Dim l1, l2 As New List(Of String)
            ' url_len holds the timeout in milliseconds and is divided back to seconds for each
            ' call, so 60 stays 60.
            Dim url_len = timeoutS * 1000

            Try
                ' String(), ListCOM and Object() are accepted; any other type leaves the list
                ' empty, which the count checks below report; a null element makes ToString throw
                ' into the outer Catch.
                If TypeOf urls Is String() Then
                    l1.AddRange(CType(urls, String()))
                ElseIf TypeOf urls Is ListCOM.ListCOM Then
                    Dim tempL = CType(urls, ListCOM.ListCOM)
                    For i As Integer = 0 To tempL.Count - 1
                        l1.Add(tempL(i).ToString())
                    Next
                ElseIf TypeOf urls Is Object() Then
                    For Each item As Object In CType(urls, Object())
                        l1.Add(item.ToString())
                    Next
                End If

                If TypeOf localPaths Is String() Then
                    l2.AddRange(CType(localPaths, String()))
                ElseIf TypeOf localPaths Is ListCOM.ListCOM Then
                    Dim tempL = CType(localPaths, ListCOM.ListCOM)
                    For i As Integer = 0 To tempL.Count - 1
                        l2.Add(tempL(i).ToString())
                    Next
                ElseIf TypeOf localPaths Is Object() Then
                    For Each item As Object In CType(localPaths, Object())
                        l2.Add(item.ToString())
                    Next
                End If

                ' 校验：数量一致性
                If l1.Count <> l2.Count Then
                    D.Add($"ERROR", $"URL数量({l1.Count})与路径数量({l2.Count})不匹配", False)
                    Return D
                End If
                If l1.Count = 0 Then
                    D.Add("ERROR", "传入数组为空", False)
                    Return D
                End If
                ' The semaphore allows at most maxConcurrency downloads to run at the same time.
                Dim semaphore As New SemaphoreSlim(maxConcurrency)

                Dim tasks As New List(Of Task)
                Dim lockObj As New Object()

                For i As Integer = 0 To l1.Count - 1
                    ' Copying into locals declared inside the loop gives each lambda its own
                    ' index, url and path instead of a shared loop variable.
                    Dim index As Integer = i
                    Dim url As String = l1(index)
                    Dim path As String = l2(index)

                    '启动异步任务
                    tasks.Add(Task.Run(
                        Async Function() As Task
                            semaphore.Wait()
                            Try

                                ' FastDownload returns "" on success or a reason string, so most
                                ' failures arrive here as values rather than exceptions.
                                Dim result = FastDownload(url, path, timeoutS:=url_len \ 1000)

                                ' Writes to D are serialized because tasks finish concurrently, so
                                ' entries appear in completion order, not input order.
                                SyncLock lockObj
                                    D.Add(url, result, False)
                                End SyncLock
                            Catch ex As Exception
                                Dim errMsg = $"下载异常: {ex.Message}"
                                SyncLock lockObj
                                    D.Add(url, errMsg, False)
                                End SyncLock
                            Finally
                                ' Releasing in Finally frees the slot even when the download
                                ' throws.
                                semaphore.Release()
                            End Try
                        End Function
                    ))
                Next

                ' Blocks the caller until every task has finished.
                Task.WhenAll(tasks).Wait()

            Catch ex As Exception
                ' An exception during setup is recorded under "ERROR", and any results already
                ' added stay in D.
                D.Add($"ERROR", $"批量下载初始化失败: {ex.Message}", False)
            End Try

            Return D
        End Function

    End Class
End Namespace
