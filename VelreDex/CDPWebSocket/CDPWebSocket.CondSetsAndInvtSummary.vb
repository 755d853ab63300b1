' Turns loosely typed condition-set input into lists of case-insensitive key/value dictionaries,
' fills or clears those conditions on a page form, and converts declared quantities into piece
' counts or kilograms. For inventory tickets it passes a license check, reads header, list or body
' data from the visible frame, parses the serialized JSON into string dictionaries, totals
' quantity, weight and amount per body row, and merges a header array with body arrays into
' fixed-width wide rows. SwCondSetsNormalize hands each item to SwCondSetItemToDict.
' InvtCalcSummary chains InvtParseTableRows into InvtCalcSummaryRows, which shares
' InvtUnitConvertCore with UnitConvert. The unit map is cached in _invtUnitMaps after the first
' non-null load and reused by every later conversion.
Imports System.Runtime.InteropServices
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports WebSocket4Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Windows.Forms
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports System.Text.RegularExpressions




Namespace CDPWebSocket
Partial Public Class CDPWebSocket

    Implements ICDPWebSocket


    ''' <summary>
    ''' Accepts Nothing/Missing, a ListCOM, a single DictionaryCOM, a native Array or a string, and
    ''' returns one dictionary per condition group, dropping groups that come out empty. Any
    ''' exception clears the partial result, so callers get either every group or none. Example:
    ''' "a=1,b=2||c=3" gives two groups, {a:1,b:2} and {c:3}.
    ''' </summary>
    Private Function SwCondSetsNormalize(ByVal condSets As Object) As List(Of Dictionary(Of String, String))
        Dim result As New List(Of Dictionary(Of String, String))

        ' Missing is what COM callers pass for an omitted optional argument, so it is handled the
        ' same as no conditions.
        If condSets Is Nothing OrElse TypeOf condSets Is System.Reflection.Missing Then Return result

        Try
            ' ListCOM 数组：每项一个字典（或 JSON 字符串）
            If TypeOf condSets Is VelreDex.ListCOM.ListCOM Then
                Dim lc As VelreDex.ListCOM.ListCOM = DirectCast(condSets, VelreDex.ListCOM.ListCOM)
                ' ListCOM is indexed from 0 to Count-1, and each element may be a dictionary or a
                ' string.
                For idx As Integer = 0 To lc.Count - 1
                    Dim d As Dictionary(Of String, String) = SwCondSetItemToDict(lc(idx))
                    If d IsNot Nothing AndAlso d.Count > 0 Then result.Add(d)
                Next
                Return result
            End If

            ' 单个 DictionaryCOM：视作单个条件组
            If TypeOf condSets Is VelreDex.DictionaryCOM.DictionaryCOM Then
                ' A lone dictionary is one group and goes straight to SwTraverseObjectToDict,
                ' without the string handling in SwCondSetItemToDict.
                Dim d As Dictionary(Of String, String) = SwTraverseObjectToDict(condSets)
                If d IsNot Nothing AndAlso d.Count > 0 Then result.Add(d)
                Return result
            End If

            ' 原生 Array：每项一个字典（或 JSON 字符串）
            If TypeOf condSets Is Array Then
                Dim arr As Array = DirectCast(condSets, Array)
                ' The bounds come from GetLowerBound/GetUpperBound, so arrays from COM that start
                ' at 1 are also walked completely.
                For idx As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                    Dim d As Dictionary(Of String, String) = SwCondSetItemToDict(arr.GetValue(idx))
                    If d IsNot Nothing AndAlso d.Count > 0 Then result.Add(d)
                Next
                Return result
            End If

            ' string：尝试 JSON 数组 / 单个 JSON 对象 / "k=v" 语法
            Dim s As String = Convert.ToString(condSets).Trim()
            If s = "" Then Return result
            ' Each array element can be a JSON object or a "k=v" string. A malformed array throws,
            ' and the catch then empties the result.
            If s.StartsWith("[") Then
                Dim ja As JArray = JArray.Parse(s)
                For Each jt As JToken In ja
                    Dim d As Dictionary(Of String, String) = SwCondSetItemToDict(jt)
                    If d IsNot Nothing AndAlso d.Count > 0 Then result.Add(d)
                Next
            ElseIf s.StartsWith("{") Then
                Dim d As Dictionary(Of String, String) = SwCondSetItemToDict(JObject.Parse(s))
                If d IsNot Nothing AndAlso d.Count > 0 Then result.Add(d)
            Else
                ' "k=v,k=v" 单组语法；也支持多组用 || / 换行 分隔
                Dim groups As String() = s.Split(New String() {"||", vbCrLf, vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
                For Each grp As String In groups
                    Dim g As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    ' Both ASCII and full-width commas and semicolons separate pairs, so input
                    ' typed with a Chinese keyboard parses the same way.
                    Dim parts As String() = grp.Split(New Char() {","c, "，"c, ";"c, "；"c}, StringSplitOptions.RemoveEmptyEntries)
                    For Each p As String In parts
                        Dim eq As Integer = p.IndexOf("="c)
                        ' Skips pairs with no "=" or with "=" in the first position. Only the
                        ' first "=" splits, so "k=a=b" yields key k with value "a=b".
                        If eq <= 0 Then Continue For
                        Dim key As String = p.Substring(0, eq).Trim()
                        If key = "" Then Continue For
                        ' The first occurrence wins and keys compare case-insensitively, so
                        ' "A=1,a=2" keeps A → 1.
                        If Not g.ContainsKey(key) Then g.Add(key, p.Substring(eq + 1).Trim())
                    Next
                    If g.Count > 0 Then result.Add(g)
                Next
            End If
        Catch ex As Exception
            ' Logged and swallowed, so a bad condition string leaves the caller with no groups
            ' instead of an exception.
            DebugLog($"[SwCondSetsNormalize] 解析异常(忽略条件组，走原逻辑): {ex.Message}")
            result.Clear()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns Nothing for null, blank strings or any exception, and may return an empty
    ''' dictionary. Callers drop both through their Count check.
    ''' </summary>
    Private Function SwCondSetItemToDict(ByVal item As Object) As Dictionary(Of String, String)
        If item Is Nothing Then Return Nothing
        Try
            ' Only plain .NET strings take this branch. JToken items, including string tokens from
            ' a parsed array, fall through to SwTraverseObjectToDict.
            If TypeOf item Is String Then
                Dim js As String = DirectCast(item, String).Trim()
                If js = "" Then Return Nothing
                If js.StartsWith("{") Then
                    Return SwTraverseObjectToDict(JObject.Parse(js))
                Else
                    ' "k=v,k=v" 单组语法 → 直接填到一个字典
                    Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    ' Uses the same pair rules as SwCondSetsNormalize but does not split on "||",
                    ' so one string item is always one group.
                    Dim parts As String() = js.Split(New Char() {","c, "，"c, ";"c, "；"c}, StringSplitOptions.RemoveEmptyEntries)
                    For Each p As String In parts
                        Dim eq As Integer = p.IndexOf("="c)
                        If eq <= 0 Then Continue For
                        Dim key As String = p.Substring(0, eq).Trim()
                        If key = "" Then Continue For
                        If Not d.ContainsKey(key) Then d.Add(key, p.Substring(eq + 1).Trim())
                    Next
                    Return d
                End If
            End If
            Return SwTraverseObjectToDict(item)
        Catch ex As Exception
            DebugLog($"[SwCondSetItemToDict] 异常: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Null or empty sets count as filled. The loop tries every key even after a failure, so each
    ''' unconfirmed field gets logged, and True is returned only when every swFormField call
    ''' confirms.
    ''' </summary>
    Private Function SwCondSetFill(ByVal condSet As Dictionary(Of String, String)) As Boolean
        If condSet Is Nothing OrElse condSet.Count = 0 Then Return True
        Dim allFilled As Boolean = True
        For Each kv As KeyValuePair(Of String, String) In condSet
            If Not swFormField(kv.Key, kv.Value, False, "") Then
                DebugLog($"[SwCondSetFill] 条件[{kv.Key}={kv.Value}] 赋值未确认（检查别名/显示文本），可 cdp.swFormAlias(""{kv.Key}"") 调试")
                allFilled = False
            End If
        Next
        Return allFilled
    End Function

    ''' <summary>
    ''' For each key, clears the form field, then blanks the hidden inputs next to the field that
    ''' swFormAlias resolves. Errors are swallowed per key, so the remaining keys are still
    ''' processed.
    ''' </summary>
    Private Sub SwCondSetClear(ByVal condSet As Dictionary(Of String, String))
        If condSet Is Nothing Then Return
        For Each kv As KeyValuePair(Of String, String) In condSet
            Try
                swFormClear(kv.Key, "")
                Dim aliasIn As String = swFormAlias(kv.Key, "")
                ' Only keys that resolve to an alias get the hidden-input pass. Keys with no alias
                ' get only swFormClear.
                If aliasIn <> "" Then
                    ' JsonConvert.ToString yields a quoted, escaped JS string literal, so quotes
                    ' or backslashes in the alias cannot break the script text.
                    Dim aq As String = Newtonsoft.Json.JsonConvert.ToString(aliasIn)
                    ' Finds the element by name, then by id, and takes its nearest .input-group or
                    ' its parent as the container. Each hidden input is cleared through the
                    ' prototype's value setter instead of a plain assignment, then bubbling input
                    ' and change events are fired so listeners on those inputs see the empty
                    ' value.
                    Dim clrJs As String = "(function(){try{var f=" & aq & ";" &
                        "var el=document.querySelector('[name=""'+f+'""]')||document.querySelector('#'+f);" &
                        "if(!el)return '';var box=el.closest('.input-group')||el.parentElement;if(!box)return '';" &
                        "var hs=box.querySelectorAll('input[type=""hidden""]');" &
                        "var sv=Object.getOwnPropertyDescriptor(window.HTMLInputElement.prototype,'value').set;" &
                        "for(var i=0;i<hs.length;i++){ sv.call(hs[i],''); " &
                        "hs[i].dispatchEvent(new Event('input',{bubbles:true})); " &
                        "hs[i].dispatchEvent(new Event('change',{bubbles:true}));}return '1';}catch(e){return '';}})()"
                    ' The script's return value is not checked. The visible field was already
                    ' cleared by swFormClear.
                    ExecuteScript(clrJs, Nothing, 2000, False)
                End If
            Catch
            End Try
        Next
    End Sub

    ' ============================================================
    ' 整票单位换算

    Private Function InvtGetUnitMaps() As Object
        ' Loaded on first use. If GetUnitMeasureMap returns Nothing, the next call tries again.
        If _invtUnitMaps Is Nothing Then
            Dim svc As New CloudTableSync
            _invtUnitMaps = svc.GetUnitMeasureMap()
        End If
        Return _invtUnitMaps
    End Function

    ' 含非数字字符（或为空）即视为单位名称，纯数字视为单位编码
    Private Shared Function InvtIsUnitName(ByVal u As String) As Boolean
        ' Empty counts as a name. "箱" or "kg1" are names, "035" is a code, and non-ASCII digits
        ' also count as a name.
        If String.IsNullOrEmpty(u) Then Return True
        For Each ch As Char In u
            If ch < "0"c OrElse ch > "9"c Then Return True
        Next
        Return False
    End Function

    ' 运输单位 -> 单位类型，输出折算数量、折算重量；先硬编码单位，再查单位集中配置
    Private Function InvtUnitConvertCore(ByVal qtyVal As Double, ByVal unit As String, ByRef outQty As Double, ByRef outWt As Double) As String
        ' Both outputs are reset first, so each result sets at most one of them and the other
        ' stays 0.
        outQty = 0 : outWt = 0
        Dim u As String = Trim(unit)

        ' 硬编码单位
        Select Case u
            ' 有重量的单位
            Case "千克" : outWt = qtyVal : Return "重量"
            ' Weight units are converted to kilograms: 500 克 → 0.5, 3 吨 → 3000, 4 斤 → 2, 10 两 →
            ' 0.5.
            Case "克" : outWt = qtyVal / 1000
                Return "重量"
            Case "吨" : outWt = qtyVal * 1000
                Return "重量"
            Case "斤" : outWt = qtyVal * 0.5
                Return "重量"
            Case "两" : outWt = qtyVal * 0.05
                Return "重量"
            ' 有数量的单位
            Case "千个", "千块", "千只", "千盒", "千枝", "千张", "千支", "千粒" : outQty = qtyVal * 1000
                Return "数量(千进制)"
            Case "百副", "百支", "百把", "百个", "百片", "百枝" : outQty = qtyVal * 100
                Return "数量(百进制)"
        End Select

        ' 其余单位查集中配置（单位名称 -> maps(0)，单位编码 -> maps(1)）
        Dim tp As String = ""
        Try
            ' Lookup errors are swallowed, and the unit then falls through to "其他" with both
            ' outputs at 0.
            Dim maps = InvtGetUnitMaps()
            If maps IsNot Nothing Then
                ' Picks the map by the form of the unit, so "千克" would be looked up by name and
                ' "035" by code if they reached here.
                If InvtIsUnitName(u) Then
                    Dim m As DictionaryCOM.DictionaryCOM = maps(0)
                    If m.ContainsKey(u) Then tp = CStr(m(u))
                Else
                    Dim m As DictionaryCOM.DictionaryCOM = maps(1)
                    If m.ContainsKey(u) Then tp = CStr(m(u))
                End If
            End If
        Catch ex As Exception
        End Try

        ' 集中配置匹配到就用
        If tp = "数量" Then
            ' A configured count unit is taken 1:1 as pieces, and a configured weight unit 1:1 as
            ' kilograms. The label "重量(1:1)" distinguishes it from the hard-coded weight units.
            outQty = qtyVal : Return "数量"
        ElseIf tp = "重量" Then
            outWt = qtyVal : Return "重量(1:1)"
        End If
        Return "其他"
    End Function

    ' 单行单位换算：返回输入单位/数量、单位类型、折算数量、折算重量
    Public Function UnitConvert(ByVal qty As Object, ByVal unit As String) As DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.UnitConvert
        ' Wraps InvtUnitConvertCore for one line and returns the input unit and quantity together
        ' with the rounded results. Example: qty "2.5", unit "吨" → 单位类型 重量, 折算数量 0, 折算重量 2500.
        Dim result As New DictionaryCOM.DictionaryCOM

        ' qty 可能是空字符串，Double.TryParse 失败不抛异常，直接置 0
        Dim qtyVal As Double = 0
        ' Parsing uses the current culture, so the decimal separator follows the machine's
        ' settings.
        If qty IsNot Nothing Then Double.TryParse(CStr(qty), qtyVal)

        Dim qtyOut As Double, wtOut As Double
        Dim tp As String = InvtUnitConvertCore(qtyVal, unit, qtyOut, wtOut)

        result.Add("输入单位", unit, False)
        result.Add("输入数量", qtyVal, False)
        result.Add("单位类型", tp, False)
        ' Rounding to 3 decimals happens only on output. The core conversion keeps full precision.
        result.Add("折算数量", Math.Round(qtyOut, 3), False)
        result.Add("折算重量", Math.Round(wtOut, 3), False)

        Return result
    End Function

    Private Function InvtCheckLicense(Optional ByVal appName As String = "") As Boolean
        Try
            ' Any exception from the license check is treated as not licensed.
            Return mApi.CheckLicenseFast(appName, 0, 0, False, True)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' 取整票数据：part=8 表头表单，part=2 列表查询表格，其余为表体表格；需先通过授权校验
    Public Function swGetInvtData(ByVal part As Integer, Optional ByVal appName As String = "") As String Implements ICDPWebSocket.swGetInvtData
		' Failure is returned as a string beginning with "error:" rather than thrown, so callers
		' must test that prefix before treating the result as JSON.
		If Not InvtCheckLicense(appName) Then Return "error:授权验证未通过（本功能需授权使用，请联系软件提供方获取授权后重试）"
        ' Enters the first iframe that has a name attribute and whose style text does not contain
        ' "display: none;". The match is textual, so other spellings of a hidden style still
        ' qualify.
        SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
        Select Case part
            Case 8
                ' The column order of each result follows the matching FieldMapping list, joined
                ' with commas.
                Return SerializeForm(SW_TRV_FORM_SEL, "", String.Join(",", FieldMapping.FieldsInvtHeadOrder), True, True, 0F, "")
            Case 2
                Return SerializeTable(SW_TRV_TABLE_SEL, "", "body", String.Join(",", FieldMapping.FieldsInvtQueryListOrder), False, "alldata", 1, 0F, "", "", "", "")
            Case Else
                ' Any part other than 8 or 2 reads the body table by its fixed id.
                Return SerializeTable("table#InvtListTable", "", "body", String.Join(",", FieldMapping.FieldsInvtBodyOrder), False, "alldata", 1, 5F, "", "", "", "")
        End Select
    End Function

    ''' <summary>
    ''' Accepts an object or an array, taking its first element, and unwraps a "data" node the same
    ''' way. Only string, integer and float values are kept, the first key wins case-insensitively,
    ''' and a parse error returns whatever was gathered so far. Example:
    ''' {"data":[{"a":"x","b":2,"c":null}]} → {a:"x", b:"2"}.
    ''' </summary>
    Private Function InvtParseFormJson(ByVal json As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If String.IsNullOrEmpty(json) Then Return result

        Try
            Dim root As JToken = JToken.Parse(json)
            Dim obj As JObject = TryCast(root, JObject)
            If obj Is Nothing Then
                Dim arr As JArray = TryCast(root, JArray)
                If arr IsNot Nothing AndAlso arr.Count > 0 Then
                    obj = TryCast(arr(0), JObject)
                End If
            End If

            If obj Is Nothing Then Return result

            ' 表头数据可能包裹在 { data: {}, dataInfo: ... } 结构中
            Dim dataNode As JToken = obj("data")
            If dataNode IsNot Nothing Then
                Dim dataObj As JObject = TryCast(dataNode, JObject)
                If dataObj Is Nothing Then
                    Dim dataArr As JArray = TryCast(dataNode, JArray)
                    If dataArr IsNot Nothing AndAlso dataArr.Count > 0 Then
                        dataObj = TryCast(dataArr(0), JObject)
                    End If
                End If
                ' If "data" is neither an object nor a non-empty array of objects, the outer
                ' object's own properties are used.
                If dataObj IsNot Nothing Then obj = dataObj
            End If

            For Each prop As JProperty In obj.Properties()
                ' Booleans, nulls and nested objects or arrays are skipped.
                If prop.Value.Type = JTokenType.String OrElse prop.Value.Type = JTokenType.Integer OrElse
                   prop.Value.Type = JTokenType.Float Then
                    If Not result.ContainsKey(prop.Name) Then
                        result.Add(prop.Name, CStr(prop.Value))
                    End If
                End If
            Next
        Catch ex As Exception
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns one case-insensitive dictionary per row object. A root object carrying an "error"
    ''' key yields no rows, and any exception returns the rows collected before it.
    ''' </summary>
    Private Function InvtParseTableRows(ByVal json As String) As List(Of Dictionary(Of String, String))
        Dim result As New List(Of Dictionary(Of String, String))
        If String.IsNullOrEmpty(json) Then Return result

        Try
            Dim root As JToken = JToken.Parse(json)
            Dim obj As JObject = TryCast(root, JObject)
            If obj IsNot Nothing AndAlso obj("error") IsNot Nothing Then Return result

            Dim arr As JArray = TryCast(root, JArray)
            If arr Is Nothing AndAlso obj IsNot Nothing Then
                ' Checked in order. The first holder whose value is an array wins, and a non-array
                ' "data" falls through to "rows".
                Dim holders As String() = {"data", "rows", "list"}
                For Each holder As String In holders
                    Dim node As JToken = obj(holder)
                    If node IsNot Nothing Then
                        arr = TryCast(node, JArray)
                        If arr IsNot Nothing Then Exit For
                    End If
                Next
            End If
            If arr Is Nothing Then Return result

            For Each rowToken As JToken In arr
                Dim rowObj As JObject = TryCast(rowToken, JObject)
                ' Non-object entries, such as bare values in the array, are skipped rather than
                ' becoming empty rows.
                If rowObj Is Nothing Then Continue For
                Dim row As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                For Each prop As JProperty In rowObj.Properties()
                    If Not row.ContainsKey(prop.Name) Then
                        ' Every value goes through CStr regardless of its JSON type. A duplicate
                        ' key differing only in case keeps the first value.
                        row.Add(prop.Name, CStr(prop.Value))
                    End If
                Next
                result.Add(row)
            Next
        Catch ex As Exception
        End Try

        Return result
    End Function

    ' 按表体行汇总：商品项数、总数量、总重量、总金额、含重量商品项数及明细
    Private Function InvtCalcSummaryRows(ByVal bodyRows As List(Of Dictionary(Of String, String))) As DictionaryCOM.DictionaryCOM
        Dim result As New DictionaryCOM.DictionaryCOM
        Dim totalQty As Double = 0
        Dim totalWt As Double = 0
        Dim totalAmt As Double = 0
        Dim itemCount As Integer = 0
        Dim weightedCount As Integer = 0
        Dim detailList As New ListCOM.ListCOM()
        Dim seq As Integer = 0
        For Each row As Dictionary(Of String, String) In bodyRows
            seq = seq + 1
            Dim qtyStr As String = ""
            If row.ContainsKey("dclQty") Then qtyStr = row("dclQty")
            Dim unitStr As String = ""
            If row.ContainsKey("dclUnitcdName") Then unitStr = row("dclUnitcdName")
            Dim amtStr As String = ""
            If row.ContainsKey("dclTotalAmt") Then amtStr = row("dclTotalAmt")
            Dim wtStr As String = ""
            If row.ContainsKey("netWt") Then wtStr = row("netWt")

            Dim qtyVal As Double = 0
            Double.TryParse(qtyStr, qtyVal)
            Dim amtVal As Double = 0
            Double.TryParse(amtStr, amtVal)
            Dim rowNetWt As Double = 0
            Double.TryParse(wtStr, rowNetWt)
            totalAmt += amtVal

            Dim rowQtyOut As Double = 0, rowWtOut As Double = 0
            Dim unitTp As String = InvtUnitConvertCore(qtyVal, unitStr, rowQtyOut, rowWtOut)
            totalQty += rowQtyOut
            totalWt += rowWtOut
            ' 含重量商品项数 counts rows whose converted weight is positive, not rows with a netWt value.
            If rowWtOut > 0 Then weightedCount += 1

            ' 占比 = 本项净重 / 商品数量
            Dim portionStr As Double = 0
            ' Stays 0 unless both quantity and net weight are positive, which also avoids dividing
            ' by zero.
            If qtyVal > 0 AndAlso rowNetWt > 0 Then portionStr = Math.Round(rowNetWt / qtyVal, 3)

            ' 明细行用 | 连接：序号|单位|单位类型|折算数量|折算重量|占比
            Dim _line As String = CStr(seq) & "|" & unitStr & "|" & unitTp & "|" & CStr(Math.Round(rowQtyOut, 3)) & "|" & CStr(Math.Round(rowWtOut, 3)) & "|" & CStr(portionStr)
            detailList.Add(_line)

            itemCount = itemCount + 1
        Next

        result.Add("商品项数", itemCount, False)
        result.Add("总数量", Math.Round(totalQty, 3), False)
        result.Add("总重量", Math.Round(totalWt, 3), False)
        ' The amount is rounded to 2 decimals and the other totals to 3.
        result.Add("总金额", Math.Round(totalAmt, 2), False)
        result.Add("含重量商品项数", weightedCount, False)
        result.Add("明细", detailList, False)
        Return result
    End Function

    Public Function InvtCalcSummary(ByVal bodyJson As String) As DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.InvtCalcSummary
        ' Unparsable JSON yields no rows, so the summary has zero totals and an empty 明细.
        Dim rowsList As List(Of Dictionary(Of String, String)) = InvtParseTableRows(bodyJson)
        Return InvtCalcSummaryRows(rowsList)
    End Function

    ' 表头数组 + 表体行 ListCOM 合并为固定列数的宽表，每一行 = 表头 + 表体
    Private Function InvtBuildMergeRows(ByVal headerArr As Object(), ByVal bodyRowsLC As ListCOM.ListCOM, ByVal ticketSeq As Integer, Optional ByVal bodyStartSeq As Integer = 0) As ListCOM.ListCOM
        ' Produces one wide row per body row, each INVT_MERGE_TOTAL_COLS long. Any exception
        ' returns the rows built so far.
        Dim result As New ListCOM.ListCOM
        Try
            Dim rowCount As Integer = If(bodyRowsLC Is Nothing, 0, bodyRowsLC.Count)
            If rowCount = 0 Then Return result
            ' Lets a later batch continue numbering: bodyStartSeq 11 with 3 rows numbers them 11,
            ' 12, 13. A value of 0 or less starts at 1.
            Dim itemStartSeq As Integer = If(bodyStartSeq > 0, bodyStartSeq, 1)

            ' 表体首行作对齐探针
            Dim firstBodyArr As Object() = TryCast(bodyRowsLC(0), Object())

            ' ---- 长度断言 ----
            ' 表头数组长度应为 55

            Dim headerLen As Integer = If(headerArr Is Nothing, 0, headerArr.Length)
            If headerLen <> 56 - 2 + 1 Then
            End If

            ' 表体数组长度应为 38
            If firstBodyArr IsNot Nothing Then
                If firstBodyArr.Length <> 38 Then
                End If
            End If

            If FieldMapping.FieldsInvtBodyOut.Length >= 8 AndAlso FieldMapping.FieldsInvtBodyOut(7).Item2 <> "gdsSeqno" Then
            End If

            If FieldMapping.FieldsInvtHeadOut.Length > 0 AndAlso FieldMapping.FieldsInvtHeadOut(0).Item2 <> "#票序号" Then
            End If
            ' --------------------

            For i As Integer = 1 To rowCount
                ' A row that is not an Object() leaves its body columns empty, but its header
                ' columns are still filled.
                Dim bodyArr As Object() = TryCast(bodyRowsLC(i - 1), Object())

                Dim rowArr As Object() = New Object(INVT_MERGE_TOTAL_COLS - 1) {}
                ' Pre-filled with "" so columns that no case writes hold empty strings rather than
                ' Nothing.
                For k As Integer = 0 To INVT_MERGE_TOTAL_COLS - 1 : rowArr(k) = "" : Next

                For colSeq As Integer = 1 To INVT_MERGE_TOTAL_COLS
                    If colSeq < INVT_MERGE_HEAD_END Then
                        ' 表头区段：第 1 列为行序号，其余取表头数组同位值
                        If colSeq = 1 Then
                            rowArr(0) = CStr(itemStartSeq + i - 1)
                        ElseIf headerArr IsNot Nothing AndAlso (colSeq - 1) < headerArr.Length Then
                            ' Header columns copy headerArr at the same index. Column 1 replaces
                            ' headerArr(0) with the row sequence.
                            rowArr(colSeq - 1) = headerArr(colSeq - 1)
                        End If
                    Else
                        Select Case colSeq
                            ' Any body-section column not matched by a case below stays "".
                            Case INVT_MERGE_BODY_START
                                ' 票序号只写在首行
                                If i = 1 Then
                                    If headerArr IsNot Nothing AndAlso headerArr.Length > 0 Then
                                        rowArr(colSeq - 1) = headerArr(0)
                                    Else
                                        ' Falls back to ticketSeq only when headerArr is missing
                                        ' or empty.
                                        rowArr(colSeq - 1) = CStr(ticketSeq)
                                    End If
                                End If
                            Case 60
                                ' Columns 60–62 take elements 2–4 of the first body row, and every
                                ' merged row repeats them.
                                If firstBodyArr IsNot Nothing AndAlso firstBodyArr.Length >= 3 Then rowArr(colSeq - 1) = firstBodyArr(2)
                            Case 61
                                If firstBodyArr IsNot Nothing AndAlso firstBodyArr.Length >= 4 Then rowArr(colSeq - 1) = firstBodyArr(3)
                            Case 62
                                If firstBodyArr IsNot Nothing AndAlso firstBodyArr.Length >= 5 Then rowArr(colSeq - 1) = firstBodyArr(4)
                            Case Is > 62
                                ' 表体区段：按列号偏移取本行表体数组
                                Dim bodyIdx As Integer = colSeq - INVT_MERGE_BODY_START + 4
                                If bodyArr IsNot Nothing AndAlso (bodyIdx - 1) < bodyArr.Length Then rowArr(colSeq - 1) = bodyArr(bodyIdx - 1)
                        End Select
                    End If
                Next

                ' The row goes in as one Object() element, so the result is a list of arrays.
                result.Add(rowArr)
            Next
        Catch ex As Exception

        End Try
        Return result
    End Function
End Class
End Namespace
