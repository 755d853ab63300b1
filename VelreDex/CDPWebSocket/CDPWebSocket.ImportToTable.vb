' Imports row data into an HTML table in the connected browser page and returns the number of rows
' the page reports. The input is serialized to JSON and parsed into one tree. Three passes then
' edit that tree in order: goodsTargetInput is unpacked into top-level fields and also turned into
' an object, while preDecCiqGoodsLimit and preDecCiqXiangHui are rebuilt from their packed text
' forms and written back as compact JSON strings. A JavaScript function is then built around the
' result and the normalized insert position. It finds the table, fills and orders row keys,
' inserts, appends or replaces rows on either a Bootstrap Table or a plain DOM table, and
' renumbers the sequence column. The script runs through ExecuteScript, passed through
' BuildScriptWithFrameContext when _currentFrameSelector is set; _lastJson keeps the JSON after
' the passes, and _pubInfo describes empty, error or zero results.
#Region "Imports"

Imports System.Runtime.InteropServices
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports WebSocket4Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports System.Linq
Imports VelreDex.ListCOM

#End Region

Namespace CDPWebSocket
    Partial Public Class CDPWebSocket
        Implements ICDPWebSocket

        ''' <summary>
        ''' Returns the page script's row count, or 0 on any failure. The default selector takes the
        ''' first table that has both id and style attributes. append=False replaces the table's
        ''' rows, keyMapping renames keys before insertion, and insertIndex, when it yields
        ''' positions, inserts there instead of appending or loading.
        ''' </summary>
        Public Function ImportToTable(data As Object, Optional tableSelector As String = "table[id][style]:eq(0)", Optional append As Boolean = True, Optional keyMapping As Object = Nothing,
                              Optional insertIndex As Object = Nothing, Optional applyAgentSpecial As Boolean = False) As Integer Implements ICDPWebSocket.ImportToTable
            Try
                ' Connects only when not already connected; a failure while connecting throws into
                ' the outer catch, which returns 0.
                If Not IsConnected("") Then ConnectCurrent(False)

                ' A bare number picks the table by zero-based position among tables with id and
                ' style, so "2" becomes "table[id][style]:eq(2)"; :eq is a jQuery pseudo-selector,
                ' and the page script evaluates it with $().
                If IsNumeric(tableSelector) Then tableSelector = String.Format("table[id][style]:eq({0})", tableSelector)

                ' Only an empty result or an empty array "[]" stops here. "{}" or "[{}]" continue
                ' and reach the page.
                Dim jsonData As String = mJson.SerializeObject(data, False, "")
                _lastJson = jsonData
                If String.IsNullOrEmpty(jsonData) OrElse jsonData = "[]" Then
                    DebugLog("[ImportToTable] 数据为空")
                    Return 0
                End If

                ' Every later pass edits this one tree in place; text that is not valid JSON
                ' throws here and the method returns 0.
                Dim jroot As JToken = JToken.Parse(jsonData)

                ' applyAgentSpecial：在反展开之前就地处理每行数据
                If applyAgentSpecial Then SwAgentSpecialProcessBody(jroot)

                ' 商品属性弹窗：反展开，使其以原生对象进入表格
                Try
                    ' 1. goodsTargetInput 拆开，子字段写入本行
                    Dim rows1 As IEnumerable(Of JToken)
                    ' A single object is treated as a one-row list, so each pass handles an array
                    ' of rows and one bare row the same way; elements that are not objects are
                    ' skipped.
                    If jroot.Type = JTokenType.Array Then
                        rows1 = CType(jroot, JArray)
                    Else
                        rows1 = New JToken() {jroot}
                    End If
                    For Each jt1 As JToken In rows1
                        If jt1.Type <> JTokenType.Object Then Continue For
                        Dim jo1 As JObject = CType(jt1, JObject)
                        ' Only a string goodsTargetInput is unpacked; one that is already an
                        ' object is left alone, so data that went through this method before is
                        ' not unpacked twice.
                        Dim gti As JToken = jo1.SelectToken("goodsTargetInput")
                        If gti Is Nothing OrElse gti.Type <> JTokenType.String Then Continue For
                        Dim gts As String = gti.ToString()
                        If String.IsNullOrEmpty(gts) Then Continue For
                        Dim gtd As Dictionary(Of String, String) = Nothing
                        ' The positional form is tried first, and the key=value form needs both
                        ' "=" and "|". A string matching neither adds nothing to the row here, but
                        ' the next pass still converts it to an object.
                        If IsPopupPositional(gts, GOODS_POS_FIELDS.Length) Then
                            gtd = DecodePopupPositional(gts, GOODS_POS_FIELDS)
                        ElseIf gts.Contains("=") AndAlso gts.Contains("|") Then
                            gtd = ParseOldPopupKv(gts)
                        End If
                        If gtd IsNot Nothing Then
                            For Each kv In gtd
                                ' Unpacked sub-fields land at the row's top level and overwrite
                                ' existing row keys with the same names.
                                jo1(kv.Key) = kv.Value
                            Next
                        End If
                    Next

                    ' 兜底：goodsTargetInput 转为对象，补齐缺失的弹窗子字段为 ""
                    Try
                        ' This second pass reads the same string again and replaces it with a
                        ' JObject holding the same sub-fields, so the row ends up with them both
                        ' flattened and nested. A failure here is only logged, and the flattened
                        ' fields from the first pass remain.
                        Dim rows2 As IEnumerable(Of JToken)
                        If jroot.Type = JTokenType.Array Then
                            rows2 = CType(jroot, JArray)
                        Else
                            rows2 = New JToken() {jroot}
                        End If
                        For Each jt1 As JToken In rows2
                            If jt1.Type <> JTokenType.Object Then Continue For
                            Dim jo2 As JObject = CType(jt1, JObject)
                            Dim gti2 As JToken = jo2("goodsTargetInput")
                            If gti2 Is Nothing OrElse gti2.Type <> JTokenType.String Then Continue For
                            Dim newObj As New JObject
                            If IsPopupPositional(gti2.ToString(), GOODS_POS_FIELDS.Length) Then
                                Dim d As Dictionary(Of String, String) = DecodePopupPositional(gti2.ToString(), GOODS_POS_FIELDS)
                                For Each kv In d
                                    newObj(kv.Key) = kv.Value
                                Next
                            ElseIf gti2.ToString().Contains("=") Then
                                For Each par As String In gti2.ToString().Split("|"c)
                                    Dim eq0 As Integer = par.IndexOf("="c)
                                    If eq0 > 0 Then newObj(par.Substring(0, eq0).Trim()) = par.Substring(eq0 + 1)
                                Next
                            End If
                            ' Every name in GOODS_TARGET_FIELDS is present afterwards, as "" when
                            ' the source lacked it, so the nested object has a fixed key set even
                            ' for an unrecognized string.
                            For Each f As String In GOODS_TARGET_FIELDS
                                If newObj(f) Is Nothing Then newObj(f) = ""
                            Next
                            jo2("goodsTargetInput") = newObj
                        Next
                    Catch exBK As Exception
                        DebugLog("[WARN] goodsTargetInput 对象化失败: " & exBK.Message)
                    End Try
                    ' An exception escaping this outer block lands in the empty catch below and is
                    ' ignored; the later passes still run on whatever state jroot has reached.
                    jsonData = jroot.ToString(Formatting.None)
                Catch
                End Try

                ' 2. preDecCiqGoodsLimit 拆为数组后字符串化写回（为 "" 则写 "[]"）；
                '   并为每一条资质注入 gNo/cusCiqNo
                Try
                    Dim rows3 As IEnumerable(Of JToken)
                    If jroot.Type = JTokenType.Array Then
                        rows3 = CType(jroot, JArray)
                    Else
                        rows3 = New JToken() {jroot}
                    End If
                    For Each jt2 As JToken In rows3
                        If jt2.Type <> JTokenType.Object Then Continue For
                        Dim jo3 As JObject = CType(jt2, JObject)
                        Dim liv As JToken = jo3.SelectToken("preDecCiqGoodsLimit")
                        If liv Is Nothing OrElse liv.Type <> JTokenType.String Then Continue For
                        Dim ls As String = liv.ToString()
                        ' An empty string becomes the text "[]", not an array, which matches the
                        ' stringified form written back below.
                        If ls = "" Then
                            jo3("preDecCiqGoodsLimit") = "[]" : Continue For
                        End If
                        Dim arr As New JArray
                        ' Three shapes are told apart by their signs: JSON array text, line-based
                        ' popup text (full-width bar or "="), and older comma-separated lines. A
                        ' string that fits none leaves arr empty, so it is written back as "[]".
                        If ls.TrimStart().StartsWith("[") Then
                            Dim jsonText As String = ls.Trim()
                            ' One pair of wrapping quotes is stripped. If the text does not parse
                            ' as it is, doubled quotes are collapsed, so [{""a"":""1""}] becomes
                            ' [{"a":"1"}] before parsing again.
                            If jsonText.StartsWith("""") AndAlso jsonText.EndsWith("""") AndAlso jsonText.Length >= 2 Then
                                jsonText = jsonText.Substring(1, jsonText.Length - 2)
                            End If
                            Dim parsedDirect As Boolean = False
                            Try
                                ' When the text parses directly, the quote collapsing is skipped,
                                ' so valid JSON that contains doubled quotes inside values is not
                                ' altered.
                                arr = JArray.Parse(jsonText) : parsedDirect = True
                            Catch
                            End Try
                            If Not parsedDirect Then jsonText = jsonText.Replace("""""", """")
                            Try
                                If Not parsedDirect Then arr = JArray.Parse(jsonText)
                            Catch ex As Exception
                                DebugLog("[WARN] 资质JSON解析失败，保留原串: " & ex.Message & " | 前80字符: " & jsonText.Substring(0, Math.Min(80, jsonText.Length)))
                                ' Continue leaves this row's original string untouched and skips
                                ' both the gNo injection and the write-back.
                                Continue For
                            End Try
                        ElseIf ls.Contains("｜") OrElse ls.Contains("=") Then
                            ' Each line is one licence entry. TrimEnd drops the carriage return of
                            ' CRLF text, and blank lines are ignored.
                            For Each fg As String In ls.Split(vbLf)
                                Dim ln As String = fg.TrimEnd(vbCr)
                                If String.IsNullOrWhiteSpace(ln) Then Continue For
                                Dim det As New JObject
                                ' Positional decoding is tried first. Otherwise the line must
                                ' contain "=" and is split on ASCII "|" into key=value pairs. A
                                ' line that is neither is logged and not added, so arr can hold
                                ' fewer entries than the text has lines.
                                If IsPopupPositional(ln, LICENSE_POS_FIELDS.Length) Then
                                    Dim d2 As Dictionary(Of String, String) = DecodePopupPositional(ln, LICENSE_POS_FIELDS)
                                    For Each kv2 In d2
                                        det(kv2.Key) = kv2.Value
                                    Next
                                ElseIf ln.Contains("=") Then
                                    For Each par2 As String In ln.Split("|"c)
                                        Dim eq1 As Integer = par2.IndexOf("="c)
                                        If eq1 > 0 Then det(par2.Substring(0, eq1).Trim()) = par2.Substring(eq1 + 1)
                                    Next
                                Else
                                    DebugLog("[ImportToTable] 资质行无法识别，已跳过(不入数组): " & If(ln.Length > 60, ln.Substring(0, 60) & "...", ln))
                                    Continue For
                                End If
                                arr.Add(det)
                            Next
                        ElseIf ls.Contains(",") Then
                            ' 旧逗号格式：按固定字段正向映射
                            For Each fg As String In ls.Split(vbLf)
                                If String.IsNullOrWhiteSpace(fg) Then Continue For
                                Dim segs As String() = fg.Split(","c)
                                Dim det As New JObject
                                ' Each known field starts as "", so every entry has the full key
                                ' set even when segments are missing.
                                For k As Integer = 0 To PRE_DEC_CIQ_GOODS_LIMIT_FIELDS.Length - 1
                                    det(PRE_DEC_CIQ_GOODS_LIMIT_FIELDS(k)) = ""
                                Next
                                ' Segments are classified by shape, not position: the first one-
                                ' or two-digit number is the sequence number, a three-digit number
                                ' the type code, text with a CJK ideograph the type name, and
                                ' anything else of six or more characters the licence number.
                                ' Later matches overwrite earlier ones, and short unmatched
                                ' segments are dropped. Example: "1,325,AB123456" gives
                                ' goodsLimitSeqNo "1", licTypeCode "325", licenceNo "AB123456" and
                                ' licTypeName "".
                                For Each sg As String In segs
                                    Dim sgt As String = sg.Trim()
                                    If sgt = "" Then Continue For
                                    If System.Text.RegularExpressions.Regex.IsMatch(sgt, "^\d{1,2}$") AndAlso String.IsNullOrEmpty(CStr(det("goodsLimitSeqNo"))) Then
                                        det("goodsLimitSeqNo") = sgt
                                    ElseIf System.Text.RegularExpressions.Regex.IsMatch(sgt, "^\d{3}$") Then
                                        det("licTypeCode") = sgt
                                    ElseIf System.Text.RegularExpressions.Regex.IsMatch(sgt, "[\u4e00-\u9fa5]") Then
                                        det("licTypeName") = sgt
                                    ElseIf sgt.Length >= 6 Then
                                        det("licenceNo") = sgt
                                    End If
                                Next
                                arr.Add(det)
                            Next
                        End If
                        ' 注入 gNo/cusCiqNo
                        ' 仅当本行已有 gNo/cusCiqNo 时才注入（不为订单行额外加列）
                        Dim gn As JToken = jo3.SelectToken("gNo")
                        Dim ha As JToken = jo3.SelectToken("cusCiqNo")
                        ' Each entry receives the row's gNo and cusCiqNo as strings, overwriting
                        ' values the entry carried. A row with neither key adds nothing here, and
                        ' the default-filling loop below then sets both to "".
                        If gn IsNot Nothing OrElse ha IsNot Nothing Then
                            For Each jt3 As JToken In arr
                                ' Entries must be objects. A JSON array holding anything else
                                ' makes this cast throw, and the catch below then ends the whole
                                ' pass, so later rows stay unconverted.
                                Dim lo As JObject = CType(jt3, JObject)
                                If gn IsNot Nothing Then lo("gNo") = gn.ToString()
                                If ha IsNot Nothing Then lo("cusCiqNo") = ha.ToString()
                            Next
                        End If
                        ' 补齐缺失字段：licTypeName/licTypeCodeName 相互同步（避免一边留空一边有值）
                        For Each jt4 As JToken In arr
                            Dim lo As JObject = CType(jt4, JObject)
                            Dim vtc As JToken = lo("licTypeName")
                            Dim vcn As JToken = lo("licTypeCodeName")
                            ' The two type-name keys mirror each other. Whichever is missing or
                            ' empty takes the other's value, so an entry with only licTypeName "X"
                            ' ends with licTypeCodeName "X" too; when both are set, both are kept.
                            If (vcn Is Nothing OrElse String.IsNullOrEmpty(vcn.ToString())) AndAlso vtc IsNot Nothing AndAlso Not String.IsNullOrEmpty(vtc.ToString()) Then
                                lo("licTypeCodeName") = vtc.ToString()
                            End If
                            If (vtc Is Nothing OrElse String.IsNullOrEmpty(vtc.ToString())) AndAlso vcn IsNot Nothing AndAlso Not String.IsNullOrEmpty(vcn.ToString()) Then
                                lo("licTypeName") = vcn.ToString()
                            End If
                            ' Only missing keys get "", so existing values, including the
                            ' just-injected gNo and cusCiqNo, are kept.
                            For Each fk In {"tableFlag", "measUnitCode", "licWrtofUnit", "licWrtofUnitName", "licWrtofDetailNo", "licWrtofQty", "licProduceDate", "goodsLimitSeqNo", "cusCiqNo", "gNo"}
                                If lo(fk) Is Nothing Then lo(fk) = ""
                            Next
                        Next
                        ' 字符串化写回
                        jo3("preDecCiqGoodsLimit") = arr.ToString(Formatting.None)
                        ' The array was written back as compact JSON text, not as a nested array,
                        ' so the column still holds a string; goodsTargetInput, by contrast, stays
                        ' an object.
                        DebugLog(String.Format("[ImportToTable] 产品资质反拆: {0}条/行(字符串化写回)", arr.Count))
                    Next
                    ' jsonData and _lastJson are refreshed even when no row changed. This text is
                    ' what the page script receives unless the XiangHui pass reserializes it.
                    jsonData = jroot.ToString(Formatting.None)
                    _lastJson = jsonData
                Catch exL As Exception
                    DebugLog("[WARN] preDecCiqGoodsLimit 反拆失败: " & exL.Message)
                End Try

                ' preDecCiqXiangHui：反拆为享惠 JObject 再序列化
                Try
                    Dim rows4 As IEnumerable(Of JToken)
                    If jroot.Type = JTokenType.Array Then
                        rows4 = CType(jroot, JArray)
                    Else
                        rows4 = New JToken() {jroot}
                    End If
                    Dim hasXhChanged As Boolean = False
                    For Each jt5 As JToken In rows4
                        If jt5.Type <> JTokenType.Object Then Continue For
                        Dim jo4 As JObject = CType(jt5, JObject)
                        Dim xhv As JToken = jo4.SelectToken("preDecCiqXiangHui")
                        If xhv Is Nothing OrElse xhv.Type <> JTokenType.String Then Continue For
                        ' Whitespace is trimmed, one pair of wrapping quotes is removed, and
                        ' escaped \" becomes plain ", so a quoted "{\"a\":\"1\"}" turns into
                        ' {"a":"1"} before parsing.
                        Dim xhs As String = xhv.ToString().Trim()
                        If xhs.StartsWith("""") AndAlso xhs.EndsWith("""") AndAlso xhs.Length >= 2 Then
                            xhs = xhs.Substring(1, xhs.Length - 2)
                        End If
                        xhs = xhs.Replace("\""", """").Trim()
                        Dim xhObj As New JObject
                        ' Even an empty value is replaced by the JSON text of an object with every
                        ' legacy field set to "", and the row counts as changed.
                        If xhs = "" Then
                            ' 空值：仅补齐字段
                        ElseIf xhs.StartsWith("{") Then
                            ' A value that starts with "{" but fails to parse keeps its original
                            ' string, and the row is not marked changed.
                            Try
                                xhObj = JObject.Parse(xhs)
                            Catch ex As Exception
                                DebugLog("[WARN] 享惠JSON解析失败，保留原串: " & ex.Message)
                                Continue For
                            End Try
                        ElseIf IsPopupPositional(xhs, XIANGHUI_POS_FIELDS.Length) Then
                            Dim d3 As Dictionary(Of String, String) = DecodePopupPositional(xhs, XIANGHUI_POS_FIELDS)
                            For Each kv3 In d3
                                xhObj(kv3.Key) = kv3.Value
                            Next
                        ElseIf xhs.Contains("=") AndAlso xhs.Contains("|") Then
                            For Each par3 As String In xhs.Split("|"c)
                                Dim eq2 As Integer = par3.IndexOf("="c)
                                If eq2 > 0 Then xhObj(par3.Substring(0, eq2).Trim()) = par3.Substring(eq2 + 1)
                            Next
                        Else
                            ' The comma form maps values by position onto the keys from
                            ' GetXiangHuiKeys. Missing trailing values become "" and extra ones
                            ' are ignored, so with three keys "a, b" gives "a", "b" and "".
                            ' Without a key list the row keeps its original string.
                            Dim keys As String() = GetXiangHuiKeys()
                            If keys Is Nothing Then
                                DebugLog("[WARN] 享惠字段为旧逗号格式且无法取得键序，保留原串")
                                Continue For
                            End If
                            Dim parts As String() = xhs.Split(","c)
                            For m2 As Integer = 0 To keys.Length - 1
                                xhObj(keys(m2)) = If(m2 < parts.Length, parts(m2).Trim(), "")
                            Next
                        End If
                        ' Parsed JSON keeps all of its own keys and values; only the legacy names
                        ' it lacks are added, as "".
                        For Each xk In XIANGHUI_FIELDS_LEGACY
                            If xhObj(xk) Is Nothing Then xhObj(xk) = ""
                        Next
                        jo4("preDecCiqXiangHui") = xhObj.ToString(Formatting.None)
                        hasXhChanged = True
                    Next
                    ' jroot was already edited in place, and reserializing here makes jsonData
                    ' carry the rebuilt strings.
                    If hasXhChanged Then
                        jsonData = jroot.ToString(Formatting.None)
                        _lastJson = jsonData
                        DebugLog("[ImportToTable] 享惠字段反拆完成")
                    End If
                Catch exX As Exception
                    DebugLog("[WARN] preDecCiqXiangHui 反拆失败: " & exX.Message)
                End Try

                ' The mapping is spliced into the script as JavaScript source, not as a quoted
                ' string, so SerializeVBAData's output has to be a valid JavaScript expression.
                ' Without a mapping, the literal null skips the renaming step.
                Dim mappingJS As String = "null"
                If keyMapping IsNot Nothing Then
                    mappingJS = SerializeVBAData(keyMapping)
                End If

                ' The position spec is normalized to one string, where empty means no insertion
                ' position, so the page script gets a single format.
                Dim idxStr As String = ""
                If insertIndex IsNot Nothing Then
                    If TypeOf insertIndex Is String Then
                        ' 可以是 "3", "-1", "4:5", "2,4,6", "2，4，6", "当前", "当前项", "最后", "尾项" 等
                        idxStr = CStr(insertIndex).Trim()
                    ElseIf TypeOf insertIndex Is Integer OrElse TypeOf insertIndex Is Long OrElse TypeOf insertIndex Is Short Then
                        ' An integer 0 means no position and falls back to append or load. The
                        ' string "0", by contrast, reaches the script and inserts at the top. A
                        ' Long outside Integer range makes CInt throw, and the method returns 0.
                        Dim idxInt As Integer = CInt(insertIndex)
                        If idxInt <> 0 Then idxStr = idxInt.ToString()
                    ElseIf TypeOf insertIndex Is Array Then
                        ' Array elements are joined with commas and Nothing elements are skipped,
                        ' so {2, 4} becomes "2,4" and inserts one row at each position.
                        Dim idxArr As Array = CType(insertIndex, Array)
                        Dim parts As New List(Of String)
                        For i As Integer = 0 To idxArr.Length - 1
                            If idxArr.GetValue(i) IsNot Nothing Then parts.Add(idxArr.GetValue(i).ToString())
                        Next
                        idxStr = String.Join(",", parts)
                    ElseIf TypeOf insertIndex Is ListCOM.ListCOM Then
                        ' ListCOM：1 基集合，逐项读取
                        Dim lc As ListCOM.ListCOM = CType(insertIndex, ListCOM.ListCOM)
                        Dim parts As New List(Of String)
                        Dim cnt As Integer = lc.Count
                        ' ListCOM items are read from index 1 through Count and joined the same
                        ' way as an array.
                        For i As Integer = 1 To cnt
                            If lc.Item(i) IsNot Nothing Then parts.Add(lc.Item(i).ToString())
                        Next
                        idxStr = String.Join(",", parts)
                    Else
                        idxStr = insertIndex.ToString().Trim()
                    End If
                End If

                ' "load" replaces the table's current rows and "append" adds after them; both are
                ' bypassed when the position spec yields at least one index.
                Dim methodName As String = If(append, "append", "load")
                DebugLog(String.Format("[ImportToTable] 开始导入，方法={0}, 插入索引={1}, 目标={2}", methodName, idxStr, tableSelector))

                Dim js As New StringBuilder
                js.AppendLine("(function(){ try {")
                ' The JSON is passed through EscapeJsString and embedded in a single-quoted
                ' literal, then parsed again in the page.
                js.AppendLine("  var data = JSON.parse('" & EscapeJsString(jsonData) & "');")
                js.AppendLine("  if (!Array.isArray(data)) data = [data];")
                js.AppendLine("  var mapping = " & mappingJS & ";")
                js.AppendLine("  var selector = '" & EscapeJsString(tableSelector) & "';")
                js.AppendLine("  var insertIdxStr = '" & EscapeJsString(idxStr) & "';")
                ' 插入位置解析函数（支持 "3", "-1", "4:5", "2,4,6", "2，4，6", "当前", "当前项", "最后" 等）
                js.AppendLine("  function parseInsertIndices(spec, totalRows, currentRow) {")
                ' Returns null for an empty spec, otherwise a pair of the index list (or null) and
                ' whether a keyword was seen. Numbers are 1-based, negatives count back from the
                ' end with -1 meaning after the last row, and 0 stays 0. With 5 rows, "3" gives 2,
                ' "-1" gives 5, "-2" gives 4, "2:4" gives 1,2,3 and "4:2" gives 3,2,1. Half-width
                ' and full-width commas and colons both separate.
                js.AppendLine("    if (!spec || typeof spec !== 'string' || spec.trim() === '') return null;")
                js.AppendLine("    var result = []; var hadKeyword = false;")
                js.AppendLine("    var segs = spec.split(/[,，]/);")
                js.AppendLine("    for (var i = 0; i < segs.length; i++) {")
                js.AppendLine("      var seg = segs[i].trim(); if (!seg) continue;")
                js.AppendLine("      var low = seg.toLowerCase();")
                ' The current-row keywords resolve to findCurrentRow's result. With no selected
                ' row they only warn, so a spec holding just that keyword yields null and the
                ' import falls back to append or load. The last-row keywords resolve to totalRows,
                ' after the final row.
                js.AppendLine("      if (low === 'current' || seg === '当前' || seg === '当前项' || seg === '选中') {")
                js.AppendLine("        hadKeyword = true;")
                js.AppendLine("        if (currentRow >= 0) result.push(currentRow);")
                js.AppendLine("        else console.warn('[parseInsertIndices] 当前项关键字未匹配选中行');")
                js.AppendLine("      } else if (low === 'last' || seg === '最后' || seg === '尾项') {")
                js.AppendLine("        hadKeyword = true; result.push(totalRows);")
                js.AppendLine("      } else if (seg.indexOf(':') >= 0 || seg.indexOf('：') >= 0) {")
                js.AppendLine("        var parts = seg.split(/[:：]/);")
                js.AppendLine("        var s = parseInt(parts[0]); var e = parseInt(parts[1]);")
                js.AppendLine("        if (!isNaN(s) && !isNaN(e)) {")
                js.AppendLine("          if (s > 0) s = s - 1; else if (s < 0) s = totalRows + s + 1;")
                js.AppendLine("          if (e > 0) e = e - 1; else if (e < 0) e = totalRows + e + 1;")
                js.AppendLine("          var step = s <= e ? 1 : -1;")
                ' Ranges run in either direction, and converted indices below 0 are dropped, so
                ' "-9:2" in a 5-row table gives 0 and 1.
                js.AppendLine("          for (var k = s; step > 0 ? k <= e : k >= e; k += step) { if (k >= 0) result.push(k); }")
                js.AppendLine("        }")
                js.AppendLine("      } else {")
                js.AppendLine("        var n = parseInt(seg);")
                js.AppendLine("        if (!isNaN(n)) {")
                js.AppendLine("          if (n > 0) n = n - 1; else if (n < 0) n = totalRows + n + 1;")
                js.AppendLine("          if (n >= 0) result.push(n);")
                js.AppendLine("        }")
                js.AppendLine("      }")
                js.AppendLine("    }")
                js.AppendLine("    return [result.length > 0 ? result : null, hadKeyword];")
                js.AppendLine("  }")
                ' findCurrentRow：多渠道检测当前选中行（selected/active 等 class、bootstrapTable getSelections、勾选框、data-checked/data-selected 属性）
                js.AppendLine("  function findCurrentRow($tbl) {")
                ' The first channel that finds a row wins, and within a channel the earliest row
                ' does. -1 means none was found. Class, checkbox and attribute checks count tbody
                ' tr elements, while the selection check uses the position in getData.
                js.AppendLine("    var cr = -1;")
                js.AppendLine("    $tbl.find('tbody tr').each(function(idx) {")
                js.AppendLine("      if (cr < 0) { if ($(this).is('.selected,.active,.success,.warning,.info,.table-active,.bg-primary,.bg-info')) cr = idx; }")
                js.AppendLine("    });")
                js.AppendLine("    if (cr >= 0) return cr;")
                js.AppendLine("    try {")
                js.AppendLine("      var selRows = $tbl.bootstrapTable('getSelections');")
                js.AppendLine("      if (selRows && selRows.length > 0) {")
                js.AppendLine("        var allData = $tbl.bootstrapTable('getData') || [];")
                js.AppendLine("        for (var i = 0; i < allData.length; i++) { if (allData[i] === selRows[0]) { cr = i; break; } }")
                js.AppendLine("      }")
                js.AppendLine("    } catch(e) {}")
                js.AppendLine("    if (cr >= 0) return cr;")
                js.AppendLine("    $tbl.find('tbody tr').each(function(idx) {")
                js.AppendLine("      if (cr < 0) { var $chk = $(this).find('input[type=checkbox]:checked, input[type=radio]:checked'); if ($chk.length > 0) cr = idx; }")
                js.AppendLine("    });")
                js.AppendLine("    if (cr >= 0) return cr;")
                js.AppendLine("    $tbl.find('tbody tr').each(function(idx) {")
                js.AppendLine("      if (cr < 0) { if ($(this).attr('data-checked') === 'true' || $(this).attr('data-selected') === 'true') cr = idx; }")
                js.AppendLine("    });")
                js.AppendLine("    return cr;")
                js.AppendLine("  }")
                ' 重置序号列：按字段名或列标题识别序号列，按渲染顺序逐行重置
                js.AppendLine("  var SEQ_FIELDS = ['序号','gNo','itemNo','sortNo','sortId','rowNumber','rowNum'];")
                js.AppendLine("  var SEQ_TITLES = ['序号','项号','#'];")
                js.AppendLine("  function renumberRows($tbl) {")
                js.AppendLine("    try {")
                js.AppendLine("      var isBs = false;")
                js.AppendLine("      try { isBs = !!($tbl.data('bootstrap.table')); } catch(e) {}")
                ' For Bootstrap Table the row data is rewritten and reloaded only when some number
                ' actually changed. For a plain table, the cell at the header's column index is
                ' overwritten in each tbody row, which relies on cells lining up with header
                ' columns.
                js.AppendLine("      if (isBs) {")
                js.AppendLine("        var cols = [];")
                js.AppendLine("        try { cols = $tbl.bootstrapTable('getOptions').columns[0] || []; } catch(e) {}")
                js.AppendLine("        var seqField = null;")
                js.AppendLine("        for (var i = 0; i < cols.length; i++) {")
                js.AppendLine("          var f = cols[i].field || ''; var t = (cols[i].title || '').trim();")
                js.AppendLine("          if (SEQ_FIELDS.indexOf(f) >= 0 || SEQ_TITLES.indexOf(t) >= 0) { seqField = f; break; }")
                js.AppendLine("        }")
                js.AppendLine("        if (!seqField) return;")
                js.AppendLine("        var allRows = $tbl.bootstrapTable('getData') || [];")
                js.AppendLine("        var changed = false;")
                js.AppendLine("        for (var i = 0; i < allRows.length; i++) {")
                js.AppendLine("          var newVal = String(i + 1);")
                js.AppendLine("          if (String(allRows[i][seqField] || '') !== newVal) { allRows[i][seqField] = newVal; changed = true; }")
                js.AppendLine("        }")
                js.AppendLine("        if (changed) {")
                js.AppendLine("          $tbl.bootstrapTable('load', allRows);")
                js.AppendLine("          try { $tbl.bootstrapTable('resetView'); } catch(e) {}")
                js.AppendLine("        }")
                js.AppendLine("      } else {")
                js.AppendLine("        var ths = $tbl[0].querySelectorAll('thead tr:first-child th, thead tr:first-child td');")
                js.AppendLine("        var seqIdx = -1;")
                js.AppendLine("        for (var i = 0; i < ths.length; i++) {")
                js.AppendLine("          var f = ths[i].getAttribute('data-field') || ''; var t = (ths[i].textContent || '').trim();")
                js.AppendLine("          if (SEQ_FIELDS.indexOf(f) >= 0 || SEQ_TITLES.indexOf(t) >= 0) { seqIdx = i; break; }")
                js.AppendLine("        }")
                js.AppendLine("        if (seqIdx < 0) return;")
                js.AppendLine("        var tb = $tbl[0].querySelector('tbody'); if (!tb) return;")
                js.AppendLine("        for (var i = 0; i < tb.rows.length; i++) {")
                js.AppendLine("          var cell = tb.rows[i].cells[seqIdx]; if (cell) cell.textContent = String(i + 1);")
                js.AppendLine("        }")
                js.AppendLine("      }")
                js.AppendLine("    } catch(e) { console.warn('[renumberRows] 重置序号失败:', e); }")
                js.AppendLine("  }")
                ' Keys not in the mapping keep their names. If two keys map to the same new name,
                ' the one enumerated later wins.
                js.AppendLine("  if (mapping && mapping !== null) {")
                js.AppendLine("    data = data.map(function(row) {")
                js.AppendLine("      var newRow = {};")
                js.AppendLine("      for (var key in row) { var newKey = mapping[key] || key; newRow[newKey] = row[key]; }")
                js.AppendLine("      return newRow;")
                js.AppendLine("    });")
                js.AppendLine("  }")
                js.AppendLine("  var $table;")
                ' tableSelector 为空时自动寻找表格
                js.AppendLine("  if (selector) { $table = $(selector).first(); }")
                js.AppendLine("  else {")
                js.AppendLine("    $table = $('table[data-toggle=""table""]').first();")
                js.AppendLine("    if (!$table.length) $table = $('.bootstrap-table table').first();")
                js.AppendLine("    if (!$table.length) $table = $('table.table').first();")
                js.AppendLine("  }")
                js.AppendLine("  if (!$table.length) { console.error('[ImportToTable] 未找到表格: ' + selector); return 0; }")
                js.AppendLine("  var isBsTable = false;")
                ' A table counts as Bootstrap Table only when jQuery data holds its
                ' 'bootstrap.table' instance; otherwise the native DOM path below builds the rows
                ' directly.
                js.AppendLine("  try { isBsTable = !!$table.data('bootstrap.table'); } catch(e) {}")
                ' ===== Bootstrap Table 路径 =====
                js.AppendLine("  if (isBsTable) {")
                js.AppendLine("    var bsTable = $table.data('bootstrap.table');")
                js.AppendLine("    if (!bsTable && !$table.bootstrapTable) { console.error('[ImportToTable] 表格未初始化Bootstrap Table'); return 0; }")
                ' Bootstrap Table：按表格定义的列排列行数据（其余键保留在后）
                js.AppendLine("    var validFields = [];")
                js.AppendLine("    try {")
                js.AppendLine("      var opts = $table.bootstrapTable('getOptions');")
                js.AppendLine("      if (opts && opts.columns && opts.columns[0]) {")
                js.AppendLine("        opts.columns[0].forEach(function(c){ if (c.field && c.field !== 'bs-checkbox' && c.field !== '0') validFields.push(c.field); });")
                js.AppendLine("      }")
                js.AppendLine("    } catch(e) {}")
                js.AppendLine("    if (validFields.length === 0) {")
                js.AppendLine("      $table[0].querySelectorAll('thead th[data-field]').forEach(function(th){")
                js.AppendLine("        var f = th.getAttribute('data-field');")
                js.AppendLine("        if (f && f !== 'bs-checkbox' && f !== '0') validFields.push(f);")
                js.AppendLine("      });")
                js.AppendLine("    }")
                js.AppendLine("    if (validFields.length > 0) {")
                js.AppendLine("      data = data.map(function(row){")
                js.AppendLine("        var clean = {};")
                js.AppendLine("        validFields.forEach(function(f){ if (row.hasOwnProperty(f)) clean[f] = row[f]; });")
                js.AppendLine("        for (var k in row) { if (!clean.hasOwnProperty(k)) clean[k] = row[k]; }")
                js.AppendLine("        return clean;")
                js.AppendLine("      });")
                js.AppendLine("    }")
                ' 补齐行数据中缺失的键：以首行为模板，copyKeys 取首行的值，其余置空
                js.AppendLine("    try {")
                js.AppendLine("      var allDataTpl = $table.bootstrapTable('getData') || [];")
                js.AppendLine("      if (allDataTpl.length > 0) {")
                js.AppendLine("        var tplRow = allDataTpl[0];")
                js.AppendLine("        var copyKeys = ['cusCiqNo','cusIEFlag','tableFlag','source','type'];")
                js.AppendLine("        data = data.map(function(row){")
                js.AppendLine("          for (var k in tplRow) {")
                js.AppendLine("            if (!row.hasOwnProperty(k)) {")
                js.AppendLine("              if (copyKeys.indexOf(k) >= 0) { row[k] = (tplRow[k] === null || tplRow[k] === undefined) ? '' : tplRow[k]; }")
                js.AppendLine("              else { row[k] = ''; }")
                js.AppendLine("            }")
                js.AppendLine("          }")
                js.AppendLine("          return row;")
                js.AppendLine("        });")
                js.AppendLine("      }")
                js.AppendLine("    } catch(tplErr) { console.warn('[ImportToTable] 键模板补齐失败:', tplErr); }")
                ' 指定插入位置时用 insertRow 按目标位置依次插入
                js.AppendLine("    var bsTotalRows = 0;")
                js.AppendLine("    try { bsTotalRows = $table.bootstrapTable('getData').length; } catch(e) {}")
                js.AppendLine("    var bsInsSpec = parseInsertIndices(insertIdxStr, bsTotalRows, findCurrentRow($table));")
                js.AppendLine("    var bsIdxList = bsInsSpec ? bsInsSpec[0] : null;")
                js.AppendLine("    if (bsIdxList) {")
                ' One position inserts all rows in order as a block starting there, clamped to the
                ' row count so an oversized index appends. Several positions insert one row each,
                ' cycling through data by r % data.length, so extra positions reuse rows and extra
                ' rows are dropped.
                js.AppendLine("      if (bsIdxList.length === 1) {")
                js.AppendLine("        var pos = Math.min(bsIdxList[0], bsTotalRows);")
                js.AppendLine("        for (var r = 0; r < data.length; r++) { $table.bootstrapTable('insertRow', { index: pos + r, row: data[r] }); }")
                js.AppendLine("        renumberRows($table); return data.length;")
                js.AppendLine("      } else {")
                js.AppendLine("        var pairs = [];")
                js.AppendLine("        for (var r = 0; r < bsIdxList.length; r++) { pairs.push({ pos: Math.min(bsIdxList[r], bsTotalRows), row: data[r % data.length] }); }")
                ' Inserting from the highest position down keeps lower target indices valid. With
                ' positions 1 and 3 and rows A, B in a 5-row table, B goes in at 3 first and then
                ' A at 1, so each lands before the row originally at that index.
                js.AppendLine("        pairs.sort(function(a, b) { return b.pos - a.pos; });")
                js.AppendLine("        for (var i = 0; i < pairs.length; i++) { $table.bootstrapTable('insertRow', { index: pairs[i].pos, row: pairs[i].row }); }")
                js.AppendLine("        renumberRows($table); return pairs.length;")
                js.AppendLine("      }")
                js.AppendLine("    }")
                ' methodName is baked into the script as a literal, so the load/append choice is
                ' fixed when the script is built.
                js.AppendLine("    if ('" & methodName & "' === 'load') { $table.bootstrapTable('load', data); } else { $table.bootstrapTable('append', data); }")
                js.AppendLine("    try { $table.bootstrapTable('refresh'); } catch(e) {}")
                js.AppendLine("    renumberRows($table);")
                ' 值同步：将行数据写回行内输入框并触发 change 事件
                js.AppendLine("    try {")
                ' Each row's values are pushed into inputs in the matching rendered row whose id
                ' or name equals the key, and change fires only when the value differs. Objects
                ' are written as JSON text, and falsy values such as 0 or null as empty. getData
                ' order is paired with tbody tr order, and any error here is swallowed without
                ' changing the return value.
                js.AppendLine("      var rows = $table.bootstrapTable('getData');")
                js.AppendLine("      rows.forEach(function(row, idx) {")
                js.AppendLine("        var $tr = $table.find('tbody tr').eq(idx);")
                js.AppendLine("        if (!$tr.length) return;")
                js.AppendLine("        for (var k in row) {")
                js.AppendLine("          var $inp = $tr.find('#' + k + ', [name=""' + k + '""]');")
                js.AppendLine("          if ($inp.length && $inp.is('input')) {")
                js.AppendLine("            var v = row[k];")
                js.AppendLine("            var sv = (v !== null && typeof v === 'object') ? JSON.stringify(v) : String(v || """");")
                js.AppendLine("            if ($inp.val() !== sv) { $inp.val(sv); $inp[0].dispatchEvent(new Event('change', { bubbles: true })); }")
                js.AppendLine("          }")
                js.AppendLine("        }")
                js.AppendLine("      });")
                js.AppendLine("    } catch(syncErr) {}")
                js.AppendLine("    return data.length;")
                js.AppendLine("  } else {")
                ' ===== 原生表格路径 =====
                js.AppendLine("    var table = $table[0];")
                js.AppendLine("    var tbody = table.querySelector('tbody');")
                ' A table without a tbody gets one, so rows always go into a tbody.
                js.AppendLine("    if (!tbody) { tbody = document.createElement('tbody'); table.appendChild(tbody); }")
                ' Only the first thead row defines columns. A header without data-field is keyed
                ' 'col_' plus its index, so such a column fills only from a key equal to that name
                ' or to the header text.
                js.AppendLine("    var headers = [];")
                js.AppendLine("    var thead = table.querySelector('thead');")
                js.AppendLine("    if (thead) {")
                js.AppendLine("      var ths = thead.querySelectorAll('tr:first-child th, tr:first-child td');")
                js.AppendLine("      for (var i = 0; i < ths.length; i++) {")
                js.AppendLine("        headers.push({ idx: i, field: ths[i].getAttribute('data-field') || ('col_' + i), title: (ths[i].textContent || '').trim() });")
                js.AppendLine("      }")
                js.AppendLine("    }")
                ' 原生表格：按表头定义的列排列行数据（保留非表头字段避免丢失数据）
                js.AppendLine("    if (headers.length > 0) {")
                js.AppendLine("      var nativeValidFields = headers.map(function(h){ return h.field; });")
                js.AppendLine("      data = data.map(function(row){")
                js.AppendLine("        var clean = {};")
                js.AppendLine("        nativeValidFields.forEach(function(f){ if (row.hasOwnProperty(f)) clean[f] = row[f]; });")
                js.AppendLine("        for (var k in row) { if (row.hasOwnProperty(k) && nativeValidFields.indexOf(k) === -1) { clean[k] = row[k]; } }")
                js.AppendLine("        return clean;")
                js.AppendLine("      });")
                js.AppendLine("    }")
                ' Positions are resolved against the tbody length before anything is inserted.
                js.AppendLine("    var nativeTotalRows = tbody.rows.length;")
                js.AppendLine("    var nativeInsSpec = parseInsertIndices(insertIdxStr, nativeTotalRows, findCurrentRow($table));")
                js.AppendLine("    var nativeIdxList = nativeInsSpec ? nativeInsSpec[0] : null;")
                js.AppendLine("    if (nativeIdxList) {")
                ' Each cell is looked up by exact field key, then exact header text, then either
                ' one compared case-insensitively; a missing value gives an empty cell. Without
                ' headers, one cell is made per key in enumeration order, with falsy values
                ' written as ''.
                js.AppendLine("      var fillNativeRow = function(tr, rowData) {")
                js.AppendLine("        if (headers.length > 0) {")
                js.AppendLine("          for (var c = 0; c < headers.length; c++) {")
                js.AppendLine("            var td = tr.insertCell();")
                js.AppendLine("            var field = headers[c].field; var title = headers[c].title;")
                js.AppendLine("            var val = rowData[field];")
                js.AppendLine("            if (val === undefined) val = rowData[title];")
                js.AppendLine("            if (val === undefined) {")
                js.AppendLine("              for (var k in rowData) {")
                js.AppendLine("                if (k.toLowerCase() === field.toLowerCase() || k.toLowerCase() === title.toLowerCase()) { val = rowData[k]; break; }")
                js.AppendLine("              }")
                js.AppendLine("            }")
                js.AppendLine("            td.textContent = (val === null || val === undefined) ? '' : String(val);")
                js.AppendLine("          }")
                js.AppendLine("        } else {")
                js.AppendLine("          for (var key in rowData) { var td = tr.insertCell(); td.textContent = String(rowData[key] || ''); }")
                js.AppendLine("        }")
                js.AppendLine("      };")
                js.AppendLine("      if (nativeIdxList.length === 1) {")
                js.AppendLine("        var startPos = Math.min(nativeIdxList[0], nativeTotalRows);")
                js.AppendLine("        for (var r = 0; r < data.length; r++) {")
                ' Each insert point is clamped again to the current row count, so a block that
                ' runs past the end keeps appending in order.
                js.AppendLine("          var pos = Math.min(startPos + r, tbody.rows.length);")
                js.AppendLine("          var tr = tbody.insertRow(pos);")
                js.AppendLine("          fillNativeRow(tr, data[r]);")
                js.AppendLine("        }")
                js.AppendLine("        renumberRows($table); return data.length;")
                js.AppendLine("      } else {")
                js.AppendLine("        var nativePairs = [];")
                js.AppendLine("        for (var r = 0; r < nativeIdxList.length; r++) { nativePairs.push({ pos: Math.min(nativeIdxList[r], nativeTotalRows), row: data[r % data.length] }); }")
                ' As in the Bootstrap path, descending positions keep lower target indices valid,
                ' and the count returned is the number of positions, not of data rows.
                js.AppendLine("        nativePairs.sort(function(a, b) { return b.pos - a.pos; });")
                js.AppendLine("        for (var i = 0; i < nativePairs.length; i++) { var tr = tbody.insertRow(nativePairs[i].pos); fillNativeRow(tr, nativePairs[i].row); }")
                js.AppendLine("        renumberRows($table); return nativePairs.length;")
                js.AppendLine("      }")
                js.AppendLine("    }")
                js.AppendLine("    if ('" & methodName & "' === 'load') {")
                js.AppendLine("      var oldRows = tbody.querySelectorAll('tr');")
                ' Rows are deleted from the end so the remaining indices stay valid during the
                ' loop.
                js.AppendLine("      for (var i = oldRows.length - 1; i >= 0; i--) { tbody.deleteRow(i); }")
                js.AppendLine("    }")
                ' Appended rows use the same cell lookup as fillNativeRow; changing one without
                ' the other makes inserted and appended rows differ.
                js.AppendLine("    for (var r = 0; r < data.length; r++) {")
                js.AppendLine("      var rowData = data[r];")
                js.AppendLine("      var tr = tbody.insertRow();")
                js.AppendLine("      if (headers.length > 0) {")
                js.AppendLine("        for (var c = 0; c < headers.length; c++) {")
                js.AppendLine("          var td = tr.insertCell();")
                js.AppendLine("          var field = headers[c].field; var title = headers[c].title;")
                js.AppendLine("          var val = rowData[field];")
                js.AppendLine("          if (val === undefined) val = rowData[title];")
                js.AppendLine("          if (val === undefined) {")
                js.AppendLine("            for (var k in rowData) {")
                js.AppendLine("              if (k.toLowerCase() === field.toLowerCase() || k.toLowerCase() === title.toLowerCase()) { val = rowData[k]; break; }")
                js.AppendLine("            }")
                js.AppendLine("          }")
                js.AppendLine("          td.textContent = (val === null || val === undefined) ? '' : String(val);")
                js.AppendLine("        }")
                js.AppendLine("      } else {")
                js.AppendLine("        for (var key in rowData) { var td = tr.insertCell(); td.textContent = String(rowData[key] || ''); }")
                js.AppendLine("      }")
                js.AppendLine("    }")
                js.AppendLine("    renumberRows($table);")
                js.AppendLine("    return data.length;")
                js.AppendLine("  }")
                ' A script error returns a string starting with __JSERR__ instead of a number, and
                ' the VB side checks for that prefix below.
                js.AppendLine("  } catch(e) { console.error('[ImportToTable] 错误:', e); return '__JSERR__:' + e.message; }")
                js.AppendLine("})()")

                Dim jsStr = js.ToString()
                Dim result As String
                ' With _currentFrameSelector set, the script is first passed through
                ' BuildScriptWithFrameContext; otherwise it runs as built.
                If Not String.IsNullOrEmpty(_currentFrameSelector) Then
                    result = ExecuteScript(BuildScriptWithFrameContext(jsStr, False), Nothing, 15000, False)
                Else
                    result = ExecuteScript(jsStr, Nothing, 15000, False)
                End If

                ' An empty or "0" result is only recorded in _pubInfo and logged, then parses to 0
                ' below. Only the __JSERR__ case returns early, and any other non-numeric text
                ' also ends as 0 through TryParse.
                If String.IsNullOrEmpty(result) Then
                    _pubInfo = "[ImportToTable] 脚本无返回（执行层失败），jsonData长度=" & jsonData.Length
                    DebugLog(_pubInfo)
                ElseIf result.StartsWith("__JSERR__") Then
                    _pubInfo = "[ImportToTable] JS执行失败: " & result
                    DebugLog(_pubInfo)
                    Return 0
                ElseIf result = "0" Then
                    _pubInfo = "[ImportToTable] 脚本返回0（未找到表格或数据为空），jsonData前80字符: " & jsonData.Substring(0, Math.Min(80, jsonData.Length))
                    DebugLog(_pubInfo)
                End If

                Dim importedCount As Integer = 0
                Integer.TryParse(result, importedCount)
                DebugLog(String.Format("[ImportToTable] 完成，导入行数: {0}", importedCount))
                Return importedCount

            Catch ex As Exception
                DebugLog("[ImportToTable] 异常: " & ex.Message)
                Return 0
            End Try
        End Function

    End Class
End Namespace
