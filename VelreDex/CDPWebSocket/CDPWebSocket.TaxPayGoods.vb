' Sums customs tax amounts from a goods table's JSON and automates a browser tax-payment page
' through injected scripts to switch tabs, locate elements and collect per-goods tax details.
' SummarizeTaxDetails parses each row's embedded tax array into per-item strings and per-tax-type
' totals. swDeclarationData pairs field definitions from mApi with header and body data read from
' the page. The tax-pay methods share tab lookup tables keyed by tab id and turn a caller's key
' into an id first. swGetTaxGoodsInfo runs a fixed sequence for each entry: query, read main rows,
' then open the goods popup and each goods detail popup, building 21-column rows returned as a
' 1-based array.
Imports System.Threading
Imports MySql.Data.MySqlClient
Imports WebSocket4Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports SuperSocket.ClientEngine
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket
    '商品税费计算

    ''' <summary>
    ''' 汇总所有明细税单数据的税费 - 输入JSON字符串方式
    ''' </summary>
    ''' <param name="jsonString">包含所有明细数据的JSON字符串（表格所有行）</param>
    ''' <returns>DictionaryCOM格式：{"itemDetails": ListCOM, "totalSummary": "...", "taxGroups": DictionaryCOM, "success": "True"}</returns>
    Public Function SummarizeTaxDetails(Optional jsonString As String = "") As DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.SummarizeTaxDetails
        ' The catch block adds its own "success" and "error" keys, so a failure still comes back
        ' as a dictionary rather than an exception.
        Dim resultData As New DictionaryCOM.DictionaryCOM()

        Try
            ' With no input, the whole goods table is serialized in "alldata" mode and used as the
            ' source.
            If String.IsNullOrEmpty(jsonString) Then
                jsonString = SerializeTable("#goodsTable", "", "body", "", False, "alldata", 1, 0.0F, "", "", "", "")
            End If

            Dim groupedData As New ListCOM.ListCOM()
            Dim totalSummary As New Dictionary(Of String, Decimal)

            ' 税种名称映射：将长名称转换为短名称（用于合计统计显示）
            Dim taxNameMap As New Dictionary(Of String, String) From {
                {"进口关税", "关税"},
                {"进口货物增值税", "进口增值税"},
                {"进口消费税", "消费税"},
                {"反倾销税", "反倾销税"},
                {"反补贴税", "反补贴税"}
            }

            ' The top level must be a JSON array; anything else throws here and produces the
            ' "success" = "False" result.
            Dim jsonArray As JArray = JArray.Parse(jsonString)

            For Each itemData As JToken In jsonArray
                ' Rows without gNo are labelled "0" in their item strings.
                Dim gNoValue As String = "0"
                If itemData("gNo") IsNot Nothing Then
                    gNoValue = itemData("gNo").ToString()
                End If

                ' 获取decSddTaxDetails字段
                Dim taxDetailsStr As String = ""
                If itemData("decSddTaxDetails") IsNot Nothing Then
                    taxDetailsStr = itemData("decSddTaxDetails").ToString()
                End If

                ' Rows with no tax details add nothing to itemDetails, so its entries need not
                ' line up one-to-one with table rows.
                If String.IsNullOrEmpty(taxDetailsStr) Then
                    Continue For
                End If

                ' The field holds a JSON array as text, so it is parsed a second time. One
                ' malformed row sends the whole call to the catch block.
                Dim taxDetailsArray As JArray = JArray.Parse(taxDetailsStr)
                Dim taxList As New List(Of String)

                ' 遍历每个税种
                For Each taxItem As JToken In taxDetailsArray
                    Dim taxType As String = ""
                    If taxItem("taxType") IsNot Nothing Then
                        taxType = taxItem("taxType").ToString()
                    End If

                    Dim taxTypeName As String = "未知税种"
                    If taxItem("taxTypeName") IsNot Nothing Then
                        taxTypeName = taxItem("taxTypeName").ToString().Trim()
                    End If

                    Dim realTax As Decimal = 0
                    If taxItem("realTax") IsNot Nothing Then
                        ' When realTax is not a number, TryParse leaves realTax at 0. The amount
                        ' still counts toward its tax type, adding zero.
                        Decimal.TryParse(taxItem("realTax").ToString(), realTax)
                    End If

                    ' Example: gNo 1, name 进口关税, realTax "12.50", taxType A gives
                    ' "1_进口关税_12.50_A".
                    Dim singleSummary As String = $"{gNoValue}_{taxTypeName}_{realTax}_{taxType}"
                    taxList.Add(singleSummary)

                    ' 累加总计
                    If Not totalSummary.ContainsKey(taxTypeName) Then
                        totalSummary(taxTypeName) = 0
                    End If
                    ' Totals are keyed by the full trimmed name. Shortening through taxNameMap
                    ' happens only when output is built.
                    totalSummary(taxTypeName) += realTax
                Next

                If taxList.Count > 0 Then
                    ' All tax entries of one goods row go into a single string, joined with the
                    ' full-width "；".
                    groupedData.Add(String.Join("；", taxList))
                End If
            Next

            ' 生成总计字符串
            Dim totalSummaryList As New List(Of String)
            For Each kvp In totalSummary
                Dim displayName As String = kvp.Key
                If taxNameMap.ContainsKey(kvp.Key) Then
                    displayName = taxNameMap(kvp.Key)
                End If
                ' Example: 进口关税 totalling 25.00 is shown as "合计关税：25.00". Names not in the map
                ' appear unchanged.
                totalSummaryList.Add($"合计{displayName}：{kvp.Value}")
            Next

            ' Each result is stored under an English key and a Chinese key that refer to the same
            ' object.
            resultData.Add("itemDetails", groupedData, False)
            resultData.Add("明细", groupedData, False)
            Dim totalSummaryStr As String = String.Join("；", totalSummaryList)
            resultData.Add("totalSummary", totalSummaryStr, False)
            resultData.Add("合计", totalSummaryStr, False)
            resultData.Add("success", "True", False)

            ' 将totalSummary分解为taxGroups：Key为税种简称，value为合计金额
            Dim taxGroupsDict As New DictionaryCOM.DictionaryCOM()
            ' taxGroups repeats the totals as numeric values keyed by short name, so callers can
            ' read amounts without parsing totalSummary.
            For Each kvp In totalSummary
                Dim kName As String = kvp.Key
                If taxNameMap.ContainsKey(kvp.Key) Then
                    kName = taxNameMap(kvp.Key)
                End If
                taxGroupsDict.Add(kName, kvp.Value, False)
            Next
            resultData.Add("taxGroups", taxGroupsDict, False)
            resultData.Add("税种", taxGroupsDict, False)

        Catch ex As Exception
            ' The failure shape carries only the English keys plus "error"; callers should test
            ' "success" before reading the others.
            resultData.Add("itemDetails", New ListCOM.ListCOM(), False)
            resultData.Add("totalSummary", "", False)
            resultData.Add("success", "False", False)
            resultData.Add("error", ex.Message, False)
        End Try

        Return resultData
    End Function

    ''' <summary>
    ''' 获取商品申报信息（包含表头和表体）
    ''' </summary>
    ''' <param name="appName">申报系统代码</param>
    ''' <param name="ie">表头字段类型</param>
    ''' <returns>DictionaryCOM格式：{"Key": "表头", "value": "ListCOM(所有表头字段)"}, {"Key": "表体"， "value": "ListCOM(所有表体字段)"}</returns>
    Public Function swDeclarationData(appName As String, Optional ie As Integer = 1) As DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.swDeclarationData
        ' Header and body are built independently. When either has no field definitions or no
        ' data, that key holds an empty ListCOM.
        Dim result As New DictionaryCOM.DictionaryCOM()

        Try
            '获取表头字段值
            Dim headerList As New ListCOM.ListCOM()

            '第一步：获取申报表头存储过程的字段定义
            Dim headerFieldDefs As DictionaryCOM.DictionaryCOM = mApi.GetSwFields(10, ie, False, appName)

            ' The defined field names are joined with commas to tell swGetHeader which columns to
            ' return.
            If headerFieldDefs IsNot Nothing AndAlso headerFieldDefs.ContainsKey("fields") Then
                Dim fieldsStr As String = String.Join(",", ConvertToStringList(headerFieldDefs("fields")))

                '第二步：获取表头数据
                Dim swHeaderOnly As DictionaryCOM.DictionaryCOM = swGetHeader(appName, fieldsStr, False, False, "")

                If swHeaderOnly IsNot Nothing AndAlso swHeaderOnly.ContainsKey("表头") Then
                    Dim jsonString As String = CStr(swHeaderOnly("表头"))
                    ' The header JSON is read as a set of fields, while the body below is read as
                    ' table rows.
                    headerList = ExtractFieldsFromJson(jsonString, headerFieldDefs("fields"))
                End If
            End If

            result.Add("表头", headerList, False)

            '获取表体字段值
            Dim bodyList As New ListCOM.ListCOM()

            '第一步：获取申报表体存储过程的字段定义
            Dim bodyFieldDefs As DictionaryCOM.DictionaryCOM = mApi.GetSwFields(1, 1, False, appName)

            ' Body definitions use fixed arguments 1, 1, so the ie parameter affects only the
            ' header.
            If bodyFieldDefs IsNot Nothing AndAlso bodyFieldDefs.ContainsKey("fields") Then
                Dim fieldsStr As String = String.Join(",", ConvertToStringList(bodyFieldDefs("fields")))

                '第二步：获取表体数据
                Dim swBodyOnly As DictionaryCOM.DictionaryCOM = swGetBody(appName, fieldsStr, False, False, 1, "", "")

                If swBodyOnly IsNot Nothing AndAlso swBodyOnly.ContainsKey("表体") Then
                    Dim jsonString As String = CStr(swBodyOnly("表体"))
                    bodyList = ExtractTableFromJson(jsonString, bodyFieldDefs("fields"))
                End If
            End If

            result.Add("表体", bodyList, False)

        Catch ex As Exception
            ' Any exception leaves both parts as empty lists instead of propagating.
            result.Add("表头", New ListCOM.ListCOM(), False)
            result.Add("表体", New ListCOM.ListCOM(), False)
        End Try

        Return result
    End Function

    ' ============ 税费信息查询 ============

    '标签名到DOM tab ID的映射

    '标签名到中文TAB名称的映射

    '“NEXT”顺序映射

    Public Function swTaxPayTab(Optional action As String = "循环") As Object Implements ICDPWebSocket.swTaxPayTab
        Try
            ' A null action is treated as "", and lowercasing lets Latin-letter keys match
            ' regardless of case.
            action = If(action, "").Trim().ToLower()

            Dim currentId As String = GetActiveTaxPayTabId()

            ' Cycle mode moves to the tab that _taxPayNextTab lists after the active one. It
            ' returns that tab's name once the switch is confirmed, and "" otherwise.
            If action = "" OrElse action = "循环" Then
                If currentId = "" OrElse Not _taxPayNextTab.ContainsKey(currentId) Then
                    Return ""
                End If
                Dim targetId As String = _taxPayNextTab(currentId)
                Dim targetName As String = _taxPayTabNames(targetId)
                If Not ClickTaxPayTab(targetName) Then
                    Return ""
                End If
                ' The wait lets the page settle before the active tab is read again, so the check
                ' sees the result of the click.
                WaitForNetworkIdle(30.0F, 300, 100)
                Dim newId As String = GetActiveTaxPayTabId()
                Return If(newId = targetId, targetName, "")

            ElseIf action = "当前" Then
                ' "当前" only reports the active tab's display name and clicks nothing.
                If currentId <> "" AndAlso _taxPayTabNames.ContainsKey(currentId) Then
                    Return _taxPayTabNames(currentId)
                End If
                Return ""

            Else
                ' Any other action is resolved as a tab key. This branch returns a Boolean: True
                ' when already on the tab or when the switch is confirmed.
                Dim targetId As String = ResolveTaxPayTabId(action)
                If targetId = "" Then Return False
                If currentId = targetId Then Return True
                If Not ClickTaxPayTab(_taxPayTabNames(targetId)) Then Return False
                WaitForNetworkIdle(30.0F, 300, 100)
                Dim newId As String = GetActiveTaxPayTabId()
                Return newId = targetId
            End If

        Catch ex As Exception
            ' An exception returns False whatever the mode, including modes that otherwise return
            ' strings.
            Return False
        End Try
    End Function

    Public Function swTaxPayElement(Optional tabKey As String = "当前", Optional elementType As String = "table") As IWebElement Implements ICDPWebSocket.swTaxPayElement
        Try
            ' The key defaults to "当前" and must resolve to an id that _taxPayTabMap contains. If
            ' it does not, Nothing is returned.
            Dim tabId As String = ResolveTaxPayTabId(If(tabKey, "").Trim().ToLower())
            If tabId = "" OrElse Not _taxPayTabMap.ContainsKey(tabId) Then Return Nothing
            ' A null elementType throws here and ends in the catch, which returns Nothing.
            Dim selector As String = GetTaxPaySelector(tabId, elementType.Trim().ToLower())
            If selector = "" Then Return Nothing
            ' The selector found for the tab and element type is handed to FE to locate the
            ' element.
            Return FE(selector, "", 0, 1, 2, "", 0.0F, 0, "and或or", "", "")
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    '返回DOM选择器字符串
    Public Function swTaxPaySelector(Optional tabKey As String = "当前", Optional elementType As String = "table") As String Implements ICDPWebSocket.swTaxPaySelector
        Try
            ' Uses the same resolution as swTaxPayElement but returns the selector text, with ""
            ' for any failure.
            Dim tabId As String = ResolveTaxPayTabId(If(tabKey, "").Trim().ToLower())
            If tabId = "" OrElse Not _taxPayTabMap.ContainsKey(tabId) Then Return ""
            Return GetTaxPaySelector(tabId, elementType.Trim().ToLower())
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Function swTaxPayTable(Optional tabKey As String = "当前") As ITableQuery Implements ICDPWebSocket.swTaxPayTable
        Try
            ' Builds on swTaxPaySelector, so an unknown tab or failed lookup returns Nothing
            ' rather than a query on an empty selector.
            Dim selector As String = swTaxPaySelector(tabKey, "table")
            If String.IsNullOrEmpty(selector) Then Return Nothing
            Return QueryTable(selector, "")
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function swTaxPayForm(Optional tabKey As String = "当前") As IFormQuery Implements ICDPWebSocket.swTaxPayForm
        Try
            Dim selector As String = swTaxPaySelector(tabKey, "form")
            If String.IsNullOrEmpty(selector) Then Return Nothing
            Return QueryForm(selector)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function swGetTaxGoodsInfo(entryIds As Object, Optional tabKey As String = "完成", Optional startSeq As Integer = 1) As Object(,) Implements ICDPWebSocket.swGetTaxGoodsInfo
        ' Rows gather across every entry. Because the conversion follows the Try, rows gathered
        ' before an exception are still returned.
        Dim resultRows As New List(Of Object())

        Try
            '1. 收集entryId列表
            Dim entryIdList As New List(Of String)
            ' Accepts a single string, a ListCOM or any Array. Other types leave the list empty
            ' and hit the guard below.
            If TypeOf entryIds Is String Then
                entryIdList.Add(CStr(entryIds).Trim())
            ElseIf TypeOf entryIds Is ListCOM.ListCOM Then
                Dim entryList As ListCOM.ListCOM = CType(entryIds, ListCOM.ListCOM)
                For i As Integer = 0 To entryList.Count - 1
                    If entryList(i) IsNot Nothing Then entryIdList.Add(entryList(i).ToString().Trim())
                Next
            ElseIf TypeOf entryIds Is Array Then
                Dim arr As Array = CType(entryIds, Array)
                For i As Integer = 0 To arr.Length - 1
                    If arr.GetValue(i) IsNot Nothing Then entryIdList.Add(arr.GetValue(i).ToString().Trim())
                Next
            End If
            If entryIdList.Count = 0 Then
                DebugLog("[swGetTaxGoodsInfo] 未传入报关单号")
                ' An empty 0×21 array with lower bounds of 1 keeps the same shape as a normal
                ' result.
                Return CType(Array.CreateInstance(GetType(Object), New Integer() {0, 21}, New Integer() {1, 1}), Object(,))
            End If

            '2. 解析标签名，生成元素ID后缀
            Dim tabId As String = ResolveTaxPayTabId(If(tabKey, "").Trim().ToLower())
            If tabId = "" OrElse Not _taxPayTabMap.ContainsKey(tabId) Then
                DebugLog($"[swGetTaxGoodsInfo] 无法解析标签: {tabKey}")
                Return CType(Array.CreateInstance(GetType(Object), New Integer() {0, 21}, New Integer() {1, 1}), Object(,))
            End If

            Dim idSuffix As String = ""
            ' The suffix picks the page's element-id family. Any tab id other than these three
            ' gets no suffix.
            If tabId = "unPay" Then idSuffix = "N"
            If tabId = "payProcess" Then idSuffix = "P"
            If tabId = "payFinish" Then idSuffix = "S"

            ' Example: payFinish gives entryIdS, taxationQueryBtnS and taxationQuerySTable. Its
            ' popup button is taxationGoodsSButton, while unPay uses taxationGoodsButton.
            Dim entryInputId As String = $"entryId{idSuffix}"          '报关单号输入框id
            Dim queryBtnId As String = $"taxationQueryBtn{idSuffix}"    '查询按钮id
            Dim mainTableId As String = $"taxationQuery{idSuffix}Table" '主表表格id
            '弹窗1按钮：N状态用"taxationGoodsButton"，P/S状态用"taxationGoods{idSuffix}Button"
            Dim popup1BtnId As String = If(idSuffix = "N", "taxationGoodsButton", $"taxationGoods{idSuffix}Button")

            DebugLog($"[swGetTaxGoodsInfo] 开始处理 {entryIdList.Count} 票，tab={tabId}")

            '3. 逐票循环（一次只处理一个entryId）
            For Each entryId In entryIdList
                ' Blank ids, such as whitespace-only strings after trimming, are skipped without
                ' querying.
                If String.IsNullOrEmpty(entryId) Then Continue For
                DebugLog($"[swGetTaxGoodsInfo] 处理报关单号: {entryId}")

                '3a. 查询出当前报关单的所有税费表格数据
                If Not QueryTaxEntry(entryInputId, queryBtnId, mainTableId, entryId) Then
                    DebugLog($"[swGetTaxGoodsInfo] 查询失败或无数据: {entryId}")
                    Continue For
                End If

                '3b. 直接通过bootstrapTable获取原始数据（保持行顺序一致）
                Dim mainRows As List(Of Dictionary(Of String, String)) = CollectMainTaxRows(mainTableId)
                ' If the table shows rows but getData returns nothing, the entry is skipped.
                If mainRows.Count = 0 Then
                    DebugLog($"[swGetTaxGoodsInfo] 主列表无税种行: {entryId}")
                    Continue For
                End If
                DebugLog($"[swGetTaxGoodsInfo] {entryId} 共 {mainRows.Count} 个税种")

                '3c. 逐行循环处理主列表
                For taxIdx As Integer = 0 To mainRows.Count - 1
                    Dim mainRowData As Dictionary(Of String, String) = mainRows(taxIdx)

                    '勾选税种行
                    ExecuteScript($"$('#{mainTableId}').bootstrapTable('check', {taxIdx})", Nothing, 15000, False)
                    Threading.Thread.Sleep(300)

                    '弹窗1：点击商品明细按钮
                    ExecuteScript($"document.getElementById('{popup1BtnId}').click()", Nothing, 15000, False)
                    Threading.Thread.Sleep(500)
                    WaitForNetworkIdle(15.0F, 500, 500)

                    '等待弹窗1就绪
                    If Not WaitForLayerOpen("税单货物信息", 10) Then
                        DebugLog($"[swGetTaxGoodsInfo] 弹窗1未打开: {entryId} 税种{taxIdx}")
                        ExecuteScript($"$('#{mainTableId}').bootstrapTable('uncheck', {taxIdx})", Nothing, 15000, False)
                        Continue For
                    End If

                    '采集弹窗1的货物列表
                    Dim goodsRows As List(Of Dictionary(Of String, String)) = CollectGoodsRows("taxationGoodsTable")
                    DebugLog($"[swGetTaxGoodsInfo] 税种{taxIdx} 共 {goodsRows.Count} 项商品")

                    '弹窗1内逐行循环商品
                    For goodsIdx As Integer = 0 To goodsRows.Count - 1
                        Dim goodsRowData As Dictionary(Of String, String) = goodsRows(goodsIdx)

                        '勾选商品行
                        ExecuteScript($"$('#taxationGoodsTable').bootstrapTable('check', {goodsIdx})", Nothing, 15000, False)
                        Threading.Thread.Sleep(300)

                        '弹窗2：点击商品详细按钮
                        ExecuteScript("document.getElementById('taxationGoodsDetailButton').click()", Nothing, 15000, False)
                        Threading.Thread.Sleep(500)
                        WaitForNetworkIdle(15.0F, 500, 500)

                        '弹窗2 - 读取商品详细字段
                        If Not WaitForLayerOpen("货物详细信息", 10) Then
                            DebugLog($"[swGetTaxGoodsInfo] 弹窗2未打开: 商品{goodsIdx}")
                        Else
                            Dim detailFields As Dictionary(Of String, String) = ReadLayerFormFields("货物详细信息")

                            '合并字段到商品行数据（已有字段不覆盖）
                            For Each kvp As KeyValuePair(Of String, String) In detailFields
                                If Not goodsRowData.ContainsKey(kvp.Key) Then
                                    goodsRowData(kvp.Key) = kvp.Value
                                End If
                            Next
                            CloseLayerByTitle("货物详细信息")
                            Threading.Thread.Sleep(300)
                        End If

                        '第一行商品时，补充主列表字段
                        Dim isFirst As Boolean = (goodsIdx = 0)

                        '拼装一行
                        Dim rowData As Object() = New Object(20) {}
                        ' Sequence numbers run on across entries and tax types. Example: startSeq
                        ' 1 with 5 rows already collected gives 6.
                        rowData(0) = resultRows.Count + startSeq
                        rowData(1) = DictGet(mainRowData, "entryId")
                        rowData(2) = If(isFirst, DictGet(mainRowData, "billNo"), "")
                        rowData(3) = If(isFirst, DictGet(mainRowData, "contrNo"), "")
                        rowData(4) = If(isFirst, DictGet(mainRowData, "tradeName"), "")
                        rowData(5) = DictGet(mainRowData, "taxTypeName").Trim()
                        rowData(6) = If(isFirst, DictGet(mainRowData, "traAmt"), "")
                        rowData(7) = DictGet(goodsRowData, "goodsNo")
                        rowData(8) = DictGet(goodsRowData, "codeTS")
                        rowData(9) = DictGet(goodsRowData, "goodsName")
                        rowData(10) = DictGet(goodsRowData, "tax")
                        rowData(11) = DictGet(goodsRowData, "valoremRate")
                        rowData(12) = DictGet(goodsRowData, "qtyRate")
                        rowData(13) = DictGet(goodsRowData, "dutyValue")
                        rowData(14) = DictGet(goodsRowData, "tradeCurr")
                        rowData(15) = DictGet(goodsRowData, "exchangeRate")
                        rowData(16) = DictGet(goodsRowData, "goodsQty")
                        rowData(17) = DictGet(goodsRowData, "goodsUnit")
                        rowData(18) = DictGet(goodsRowData, "rateType")
                        rowData(19) = DictGet(goodsRowData, "dutyModeName")
                        rowData(20) = DictGet(mainRowData, "taxHeadSeqNo")
                        resultRows.Add(rowData)
                    Next

                    '关闭弹窗1
                    CloseLayerByTitle("税单货物信息")
                    Threading.Thread.Sleep(300)

                    '取消勾选税种行
                    ExecuteScript($"$('#{mainTableId}').bootstrapTable('uncheck', {taxIdx})", Nothing, 15000, False)
                    Threading.Thread.Sleep(200)
                Next

                DebugLog($"[swGetTaxGoodsInfo] {entryId} 完成，累计 {resultRows.Count} 行")
            Next

        Catch ex As Exception
            DebugLog($"[swGetTaxGoodsInfo] 异常: {ex.Message}")
        End Try

        '4. 转换为二维数组返回（下标从1开始）
        Dim resultArray As Array = Array.CreateInstance(GetType(Object), New Integer() {resultRows.Count, 21}, New Integer() {1, 1})
        For i As Integer = 0 To resultRows.Count - 1
            For j As Integer = 0 To 20
                resultArray.SetValue(resultRows(i)(j), i + 1, j + 1)
            Next
        Next
        Return CType(resultArray, Object(,))
    End Function

    ''' <summary>
    ''' Fills the entry number, runs the query and reports whether the main table then has real data
    ''' rows.
    ''' </summary>
    Private Function QueryTaxEntry(entryInputId As String, queryBtnId As String, tableId As String, entryId As String) As Boolean
        Try
            '填入报关单号
            ExecuteScript($"var el=document.getElementById('{entryInputId}');if(el){{el.value={JsonConvert.SerializeObject(entryId)};el.dispatchEvent(new Event('input'));el.dispatchEvent(new Event('change'));}}", Nothing, 15000, False)
            Threading.Thread.Sleep(200)
            '点击查询按钮
            ExecuteScript($"document.getElementById('{queryBtnId}').click()", Nothing, 15000, False)
            Threading.Thread.Sleep(500)
            WaitForNetworkIdle(15.0F, 500, 500)

            '查询表格有数据行（跳过no-records-found空行）返回True
            Dim jsCode As String = $"
                    (function() {{
                        var table = document.querySelector('#{tableId} tbody');
                        if (!table) return 0;
                        var rows = table.querySelectorAll('tr');
                        var count = 0;
                        for (var i = 0; i < rows.length; i++) {{
                            if (!rows[i].classList.contains('no-records-found')) count++;
                        }}
                        return count;
                    }})()
                "
            Dim countStr As String = ExecuteScript(jsCode, Nothing, 15000, False)
            Dim rowCount As Integer = 0
            ' A non-numeric script result leaves rowCount at 0, which reports no data.
            Integer.TryParse(countStr, rowCount)
            DebugLog($"[QueryTaxEntry] {entryId} 查询结果行数: {rowCount}")
            Return rowCount > 0
        Catch ex As Exception
            DebugLog($"[QueryTaxEntry] 异常: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 通过bootstrapTable API从表格采集所有行的原始数据（行顺序与DOM一致）
    ''' </summary>
    Private Function CollectMainTaxRows(tableId As String) As List(Of Dictionary(Of String, String))
        ' Each getData row is turned into JSON and joined with "|||". The text is then split and
        ' parsed into a name-to-string dictionary per row.
        Dim rows As New List(Of Dictionary(Of String, String))
        Try
            Dim jsCode As String = $"
                    (function() {{
                        var table = document.getElementById('{tableId}');
                        if (!table) return '';
                        var data = $(table).bootstrapTable('getData');
                        if (!data || data.length === 0) return '';
                        var result = [];
                        for (var i = 0; i < data.length; i++) {{
                            result.push(JSON.stringify(data[i]));
                        }}
                        return result.join('|||');
                    }})()
                "
            Dim result As String = ExecuteScript(jsCode, Nothing, 15000, False)
            ' A missing table or empty data yields "" and so an empty list.
            If String.IsNullOrEmpty(result) Then Return rows

            Dim parts() As String = result.Split(New String() {"|||"}, StringSplitOptions.None)
            For Each part In parts
                If String.IsNullOrEmpty(part) Then Continue For
                Dim dict As New Dictionary(Of String, String)
                Dim jo As JObject = JObject.Parse(part)
                For Each prop As JProperty In jo.Properties()
                    ' Each property value becomes its string form; nested objects or arrays become
                    ' JSON text.
                    dict(prop.Name) = prop.Value.ToString()
                Next
                rows.Add(dict)
            Next
            DebugLog($"[CollectMainTaxRows] 采集到 {rows.Count} 行税种数据")
        Catch ex As Exception
            ' A parse error stops collection, and the rows gathered so far are returned.
            DebugLog($"[CollectMainTaxRows] 异常: {ex.Message}")
        End Try
        Return rows
    End Function

    ''' <summary>
    ''' 通过bootstrapTable API从表格采集所有行的原始数据（行顺序与DOM一致）
    ''' </summary>
    Private Function CollectGoodsRows(tableId As String) As List(Of Dictionary(Of String, String))
        ' Works the same way as CollectMainTaxRows, applied to the goods popup table.
        Dim rows As New List(Of Dictionary(Of String, String))
        Try
            Dim jsCode As String = $"
                    (function() {{
                        var table = document.getElementById('{tableId}');
                        if (!table) return '';
                        var data = $(table).bootstrapTable('getData');
                        if (!data || data.length === 0) return '';
                        var result = [];
                        for (var i = 0; i < data.length; i++) {{
                            result.push(JSON.stringify(data[i]));
                        }}
                        return result.join('|||');
                    }})()
                "
            Dim result As String = ExecuteScript(jsCode, Nothing, 15000, False)
            If String.IsNullOrEmpty(result) Then Return rows

            Dim parts() As String = result.Split(New String() {"|||"}, StringSplitOptions.None)
            For Each part In parts
                If String.IsNullOrEmpty(part) Then Continue For
                Dim dict As New Dictionary(Of String, String)
                Dim jo As JObject = JObject.Parse(part)
                For Each prop As JProperty In jo.Properties()
                    dict(prop.Name) = prop.Value.ToString()
                Next
                rows.Add(dict)
            Next
            DebugLog($"[CollectGoodsRows] 采集到 {rows.Count} 行商品数据")
        Catch ex As Exception
            DebugLog($"[CollectGoodsRows] 异常: {ex.Message}")
        End Try
        Return rows
    End Function

    ''' <summary>
    ''' 等待指定标题的弹窗打开
    ''' </summary>
    Private Function WaitForLayerOpen(layerTitle As String, Optional timeoutSec As Integer = 10) As Boolean
        ' Polls every 300 ms until the deadline. The first layui layer whose title contains the
        ' text decides the result, by whether its display is not 'none'.
        Try
            Dim deadline As DateTime = DateTime.Now.AddSeconds(timeoutSec)
            While DateTime.Now < deadline
                Dim jsCode As String = $"
                        (function() {{
                            var layers = document.querySelectorAll('.layui-layer');
                            for (var i = 0; i < layers.length; i++) {{
                                var title = layers[i].querySelector('.layui-layer-title');
                                if (title && title.textContent.indexOf('{layerTitle}') >= 0) {{
                                    return layers[i].style.display !== 'none' ? '1' : '0';
                                }}
                            }}
                            return '0';
                        }})()
                    "
                Dim result As String = ExecuteScript(jsCode, Nothing, 15000, False)
                ' The script returns the text "1" only for a visible match; any other result is
                ' polled again.
                If result = "1" Then Return True
                Thread.Sleep(300)
            End While
            Return False
        Catch ex As Exception
            DebugLog($"[WaitForLayerOpen] 异常: {ex.Message}")
            Return False
        End Try
    End Function

End Class
End Namespace
