' Assembles one customs declaration from the raw header and body JSON into fixed-column header,
' body and merged arrays, and returns them in a DictionaryCOM together with their 2D forms and
' status. The steps run in a fixed order: check the ticket, fetch the field definitions through
' mApi.GetSwFields, flatten the header and body JSON, reject an empty declaration, build the three
' arrays, then run the logic check on the merged array. Diagnostic steps and log-file writes sit
' in their own swallowed Try blocks, so they cannot fail the assembly. LogicMergeDict caches a
' case-insensitive map from merged-column name to 1-based column number in the shared field
' _logicMergeDict.
Imports System.Collections.Concurrent
Imports System.Net.WebSockets
Imports System.Runtime.InteropServices
Imports System.Text
Imports VelreDex.ApiHelper
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Imports VelreDex.JsonCOM
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports System.IO

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

    ' ========== 基础设施 ==========


    Private Function SwAssembleDecFromRaw(rawHeaderJson As String, rawBodyJson As String, cusCiqNo As String, ie As Integer, appName As String) As DictionaryCOM.DictionaryCOM
        ' The same dictionary is returned on every path. Early exits hold only "status", which is
        ' either the verify message or a string starting with "error:". Success adds "status"="ok"
        ' plus the data keys.
        Dim result As New DictionaryCOM.DictionaryCOM()
        ' Each stage log reads this one stopwatch, so the logged times are cumulative from the
        ' start, not per stage.
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Try
            ' The ticket check runs before anything is fetched. Any non-empty string it returns
            ' becomes the status exactly as returned, and the method stops.
            Dim verifyErr As String = SwConsigneeVerifyTicket(rawHeaderJson, "dec")
            If verifyErr <> "" Then
                result.Add("status", verifyErr, False)
                Return result
            End If

            ' The header definition is fetched with the caller's ie, while the body definition
            ' uses fixed arguments. So only the header column layout changes with ie.
            Dim headerDef As DictionaryCOM.DictionaryCOM = mApi.GetSwFields(10, ie, False, appName)
            Dim bodyDef As DictionaryCOM.DictionaryCOM = mApi.GetSwFields(1, 1, False, appName)
            SwDiagLog("[组装]", "①字段链: " & CStr(sw.ElapsedMilliseconds) & "ms")

            ' Each list stays Nothing when its key is absent or the value is not a ListCOM
            ' (TryCast). The builders below then receive Nothing for it.
            Dim headerFields As ListCOM.ListCOM = Nothing
            Dim bodyFields As ListCOM.ListCOM = Nothing
            Dim headerColIdx As ListCOM.ListCOM = Nothing
            Dim bodyColIdx As ListCOM.ListCOM = Nothing
            Dim headerMergeIdx As ListCOM.ListCOM = Nothing
            Dim bodyMergeIdx As ListCOM.ListCOM = Nothing
            Dim mergeTotalCols As Integer = 0

            If headerDef IsNot Nothing AndAlso headerDef.ContainsKey("fields") Then
                headerFields = TryCast(headerDef("fields"), ListCOM.ListCOM)
                If headerDef.ContainsKey("col_indices") Then headerColIdx = TryCast(headerDef("col_indices"), ListCOM.ListCOM)
                If headerDef.ContainsKey("merge_col_indices") Then headerMergeIdx = TryCast(headerDef("merge_col_indices"), ListCOM.ListCOM)
            End If
            If bodyDef IsNot Nothing AndAlso bodyDef.ContainsKey("fields") Then
                bodyFields = TryCast(bodyDef("fields"), ListCOM.ListCOM)
                If bodyDef.ContainsKey("col_indices") Then bodyColIdx = TryCast(bodyDef("col_indices"), ListCOM.ListCOM)
                If bodyDef.ContainsKey("merge_col_indices") Then bodyMergeIdx = TryCast(bodyDef("merge_col_indices"), ListCOM.ListCOM)
            End If
            ' The header's merge_total_cols wins, and the body's is read only when the result is
            ' still 0. Example: header lacks the key and body has 150, giving 150. Header 150 and
            ' body 160 gives 150. A header value of 0 also falls through to the body.
            If headerDef IsNot Nothing AndAlso headerDef.ContainsKey("merge_total_cols") Then mergeTotalCols = CInt(headerDef("merge_total_cols"))
            If mergeTotalCols = 0 AndAlso bodyDef IsNot Nothing AndAlso bodyDef.ContainsKey("merge_total_cols") Then mergeTotalCols = CInt(bodyDef("merge_total_cols"))

            ' Only header fields are required. Missing body fields do not stop assembly; the body
            ' builder just gets Nothing.
            If headerFields Is Nothing OrElse headerFields.Count = 0 Then
                DebugLog("[WARN:swExportSingleDeclaration] 表头字段定义为空，ie=" & ie.ToString() & ", appName=" & appName & "（真因见 [WARN:GetSwFields] 验证屏障拒绝行：使用帐户未通过服务器验证）")
                result.Add("status", "error: 表头字段定义为空——字段拉取的服务器验证未通过：请退出并重新登录单一窗口后重试（登录会话半失效时业务页正常但用户信息取不到）；仍失败请联系软件提供方核对帐号备案(ie=" & ie.ToString() & ")", False)
                Return result
            End If

            Dim headerFieldStr As String = ""
            Dim bodyFieldStr As String = ""
            If headerFields IsNot Nothing Then headerFieldStr = String.Join(",", ConvertToStringList(headerFields))
            If bodyFields IsNot Nothing Then bodyFieldStr = String.Join(",", ConvertToStringList(bodyFields))

            ' The flattened header is computed once and reused for the field check, the log file,
            ' headerDict and the header array.
            Dim flatHeaderJson As String = swFlattenHeaderJson(rawHeaderJson)

            ' Diagnostic only. A key that fails to read is logged with an empty value, and any
            ' failure here is ignored.
            Try
                Dim sbCheck As New StringBuilder()
                Dim checkKeys As String() = {"税单无纸化", "cusRemark4", "relmanNo", "totalPrice", "gName", "商品项数", "币制", "preDecUserList", "specDeclFlagDiv", "attaDocuCdstr", "containerNo"}
                For Each key As String In checkKeys
                    Dim val As String = ""
                    Try
                        val = mJson.Get_(flatHeaderJson, key)
                    Catch ex As Exception
                    End Try
                    sbCheck.Append(key).Append("=").Append(If(val, "")).Append(" | ")
                Next
                SwDiagLog("[组装]", "扁平化字段核查: " & sbCheck.ToString())
            Catch ex As Exception
            End Try

            ' Starts a log entry for this declaration, labelled by whether EmbedPageText is set. A
            ' failed write is ignored.
            Try
                Dim modeName As String = If(EmbedPageText IsNot Nothing, "内嵌", "Chrome")
                File.AppendAllText(LogFilePathS("quabeNor_组装JSON.txt"), "===== [" & modeName & "] " & cusCiqNo & " =====" & vbCrLf & "flatHeaderJson: " & flatHeaderJson & vbCrLf)
            Catch ex As Exception
            End Try

            Dim flatBodyJson As String = swFlattenBodyJson(rawBodyJson)
            ' bodyCount is the length of the "表体" array in the raw, unflattened body. It stays 0
            ' when that value is missing or empty or the read throws. It feeds both the empty-data
            ' guard and the header builder.
            Dim bodyCount As Integer = 0
            Try
                Dim bodyJson As String = mJson.Get_(rawBodyJson, "表体")
                If Not String.IsNullOrEmpty(bodyJson) Then bodyCount = mJson.ArrayLength(bodyJson, "", False, "")
            Catch ex As Exception
            End Try

            ' headerDict is also passed to the body builder, so a change to the flattening affects
            ' body rows too.
            Dim headerDict As Dictionary(Of String, String) = FlattenJsonToDict(flatHeaderJson)
            Dim headerCiqNo As String = ""
            Try
                headerCiqNo = GetDictValue(headerDict, "cusCiqNo", "")
            Catch ex As Exception
            End Try

            ' Fails when the flat header is blank or flattens to no entries. It also fails when
            ' there is no cusCiqNo in either the header or the argument and there are no body
            ' items. Example: the header has fields, both cusCiqNo values are blank and bodyCount
            ' is 0, so it fails. If any one of those three is present, assembly continues.
            If headerDict Is Nothing OrElse headerDict.Count = 0 OrElse String.IsNullOrWhiteSpace(flatHeaderJson) OrElse
               (String.IsNullOrWhiteSpace(headerCiqNo) AndAlso String.IsNullOrWhiteSpace(cusCiqNo) AndAlso bodyCount = 0) Then
                SwDiagLog("[WARN:组装]", "详情页数据为空（全空票守卫命中），整票判失败 cusCiqNo=" & cusCiqNo)
                result.Add("status", "error: 详情页数据为空——页面可能未加载完成或已失效：该票未写入表格，已计入失败名单可重导；反复出现请检查该票在单一窗口中能否正常打开", False)
                Return result
            End If

            ' The header and body arrays must be built first, because the merged array is composed
            ' from them using the merge index lists and mergeTotalCols.
            Dim headerArray As ListCOM.ListCOM = BuildFixedHeaderArrayFromFlatJson(flatHeaderJson, headerFields, cusCiqNo, bodyCount, headerColIdx)
            Dim bodyArray As ListCOM.ListCOM = BuildFixedBodyArrayFromFlatJson(flatBodyJson, bodyFields, headerDict, bodyColIdx)
            Dim mergeArray As ListCOM.ListCOM = BuildFixedMergeArray(headerArray, bodyArray, headerMergeIdx, bodyMergeIdx, mergeTotalCols)
            SwDiagLog("[组装]", "②③扁平化+构建数组: " & CStr(sw.ElapsedMilliseconds) & "ms")

            Try
                Dim sbHead As New StringBuilder()
                ' Logs at most the first 8 header columns, read 1-based. Chr(64 + col) labels
                ' them, so col 1 gives A and col 8 gives H.
                Dim showCount As Integer = Math.Min(8, headerArray.Count)
                For col As Integer = 1 To showCount
                    sbHead.Append(Chr(64 + col)).Append("=").Append(Convert.ToString(headerArray(col))).Append(" | ")
                Next
                SwDiagLog("[组装]", "表头前8列(A-H): " & sbHead.ToString())
            Catch ex As Exception
            End Try

            ' Writes the full header row, joined by " | ", into the log entry opened above, and a
            ' blank line closes that entry.
            Try
                Dim sbAll As New StringBuilder()
                If headerArray IsNot Nothing Then
                    For col As Integer = 1 To headerArray.Count
                        If col > 1 Then sbAll.Append(" | ")
                        sbAll.Append(Convert.ToString(headerArray(col)))
                    Next
                End If
                File.AppendAllText(LogFilePathS("quabeNor_组装JSON.txt"), "headerArray97: " & sbAll.ToString() & vbCrLf & vbCrLf)
            Catch ex As Exception
            End Try

            Dim logicResult As Object = Nothing
            Try
                ' The logic check sees only the merged array. Element 3 of its result is copied
                ' into zero-based index 143 of the first merged row. This happens only when that
                ' row is an Object() with more than 143 entries; otherwise the row is left
                ' unchanged.
                logicResult = swLogicCheckDeclaration(mergeArray, Nothing, Nothing, Nothing, "")
                If logicResult IsNot Nothing AndAlso mergeArray.Count > 0 Then
                    Dim firstRow As Object() = TryCast(mergeArray(0), Object())
                    If firstRow IsNot Nothing AndAlso firstRow.Length > 143 Then
                        Dim judge As Object = logicResult(3)
                        firstRow(143) = If(judge Is Nothing, "", CStr(judge))
                    End If
                End If
            Catch ex As Exception
                ' On failure, logic becomes an "error: ..." string rather than Nothing, while
                ' status still ends up "ok". Callers must inspect "logic" separately.
                DebugLog(String.Format("[WARN:swExportSingleDeclaration] 逻辑校验异常: {0}", ex.Message))
                logicResult = "error: " & ex.Message
            End Try
            SwDiagLog("[组装]", "④逻辑校验: " & CStr(sw.ElapsedMilliseconds) & "ms")

            result.Add("status", "ok", False)
            result.Add("cusCiqNo", cusCiqNo, False)
            result.Add("ie", ie.ToString(), False)
            result.Add("header", headerArray, False)
            result.Add("body", bodyArray, False)
            result.Add("merge", mergeArray, False)
            ' Each list is also returned as a 2D array via To2DArray(1, True), next to the list
            ' form, so callers can take either shape.
            result.Add("header2D", headerArray.To2DArray(1, True), False)
            result.Add("body2D", bodyArray.To2DArray(1, True), False)
            result.Add("merge2D", mergeArray.To2DArray(1, True), False)
            result.Add("headerJson", rawHeaderJson, False)
            result.Add("bodyJson", rawBodyJson, False)
            result.Add("flatHeaderJson", flatHeaderJson, False)
            result.Add("flatBodyJson", flatBodyJson, False)
            If headerFields IsNot Nothing Then result.Add("headerFields", headerFields, False)
            If bodyFields IsNot Nothing Then result.Add("bodyFields", bodyFields, False)

            ' Each of the three sub-JSON lookups is isolated. A failing lookup stores an empty
            ' string instead of aborting the whole result.
            Try
                result.Add("containerJson", mJson.Get_(rawHeaderJson, "集装箱"), False)
            Catch ex As Exception
                result.Add("containerJson", "", False)
            End Try
            Try
                result.Add("licenseJson", mJson.Get_(rawHeaderJson, "随附单证"), False)
            Catch ex As Exception
                result.Add("licenseJson", "", False)
            End Try
            Try
                result.Add("docJson", mJson.Get_(rawHeaderJson, "随附单据"), False)
            Catch ex As Exception
                result.Add("docJson", "", False)
            End Try

            result.Add("logic", logicResult, False)
            SwDiagLog("[组装]", "⑤出参构建(To2DArray×3+JSON取数): " & CStr(sw.ElapsedMilliseconds) & "ms（FromRaw 总计时结束）")
        Catch ex As Exception
            ' Catches failures outside the inner Try blocks, such as in flattening or the array
            ' builders. Keys added before the throw remain in result.
            DebugLog(String.Format("[WARN:swExportSingleDeclaration] 异常: {0}", ex.Message))
            result.Add("status", String.Format("error: {0}", ex.Message), False)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Public interface entry point. The optional arguments default to "" and 0, so without a
    ''' cusCiqNo the empty-data guard relies on the header's own cusCiqNo or the body item count.
    ''' </summary>
    Public Function swExportSingleDeclarationFromRaw(rawHeaderJson As String, rawBodyJson As String, Optional cusCiqNo As String = "", Optional ie As Integer = 0, Optional appName As String = "") As DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.swExportSingleDeclarationFromRaw
        Return SwAssembleDecFromRaw(rawHeaderJson, rawBodyJson, cusCiqNo, ie, appName)
    End Function


    ' ========== 逻辑校验用合并数组字段映射 ==========
    Private Shared Function LogicMergeDict() As Dictionary(Of String, Integer)
        ' Built on the first call and cached in the shared field. Later calls return the same
        ' dictionary instance.
        If _logicMergeDict IsNot Nothing Then Return _logicMergeDict
        ' FIELD_MAP 顺序与合并数组列一一对应，列号从1开始
        Dim FIELD_MAP As String() = {
            "序号", "统一编号", "预录入编号", "海关编号", "申报日期", "进出口标识", "申报地海关",
            "进_出境关别", "备案号", "合同协议号", "进_出口日期",
            "境内收发货人代码", "境内收发货人海关代码", "境内收发货人名称",
            "境内收发货人名称（外文）", "境内收发货人检验检疫编码",
            "境外收发货人代码", "境外收发货人名称（外文）", "境外收发货人地址",
            "境外收发货人名称（中文）",
            "消费使用_生产销售单位代码", "消费使用_生产销售单位海关代码",
            "消费使用_生产销售单位名称", "消费使用_生产销售单位检验检疫代码",
            "申报单位代码", "申报单位海关代码", "申报单位名称", "申报单位检验检疫代码",
            "运输方式", "运输工具名称", "航次号", "提运单号",
            "监管方式", "征免性质", "许可证号", "启运国_运抵国(地区)", "经停港_指运港",
            "成交方式", "运费标识", "运费数值", "运费币制代码",
            "保费标识", "保费数值", "保费币制代码",
            "杂费标识", "杂费数值", "杂费币制代码",
            "件数", "包装种类", "毛重（KG）", "净重（KG）", "贸易国别(地区)", "集装箱数",
            "随附单证", "入境_离境口岸", "存放地点", "启运港", "启运日期", "报关单类型",
            "标记唛码", "备注", "商品名称（总）", "商品项数", "商品总价", "商品币制",
            "集装箱号", "清单类型", "检验检疫受理机关", "领证机关", "口岸检验检疫机关",
            "B_L号", "目的地海关", "关联号码", "关联理由", "原箱运输", "所需单证",
            "境内收发货人名称(外文)", "境外收发货人名称(中文)", "境外发货人地址",
            "卸毕日期", "商品英文名称", "使用人", "特殊通过模式-转关",
            "特殊关系确认", "价格影响确认",
            "与货物有关的特许权使用费支付确认", "关联报关单号",
            "公式定价确认", "暂定价格确认", "货场代码",
            "税单无纸化", "自主报税", "水运中转",
            "自报自缴", "担保验放", "跨境电商海外仓",
            "表体：票序号", "项号", "商品标志号（型号等）", "备案序号",
            "商品编号", "检验检疫名称", "商品名称", "规格型号", "成交数量", "成交计量单位",
            "单价", "总价", "币制", "法定第一数量", "法定第一计量单位",
            "加工成品单耗版本号", "货号", "最终目的国（地区）",
            "法定第二数量", "法定第二计量单位",
            "原产国（地区）", "原产地区代码", "境内目的地_境内货源地",
            "目的地代码_产地代码", "征免方式", "货物属性代码", "检验检疫货物规格",
            "用途代码", "非危险货物", "UN编号", "危险类别", "包装类别",
            "包装UN标记", "产品资质", "许可证VIN信息", "保质期",
            "境外生产企业", "货物规格", "货物型号", "货物品牌",
            "生产日期", "生产批次", "优惠贸易协定享惠", "监管要求", "检疫要求",
            "合计税额", "商品项税额", "逻辑判断结果", "单重（逻辑判断用）"
        }
        ' Keys compare case-insensitively. A repeated name keeps its first column, but column
        ' numbers come from the array index, so later names keep their positions. Example: "序号" at
        ' index 0 maps to column 1.
        Dim dict As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For i As Integer = 0 To FIELD_MAP.Length - 1
            If Not dict.ContainsKey(FIELD_MAP(i)) Then
                dict.Add(FIELD_MAP(i), i + 1)
            End If
        Next
        _logicMergeDict = dict
        Return _logicMergeDict
    End Function


End Class

End Namespace
