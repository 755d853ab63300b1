' Stand-in for the single-window 税费支付 (tax payment) and 出口物流信息修改 (export logistics amendment) pages and their XHR
' endpoints, backed by the data store's taxBills and logistics records.

Namespace CustomsSite

    Partial Public Class Site

        ' The goods list of a tax bill shows these fields; the goods detail shows all of them (rate type, duty mode too).
        Private Shared ReadOnly TaxGoodsListFields As String() = {"goodsNo", "codeTS", "goodsName", "tax", "valoremRate", "qtyRate", "dutyValue", "tradeCurr", "exchangeRate", "goodsQty", "goodsUnit"}

        Private Function TaxLogistics(req As Request) As Response
            Select Case req.Path
                Case "/taxserver/sw/tax/pay" : Return Page("taxpay.html")
                Case "/taxserver/sw/tax/list" : Return Response.Json(TaxList(req))
                Case "/taxserver/sw/tax/goods" : Return Response.Json(TaxGoods(req.Arg("taxHeadSeqNo")))
                Case "/taxserver/sw/tax/goodsDetail" : Return Response.Json(TaxGoodsDetail(req.Arg("taxHeadSeqNo"), req.Arg("goodsNo")))
                Case "/swlogistics/sw/exp/modify" : Return Page("logistics.html")
                Case "/swlogistics/sw/exp/list" : Return Response.Json(LogisticsList(req.Arg("preNo").Trim()))
                Case "/swlogistics/sw/exp/submit" : Return Response.Json(LogisticsSubmit(req.Body))
            End Select
            Return Response.Text("not found: " & req.Path, "text/plain; charset=utf-8", 404)
        End Function

        ' ---------- 税费支付 ----------

        ' The tax bills of one tab (payStatus N 未支付, P 支付处理中, S 支付完成), filtered by the form's declaration number.
        Private Function TaxList(req As Request) As JObject
            Dim rows As New List(Of JObject)
            SyncLock _lock
                For Each b As JObject In CType(_store("taxBills"), JArray)
                    If Str(b("payStatus")) <> req.Arg("payStatus") OrElse Not Matches(Str(b("entryId")), req.Arg("entryId")) Then Continue For
                    Dim row = CType(b.DeepClone(), JObject)
                    row.Remove("goods")
                    rows.Add(row)
                Next
            End SyncLock
            Return PageOf(rows, req)
        End Function

        Private Function TaxBill(seq As String) As JObject
            Return CType(_store("taxBills"), JArray).Children(Of JObject)().FirstOrDefault(Function(b) Str(b("taxHeadSeqNo")) = seq)
        End Function

        Private Function TaxGoods(seq As String) As JObject
            Dim rows As New JArray()
            SyncLock _lock
                Dim b = TaxBill(seq)
                If b IsNot Nothing Then
                    For Each g As JObject In CType(b("goods"), JArray)
                        rows.Add(New JObject(TaxGoodsListFields.Select(Function(f) New JProperty(f, g(f)))))
                    Next
                End If
            End SyncLock
            Return New JObject From {{"total", rows.Count}, {"rows", rows}}
        End Function

        Private Function TaxGoodsDetail(seq As String, goodsNo As String) As JObject
            SyncLock _lock
                Dim b = TaxBill(seq)
                Dim g = If(b Is Nothing, Nothing, CType(b("goods"), JArray).Children(Of JObject)().FirstOrDefault(Function(x) Str(x("goodsNo")) = goodsNo))
                If g Is Nothing Then Return New JObject From {{"ok", False}, {"msg", "未找到货物：" & seq & " 项号 " & goodsNo}}
                Return New JObject From {{"ok", True}, {"data", g.DeepClone()}}
            End SyncLock
        End Function

        ' ---------- 出口物流信息修改 ----------

        ' The logistics rows (waybill number, vessel, voyage) of one unified number.
        Private Function LogisticsList(preNo As String) As JObject
            Dim rows As New JArray()
            SyncLock _lock
                For Each r As JObject In CType(_store("logistics"), JArray)
                    If Str(r("preNo")).Equals(preNo, StringComparison.OrdinalIgnoreCase) Then rows.Add(r.DeepClone())
                Next
            End SyncLock
            Return New JObject From {{"total", rows.Count}, {"rows", rows}}
        End Function

        ' The page's submit {preNo, password, rows:[{recordNumber, billNo2, shipId, voyageNo}]}: the card password is checked,
        ' then each posted row's values are kept on the record of that unified number and record number.
        Private Function LogisticsSubmit(body As String) As JObject
            Dim posted = JObject.Parse(body)
            SyncLock _lock
                If Str(posted("password")) <> Str(_store("account")("cardPassword")) Then Return New JObject From {{"ok", False}, {"msg", "卡口令错误，请重新输入"}}
                Dim n = 0
                For Each pr As JObject In CType(posted("rows"), JArray)
                    Dim rec = CType(_store("logistics"), JArray).Children(Of JObject)().FirstOrDefault(Function(r) Str(r("preNo")) = Str(posted("preNo")) AndAlso Str(r("recordNumber")) = Str(pr("recordNumber")))
                    If rec Is Nothing Then Continue For
                    For Each f In {"billNo2", "shipId", "voyageNo"}
                        rec(f) = Str(pr(f))
                    Next
                    n += 1
                Next
                SaveStore()
                Return New JObject From {{"ok", True}, {"msg", "提交成功，已更新 " & n & " 条物流信息"}}
            End SyncLock
        End Function
    End Class
End Namespace
