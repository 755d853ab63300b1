Imports VelreDex.CDPWebSocket
Imports Newtonsoft.Json.Linq

''' <summary>
''' The desk banner and the XHR lookups of the library on the customs site stand-in (in the class of
''' <see cref="CustomsSiteTests"/>, so on its logged-in fixture), against the data store's own records.
''' </summary>
Partial Public Class CustomsSiteTests

    <Fact>
    Public Sub Banner_GivesEveryFieldFromTheStoresAccount()
        Assert.True(F.LoggedIn, C.LastDebugTail)
        Dim acc = F.Store()("account")
        Dim b = CType(C.swBannerInfo(0, ""), VelreDex.DictionaryCOM.DictionaryCOM)
        Dim want = {CStr(acc("company")), CStr(acc("user")), CStr(acc("cardType")), CStr(acc("accountType")), CStr(acc("cardValidTo")),
                    CStr(acc("menus")?("dec001")), "dec001", CStr(acc("trainEnvironment"))}
        Assert.DoesNotContain(want, Function(w) String.IsNullOrEmpty(w))
        Assert.Equal(want, {"company", "operator", "cardType", "accountType", "applyDate", "menuName", "menuId", "isTestEnv"}.Select(Function(k) CStr(b(k))).ToArray())
    End Sub

    <Fact>
    Public Sub FetchByXhr_EachModeAnswersTheStoresRecordForTheNumberOrCodeAsked()
        Assert.True(F.LoggedIn, C.LastDebugTail)
        Dim st = F.Store()
        Dim agr = CType(st("agreements"), JObject).Properties().Last()
        Assert.Equal(CStr(agr.Value), C.swFetchByXHR(1, agr.Name, "list[0]"))
        Dim g = st("commodities").Last()
        Dim code = CStr(g("codeTs"))
        Assert.Equal(CStr(g("ciq")(0)("ciqName")), C.swFetchByXHR(3, code, "data[0].ciqName"))
        Assert.Equal(CStr(g("mfnRate")), C.swFetchByXHR(4, code, "data[0].mfnRate"))
        Assert.Equal(New JArray(g("elements").Select(Function(e) e("name"))).ToString(Newtonsoft.Json.Formatting.None), C.swFetchByXHR(5, code, "data[*].name"))
    End Sub
End Class
