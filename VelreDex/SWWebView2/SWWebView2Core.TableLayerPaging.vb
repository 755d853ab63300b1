' Drives pages in a WebView2 control by building JavaScript snippets as strings, running them
' through ExecuteJS or ExecuteJSBool, and parsing the returned text into counts, flags or arrays.
' Table methods first turn .NET or COM data into JSON array text with NormalizeTableDataJson and
' SerializeComMapJson and splice it into the script. The script then uses bootstrapTable when
' jQuery and the plugin are present, and otherwise edits the tbody directly. Layer methods work on
' divs whose id or class contains "layui-layer". Paging methods read or click controls inside a
' pagination container, and SubPageIterateAllPages chains SerializeTable, SubPageNext and
' WaitListReady into a crawl loop. Where a method has a Try block, a failure is logged and turned
' into 0, False or a default value rather than thrown.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Threading

Namespace SWWebView2
    Partial Public Class SWWebView2Core

#Region "扩展功能 - 表格数据导入、弹窗"

        ''' <summary>
        ''' [高级] 将数据导入并渲染到表格, 支持列表/字典/二维数组/JSON字符串, 兼容bootstrapTable
        ''' </summary>
        ''' <param name="data">要导入的数据:
        ''' <para>1) JSON字符串, 如 [{"name":"A","age":1},...]</para>
        ''' <para>2) ListCOM 列表, 直接传入</para>
        ''' <para>3) 二维数组(含表头一行), 如 {{"name","age"},{"A","1"}}</para>
        ''' <para>4) Dictionary(带表头)或单行对象</para>
        ''' </param>
        ''' <param name="tableSelector">目标表格选择器, 默认"table[id][style]"。有id时用#id, 无id时用table:nth-of-type(1)</param>
        ''' <param name="append">是否追加, 默认True追加; False时清空原数据重新加载</param>
        ''' <param name="keyMapping">可选JSON字符串, 键名映射, 如 {"title":"标题","time":"发布时间"}</param>
        ''' <param name="insertIndex">行插入位置, 默认-1(末尾)。1=最前面, 2=第2行, 以此类推; 0与-1相同(末尾)</param>
        ''' <returns>成功导入的行数, 失败返回0</returns>
        Public Function ImportToTable(data As Object, _
                                      Optional tableSelector As String = "table[id][style]", _
                                      Optional append As Boolean = True, _
                                      Optional keyMapping As Object = Nothing, _
                                      Optional insertIndex As Integer = -1) As Integer
            ' Every failure path returns 0, so callers cannot tell "no rows" from "no table" or
            ' "script error" except through the log.
            Try
                ' With no WebView core there is nothing to run the script in, so the call reports
                ' zero rows before doing any conversion.
                If _core Is Nothing Then Return 0
                ' NormalizeTableDataJson returns "[]" both for unusable input and when conversion
                ' throws. The check on the next line therefore covers empty data and conversion
                ' failure alike.
                Dim jsonData As String = NormalizeTableDataJson(data)
                If String.IsNullOrEmpty(jsonData) OrElse jsonData = "[]" Then Return 0
                ' Gives the text "null" when no mapping is supplied, so the script's if(mapping)
                ' test skips the renaming pass.
                Dim jsMap As String = SerializeComMapJson(keyMapping)
                ' The mode word is spliced into the script as a quoted JS string and compared
                ' there. "load" replaces existing rows and "append" adds to them.
                Dim mode As String = If(append, "append", "load")
                ' Converts the 1-based insertIndex to the 0-based index insertRow expects. 1 gives
                ' 0 (top) and 3 gives 2. 0 gives -1, and any negative value is sent as "-1", which
                ' insertRow treats as append at the end. Row r of one call goes to this index plus
                ' r, so the rows keep their order.
                Dim insertIdx As String = If(insertIndex >= 0, (insertIndex - 1).ToString(), "-1")
                ' jsonData and jsMap are spliced in as JavaScript literals, which works because
                ' JSON text is a valid JS expression. Mapping renames keys and keeps unmapped
                ' ones. With bootstrapTable, insertIndex is ignored and the whole array is loaded
                ' or appended. On a plain table, load mode first empties the tbody, cells follow the
                ' first header row's data-field (or col_i), and missing values become empty cells.
                ' Script codes: -1 no table, -2 no tbody, -3 script error.
                Dim js As String = "(function(){try{var tbl=document.querySelector(" & JsonConvert.ToString(tableSelector) & ");if(!tbl)return -1;var rows=" & jsonData & "; if(!Array.isArray(rows)) rows=[rows];var mapping=" & jsMap & ";if(mapping){ rows=rows.map(function(row){ var nr={}; for(var k in row){ nr[mapping[k]||k]=row[k]; } return nr; }); }if(window.jQuery&&jQuery(tbl).bootstrapTable){ if('" & mode & "'==='load'){ jQuery(tbl).bootstrapTable('load',rows); } else { jQuery(tbl).bootstrapTable('append',rows); } return rows.length;}var tbody=tbl.querySelector('tbody');if(!tbody)return -2;if('" & mode & "'==='load'){ tbody.innerHTML=''; }var ths=tbl.querySelectorAll('thead tr:first-child th, thead tr:first-child td');var fields=[];for(var i=0;i<ths.length;i++){fields.push(ths[i].getAttribute('data-field')||('col_'+i));}var n=0;for(var r=0;r<rows.length;r++){ var tr=tbody.insertRow(" & insertIdx & "<0?-1:" & insertIdx & "+r); for(var c=0;c<fields.length;c++){var td=tr.insertCell();var v=rows[r][fields[c]];td.textContent=(v===undefined||v===null)?'':String(v);} n++;}return n;}catch(e){return -3;}})()"
                ' The result comes back as text, and its sign is checked before parsing.
                Dim result As String = ExecuteJS(js)
                ' Each script failure code is negative (-1, -2, -3), so a leading "-" is enough to
                ' tell it apart from a row count.
                If result.StartsWith("-") Then
                    Log("[ImportToTable] 失败码: " & result)
                    Return 0
                End If
                ' If the result is not an integer, TryParse leaves cnt at 0, so an unexpected
                ' reply reads as zero rows imported.
                Dim cnt As Integer = 0
                Integer.TryParse(result, cnt)
                Return cnt
            Catch ex As Exception
                Log("[ImportToTable] 异常: " & ex.Message)
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Produces JSON text for the table scripts. The text is an array of row objects or a
        ''' single object that the scripts wrap into an array, and "[]" stands for "nothing usable".
        ''' Callers test for "[]" to bail out early.
        ''' </summary>
        Private Function NormalizeTableDataJson(data As Object) As String
            Try
                ' An omitted optional argument from a COM caller arrives as
                ' System.Reflection.Missing, so it is treated like Nothing.
                If data Is Nothing OrElse TypeOf data Is System.Reflection.Missing Then Return "[]"
                ' Strings are not parsed or validated. Only their first non-blank character
                ' decides whether they pass through.
                If TypeOf data Is String Then
                    Dim s As String = CType(data, String).Trim()
                    ' Text starting with "{" is passed on as one object, and the script turns it
                    ' into a one-row array. Any other text, such as a plain word, becomes "[]".
                    If s.StartsWith("[") OrElse s.StartsWith("{") Then Return s
                    Return "[]"
                End If
                If TypeOf data Is ListCOM.ListCOM Then Return CType(data, ListCOM.ListCOM).ToJson(False)
                ' A single dictionary is taken as one row and wrapped in brackets to form a
                ' one-element array.
                If TypeOf data Is DictionaryCOM.DictionaryCOM Then
                    Dim d As DictionaryCOM.DictionaryCOM = CType(data, DictionaryCOM.DictionaryCOM)
                    ' An empty dictionary gives "[]", so it counts as no data instead of as one
                    ' empty row.
                    If d.IsEmpty Then Return "[]"
                    Return "[" & d.ToJson("") & "]"
                End If
                ' Only two-dimensional arrays take this path. A one-dimensional array falls
                ' through to Json.NET serialization at the end.
                If TypeOf data Is Array AndAlso CType(data, Array).Rank = 2 Then
                    Dim a As Array = CType(data, Array)
                    ' The real bounds are read instead of assuming 0, so arrays that start at
                    ' another index, as COM arrays often do at 1, map correctly.
                    Dim r0 As Integer = a.GetLowerBound(0)
                    Dim r1 As Integer = a.GetUpperBound(0)
                    Dim c0 As Integer = a.GetLowerBound(1)
                    Dim c1 As Integer = a.GetUpperBound(1)
                    Dim listComm As New ListCOM.ListCOM()
                    ' Starts one row past the lower bound because the first row holds the headers.
                    ' For a 3x2 array, two data rows become two objects.
                    For r As Integer = r0 + 1 To r1
                        Dim rowDic As New DictionaryCOM.DictionaryCOM()
                        For c As Integer = c0 To c1
                            ' The header for column c always comes from the first row. An empty
                            ' header cell falls back to "col" plus the zero-based column offset,
                            ' so the third column becomes "col2".
                            Dim h As Object = a.GetValue(r0, c)
                            ' Each data cell is stored under its column's header, so
                            ' {{"name","age"},{"A","1"}} gives one row {"name":"A","age":"1"}.
                            rowDic.Add(If(h Is Nothing, "col" & (c - c0).ToString(), h.ToString()), a.GetValue(r, c), False)
                        Next
                        listComm.Add(rowDic)
                    Next
                    Return listComm.ToJson(False)
                End If
                ' Any other type goes to Json.NET's default serialization. A list or 1-D array
                ' gives a JSON array, and a plain object gives one JSON object that the script
                ' wraps into an array.
                Return JsonConvert.SerializeObject(data)
            Catch ex As Exception
                ' On failure the method logs and returns "[]", which every caller treats as "no
                ' data".
                Log("[NormalizeTableDataJson] " & ex.Message)
                Return "[]"
            End Try
        End Function

        ''' <summary>
        ''' Returns text that is spliced directly into a script as a JavaScript expression: "null"
        ''' for no mapping, or object text whose keys are source names and whose values are target
        ''' names.
        ''' </summary>
        Friend Function SerializeComMapJson(obj As Object) As String
            ' Nothing and an omitted COM argument both mean no renaming.
            If obj Is Nothing OrElse TypeOf obj Is System.Reflection.Missing Then Return "null"
            If TypeOf obj Is String Then
                Dim s As String = CType(obj, String).Trim()
                ' Only text starting with "{" is accepted as a mapping. Anything else becomes
                ' "null", and the rows keep their original keys.
                If s.StartsWith("{") Then Return s
                Return "null"
            End If
            If TypeOf obj Is DictionaryCOM.DictionaryCOM Then
                ' A DictionaryCOM mapping serializes through its own ToJson.
                Return CType(obj, DictionaryCOM.DictionaryCOM).ToJson("")
            End If
            ' Other objects rely on Json.NET. A Dictionary(Of String, String) becomes a JSON
            ' object suitable as a mapping.
            Return JsonConvert.SerializeObject(obj)
        End Function

        ''' <summary>
        ''' [高级] 更新表格行数据, 支持更新单行和批量更新, 兼容bootstrapTable
        ''' </summary>
        ''' <param name="data">更新数据, 支持多种格式: JSON字符串/ListCOM/Dictionary/二维数组</param>
        ''' <param name="tableSelector">表格选择器</param>
        ''' <param name="startIndex">起始行索引, 默认1</param>
        ''' <param name="keyMapping">字段映射 JSON字符串</param>
        ''' <param name="applyToAll">True批量更新所有行, False只更新指定位置一行</param>
        ''' <returns>成功更新的行数, 失败返回0</returns>
        Public Function UpdateTableRow(data As Object, _
                                       Optional tableSelector As String = "table[id][style]", _
                                       Optional startIndex As Integer = 1, _
                                       Optional keyMapping As Object = Nothing, _
                                       Optional applyToAll As Boolean = False) As Integer
            ' Only tables driven by bootstrapTable can be updated. A plain HTML table makes the
            ' script return -2.
            Try
                Dim jsonData As String = NormalizeTableDataJson(data)
                ' "[]" means normalization found nothing or failed, so no script is sent.
                If jsonData = "[]" Then Return 0
                Dim jsMap As String = SerializeComMapJson(keyMapping)
                ' Boolean.ToString gives "True" or "False". Lower-casing turns it into the
                ' JavaScript literal true or false inside the script's if.
                Dim jsAll As String = applyToAll.ToString().ToLower()
                ' Converts the 1-based startIndex to bootstrapTable's 0-based row index, so 1
                ' becomes 0 and 3 becomes 2. It is only used when applyToAll is False.
                Dim idx As String = (startIndex - 1).ToString()
                ' With applyToAll, row i of the data replaces table row i for as many rows as both
                ' have, and any extra data rows are appended. With 3 table rows and 5 data rows,
                ' that gives 3 updates plus 2 appends, returning 5. Without applyToAll, only the
                ' first data row is written at idx and the count is always 1. Mapping renames keys
                ' the same way ImportToTable does. Codes: -1 no table, -2 no bootstrapTable, -3
                ' script error.
                Dim js As String = "(function(){try{var tbl=document.querySelector(" & JsonConvert.ToString(tableSelector) & ");if(!tbl)return -1;if(window.jQuery&&jQuery(tbl).bootstrapTable){ var row=" & jsonData & "; if(!Array.isArray(row)){ row=[row]; } var mapping=" & jsMap & "; if(mapping){ row=row.map(function(r){ var nr={}; for(var k in r){ nr[mapping[k]||k]=r[k]; } return nr; }); } var n=0; if(" & jsAll & "){  var all=jQuery(tbl).bootstrapTable('getData')||[];  for(var i=0;i<all.length&&i<row.length;i++){ jQuery(tbl).bootstrapTable('updateRow',{index:i,row:row[i]}); n++; }  if(row.length>all.length){ jQuery(tbl).bootstrapTable('append',row.slice(all.length)); n+=(row.length-all.length); } } else {  var idx=" & idx & ";  jQuery(tbl).bootstrapTable('updateRow',{index:idx,row:row[0]}); n=1; } return n;}return -2;}catch(e){return -3;}})()"
                Dim result As String = ExecuteJS(js)
                Dim cnt As Integer = 0
                ' A reply that is not a number returns 0 without logging. Only negative script
                ' codes are logged below.
                If Not Integer.TryParse(result, cnt) Then Return 0
                If cnt < 0 Then
                    Log("[UpdateTableRow] 失败码: " & result)
                    Return 0
                End If
                Return cnt
            Catch ex As Exception
                Log("[UpdateTableRow] 异常: " & ex.Message)
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' [高级] 删除表格单行或多行, 兼容bootstrapTable
        ''' </summary>
        ''' <param name="tableSelector">表格选择器</param>
        ''' <param name="startIndex">起始行索引, 默认1</param>
        ''' <param name="endIndex">结束行索引, 默认-999999(仅删除startIndex一行)。endIndex指定时:正数为第几行(1=第1行), 0/负数为倒数第几行(0/-1=末行)</param>
        ''' <returns>实际删除的行数</returns>
        Public Function DeleteTableRow(Optional tableSelector As String = "table[id][style]", _
                                       Optional startIndex As Integer = 1, _
                                       Optional endIndex As Integer = -999999) As Integer
            ' Returns the number of rows removed. Every failure, whether in the script or here,
            ' comes back as 0.
            Try
                ' -999999 marks "endIndex not given" and selects single-row deletion. Passing
                ' exactly that value on purpose also deletes just one row.
                Dim singleRow As Boolean = (endIndex = -999999)
                Dim jsSingle As String = singleRow.ToString().ToLower()
                ' Index rules for both the bootstrapTable and plain-tbody paths: startIdx is
                ' startIndex-1, and a negative result counts back from the end, so startIndex 0 is
                ' the last row and -1 the second-to-last. endIndex is inclusive and endIdx is the
                ' exclusive bound after it. A positive endIndex is used as is, 0 or -1 means
                ' through the last row, and other negatives mean totalRows+endIndex+1; with 10
                ' rows, endIndex -3 gives 8, so rows 1 to 8 can go. Every failure, including a
                ' script error, returns 0, never a negative code.
                Dim js As String = "(function(){try{var tbl=document.querySelector(" & JsonConvert.ToString(tableSelector) & ");if(!tbl)return 0;var startIdx=" & (startIndex - 1).ToString() & ";if(window.jQuery&&jQuery(tbl).bootstrapTable){ var allData=jQuery(tbl).bootstrapTable('getData')||[]; var totalRows=allData.length; if(totalRows===0)return 0; if(startIdx<0)startIdx=totalRows+startIdx; if(startIdx<0)startIdx=0; if(startIdx>=totalRows)return 0; var endIdx; if(" & jsSingle & "){ endIdx=startIdx+1; } else{ endIdx=" & CStr(endIndex) & ";  if(endIdx<=0){ endIdx=(endIdx===-1||endIdx===0)? totalRows : totalRows+endIdx+1; }  if(endIdx>totalRows)endIdx=totalRows; if(endIdx<=startIdx)return 0; } var removed=allData.splice(startIdx,endIdx-startIdx); if(removed.length>0){ jQuery(tbl).bootstrapTable('load',allData); return removed.length; } return 0;}var tbody=tbl.querySelector('tbody');if(!tbody)return 0;var total2=tbody.rows.length;if(total2===0)return 0;if(startIdx<0)startIdx=total2+startIdx; if(startIdx<0)startIdx=0; if(startIdx>=total2)return 0;var end2;if(" & jsSingle & "){ end2=startIdx+1; }else{ end2=" & CStr(endIndex) & "; if(end2<=0){ end2=(end2===-1||end2===0)? total2 : total2+end2+1; } if(end2>total2)end2=total2; if(end2<=startIdx)return 0; }var n=0; for(var i=end2-1;i>=startIdx;i--){ tbody.deleteRow(i); n++; } return n;}catch(e){return 0;}})()"
                ' The tbody branch deletes from end2-1 down to startIdx. Removing a row therefore
                ' never shifts the indexes of rows still to be removed. The bootstrapTable branch
                ' instead splices the range out of the getData array and reloads the remaining
                ' rows in one load call.
                Dim result As String = ExecuteJS(js)
                Dim cnt As Integer = 0
                ' A non-numeric reply leaves cnt at 0.
                Integer.TryParse(result, cnt)
                Return cnt
            Catch ex As Exception
                Log("[DeleteTableRow] 异常: " & ex.Message)
                Return 0
            End Try
        End Function

#End Region

#Region "扩展功能 - Layer弹窗操作"

        ''' <summary>
        ''' 检查是否存在Layer弹窗
        ''' </summary>
        ''' <param name="searchAllFrames">是否搜索所有iframe, 默认True</param>
        ''' <param name="layerIndex">指定弹窗索引, -1表示任意</param>
        ''' <returns>存在返回True, 不存在返回False</returns>
        Public Function IsLayerExists(Optional searchAllFrames As Boolean = True, Optional layerIndex As Integer = -1) As Boolean
            ' The selector matches any div whose id contains "layui-layer", so any one such div on
            ' the page counts as an open dialog.
            Return ElementExists("div[id*='layui-layer']")
        End Function

        ''' <summary>
        ''' 等待Layer弹窗出现
        ''' </summary>
        ''' <param name="timeoutSeconds">超时时间（秒）, 默认10秒</param>
        ''' <param name="expectedTitle">期望的标题内容, 为空则不验证</param>
        ''' <param name="preSleepMs">JS执行前Thread.Sleep毫秒数, 默认100</param>
        ''' <returns>出现返回True, 超时返回False</returns>
        Public Function WaitLayerDialog(Optional timeoutSeconds As Single = 10, Optional expectedTitle As String = "", Optional preSleepMs As Integer = 100) As Boolean
            ' Blocks the calling thread for preSleepMs before polling starts, giving a dialog
            ' opened by a preceding action time to be inserted.
            System.Threading.Thread.Sleep(preSleepMs)
            ' A non-empty expectedTitle must be contained in a layer's title (jQuery :contains, mode 1).
            Return WaitForElement(If(String.IsNullOrEmpty(expectedTitle), "div[id*='layui-layer']", "div[id*='layui-layer'] .layui-layer-title"), timeoutSeconds, expectedTitle, 100, 1, "and或or")
        End Function

        ''' <summary>
        ''' 获取Layer弹窗标题文本
        ''' </summary>
        ''' <param name="context">指定发生错误时的提示上下文，默认使用“获取Layer弹窗标题”</param>
        ''' <param name="layerIndex">指定弹窗索引, -1表示任意</param>
        ''' <returns>弹窗标题文本</returns>
        Public Function GetLayerTitle(Optional context As String = "", Optional layerIndex As Integer = -1) As String
            ' Reads the title bar inside a layui-layer div. When several dialogs are open, which
            ' one's text comes back depends on GetElementText.
            Return GetElementText("div[id*='layui-layer'] .layui-layer-title")
        End Function

        ''' <summary>
        ''' 获取Layer弹窗内容文本
        ''' </summary>
        ''' <param name="maxLength">最大返回长度, 默认500</param>
        ''' <param name="context">指定发生错误时的提示上下文，默认使用“获取Layer弹窗内容”</param>
        ''' <param name="layerIndex">指定弹窗索引, -1表示任意</param>
        ''' <returns>弹窗内容文本</returns>
        Public Function GetLayerContent(Optional maxLength As Integer = 500, Optional context As String = "", Optional layerIndex As Integer = -1) As String
            ' The content area is read with the same layer-div scoping used for the title.
            Dim t As String = GetElementText("div[id*='layui-layer'] .layui-layer-content")
            ' Long text is cut and marked with an ellipsis. With maxLength 500 and 620 characters,
            ' the result is 500 characters plus "...", which is 503 in all.
            If t.Length > maxLength Then t = t.Substring(0, maxLength) & "..."
            Return t
        End Function

        ''' <summary>
        ''' 关闭Layer弹窗
        ''' </summary>
        ''' <param name="buttonText">要点击的按钮文本, 默认"关闭"</param>
        ''' <param name="closeMode">关闭模式: "button"=点击按钮, "X"=点击右上角关闭按钮, "api"=调用layer API</param>
        ''' <param name="context">指定发生错误时的提示上下文，默认使用“关闭Layer弹窗”</param>
        ''' <param name="layerIndex">指定弹窗索引, -1表示任意</param>
        ''' <param name="wait">True=若操作后页面发生跳转，执行等待页面加载完成，False=不等待</param>
        ''' <returns>成功返回True, 失败返回False</returns>
        ''' <remarks>异常时记录日志并返回False</remarks>
        Public Function CloseLayer(Optional buttonText As String = "关闭", Optional closeMode As String = "button", Optional context As String = "", Optional layerIndex As Integer = -1, Optional wait As Boolean = False) As Boolean
            Try
                ' The script searches every layer div in document order and clicks the first link
                ' or button whose trimmed text contains buttonText. If none matches, it falls back
                ' to layer.closeAll() when the layer global exists, and otherwise returns false.
                ' The text goes through EscapeJsString because it sits inside a single-quoted JS
                ' literal. An empty buttonText matches, because indexOf('') is 0, so the first
                ' link or button gets clicked.
                Dim js As String = String.Format("(function(){{ var layers=document.querySelectorAll('div[id*=""layui-layer""]'); if(layers.length===0) return false; var btn=null; for(var i=0;i<layers.length;i++){{ var btns=layers[i].querySelectorAll('a, button, .layui-layer-btn a'); for(var j=0;j<btns.length;j++){{ if((btns[j].textContent||'').trim().indexOf('{0}')>=0){{ btn=btns[j]; break; }} }} if(btn) break; }} if(btn){{ btn.click(); return true; }} if(typeof layer !== 'undefined'){{ layer.closeAll(); return true; }} return false; }})()", EscapeJsString(buttonText))
                ' The script's true or false comes back through ExecuteJSBool as the method's
                ' result.
                Return ExecuteJSBool(js)
            Catch ex As Exception
                ' The exception type name is logged with the message so different failures can be
                ' told apart in the log.
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 关闭所有Layer弹窗
        ''' </summary>
        ''' <param name="wait">True=若操作后页面发生跳转，执行等待页面加载完成，False=不等待</param>
        ''' <returns>成功返回True, 失败返回False</returns>
        ''' <remarks>异常时记录日志并返回False</remarks>
        Public Function CloseAllLayers(Optional wait As Boolean = False) As Boolean
            Try
                ' Prefers layer.closeAll() so the library can clean up its own state. Without that
                ' global, it removes the dialog divs from the DOM directly. It returns true even
                ' when no dialog was open.
                Dim js As String = "(function(){ if(typeof layer !== 'undefined'){ layer.closeAll(); return true; } var layers=document.querySelectorAll('div[id*=""layui-layer""]'); for(var i=0;i<layers.length;i++){ layers[i].remove(); } return true; })()"
                Return ExecuteJSBool(js)
            Catch ex As Exception
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 在Layer弹窗内查找元素
        ''' </summary>
        ''' <param name="selector">选择器</param>
        ''' <param name="context">指定发生错误时的提示上下文，默认使用“在Layer弹窗内查找元素”</param>
        ''' <param name="layerIndex">指定弹窗索引, -1表示任意</param>
        ''' <returns>SWWebElement元素对象</returns>
        Public Function FindElementInLayer(selector As String, Optional context As String = "", Optional layerIndex As Integer = -1) As ISWWebElement
            ' The layer prefix is joined with a descendant space. For a selector list such as
            ' "input, select", only the first part is scoped and the second matches anywhere,
            ' which is why ClickLayerButton wraps its list in :is().
            Return FindElementByCss(String.Format("div[id*='layui-layer'] {0}", selector), "", 0, 1, 2, "", 0F, 0, "and或or")
        End Function

        ''' <summary>
        ''' 在Layer弹窗内查找多个元素
        ''' </summary>
        ''' <param name="selector">选择器</param>
        ''' <param name="context">指定发生错误时的提示上下文，默认使用“在Layer弹窗内查找多个元素”</param>
        ''' <param name="layerIndex">指定弹窗索引, -1表示任意</param>
        ''' <returns>SWWebElementCollection元素对象集合</returns>
        Public Function FindElementsInLayer(selector As String, Optional context As String = "", Optional layerIndex As Integer = -1) As ISWWebElementCollection
            ' Same prefix rule as FindElementInLayer, but it returns the whole collection of
            ' matches.
            Return FindElementsByCss(String.Format("div[id*='layui-layer'] {0}", selector), "", -1, 1, 2, "", 0F, 0, "and或or")
        End Function

        ''' <summary>
        ''' 在Layer弹窗内点击按钮
        ''' </summary>
        ''' <param name="buttonText">按钮文本或选择器</param>
        ''' <param name="context">指定发生错误时的提示上下文，默认使用“在Layer弹窗内点击按钮”</param>
        ''' <param name="layerIndex">指定弹窗索引, -1表示任意</param>
        ''' <param name="wait">True=若操作后页面发生跳转，执行等待页面加载完成，False=不等待</param>
        ''' <returns>成功返回True, 失败返回False</returns>
        Public Function ClickLayerButton(buttonText As String, Optional context As String = "", Optional layerIndex As Integer = -1, Optional wait As Boolean = False) As Boolean
            ' The first link or button inside a dialog whose text contains buttonText is clicked;
            ' :is keeps the scope on both tags. False when none matches.
            For Each el As ISWWebElement In FindElementsInLayer(":is(a, button)", "", layerIndex).ToArray()
                ' String.Contains is case-sensitive and ordinal, so "ok" does not match "OK". An
                ' empty buttonText matches the first element found.
                If el.Text().Contains(buttonText) Then
                    ' The wait flag is handed to Click, which decides whether to wait for a page
                    ' load.
                    el.Click(wait)
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' 在Layer弹窗内设置元素值
        ''' </summary>
        ''' <param name="selector">选择器</param>
        ''' <param name="value">要设置的值</param>
        ''' <param name="context">指定发生错误时的提示上下文，默认使用“在Layer弹窗内设置元素值”</param>
        ''' <param name="layerIndex">指定弹窗索引, -1表示任意</param>
        ''' <returns>成功返回True, 失败返回False</returns>
        Public Function SetLayerValue(selector As String, value As String, Optional context As String = "", Optional layerIndex As Integer = -1) As Boolean
            ' Only the first matching element inside a dialog is used.
            Dim el As ISWWebElement = FindElementInLayer(selector, "", layerIndex)
            ' In a single-line If, every statement after Then belongs to it, so Return True runs
            ' only when the element was found.
            If el IsNot Nothing Then el.SetValue(value, False) : Return True
            Return False
        End Function

        ''' <summary>
        ''' [高级] 序列化Layer弹窗表单为JSON字符串, 类似form.serialize()
        ''' </summary>
        ''' <param name="baseSelector">表单选择器, 默认查找带ID的表单</param>
        ''' <param name="searchText">搜索文本, 用于局部搜索表单内容, 默认为空返回整个表单</param>
        ''' <param name="fieldList">要序列化的字段列表, 多个字段用逗号分隔, 默认为空取全部字段</param>
        ''' <param name="includeHidden">是否包含隐藏域字段, True包括, False不包括, 默认True</param>
        ''' <param name="includeDisabled">是否包含disabled状态的字段, True包括, False不包括, 默认True</param>
        ''' <returns>JSON格式字符串</returns>
        Public Function SerializeLayerForm(Optional baseSelector As String = "div[class*='layui-layer'] form[id]", Optional searchText As String = "", Optional fieldList As String = "", Optional includeHidden As Boolean = True, Optional includeDisabled As Boolean = True) As String
            ' Delegates to SerializeForm with fixed trailing arguments. The default selector
            ' matches on class containing "layui-layer", not id as the other layer methods do.
            Return SerializeForm(baseSelector, searchText, fieldList, includeHidden, includeDisabled, 0, "")
        End Function

        ''' <summary>
        ''' [高级] 序列化Layer弹窗内的表格为JSON字符串
        ''' </summary>
        ''' <param name="tableSelector">表格选择器, 默认定位Layer弹窗内的table元素</param>
        ''' <param name="part">要序列化的部分: "body"=body数据, "thead"=拉头数据, "all"=全部数据</param>
        ''' <param name="fieldList">要提取的字段列表, 多个字段用逗号分隔, 默认为空取全部字段</param>
        ''' <param name="mode">输出模式: "alldata"=所有数据, "JSON"=仅选取的部分, 默认"alldata"</param>
        ''' <returns>JSON格式字符串</returns>
        Public Function SerializeLayerTable(Optional tableSelector As String = "div[class*='layui-layer'] table[id]", Optional part As String = "body", Optional fieldList As String = "", Optional mode As Object = "alldata", Optional context As String = "") As String
            ' Delegates to SerializeTable with fixed extra arguments. Only the selector, part,
            ' field list and mode come from the caller.
            Return SerializeTable(tableSelector, "", part, fieldList, False, mode, 1, 0F, "", "", "", "")
        End Function

        ''' <summary>
        ''' 获取Layer弹窗内的表格行数
        ''' </summary>
        ''' <param name="tableSelector">表格选择器</param>
        ''' <param name="context">指定发生错误时的提示上下文，默认使用“获取Layer弹窗内的表格行数”</param>
        ''' <param name="layerIndex">指定弹窗索引, -1表示任意</param>
        ''' <returns>行数</returns>
        ''' <remarks>异常时记录日志并返回0</remarks>
        Public Function GetLayerTableRows(Optional tableSelector As String = "table", Optional context As String = "", Optional layerIndex As Integer = -1) As Integer
            Try
                ' Only the first layer div in document order is searched. JsonConvert.ToString
                ' turns tableSelector into a quoted JS string literal. The count covers every tr
                ' under any tbody inside the matched table.
                Dim js As String = String.Format("(function(){{ var layer=document.querySelector('div[id*=""layui-layer""]'); if(!layer) return 0; var tbl=layer.querySelector({0}); if(!tbl) return 0; return tbl.querySelectorAll('tbody tr').length; }})()", JsonConvert.ToString(tableSelector))
                Dim result As String = ExecuteJS(js)
                Dim rows As Integer = 0
                ' A non-numeric reply leaves rows at 0.
                Integer.TryParse(result, rows)
                Return rows
            Catch ex As Exception
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' 在Layer弹窗内执行JavaScript
        ''' </summary>
        ''' <param name="script">要执行的JS代码</param>
        ''' <param name="returnByValue">是否按值返回</param>
        ''' <param name="context">指定发生错误时的提示上下文，默认使用“在Layer弹窗内执行JavaScript”</param>
        ''' <param name="layerIndex">指定弹窗索引, -1表示任意</param>
        ''' <returns>执行结果</returns>
        Public Function ExecInLayer(script As String, Optional returnByValue As Boolean = True, Optional context As String = "", Optional layerIndex As Integer = -1) As String
            ' The script runs as the body of a function whose parameter layer is the dialog element,
            ' so it gives its result with return.
            Dim js As String = String.Format("(function(){{ var layer=document.querySelector('div[id*=""layui-layer""]'); if(!layer) return null; var result=(function(layer){{" & vbLf & "{0}" & vbLf & "}})(layer); return result; }})()", script)
            ' The script is passed as a String.Format argument rather than part of the format
            ' text, so braces inside it are not read as placeholders. The line breaks around it
            ' keep a trailing // comment in the script from swallowing the closing brackets. With
            ' no dialog, the script yields null.
            Return ExecuteJS(js)
        End Function

#End Region

#Region "分页操作(初级 - 当前页面)"

        ''' <summary>
        ''' 获取分页信息
        ''' </summary>
        ''' <param name="containerSelector">分页容器选择器, 默认".fixed-table-pagination"</param>
        ''' <param name="返数组_0总记录数1当前页码2每页条数3总页数">返回数组: [0]总记录数, [1]当前页码, [2]每页条数, [3]总页数</param>
        ''' <remarks>通过单条JS读取分页信息；读取失败或异常时返回默认值 {0,1,10,1}</remarks>
        Public Function SubPageInfo(Optional containerSelector As String = ".fixed-table-pagination", Optional 返数组_0总记录数1当前页码2每页条数3总页数 As String = "") As Integer()
            ' Starts from the documented defaults: 0 records, page 1, 10 per page, 1 page. Any
            ' early return hands these back unchanged.
            Dim result(3) As Integer : result(0) = 0 : result(1) = 1 : result(2) = 10 : result(3) = 1
            Try
                ' 合并 4 个分页 DOM 查询为单条 JS（bootstrap-table mobile 版兼容）
                Dim qJson As String = JsonConvert.ToString(If(containerSelector, ""))
                ' Total comes from the .pagination-info text: first "总共 N 条", then "of N records"
                ' ignoring case, then any "N 条". Page size comes from the digits of .page-size, or
                ' else the first select's value. The page number comes from the first active pager
                ' link. Pages is ceil(total/size), so 95 records at 20 per page gives 5 pages.
                ' With no total found, pages stays 1.
                Dim js As String = "(function(){try{" & _
                    "var c=(" & qJson & ")?document.querySelector(" & qJson & "):null;" & _
                    "var total=0,page=1,size=10,pages=1;" & _
                    "if(c){" & _
                    " var info=c.querySelector('.pagination-info');" & _
                    " if(info){var tx=info.textContent||'';" & _
                    "  var m=tx.match(/总共\s*(\d+)\s*条/)||tx.match(/of\s+(\d+)\s+records/i)||tx.match(/(\d+)\s*条/);" & _
                    "  if(m)total=parseInt(m[1],10);}" & _
                    " var sizeEl=c.querySelector('.page-size');" & _
                    " if(sizeEl){var s=parseInt((sizeEl.textContent||'').replace(/\D/g,''),10);if(!isNaN(s)&&s>0)size=s;}" & _
                    " else{var sel=c.querySelector('select');if(sel){var sv=parseInt(sel.value,10);if(!isNaN(sv)&&sv>0)size=sv;}}" & _
                    " var act=c.querySelector('.page-item.active:not(.page-pre):not(.page-next) a')||c.querySelector('.page-number.active a')||c.querySelector('.pagination li.active a');" & _
                    " if(act){var p=parseInt((act.textContent||'').replace(/\D/g,''),10);if(!isNaN(p)&&p>0)page=p;}" & _
                    "}" & _
                    "if(total>0&&size>0)pages=Math.ceil(total/size);" & _
                    "if(pages<1)pages=1;" & _
                    "return total+','+page+','+size+','+pages;" & _
                    "}catch(e){return '0,1,10,1';}})()"
                ' The reply is expected to be four comma-separated numbers, such as "95,2,20,5".
                Dim raw As String = ExecuteJS(js)
                If String.IsNullOrEmpty(raw) Then Return result
                ' Fewer than four parts means the reply is not in the script's format, so the
                ' defaults are kept.
                Dim parts() As String = raw.Split(New Char() {","c})
                If parts.Length < 4 Then Return result
                ' A failed TryParse writes 0. The total is kept as parsed, with no clamping.
                Integer.TryParse(parts(0).Trim(), result(0))
                Integer.TryParse(parts(1).Trim(), result(1))
                ' The page, size and page-count slots are clamped after parsing. A bad or zero
                ' value falls back to 1, 10 and 1, matching the defaults.
                If result(1) < 1 Then result(1) = 1
                Integer.TryParse(parts(2).Trim(), result(2))
                If result(2) < 1 Then result(2) = 10
                Integer.TryParse(parts(3).Trim(), result(3))
                If result(3) < 1 Then result(3) = 1
                Return result
            Catch ex As Exception
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                ' A fresh array is returned here because result may already be partly overwritten
                ' when the exception occurs.
                Return New Integer() {0, 1, 10, 1}
            End Try
        End Function

        ''' <summary>
        ''' 设置每页条数
        ''' </summary>
        ''' <param name="targetSize">目标每页条数</param>
        ''' <param name="selectionMode">选择模式</param>
        ''' <param name="minSize">选择模式范围参数</param>
        ''' <param name="maxSize">选择模式范围参数</param>
        ''' <param name="containerSelector">分页容器选择器, 默认".fixed-table-pagination"</param>
        ''' <param name="wait">True=若操作后页面发生跳转，执行等待页面加载完成，False=不等待</param>
        ''' <returns>成功返回True, 失败返回False</returns>
        Public Function SubPageSetSize(targetSize As Integer, Optional selectionMode As Integer = 0, Optional minSize As Integer = 0, Optional maxSize As Integer = 0, Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True) As Boolean
            Try
                ' Assigns the number to the first select in the container and fires a bubbling
                ' change event, so handlers attached on ancestors also see it. If no option has
                ' that value, the select ends up with no selection and the method still returns
                ' true.
                Dim js As String = String.Format("(function(){{ var c=document.querySelector({0}); if(!c) return false; var sel=c.querySelector('select'); if(!sel) return false; sel.value={1}; sel.dispatchEvent(new Event('change',{{bubbles:true}})); return true; }})()", _
                                                 JsonConvert.ToString(containerSelector), targetSize)
                Return ExecuteJSBool(js)
            Catch ex As Exception
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 通过选项索引设置每页条数
        ''' </summary>
        ''' <param name="optionIndex">选项索引(0=第一个选项)</param>
        ''' <param name="containerSelector">分页容器选择器, 默认".fixed-table-pagination"</param>
        ''' <param name="autoAdjust">保留参数(未使用)，保持兼容性</param>
        ''' <param name="wait">True=若操作后页面发生跳转，执行等待页面加载完成，False=不等待</param>
        ''' <returns>成功返回True, 失败返回False</returns>
        Public Function SubPageSetSizeByIndex(optionIndex As Integer, Optional containerSelector As String = ".fixed-table-pagination", Optional autoAdjust As Boolean = True, Optional wait As Boolean = True) As Boolean
            Try
                ' optionIndex fills both {1} and {2}. The options[{1}] test makes an out-of-range
                ' or negative index return false before anything is changed.
                Dim js As String = String.Format("(function(){{ var c=document.querySelector({0}); if(!c) return false; var sel=c.querySelector('select'); if(!sel||!sel.options[{1}]) return false; sel.selectedIndex={2}; sel.dispatchEvent(new Event('change',{{bubbles:true}})); return true; }})()", _
                                                 JsonConvert.ToString(containerSelector), optionIndex, optionIndex)
                Return ExecuteJSBool(js)
            Catch ex As Exception
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 跳转到指定页码
        ''' </summary>
        ''' <param name="pageNum">目标页码(从1开始)</param>
        ''' <param name="containerSelector">分页容器选择器, 默认".fixed-table-pagination"</param>
        ''' <param name="wait">True=若操作后页面发生跳转，执行等待页面加载完成，False=不等待</param>
        ''' <returns>成功返回True, 失败返回False</returns>
        Public Function SubPageGoTo(pageNum As Integer, Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True) As Boolean
            Try
                ' Page numbers below 1 are raised to 1 before any lookup.
                If pageNum < 1 Then pageNum = 1
                ' A Nothing selector becomes "". The scripts then find no container and report
                ' "not found" or false.
                Dim qJson As String = JsonConvert.ToString(If(containerSelector, ""))
                Dim pgs As String = pageNum.ToString()
                ' 先尝试 1:1 点击目标页码按钮（兼容各大分页插件）
                ' 返回 "1"=成功点击 / "2"=已在目标页 / "0"=未找到元素 / "-1"=异常
                Dim jsClick As String = "(function(){try{" & _
                    "var c=(" & qJson & ")?document.querySelector(" & qJson & "):null;" & _
                    "if(!c)return '0';" & _
                    "var items=c.querySelectorAll('.page-item a,.page-number a,.pagination li a,.pagination a');" & _
                    "for(var i=0;i<items.length;i++){var t=(items[i].textContent||'').trim();if(t==='" & pgs & "'){" & _
                    " var li=items[i].closest('li')||items[i].parentElement;" & _
                    " if(li&&(li.classList.contains('disabled')||li.classList.contains('active')))return '2';" & _
                    " items[i].click();return '1';}}" & _
                    "return '0';}catch(e){return '-1';}})()"
                ' A pager link must read exactly the page number after trimming. A link reading
                ' "..." or "3 »" does not match page 3.
                Dim r As String = ExecuteJS(jsClick)
                ' After a real click, the method optionally waits for network activity to settle
                ' before reporting success.
                If r = "1" Then
                    If wait Then WaitForNetworkIdle(15, 500, 200)
                    Return True
                ElseIf r = "2" Then
                    Return True
                End If
                ' fallback: input-number goto（兼容有跳转输入框的分页组件）
                Dim js As String = "(function(){try{var c=(" & qJson & ")?document.querySelector(" & qJson & "):null;" & _
                    "if(!c)return false;" & _
                    "var inputs=c.querySelectorAll('input[type=""text""],input[type=""number""],input[type=""tel""]');" & _
                    "for(var i=0;i<inputs.length;i++){ var el=inputs[i]; el.value='" & pgs & "';" & _
                    " el.dispatchEvent(new Event('input',{bubbles:true})); el.dispatchEvent(new Event('change',{bubbles:true}));" & _
                    " el.dispatchEvent(new KeyboardEvent('keydown',{key:'Enter',keyCode:13,which:13,bubbles:true}));" & _
                    " el.dispatchEvent(new KeyboardEvent('keyup',{key:'Enter',keyCode:13,which:13,bubbles:true})); return true;}" & _
                    "return false;}catch(e){return false;}})()"
                ' True here means an input was found and the events were fired, not that the page
                ' actually changed.
                Dim rr As Boolean = ExecuteJSBool(js)
                ' The nested single-line If waits only when both rr and wait are True.
                If rr Then If wait Then WaitForNetworkIdle(15, 500, 200)
                Return rr
            Catch ex As Exception
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 下一页
        ''' </summary>
        ''' <param name="containerSelector">分页容器选择器, 默认".fixed-table-pagination"</param>
        ''' <param name="wait">True=若操作后页面发生跳转，执行等待页面加载完成，False=不等待</param>
        ''' <returns>成功返回True, 失败返回False</returns>
        ''' <remarks>下一页按钮不存在或已禁用(已是最后一页)时返回False</remarks>
        Public Function SubPageNext(Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True) As Boolean
            Try
                ' The script replies '1' when it clicks, '0' when there is no container, no next
                ' control or an error, and '-2' when the control is disabled or in an active or
                ' disabled item. Only '1' counts as success, so being on the last page gives
                ' False, and that ends SubPageIterateAllPages.
                Dim js As String = "(function(){try{var c=document.querySelector(" & JsonConvert.ToString(containerSelector) & ");if(!c)return '0';" & _
                    "var next=c.querySelector('.page-next, .pagination .next');" & _
                    "if(!next)return '0';" & _
                    "var li=next.closest('li')||next.parentElement;" & _
                    "if(li&&(li.classList.contains('disabled')||li.classList.contains('active')))return '-2';" & _
                    "if(next.disabled)return '-2';" & _
                    "next.click();return '1';}catch(e){return '0';}})()"
                Dim r As String = ExecuteJS(js)
                If r = "1" Then
                    ' The wait runs only after a real click, never for the '0' and '-2' replies.
                    If wait Then WaitForNetworkIdle(15, 500, 200)
                    Return True
                End If
                Return False
            Catch ex As Exception
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 上一页
        ''' </summary>
        ''' <param name="containerSelector">分页容器选择器, 默认".fixed-table-pagination"</param>
        ''' <param name="wait">True=若操作后页面发生跳转，执行等待页面加载完成，False=不等待</param>
        ''' <returns>成功返回True, 失败返回False</returns>
        Public Function SubPagePrev(Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True) As Boolean
            Try
                ' Unlike SubPageNext, there is no disabled check. The method returns true whenever
                ' a previous control exists, even on the first page.
                Dim js As String = String.Format("(function(){{ var c=document.querySelector({0}); if(!c) return false; var prev=c.querySelector('.page-pre, .pagination .prev'); if(prev){{ prev.click(); return true; }} return false; }})()", JsonConvert.ToString(containerSelector))
                Return ExecuteJSBool(js)
            Catch ex As Exception
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 第一页
        ''' </summary>
        ''' <param name="containerSelector">分页容器选择器, 默认".fixed-table-pagination"</param>
        ''' <param name="wait">True=若操作后页面发生跳转，执行等待页面加载完成，False=不等待</param>
        ''' <returns>成功返回True, 失败返回False</returns>
        Public Function SubPageFirst(Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True) As Boolean
            Try
                ' Returns true whenever a first-page control exists, whatever state it is in.
                Dim js As String = String.Format("(function(){{ var c=document.querySelector({0}); if(!c) return false; var first=c.querySelector('.page-first, .pagination .first'); if(first){{ first.click(); return true; }} return false; }})()", JsonConvert.ToString(containerSelector))
                Return ExecuteJSBool(js)
            Catch ex As Exception
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 最后一页
        ''' </summary>
        ''' <param name="containerSelector">分页容器选择器, 默认".fixed-table-pagination"</param>
        ''' <param name="wait">True=若操作后页面发生跳转，执行等待页面加载完成，False=不等待</param>
        ''' <returns>成功返回True, 失败返回False</returns>
        Public Function SubPageLast(Optional containerSelector As String = ".fixed-table-pagination", Optional wait As Boolean = True) As Boolean
            Try
                ' Returns true whenever a last-page control exists, whatever state it is in.
                Dim js As String = String.Format("(function(){{ var c=document.querySelector({0}); if(!c) return false; var last=c.querySelector('.page-last, .pagination .last'); if(last){{ last.click(); return true; }} return false; }})()", JsonConvert.ToString(containerSelector))
                Return ExecuteJSBool(js)
            Catch ex As Exception
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                Return False
            End Try
        End Function

#End Region

#Region "分页遍历操作（中级-遍历分页）"

        ''' <summary>
        ''' 底层遍历：遍历所有分页,提取每一页的数据列表,返回一个json字符串
        ''' </summary>
        ''' <param name="No">序号，默认值1</param>
        ''' <param name="staySeconds">提取停留时间（秒），默认1秒</param>
        ''' <param name="maxPages">分页最大数量，默认100页</param>
        ''' <param name="containerSelector">分页容器选择器</param>
        ''' <param name="No_遍历分页_提取列表json1">提取列表数据json，默认空字符串</param>
        ''' <returns>所有页的合并数据 JSON</returns>
        ''' <remarks>单页数据解析失败时记录日志并继续；无下一页时结束</remarks>
        Public Function SubPageIterateAllPages(Optional No As Integer = 1, Optional staySeconds As Single = 1, Optional maxPages As Integer = 100, Optional containerSelector As String = ".fixed-table-pagination", Optional No_遍历分页_提取列表json1 As String = "") As String
            ' Rows from every page visited are gathered into one flat array in page order.
            Dim allData As New JArray()
            Dim pageCount As Integer = 0
            ' maxPages limits how many pages are read. With maxPages 3, pages 1 to 3 are read, but
            ' the third Next click still runs, so the browser ends on page 4. With maxPages 0,
            ' nothing is read and "[]" is returned.
            While pageCount < maxPages
                ' The table selector and arguments are fixed, and containerSelector is not used
                ' here. The reply is expected to be a JSON object holding a "data" array.
                Dim json As String = SerializeTable("table[id][style]", "", "all", "", False, "alldata", 1, 0F, "", "", "", "")
                Try
                    ' A page whose reply does not parse is logged and skipped, and the loop still
                    ' moves on to the next page.
                    Dim jObj As JObject = JObject.Parse(json)
                    ' TryCast gives Nothing when "data" is missing or is not an array, so such a
                    ' page adds no rows.
                    Dim dataArray As JArray = TryCast(jObj("data"), JArray)
                    If dataArray IsNot Nothing Then
                        For Each item As JToken In dataArray
                            allData.Add(item)
                        Next
                    End If
                Catch ex As Exception
                    Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                End Try
                ' Stops as soon as there is no enabled Next control. Otherwise SubPageNext waits
                ' for the network after clicking.
                If Not SubPageNext(containerSelector, True) Then Exit While
                ' Waits for the list to be ready again before the next read, so the same page is
                ' not read twice.
                WaitListReady(0, containerSelector, "table[id][style]", 20F, "")
                ' Converts seconds to milliseconds. For example, 1.5 gives 1500 ms of extra pause
                ' after each page turn.
                Thread.Sleep(CInt(staySeconds * 1000))
                pageCount += 1
            End While
            ' The merged rows are written as compact JSON with no indentation.
            Return allData.ToString(Newtonsoft.Json.Formatting.None)
        End Function

#End Region

#Region "基础功能"

        ''' <summary>
        ''' 导航到指定URL, 检测导航是否成功
        ''' </summary>
        ''' <param name="url">目标URL</param>
        ''' <param name="timeoutSeconds">等待URL匹配的超时时间（秒），默认30秒</param>
        ''' <param name="No">序号，默认值1</param>
        ''' <param name="No仅完整网址_当前页面1新开页面2">配合No使用：1=当前页面，2=新开页面</param>
        ''' <returns>导航成功返回True（检测到CurrentUrl匹配）, 失败/超时返回False</returns>
        ''' <remarks>异常时记录日志并返回False</remarks>
        Public Function Navigate(url As String, Optional timeoutSeconds As Single = 30, Optional No As Integer = 1, Optional No仅完整网址_当前页面1新开页面2 As String = "") As Boolean
            Try
                If _core Is Nothing Then Return False
                ' Navigation is only started here. The loop below polls Source until it looks like
                ' the target or the timeout passes.
                _core.Navigate(url)
                Dim sw As Stopwatch = Stopwatch.StartNew()
                ' The timeout is in seconds, compared against elapsed milliseconds, and Source is
                ' checked every 200 ms.
                While sw.ElapsedMilliseconds < timeoutSeconds * 1000
                    ' Trailing slashes are removed and case is ignored on both sides. A target
                    ' ending in "/" therefore matches a source without it, and a source that
                    ' extends the target, such as the target plus a query string, also matches. If
                    ' the page is already at the target, this can succeed before the new
                    ' navigation finishes.
                    Dim curUrl As String = _core.Source.TrimEnd("/"c).ToLower()
                    Dim targetUrl As String = url.TrimEnd("/"c).ToLower()
                    If curUrl = targetUrl OrElse curUrl.Contains(targetUrl) Then
                        Return True
                    End If
                    Thread.Sleep(200)
                End While
                ' Reaching the timeout without a match gives False, even if the page is still
                ' loading.
                Return False
            Catch ex As Exception
                Log("[Phase2a-Catch] " & ex.GetType().Name & ": " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 底层：获取页面 Url - 当前页面完整网址，只返回一个字符串
        ''' </summary>
        ''' <returns>页面完整网址URL字符串</returns>
        ''' <remarks>直接读取 _core.Source 属性，异常不发生</remarks>
        Public Function Url() As String
            ' Without a core, the result is an empty string rather than Nothing.
            If _core Is Nothing Then Return ""
            Return _core.Source
        End Function

        ''' <summary>
        ''' 底层：获取所有页面 Urls - 当前页面完整网址，只返回一个数组
        ''' </summary>
        ''' <returns>所有页面完整网址URL数组</returns>
        ''' <remarks>目前只有一个核心返回一个数组， 网址操作 _core.Source 属性，异常不发生</remarks>
        Public Function Urls() As Object
            ' Always returns a one-element array. It holds "" without a core, or the current
            ' Source otherwise, returned as Object.
            If _core Is Nothing Then Return New String() {""}
            Return New String() {_core.Source}
        End Function

        ''' <summary>
        ''' 底层：获取页面 Title - 当前页面标题，只返回一个字符串
        ''' </summary>
        ''' <returns>页面标题字符串</returns>
        ''' <remarks>直接读取 _core.DocumentTitle 属性，异常不发生</remarks>
        Public Function Title() As String
            ' Without a core, the result is an empty string rather than Nothing.
            If _core Is Nothing Then Return ""
            Return _core.DocumentTitle
        End Function

        ''' <summary>
        ''' 底层：获取所有页面 Titles - 当前页面标题，只返回一个数组
        ''' </summary>
        ''' <returns>所有页面标题字符串数组</returns>
        ''' <remarks>目前只有一个核心返回一个数组, 直接读取 _core.DocumentTitle 属性，异常不发生</remarks>
        Public Function Titles() As Object
            ' Always returns a one-element array holding "" or the current document title,
            ' returned as Object.
            If _core Is Nothing Then Return New String() {""}
            Return New String() {_core.DocumentTitle}
        End Function

#End Region

    End Class
End Namespace
