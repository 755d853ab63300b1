' Stand-in for the customs single-window site's pages and XHR endpoints, backed by the data store file (data.json).
Imports Newtonsoft.Json

Namespace CustomsSite

    Partial Public Class Site
        Private ReadOnly _dataPath, _www, _jquery As String
        Private ReadOnly _lock As New Object()
        Private _store As JObject
        Private ReadOnly _sessions As New HashSet(Of String)

        Public Sub New(dataPath As String, www As String, jquery As String)
            _dataPath = dataPath : _www = www : _jquery = jquery
            _store = JObject.Parse(File.ReadAllText(dataPath, Encoding.UTF8))
        End Sub

        Private Sub SaveStore()
            File.WriteAllText(_dataPath, _store.ToString(Formatting.Indented), New UTF8Encoding(False))
        End Sub

        Public Function Handle(req As Request) As Response
            Dim p = req.Path
            Dim host = req.Host.Split(":"c)(0).ToLowerInvariant()
            Console.WriteLine(req.Method & " " & host & req.RawUrl)
            If host = "table-sync.example" Then Return TableSync.Handle(req, Path.GetDirectoryName(_dataPath))
            ' jQuery, as the CDN and the pages serve it
            If p.EndsWith("/jquery.min.js", StringComparison.OrdinalIgnoreCase) OrElse p.EndsWith("/jquery.js", StringComparison.OrdinalIgnoreCase) Then
                If _jquery = "" OrElse Not File.Exists(_jquery) Then Return Response.Text("jquery not installed", "text/plain", 404)
                Return New Response With {.Body = File.ReadAllBytes(_jquery), .ContentType = "application/javascript; charset=utf-8"}
            End If
            If p.StartsWith("/static/") Then Return StaticFile(p.Substring(8))
            If p = "/favicon.ico" Then Return Response.Text("", "image/x-icon", 404)
            If host = "query.customs.gov.cn" Then Return ManifestQuery(req)
            If host = "www.singlewindow.cn" AndAlso (p = "/" OrElse p = "") Then Return Page("portal.html")
            If p.StartsWith("/cas/login") Then Return Login(req)
            If p.StartsWith("/cas/logout") Then
                Dim r = Response.Redirect("https://app.singlewindow.cn/cas/login")
                r.Headers.Add("Set-Cookie: SWSESSION=; Domain=.singlewindow.cn; Path=/; Max-Age=0")
                Return r
            End If
            ' everything below needs a session
            If Not LoggedIn(req) Then
                If p.EndsWith(".pdf") OrElse req.Headers.ContainsKey("X-Requested-With") Then Return Response.Text("{""ok"":false,""msg"":""未登录""}", "application/json; charset=utf-8", 401)
                Return Response.Redirect("https://app.singlewindow.cn/cas/login?service=" & Uri.EscapeDataString(req.FullUrl))
            End If
            If p.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then Return PrintPdf(p)
            If p.StartsWith("/taxserver/") OrElse p.StartsWith("/swlogistics/") Then Return TaxLogistics(req)
            Select Case p
                Case "/deskserver/sw/deskIndex" : Return Desk(req)
                Case "/decserver/sw/dec/merge/queryDec" : Return Page("decquery.html")
                Case "/decserver/sw/dec/merge/cusQueryNew" : Return Response.Json(DecList(req))
                Case "/decserver/sw/dec/merge/decDetail", "/decserver/sw/dec/merge/decEdit" : Return Page("decdetail.html")
                Case "/decserver/sw/dec/merge/queryDecData" : Return Response.Json(DecData(req.Arg("cusCiqNo")))
                Case "/decserver/sw/dec/merge/saveDec" : Return Response.Json(SaveDec(req.Body))
                Case "/decserver/sw/dec/common/queryCusDecRet" : Return Response.Json(DecReturns(req.Arg("cusCiqNo")))
                Case "/decserver/sw/dec/merge/queryDecAcdAgr" : Return Response.Json(Agreements(req.Body))
                Case "/decserver/sw/dec/ciq/FLSrImw9C" : Return Response.Json(CommodityPart(req.Body, "ciq"))
                Case "/decserver/sw/dec/common/FLSrImw9D" : Return Response.Json(Tariffs(req.Arg("keyValue")))
                Case "/decserver/sw/dec/common/FLSrImw9E" : Return Response.Json(CommodityPart(req.Body, "elements"))
                Case "/invtwebserver/sw/ems/invt/query" : Return Page("invtquery.html", New Dictionary(Of String, String) From {{"TRADECODE", Str(_store("account")("tradeCode"))}})
                Case "/invtwebserver/sw/ems/invt/list" : Return Response.Json(InvtList(req))
                Case "/invtwebserver/sw/ems/invt/detail" : Return Page("invtdetail.html")
                Case "/invtwebserver/sw/ems/invt/detailData" : Return Response.Json(InvtData(req.Arg("seqNo")))
                Case "/invtwebserver/sw/ems/invt/save" : Return Response.Json(SaveInvt(req.Body))
                Case "/swob/SwImportDeclareAppOb/list" : Return Page("transit.html")
                Case "/swob/SwImportDeclareAppOb/upload" : Return Response.Json(TransitUpload(req.Body))
                Case "/swob/SwImportDeclareAppOb/records" : Return Response.Json(New JObject From {{"rows", _store("transits")}})
            End Select
            Return Response.Text("not found: " & p, "text/plain; charset=utf-8", 404)
        End Function

        Private Shared Function Str(t As JToken) As String
            Return If(t Is Nothing OrElse t.Type = JTokenType.Null, "", t.ToString())
        End Function

        Private Function StaticFile(rel As String) As Response
            Dim f = Path.Combine(_www, "static", rel.Replace("..", ""))
            If Not File.Exists(f) Then Return Response.Text("not found", "text/plain", 404)
            Dim type = If(f.EndsWith(".js"), "application/javascript; charset=utf-8", If(f.EndsWith(".css"), "text/css; charset=utf-8", "application/octet-stream"))
            Return New Response With {.Body = File.ReadAllBytes(f), .ContentType = type}
        End Function

        Private Function Page(name As String, Optional vars As Dictionary(Of String, String) = Nothing) As Response
            Dim html = File.ReadAllText(Path.Combine(_www, name), Encoding.UTF8)
            If vars IsNot Nothing Then
                For Each kv In vars
                    html = html.Replace("{{" & kv.Key & "}}", Net.WebUtility.HtmlEncode(kv.Value))
                Next
            End If
            Return Response.Text(html)
        End Function

        Private Function LoggedIn(req As Request) As Boolean
            Dim c = req.Cookie("SWSESSION")
            SyncLock _lock
                Return c <> "" AndAlso _sessions.Contains(c)
            End SyncLock
        End Function

        ' CAS login: GET shows the card/account login page; POST checks the card password (or account) against the store.
        Private Function Login(req As Request) As Response
            If req.Method <> "POST" Then Return Page("login.html")
            Dim acc = _store("account")
            Dim ok As Boolean
            If req.Arg("loginType") = "account" Then
                ok = req.Arg("username") = Str(acc("username")) AndAlso req.Arg("password") = Str(acc("accountPassword"))
            Else
                ok = req.Arg("password") = Str(acc("cardPassword"))
            End If
            If Not ok Then Return Response.Json(New JObject From {{"ok", False}, {"msg", If(req.Arg("password") = "", "请输入卡口令", "口令错误，请重新输入")}})
            Dim token = Guid.NewGuid().ToString("N")
            SyncLock _lock
                _sessions.Add(token)
            End SyncLock
            Dim service = req.Arg("service")
            If service = "" Then service = "https://swapp.singlewindow.cn/deskserver/sw/deskIndex?menu_id=dec001"
            Dim r = Response.Json(New JObject From {{"ok", True}, {"url", service}})
            r.Headers.Add("Set-Cookie: SWSESSION=" & token & "; Domain=.singlewindow.cn; Path=/")
            Return r
        End Function

        ' ---------- declarations ----------

        Private Function Decls() As JArray
            Return CType(_store("declarations"), JArray)
        End Function

        Private Shared Function ParseDay(s As String, ByRef d As Date) As Boolean
            s = If(s, "").Trim()
            If s = "" Then Return False
            If s.Length >= 10 AndAlso Date.TryParseExact(s.Substring(0, 10), "yyyy-MM-dd", Nothing, Globalization.DateTimeStyles.None, d) Then Return True
            Return Date.TryParseExact(s, "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, d)
        End Function

        ' The query list: filters by the query form's inputs, sorts by updateTime (newest first), pages by limit/offset.
        ' The code's own list calls (QueryDecNoByXHR, QueryDecListByXHR) send the conditions as JSON in decStatusInfo,
        ' URL-encoded three times. A number (entryId or cusCiqNo) alone picks the declaration: those calls send it with fixed
        ' defaults (today, 一般报关单, A, 未结关), and the export by number (SwTraverseFillForm) fills only the number into the
        ' form and leaves the other conditions as the last query left them.
        Private Function DecList(req As Request) As JObject
            Dim info As JObject = Nothing
            Dim raw = req.Arg("decStatusInfo")
            For i = 1 To 3
                If raw = "" OrElse raw.StartsWith("{") Then Exit For
                raw = Uri.UnescapeDataString(raw)
            Next
            If raw.StartsWith("{") Then info = JObject.Parse(raw)
            Dim arg = Function(k As String) If(info Is Nothing, req.Arg(k), Str(info(k)).Trim())
            Dim byNo = arg("entryId") <> "" OrElse arg("cusCiqNo") <> ""
            Dim rows As New List(Of JObject)
            Dim dFrom, dTo As Date
            Dim hasFrom = Not byNo AndAlso ParseDay(arg("updateTime"), dFrom), hasTo = Not byNo AndAlso ParseDay(arg("updateTimeEnd"), dTo)
            SyncLock _lock
                For Each d As JObject In Decls()
                    If byNo Then
                        If arg("entryId") <> "" AndAlso Str(d("entryId")) <> arg("entryId") Then Continue For
                        If arg("cusCiqNo") <> "" AndAlso Str(d("cusCiqNo")) <> arg("cusCiqNo") Then Continue For
                    Else
                        ' the query form sends the codes of its autocompleter fields
                        If arg("dclTrnRelFlag") <> "" AndAlso Str(d("billType")) <> Code(BillTypes, arg("dclTrnRelFlag")) Then Continue For
                        If arg("cusIEFlag") <> "" AndAlso Str(d("cusIEFlag")) <> arg("cusIEFlag") Then Continue For
                        If arg("tableFlag") <> "" AndAlso Str(d("closed")) <> If(arg("tableFlag") = "1", "是", "否") Then Continue For
                        If arg("cusDecStatus") <> "" AndAlso Str(d("cusDecStatusName")) <> Code(DecStatuses, arg("cusDecStatus")) Then Continue For
                        If arg("etpsCategory") <> "" AndAlso Not d("etpsRoles").Values(Of String)().Contains(Code(EtpsCategories, arg("etpsCategory"))) Then Continue For
                    End If
                    Dim ud As Date
                    If (hasFrom OrElse hasTo) AndAlso Not ParseDay(Str(d("updateTime")), ud) Then Continue For
                    If hasFrom AndAlso ud < dFrom Then Continue For
                    If hasTo AndAlso ud > dTo Then Continue For
                    Dim row = CType(d.DeepClone(), JObject)
                    row.Remove("goods")
                    rows.Add(row)
                Next
            End SyncLock
            rows = rows.OrderByDescending(Function(r) Str(r("updateTime"))).ToList()
            Return PageOf(rows, req)
        End Function

        Private Shared ReadOnly BillTypes As String() = {"0一般报关单", "1转关提前报关单", "2备案清单", "3转关提前备案清单", "4出口二次转关", "5内贸货物备案清单"}
        Private Shared ReadOnly DecStatuses As String() = {"0暂存", "1已申报", "P放行", "J结关"}
        Private Shared ReadOnly EtpsCategories As String() = {"A报关申报单位", "C消费使用/生产销售单位", "D报关收发货人", "B报关录入单位"}

        ' The name a one-character code stands for in a code list ("" for an unknown code).
        Private Shared Function Code(list As String(), c As String) As String
            Dim hit = list.FirstOrDefault(Function(x) x.Substring(0, 1) = c)
            Return If(hit Is Nothing, "", hit.Substring(1))
        End Function

        Private Shared Function Matches(value As String, want As String) As Boolean
            Return want.Trim() = "" OrElse value.IndexOf(want.Trim(), StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        Private Shared Function PageOf(rows As List(Of JObject), req As Request) As JObject
            Dim limit = 10, offset = 0
            Integer.TryParse(req.Arg("limit"), limit)
            Integer.TryParse(req.Arg("offset"), offset)
            If limit <= 0 Then limit = 10
            Dim pageRows As New JArray(rows.Skip(offset).Take(limit))
            Return New JObject From {{"total", rows.Count}, {"rows", pageRows}}
        End Function

        Private Function FindDec(no As String) As JObject
            For Each d As JObject In Decls()
                If Str(d("cusCiqNo")) = no OrElse (no <> "" AndAlso Str(d("entryId")) = no) Then Return d
            Next
            Return Nothing
        End Function

        Private Function DecData(no As String) As JObject
            SyncLock _lock
                If no = "" Then Return New JObject From {{"ok", True}, {"data", New JObject From {{"cusCiqNo", ""}, {"goods", New JArray()}}}}
                Dim d = FindDec(no)
                If d Is Nothing Then Return New JObject From {{"ok", False}, {"msg", "未找到报关单：" & no}}
                Return New JObject From {{"ok", True}, {"data", d.DeepClone()}}
            End SyncLock
        End Function

        ' The edit page's save: merges the posted head fields and replaces the goods of the declaration (a new one gets a unified number).
        Private Function SaveDec(body As String) As JObject
            Dim posted = JObject.Parse(body)
            SyncLock _lock
                Dim no = Str(posted("cusCiqNo"))
                Dim d = If(no = "", Nothing, FindDec(no))
                If d Is Nothing Then
                    Dim ie = If(Str(posted("cusIEFlag")) = "E", "E", "I")
                    no = ie & Date.Now.ToString("yyyy") & (Decls().Count + 1).ToString("D13")
                    d = New JObject From {{"cusCiqNo", no}, {"entryId", ""}, {"billType", "一般报关单"}, {"closed", "否"},
                        {"cusDecStatusName", "暂存"}, {"etpsRoles", New JArray("报关申报单位")}, {"cusIEFlagName", If(ie = "E", "出口", "进口")}}
                    Decls().Add(d)
                End If
                For Each kv In posted
                    If kv.Key = "cusCiqNo" Then Continue For
                    d(kv.Key) = kv.Value
                Next
                d("updateTime") = Date.Now.ToString("yyyy-MM-dd HH:mm:ss")
                d("goodsNum") = If(d("goods") Is Nothing, 0, CType(d("goods"), JArray).Count)
                SaveStore()
                Return New JObject From {{"ok", True}, {"cusCiqNo", no}}
            End SyncLock
        End Function

        Private Function DecReturns(no As String) As JObject
            SyncLock _lock
                Dim d = FindDec(no)
                Dim rows As New JArray()
                If d IsNot Nothing AndAlso d("returns") IsNot Nothing Then rows = CType(d("returns"), JArray)
                Return New JObject From {{"total", rows.Count}, {"rows", rows}}
            End SyncLock
        End Function

        ' ---------- bonded inventory lists ----------

        Private Function Invts() As JArray
            Return CType(_store("inventories"), JArray)
        End Function

        ' The list: a number (统一编号 or 清单编号) alone picks its lists, as the export by number expects (SwTraverseFillForm fills
        ' only the number and leaves the other fields as the last query left them); otherwise the form's conditions filter.
        ' The code fills a 清单编号 into seqNo too (its alias 清单编号=seqNo), so seqNo matches either number.
        Private Function InvtList(req As Request) As JObject
            Dim rows As New List(Of JObject)
            Dim byNo = req.Arg("seqNo").Trim() <> "" OrElse req.Arg("bondInvtNo").Trim() <> ""
            Dim dFrom, dTo As Date
            Dim hasFrom = Not byNo AndAlso ParseDay(req.Arg("startDate"), dFrom), hasTo = Not byNo AndAlso ParseDay(req.Arg("endDate"), dTo)
            Dim dateField = If(req.Arg("dateType") = "inputDate", "inputDate", "invtDclTime")
            SyncLock _lock
                For Each d As JObject In Invts()
                    If Not byNo AndAlso req.Arg("listStat") <> "" AndAlso Str(d("listStat")) <> req.Arg("listStat") Then Continue For
                    If Not byNo AndAlso req.Arg("tradeCode") <> "" AndAlso Str(d("bizopEtpsno")) <> req.Arg("tradeCode") Then Continue For
                    If Not byNo AndAlso req.Arg("impExpMarkcd") <> "" AndAlso Str(d("impExpMarkCd")) <> req.Arg("impExpMarkcd") Then Continue For
                    If Not Matches(Str(d("bondInvtNo")), req.Arg("bondInvtNo")) Then Continue For
                    If Not Matches(Str(d("seqNo")), req.Arg("seqNo")) AndAlso Not Matches(Str(d("bondInvtNo")), req.Arg("seqNo")) Then Continue For
                    Dim ud As Date
                    If (hasFrom OrElse hasTo) AndAlso Not ParseDay(Str(d(dateField)), ud) Then Continue For
                    If hasFrom AndAlso ud < dFrom Then Continue For
                    If hasTo AndAlso ud > dTo Then Continue For
                    Dim row = CType(d.DeepClone(), JObject)
                    row.Remove("items")
                    rows.Add(row)
                Next
            End SyncLock
            rows = rows.OrderByDescending(Function(r) Str(r(dateField))).ToList()
            Return PageOf(rows, req)
        End Function

        Private Function FindInvt(no As String) As JObject
            For Each d As JObject In Invts()
                If Str(d("seqNo")) = no OrElse (no <> "" AndAlso Str(d("bondInvtNo")) = no) Then Return d
            Next
            Return Nothing
        End Function

        Private Function InvtData(no As String) As JObject
            SyncLock _lock
                Dim d = FindInvt(no)
                If d Is Nothing Then Return New JObject From {{"ok", False}, {"msg", "未找到核注清单：" & no}}
                Return New JObject From {{"ok", True}, {"data", d.DeepClone()}}
            End SyncLock
        End Function

        Private Function SaveInvt(body As String) As JObject
            Dim posted = JObject.Parse(body)
            SyncLock _lock
                Dim d = FindInvt(Str(posted("seqNo")))
                If d Is Nothing Then Return New JObject From {{"ok", False}, {"msg", "未找到核注清单：" & Str(posted("seqNo"))}}
                For Each kv In posted
                    If kv.Key = "seqNo" Then Continue For
                    d(kv.Key) = kv.Value
                Next
                SaveStore()
                Return New JObject From {{"ok", True}, {"seqNo", d("seqNo")}}
            End SyncLock
        End Function

        ' ---------- transit template upload ----------

        ' The upload page posts {fileName, base64}; the template's rows are read from the workbook's first sheet and recorded.
        Private Function TransitUpload(body As String) As JObject
            Dim posted = JObject.Parse(body)
            Dim bytes = Convert.FromBase64String(Str(posted("base64")))
            Dim rows = XlsxRows(bytes)
            If rows.Count = 0 Then Return New JObject From {{"ok", False}, {"msg", "模板文件无法读取或为空"}}
            SyncLock _lock
                Dim seq = "T" & Date.Now.ToString("yyyy") & (CType(_store("transits"), JArray).Count + 1).ToString("D12")
                Dim rec As New JObject From {{"seqNo", seq}, {"fileName", Str(posted("fileName"))}, {"size", bytes.Length}, {"rows", rows.Count},
                    {"firstRow", New JArray(rows(0))}, {"uploadTime", Date.Now.ToString("yyyy-MM-dd HH:mm:ss")}}
                CType(_store("transits"), JArray).Add(rec)
                SaveStore()
                Return New JObject From {{"ok", True}, {"msg", "导入成功，统一编号：" & seq & "，共 " & rows.Count & " 行"}, {"rows", rows.Count}}
            End SyncLock
        End Function

        ' Rows of the first worksheet of an xlsx (cell texts, shared strings resolved); an empty list when it is no xlsx.
        Private Shared Function XlsxRows(bytes As Byte()) As List(Of String())
            Dim result As New List(Of String())
            Try
                Using zip As New IO.Compression.ZipArchive(New MemoryStream(bytes))
                    Dim sharedStr As New List(Of String)
                    Dim sst = zip.GetEntry("xl/sharedStrings.xml")
                    If sst IsNot Nothing Then
                        Dim x = Xml.Linq.XDocument.Load(sst.Open())
                        For Each si In x.Descendants().Where(Function(e) e.Name.LocalName = "si")
                            sharedStr.Add(String.Concat(si.Descendants().Where(Function(e) e.Name.LocalName = "t").Select(Function(e) e.Value)))
                        Next
                    End If
                    Dim sheet = zip.Entries.Where(Function(e) e.FullName.StartsWith("xl/worksheets/sheet")).OrderBy(Function(e) e.FullName).FirstOrDefault()
                    If sheet Is Nothing Then Return result
                    Dim sx = Xml.Linq.XDocument.Load(sheet.Open())
                    For Each row In sx.Descendants().Where(Function(e) e.Name.LocalName = "row")
                        Dim cells As New List(Of String)
                        For Each c In row.Elements().Where(Function(e) e.Name.LocalName = "c")
                            Dim v = c.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "v")
                            Dim t = CStr(c.Attribute("t"))
                            Dim txt As String
                            If t = "s" AndAlso v IsNot Nothing Then
                                txt = sharedStr(CInt(v.Value))
                            ElseIf t = "inlineStr" Then
                                txt = String.Concat(c.Descendants().Where(Function(e) e.Name.LocalName = "t").Select(Function(e) e.Value))
                            Else
                                txt = If(v Is Nothing, "", v.Value)
                            End If
                            cells.Add(txt)
                        Next
                        If cells.Any(Function(s) s <> "") Then result.Add(cells.ToArray())
                    Next
                End Using
            Catch
            End Try
            Return result
        End Function

        ' ---------- print cluster (PDF) ----------

        ' Any print URL ending in {number}.pdf gives a print of that declaration or inventory list (its header fields and
        ' its goods table); unknown numbers give 404.
        Private Function PrintPdf(p As String) As Response
            Dim no = Path.GetFileNameWithoutExtension(p)
            Dim title As String, head As New List(Of String()), cols As String()(), goods As New List(Of String())
            SyncLock _lock
                Dim d = FindDec(no)
                If d IsNot Nothing Then
                    title = "中华人民共和国海关" & If(Str(d("cusIEFlag")) = "E", "出口", "进口") & "货物报关单"
                    For Each f In {"预录入编号=cusCiqNo", "海关编号=entryId", "境内收发货人=consigneeCname", "统一社会信用代码=rcvgdTradeScc",
                                   "申报地海关=customMasterName", "进出口日期=iEDate", "运输方式=cusTrafModeName", "运输工具名称=trafName",
                                   "提运单号=billNo", "监管方式=supvModeCddeName", "合同协议号=contrNo", "贸易国别=cusTradeNationCode",
                                   "入境口岸=ciqEntyPortCodeName", "成交方式=transModeName", "件数=packNo", "毛重(千克)=grossWt",
                                   "净重(千克)=netWt", "集装箱数=contaCount", "申报单位=agentName", "报关状态=cusDecStatusName",
                                   "报关单类型=billType", "标记唛码及备注=noteS"}
                        Dim kv = f.Split("="c)
                        head.Add({kv(0), Str(d(kv(1)))})
                    Next
                    cols = {New String() {"项号", "gNo", "28"}, New String() {"商品编号", "codeTs", "62"}, New String() {"商品名称及规格型号", "gName|gModel", "140"},
                            New String() {"数量及单位", "gQty|gUnitName", "62"}, New String() {"单价/总价/币制", "declPrice|declTotal|tradeCurr", "100"},
                            New String() {"原产国", "originCountryName", "45"}, New String() {"最终目的国", "destinationCountryName", "50"}, New String() {"征免", "dutyModeName", "48"}}
                    For Each g As JObject In If(CType(d("goods"), JArray), New JArray())
                        goods.Add(cols.Select(Function(c) String.Join(" ", c(1).Split("|"c).Select(Function(k) Str(g(k))).Where(Function(v) v <> ""))).ToArray())
                    Next
                Else
                    Dim v = FindInvt(no)
                    If v Is Nothing Then Return Response.Text("no such document: " & no, "text/plain; charset=utf-8", 404)
                    title = "保税核注清单"
                    For Each f In {"预录入统一编号=seqNo", "清单编号=bondInvtNo", "清单类型=bondInvtTypeName", "手(账)册编号=putrecNo",
                                   "经营单位=bizopEtpsNM", "加工单位=rcvgdEtpsNM", "进出境关别=impexpPortCDName", "监管方式=supvModeCDName",
                                   "报关标志=dclcusFlagName", "报关类型=dclcusTypeCDName", "申报类型=dclTypecdName", "核扣标志=vrfdedMarkcdName",
                                   "企业内部编号=etpsInnerInvtNo", "录入日期=inputDate", "清单申报时间=invtDclTime", "数据状态=listStatName"}
                        Dim kv = f.Split("="c)
                        head.Add({kv(0), Str(v(kv(1)))})
                    Next
                    cols = {New String() {"序号", "gdsSeqno", "28"}, New String() {"备案序号", "putrecSeqno", "40"}, New String() {"料号", "gdsMtno", "55"}, New String() {"商品编码", "gdecd", "60"},
                            New String() {"商品名称", "gdsNm", "90"}, New String() {"申报数量", "dclQty", "55"}, New String() {"单位", "dclUnitcd", "30"}, New String() {"单价", "dclUprcAmt", "45"},
                            New String() {"总价", "dclTotalAmt", "55"}, New String() {"币制", "dclCurrcd", "30"}, New String() {"原产国", "natcd", "47"}}
                    For Each g As JObject In If(CType(v("items"), JArray), New JArray())
                        goods.Add(cols.Select(Function(c) Str(g(c(1)))).ToArray())
                    Next
                End If
            End SyncLock
            Return New Response With {.Body = PrintDoc(title, head, cols, goods), .ContentType = "application/pdf"}
        End Function

        ' The print on A4 pages: title, header fields two to a row (label and value boxes), then the goods as a ruled table
        ' whose head is repeated on each further page. Text is set in the PDF's standard Chinese font STSong-Light.
        Public Shared Function PrintDoc(title As String, head As List(Of String()), cols As String()(), goods As List(Of String())) As Byte()
            Dim pages As New List(Of StringBuilder)
            Dim pg As StringBuilder = Nothing
            Dim width = Function(t As String, size As Double) t.Sum(Function(ch) If(AscW(ch) < 128, 0.5, 1.0)) * size
            Dim fit = Function(t As String, w As Double, size As Double) As String
                          While t <> "" AndAlso width(t, size) > w - 4
                              t = t.Substring(0, t.Length - 1)
                          End While
                          Return t
                      End Function
            Dim text = Sub(x As Double, ty As Double, size As Double, t As String)
                           pg.Append("BT /F1 " & size & " Tf " & x.ToString("0.##", Globalization.CultureInfo.InvariantCulture) & " " & ty.ToString("0.##", Globalization.CultureInfo.InvariantCulture) & " Td <" & String.Concat(t.Select(Function(ch) Convert.ToInt32(ch).ToString("X4"))) & "> Tj ET" & vbLf)
                       End Sub
            Dim box = Sub(x As Double, by As Double, w As Double, h As Double) pg.Append(String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.##} {1:0.##} {2:0.##} {3:0.##} re S" & vbLf, x, by, w, h))
            Dim newPage = Sub()
                              pg = New StringBuilder("0.5 w" & vbLf)
                              pages.Add(pg)
                          End Sub
            newPage()
            text((595 - width(title, 16)) / 2, 800, 16, title)
            Dim y As Double = 770
            For i = 0 To head.Count - 1
                Dim x = If(i Mod 2 = 0, 40.0, 307.5)
                box(x, y - 4, 80, 18) : box(x + 80, y - 4, 187.5, 18)
                text(x + 3, y + 1, 9, fit(head(i)(0), 80, 9))
                text(x + 83, y + 1, 9, fit(head(i)(1), 187.5, 9))
                If i Mod 2 = 1 OrElse i = head.Count - 1 Then y -= 18
            Next
            y -= 16
            Dim tableHead = Sub()
                                Dim cx As Double = 40
                                For Each c In cols
                                    box(cx, y - 4, CDbl(c(2)), 18) : text(cx + 2, y + 1, 8, fit(c(0), CDbl(c(2)), 8))
                                    cx += CDbl(c(2))
                                Next
                                y -= 18
                            End Sub
            tableHead()
            For Each row In goods
                If y < 50 Then
                    newPage()
                    y = 800
                    tableHead()
                End If
                Dim cx As Double = 40
                For k = 0 To cols.Length - 1
                    box(cx, y - 4, CDbl(cols(k)(2)), 18) : text(cx + 2, y + 1, 8, fit(row(k), CDbl(cols(k)(2)), 8))
                    cx += CDbl(cols(k)(2))
                Next
                y -= 18
            Next
            For i = 0 To pages.Count - 1
                pg = pages(i)
                text(500, 30, 8, "第 " & (i + 1) & " 页 / 共 " & pages.Count & " 页")
            Next
            ' objects: 1 catalog, 2 pages, 3 font, 4 CID font, 5 descriptor, 6 ToUnicode, then per page a page and its contents
            Dim toUni As New StringBuilder("/CIDInit /ProcSet findresource begin 12 dict begin begincmap /CMapName /UCS2-Identity def /CMapType 2 def" & vbLf &
                                           "1 begincodespacerange <0000> <FFFF> endcodespacerange" & vbLf)
            For blk = 0 To 255 Step 100
                Dim n = Math.Min(100, 256 - blk)
                toUni.Append(n & " beginbfrange" & vbLf)
                For hi = blk To blk + n - 1
                    toUni.Append("<" & hi.ToString("X2") & "00> <" & hi.ToString("X2") & "FF> <" & hi.ToString("X2") & "00>" & vbLf)
                Next
                toUni.Append("endbfrange" & vbLf)
            Next
            toUni.Append("endcmap CMapName currentdict /CMap defineresource pop end end")
            Dim objs As New List(Of String) From {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [" & String.Join(" ", Enumerable.Range(0, pages.Count).Select(Function(i) (7 + 2 * i) & " 0 R")) & "] /Count " & pages.Count & " >>",
                "<< /Type /Font /Subtype /Type0 /BaseFont /STSong-Light /Encoding /UniGB-UCS2-H /DescendantFonts [4 0 R] /ToUnicode 6 0 R >>",
                "<< /Type /Font /Subtype /CIDFontType0 /BaseFont /STSong-Light /CIDSystemInfo << /Registry (Adobe) /Ordering (GB1) /Supplement 2 >> /FontDescriptor 5 0 R /DW 1000 /W [1 95 500] >>",
                "<< /Type /FontDescriptor /FontName /STSong-Light /Flags 6 /FontBBox [-25 -254 1000 880] /ItalicAngle 0 /Ascent 880 /Descent -120 /CapHeight 880 /StemV 93 >>",
                "<< /Length " & toUni.Length & " >>" & vbLf & "stream" & vbLf & toUni.ToString() & vbLf & "endstream"}
            For i = 0 To pages.Count - 1
                objs.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & (8 + 2 * i) & " 0 R >>")
                Dim body = Encoding.ASCII.GetBytes(pages(i).ToString())
                objs.Add("<< /Length " & body.Length & " >>" & vbLf & "stream" & vbLf & pages(i).ToString() & "endstream")
            Next
            Dim sb As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i = 0 To objs.Count - 1
                offsets.Add(sb.Length)
                sb.Append((i + 1) & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref = sb.Length
            sb.Append("xref" & vbLf & "0 " & (objs.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each o In offsets
                sb.Append(o.ToString("D10") & " 00000 n " & vbLf)
            Next
            sb.Append("trailer" & vbLf & "<< /Size " & (objs.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            Return Encoding.ASCII.GetBytes(sb.ToString())
        End Function

        ' ---------- query.customs.gov.cn manifest query ----------

        Private Function ManifestQuery(req As Request) As Response
            Dim bill = req.Arg("billNo").Trim()
            Dim rows As New StringBuilder()
            If bill <> "" Then
                SyncLock _lock
                    For Each d As JObject In Decls()
                        If Str(d("billNo")).Equals(bill, StringComparison.OrdinalIgnoreCase) Then
                            rows.Append("<tr><td>" & Net.WebUtility.HtmlEncode(Str(d("billNo"))) & "</td><td>" & Net.WebUtility.HtmlEncode(Str(d("trafName"))) & "</td><td>" & Net.WebUtility.HtmlEncode(Str(d("iEDate"))) & "</td><td>" & Net.WebUtility.HtmlEncode(Str(d("cusDecStatusName"))) & "</td></tr>")
                        End If
                    Next
                End SyncLock
            End If
            Dim html = File.ReadAllText(Path.Combine(_www, "mquery.html"), Encoding.UTF8).Replace("{{BILL}}", Net.WebUtility.HtmlEncode(bill)).Replace("{{ROWS}}", rows.ToString())
            Return Response.Text(html)
        End Function
    End Class
End Namespace
