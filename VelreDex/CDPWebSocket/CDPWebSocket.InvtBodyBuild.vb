' Turns goods-line source data into the body rows of a bonded verification list (核注核放表体),
' accepting either a JSON array of row objects or a two-dimensional array. For arrays,
' InvtBodyBuildCore first looks for a header row by normalising titles with InvtTitleKey and
' matching them against InvtSrcAlias. If too few titles match, it uses fixed column positions that
' InvtPosMap picks from the column count. Cells are read through ArrStr, and currency, unit and
' country names are turned into codes by InvtCvtCode. Every row is normalised into a string
' dictionary first, then numbered and emitted both as compact JSON and as a 1-based 29-column
' string sheet.
Option Strict Off
Imports System
Imports System.Text
Imports System.Reflection
Imports System.Net.Http
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq


Namespace CDPWebSocket
Partial Public Class CDPWebSocket

    ''' <summary>核注核放表体格式化</summary>
    Friend Function InvtBodyBuildCore(data As Object, mtnoPrefix As String, mtnoStart As Object, _
            entryGdsSeqnoOn As Object, clyMark As String, ieFlag As String) As DictionaryCOM.DictionaryCOM
        ' o is the single result container: every exit path, including each error, returns it with
        ' a status entry that is either "ok" or begins with "error:".
        Dim o As New DictionaryCOM.DictionaryCOM()
        Try
            ' ---- 起始料号序号：默认 001起 ----
            Dim mtnoStartStr As String = "001"
            ' A Missing argument (an omitted optional value from a late-bound caller) is treated
            ' like Nothing, so the default start "001" is kept.
            If mtnoStart IsNot Nothing AndAlso Not TypeOf mtnoStart Is Missing Then
                mtnoStartStr = mtnoStart.ToString().Trim()
            End If

            ' ---- 生成备案序号开关 ----
            Dim doEntryGds As Boolean = False
            If entryGdsSeqnoOn IsNot Nothing AndAlso Not TypeOf entryGdsSeqnoOn Is Missing Then
                ' A real Boolean is used as is; any other value must equal one of the listed
                ' strings exactly after trimming, so "yes" or "TRUE" leave the switch off.
                If TypeOf entryGdsSeqnoOn Is Boolean Then
                    doEntryGds = CBool(entryGdsSeqnoOn)
                Else
                    Dim egVal As String = entryGdsSeqnoOn.ToString().Trim()
                    doEntryGds = (egVal = "是" OrElse egVal = "True" OrElse egVal = "true" OrElse egVal = "1" OrElse egVal = "开")
                End If
            End If

            ' ---- 进出口标识归一化 ----
            Dim ieCode As String = ""
            Dim ieRaw As String = If(ieFlag Is Nothing, "", ieFlag.Trim())
            If ieRaw <> "" Then
                ' Any non-empty flag containing "E" or "出" means export, and anything else
                ' non-empty means import: "出口" gives E, while "进口" or "X" give I. An empty flag
                ' leaves ieCode blank so the source rows can decide later.
                If ieRaw.Contains("E") OrElse ieRaw.Contains("出") Then ieCode = "E" Else ieCode = "I"
            End If

            ' ---- 解析源数据：JSON 行对象数组 ----
            Dim isJsonKey As Boolean = False
            Dim srcJArr As JArray = Nothing
            Dim srcArr As Array = Nothing
            ' Only a string whose trimmed text starts with "[" is parsed as JSON; malformed text
            ' makes JToken.Parse throw, which lands in the outer Catch. Any other string falls
            ' through to the array check and is rejected there.
            If TypeOf data Is String Then
                Dim s = CStr(data).Trim()
                If s.StartsWith("[") Then
                    srcJArr = TryCast(JToken.Parse(s), JArray)
                    If srcJArr Is Nothing Then
                        o.Item("status") = "error:JSON 解析失败（应为行对象数组，如 swGetInvtData(1) 输出）"
                        Return o
                    End If
                    isJsonKey = True
                End If
            End If
            If Not isJsonKey Then
                srcArr = TryCast(data, Array)
                ' Only rank-2 arrays are accepted; a one-dimensional array or any other object
                ' gets the format error.
                If srcArr Is Nothing OrElse srcArr.Rank <> 2 Then
                    o.Item("status") = "error:源数据格式不支持（需二维数组或 JSON 行数组）"
                    Return o
                End If
            End If

            ' ================= 统一归一化为源字典列表 =================
            Dim srcRowDicts As New List(Of Dictionary(Of String, String))()
            Dim rowsIe As String = ""
            ' Only the array path fills these; JSON rows keep whatever code fields they already
            ' contain, with no name-to-code conversion.
            Dim custCpc As CustomsParameterConverter = Nothing
            Dim custCpcData As Object = Nothing

            If isJsonKey Then
                ' JSON 行对象：每行已是键名对象，直接归一化（缺省键视为空）
                For Each jtk As JToken In srcJArr
                    Dim jo = TryCast(jtk, JObject)
                    If jo Is Nothing Then Continue For
                    Dim rd As New Dictionary(Of String, String)
                    ' Only these keys are copied and other properties are ignored; empty values
                    ' are not stored, so an absent key and an empty value look the same later.
                    For Each ck As String In {"gdecd", "gdsNm", "gdsSpcfModelDesc", "gdsMtno", _
                                    "putrecSeqno", "param3", "entryGdsSeqno", _
                                    "dclQty", "lawfQty", "secdLawfQty", _
                                    "dclUprcAmt", "dclTotalAmt", _
                                    "dclUnitcd", "dclUnitcdName", _
                                    "lawfUnitcd", "lawfUnitcdName", _
                                    "secdLawfUnitcd", "secdLawfUnitcdName", _
                                    "natcd", "natcdName", _
                                    "destinationNatcd", "destinationNatcdName", _
                                    "dclCurrcd", "dclCurrcdName", _
                                    "clyMarkcd", "clyMarkcdName"}
                        Dim val As String = JStr(jo, ck)
                        If val <> "" Then rd(ck) = val
                    Next
                    ' A row is dropped only when commodity code, name, specification and material
                    ' number are all empty, which skips blank lines without requiring any single
                    ' one of them.
                    If RdV(rd, "gdecd") = "" AndAlso RdV(rd, "gdsNm") = "" AndAlso RdV(rd, "gdsSpcfModelDesc") = "" AndAlso RdV(rd, "gdsMtno") = "" Then Continue For
                    srcRowDicts.Add(rd)
                Next
            Else
                ' ========== 二维数组：自动定位标题行 + 列布局匹配 ==========
                Dim rlB As Integer = srcArr.GetLowerBound(0)
                Dim ruB As Integer = srcArr.GetUpperBound(0)
                Dim slB As Integer = srcArr.GetLowerBound(1)
                Dim [suB] As Integer = srcArr.GetUpperBound(1)
                ' Computed from the bounds, so the count is the same whether the array is 0-based
                ' or 1-based.
                Dim dataColN As Integer = [suB] - slB + 1

                ' ---- 第一步：单元格内容法 —— 扫描首行单元格，识别列头名称
                Dim colMap As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
                Dim dataRowStart As Integer = rlB
                Dim scanAlias As Dictionary(Of String, String) = InvtSrcAlias()
                Dim hitCntM As Integer = 0
                ' Only the first row (the array's lower bound) is scanned for titles.
                For csM As Integer = slB To [suB]
                    Dim kM As String = InvtTitleKey(ArrStr(srcArr, rlB, csM))
                    If kM <> "" AndAlso scanAlias.ContainsKey(kM) Then
                        Dim canM As String = scanAlias(kM)
                        ' When two titles alias the same key, such as 商品编号 and 商品编码, the leftmost
                        ' column wins and the hit is counted once.
                        If Not colMap.ContainsKey(canM) Then colMap(canM) = csM : hitCntM += 1
                    End If
                Next
                ' At least five distinct recognised titles are needed to treat the first row as a
                ' header; with fewer, partial matches are discarded and that row is read as data.
                If hitCntM >= 5 Then
                    dataRowStart = rlB + 1
                Else
                    colMap.Clear()
                    ' ---- 第二步：单元格内容未命中标题 → 列布局匹配法(按形状兜底) ----
                    Dim pm As Dictionary(Of String, Integer) = InvtPosMap(dataColN)
                    If pm Is Nothing Then
                        o.Item("status") = "error:无法识别源数据列（列数 " & dataColN.ToString() & "：非合并导出147列/报关单表体51列/核注表体36列，且无标题行）"
                        Return o
                    End If
                    For Each kp In pm
                        ' InvtPosMap positions are 1-based, so they are shifted onto the array's
                        ' own lower bound: with slB = 0, position 101 becomes index 100, and with
                        ' slB = 1 it stays 101.
                        colMap(kp.Key) = slB + kp.Value - 1
                    Next
                    dataRowStart = rlB
                End If
                ' Every InvtPosMap layout includes GDECD, so in practice only a header row without
                ' a commodity-code title reaches this error.
                If Not colMap.ContainsKey("GDECD") Then
                    o.Item("status") = "error:源数据缺少商品编号/商品编码列（无法定位商品行）"
                    Return o
                End If

                ' 首个数据行的 IE 列（合并导出可能已带 I/E/出/进）
                If colMap.ContainsKey("IE") AndAlso dataRowStart <= ruB Then
                    Dim ieV As String = ArrStr(srcArr, dataRowStart, colMap("IE"))
                    If ieV.Contains("E") OrElse ieV.Contains("出") Then
                        rowsIe = "E"
                    ElseIf ieV <> "" Then
                        rowsIe = "I"
                    End If
                End If

                ' 编码转换上下文（币制/单位/国别 名称 -> 代码）
                custCpc = New CustomsParameterConverter()
                ' A failure to load the customs parameter table is swallowed; conversion then runs
                ' with custCpcData left as Nothing, and names that cannot be resolved give empty
                ' codes.
                Try
                    Dim cds As New CloudTableSync("customs_params")
                    Dim cdsD = cds.GetData(Nothing)
                    If cdsD IsNot Nothing AndAlso TypeOf cdsD Is Object(,) Then custCpcData = cdsD
                Catch
                End Try

                ' Starting at dataRowStart skips a detected header row, while positional layouts
                ' start at the very first row.
                For r As Integer = dataRowStart To ruB
                    Dim rd As New Dictionary(Of String, String)
                    If colMap.ContainsKey("GDECD") Then rd("gdecd") = ArrStr(srcArr, r, colMap("GDECD"))
                    If colMap.ContainsKey("GDSNM") Then rd("gdsNm") = ArrStr(srcArr, r, colMap("GDSNM"))
                    If colMap.ContainsKey("GMODEL") Then rd("gdsSpcfModelDesc") = ArrStr(srcArr, r, colMap("GMODEL"))
                    If colMap.ContainsKey("MTNO") Then rd("gdsMtno") = ArrStr(srcArr, r, colMap("MTNO"))
                    If colMap.ContainsKey("PUTREC") Then rd("putrecSeqno") = ArrStr(srcArr, r, colMap("PUTREC"))
                    If colMap.ContainsKey("AUTOPUTREC") Then rd("param3") = ArrStr(srcArr, r, colMap("AUTOPUTREC"))
                    If colMap.ContainsKey("DCLQTY") Then rd("dclQty") = ArrStr(srcArr, r, colMap("DCLQTY"))
                    If colMap.ContainsKey("LAWFQTY") Then rd("lawfQty") = ArrStr(srcArr, r, colMap("LAWFQTY"))
                    If colMap.ContainsKey("SECDLAWFQTY") Then rd("secdLawfQty") = ArrStr(srcArr, r, colMap("SECDLAWFQTY"))
                    If colMap.ContainsKey("PRICE") Then rd("dclUprcAmt") = ArrStr(srcArr, r, colMap("PRICE"))
                    If colMap.ContainsKey("TOTAL") Then rd("dclTotalAmt") = ArrStr(srcArr, r, colMap("TOTAL"))
                    ' Each name column also yields a code through InvtCvtCode; judging by the
                    ' columns passed, the last argument is 2 for currency, 1 for units and 3 for
                    ' countries.
                    If colMap.ContainsKey("CURRNM") Then
                        rd("dclCurrcdName") = ArrStr(srcArr, r, colMap("CURRNM"))
                        rd("dclCurrcd") = InvtCvtCode(custCpc, custCpcData, rd("dclCurrcdName"), 2)
                    End If
                    If colMap.ContainsKey("DCLUNITNM") Then
                        rd("dclUnitcdName") = ArrStr(srcArr, r, colMap("DCLUNITNM"))
                        rd("dclUnitcd") = InvtCvtCode(custCpc, custCpcData, rd("dclUnitcdName"), 1)
                    End If
                    If colMap.ContainsKey("LAWFUNITNM") Then
                        rd("lawfUnitcdName") = ArrStr(srcArr, r, colMap("LAWFUNITNM"))
                        rd("lawfUnitcd") = InvtCvtCode(custCpc, custCpcData, rd("lawfUnitcdName"), 1)
                    End If
                    If colMap.ContainsKey("SECDLAWFUNITNM") Then
                        rd("secdLawfUnitcdName") = ArrStr(srcArr, r, colMap("SECDLAWFUNITNM"))
                        rd("secdLawfUnitcd") = InvtCvtCode(custCpc, custCpcData, rd("secdLawfUnitcdName"), 1)
                    End If
                    If colMap.ContainsKey("NATNM") Then
                        rd("natcdName") = ArrStr(srcArr, r, colMap("NATNM"))
                        rd("natcd") = InvtCvtCode(custCpc, custCpcData, rd("natcdName"), 3)
                    End If
                    If colMap.ContainsKey("DESTNATNM") Then
                        rd("destinationNatcdName") = ArrStr(srcArr, r, colMap("DESTNATNM"))
                        rd("destinationNatcd") = InvtCvtCode(custCpc, custCpcData, rd("destinationNatcdName"), 3)
                    End If
                    If RdV(rd, "gdecd") = "" AndAlso RdV(rd, "gdsNm") = "" AndAlso RdV(rd, "gdsSpcfModelDesc") = "" AndAlso RdV(rd, "gdsMtno") = "" Then Continue For
                    srcRowDicts.Add(rd)
                Next
            End If

            ' ---- 进出口标识：显式传入优先，其次源数据行内容 ----
            If ieCode = "" Then ieCode = rowsIe
            If ieCode = "" Then ieCode = "I"   ' default import

            ' Import rows get mode 1 / 照章征税 and export rows mode 3 / 全免, in both the JSON and
            ' template column Y.
            Dim defTradeMode As String = If(ieCode = "I", "1", "3")    ' import=1, export=3
            Dim defTradeName As String = If(ieCode = "I", "照章征税", "全免")

            ' ---- MTNO sequencing ----
            Dim prs As Integer = 1
            Dim p As Integer = 0
            ' A non-numeric, zero or negative start leaves numbering at 1; "005" parses to 5.
            If Integer.TryParse(mtnoStartStr, p) AndAlso p > 0 Then prs = p
            Dim clyMarkStr As String = If(clyMark, "").Trim()

            ' ---- build JObject rows + 29-col template sheet ----
            Dim rowCnt As Integer = srcRowDicts.Count
            Dim invtJa As New JArray()
            Dim tplArr As Array = Nothing
            If rowCnt > 0 Then
                ' The sheet gets lower bounds 1,1 so row and column indexes match the loop below;
                ' with zero rows no sheet is built and the result has no template entry.
                tplArr = Array.CreateInstance(GetType(String), New Integer() {rowCnt, 29}, New Integer() {1, 1})
            End If

            For idx As Integer = 1 To rowCnt
                Dim src = srcRowDicts(idx - 1)
                ' The param3 value (自动备案序号) takes precedence over putrecSeqno as the filing
                ' number.
                Dim pn As String = RdV(src, "param3")
                If pn = "" Then pn = RdV(src, "putrecSeqno")
                Dim mt As String = RdV(src, "gdsMtno")
                ' Material numbers are generated only for array rows lacking one, as prefix plus a
                ' zero-padded counter continuing from the start; with prefix "MT", start "005" and
                ' the third row, 5+3-1 = 7 gives "MT007", and counters above 999 simply grow
                ' wider.
                If mt = "" AndAlso Not isJsonKey AndAlso (If(mtnoPrefix, "").Trim() <> "" OrElse mtnoStartStr.Trim() <> "") Then mt = If(mtnoPrefix, "").Trim() & (prs + idx - 1).ToString("000")
                Dim es As String = ""
                ' When the switch is on, the declaration item number is the row's position,
                ' overriding any source value.
                If doEntryGds Then
                    es = idx.ToString()
                Else
                    es = RdV(src, "entryGdsSeqno")
                End If
                ' A non-empty clyMark argument overrides each row's own code and is also used as
                ' the display name.
                Dim cm As String = clyMarkStr
                If cm = "" Then cm = RdV(src, "clyMarkcd")
                Dim cmName As String = clyMarkStr
                If cmName = "" Then cmName = RdV(src, "clyMarkcdName")

                ' Every value is written as a string, including quantities and amounts, exactly as
                ' read from the source.
                Dim rj As New JObject()
                rj.Item("gdsSeqno") = idx.ToString()
                rj.Item("putrecSeqno") = pn
                rj.Item("gdsMtno") = mt
                rj.Item("entryGdsSeqno") = es
                rj.Item("gdecd") = RdV(src, "gdecd")
                rj.Item("gdsNm") = RdV(src, "gdsNm")
                rj.Item("gdsSpcfModelDesc") = RdV(src, "gdsSpcfModelDesc")
                rj.Item("dclUnitcd") = RdV(src, "dclUnitcd")
                rj.Item("dclUnitcdName") = RdV(src, "dclUnitcdName")
                rj.Item("lawfUnitcd") = RdV(src, "lawfUnitcd")
                rj.Item("lawfUnitcdName") = RdV(src, "lawfUnitcdName")
                rj.Item("secdLawfUnitcd") = RdV(src, "secdLawfUnitcd")
                rj.Item("secdLawfUnitcdName") = RdV(src, "secdLawfUnitcdName")
                rj.Item("natcd") = RdV(src, "natcd")
                rj.Item("natcdName") = RdV(src, "natcdName")
                rj.Item("destinationNatcd") = RdV(src, "destinationNatcd")
                rj.Item("destinationNatcdName") = RdV(src, "destinationNatcdName")
                rj.Item("dclQty") = RdV(src, "dclQty")
                rj.Item("dclUprcAmt") = RdV(src, "dclUprcAmt")
                rj.Item("dclTotalAmt") = RdV(src, "dclTotalAmt")
                rj.Item("dclCurrcd") = RdV(src, "dclCurrcd")
                rj.Item("dclCurrcdName") = RdV(src, "dclCurrcdName")
                rj.Item("lawfQty") = RdV(src, "lawfQty")
                rj.Item("secdLawfQty") = RdV(src, "secdLawfQty")
                rj.Item("lvyrlfModecd") = defTradeMode
                rj.Item("lvyrlfModecdName") = defTradeName
                ' Every row is marked as an addition (3 / 增加) with a passport-used quantity of 0.
                rj.Item("modfMarkcd") = "3"
                rj.Item("modfMarkcdName") = "增加"
                rj.Item("clyMarkcd") = cm
                rj.Item("clyMarkcdName") = cmName
                rj.Item("passportUsedQty") = "0"
                invtJa.Add(rj)

                ' Columns A–AC follow the template layout; columns with no source stay empty
                ' strings, and currency, units and countries are written as codes, not names.
                If tplArr IsNot Nothing Then
                    tplArr.SetValue(idx.ToString(), idx, 1)          ' A 序号
                    tplArr.SetValue(pn, idx, 2)          ' B 备案序号
                    tplArr.SetValue(mt, idx, 3)          ' C 企业料号
                    tplArr.SetValue(es, idx, 4)          ' D 报关单商品序号
                    tplArr.SetValue("", idx, 5)          ' E 归并序号
                    tplArr.SetValue(RdV(src, "gdecd"), idx, 6)          ' F 商品编号
                    tplArr.SetValue(RdV(src, "gdsNm"), idx, 7)          ' G 商品名称
                    tplArr.SetValue(RdV(src, "gdsSpcfModelDesc"), idx, 8)          ' H 规格型号
                    tplArr.SetValue(RdV(src, "dclCurrcd"), idx, 9)          ' I 申报币制
                    tplArr.SetValue(RdV(src, "dclUnitcd"), idx, 10)         ' J 申报计量单位
                    tplArr.SetValue(RdV(src, "lawfUnitcd"), idx, 11)         ' K 法定第一计量单位
                    tplArr.SetValue(RdV(src, "secdLawfUnitcd"), idx, 12)         ' L 法定第二计量单位
                    tplArr.SetValue(RdV(src, "dclQty"), idx, 13)         ' M 成交数量
                    tplArr.SetValue(RdV(src, "lawfQty"), idx, 14)         ' N 法定第一数量
                    tplArr.SetValue(RdV(src, "secdLawfQty"), idx, 15)         ' O 法定第二数量
                    tplArr.SetValue(RdV(src, "dclUprcAmt"), idx, 16)         ' P 单价
                    tplArr.SetValue(RdV(src, "dclTotalAmt"), idx, 17)         ' Q 总价
                    tplArr.SetValue(RdV(src, "natcd"), idx, 18)         ' R 原产国(地区)
                    tplArr.SetValue(RdV(src, "destinationNatcd"), idx, 19)         ' S 最终目的国
                    tplArr.SetValue("", idx, 20)         ' T 毛重
                    tplArr.SetValue("", idx, 21)         ' U 工厂代码
                    tplArr.SetValue("", idx, 22)         ' V 价格影响因素
                    tplArr.SetValue("", idx, 23)         ' W 其他税费
                    tplArr.SetValue("", idx, 24)         ' X 是否超证件数量
                    tplArr.SetValue(defTradeMode, idx, 25)         ' Y 征免性质
                    tplArr.SetValue("", idx, 26)         ' Z 自定义字段1
                    tplArr.SetValue(cm, idx, 27)         ' AA 事项代码
                    tplArr.SetValue("", idx, 28)         ' AB 自定义字段2
                    tplArr.SetValue("", idx, 29)         ' AC 自定义字段3
                End If
            Next

            o.Item("status") = "ok"
            ' Counts the rows kept after blank filtering, not the source lines.
            o.Item("rows") = rowCnt
            o.Item("ie") = ieCode
            If tplArr IsNot Nothing Then o.Item("template") = tplArr
            o.Item("json") = invtJa.ToString(Formatting.None)
        Catch ex As Exception
            ' Any exception, including a JSON parse error, is reported as an error status instead
            ' of propagating.
            o.Item("status") = "error:组行异常（" & ex.Message & "）"
        End Try
        Return o
    End Function

    ''' <summary>把合并导出源数据列名映射到内部字段名(InvtBodyBuild的JSON key标准),数组源通过列名匹配(抗删减的列顺序)</summary>
    Private Shared Function InvtSrcAlias() As Dictionary(Of String, String)
        ' Keys must already be in InvtTitleKey form (half-width parentheses, no asterisks or
        ' spaces); several source titles map to the same internal key.
        Dim m As New Dictionary(Of String, String)
        ' 合并导出（分段丰富导出）列头名 ↔ 内部字段
        m("备案序号") = "PUTREC"
        m("自动备案序号") = "AUTOPUTREC"
        m("商品编号") = "GDECD"
        m("商品编码") = "GDECD"
        m("商品名称") = "GDSNM"
        m("规格型号") = "GMODEL"
        m("成交数量") = "DCLQTY"
        m("申报数量") = "DCLQTY"
        m("成交计量单位") = "DCLUNITNM"
        m("申报计量单位") = "DCLUNITNM"
        m("单价") = "PRICE"
        m("企业申报单价") = "PRICE"
        m("总价") = "TOTAL"
        m("企业申报总价") = "TOTAL"
        m("币制") = "CURRNM"
        m("法定第一数量") = "LAWFQTY"
        m("法定数量") = "LAWFQTY"
        m("法定第一计量单位") = "LAWFUNITNM"
        m("法定计量单位") = "LAWFUNITNM"
        m("最终目的国(地区)") = "DESTNATNM"
        m("法定第二数量") = "SECDLAWFQTY"
        m("第二法定数量") = "SECDLAWFQTY"
        m("法定第二计量单位") = "SECDLAWFUNITNM"
        m("第二法定计量单位") = "SECDLAWFUNITNM"
        m("原产国(地区)") = "NATNM"
        m("商品料号") = "MTNO"
        m("进出口标识") = "IE"
        Return m
    End Function

    ''' <summary>标题归一化:全角转半角括号,去掉*报关星号、空格,供"列头名=内部键"匹配</summary>
    Private Shared Function InvtTitleKey(s As String) As String
        Dim t As String = If(s, "").Trim()
        ' For example "*原产国（地区）" becomes "原产国(地区)", which matches the alias table.
        t = t.Replace("（", "(").Replace("）", ")")
        t = t.Replace("＊", "").Replace("*", "")
        ' Only half-width and full-width spaces are removed; other whitespace inside a title is
        ' kept.
        t = t.Replace(" ", "").Replace("　", "")
        Return t
    End Function

    ''' <summary>按数据列数定位各内部字段的列号(1基),用于无标题行的列布局匹配法。
    ''' 兼容：合并导出147列；纯报关单(备案序号8、商品编号9 共51列)；纯核注(共36列)。
    ''' 返回 内部键->列号(1基); 不识别的列数返回 Nothing</summary>
    Private Shared Function InvtPosMap(colCount As Integer) As Dictionary(Of String, Integer)
        Dim m As New Dictionary(Of String, Integer)
        ' The layout is chosen only by column-count bands: above 100, 40–100 and 28–39, with
        ' anything narrower returning Nothing; a sheet in a band is read at that band's positions
        ' whatever its real column order.
        If colCount > 100 Then
            ' 合并导出（分段丰富导出）147列布局
            m("IE") = 6 : m("PUTREC") = 100 : m("GDECD") = 101 : m("GDSNM") = 103 : m("GMODEL") = 104
            m("DCLQTY") = 105 : m("DCLUNITNM") = 106 : m("PRICE") = 107 : m("TOTAL") = 108 : m("CURRNM") = 109
            m("LAWFQTY") = 110 : m("LAWFUNITNM") = 111 : m("DESTNATNM") = 114
            m("SECDLAWFQTY") = 115 : m("SECDLAWFUNITNM") = 116 : m("NATNM") = 117
        ElseIf colCount >= 40 Then
            ' 纯报关单导出（列8=备案序号，商品编号列9，共51列）
            m("PUTREC") = 8 : m("GDECD") = 9 : m("GDSNM") = 11 : m("GMODEL") = 12
            m("DCLQTY") = 13 : m("DCLUNITNM") = 14 : m("PRICE") = 15 : m("TOTAL") = 16 : m("CURRNM") = 17
            m("LAWFQTY") = 18 : m("LAWFUNITNM") = 19 : m("DESTNATNM") = 22
            m("SECDLAWFQTY") = 23 : m("SECDLAWFUNITNM") = 24 : m("NATNM") = 25
        ElseIf colCount >= 28 Then
            ' 纯核注表体导出（商品料号列10，共36列）
            m("MTNO") = 10 : m("GDECD") = 13 : m("GDSNM") = 14 : m("GMODEL") = 15
            m("DCLUNITNM") = 16 : m("LAWFUNITNM") = 17 : m("SECDLAWFUNITNM") = 18 : m("NATNM") = 19
            m("DESTNATNM") = 20 : m("PRICE") = 21 : m("TOTAL") = 22 : m("CURRNM") = 23
            m("LAWFQTY") = 25 : m("SECDLAWFQTY") = 26
            ' 核注扩展列
            m("DCLQTY") = 30 : m("AUTOPUTREC") = 36
        Else
            Return Nothing
        End If
        Return m
    End Function

    ''' <summary>字段转换器把名称转代码,如空或没命中则返回空</summary>
    Private Shared Function InvtCvtCode(cpc As CustomsParameterConverter, cpcData As Object, val As String, paramType As Integer) As String
        Try
            ' An empty name or a missing converter returns an empty string without calling
            ' Convert.
            If cpc Is Nothing OrElse val = "" Then Return ""
            ' Asks for the 代码 form of the name; an exception or a Nothing result yields an empty
            ' string, so a conversion failure never stops the row.
            Dim r As Object = cpc.Convert(val, paramType, "代码", "自动", False, True, False, 0, cpcData, True)
            If r IsNot Nothing Then Return r.ToString().Trim()
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>安全取二维数组某单元格为字符串(失败/null返回"")</summary>
    Private Shared Function ArrStr(arr As Array, r As Integer, c As Integer) As String
        Try
            ' An out-of-range index throws inside GetValue and becomes an empty string, so layout
            ' positions beyond the array's width read as empty cells.
            Dim v = arr.GetValue(r, c)
            If v Is Nothing Then Return ""
            Return v.ToString().Trim()
        Catch
            Return ""
        End Try
    End Function

End Class
End Namespace
