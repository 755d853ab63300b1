' Stand-in for the customs single-window site's desk banner and its XHR lookups (agency agreement of a declaration;
' inspection names, tariff and declaration elements of a commodity code), backed by the data store (data.json).

Namespace CustomsSite

    Partial Public Class Site

        ' The desk with its banner: company and operator, card type, account type, card validity (yyyy年m月d日), the name
        ' of the desk's menu and the training-environment mark, from the store's account.
        Private Function Desk(req As Request) As Response
            Dim acc = _store("account")
            Dim validTo As Date, applyDate = ""
            If ParseDay(Str(acc("cardValidTo")), validTo) Then applyDate = validTo.Year & "年" & validTo.Month & "月" & validTo.Day & "日"
            Return Page("desk.html", New Dictionary(Of String, String) From {{"USER", Str(acc("user"))}, {"COMPANY", Str(acc("company"))},
                {"CARDTYPE", Str(acc("cardType"))}, {"ACCOUNTTYPE", Str(acc("accountType"))}, {"APPLYDATE", applyDate},
                {"MENUNAME", Str(acc("menus")?(req.Arg("menu_id")))}, {"TRAIN", If(Str(acc("trainEnvironment")) = "True", "", "hidden")}})
        End Function

        ' The agency agreements of the declarations in paraList (unified or entry numbers): {"list":[agreement number, …]}.
        Private Function Agreements(body As String) As JObject
            Dim list As New JArray()
            SyncLock _lock
                For Each no In JObject.Parse(body)("paraList").Values(Of String)()
                    Dim d = FindDec(no)
                    Dim agr = If(d Is Nothing, Nothing, _store("agreements")?(Str(d("cusCiqNo"))))
                    If agr IsNot Nothing Then list.Add(agr)
                Next
            End SyncLock
            Return New JObject From {{"ok", True}, {"list", list}}
        End Function

        Private Function Commodities() As IEnumerable(Of JObject)
            Return If(_store("commodities"), New JArray()).Children(Of JObject)()
        End Function

        ' One part of a commodity code's record (its inspection names "ciq" or declaration elements "elements") for the
        ' posted codeTs.
        Private Function CommodityPart(body As String, part As String) As JObject
            Dim code = Str(JObject.Parse(body)("codeTs")).Trim()
            SyncLock _lock
                Dim g = Commodities().FirstOrDefault(Function(x) Str(x("codeTs")) = code)
                If g Is Nothing Then Return New JObject From {{"ok", False}, {"msg", "未找到商品编号：" & code}}
                Return New JObject From {{"ok", True}, {"data", g(part).DeepClone()}}
            End SyncLock
        End Function

        ' The tariff rows of the commodity codes that begin with keyValue (a whole code or its heading).
        Private Function Tariffs(keyValue As String) As JObject
            Dim rows As New JArray()
            SyncLock _lock
                For Each g In Commodities().Where(Function(x) keyValue.Trim() <> "" AndAlso Str(x("codeTs")).StartsWith(keyValue.Trim()))
                    Dim row = CType(g.DeepClone(), JObject)
                    row.Remove("ciq") : row.Remove("elements")
                    rows.Add(row)
                Next
            End SyncLock
            Return New JObject From {{"ok", True}, {"data", rows}}
        End Function
    End Class
End Namespace
