''' <summary>
''' The library's tax payment and export logistics members on their pages of the customs site stand-in (in the class of
''' <see cref="CustomsSiteTests"/>, so on its logged-in fixture), each page reached from the desk's menu.
''' </summary>
Partial Public Class CustomsSiteTests

    <Fact>
    Public Sub TaxPay_ListsTheGoodsOfTwoTicketsWithTheirDetailFields()
        Assert.True(C.swSidebarTabClick("税费支付", 1, True, 15, ""), C.PubInfo())
        F.WaitValue("typeof $ === 'function' && $('#taxationQuerySTable').data('bootstrap.table') ? 'ok' : ''")
        Assert.True(CBool(C.swTaxPayTab("支付完成")))
        Assert.Equal("#taxationQuerySTable", C.swTaxPaySelector("当前", "table"))
        Assert.Equal(F.Store()("taxBills").Children().Count(Function(b) CStr(b("payStatus")) = "S"), C.swTaxPayTable("当前").RowCount)
        Dim entries = {"500020261000000001", "500020261000000002"}
        Dim got = C.swGetTaxGoodsInfo(entries)
        ' the paid bills of each ticket and each bill's goods; rate type and duty mode come from the goods detail only
        Dim want = F.Store()("taxBills").Children().Where(Function(b) CStr(b("payStatus")) = "S" AndAlso entries.Contains(CStr(b("entryId")))).
            OrderBy(Function(b) Array.IndexOf(entries, CStr(b("entryId")))).
            SelectMany(Function(b) b("goods").Children().Select(Function(g) String.Join("|", CStr(b("entryId")), CStr(b("taxTypeName")), CStr(g("goodsNo")), CStr(g("codeTS")), CStr(g("tax")), CStr(g("rateType")), CStr(g("dutyModeName")), CStr(b("taxHeadSeqNo"))))).ToList()
        Dim rows = Enumerable.Range(1, got.GetLength(0)).Select(Function(i) String.Join("|", {2, 6, 8, 9, 11, 19, 20, 21}.Select(Function(j) CStr(got(i, j))))).ToList()
        Assert.Equal(4, want.Count)
        Assert.Equal(want, rows)
    End Sub

    <Fact>
    Public Sub Logistics_AmendsOneTicketThenTwoFromAWorkbookAndTheStoreKeepsTheValues()
        Assert.True(C.swSidebarTabClick("出口物流信息修改", 1, True, 15, ""), C.PubInfo())
        F.WaitValue("typeof $ === 'function' && $('#listTable').data('bootstrap.table') ? 'ok' : ''")
        Assert.True(C.swLogisticsSingle("E20260000000000003", "SF1000000003", "示例轮3", "003E"), C.LogisticsLogText)
        ' the user's workbook, open in Excel: 序号, 统一编号, 收件单号, 船名, 航次, 备注, 状态
        Dim app As Object = New HostStubs.Excel.Application()
        Dim wb = app.Workbooks.Add()
        wb.Worksheets(1).Name = "出口物流信息修改"
        wb.Worksheets(1).Range("A1").Resize(3, 7).Value2 = New Object(,) {{"序号", "统一编号", "收件单号", "船名", "航次", "备注", "状态"},
            {1, "E20260000000000004", "YT1000000004", "示例轮4", "004W", "", ""}, {2, "E20260000000000007", "YT1000000007", "示例轮7", "007E", "", ""}}
        Dim file = IO.Path.Combine(F.Dir, "物流补录.xlsx")
        wb.SaveAs(file)
        wb.Close(False)
        wb = app.Workbooks.Open(file)
        Try
            C.swLogisticsBatch("出口物流信息修改", "物流补录.xlsx")
            Assert.Equal("补录完成|补录完成", CStr(wb.Worksheets(1).Range("G2").Value) & "|" & CStr(wb.Worksheets(1).Range("G3").Value))
        Finally
            wb.Close(False)
        End Try
        ' ticket 7 has two rows: the batch amends one per round
        Assert.Equal({"E20260000000000003|SF1000000003|示例轮3|003E", "E20260000000000004|YT1000000004|示例轮4|004W", "E20260000000000007|YT1000000007|示例轮7|007E", "E20260000000000007|YT1000000007|示例轮7|007E"},
                     F.Store()("logistics").Children().Select(Function(r) String.Join("|", {"preNo", "billNo2", "shipId", "voyageNo"}.Select(Function(k) CStr(r(k))))).ToArray())
    End Sub
End Class
