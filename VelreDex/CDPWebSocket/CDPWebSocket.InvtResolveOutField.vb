' Builds the inventory-list export and import entry points of the CDPWebSocket class on top of its
' page-reading helpers. swExportSingleInvt fetches header JSON and then body JSON, checks the
' license and the consignee, and resolves every output column through InvtResolveOutField. It
' returns the resolved values as lists, merged rows, 2D arrays, title rows and a summary in one
' DictionaryCOM. swBuildInvtBodyData and swImportInvtBody share InvtBodyBuildCore. The import then
' stamps any seqNo found in the page table onto the built rows before writing them into that
' table. InvtGetModuleName keeps the module name in _invtModuleName across calls.
Option Strict Off
Imports System.Runtime.InteropServices
Imports Microsoft.Web.WebView2.Core
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports System.Windows.Forms
Imports iTextSharp.text.pdf
Imports iTextSharp.text.pdf.parser

Namespace CDPWebSocket

' ===== 核心公共方法 partial 文件 =====
Partial Public Class CDPWebSocket

    ''' <summary>
    ''' Maps one output column key to its text. Keys starting with '#' are computed or read from
    ''' fixed header fields. Any other key is read from the body row first and then from the header,
    ''' so a body column wins over a header field of the same name. Keys missing from both give an
    ''' empty string.
    ''' </summary>
    Private Function InvtResolveOutField(key As String, row As Dictionary(Of String, String),
        headerDict As Dictionary(Of String, String), ticketSeq As Integer,
        Optional baseSeq As Integer = 0, Optional rowIdx As Integer = 0) As String
        Select Case key
            Case "#票序号"
                Return CStr(ticketSeq)
            Case "#总序号"
                ' Running number across the body. With baseSeq 1, the first row (rowIdx 1) gives
                ' 1. With baseSeq 10, the third row gives 10 + 3 - 1 = 12.
                Return CStr(baseSeq + rowIdx - 1)
            Case "#功能模块"
                ' Goes through the cached lookup, so only a call made while the cache is still
                ' empty can query the sidebar.
                Return InvtGetModuleName()
            Case "#预录入统一编号"
                Return If(headerDict.ContainsKey("seqNo"), headerDict("seqNo"), "")
            Case "#清单编号"
                Return If(headerDict.ContainsKey("bondInvtNo"), headerDict("bondInvtNo"), "")
            Case "#经营单位名称"
                Return If(headerDict.ContainsKey("bizopEtpsNm"), headerDict("bizopEtpsNm"), "")
            ' An empty key maps to an empty cell instead of falling into the row and header
            ' lookup.
            Case ""
                Return ""
            Case Else
                ' row is Nothing when header columns are resolved, so only headerDict is consulted
                ' for them.
                If row IsNot Nothing AndAlso row.ContainsKey(key) Then
                    Return row(key)
                ElseIf headerDict.ContainsKey(key) Then
                    Return headerDict(key)
                End If
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' 清单程序：导出单票数据（表头+表体+合并）
    ''' </summary>
    ''' <param name="appName">授权客户标识（必填）</param>
    ''' <param name="ticketSeq">多票序号起始值，默认 1（仅对 list 票号字段生效）</param>
    ''' <param name="bodyStartSeq">调试用：指定表体起始序号，0 或省略=从 1 开始</param>
    ''' <returns>DictionaryCOM，表头和表体数据</returns>
    Function swExportSingleInvt(Optional appName As String = "", Optional ticketSeq As Integer = 1,
        Optional bodyStartSeq As Integer = 0) As DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.swExportSingleInvt
        ' The single result dictionary for every exit path. Callers read its 'status' entry, which
        ' is set to 'ok' only when the whole export succeeds.
        Dim dic As New DictionaryCOM.DictionaryCOM()

        ' The license is checked before any page access and outside the Try block.
        If Not InvtCheckLicense(appName) Then
            dic.Add("status", "error:授权验证未通过（本功能需授权使用，请联系软件提供方获取授权后重试）", False)
            Return dic
        End If

        Try
            ' A bodyStartSeq of 0 or less becomes 1, so the first body row gets total sequence 1
            ' unless a debug start value is given.
            Dim bodyStart As Integer = If(bodyStartSeq > 0, bodyStartSeq, 1) ' 表体默认从行号1开始计数

            ' 1. 获取表头数据
            Dim headerJson As String = swGetInvtData(8, appName)
            ' 2. 获取表体数据
            Dim bodyJson As String = swGetInvtData(1, appName)

            ' A result that is Nothing or starts with 'error' counts as a failed fetch. The status
            ' carries the raw text, or the placeholder word when the result is Nothing.
            If headerJson Is Nothing OrElse headerJson.StartsWith("error") Then
                dic.Add("status", "error:表头取数失败:" & If(headerJson, "空"), False)
                Return dic
            End If

            If bodyJson Is Nothing OrElse bodyJson.StartsWith("error") Then
                dic.Add("status", "error:表体取数失败:" & If(bodyJson, "空"), False)
                Return dic
            End If

            ' 校验表头，未通过则退出
            Dim consigneeVerifyMsg As String = SwConsigneeVerifyTicket(headerJson, "invt")
            ' Any non-empty message from the consignee check aborts the export and is passed back
            ' unchanged as the status.
            If consigneeVerifyMsg <> "" Then
                dic.Add("status", consigneeVerifyMsg, False)
                Return dic
            End If

            ' 解析表头和表体
            Dim headerDict As Dictionary(Of String, String) = InvtParseFormJson(headerJson)

            Dim bodyRows As List(Of Dictionary(Of String, String)) = InvtParseTableRows(bodyJson)
            ' A body that parses to no rows is treated as a failure, and the raw body JSON is
            ' returned for diagnosis.
            If bodyRows.Count = 0 Then
                dic.Add("status", "error:表体解析为空 " & bodyJson, False)
                dic.Add("bodyJson", bodyJson, False)
                Return dic
            End If

            ' 每行成品输出（头+体+合并）
            Dim headObjArr = New Object(FieldMapping.FieldsInvtHeadOut.Length - 1) {}
            Dim k = 0

            ' FieldsInvtHeadOut pairs hold a title in Item1 and a lookup key in Item2. Item2
            ' drives the values here and Item1 later builds headerTitles, so values and titles
            ' stay aligned by index.
            For Each kv As (String, String) In FieldMapping.FieldsInvtHeadOut
                ' 表头字段直接从 headerDict 取值，不经过表体行
                headObjArr(k) = InvtResolveOutField(kv.Item2, Nothing, headerDict, ticketSeq, 0, 0)
                k += 1
            Next

            ' 票头
            Dim headList As New ListCOM.ListCOM()
            For Each item As Object In headObjArr
                headList.Add(item)
            Next

            Dim bodyList As New ListCOM.ListCOM()
            Dim rowIdx = 0
            ' Body rows are resolved in FieldsInvtBodyOut order. Body columns come from the row
            ' and the header fills the rest. rowIdx starts at 1, which feeds the total sequence
            ' number together with bodyStart.
            For Each row As Dictionary(Of String, String) In bodyRows
                rowIdx += 1
                Dim bodyObjArr = New Object(FieldMapping.FieldsInvtBodyOut.Length - 1) {}
                For i = 0 To FieldMapping.FieldsInvtBodyOut.Length - 1
                    bodyObjArr(i) = InvtResolveOutField(FieldMapping.FieldsInvtBodyOut(i).Item2, row, headerDict, ticketSeq, bodyStart, rowIdx)
                Next
                bodyList.Add(bodyObjArr)
            Next

            ' 合并输出
            Dim mergeList As ListCOM.ListCOM = InvtBuildMergeRows(headObjArr, bodyList, ticketSeq, bodyStart)

            ' 表体合计
            Dim summaryDic As DictionaryCOM.DictionaryCOM = InvtCalcSummaryRows(bodyRows)

            ' 构建返回结果
            dic.Add("status", "ok", False)
            ' The identity fields are copied out with empty defaults, so callers need not test for
            ' missing keys.
            Dim seqNoVal = ""
            If headerDict.ContainsKey("seqNo") Then seqNoVal = headerDict("seqNo")
            dic.Add("seqNo", seqNoVal, False)
            Dim bondInvtNoVal = ""
            If headerDict.ContainsKey("bondInvtNo") Then bondInvtNoVal = headerDict("bondInvtNo")
            dic.Add("bondInvtNo", bondInvtNoVal, False)
            Dim invtTypeNameVal = ""
            If headerDict.ContainsKey("invtTypeName") Then invtTypeNameVal = headerDict("invtTypeName")
            dic.Add("invtTypeName", invtTypeNameVal, False)
            Dim ieFlagVal = ""
            If headerDict.ContainsKey("impexpMarkcd") Then ieFlagVal = headerDict("impexpMarkcd")
            dic.Add("ieFlag", ieFlagVal, False)
            dic.Add("header", headList, False)
            dic.Add("body", bodyList, False)
            dic.Add("merge", mergeList, False)

            ' 二维数组
            Dim header2D As Object(,) = New Object(0, headObjArr.Length - 1) {}
            ' header2D is a one-row matrix shaped (1, n), so the header also has a 2D form next to
            ' body2D and merge2D.
            For i = 0 To headObjArr.Length - 1
                header2D(0, i) = headObjArr(i)
            Next
            dic.Add("header2D", header2D, False)
            dic.Add("body2D", bodyList.To2DArray(1, True), False)
            dic.Add("merge2D", mergeList.To2DArray(1, True), False)

            ' 表头表体标题行（ListCOM）
            Dim headerTitlesList As New ListCOM.ListCOM()
            ' Titles come from Item1 in the same order as the value arrays, which gives column
            ' headings for the header and body outputs.
            For Each kv In FieldMapping.FieldsInvtHeadOut
                headerTitlesList.Add(kv.Item1)
            Next
            dic.Add("headerTitles", headerTitlesList, False)

            Dim bodyTitlesList As New ListCOM.ListCOM()
            For Each kv In FieldMapping.FieldsInvtBodyOut
                bodyTitlesList.Add(kv.Item1)
            Next
            dic.Add("bodyTitles", bodyTitlesList, False)

            ' 表体合计
            dic.Add("summary", summaryDic, False)

            ' The raw header and body JSON are returned alongside the resolved data.
            dic.Add("headerJson", headerJson, False)
            dic.Add("bodyJson", bodyJson, False)

            Return dic

        Catch ex As Exception
            ' Any exception after the license check is reported as an 'error:' status carrying the
            ' exception message.
            dic.Add("status", "error:" & ex.Message, False)
            Return dic
        End Try
    End Function

    ''' <summary>
    ''' 清单业务页面遍历：入贸进口 入库明细
    ''' </summary>
    ''' <param name="idValue">清单 ID（必填）</param>
    ''' <param name="waitSeconds">等待超时秒数（默认 40，最少 15）</param>
    ''' <returns>True=遍历成功；False=失败</returns>
    Function swExportEnterInvtDetail(idValue As String, Optional waitSeconds As Integer = 40) As Boolean Implements ICDPWebSocket.swExportEnterInvtDetail
        ' A blank id is rejected and logged before any page work starts.
        If String.IsNullOrWhiteSpace(idValue) Then
            DebugLog("[swExportEnterInvtDetail] idValue 为空")
            Return False
        End If
        ' The detail-table traversal is tried first, and only a False result leads to the
        ' multi-tab traversal. Both get a timeout of at least 15 seconds, so waitSeconds 5 becomes
        ' 15 while 60 stays 60.
        Try
            '页面必须已展示 入库明细/入库详情，否则 data[] 为 0 条
            If SwTraverseEnterInvtDetailWithRetry(SW_TRV_TABLE_SEL, "#invt_head_form", Math.Max(15, waitSeconds)) Then
                Return True
            End If
            ' 遍历 核扣申报 下的多个 Tab
            Return SwTraverseEnterDetailWithRetry(SW_TRV_TABLE_SEL, SW_TRV_CONT_SEL, "seqNo", "a", "#invt_head_form", Math.Max(15, waitSeconds))
        Catch ex As Exception
            ' Exceptions are logged and reported as False, the same as a failed traversal.
            DebugLog($"[swExportEnterInvtDetail] 异常: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 取清单模块名称：优先缓存，其次侧边栏第一个标签，默认“核注清单”
    ''' </summary>
    Private Function InvtGetModuleName() As String
        ' A non-empty cached name is returned at once. Nothing in this file clears the cache, so
        ' the first name stored is kept.
        If _invtModuleName <> "" Then
            Return _invtModuleName
        End If
        Try
            ' Failures of any kind in the sidebar lookup are swallowed so the fallback below still
            ' applies. Only a non-blank first tab text is cached.
            Dim tabs As ListCOM.ListCOM = TryCast(swSidebarTabs(1, ""), ListCOM.ListCOM)
            If tabs IsNot Nothing AndAlso tabs.Count > 0 Then
                Dim moduleName As String = ""
                If tabs(0) IsNot Nothing Then moduleName = Trim(CStr(tabs(0)))
                If moduleName <> "" Then _invtModuleName = moduleName
            End If
        Catch ex As Exception
        End Try
        ' The fallback guarantees a non-empty result. It is cached too, so later calls do not
        ' retry the sidebar.
        If _invtModuleName = "" Then _invtModuleName = "核注清单"
        Return _invtModuleName
    End Function

    ''' <summary>
    ''' 核注单表体构建：校验授权后构建表体字段映射 JSON 并校验列值
    ''' </summary>
    ''' <param name="data">剪贴板/远程 JSON 对象</param>
    ''' <param name="appName">授权客户标识（必填）</param>
    ''' <param name="mtnoPrefix">归并料号前缀（可选）</param>
    ''' <param name="mtnoStart">归并料号起始数值（不传则按行递增）</param>
    ''' <param name="entryGdsSeqnoOn">报关单商品序号起始数值（不传则按行递增）</param>
    ''' <param name="clyMark">处理标记（可选）</param>
    ''' <param name="ieFlag">进出口标记（I=进口 / E=出口，可选）</param>
    ''' <returns>DictionaryCOM，status="ok" 附带 json 字段为字段映射 JSON；失败时 status="error:..."</returns>
    Function swBuildInvtBodyData(data As Object, Optional appName As String = "", Optional mtnoPrefix As String = "", Optional mtnoStart As Object = Nothing, Optional entryGdsSeqnoOn As Object = Nothing, Optional clyMark As String = "", Optional ieFlag As String = "") As Object Implements ICDPWebSocket.swBuildInvtBodyData
        ' A failed license check returns a dictionary with only a status entry. Otherwise the core
        ' builder's result is returned unchanged.
        If Not InvtCheckLicense(appName) Then
            Dim err As New DictionaryCOM.DictionaryCOM()
            err("status") = "error:授权验证未通过（本功能需授权使用，请联系软件提供方获取授权后重试）"
            Return err
        Else
            Return InvtBodyBuildCore(data, mtnoPrefix, mtnoStart, entryGdsSeqnoOn, clyMark, ieFlag)
        End If
    End Function

    ''' <summary>
    ''' 核注单业务页面，表体数据写入。
    ''' </summary>
    ''' <param name="data">剪贴板/远程 JSON 数据，或简易二维数组</param>
    ''' <param name="append">追加模式（true=追加行；false=重新加载清空）</param>
    ''' <param name="appName">授权客户标识（必填）</param>
    ''' <param name="mtnoPrefix">归并料号前缀（可选）</param>
    ''' <param name="mtnoStart">归并料号起始数值（不传则按行递增）</param>
    ''' <param name="entryGdsSeqnoOn">报关单商品序号起始数值（不传则按行递增）</param>
    ''' <param name="clyMark">处理标记（可选）</param>
    ''' <param name="ieFlag">进出口标记（I=进口 / E=出口，可选）</param>
    ''' <returns>DictionaryCOM，status="ok" 表示成功；"error:..." 表示失败</returns>
    Function swImportInvtBody(data As Object, Optional append As Boolean = True, Optional appName As String = "", Optional mtnoPrefix As String = "", Optional mtnoStart As Object = Nothing, Optional entryGdsSeqnoOn As Object = Nothing, Optional clyMark As String = "", Optional ieFlag As String = "") As Object Implements ICDPWebSocket.swImportInvtBody
        Dim dic As New DictionaryCOM.DictionaryCOM()
        Try
            If Not InvtCheckLicense(appName) Then
                dic("status") = "error:授权验证未通过（本功能需授权使用，请联系软件提供方获取授权后重试）"
                Return dic
            End If

            ' 调用核心函数构建字段映射 JSON（含列值校验）
            Dim r As DictionaryCOM.DictionaryCOM = InvtBodyBuildCore(data, mtnoPrefix, mtnoStart, entryGdsSeqnoOn, clyMark, ieFlag)
            ' Any result from the core builder whose status is not 'ok', including its own error
            ' status, is passed straight back.
            If CStr(r("status")) <> "ok" Then Return r

            ' 'rows' is the count of built rows. Zero or less stops the import before the page is
            ' touched.
            Dim total As Integer = CInt(r("rows"))
            If total <= 0 Then
                dic("status") = "error:没有可导入的行（源数据为空或未识别到商品数据列）"
                dic("imported") = 0
                Return dic
            End If

            Dim json As String = CStr(r("json"))

            ' 基于前端表格返回 seqNo，尝试获取seqNo
            Try
                ' The seqNo probe switches into the visible named iframe and reads the list table.
                ' The reply may be a bare array or an object with a data array, and only the first
                ' row's seqNo is used.
                SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)

                Dim tablejson As String = SerializeTable("table#InvtListTable", "", "body", "seqNo", False, "alldata", 1, 5.0F, "", "", "", "")
                If tablejson IsNot Nothing AndAlso (tablejson.Trim().StartsWith("[") OrElse tablejson.Trim().StartsWith("{")) Then
                    Dim arr As JArray = Nothing
                    Dim jParsed As JToken = JToken.Parse(tablejson.Trim())
                    If jParsed.Type = JTokenType.Array Then
                        arr = TryCast(jParsed, JArray)
                    ElseIf jParsed.Type = JTokenType.Object Then
                        Dim jd As JToken = jParsed("data")
                        If jd IsNot Nothing Then arr = TryCast(jd, JArray)
                    End If
                    If arr IsNot Nothing AndAlso arr.Count > 0 Then
                        Dim seqNoVal As String = JStr(TryCast(arr(0), JObject), "seqNo")
                        If seqNoVal <> "" Then
                            ' Each built row object gets that seqNo, replacing any value the
                            ' builder set, and the JSON is reserialized without formatting. If the
                            ' built JSON is not an array, it is left as built.
                            Dim invtRows As JArray = TryCast(JToken.Parse(json), JArray)
                            If invtRows IsNot Nothing Then
                                For Each row As JToken In invtRows
                                    Dim jo As JObject = TryCast(row, JObject)
                                    If jo IsNot Nothing Then jo("seqNo") = seqNoVal
                                Next
                                json = invtRows.ToString(Formatting.None)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Errors in the probe are only logged, and the import continues with the JSON as
                ' built.
                DebugLog($"[swImportInvtBody] seqNo 继承探测失败（不影响导入）: {ex.Message}")
            End Try

            ' append chooses between adding rows and reloading the table. A count of zero or less
            ' is taken to mean the page or table was not ready.
            Dim imported As Integer = ImportToTable(json, "table#InvtListTable", append, Nothing, Nothing, False)
            If imported <= 0 Then
                dic("status") = "error:未导入任何行（当前页面可能不是核注清单详情/编辑页面，或表体列表未就绪）"
                dic("imported") = 0
                Return dic
            End If

            ' On success, both the count reported by the table import and the built row total are
            ' returned, and the two come from separate sources.
            dic("status") = "ok"
            dic("imported") = imported
            dic("mode") = If(append, "追加", "重载")
            dic("rows") = total

        Catch ex As Exception
            ' Any exception, including one from the core builder, ends as an 'error:' status. The
            ' shared Return below serves both this path and success.
            dic("status") = $"error:导入异常（{ex.Message}）"
        End Try
        Return dic
    End Function
End Class

End Namespace
