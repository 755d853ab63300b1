' Turns a two-dimensional sheet of customs declaration rows, header row first, into the header
' slots and tables of a transit declaration template. The public method maps header texts to
' column indexes and reads shared header values from the first data row. It then walks the data
' rows once: a row whose item number is 1 opens a new ticket with its ticket and container rows,
' and rows may add goods and mapping rows for the current ticket. Code conversions go through a
' converter and a parameter table loaded from a cloud table, while the shared helpers below read
' cells, normalize dates and pack row lists into 1-based arrays.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports WebSocket4Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.Http
Imports System.Text
Imports VelreDex.ListCOM
Imports VelreDex.DictionaryCOM

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

    ''' <summary>
    ''' Returns a dictionary in every case, with a status of "ok" or one starting with "error:", so
    ''' callers should check status before reading the arrays. regionMode and specialModel pick the
    ''' Chongqing and Xi'an variants. allGoods and namePlus decide how many goods rows there are and
    ''' whether names get a suffix, withQty swaps the quantity source, and a boxMode other than 1
    ''' spreads one ticket over several containers in the mapping table.
    ''' </summary>
    Public Function SwTransitBuildTemplate(data As Object, Optional regionMode As String = "重庆关区", Optional transitMode As String = "", Optional arriveDate As String = "", Optional specialModel As String = "", Optional boxMode As Integer = 1, Optional allGoods As Boolean = False, Optional withQty As Boolean = False, Optional namePlus As Boolean = True, Optional viaTransName As String = "", Optional shipNo As String = "", Optional trainNo As String = "", Optional engName As String = "", Optional engVoy As String = "", Optional lockNo As String = "", Optional carrierName As String = "", Optional remark As String = "") As Object Implements ICDPWebSocket.SwTransitBuildTemplate
        Dim totalResult As New DictionaryCOM.DictionaryCOM()
        Dim warnings As New ListCOM.ListCOM()

        ' Each list collects fixed-width rows of 12, 8, 11 and 6 slots, which ListsTo2D copies
        ' into arrays of exactly those widths, so a row's declared size must match the width
        ' passed there.
        Dim ticketList As New List(Of Object())
        Dim containerList As New List(Of Object())
        Dim goodsList As New List(Of Object())
        Dim mapList As New List(Of Object())

        Try
            ' Only a 2D array is accepted; the code below indexes rows from 1 and treats row 1 as
            ' the header row.
            If data Is Nothing OrElse Not TypeOf data Is Object(,) Then
                totalResult("status") = "error:源数据为空或非二维数组"
                totalResult("校验提示") = warnings : Return totalResult
            End If
            Dim arr As Object(,) = DirectCast(data, Object(,))
            Dim maxR As Integer = arr.GetUpperBound(0)
            Dim maxC As Integer = arr.GetUpperBound(1)
            ' A header row plus at least one data row is required, so the upper row bound must be
            ' 2 or more.
            If maxR < 2 Then
                totalResult("status") = "error:源数据仅 " & maxR.ToString() & " 行（含表头行，应至少 2 行）"
                totalResult("校验提示") = warnings : Return totalResult
            End If

            '--- 列名 -> 列索引 ---
            Dim hdrCol As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
            ' When header texts repeat, the first occurrence wins; blank or unreadable header
            ' cells are skipped.
            For c As Integer = arr.GetLowerBound(1) To maxC
                Dim colNm As String = ""
                Try
                    colNm = CStr(arr(1, c)).Trim()
                Catch
                End Try
                If colNm <> "" AndAlso Not hdrCol.ContainsKey(colNm) Then hdrCol(colNm) = c
            Next
            ' Keys are short letter codes used throughout the method, and values are the exact
            ' header texts looked up, matched ordinally after trimming.
            Dim needMap As New Dictionary(Of String, String)
            needMap("D") = "海关编号" : needMap("E") = "申报日期" : needMap("F") = "进出口标识"
            needMap("G") = "申报地海关" : needMap("H") = "进_出境关别" : needMap("Y") = "申报单位代码"
            needMap("Z") = "申报单位海关代码" : needMap("AA") = "申报单位名称" : needMap("AC") = "运输方式"
            needMap("AD") = "运输工具名称" : needMap("AE") = "航次号" : needMap("AF") = "提运单号"
            needMap("AV") = "件数" : needMap("AW") = "包装种类" : needMap("AX") = "毛重（KG）"
            needMap("AY") = "净重（KG）" : needMap("BN") = "集装箱号" : needMap("CT") = "项号"
            needMap("CW") = "商品编号" : needMap("CY") = "商品名称" : needMap("DA") = "成交数量"
            needMap("DB") = "成交计量单位" : needMap("DD") = "总价" : needMap("DE") = "币制"
            Dim necCol As New Dictionary(Of String, Integer)
            Dim miss As New List(Of String)
            For Each kv As KeyValuePair(Of String, String) In needMap
                If hdrCol.ContainsKey(kv.Value) Then
                    necCol(kv.Key) = hdrCol(kv.Value)
                Else
                    ' Index 0 marks a missing column; CellS returns an empty string for any index
                    ' at or below 0, so reads of that column yield blanks instead of failing.
                    necCol(kv.Key) = 0 : miss.Add(kv.Value)
                End If
            Next
            If miss.Count > 0 Then warnings.Add("源数据缺少列：" & String.Join("、", miss.ToArray()) & "（对应值按空处理）")

            Dim cqMode As Boolean = regionMode.Contains("重庆")
            ' The Xi'an variant is only possible inside the Chongqing mode.
            Dim xianMode As Boolean = cqMode AndAlso specialModel.Contains("西安")

            Dim cpc As New CustomsParameterConverter
            Dim cpcData As Object = Nothing
            ' A failed or non-array load leaves cpcData as Nothing, and conversion continues with
            ' it.
            Try
                Dim cs As New CloudTableSync("customs_params")
                Dim csd As Object = cs.GetData(Nothing)
                If csd IsNot Nothing AndAlso TypeOf csd Is Object(,) Then cpcData = csd
            Catch
            End Try

            ' Header-level values come from the first data row only; later rows are not compared
            ' against them.
            Dim dataStartRow As Integer = 2
            Dim tF As String = CellS(arr, dataStartRow, necCol("F"))
            Dim tG As String = CellS(arr, dataStartRow, necCol("G"))
            Dim tH As String = CellS(arr, dataStartRow, necCol("H"))
            Dim tAC As String = CellS(arr, dataStartRow, necCol("AC"))
            Dim tE As String = CellS(arr, dataStartRow, necCol("E"))
            Dim dE As String = NormYmd(tE)
            Dim aDate As String = ""
            Dim aTrim As String = arriveDate.Trim()
            If aTrim = "" Then
                aDate = ""
            ElseIf aTrim.Length <= 2 AndAlso IsNumericAll(aTrim) Then
                Try
                    Dim sDt As New Date
                    If ParseYmd(dE, sDt) Then
                        aDate = sDt.AddDays(CDbl(aTrim)).ToString("yyyyMMdd")
                    Else
                        warnings.Add("申报日期无法解析（" & tE & "），按 N 天推算预计抵运日期失败")
                    End If
                Catch
                    aDate = ""
                End Try
            Else
                aDate = aTrim
            End If

            Dim hdr As New DictionaryCOM.DictionaryCOM()
            hdr("进出口标识") = tF
            hdr("申报地海关") = CvtCode(cpc, cpcData, tG, 5)
            hdr("进出口岸") = CvtCode(cpc, cpcData, tH, 5)
            hdr("是否启用关锁") = "0"
            hdr("申报单位编码") = CellS(arr, dataStartRow, necCol("Z"))
            hdr("申报单位信用代码") = CellS(arr, dataStartRow, necCol("Y"))
            hdr("申报单位名称") = CellS(arr, dataStartRow, necCol("AA"))
            hdr("转关方式") = transitMode.Trim()
            Dim tMode As String = ""
            ' Only the first character of the domestic transport name is kept as the mode.
            If viaTransName.Trim() <> "" Then tMode = Strings.Left(viaTransName.Trim(), 1)
            hdr("境内运输方式") = tMode
            Dim tToolName As String = CellS(arr, dataStartRow, necCol("AD"))
            Dim tVoy As String = CellS(arr, dataStartRow, necCol("AE"))
            If tAC.Contains("水路") Then hdr("境内运输工具编号") = shipNo.Trim() Else hdr("境内运输工具编号") = ""
            hdr("境内运输工具名称") = tToolName
            If tAC.Contains("水路") Then hdr("境内运输工具航次") = tVoy Else hdr("境内运输工具航次") = ""
            hdr("承运单位名称") = carrierName.Trim()
            hdr("预计抵运指运地日期") = aDate
            hdr("备注") = remark.Trim()

            ' curTicketNo counts the tickets opened so far and stays 0 for rows before the first
            ' item-1 row; chklist holds the current ticket's container list and is reused by that
            ' ticket's later item rows.
            Dim curTicketNo As Integer = 0
            Dim iduWarnedAlready As Boolean = False
            Dim chklist As Array = Nothing

            For rc As Integer = 2 To maxR
                Dim ct As String = CellS(arr, rc, necCol("CT"))
                Dim no As Integer = 0
                Try
                    ' The item number goes through Double then Integer, so "1.0" counts as 1,
                    ' "1.4" rounds to 1 and non-numeric text becomes 0, which never opens a
                    ' ticket.
                    no = CInt(CDbl(ct))
                Catch
                    no = 0
                End Try
                ' A ticket's row, container rows and chklist are built here before the goods logic
                ' below runs for the same row.
                If no = 1 Then
                    curTicketNo += 1
                    Dim pgid As String = CellS(arr, rc, necCol("D"))
                    Dim pjian As String = CellS(arr, rc, necCol("AV"))
                    Dim pgw As String = CellS(arr, rc, necCol("AX"))
                    Dim pcontainer As String = CellS(arr, rc, necCol("BN"))
                    Dim cRes As Object() = LogicParseContainers(pcontainer)
                    chklist = Nothing
                    If cRes(3) IsNot Nothing AndAlso TypeOf cRes(3) Is Array Then chklist = DirectCast(cRes(3), Array)
                    ' Slots 2 and 11 are never set and stay empty.
                    Dim tRow(11) As Object
                    tRow(0) = curTicketNo
                    tRow(1) = CvtCode(cpc, cpcData, tAC, 15)
                    If tAC.Contains("水路") AndAlso engName.Trim() <> "" Then tRow(3) = engName.Trim()
                    ' For rail outside the Xi'an variant, slots 4 and 6 both take the normalized
                    ' declared date. Otherwise slot 6 takes the train number, and slot 4 prefers
                    ' the English voyage for waterway when one is given.
                    If tAC.Contains("铁路") AndAlso Not xianMode Then
                        tRow(4) = dE
                    ElseIf tAC.Contains("水路") AndAlso engVoy.Trim() <> "" Then
                        tRow(4) = engVoy.Trim()
                    Else
                        tRow(4) = trainNo.Trim()
                    End If
                    If tAC.Contains("水路") Then tRow(5) = CellS(arr, rc, necCol("AF"))
                    If tAC.Contains("铁路") AndAlso Not xianMode Then tRow(6) = dE Else tRow(6) = trainNo.Trim()
                    tRow(7) = pjian : tRow(8) = pgw
                    tRow(9) = pgid
                    ' Chongqing mode blanks slot 10; otherwise the slot takes the third element of
                    ' the container parse when it is present.
                    If cqMode Then tRow(10) = "" Else If cRes(2) IsNot Nothing Then tRow(10) = cRes(2)
                    ticketList.Add(tRow)
                    Dim cCnt As Integer = 0
                    If chklist IsNot Nothing Then cCnt = chklist.Length
                    ' One container row is written per entry in the parsed list, numbered from 1;
                    ' an absent list produces none.
                    For ck As Integer = 0 To cCnt - 1
                        Dim clr(7) As Object
                        clr(0) = curTicketNo : clr(1) = ck + 1 : clr(2) = ""
                        If tAC.Contains("水路") Then
                            ' The lock number is applied only to a waterway ticket with exactly
                            ' one container. Multi-container waterway tickets get a blank lock
                            ' number, and the warning is issued once for the whole run because the
                            ' flag is never reset.
                            If cCnt = 1 Then
                                clr(3) = lockNo.Trim()
                            Else
                                clr(3) = ""
                                If Not iduWarnedAlready Then
                                    warnings.Add("水路多箱票的关锁号留空（VBA 主页字典未移植），如需关锁号请补参数后重跑")
                                    iduWarnedAlready = True
                                End If
                            End If
                        Else
                            clr(3) = ""
                        End If
                        If chklist.GetValue(ck) IsNot Nothing Then clr(4) = chklist.GetValue(ck)
                        If cRes(5) IsNot Nothing AndAlso TypeOf cRes(5) Is Array Then
                            Dim dA As Array = DirectCast(cRes(5), Array)
                            ' The sixth parse element is read as a parallel array, and indexes
                            ' past its end are left empty.
                            If ck < dA.Length AndAlso dA.GetValue(ck) IsNot Nothing Then clr(5) = dA.GetValue(ck)
                        End If
                        If tAC.Contains("水路") Then clr(6) = shipNo.Trim() Else clr(6) = ""
                        clr(7) = 1
                        containerList.Add(clr)
                    Next
                End If
                Dim pName As String = CellS(arr, rc, necCol("CY"))
                Dim cCode As String = CellS(arr, rc, necCol("CW"))
                Dim pJianV As String = CellS(arr, rc, necCol("AV"))
                Dim pGWV As String = CellS(arr, rc, necCol("AX"))
                Dim pUnit As String = CellS(arr, rc, necCol("AW"))
                ' In the Xi'an variant, only the first item of each ticket yields a goods row and
                ' a single mapping row to the first container, with fixed unit "035".
                If xianMode Then
                    If no = 1 Then
                        Dim gr(10) As Object
                        gr(0) = curTicketNo : gr(1) = ct : gr(2) = cCode
                        If namePlus Then
                            Dim hasN1 As Boolean = False
                            If rc + 1 <= maxR Then
                                Dim nxtCt As String = CellS(arr, rc + 1, necCol("CT"))
                                ' The suffix 等 is added when the next row's item number text is
                                ' exactly "2"; "2.0" would not match.
                                If nxtCt = "2" Then hasN1 = True
                            End If
                            If hasN1 Then gr(3) = pName & "等" Else gr(3) = pName
                        Else
                            gr(3) = pName
                        End If
                        gr(4) = SwTrPackOld(cpc, pUnit) : gr(5) = pJianV : gr(7) = "035" : gr(8) = pGWV
                        goodsList.Add(gr)
                        Dim ro(5) As Object
                        ro(0) = curTicketNo : ro(1) = 1 : ro(2) = ct
                        If chklist IsNot Nothing AndAlso chklist.Length > 0 Then ro(3) = chklist.GetValue(0)
                        ro(4) = pJianV : ro(5) = pGWV
                        mapList.Add(ro)
                    End If
                Else
                    ' allGoods emits a goods row for every data row, otherwise only for item 1;
                    ' the name suffix applies only in the latter case.
                    If allGoods OrElse no = 1 Then
                        Dim gNew(10) As Object
                        gNew(0) = curTicketNo : gNew(1) = ct : gNew(2) = cCode
                        If Not allGoods AndAlso namePlus Then
                            Dim hasN2 As Boolean = False
                            If rc + 1 <= maxR Then
                                Dim nxtCt As String = CellS(arr, rc + 1, necCol("CT"))
                                If nxtCt = "2" Then hasN2 = True
                            End If
                            If hasN2 Then gNew(3) = pName & "等" Else gNew(3) = pName
                        Else
                            gNew(3) = pName
                        End If
                        gNew(4) = SwTrPackOld(cpc, pUnit)
                        ' Pieces and gross weight are written on the first item only, so a
                        ' multi-row ticket carries them once.
                        If no = 1 Then gNew(5) = pJianV : gNew(8) = pGWV
                        ' With withQty the deal quantity is taken; otherwise net weight is taken,
                        ' but only on item 1.
                        If withQty Then gNew(6) = CellS(arr, rc, necCol("DA")) Else If no = 1 Then gNew(6) = CellS(arr, rc, necCol("AY"))
                        If withQty Then gNew(7) = CvtCode(cpc, cpcData, CellS(arr, rc, necCol("DB")), 1) Else gNew(7) = "035"
                        gNew(9) = CellS(arr, rc, necCol("DD")) : gNew(10) = CvtCode(cpc, cpcData, CellS(arr, rc, necCol("DE")), 2)
                        goodsList.Add(gNew)
                    End If
                    Dim totCk As Integer = 0 : If chklist IsNot Nothing Then totCk = chklist.Length
                    ' With more than one container, the first item row emits one mapping row per
                    ' container, with pieces and weight on the first only; later item rows add
                    ' nothing.
                    If boxMode <> 1 AndAlso totCk > 1 Then
                        If no = 1 Then
                            For cr As Integer = 0 To totCk - 1
                                Dim rr(5) As Object
                                rr(0) = curTicketNo : rr(1) = cr + 1 : rr(2) = 1
                                If chklist.GetValue(cr) IsNot Nothing Then rr(3) = chklist.GetValue(cr)
                                If cr = 0 Then rr(4) = pJianV : rr(5) = pGWV
                                mapList.Add(rr)
                            Next
                        End If
                    ElseIf allGoods Then
                        ' Each goods row gets its own mapping row, tied to container sequence 1.
                        Dim gR(5) As Object
                        gR(0) = curTicketNo : gR(1) = 1 : gR(2) = ct
                        If chklist IsNot Nothing AndAlso chklist.Length > 0 Then gR(3) = chklist.GetValue(0)
                        If no = 1 Then gR(4) = pJianV : gR(5) = pGWV
                        mapList.Add(gR)
                    Else
                        If no = 1 Then
                            Dim gR(5) As Object
                            gR(0) = curTicketNo : gR(1) = 1 : gR(2) = ct
                            If chklist IsNot Nothing AndAlso chklist.Length > 0 Then gR(3) = chklist.GetValue(0)
                            gR(4) = pJianV : gR(5) = pGWV
                            mapList.Add(gR)
                        End If
                    End If
                End If
            Next

            ' These checks only add warnings; the status still becomes "ok".
            If CellS(arr, dataStartRow, necCol("F")) = "" Then warnings.Add("表头【进出口标识】为空，请核实！")
            If hdr("申报地海关") = "" Then warnings.Add("表头【申报地海关】为空，请核实！")
            If hdr("进出口岸") = "" Then warnings.Add("表头【进出口岸】为空，请核实！")
            If transitMode.Trim() = "" Then warnings.Add("表头【转关方式】为空，请核实！")

            totalResult("status") = "ok"
            totalResult("表头槽位") = hdr
            totalResult("提运单数组") = ListsTo2D(ticketList, 12)
            totalResult("集装箱数组") = ListsTo2D(containerList, 8)
            totalResult("商品数组") = ListsTo2D(goodsList, 11)
            totalResult("关联数组") = ListsTo2D(mapList, 6)
            totalResult("校验提示") = warnings
            ' Both counts are equal, since each ticket increment adds exactly one ticket row.
            totalResult("票数") = curTicketNo : totalResult("提运单数") = ticketList.Count
            Return totalResult
        Catch ex As Exception
            totalResult("status") = "error:" & ex.Message & "（" & ex.GetType().Name & "）"
            Return totalResult
        End Try
    End Function
    ''' <summary>
    ''' Null cells, the missing-column index 0 and out-of-range indexes all yield an empty string.
    ''' </summary>
    Private Shared Function CellS(arr As Object(,), r As Integer, c As Integer) As String
        If c <= 0 Then Return ""
        Try
            Dim cVal As Object = arr(r, c)
            If cVal Is Nothing Then Return ""
            Return cVal.ToString().Trim()
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Passes the converter, the loaded parameter table, the value and a numeric parameter kind to
    ''' InvtCvtCode.
    ''' </summary>
    Private Shared Function CvtCode(cpc As CustomsParameterConverter, cpcData As Object, val As String, paramType As Integer) As String
        Return InvtCvtCode(cpc, cpcData, val, paramType)
    End Function
    ''' <summary>
    ''' Converts through the converter's 包装种类 category with fixed options; blank input, a null
    ''' result or any exception gives an empty string.
    ''' </summary>
    Private Shared Function SwTrPackOld(cpc As CustomsParameterConverter, val As String) As String
        Try
            If cpc Is Nothing OrElse val = "" Then Return ""
            Dim r As Object = cpc.Convert(val, "包装种类", "其他a", "自动", False, True, False, 0, Nothing, True)
            If r IsNot Nothing Then Return r.ToString().Trim()
        Catch
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Eight digits are kept as is. Other all-digit values from 1 to 80000 are read as OLE
    ''' Automation date serials, anything else goes through culture-dependent Date.TryParse, and
    ''' failure returns blank.
    ''' </summary>
    Private Shared Function NormYmd(v As String) As String
        Dim s As String = v.Trim()
        If s = "" Then Return ""
        If s.Length = 8 AndAlso IsNumericAll(s) Then Return s
        If IsNumericAll(s) AndAlso CDbl(s) >= 1 AndAlso CDbl(s) <= 80000 Then
            Try
                Return Date.FromOADate(CDbl(s)).ToString("yyyyMMdd")
            Catch
                Return ""
            End Try
        End If
        Dim d As Date
        If Date.TryParse(s, d) Then Return d.ToString("yyyyMMdd")
        Return ""
    End Function
    ''' <summary>
    ''' Succeeds only for exactly eight digits forming a real calendar date, so a month of 13
    ''' returns False.
    ''' </summary>
    Private Shared Function ParseYmd(s As String, ByRef dt As Date) As Boolean
        If s.Length <> 8 OrElse Not IsNumericAll(s) Then Return False
        Return Date.TryParseExact(s, "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, dt)
    End Function
    ''' <summary>
    ''' Signs, decimal points and spaces make the result False; Char.IsDigit also accepts non-ASCII
    ''' decimal digits.
    ''' </summary>
    Private Shared Function IsNumericAll(s As String) As Boolean
        If s = "" Then Return False
        For Each ch As Char In s
            If Not Char.IsDigit(ch) Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' Builds a 1-based array of rows by cols, and an empty list returns Nothing rather than a
    ''' zero-row array.
    ''' </summary>
    Private Shared Function ListsTo2D(rows As List(Of Object()), cols As Integer) As Object
        If rows Is Nothing OrElse rows.Count = 0 Then Return Nothing
        Dim arr As Array = Array.CreateInstance(GetType(Object), New Integer() {rows.Count, cols}, New Integer() {1, 1})
        For r As Integer = 0 To rows.Count - 1
            Dim src As Object() = rows(r)
            For c As Integer = 0 To cols - 1
                arr.SetValue(src(c), r + 1, c + 1)
            Next
        Next
        Return arr
    End Function
End Class
End Namespace
