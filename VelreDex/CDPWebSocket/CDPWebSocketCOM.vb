' Turns HTML tables on the current page into JSON and reshapes that JSON for callers. It also
' polls a table until a JSONPath query matches, reads per-row text through CSS selectors, and
' writes values into form elements from a selector-to-value map. SerializeTable is the hub: the
' ToObj, ToList, ToDataframeCOM and ToJsonArray wrappers, and the wait-for-text poller, all call
' it and then convert or query its string result. When _currentFrameSelector is set, the injected
' scripts are pointed at a frame rather than the top document. ExtractRowsTextDic feeds
' ExtractRowsText, which feeds ExtractRowsTextCore.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Inherits Object
    Implements ICDPWebSocket
    
    
    ''' <summary>
    ''' Builds a CSS selector and a field list, runs a generated script against the page, and
    ''' post-processes the JSON it returns. The trailing parameters with descriptive suffixes are
    ''' not read in this body; only the leading ones shape the selector, fields, mode, row choice
    ''' and pre-wait.
    ''' </summary>
    Public Function SerializeTable(Optional ByVal baseSelector As String = SW_TRV_TABLE_SEL, Optional ByVal searchText As String = "", Optional ByVal part As String = "body", Optional ByVal fieldList As String = "", Optional ByVal useDisplayTitle As Boolean = False, Optional ByVal mode As Object = "alldata", Optional ByVal No2 As Integer = 1, Optional ByVal waitS As Single = 0.0!, Optional ByVal baseSelector_当前列表1税费单列表2 As String = "", Optional ByVal No2_所有行1选中行2 As String = "", Optional ByVal mode_visible0_alldom1_alldata2 As String = "", Optional ByVal part_header_body_all As String = "") As String Implements ICDPWebSocket.SerializeTable
        ' A fieldList made of a single double-quote character is treated as no field list at all.
        If (fieldList = """") Then
            fieldList = ""
        End If
        ' A numeric baseSelector chooses a preset: 1 is the default table selector and 2 is the
        ' active-panel table selector. Any other numeric text is left unchanged and used as a
        ' selector.
        If IsNumeric(baseSelector) Then
            Select Case CInt(baseSelector)
                Case 1
                    baseSelector = SW_TRV_TABLE_SEL
                Case 2
                    baseSelector = "div[class*='active'] table[id][style]"
            End Select
        End If
        ' ParseMode accepts mode as an Object, so a string such as "alldata" or some other value
        ' can be passed. The result later decides the "table" prefix and is passed to BuildJsCode.
        Dim exportMode As TableExportMode = ParseMode(mode)
        Dim selector As String = If(String.IsNullOrEmpty(baseSelector), SW_TRV_TABLE_SEL, baseSelector)
        If (searchText <> "") Then
            ' searchText narrows the match to tables that contain it somewhere inside. For
            ' example, "table" with "ABC" becomes "table:has(:contains(ABC))".
            selector = (selector + String.Format(":has(:contains({0}))", searchText))
        End If
        ' Single quotes are escaped with a backslash before the selector goes into the generated
        ' script. For example, [name='x'] becomes [name=\'x\'].
        selector = selector.Replace("'", "\'")
        Dim partLower As String = part.ToLower()
        Dim goodsTargetFieldsStr As String = String.Join(",", GOODS_TARGET_FIELDS)
        ' Each goodsTargetInput token is expanded in place with all GOODS_TARGET_FIELDS appended
        ' after it. For example, "a,goodsTargetInput" becomes "a,goodsTargetInput,<target
        ' fields>". If the replace fails, the list is kept as given.
        If (Not (String.IsNullOrEmpty(fieldList)) AndAlso fieldList.Contains("goodsTargetInput")) Then
            Try 
                fieldList = Replace(fieldList, "goodsTargetInput", ("goodsTargetInput," + goodsTargetFieldsStr))
            Catch ex As Exception
            End Try
        End If
        Dim fieldNames() As String = mJson.PlaceHolderFields(fieldList, True)
        Dim fieldNamesJson As String = JsonConvert.SerializeObject(fieldNames)
        ' Lower-cased so it reads as a JavaScript boolean literal, "true" or "false".
        Dim useDisplayTitleStr As String = useDisplayTitle.ToString().ToLower()
        ' In AllData mode, a selector that starts with an id gets "table" put in front. This
        ' happens after the :has suffix is added, so "#grid:has(...)" becomes
        ' "table#grid:has(...)".
        If (selector.StartsWith("#") AndAlso (exportMode = TableExportMode.AllData)) Then
            selector = ("table" + selector)
        End If
        PreWaitElement(selector, waitS)
        ' The frame flag is true only when a frame selector is set, and that selector is passed
        ' JSON-quoted so it can be embedded as a string. No2 is forwarded unchanged.
        Dim js As String = BuildJsCode(selector, partLower, fieldNamesJson, useDisplayTitleStr, exportMode, Not (String.IsNullOrEmpty(Me._currentFrameSelector)), JsonConvert.ToString(Me._currentFrameSelector), No2, "")
        Dim resultJson As String = ExecuteScript(js, Nothing, 15000, False)
        ' Post-processing runs only when the returned JSON mentions goodsTargetInput. If
        ' extraction throws, the unmodified script result is kept and is still flattened.
        If (Not (String.IsNullOrEmpty(resultJson)) AndAlso resultJson.Contains("goodsTargetInput")) Then
            Try 
                resultJson = mJson.CMAddExtractedFieldsAsJson(resultJson, goodsTargetFieldsStr, "goodsTargetInput", 3, ",", True, False)
            Catch ex As Exception
            End Try
            If Not (String.IsNullOrEmpty(resultJson)) Then
                FlattenTablePopupFields(resultJson)
            End If
        End If
        ' An empty script result is replaced by a fixed object with empty headers, empty rows, a
        ' total of 0 and an error message. Callers therefore always receive parseable JSON.
        Return If(String.IsNullOrEmpty(resultJson), "{""headers"":[],""rows"":[],""total"":0,""error"":""脚本返回空串""}", resultJson)
    End Function
    
    ''' <summary>
    ''' Clears a key=value summary field when none of its pairs carries a value. It expects a JSON
    ''' array of objects. Only string fields that contain "=" are examined. If any element is not an
    ''' object, or the text is not an array, the catch returns the input unchanged.
    ''' </summary>
    Private Function BlankKvStringToEmpty(ByVal json As String, ByVal fieldName As String) As String
        Try 
            Dim arr As JArray = JArray.Parse(json)
            For Each token As JObject In arr
                Dim val As JToken = token(fieldName)
                If val Is Nothing OrElse val.Type <> JTokenType.String Then
                    Continue For
                End If
                Dim s As String = val.ToString()
                If (Not s.Contains("=")) Then
                    Continue For
                End If
                Dim hasNonEmpty As Boolean = False
                ' Pairs are separated by "|". A pair counts only if its "=" is after position 0
                ' and its value is not blank. "a=|b= " has no such pair, so the field becomes "".
                ' "a=|b=1" has one, so it is kept. "=x" does not count because its "=" is at
                ' position 0.
                For Each part As String In s.Split("|"c)
                    Dim eq As Integer = part.IndexOf("="c)
                    If (eq > 0) AndAlso ((part.Substring((eq + 1)).Trim() <> "")) Then
                        hasNonEmpty = True
                        Exit For
                    End If
                Next
                If Not hasNonEmpty Then
                    token(fieldName) = ""
                End If
            Next
            ' The array is re-serialized without indentation, so the output can differ in
            ' whitespace from the input even when nothing was cleared.
            Return arr.ToString(Formatting.None)
        Catch ex As Exception
            Return json
        End Try
    End Function
    
    Public Function SerializeTableToObj(Optional ByVal baseSelector As String = SW_TRV_TABLE_SEL, Optional ByVal searchText As String = "", Optional ByVal part As String = "body", Optional ByVal fieldList As String = "", Optional ByVal useDisplayTitle As Boolean = False, Optional ByVal mode As Object = "alldata", Optional ByVal No As Integer = 2, Optional ByVal No2 As Integer = 1, Optional ByVal waitS As Single = 0.0!, Optional ByVal baseSelector_当前列表1税费单列表2 As String = "", Optional ByVal No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "", Optional ByVal No2_所有行1选中行2 As String = "", Optional ByVal mode_visible0_alldom1_alldata2 As String = "", Optional ByVal part_header_body_all As String = "") As Object Implements ICDPWebSocket.SerializeTableToObj
        ' Table JSON is fetched with the fixed value 1 in the No2 position. The wrapper's No then
        ' selects the output shape in mJson.ParseJson, using tab and CRLF as separators.
        Dim json As String = SerializeTable(baseSelector, searchText, part, fieldList, useDisplayTitle, mode, 1, waitS)
        Return mJson.ParseJson(json, "", No, False, vbTab, vbCrLf, "")
    End Function
    
    Public Function SerializeTableToList(Optional ByVal baseSelector As String = SW_TRV_TABLE_SEL, Optional ByVal searchText As String = "", Optional ByVal part As String = "body", Optional ByVal fieldList As String = "", Optional ByVal useDisplayTitle As Boolean = False, Optional ByVal mode As Object = "alldata", Optional ByVal No As Integer = 2, Optional ByVal No2 As Integer = 1, Optional ByVal waitS As Single = 0.0!, Optional ByVal baseSelector_当前列表1税费单列表2 As String = "", Optional ByVal No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "", Optional ByVal No2_所有行1选中行2 As String = "", Optional ByVal mode_visible0_alldom1_alldata2 As String = "", Optional ByVal part_header_body_all As String = "") As VelreDex.ListCOM.ListCOM Implements ICDPWebSocket.SerializeTableToList
        Dim json As String = SerializeTable(baseSelector, searchText, part, fieldList, useDisplayTitle, mode, 1, waitS)
        ' Loads the same table JSON into a ListCOM through mList.AddJSON.
        Return mList.AddJSON(json, False, False, False)
    End Function
    
    Public Function SerializeTableToDataframeCOM(Optional ByVal baseSelector As String = SW_TRV_TABLE_SEL, Optional ByVal searchText As String = "", Optional ByVal part As String = "body", Optional ByVal fieldList As String = "", Optional ByVal useDisplayTitle As Boolean = False, Optional ByVal mode As Object = "alldata", Optional ByVal No As Integer = 2, Optional ByVal No2 As Integer = 1, Optional ByVal waitS As Single = 0.0!, Optional ByVal baseSelector_当前列表1税费单列表2 As String = "", Optional ByVal No_对象0_一维数组1键一维数组11_二维数组2键值二维数组21_列嵌套数组3 As String = "", Optional ByVal No2_所有行1选中行2 As String = "", Optional ByVal mode_visible0_alldom1_alldata2 As String = "", Optional ByVal part_header_body_all As String = "") As VelreDex.DataFrameCOM.DataFrameCOM Implements ICDPWebSocket.SerializeTableToDataframeCOM
        Dim json As String = SerializeTable(baseSelector, searchText, part, fieldList, useDisplayTitle, mode, 1, waitS)
        ' The converter's result is cast with TryCast, so a result of any other type comes back as
        ' Nothing instead of throwing.
        Return TryCast(mJson.ToDataframeFromDictList(json), VelreDex.DataFrameCOM.DataFrameCOM)
    End Function
    
    ''' <summary>
    ''' Unlike the other wrappers, this one also forwards the list-type argument in the ninth
    ''' position of SerializeTable.
    ''' </summary>
    Public Function SerializeTableToJsonArray(Optional ByVal baseSelector As String = SW_TRV_TABLE_SEL, Optional ByVal searchText As String = "", Optional ByVal part As String = "body", Optional ByVal fieldList As String = "", Optional ByVal useDisplayTitle As Boolean = False, Optional ByVal mode As Object = "alldata", Optional ByVal waitS As Single = 0.0!, Optional ByVal baseSelector_当前列表1税费单列表2 As String = "") As VelreDex.JsonCOM.IJsonArray Implements ICDPWebSocket.SerializeTableToJsonArray
        Try 
            Dim json As String = SerializeTable(baseSelector, searchText, part, fieldList, useDisplayTitle, mode, 1, waitS, baseSelector_当前列表1税费单列表2)
            ' A blank result or "[]" gives a new empty array. Any exception is logged and also
            ' gives an empty array, so callers never receive Nothing from this method.
            If (String.IsNullOrWhiteSpace(json) OrElse (json = "[]")) Then
                Return New VelreDex.JsonCOM.JsonArray()
            End If
            Return mJson.ParseArray(json)
        Catch ex As Exception
            DebugLog(String.Format("SerializeTableToJsonArray 异常: {0}", ex.Message))
            Return New VelreDex.JsonCOM.JsonArray()
        End Try
    End Function
    
    ''' <summary>
    ''' Re-reads the table about every 200 ms until a JSONPath filter finds a match or waitS seconds
    ''' pass. It returns True on the first match and False on timeout or fatal error. If waitS is 0
    ''' or negative, the loop never runs and the result is False.
    ''' </summary>
    Public Function SerializeTableWaitText(Optional ByVal baseSelector As String = SW_TRV_TABLE_SEL, Optional ByVal searchText As String = "", Optional ByVal jsonPath As String = "$[?(@.arg0=='arg1')]", Optional ByVal field As String = "preNo", Optional ByVal waitText As String = "", Optional ByVal Slice As String = "*", Optional ByVal waitS As Single = 10.0!, Optional ByVal baseSelectorAlt As String = "") As Boolean Implements ICDPWebSocket.SerializeTableWaitText
        Dim sw As Stopwatch = Nothing
        ' A non-empty baseSelectorAlt replaces baseSelector completely.
        Dim selector As String = If(String.IsNullOrEmpty(baseSelectorAlt), baseSelector, baseSelectorAlt)
        Try 
            ' The template placeholders are filled with plain text replacement. With the defaults
            ' and waitText "X", the path becomes "$[?(@.preNo=='X')]".
            Dim finalJsonPath As String = jsonPath.Replace("arg0", field).Replace("arg1", waitText)
            sw = Stopwatch.StartNew()
            Dim listJson As String
            Dim result As String
            While (sw.Elapsed.TotalSeconds < waitS)
                Try 
                    ' Each poll uses SerializeTable's default wait of 0, so the waiting comes only
                    ' from this loop's sleeps.
                    listJson = SerializeTable(selector, searchText, "body", "", False, "alldata")
                    If String.IsNullOrEmpty(listJson) Then
                        System.Threading.Thread.Sleep(200)
                        Continue While
                    End If
                    ' An empty Slice, ":" or "*" means the whole result is searched. Otherwise the
                    ' slice is normalized first: "2" becomes "[2]", "[0]" becomes "[0:1]", and
                    ' "-1" becomes "[-1]" and then "[-1:]", so that each form selects an array.
                    If (Not (String.IsNullOrEmpty(Slice)) AndAlso (Slice <> ":") AndAlso (Slice <> "*")) Then
                        Dim sliceStr As String = Slice
                        If Not sliceStr.StartsWith("[") Then
                            sliceStr = "[" + sliceStr + "]"
                        End If
                        If (sliceStr = "[0]") Then
                            sliceStr = "[0:1]"
                        End If
                        If System.Text.RegularExpressions.Regex.IsMatch(sliceStr, "^\[-\d+\]$") Then
                            sliceStr = sliceStr.Replace("]", ":]")
                        End If
                        listJson = mJson.GetJsonValueString(listJson, "$" + sliceStr)
                        ' A slice that selects nothing counts as not ready yet, and the loop
                        ' sleeps and polls again rather than failing.
                        If (String.IsNullOrEmpty(listJson) OrElse (listJson = "[]") OrElse (listJson = "null")) Then
                            System.Threading.Thread.Sleep(200)
                            Continue While
                        End If
                    End If
                    ' Filter expressions work on arrays, so a single object left by slicing is
                    ' wrapped in brackets before the query runs.
                    If finalJsonPath.Contains("[?(") Then
                        If Not listJson.Trim().StartsWith("[") Then
                            listJson = "[" + listJson + "]"
                        End If
                    End If
                    result = mJson.GetJsonValueString(listJson, finalJsonPath)
                    ' Only a real hit ends the wait. Empty text, "[]", "{}" and "null" all mean no
                    ' match.
                    If (Not (String.IsNullOrEmpty(result)) AndAlso (result <> "[]") AndAlso (result <> "{}") AndAlso (result <> "null")) Then
                        Return True
                    End If
                Catch ex As Exception
                    DebugLog(String.Format("SerializeTableWaitText 查询异常: {0}", ex.Message))
                End Try
                System.Threading.Thread.Sleep(200)
            End While
            DebugLog(String.Format("SerializeTableWaitText 超时: 等待 {0}秒 未匹配", waitS))
            Return False
        Catch ex As Exception
            DebugLog(String.Format("SerializeTableWaitText 严重错误: {0}", ex.Message))
            Return False
        Finally
            sw?.Stop()
        End Try
    End Function
    
    ''' <summary>
    ''' Splits the dictionary into comma-joined keys and values and forwards them. The keys and
    ''' values are matched up by position, so their order must correspond. A missing dictionary or
    ''' any exception gives an empty list.
    ''' </summary>
    Public Function ExtractRowsTextDic(ByVal rowsSelector As String, ByVal fieldSelectors As VelreDex.DictionaryCOM.DictionaryCOM) As VelreDex.ListCOM.ListCOM Implements ICDPWebSocket.ExtractRowsTextDic
        If fieldSelectors Is Nothing Then
            Return New VelreDex.ListCOM.ListCOM()
        End If
        Try 
            Dim keysStr As String = fieldSelectors.KeysStr(",")
            Dim valuesStr As String = fieldSelectors.ValuesStr(",")
            Return ExtractRowsText(rowsSelector, keysStr, valuesStr, ",")
        Catch ex As Exception
            DebugLog(String.Format("ExtractRowsText 解析失败: {0}", ex.Message))
            Return New VelreDex.ListCOM.ListCOM()
        End Try
    End Function
    
    ''' <summary>
    ''' Pairs field names with selectors by position after splitting on delimiter. Empty pieces are
    ''' dropped before pairing, so "a,,b" yields two names. If the counts differ, the mismatch is
    ''' logged and an empty list is returned.
    ''' </summary>
    Public Function ExtractRowsText(ByVal rowsSelector As String, ByVal fieldNames As String, ByVal fieldSelectors As String, Optional ByVal delimiter As String = ",") As VelreDex.ListCOM.ListCOM Implements ICDPWebSocket.ExtractRowsText
        Dim names() As String = fieldNames.Split(New String() {delimiter}, StringSplitOptions.RemoveEmptyEntries)
        Dim selectors() As String = fieldSelectors.Split(New String() {delimiter}, StringSplitOptions.RemoveEmptyEntries)
        If (names.Length <> selectors.Length) Then
            DebugLog(String.Format("字段数量不一致: {0} vs {1}", names.Length, selectors.Length))
            Return New VelreDex.ListCOM.ListCOM()
        End If
        Dim fieldMap As New System.Collections.Generic.Dictionary(Of String, String)()
        For i As Integer = 0 To (names.Length - 1)
            Dim n As String = names(i).Trim()
            Dim s As String = selectors(i).Trim()
            ' Pieces that are blank after trimming are skipped. If a name repeats, its last
            ' selector wins.
            If (Not (String.IsNullOrEmpty(n)) AndAlso Not (String.IsNullOrEmpty(s))) Then
                fieldMap(n) = s
            End If
        Next
        If (fieldMap.Count = 0) Then
            Return New VelreDex.ListCOM.ListCOM()
        End If
        Return ExtractRowsTextCore(rowsSelector, fieldMap)
    End Function
    
    ''' <summary>
    ''' Returns one dictionary per row element. Each dictionary holds every mapped field in map
    ''' order. A field whose lookup fails or finds nothing is stored as "". Rows that are not
    ''' WebElement instances are skipped, so the list can have fewer entries than there are matching
    ''' rows.
    ''' </summary>
    Private Function ExtractRowsTextCore(ByVal rowsSelector As String, ByVal fieldMap As System.Collections.Generic.Dictionary(Of String, String)) As VelreDex.ListCOM.ListCOM
        Dim rowsColl As IWebElementCollection = FindElementsByCss(rowsSelector, "", -1, 1, 2, "", 0.0!, 0, "and或or", "", "")
        If ((rowsColl Is Nothing) OrElse (rowsColl.Count = 0)) Then
            Return New VelreDex.ListCOM.ListCOM()
        End If
        Dim rowElements() As IWebElement = rowsColl.Elements
        Dim result As New VelreDex.ListCOM.ListCOM()
        For Each rowEl As IWebElement In rowElements
            Dim dict As New VelreDex.DictionaryCOM.DictionaryCOM()
            Dim rowWe As WebElement = TryCast(rowEl, WebElement)
            If (rowWe Is Nothing) Then
                Continue For
            End If
            For Each kv As System.Collections.Generic.KeyValuePair(Of String, String) In fieldMap
                Dim fieldName As String = kv.Key
                Dim selector As String = kv.Value
                Try 
                    ' ":eq(0)" keeps only the first match inside the row. For example, "td.name"
                    ' becomes "td.name:eq(0)", so a row with two such cells gives the text of the
                    ' first.
                    Dim lookupSel As String = selector + ":eq(0)"
                    Dim found As IWebElement = rowWe.Find(lookupSel, "")(0, "")
                    If found IsNot Nothing Then
                        ' The found element's default member is read with True as its argument,
                        ' and the result is stored under the field name.
                        dict.Add(fieldName, found(True), False)
                    Else
                        dict.Add(fieldName, "", False)
                    End If
                Catch fieldEx As Exception
                    DebugLog(String.Format("[Phase2a-Catch] {0}: {1}", fieldEx.GetType().Name, fieldEx.Message))
                    dict.Add(fieldName, "", False)
                End Try
            Next
            result.Add(dict)
        Next
        Return result
    End Function
    
    ''' <summary>
    ''' Writes values into page elements from a selector-to-value map. It returns the per-selector
    ''' statistics that the page script reports. It connects first if no connection is live.
    ''' </summary>
    Public Function ImportToElements(ByVal data As Object, Optional ByVal triggerEvents As Boolean = True, Optional ByVal skipNotFound As Boolean = True) As Object Implements ICDPWebSocket.ImportToElements
        Try 
            If Not IsConnected("") Then
                ConnectCurrent(False)
            End If
            ' The serialized payload is kept in _lastJson before the empty check, so even an empty
            ' import replaces the previous payload.
            Dim json As String = mJson.SerializeObject(data, False, "")
            _lastJson = json
            ' Empty input returns a result with zero counts and one message, and no script is run.
            If (String.IsNullOrEmpty(json) OrElse (json = "[]") OrElse (json = "{}")) Then
                DebugLog("[ImportToElements] 数据为空")
                Return CreateResultDict(0, 0, New System.Collections.Generic.List(Of String) From {"数据为空"})
            End If
            DebugLog(String.Format("[ImportToElements] 开始批量赋值,事件触发={0}, 跳过未找到={1}, 数据长度={2}", triggerEvents, skipNotFound, json.Length))
            ' The script parses the JSON map and counts each selector in Total and in exactly one
            ' of Success, Failed or Skipped. An invalid selector is Failed. No match is Skipped
            ' when skipNotFound is set and Failed otherwise. Any matched element that is readonly
            ' or disabled, or any error while writing, ends that selector with Failed. Success is
            ' counted once per selector whatever the number of matches. A read-back mismatch only
            ' logs a console warning.
            Dim js As String = String.Format("(function(){{
                            try {{
                                var data = JSON.parse('{0}');
                                var triggerEvents = {1};
                                var skipNotFound = {2};
                                var stats = {{ Total: 0, Success: 0, Failed: 0, Skipped: 0, Details: [] }};

                                for (var selector in data) {{
                                    if (!data.hasOwnProperty(selector)) continue;
                                    stats.Total++;

                                    var value = data[selector];
                                    var $els = null;

                                    try {{
                                        $els = $(selector);
                                    }} catch(e) {{
                                        stats.Failed++;
                                        stats.Details.push({{ Selector: selector, Status: 'Error', Reason: 'Invalid selector: ' + e.message }});
                                        continue;
                                    }}

                                    if (!$els || $els.length === 0) {{
                                        if (skipNotFound) {{
                                            stats.Skipped++;
                                            stats.Details.push({{ Selector: selector, Status: 'Skipped', Reason: 'Not found' }});
                                        }} else {{
                                            stats.Failed++;
                                            stats.Details.push({{ Selector: selector, Status: 'Failed', Reason: 'Not found' }});
                                        }}
                                        continue;
                                    }}

                                    // 遍历每个匹配的元素并赋值
                                    var hasError = false;
                                    var actualValue = null;
                                    $els.each(function(idx, el) {{
                                        try {{
                                            var $el = $(el);
                                            var tagName = el.tagName.toLowerCase();
                                            var inputType = ($el.attr('type') || '').toLowerCase();
                                            var isBootstrapSelect = $el.parent().hasClass('bootstrap-select') || $el.data('selectpicker');
                                            var isContentEditable = el.isContentEditable;
                                            var isReadOnly = el.readOnly || $el.attr('readonly');
                                            var isDisabled = el.disabled || $el.attr('disabled');

                                            if (isReadOnly || isDisabled) {{
                                                hasError = true;
                                                stats.Failed++;
                                                stats.Details.push({{ Selector: selector, Status: 'Error', Reason: 'Element is ' + (isReadOnly ? 'readonly' : 'disabled'), Index: idx }});
                                                return false; // break .each
                                            }}

                                            if (tagName === 'input' && (inputType === 'checkbox' || inputType === 'radio')) {{
                                                var boolVal = (value === true || value === 'true' || value === 'TRUE' || value === 'True' || value === '1' || value === 1 || value === 'on' || value === 'ON');
                                                if (inputType === 'radio') {{
                                                    if (boolVal && !el.checked) {{
                                                        el.click();
                                                    }} else if (!boolVal && el.checked) {{
                                                        el.checked = false;
                                                        el.dispatchEvent(new Event('change', {{ bubbles: true }}));
                                                    }}
                                                }} else {{
                                                    if (el.checked !== boolVal) {{
                                                        el.checked = boolVal;
                                                        el.dispatchEvent(new Event('change', {{ bubbles: true }}));
                                                    }}
                                                }}
                                                actualValue = el.checked;

                                            }} else if (tagName === 'select' || isBootstrapSelect) {{
                                                $el.val(value.toString());
                                                if (isBootstrapSelect && $el.selectpicker) {{
                                                    $el.selectpicker('refresh');
                                                    $el.selectpicker('val', value.toString());
                                                }}
                                                $el.trigger('change').trigger('select:change');
                                                actualValue = $el.val();

                                            }} else if (tagName === 'input' || tagName === 'textarea') {{
                                                $el.val('').val(value.toString());
                                                if (triggerEvents) {{
                                                    el.dispatchEvent(new Event('focus', {{ bubbles: true }}));
                                                    el.dispatchEvent(new Event('input', {{ bubbles: true }}));
                                                    el.dispatchEvent(new Event('change', {{ bubbles: true }}));
                                                    el.dispatchEvent(new Event('blur', {{ bubbles: true }}));
                                                }}
                                                if ($el.hasClass('datepicker') || $el.attr('data-provide') === 'datepicker') {{
                                                    $el.datepicker('update', value);
                                                }}
                                                actualValue = $el.val();

                                            }} else if (isContentEditable) {{
                                                $el.text(value.toString());
                                                if (triggerEvents) {{
                                                    el.dispatchEvent(new Event('focus', {{ bubbles: true }}));
                                                    el.dispatchEvent(new Event('input', {{ bubbles: true }}));
                                                    el.dispatchEvent(new Event('blur', {{ bubbles: true }}));
                                                }}
                                                actualValue = $el.text();

                                            }} else {{
                                                // 其他元素:尝试val或text
                                                if ($el.val() !== undefined && $el.val() !== null) {{
                                                    $el.val(value.toString());
                                                    actualValue = $el.val();
                                                }} else {{
                                                    $el.text(value.toString());
                                                    actualValue = $el.text();
                                                }}
                                                if (triggerEvents) {{
                                                    el.dispatchEvent(new Event('change', {{ bubbles: true }}));
                                                }}
                                            }}

                                            // 验证回读:检查值是否真正写入
                                            if (actualValue !== null && actualValue !== undefined) {{
                                                var expectedStr = String(value);
                                                var actualStr = String(actualValue);
                                                if (actualStr !== expectedStr && !(inputType === 'checkbox' || inputType === 'radio')) {{
                                                    console.warn('[ImportToElements] 值回读不一致: selector=' + selector + ', expected=' + expectedStr + ', actual=' + actualStr);
                                                }}
                                            }}

                                        }} catch(e) {{
                                            hasError = true;
                                            stats.Failed++;
                                            stats.Details.push({{ Selector: selector, Status: 'Error', Reason: e.message, Index: idx }});
                                            return false; // break .each
                                        }}
                                    }});

                                    if (hasError) continue;
                                    stats.Success++;
                                    stats.Details.push({{ Selector: selector, Status: 'Success', Value: value, Matched: $els.length }});
                                }}

                                return JSON.stringify(stats);
                            }} catch(e) {{
                                return JSON.stringify({{ Total: 0, Success: 0, Failed: 0, Skipped: 0, Error: e.message }});
                            }}
                        }})()", EscapeJsString(json), If(triggerEvents, "true", "false"), If(skipNotFound, "true", "false"))
            ' With a frame selected, the script is wrapped so it runs inside that frame rather
            ' than the top document.
            Dim resultJson As String
            If Not (String.IsNullOrEmpty(Me._currentFrameSelector)) Then
                resultJson = ExecuteScript(BuildScriptWithFrameContext(js, False), Nothing, 15000, False)
            Else
                resultJson = ExecuteScript(js, Nothing, 15000, False)
            End If
            ' The script's JSON is returned as a dictionary. When it lacks a Total key, for
            ' example when the outer script catch supplies Error instead of Details, the same
            ' object is still returned and only the log line differs.
            Dim result As Object = JsonConvert.DeserializeObject(Of System.Collections.Generic.Dictionary(Of String, Object))(resultJson)
            Dim resultDict As System.Collections.Generic.Dictionary(Of String, Object) = TryCast(result, System.Collections.Generic.Dictionary(Of String, Object))
            If ((resultDict IsNot Nothing) AndAlso resultDict.ContainsKey("Total")) Then
                DebugLog(String.Format("[ImportToElements] 完成: Total={0}, Success={1}, Failed={2}, Skipped={3}", resultDict("Total"), resultDict("Success"), resultDict("Failed"), resultDict("Skipped")))
            Else
                DebugLog(String.Format("[ImportToElements] 完成,返回格式异常: {0}", result))
            End If
            Return result
        Catch ex As Exception
            DebugLog(String.Format("[ImportToElements] 异常: {0}", ex.Message))
            Return CreateResultDict(0, 0, New System.Collections.Generic.List(Of String) From {ex.Message})
        End Try
    End Function
    
    ''' <summary>
    ''' Returns True only when the trimmed name exactly equals one of three fixed agent names.
    ''' Nothing, blank or any other name gives False.
    ''' </summary>
    Private Function SwAgentSpecialMatch(ByVal agentName As String) As Boolean
        If (agentName Is Nothing) Then
            Return False
        End If
        Dim a As String = agentName.Trim()
        If (a = "") Then
            Return False
        End If
        If ((a = "上海誉尚国际物流有限公司") OrElse (a = "上海誉凯新国际物流有限公司") OrElse (a = "重庆-汇欣报关服务有限公司")) Then
            Return True
        End If
        Return False
    End Function
    
    ''' <summary>
    ''' Treats an object as header data when it has an agentName key and at least two of the
    ''' thirteen listed header keys. Only the presence of a key is checked, not its value. For
    ''' example, an object with agentName, entryId and billNo qualifies, while one with agentName
    ''' and only billNo does not.
    ''' </summary>
    Private Function SwAgentSpecialIsHeaderData(ByVal jobj As JObject) As Boolean
        Try 
            If ((jobj Is Nothing) OrElse (jobj("agentName") Is Nothing)) Then
                Return False
            End If
            Dim headerFields() As String = New String() {"cusCiqNo", "entryId", "preEntryId", "tradeName", "consigneeCname", "cnsnTradeScc", "rcvgdTradeScc", "supvModeCddeName", "customMasterName", "iEPortName", "dDate", "billNo", "contrNo"}
            Dim hitCount As Integer = 0
            For Each hf As String In headerFields
                If (jobj(hf) IsNot Nothing) Then
                    hitCount = (hitCount + 1)
                End If
            Next
            Return (hitCount >= 2)
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
End Namespace
