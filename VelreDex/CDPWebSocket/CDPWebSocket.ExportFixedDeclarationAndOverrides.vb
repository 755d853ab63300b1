' Supports a declaration export driven through a browser page: it hands collected batches to a COM
' callback, returns to the query page between declarations, writes one declaration's header and
' body JSON to a file, counts browser page targets and infers import versus export from page
' fields. SwExportBatchAddToList feeds each result value into both a running list and the current
' batch buffers, and SwExportPushBatch later consumes those buffers and resets them through ByRef
' only after the callback succeeds. swExportFixedSingleDeclaration reshapes the dictionary
' returned by swExportSingleDeclaration into a fixed set of keys. The field-override methods share
' the lazily created _fieldOverrides dictionary, which GetDictValue can read without null or
' missing-key checks.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports System.Windows.Forms
Imports VelreDex.ListCOM
Imports VelreDex.DictionaryCOM

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket 'dotnet framework与com组件接口

#Region "系统窗体操作"
    ''' <summary>
    ''' Packs the four buffers and their 2D forms into one DictionaryCOM and late-binds
    ''' OnBatchComplete(batchIndex, dict) on batchCallback. Counters advance and buffers are reset
    ''' only when that call returns without throwing, so a failed push leaves the same rows buffered
    ''' and batchIndex unchanged for the next attempt. Example: batchIndex 3 and pushedBatchCount 2
    ''' become 4 and 3, and the log reports batch 3. Returns the callback's stop request, or False
    ''' when the callback throws.
    ''' </summary>
    Private Function SwExportPushBatch(ByRef bufHeader As ListCOM.ListCOM, ByRef bufBody As ListCOM.ListCOM, ByRef bufMerge As ListCOM.ListCOM, ByRef bufDetail As ListCOM.ListCOM, ByRef batchIndex As Integer, batchCallback As Object, ByRef pushedBatchCount As Integer) As Boolean
        Dim wantStop As Boolean = False
        Dim bResult As New DictionaryCOM.DictionaryCOM
        bResult.Add("batchIndex", batchIndex, False)
        ' batchSize counts header rows only, not body or merge rows.
        bResult.Add("batchSize", bufHeader.Count, False)
        bResult.Add("headerBatch", bufHeader, False)
        bResult.Add("bodyBatch", bufBody, False)
        bResult.Add("mergeBatch", bufMerge, False)
        bResult.Add("detailList", bufDetail, False)
        ' Each 2D conversion has its own Try, so one failing conversion puts an empty ListCOM in
        ' its slot instead of aborting the push; body and merge pass through Flatten(False) first,
        ' header does not.
        Try : bResult.Add("header2D", bufHeader.To2DArray(1, True), False) : Catch : bResult.Add("header2D", New ListCOM.ListCOM, False) : End Try
        Try : bResult.Add("body2D", bufBody.Flatten(False).To2DArray(1, True), False) : Catch : bResult.Add("body2D", New ListCOM.ListCOM, False) : End Try
        Try : bResult.Add("merge2D", bufMerge.Flatten(False).To2DArray(1, True), False) : Catch : bResult.Add("merge2D", New ListCOM.ListCOM, False) : End Try
        Dim batchOk As Boolean = False
        Try
            ' CallByName resolves the method at run time, so any object exposing OnBatchComplete
            ' can serve as the callback; its return value is read as True meaning stop.
            Dim rStop As Object = CallByName(batchCallback, "OnBatchComplete", CallType.Method, batchIndex, bResult)
            ' batchOk is set before CBool, so a return value CBool rejects still counts the batch
            ' as pushed, while wantStop stays False and the error is logged.
            batchOk = True
            wantStop = CBool(rStop)
        Catch ex As Exception
            DebugLog($"[WARN:SwExportPushBatch] 回调异常(批{batchIndex}): {ex.Message}")
        End Try
        If batchOk Then
            pushedBatchCount += 1
            batchIndex += 1
            ' Assigning new lists through ByRef makes the caller's next batch start empty.
            bufHeader = New ListCOM.ListCOM
            bufBody = New ListCOM.ListCOM
            bufMerge = New ListCOM.ListCOM
            bufDetail = New ListCOM.ListCOM
            DebugLog($"[INFO:SwExportPushBatch] 批{batchIndex - 1}推送成功，共{pushedBatchCount}批")
        End If
        Return wantStop
    End Function

    ''' <summary>
    ''' Returns the UI to the declaration query page after one ticket; every failure is caught and
    ''' only logged, so the caller continues even if the page never reloads.
    ''' </summary>
    Private Sub SwExportBackToQueryList(ticketNo As Integer, totalTickets As Integer)
        Try
            '点击查询页菜单
            Dim eQL = FE("32", "报关数据查询", 0, 1, 2, "", 0F, 0, "and或or", "", "")
            If eQL IsNot Nothing Then eQL.Click(True)
            Thread.Sleep(300)
            '关闭其他标签页（每3票一次或最后一票）
            If ticketNo Mod 3 = 0 OrElse ticketNo = totalTickets Then
                ' The script clicks the close-other-tabs link only if it exists; its result is not
                ' checked.
                Dim closeScript = "(function(){var btn=document.querySelector('li.J_tabCloseOther>a');if(btn){btn.click();return true;}return false;})()"
                ExecuteScript(closeScript, Nothing, 15000, False)
                Thread.Sleep(300)
            End If
            '等待查询页加载
            Dim switchBackDl = DateTime.Now.AddSeconds(10)
            While DateTime.Now < switchBackDl
                Try
                    SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                    Dim eTbl = FE("#declareTable", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                    If eTbl IsNot Nothing Then Exit While
                Catch : End Try
                Thread.Sleep(300)
                ' DoEvents keeps the WinForms message loop running during this blocking wait.
                Application.DoEvents()
            End While
        Catch ex As Exception
            DebugLog($"[WARN:SwExportBackToQueryList] 切换到查询页异常: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Adds result(key) to both the running list and the batch buffer, so both hold the same value;
    ''' a Nothing value, a missing key or any exception adds nothing.
    ''' </summary>
    Private Sub SwExportBatchAddToList(target As ListCOM.ListCOM, buf As ListCOM.ListCOM, result As DictionaryCOM.DictionaryCOM, key As String)
        Try
            Dim v = result(key)
            If v IsNot Nothing Then
                target.Add(v)
                buf.Add(v)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" on success, otherwise a message; the outer Try turns any unexpected exception
    ''' into its message, so it never throws to the caller.
    ''' </summary>
    Private Function SwWriteDecJsonFile(jsonDir As String, itemKey As String, detail As DictionaryCOM.DictionaryCOM) As String
        Try
            '① 从 DictionaryCOM 取字段值
            Dim hvJson As String = "", bvJson As String = "", ctOneNo As String = ""
            ' Each field is read separately, so a missing key leaves only that value empty.
            Try : hvJson = Convert.ToString(detail("headerJson")) : Catch : End Try
            Try : bvJson = Convert.ToString(detail("bodyJson")) : Catch : End Try
            Try : ctOneNo = Convert.ToString(detail("cusCiqNo")) : Catch : End Try

            '头部 JSON 为空，说明提取字典缺键，本模式不支持
            If hvJson.Trim = "" Then
                Return "headerJson 空（提取字典缺键，非本模式支持的数据形态）"
            End If

            '统一编号可能带前缀（如 "单一窗口编号=..."），取 "=" 后内容做文件名
            If ctOneNo.Trim = "" Then ctOneNo = itemKey
            ' Keeps the text after the last "=", e.g. "A=B=123 " becomes "123"; a blank value has
            ' already fallen back to itemKey.
            If ctOneNo.Contains("=") Then ctOneNo = ctOneNo.Substring(ctOneNo.LastIndexOf("="c) + 1).Trim()
            If ctOneNo.Trim = "" Then Return "统一编号为空，无法命名文件"

            '② 解析字段值为 JToken
            Dim hvTk As Newtonsoft.Json.Linq.JToken = Nothing, bvTk As Newtonsoft.Json.Linq.JToken = Nothing
            ' A bad header aborts the write; an empty body string becomes an empty array rather
            ' than a failure.
            Try : hvTk = Newtonsoft.Json.Linq.JToken.Parse(hvJson) : Catch ex As Exception : Return $"表头 JSON 解析失败: {ex.Message}" : End Try
            If bvJson.Trim <> "" Then
                Try : bvTk = Newtonsoft.Json.Linq.JToken.Parse(bvJson) : Catch ex As Exception : Return $"表体 JSON 解析失败: {ex.Message}" : End Try
            Else
                bvTk = New Newtonsoft.Json.Linq.JArray()
            End If

            '③ 按中文键名分拣：hv 中的表头/表头组 -> 对应英文键名；
            '  bv 中的表体/税单等多值组 -> 对应英文键名；
            '  未知键 -> extras
            Dim hvLevel As New Newtonsoft.Json.Linq.JObject()      '表头+表头组（来自 hv）
            Dim bvKeyed As Newtonsoft.Json.Linq.JObject = Nothing  '表体+表体组（来自 bv 的多值键）
            Dim hvExtra As New Newtonsoft.Json.Linq.JObject()      '未知的 hv 键（原样落 extras）
            '表头 + 表头组
            Dim hvKeyMap As New Dictionary(Of String, String) From {{"表头", "header"}, {"表头clean", "headerClean"},
                {"价格说明", "priceNotes"}, {"业务事项", "businessMatters"}, {"特殊业务", "specialBusiness"},
                {"集装箱", "containers"}, {"随附单据", "attachedDocuments"}, {"随附单证", "attachedCertificates"},
                {"检验检疫", "inspectionQuarantine"}, {"其他包装", "otherPackages"}}
            '表体 + 多值组（bv 中的键）
            Dim bvKeyMap As New Dictionary(Of String, String) From {{"表体", "body"}, {"税单", "taxBills"},
                {"税单合计", "taxTotals"}, {"税单明细", "taxDetails"}, {"税单税种", "taxTypes"}}
            '分拣 hv 的键
            If TypeOf hvTk Is Newtonsoft.Json.Linq.JObject Then
                ' Mapped Chinese keys are renamed into hvLevel; unmapped keys are kept in hvExtra.
                ' A header that is not an object is stored whole as "header".
                For Each kvp In CType(hvTk, Newtonsoft.Json.Linq.JObject)
                    If hvKeyMap.ContainsKey(kvp.Key) Then
                        '原中文键不落 extras，避免与 header 重复
                        hvLevel(hvKeyMap(kvp.Key)) = kvp.Value
                    Else
                        hvExtra(kvp.Key) = kvp.Value
                    End If
                Next
            Else
                hvLevel("header") = hvTk
            End If
            '分拣 bv
            If TypeOf bvTk Is Newtonsoft.Json.Linq.JObject Then
                ' Only an object body is split by key; an array or scalar body stays in bvTk and
                ' is later used directly as "body".
                bvKeyed = CType(bvTk, Newtonsoft.Json.Linq.JObject)
            End If

            '④ 构建目标 JSON 结构
            Dim ctOneNoHv As String = ""
            ' A missing or non-object header makes this lookup fail or return nothing, leaving
            ' entryId empty.
            Try : ctOneNoHv = Convert.ToString(hvLevel("header")("entryId")) : Catch : End Try
            If ctOneNoHv.Trim = "" Then DebugLog($"[swTraverseBatch] JSON 落盘: 表头未取到 entryId，文件名退统一编号 {itemKey}")

            Dim metaRoot As New Newtonsoft.Json.Linq.JObject()
            metaRoot("cusCiqNo") = New Newtonsoft.Json.Linq.JValue(ctOneNo.Trim)
            metaRoot("entryId") = New Newtonsoft.Json.Linq.JValue(ctOneNoHv)
            metaRoot("exportTime") = New Newtonsoft.Json.Linq.JValue(Date.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            '去除头部冗余信息
            Dim headerObj = TryCast(hvLevel("header"), Newtonsoft.Json.Linq.JObject)
            If headerObj IsNot Nothing Then
                ' These three summary fields are removed from the header object that is later
                ' placed in metaRoot("header").
                headerObj.Remove("商品项数")
                headerObj.Remove("商品总价")
                headerObj.Remove("商品币制")
            End If

            '从 bv 组装 body：取 bv 的 "表体" 键
            Dim bodyFromHv = If(bvKeyed IsNot Nothing, bvKeyed("表体"), Nothing)
            If bodyFromHv IsNot Nothing AndAlso TypeOf bodyFromHv Is Newtonsoft.Json.Linq.JArray Then
                '清理表体冗余信息
                For Each tk In CType(bodyFromHv, Newtonsoft.Json.Linq.JArray)
                    Dim bj = TryCast(tk, Newtonsoft.Json.Linq.JObject)
                    If bj IsNot Nothing Then
                        ' Strips the listed columns from each row object; rows that are not
                        ' objects are left as they are.
                        For Each k In {"序号", "海关编号", "提运单号", "收发货人中文名称", "cusCiqNo", "生产批次", "商品标志号（型号等）"}
                            bj.Remove(k)
                        Next
                    End If
                Next
            End If
            '⑤ 组装 header和body
            If hvLevel("header") IsNot Nothing Then metaRoot("header") = hvLevel("header")
            ' Example: bodyJson "[{...}]" parses to an array and takes the second branch; bodyJson
            ' {"表体":[...]} takes the first; an object without "表体" yields an empty array.
            If bodyFromHv IsNot Nothing AndAlso Convert.ToString(bodyFromHv) <> "" Then
                metaRoot("body") = bodyFromHv
            ElseIf bvTk IsNot Nothing AndAlso TryCast(bvTk, Newtonsoft.Json.Linq.JObject) Is Nothing Then
                metaRoot("body") = bvTk
            Else
                metaRoot("body") = New Newtonsoft.Json.Linq.JArray()
            End If

            '补充extras中的其他分组信息（先 hv 的其他数据组，再 bvKeyed 的非表体内容）
            Dim extras As New Newtonsoft.Json.Linq.JObject()
            ' Extras are filled in order: hv groups except header and headerClean, then bv groups
            ' renamed by bvKeyMap (body skipped) or kept under unknown names, then unmapped hv
            ' keys except "status"; a later write to the same key replaces an earlier one.
            For Each kvp In hvLevel
                If kvp.Key <> "header" AndAlso kvp.Key <> "headerClean" Then
                    extras(kvp.Key) = kvp.Value
                End If
            Next
            If bvKeyed IsNot Nothing Then
                For Each kvp In bvKeyed
                    If bvKeyMap.ContainsKey(kvp.Key) Then
                        If bvKeyMap(kvp.Key) <> "body" Then extras(bvKeyMap(kvp.Key)) = kvp.Value
                    Else
                        extras(kvp.Key) = kvp.Value
                    End If
                Next
            End If
            '未识别键（hv 未映射项）
            For Each kvp In hvExtra
                If kvp.Key <> "status" Then extras(kvp.Key) = kvp.Value
            Next
            ' "extras" is written only when at least one group was collected.
            If extras.Count > 0 Then metaRoot("extras") = extras

            '⑥ 写入文件
            If Not System.IO.Directory.Exists(jsonDir) Then System.IO.Directory.CreateDirectory(jsonDir)
            '文件名优先用表头 entryId（海关编号），退落为统一编号
            Dim fileBaseName As String = ctOneNoHv.Trim
            If fileBaseName = "" Then fileBaseName = ctOneNo.Trim
            Dim jsonPath As String = System.IO.Path.Combine(jsonDir, fileBaseName & ".json")
            System.IO.File.WriteAllText(jsonPath, metaRoot.ToString(Newtonsoft.Json.Formatting.None), New System.Text.UTF8Encoding(False))
            DebugLog($"[swTraverseBatch] JSON 已落盘: {jsonPath}")
            Return ""   '成功
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Sends the DevTools Target.getTargets command with a 3-second timeout and counts targetInfos
    ''' of type "page"; -1 stands for no response, a missing result or targetInfos, or an exception,
    ''' which keeps failure distinct from a true count of 0.
    ''' </summary>
    Private Function GetBrowserTabCount() As Integer
        Try
            Dim resp As Newtonsoft.Json.Linq.JObject = SendCommandSync("Target.getTargets", New Newtonsoft.Json.Linq.JObject(), 3000)
            If resp Is Nothing Then Return -1
            Dim res As Newtonsoft.Json.Linq.JToken = resp("result")
            If res IsNot Nothing AndAlso res("targetInfos") IsNot Nothing Then
                Dim pageCount As Integer = 0
                For Each t As Newtonsoft.Json.Linq.JToken In res("targetInfos")
                    If t("type") IsNot Nothing AndAlso Convert.ToString(t("type")) = "page" Then pageCount += 1
                Next
                Return pageCount
            End If
            Return -1
        Catch ex As Exception
            DebugLog($"[WARN:GetBrowserTabCount] {ex.Message}")
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Wraps swExportSingleDeclaration, copying status first and returning early when it starts
    ''' with "error"; header, body and merge are each added twice, under a "Fixed" name and a plain
    ''' name, and each copy has its own Try so a missing key skips only that entry.
    ''' </summary>
    Public Function swExportFixedSingleDeclaration(Optional appName As String = "", Optional ie As Integer = 0, Optional TransIE As Boolean = False) As DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.swExportFixedSingleDeclaration
        Dim bResult As New DictionaryCOM.DictionaryCOM
        Try
            Dim fullResult As DictionaryCOM.DictionaryCOM = swExportSingleDeclaration(appName, ie, TransIE)
            If fullResult Is Nothing Then
                bResult.Add("status", "error: swExportSingleDeclaration返回空", False)
                Return bResult
            End If
            ' Convert.ToString turns a missing status into "", which does not start with "error",
            ' so the copying continues.
            Dim rStatus As String = Convert.ToString(fullResult("status"))
            bResult.Add("status", rStatus, False)
            If rStatus.StartsWith("error") Then Return bResult
            Try : bResult.Add("headerFixed", fullResult("header"), False) : Catch : End Try
            Try : bResult.Add("bodyFixed", fullResult("body"), False) : Catch : End Try
            Try : bResult.Add("mergeFixed", fullResult("merge"), False) : Catch : End Try
            Try : bResult.Add("header", fullResult("header"), False) : Catch : End Try
            Try : bResult.Add("body", fullResult("body"), False) : Catch : End Try
            Try : bResult.Add("merge", fullResult("merge"), False) : Catch : End Try
            Try : bResult.Add("header2D", fullResult("header2D"), False) : Catch : End Try
            Try : bResult.Add("body2D", fullResult("body2D"), False) : Catch : End Try
            Try : bResult.Add("merge2D", fullResult("merge2D"), False) : Catch : End Try
            Try : bResult.Add("cusCiqNo", fullResult("cusCiqNo"), False) : Catch : End Try
            Try : bResult.Add("ie", fullResult("ie"), False) : Catch : End Try
            Try : bResult.Add("headerJson", fullResult("headerJson"), False) : Catch : End Try
            Try : bResult.Add("bodyJson", fullResult("bodyJson"), False) : Catch : End Try
        Catch ex As Exception
            DebugLog($"[WARN:swExportFixedSingleDeclaration] 异常: {ex.Message}")
            bResult.Add("status", $"error: {ex.Message}", False)
        End Try
        Return bResult
    End Function

    ''' <summary>
    ''' 判断当前是否为进口报关单（基于 cusCiqNo 的第一个字符或 entryId 的第9位）
    ''' 1. 先获取当前页面下 统一编号 的元素，取值，第一个字符为："I"导入，"E"导出，
    ''' 2. 再获取当前页面下 报关单海关编号 的元素，取值，第9位为："1"导入，"0"导出，
    ''' 3. 再统计收发货人、发货人相关元素（社会信用代码、十位编码、中文名称）是否存在，多者为准，
    ''' 4. 无法判断时默认为进口
    ''' </summary>
    ''' <returns>True=进口, False=出口</returns>
    Public Function IsImp() As Boolean Implements ICDPWebSocket.IsImp
        ' Runs three checks in order and the first decisive one wins; each check swallows its own
        ' errors and falls through to the next, and the final default is import.
        Try
            '在 DOM 中直接查找 统一编号 元素
            Try : SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing) : Catch : End Try
            '1. 先获取当前页面下 统一编号 的元素，取值，第一个字符为："I"导入，"E"导出，其他需要排除
            Try
                Dim eCiq = FE("#cusCiqNo", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                If eCiq IsNot Nothing Then
                    ' Only the first character decides: "I..." gives True, "E..." gives False,
                    ' anything else moves on to the entryId check.
                    Dim sCiq As String = Convert.ToString(eCiq(False))
                    If Not String.IsNullOrEmpty(sCiq) Then
                        Select Case sCiq.Substring(0, 1).ToUpper()
                            Case "I" : Return True
                            Case "E" : Return False
                            Case Else : '不处理
                        End Select
                    End If
                End If
            Catch : End Try
            '2. 再获取当前页面下 报关单海关编号 的元素
            Try
                Dim eEntry = FE("#entryId", "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                If eEntry IsNot Nothing Then
                    '2.1. 获取值，第9位为："1"导入，"0"导出，其他需要排除
                    Dim sEntry As String = Convert.ToString(eEntry(False))
                    ' Falls back to the value attribute when the first read is empty; Substring(8,
                    ' 1) reads the ninth character, so an ID shorter than 9 characters skips this
                    ' step.
                    If String.IsNullOrEmpty(sEntry) Then sEntry = Convert.ToString(eEntry.GetAttribute("value"))
                    If Not String.IsNullOrEmpty(sEntry) AndAlso sEntry.Length >= 9 Then
                        Select Case sEntry.Substring(8, 1)
                            Case "1" : Return True
                            Case "0" : Return False
                            Case Else : '不处理
                        End Select
                    End If
                End If
            Catch : End Try
            '3. 再获取"收发货人十位社会信用代码"、 "发货人十位社会信用代码"、"收发货人中文名称"、 "发货人中文名称" 的元素
            Dim tradeCodes As String() = {"rcvgdTradeScc", "cnsnTradeScc", "rcvgdTradeCode", "cnsnTradeCode", "consigneeCname", "consignorCname"}
            Dim impCount As Integer = 0, expCount As Integer = 0
            ' Steps through (import-side id, export-side id) pairs at indexes 0/1, 2/3 and 4/5,
            ' counting only which ids return a non-Nothing result. Example: import 2 and export 1
            ' gives True; a tie, including 0 and 0, falls through to the import default.
            For i As Integer = 0 To tradeCodes.Length - 1 Step 2
                Dim impCode = tradeCodes(i)
                Dim expCode = tradeCodes(i + 1)
                Try
                    Dim eImp = FE("#" & impCode, "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                    If eImp IsNot Nothing Then impCount += 1
                Catch : End Try
                Try
                    Dim eExp = FE("#" & expCode, "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
                    If eExp IsNot Nothing Then expCount += 1
                Catch : End Try
            Next
            If impCount > 0 AndAlso impCount > expCount Then Return True
            If expCount > 0 AndAlso expCount > impCount Then Return False
        Catch ex As Exception
            DebugLog(String.Format("[IsImp] 异常: {0}", ex.Message))
        End Try
        '4. 最后默认判断报关单类型（进口）
        Return True
    End Function

    ''' <summary>
    ''' 设置字段默认值覆盖（单值字段取页面静态元素，数组字段取动态数据行/重叠层）
    ''' </summary>
    ''' <param name="fieldName">字段名（单值字段按中文标签、数组字段含 "@序号" 后缀，如 "报验单位代码@23" / "业务协议@2"）</param>
    ''' <param name="fixedValue">强制取值（空串仍视为有效覆盖）</param>
    Public Sub SetFieldOverride(fieldName As String, fixedValue As String)
        ' Creates the dictionary on first use; setting the same name again replaces its value, and
        ' an empty string is stored as a real override.
        If _fieldOverrides Is Nothing Then _fieldOverrides = New Dictionary(Of String, String)
        _fieldOverrides(fieldName) = fixedValue
    End Sub

    ''' <summary>移除单个字段默认值覆盖</summary>
    Public Sub ClearFieldOverride(fieldName As String)
        If _fieldOverrides IsNot Nothing AndAlso _fieldOverrides.ContainsKey(fieldName) Then
            _fieldOverrides.Remove(fieldName)
        End If
    End Sub

    ''' <summary>移除全部字段默认值覆盖</summary>
    Public Sub ClearAllFieldOverrides()
        ' Clears entries but keeps the dictionary instance.
        If _fieldOverrides IsNot Nothing Then _fieldOverrides.Clear()
    End Sub

    ''' <summary>安全读取 Dictionary 字符串值</summary>
    Private Function GetDictValue(dic As Dictionary(Of String, String), key As String, Optional defaultValue As String = "") As String
        ' Returns defaultValue for a Nothing dictionary or a missing key; a stored empty string is
        ' returned as is.
        If dic IsNot Nothing AndAlso dic.ContainsKey(key) Then Return dic(key)
        Return defaultValue
    End Function
#End Region

End Class
End Namespace
