' Exposes table, form, cookie, HTTP, diagnostic and embedded-page query operations on the
' controller by forwarding each call to a core object through SafeInvoke. Each forwarding member
' hands SafeInvoke three things: a lambda that calls the core member of the same name with its own
' arguments in the same order, a fallback value of the member's return type, and a budget in
' milliseconds. The budget is 180000 in most members, 15000 for the readiness check and 300000 for
' swGetQueryList and swEmbedDecQueryExecute. EvaluatePerformance, SwEmbedWaitReady and
' swEmbedDecQueryExecute add logic of their own: copying metrics into a DictionaryCOM, polling
' readiness with paced waits and progress logs, and waiting for readiness before a query. Progress
' lines reach the shared SWWebView2Core.CoreLogSink delegate through EmbedSinkLog.
Imports Microsoft.Web.WebView2.Core
Imports System.Threading
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports VelreDex.RegexCOM
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM

Namespace SWWebView2
Partial Public Class SWWebView2Controller
    Implements ISWWebView2Controller

#Region "列表表格"

    Public Function SubPageLast(Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True) As Boolean Implements ISWWebView2Controller.SubPageLast
        ' The 180000 ms budget is 180 s. False is also the fallback given to SafeInvoke, so a
        ' False produced by the core and the fallback look the same to the caller.
        Return SafeInvoke(Of Boolean)(Function(core) core.SubPageLast(containerSelector, wait), False, 180000)
    End Function


    ''' <summary>
    ''' targetSize, selectionMode, minSize and maxSize reach the core exactly as given; this member
    ''' does no range check on any of them.
    ''' </summary>
    Public Function SubPageSetSize(targetSize As Integer, Optional selectionMode As Integer = 0, Optional minSize As Integer = 0, Optional maxSize As Integer = 0, Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True) As Boolean Implements ISWWebView2Controller.SubPageSetSize
        Return SafeInvoke(Of Boolean)(Function(core) core.SubPageSetSize(targetSize, selectionMode, minSize, maxSize, containerSelector, wait), False, 180000)
    End Function

    Public Function SubPageIterateAllPages(Optional No As Integer = 1, Optional staySeconds As Single = 1, Optional maxPages As Integer = 100, Optional containerSelector As String = ".fixed-table-pagination", Optional No_遍历分页_提取列表json1 As String = "") As String Implements ISWWebView2Controller.SubPageIterateAllPages
        ' The empty-string fallback means a call that yields no text and a call that falls back
        ' both reach the caller as "".
        Return SafeInvoke(Of String)(Function(core) core.SubPageIterateAllPages(No, staySeconds, maxPages, containerSelector, No_遍历分页_提取列表json1), "", 180000)
    End Function

    Public Function SerializeForm(Optional baseSelector As String = "form[id]", Optional searchText As String = "", Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True, Optional waitS As Single = 0, Optional baseSelector_当前表单1税费当前表单2 As String = "") As String Implements ISWWebView2Controller.SerializeForm
        ' baseSelector and baseSelector_当前表单1税费当前表单2 are both forwarded; this member does not
        ' choose between them.
        Return SafeInvoke(Of String)(Function(core) core.SerializeForm(baseSelector, searchText, fieldList, includeHidden, includeDisabled, waitS, baseSelector_当前表单1税费当前表单2), "", 180000)
    End Function

    ''' <summary>
    ''' Unlike SerializeForm, the fallback here is Nothing rather than an empty string, so callers
    ''' must test the returned DictionaryCOM with Is Nothing before reading keys.
    ''' </summary>
    Public Function SerializeFormToDic(Optional baseSelector As String = "form[id]", Optional searchText As String = "", Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True, Optional No As Integer = 2, Optional waitS As Single = 0, Optional baseSelector_当前表单1税费当前表单2 As String = "", Optional No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "") As DictionaryCOM.DictionaryCOM Implements ISWWebView2Controller.SerializeFormToDic
        Return SafeInvoke(Of DictionaryCOM.DictionaryCOM)(Function(core) core.SerializeFormToDic(baseSelector, searchText, fieldList, includeHidden, includeDisabled, No, waitS, baseSelector_当前表单1税费当前表单2, No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3), Nothing, 180000)
    End Function

    ''' <summary>
    ''' mode is typed Object, so either a number or a string can be passed. It is forwarded without
    ''' conversion, alongside the separate string parameter mode_visible0_alldom1_alldata2.
    ''' </summary>
    Public Function SerializeTable(
        Optional baseSelector As String = "table[id][style]",
        Optional searchText As String = "",
        Optional part As String = "body",
        Optional fieldList As String = "",
        Optional useDisplayTitle As Boolean = False,
        Optional mode As Object = "alldata",
        Optional No2 As Integer = 1,
        Optional waitS As Single = 0,
        Optional baseSelector_当前列表1税费单列表2 As String = "",
        Optional No2_所有行1选中行2 As String = "",
        Optional mode_visible0_alldom1_alldata2 As String = "",
        Optional part_header_body_all As String = ""
    ) As String Implements ISWWebView2Controller.SerializeTable
        Return SafeInvoke(Of String)(Function(core) core.SerializeTable(baseSelector, searchText, part, fieldList, useDisplayTitle, mode, No2, waitS, baseSelector_当前列表1税费单列表2, No2_所有行1选中行2, mode_visible0_alldom1_alldata2, part_header_body_all), "", 180000)
    End Function

    ''' <summary>
    ''' Takes the same parameters as SerializeTable, plus No and the No_对象0… string. They are
    ''' forwarded in declaration order, and the ListCOM result falls back to Nothing.
    ''' </summary>
    Public Function SerializeTableToList(
        Optional baseSelector As String = "table[id][style]",
        Optional searchText As String = "",
        Optional part As String = "body",
        Optional fieldList As String = "",
        Optional useDisplayTitle As Boolean = False,
        Optional mode As Object = "alldata",
        Optional No As Integer = 2,
        Optional No2 As Integer = 1,
        Optional waitS As Single = 0,
        Optional baseSelector_当前列表1税费单列表2 As String = "",
        Optional No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "",
        Optional No2_所有行1选中行2 As String = "",
        Optional mode_visible0_alldom1_alldata2 As String = "",
        Optional part_header_body_all As String = ""
    ) As ListCOM.ListCOM Implements ISWWebView2Controller.SerializeTableToList
        Return SafeInvoke(Of ListCOM.ListCOM)(Function(core) core.SerializeTableToList(baseSelector, searchText, part, fieldList, useDisplayTitle, mode, No, No2, waitS, baseSelector_当前列表1税费单列表2, No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3, No2_所有行1选中行2, mode_visible0_alldom1_alldata2, part_header_body_all), Nothing, 180000)
    End Function

    ''' <summary>
    ''' The default jsonPath holds arg0 and arg1 as literal text, and this member substitutes
    ''' nothing into it. waitS defaults to 10 here, where the other serialize members default it to
    ''' 0.
    ''' </summary>
    Public Function SerializeTableWaitText(
        Optional baseSelector As String = "table[id][style]",
        Optional searchText As String = "",
        Optional jsonPath As String = "$[?(@.arg0=='arg1')]",
        Optional field As String = "preNo",
        Optional waitText As String = "",
        Optional Slice As String = "*",
        Optional waitS As Single = 10,
        Optional baseSelectorAlt As String = ""
    ) As Boolean Implements ISWWebView2Controller.SerializeTableWaitText
        Return SafeInvoke(Of Boolean)(Function(core) core.SerializeTableWaitText(baseSelector, searchText, jsonPath, field, waitText, Slice, waitS, baseSelectorAlt), False, 180000)
    End Function

    Public Function GetFormEmptyJson(Optional baseSelector As String = "form[id]", Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True) As String Implements ISWWebView2Controller.GetFormEmptyJson
        ' The fallback "{}" is an empty JSON object, so the returned text can still be handed to a
        ' JSON parser.
        Return SafeInvoke(Of String)(Function(core) core.GetFormEmptyJson(baseSelector, fieldList, includeHidden, includeDisabled), "{}", 180000)
    End Function

    Public Function GetTableEmptyJson(Optional baseSelector As String = "table[id][style]", Optional fieldList As String = "", Optional useDisplayTitle As Boolean = False) As String Implements ISWWebView2Controller.GetTableEmptyJson
        ' Shares the "{}" fallback with GetFormEmptyJson, so an empty object comes back for tables
        ' as well as forms.
        Return SafeInvoke(Of String)(Function(core) core.GetTableEmptyJson(baseSelector, fieldList, useDisplayTitle), "{}", 180000)
    End Function

    ''' <summary>
    ''' Field names and their selectors arrive together as one DictionaryCOM. ExtractRowsText takes
    ''' the same information as two delimited strings instead.
    ''' </summary>
    Public Function ExtractRowsTextDic(rowsSelector As String, fieldSelectors As DictionaryCOM.DictionaryCOM) As ListCOM.ListCOM Implements ISWWebView2Controller.ExtractRowsTextDic
        Return SafeInvoke(Of ListCOM.ListCOM)(Function(core) core.ExtractRowsTextDic(rowsSelector, fieldSelectors), Nothing, 180000)
    End Function

    ''' <summary>
    ''' A single delimiter argument is passed for both fieldNames and fieldSelectors; its default is
    ''' a comma.
    ''' </summary>
    Public Function ExtractRowsText(rowsSelector As String,
                                   fieldNames As String,
                                   fieldSelectors As String,
                                   Optional delimiter As String = ",") As ListCOM.ListCOM Implements ISWWebView2Controller.ExtractRowsText
        Return SafeInvoke(Of ListCOM.ListCOM)(Function(core) core.ExtractRowsText(rowsSelector, fieldNames, fieldSelectors, delimiter), Nothing, 180000)
    End Function

    ''' <summary>
    ''' The doubled quotes in the default are Visual Basic escaping. The core therefore receives
    ''' iframe[name]:not([style*="display: none"]), which by CSS matches named iframes whose inline
    ''' style does not contain display: none.
    ''' </summary>
    Public Function GetBootstrapTableJson(Optional frameSelector As String = "iframe[name]:not([style*=""display: none""])") As String Implements ISWWebView2Controller.GetBootstrapTableJson
        Return SafeInvoke(Of String)(Function(core) core.GetBootstrapTableJson(frameSelector), "", 180000)
    End Function

    ''' <summary>
    ''' data, fieldMapping and the result are all Object, so this member makes no type check on
    ''' them. A Nothing result can come either from the core or from the fallback.
    ''' </summary>
    Public Function ImportToForm(data As Object,
                                  Optional fieldMapping As Object = Nothing,
                                  Optional baseSelector As String = "form[id]",
                                  Optional matchStrategy As Integer = 0) As Object Implements ISWWebView2Controller.ImportToForm
        Return SafeInvoke(Of Object)(Function(core) core.ImportToForm(data, fieldMapping, baseSelector, matchStrategy), Nothing, 180000)
    End Function

    Public Function ImportToTable(data As Object,
                                   Optional tableSelector As String = "table[id][style]",
                                   Optional append As Boolean = True,
                                   Optional keyMapping As Object = Nothing,
                                   Optional insertIndex As Integer = -1) As Integer Implements ISWWebView2Controller.ImportToTable
        ' The fallback is 0, so a return of 0 cannot be told apart from a call that fell back.
        Return SafeInvoke(Of Integer)(Function(core) core.ImportToTable(data, tableSelector, append, keyMapping, insertIndex), 0, 180000)
    End Function

    ''' <summary>
    ''' startIndex defaults to 1 and applyToAll to False. Both are forwarded as is, and the row
    ''' count falls back to 0 like ImportToTable.
    ''' </summary>
    Public Function UpdateTableRow(data As Object,
                                    Optional tableSelector As String = "table[id][style]",
                                    Optional startIndex As Integer = 1,
                                    Optional keyMapping As Object = Nothing,
                                    Optional applyToAll As Boolean = False) As Integer Implements ISWWebView2Controller.UpdateTableRow
        Return SafeInvoke(Of Integer)(Function(core) core.UpdateTableRow(data, tableSelector, startIndex, keyMapping, applyToAll), 0, 180000)
    End Function

    ''' <summary>
    ''' endIndex defaults to -999999 and is passed through unchanged. This member makes no
    ''' comparison between startIndex and endIndex.
    ''' </summary>
    Public Function DeleteTableRow(Optional tableSelector As String = "table[id][style]",
                                    Optional startIndex As Integer = 1,
                                    Optional endIndex As Integer = -999999) As Integer Implements ISWWebView2Controller.DeleteTableRow
        Return SafeInvoke(Of Integer)(Function(core) core.DeleteTableRow(tableSelector, startIndex, endIndex), 0, 180000)
    End Function

#End Region

#Region "工具属性"

    ''' <summary>
    ''' 前缀 defaults to "#" and index to 0, and the id string falls back to "". CurrentTableId below
    ''' has the same shape with a table selector.
    ''' </summary>
    Public Function CurrentFormId(Optional selector As String = "form[id]", Optional 前缀 As String = "#", Optional index As Integer = 0) As String Implements ISWWebView2Controller.CurrentFormId
        Return SafeInvoke(Of String)(Function(core) core.CurrentFormId(selector, 前缀, index), "", 180000)
    End Function

    Public Function CurrentTableId(Optional selector As String = "table[id][style]", Optional 前缀 As String = "#", Optional index As Integer = 0) As String Implements ISWWebView2Controller.CurrentTableId
        Return SafeInvoke(Of String)(Function(core) core.CurrentTableId(selector, 前缀, index), "", 180000)
    End Function

    Public Function GetTableRowCount(Optional tableSelector As String = "table[id][style]") As Integer Implements ISWWebView2Controller.GetTableRowCount
        ' A fallback of 0 reads the same as a table with no rows.
        Return SafeInvoke(Of Integer)(Function(core) core.GetTableRowCount(tableSelector), 0, 180000)
    End Function

    Public Function GetTableCellText(tableSelector As String, rowIndex As Integer, colIndex As Integer) As String Implements ISWWebView2Controller.GetTableCellText
        ' rowIndex and colIndex are forwarded unchecked, and the fallback is "". An empty cell and
        ' a call that fell back therefore look alike.
        Return SafeInvoke(Of String)(Function(core) core.GetTableCellText(tableSelector, rowIndex, colIndex), "", 180000)
    End Function

    Public Function GetTableHeaderText(tableSelector As String, colIndex As Integer) As String Implements ISWWebView2Controller.GetTableHeaderText
        Return SafeInvoke(Of String)(Function(core) core.GetTableHeaderText(tableSelector, colIndex), "", 180000)
    End Function

    Public Function GetTableColumnValues(tableSelector As String, columnIndex As Integer, Optional includeHeader As Boolean = False) As ListCOM.ListCOM Implements ISWWebView2Controller.GetTableColumnValues
        ' This fallback is Nothing, not an empty ListCOM, so check Is Nothing before counting
        ' items.
        Return SafeInvoke(Of ListCOM.ListCOM)(Function(core) core.GetTableColumnValues(tableSelector, columnIndex, includeHeader), Nothing, 180000)
    End Function

    Public Function GetCookiesJson() As String Implements ISWWebView2Controller.GetCookiesJson
        ' The cookie list falls back to "[]", an empty JSON array, so the text still parses as a
        ' list.
        Return SafeInvoke(Of String)(Function(core) core.GetCookiesJson(), "[]", 180000)
    End Function

    Public Function GetCookie(name As String) As String Implements ISWWebView2Controller.GetCookie
        ' A missing cookie and a call that fell back both give "".
        Return SafeInvoke(Of String)(Function(core) core.GetCookie(name), "", 180000)
    End Function

    ''' <summary>
    ''' expires is a Double defaulting to 0, and path defaults to "/". The value is forwarded
    ''' without conversion.
    ''' </summary>
    Public Function SetCookie(name As String, value As String, Optional domain As String = "", Optional path As String = "/", Optional expires As Double = 0) As Boolean Implements ISWWebView2Controller.SetCookie
        Return SafeInvoke(Of Boolean)(Function(core) core.SetCookie(name, value, domain, path, expires), False, 180000)
    End Function

    Public Function DeleteCookie(name As String, Optional domain As String = "", Optional path As String = "/") As Boolean Implements ISWWebView2Controller.DeleteCookie
        ' domain and path must match the values the cookie was set with only as far as the core
        ' compares them; this member passes them unchanged.
        Return SafeInvoke(Of Boolean)(Function(core) core.DeleteCookie(name, domain, path), False, 180000)
    End Function

    Public Function ClearCookies() As Boolean Implements ISWWebView2Controller.ClearCookies
        ' False is both the fallback and a possible core answer.
        Return SafeInvoke(Of Boolean)(Function(core) core.ClearCookies(), False, 180000)
    End Function

    Public Function GetScreenshot(Optional savePath As String = "") As String Implements ISWWebView2Controller.GetScreenshot
        ' savePath defaults to "". The returned string falls back to "" as well.
        Return SafeInvoke(Of String)(Function(core) core.GetScreenshot(savePath), "", 180000)
    End Function

    Public Function GetConsoleLog() As String() Implements ISWWebView2Controller.GetConsoleLog
        ' Falls back to a new empty array rather than Nothing, so callers can loop over the result
        ' or read its Length without a null check.
        Return SafeInvoke(Of String())(Function(core) core.GetConsoleLog(), New String() {}, 180000)
    End Function

    Public Function GetNetworkRequestsJson() As String Implements ISWWebView2Controller.GetNetworkRequestsJson
        Return SafeInvoke(Of String)(Function(core) core.GetNetworkRequestsJson(), "[]", 180000)
    End Function

    Public Function EvaluatePerformance() As DictionaryCOM.DictionaryCOM Implements ISWWebView2Controller.EvaluatePerformance
        ' The dictionary is created before the Try, so this member always returns a DictionaryCOM,
        ' never Nothing.
        Dim dic As New DictionaryCOM.DictionaryCOM()
        Try
            ' The core returns a .NET Dictionary, and it is copied into a DictionaryCOM for the
            ' caller. A Nothing result leaves the returned dictionary empty.
            Dim rawMetrics As Dictionary(Of String, Object) = SafeInvoke(Of Dictionary(Of String, Object))(Function(core) core.EvaluatePerformance(), Nothing, 180000)
            If rawMetrics IsNot Nothing Then
                For Each kvp As KeyValuePair(Of String, Object) In rawMetrics
                    ' Keys come from a Dictionary, so they are already unique. If Add throws
                    ' part-way, the entries copied so far are kept, because the Catch below
                    ' swallows the error.
                    dic.Add(kvp.Key, kvp.Value, False)
                Next
            End If
        Catch
        End Try
        Return dic
    End Function

    Public Function GetSel(Optional baseSelector As String = "", Optional searchText As String = "", Optional index As Integer = -1, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional mode As Integer = 0, Optional multi As String = "and或or") As String Implements ISWWebView2Controller.GetSel
        ' GetSel and GetDefaultSelector take the same eight parameters with the same defaults and
        ' differ only in the core member they call. The default for multi is literal text and is
        ' forwarded unchanged.
        Return SafeInvoke(Of String)(Function(core) core.GetSel(baseSelector, searchText, index, R, C, base2, mode, multi), "", 180000)
    End Function

    Public Function GetDefaultSelector(Optional baseSelector As String = "", Optional searchText As String = "", Optional index As Integer = -1, Optional R As Integer = 1, Optional C As Integer = 2, Optional base2 As String = "", Optional mode As Integer = 0, Optional multi As String = "and或or") As String Implements ISWWebView2Controller.GetDefaultSelector
        Return SafeInvoke(Of String)(Function(core) core.GetDefaultSelector(baseSelector, searchText, index, R, C, base2, mode, multi), "", 180000)
    End Function


    Public Function GetColumnIndex(tableSelector As String, headerText As String) As Integer Implements ISWWebView2Controller.GetColumnIndex
        ' The fallback -1 can never be a valid column position, so callers can test for it
        ' directly.
        Return SafeInvoke(Of Integer)(Function(core) core.GetColumnIndex(tableSelector, headerText), -1, 180000)
    End Function

    Public Function CleanText(text As String, Optional options As Integer = 7, Optional options_1Trim2去换行4去问号8去所有空白_7为124_15为1248_31为全部 As String = "") As String Implements ISWWebView2Controller.CleanText
        ' The fallback is the input text itself. When no result comes back, the caller gets the
        ' text unchanged rather than an empty string.
        Return SafeInvoke(Of String)(Function(core) core.CleanText(text, options, options_1Trim2去换行4去问号8去所有空白_7为124_15为1248_31为全部), text, 180000)
    End Function

    Public Function JsonParseToVba(jsonText As String) As Object Implements ISWWebView2Controller.JsonParseToVba
        ' Returns Object with a Nothing fallback, so the caller must check the type of what comes
        ' back before using it.
        Return SafeInvoke(Of Object)(Function(core) core.JsonParseToVba(jsonText), Nothing, 180000)
    End Function

    Public Function CallCdp(methodName As String, paramsJson As String) As String Implements ISWWebView2Controller.CallCdp
        ' paramsJson is passed as raw text, and the reply string falls back to "".
        Return SafeInvoke(Of String)(Function(core) core.CallCdp(methodName, paramsJson), "", 180000)
    End Function

    Public Function ExecuteScriptToDicListCOM(script As String, Optional args As Object = Nothing, Optional wait As Boolean = False) As Object Implements ISWWebView2Controller.ExecuteScriptToDicListCOM
        ' wait defaults to False here, unlike the paging members where it defaults to True.
        Return SafeInvoke(Of Object)(Function(core) core.ExecuteScriptToDicListCOM(script, args, wait), Nothing, 180000)
    End Function

    Public Function HttpRequest(url As String,
                                Optional method As String = "GET",
                                Optional postData As String = "",
                                Optional contentType As String = "",
                                Optional customHeaders As Object = Nothing,
                                Optional timeoutMs As Integer = 30000,
                                Optional returnBinary As Boolean = False) As Object Implements ISWWebView2Controller.HttpRequest
        ' The result is Object, but the fallback is the string "". Even with returnBinary True,
        ' callers should check the result's type before treating it as bytes.
        Return SafeInvoke(Of Object)(Function(core) core.HttpRequest(url, method, postData, contentType, customHeaders, timeoutMs, returnBinary), "", 180000)
    End Function

    Public Function HttpGet(url As String, Optional timeoutMs As Integer = 30000) As String Implements ISWWebView2Controller.HttpGet
        ' timeoutMs defaults to 30000, well under the 180000 ms outer budget.
        Return SafeInvoke(Of String)(Function(core) core.HttpGet(url, timeoutMs), "", 180000)
    End Function

    Public Function HttpPost(url As String, postData As String, Optional contentType As String = "application/json", Optional timeoutMs As Integer = 30000) As String Implements ISWWebView2Controller.HttpPost
        ' contentType defaults to application/json, so a form-encoded body needs an explicit
        ' contentType.
        Return SafeInvoke(Of String)(Function(core) core.HttpPost(url, postData, contentType, timeoutMs), "", 180000)
    End Function

    Public Function FetchByXHR(url As String,
                                Optional method As String = "POST",
                                Optional payload As String = "",
                                Optional headers As Object = Nothing,
                                Optional contentType As String = "application/json;charset=UTF-8",
                                Optional timeoutMs As Integer = 15000) As String Implements ISWWebView2Controller.FetchByXHR
        ' The method defaults to POST and timeoutMs to 15000, half the default of HttpRequest and
        ' HttpGet.
        Return SafeInvoke(Of String)(Function(core) core.FetchByXHR(url, method, payload, headers, contentType, timeoutMs), "", 180000)
    End Function

    Public Function FastDownload(url As String,
                                  localPath As String,
                                  Optional timeoutS As Integer = 60,
                                  Optional autoCreateDir As Boolean = True) As String Implements ISWWebView2Controller.FastDownload
        ' timeoutS defaults to 60 and autoCreateDir to True. Both are forwarded as given, and the
        ' returned string falls back to "".
        Return SafeInvoke(Of String)(Function(core) core.FastDownload(url, localPath, timeoutS, autoCreateDir), "", 180000)
    End Function

    Public Function QueryDecListByXHR(Optional ie As String = "", Optional dateStart As String = "", Optional dateEnd As String = "") As DictionaryCOM.DictionaryCOM Implements ISWWebView2Controller.QueryDecListByXHR
        ' All three filters default to "" and are passed as strings; the dictionary result falls
        ' back to Nothing.
        Return SafeInvoke(Of DictionaryCOM.DictionaryCOM)(Function(core) core.QueryDecListByXHR(ie, dateStart, dateEnd), Nothing, 180000)
    End Function

    Public Function swGetQueryList(Optional appName As String = "", Optional fieldList As String = "", Optional No2_所有行1选中行2 As Integer = 1, Optional full As Boolean = False) As DictionaryCOM.DictionaryCOM Implements ISWWebView2Controller.swGetQueryList
        ' Gets a 300000 ms budget instead of the usual 180000. No2_所有行1选中行2 is an Integer here,
        ' but a String in the serialize members.
        Return SafeInvoke(Of DictionaryCOM.DictionaryCOM)(Function(core) core.swGetQueryList(appName, fieldList, No2_所有行1选中行2, full), Nothing, 300000)
    End Function

    ''' <summary>
    ''' Polls SwEmbedReadyCheck until it reports ready or maxWaitMs passes, pumping the message loop
    ''' between polls. Returns True on a packet starting with "1", and False on timeout.
    ''' </summary>
    Public Function SwEmbedWaitReady(Optional maxWaitMs As Integer = 90000, Optional intervalMs As Integer = 2000) As Boolean Implements ISWWebView2Controller.SwEmbedWaitReady
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' Starting at -5000 makes the first pass log at once, because 0 - (-5000) = 5000 meets the
        ' 5000 ms threshold.
        Dim lastLog As Long = -5000
        Dim lastReason As String = ""
        Do
            ' 脚本通道外层预算 15s（比窗口自己的 2500ms 多够，绝不误判“脚本通道长时间无响应”）
            Dim packet As String = SafeInvoke(Of String)(Function(core) core.SwEmbedReadyCheck(2500), "", 15000)
            ' Only the leading "1" counts as ready; any other packet, including "", is treated as
            ' not ready yet.
            If packet.StartsWith("1") Then
                EmbedSinkLog("[外置轮询] 页面就绪（" & packet & "），耗时 " & (sw.ElapsedMilliseconds \ 1000).ToString() & "s")
                Return True
            End If
            ' An empty packet is the fallback from the 15000 ms budget. It is logged as the
            ' busy-channel case, and any other packet is logged as the reason itself.
            lastReason = If(packet = "", "脚本通道忙窗口（正常，继续等）", packet)
            ' Limits progress lines to one per 5 s of elapsed time, however short the poll gap is.
            If sw.ElapsedMilliseconds - lastLog >= 5000 Then
                lastLog = sw.ElapsedMilliseconds
                EmbedSinkLog("[外置轮询] 等待页面就绪… " & (sw.ElapsedMilliseconds \ 1000).ToString() & "s（" & lastReason & "）")
            End If
            ' The limit is checked only after each poll and its logging, so at least one check
            ' always runs, even with maxWaitMs 0. The call can also return later than maxWaitMs by
            ' up to one gap plus the time of the final check.
            If sw.ElapsedMilliseconds >= maxWaitMs Then
                EmbedSinkLog("[外置轮询] 超上限 " & (maxWaitMs \ 1000).ToString() & "s（" & lastReason & "），放行由后续步骤自报")
                Return False
            End If
            ' Polls every 300 ms during the first 6 s, then every intervalMs. With intervalMs at 0
            ' or below, the wait loop is skipped entirely after 6 s.
            Dim gap As Integer = If(sw.ElapsedMilliseconds < 6000, 300, intervalMs)
            Dim gapSw As Stopwatch = Stopwatch.StartNew()
            ' Waiting in 100 ms slices with DoEvents keeps the UI thread responsive. A 300 ms gap
            ' takes about three slices, and the actual gap rounds up to the next 100 ms.
            Do While gapSw.ElapsedMilliseconds < gap
                Application.DoEvents()
                Thread.Sleep(100)
            Loop
        Loop
    End Function

    Public Function SwEmbedReadyCheck(Optional timeoutMs As Integer = 2500) As String Implements ISWWebView2Controller.SwEmbedReadyCheck
        ' Uses the same 15000 ms outer budget as the polling loop, which is well above the default
        ' 2500 ms check timeout.
        Return SafeInvoke(Of String)(Function(core) core.SwEmbedReadyCheck(timeoutMs), "", 15000)
    End Function

#End Region

#Region "查询"

    ''' <summary>
    ''' Sends a log line to the shared CoreLogSink, if one is set. Any exception thrown by the sink
    ''' is swallowed, so logging cannot stop the polling loop.
    ''' </summary>
    Private Sub EmbedSinkLog(msg As String)
        Try
            ' Reads the shared delegate into a local once, so the Nothing check and the call use
            ' the same delegate even if another thread replaces it in between.
            Dim sink As Action(Of String) = SWWebView2Core.CoreLogSink
            If sink IsNot Nothing Then
                sink(msg)
            End If
        Catch
        End Try
    End Sub

    Public Function swEmbedExportSingleDeclaration(Optional appName As String = "", Optional ie As Integer = 0) As DictionaryCOM.DictionaryCOM Implements ISWWebView2Controller.swEmbedExportSingleDeclaration
        ' ie is an Integer here, but QueryDecListByXHR takes it as a String.
        Return SafeInvoke(Of DictionaryCOM.DictionaryCOM)(Function(core) core.swEmbedExportSingleDeclaration(appName, ie), Nothing, 180000)
    End Function


    Public Function swEmbedReadEntryNos() As DictionaryCOM.DictionaryCOM Implements ISWWebView2Controller.swEmbedReadEntryNos
        ' Takes no arguments; the result falls back to Nothing.
        Return SafeInvoke(Of DictionaryCOM.DictionaryCOM)(Function(core) core.swEmbedReadEntryNos(), Nothing, 180000)
    End Function


    Public Function swEmbedEnterDetail(cusCiqNo As String, Optional waitSeconds As Integer = 40) As Boolean Implements ISWWebView2Controller.swEmbedEnterDetail
        ' waitSeconds defaults to 40 and is forwarded unchanged.
        Return SafeInvoke(Of Boolean)(Function(core) core.swEmbedEnterDetail(cusCiqNo, waitSeconds), False, 180000)
    End Function


    Public Function swEmbedDecQueryExecute(declType As String, ieFlag As String, closedFlag As String,
                                          etpsCategory As String, dateStart As String, dateEnd As String,
                                          Optional appName As String = "",
                                          Optional keepUnset As Boolean = False) As String Implements ISWWebView2Controller.swEmbedDecQueryExecute
        ' The Boolean from the readiness wait is discarded. After up to 240000 ms the query runs
        ' whether or not the page reported ready, and the timeout is left for the query's own
        ' result to show.
        SwEmbedWaitReady(240000, 2000)
        ' The fallback begins with "error:", so callers can tell it apart from a normal result by
        ' that prefix.
        Return SafeInvoke(Of String)(Function(core) core.swEmbedDecQueryExecute(declType, ieFlag, closedFlag,
                        etpsCategory, dateStart, dateEnd, appName, keepUnset), "error:内嵌通道执行超时", 300000)
    End Function


    ''' <summary>
    ''' Has no Implements clause, so it is reachable only through the class, not through
    ''' ISWWebView2Controller.
    ''' </summary>
    Public Function swEmbedTopbarCleanup(Optional keepQueryText As String = "查询") As Integer
        Return SafeInvoke(Of Integer)(Function(core) core.swEmbedTopbarCleanup(keepQueryText), 0, 180000)
    End Function

#End Region

#Region "HTTP下载"

    ''' <summary>
    ''' urls and localPaths are typed Object and reach the core unconverted, and maxConcurrency
    ''' defaults to 3. The whole batch shares one 180000 ms budget.
    ''' </summary>
    Public Function FastDownloadBatch(urls As Object, localPaths As Object,
                                      Optional maxConcurrency As Integer = 3,
                                      Optional timeoutS As Integer = 60) As DictionaryCOM.DictionaryCOM Implements ISWWebView2Controller.FastDownloadBatch
        Return SafeInvoke(Of DictionaryCOM.DictionaryCOM)(Function(core) core.FastDownloadBatch(urls, localPaths, maxConcurrency, timeoutS), Nothing, 180000)
    End Function

    ''' <summary>
    ''' useCookie and timeoutMs are typed Object, defaulting to True and Nothing, and are forwarded
    ''' without conversion. watermarkPdfPath defaults to "".
    ''' </summary>
    Public Function DownloadFileByHttp(url As String, savePath As String,
                                        Optional watermarkPdfPath As String = "",
                                        Optional useCookie As Object = True,
                                        Optional timeoutMs As Object = Nothing) As Boolean Implements ISWWebView2Controller.DownloadFileByHttp
        Return SafeInvoke(Of Boolean)(Function(core) core.DownloadFileByHttp(url, savePath, watermarkPdfPath, useCookie, timeoutMs), False, 180000)
    End Function

#End Region

End Class
End Namespace
