' Reads the list table of a query page into a 1-based two-dimensional object array plus a JSON
' array, and returns both in a dictionary whose keys appear in both English and Chinese. It also
' flattens a declaration body JSON: it attaches the tax summary and tax detail values, then turns
' the dictionary-valued popup columns into positional strings separated by the full-width bar. The
' encode, decode and old-format parse helpers serve that flattening. The last function joins one
' column of a 2D array into a titled count string. Each list reader runs in a fixed order: license
' check, field parsing, frame switch, table read, parse, then assembly.
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json

Namespace CDPWebSocket
    Partial Public Class CDPWebSocket
        Implements ICDPWebSocket


        '----------------------------swGetQueryList 报关单查询页面获取列表 ----------

        ''' <summary>
        ''' 获取报关单查询页面的列表
        '''  支持部分行的读取
        ''' </summary>
        ''' <param name="appName">调用者AppName</param>
        ''' <param name="fieldList">要读取的字段列表，|隔开</param>
        ''' <param name="No2_所有行1选中行2">"所有行1选中行2"</param>
        ''' <param name="full">是否使用全页面迭代分页采集（默认 false）。
        ''' true = 遍历全部分页采集合并；
        ''' false = 按当前表格序列化读取。</param>
        ''' <returns>object[,] rows 对象|Array[n行][m列]  二维数组,Json String 对象|json数组 </returns>
        Public Function swGetQueryList(Optional appName As String = "", Optional fieldList As String = "",
                                       Optional No2_所有行1选中行2 As Integer = 1,
                                       Optional full As Boolean = False) As DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.swGetQueryList
            ' Every path returns this dictionary. Whenever "status" is set, "状态" gets the same
            ' value, so callers reading either key see the same result.
            Dim dic As New DictionaryCOM.DictionaryCOM
            Try
                ' The license check runs before anything touches the page, so a failed check reads
                ' no table at all.
                If Not mApi.CheckLicenseFast(appName, 0, 0, False, True) Then
                    dic("status") = "error:授权验证未通过（本功能需授权使用，请联系软件提供方获取授权后重试）"
                    dic("状态") = dic("status")
                    Return dic
                End If

                '--------------解析 FieldList 为字段数组-----------;
                Dim fieldList2 As String = If(fieldList, "").Trim
                ' A Nothing or whitespace-only field list falls back to the default list; the
                ' trimmed text is also what the table readers receive.
                If fieldList2 = "" Then fieldList2 = SW_QUERY_LIST_FIELDLIST ' 使用默认字段列表
                ' The parsed array sets the column count and order of the output. Entries that
                ' begin with "__placeholder_" are handled specially further down.
                Dim fields() As String = mJson.PlaceHolderFields(fieldList2, True)
                If fields Is Nothing OrElse fields.Length = 0 Then
                    dic("status") = "error:字段表解析为空"
                    dic("状态") = dic("status")
                    Return dic
                End If

                '----------显式切换到可见的 frame------
                Try
                    ' Targets a named iframe whose style does not contain "display: none;". Any
                    ' exception is swallowed, so reading continues in whatever context is current.
                    SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                Catch : End Try

                '--------SerializeTable 读行;--- full=True 时走全页面迭代分页采集----------
                Dim listJSON As String = If(full,
                    CStr(Me.SubPageIterateAllPages(1, 1, 100,
                        SW_TRV_CONT_SEL, SW_TRV_TABLE_SEL, fieldList2, True, "")),
                    Me.SerializeTable(SW_TRV_TABLE_SEL, "", "body", fieldList2, False, "alldata", No2_所有行1选中行2, 0, "", "", "", ""))
                ' Both branches produce text: either full pagination (arguments 1, 1, 100) or a
                ' single-table read that honours the all/selected row switch. Empty text means
                ' nothing could be read.
                If String.IsNullOrEmpty(listJSON) Then
                    dic("status") = "error:列表序列化返回空（请确认已在报关数据查询页面且列表已加载）"
                    dic("状态") = dic("status")
                    Return dic
                End If

                '-------- 解析 SerializeTable 的 JArray/JObject(含error检查) ----------
                Dim rowsA As JArray = Nothing
                ' Holds an error reported by the reader, or a parse failure. A non-empty value
                ' always wins over any rows that were parsed.
                Dim errMsg As String = ""
                Try
                    ' Two shapes are accepted: a bare array of row objects, or an object carrying
                    ' "error" and "rows". Text starting with any other character leaves rowsA as
                    ' Nothing, which the check below reports.
                    If listJSON.TrimStart().StartsWith("[") Then
                        rowsA = JArray.Parse(listJSON)
                    ElseIf listJSON.TrimStart().StartsWith("{") Then
                        Dim rowsO As JObject = JObject.Parse(listJSON)
                        Dim errTok = rowsO("error")
                        If errTok IsNot Nothing AndAlso errTok.ToString <> "" Then errMsg = errTok.ToString
                        ' If "rows" is missing or is not an array, TryCast yields Nothing instead
                        ' of throwing.
                        rowsA = TryCast(rowsO("rows"), JArray)
                    End If
                Catch ex As Exception
                    ' Parse exceptions are turned into the error message, so they take the error
                    ' return below rather than the outer Catch.
                    errMsg = "响应解析失败 " & ex.Message
                End Try
                If errMsg <> "" Then
                    dic("status") = "error:" & errMsg
                    dic("状态") = dic("status")
                    Return dic
                End If
                If rowsA Is Nothing Then
                    dic("status") = "error:未取得列表行（请确认已在报关数据查询页面且已完成查询）"
                    dic("状态") = dic("status")
                    Return dic
                End If

                '--------------------------Json 拼装（按"输入字段数组"过滤，占位列不回传）-----------------------
                Dim rowCount As Integer = rowsA.Count
                ' The row dimension is at least 1, so the array is never zero-length. With zero
                ' rows the caller gets a 1×n array of empty strings and a count of 0.
                Dim upper As Integer = If(rowCount > 0, rowCount, 1)
                ' Both dimensions start at 1. For example, 3 rows and 5 fields give indices (1..3,
                ' 1..5).
                Dim fieldsStr As Array = Array.CreateInstance(GetType(Object), New Integer() {upper, fields.Length}, New Integer() {1, 1})  ' 二维数组 object[rows, fields]
                Dim fromArr As New JArray

                Dim col1IsPlaceholder As Boolean = fields(0).StartsWith("__placeholder_")
                ' Every cell is filled with "" first, so rows that are skipped and the zero-row
                ' case hold empty strings rather than Nothing.
                For i = 1 To upper
                    For j = 1 To fields.Length
                        fieldsStr.SetValue("", i, j)
                    Next
                Next
                For i = 1 To rowCount
                    ' Array row i maps to JArray index i-1. A non-object entry leaves its array
                    ' row blank and adds nothing to the JSON, so the JSON array can be shorter
                    ' than "count".
                    Dim rowObj As JObject = TryCast(rowsA(i - 1), JObject)
                    If rowObj Is Nothing Then Continue For
                    Dim rowOut As New JObject
                    ' 按 FieldList 指定顺序读取列，第1列为占位时填序号，序号不回传
                    For j = 1 To fields.Length
                        If j = 1 AndAlso col1IsPlaceholder Then
                            ' A placeholder first column gets the 1-based row number, so the third
                            ' row gets "3". This cell never goes into the JSON row.
                            fieldsStr.SetValue(i.ToString, i, j)
                        Else
                            Dim v As String = ""
                            Dim tok As JToken = Nothing
                            ' A missing key or a JSON null both give "". Any other token uses its
                            ' ToString text, which is then trimmed.
                            If rowObj.TryGetValue(fields(j - 1), tok) AndAlso tok IsNot Nothing AndAlso tok.Type <> JTokenType.Null Then v = tok.ToString
                            v = If(v, "").Trim
                            fieldsStr.SetValue(v, i, j)
                            ' Placeholder columns after the first still fill their array cell with
                            ' the row's value, but they are left out of the JSON object.
                            If Not fields(j - 1).StartsWith("__placeholder_") Then rowOut(fields(j - 1)) = v
                        End If
                    Next
                    fromArr.Add(rowOut)
                Next

                ' Uses Json.NET's default indented formatting.
                Dim jsonStr As String = fromArr.ToString
                dic("json") = jsonStr
                dic("rows") = fieldsStr
                ' Counts every entry of rowsA, including entries skipped because they were not
                ' objects.
                dic("count") = rowCount
                dic("Json") = jsonStr
                dic("数据") = fieldsStr
                dic("行数") = rowCount
                dic("status") = "ok"
                dic("状态") = "ok"
                Return dic
            Catch ex As Exception
                ' Any unexpected exception becomes an error status; the data keys are not set on
                ' this path.
                dic("status") = "error:" & ex.Message
                dic("状态") = dic("status")
                Return dic
            End Try
        End Function


        '--------------------------swGetInvtQueryList 保税清单查询页面获取列表----------

        ''' <summary>
        ''' 获取保税清单查询页面的列表
        ''' </summary>
        ''' <param name="appName">调用者AppName</param>
        ''' <param name="fieldList">要读取的字段列表，|隔开</param>
        ''' <param name="No2_所有行1选中行2">"所有行1选中行2"</param>
        ''' <param name="full">是否使用全页面迭代分页采集（同 swGetQueryList，默认 false）</param>
        ''' <returns>object[,] rows 对象|Array[n行][m列]  二维数组,Json String 对象|json数组 </returns>
        Public Function swGetInvtQueryList(Optional appName As String = "", Optional fieldList As String = "",
                                           Optional No2_所有行1选中行2 As Integer = 1,
                                           Optional full As Boolean = False) As DictionaryCOM.DictionaryCOM Implements ICDPWebSocket.swGetInvtQueryList
            ' Follows the same steps as swGetQueryList, except for its default field list, its
            ' error texts and its handling of the second placeholder column.
            Dim dic As New DictionaryCOM.DictionaryCOM
            Try
                If Not mApi.CheckLicenseFast(appName, 0, 0, False, True) Then
                    dic("status") = "error:授权验证未通过（本功能需授权使用，请联系软件提供方获取授权后重试）"
                    dic("状态") = dic("status")
                    Return dic
                End If

                '--------------解析 FieldList 为字段数组-----------;
                Dim fieldList2 As String = If(fieldList, "").Trim
                If fieldList2 = "" Then fieldList2 = SW_INVT_QUERY_LIST_FIELDLIST ' 使用默认字段列表
                Dim fields() As String = mJson.PlaceHolderFields(fieldList2, True)
                If fields Is Nothing OrElse fields.Length = 0 Then
                    dic("status") = "error:字段表解析为空"
                    dic("状态") = dic("status")
                    Return dic
                End If

                '----------显式切换到可见的 frame------
                Try
                    SwitchToFrame(False, "iframe[name]:not([style*=""display: none;""])", Nothing)
                Catch : End Try

                '--------SerializeTable 读行; full=True 走全页面迭代分页采集----------
                Dim listJSON As String = If(full,
                    CStr(Me.SubPageIterateAllPages(1, 1, 100,
                        SW_TRV_CONT_SEL, SW_TRV_TABLE_SEL, fieldList2, True, "")),
                    Me.SerializeTable(SW_TRV_TABLE_SEL, "", "body", fieldList2, False, "alldata", No2_所有行1选中行2, 0, "", "", "", ""))
                If String.IsNullOrEmpty(listJSON) Then
                    ' The table selectors and pagination arguments are the same as in the
                    ' declaration query, so only the messages differ.
                    dic("status") = "error:列表序列化返回空（请确认已在保税核注清单查询页面且列表已加载）"
                    dic("状态") = dic("status")
                    Return dic
                End If

                '-------- 解析 SerializeTable 的 JArray/JObject(含error检查) ----------
                Dim rowsA As JArray = Nothing
                Dim errMsg As String = ""
                Try
                    If listJSON.TrimStart().StartsWith("[") Then
                        rowsA = JArray.Parse(listJSON)
                    ElseIf listJSON.TrimStart().StartsWith("{") Then
                        Dim rowsO As JObject = JObject.Parse(listJSON)
                        Dim errTok = rowsO("error")
                        If errTok IsNot Nothing AndAlso errTok.ToString <> "" Then errMsg = errTok.ToString
                        rowsA = TryCast(rowsO("rows"), JArray)
                    End If
                Catch ex As Exception
                    errMsg = "响应解析失败 " & ex.Message
                End Try
                If errMsg <> "" Then
                    dic("status") = "error:" & errMsg
                    dic("状态") = dic("status")
                    Return dic
                End If
                If rowsA Is Nothing Then
                    dic("status") = "error:未取得列表行（请确认已在保税核注清单查询页面且已完成查询）"
                    dic("状态") = dic("status")
                    Return dic
                End If

                '--------------------------Json 拼装（按"输入字段数组"过滤，占位列不回传）-----------------------
                Dim rowCount As Integer = rowsA.Count
                Dim upper As Integer = If(rowCount > 0, rowCount, 1)
                Dim fieldsStr As Array = Array.CreateInstance(GetType(Object), New Integer() {upper, fields.Length}, New Integer() {1, 1})  ' 二维数组 object[rows, fields]
                Dim fromArr As New JArray

                Dim col1IsPlaceholder As Boolean = fields(0).StartsWith("__placeholder_")
                ' The second column is only checked when at least two fields were parsed, which
                ' keeps fields(1) in range.
                Dim col2IsPlaceholder As Boolean = fields.Length > 1 AndAlso fields(1).StartsWith("__placeholder_")
                ' InvtGetModuleName is called once, and only when needed. The same text is then
                ' reused for every row.
                Dim col2val As String = If(col2IsPlaceholder, InvtGetModuleName(), "")
                For i = 1 To upper
                    For j = 1 To fields.Length
                        fieldsStr.SetValue("", i, j)
                    Next
                Next
                For i = 1 To rowCount
                    Dim rowObj As JObject = TryCast(rowsA(i - 1), JObject)
                    If rowObj Is Nothing Then Continue For
                    Dim rowOut As New JObject
                    ' 按 FieldList 指定顺序读取列，第1列为占位时填序号，第2列为占位时填模块名，均不回传
                    For j = 1 To fields.Length
                        If j = 1 AndAlso col1IsPlaceholder Then
                            fieldsStr.SetValue(i.ToString, i, j)
                        Else
                            If j = 2 AndAlso col2IsPlaceholder Then
                                ' The module name goes into the array only. Because the column is
                                ' a placeholder, it is not passed into the JSON row.
                                fieldsStr.SetValue(col2val, i, j)
                            Else
                                Dim v As String = ""
                                Dim tok As JToken = Nothing
                                If rowObj.TryGetValue(fields(j - 1), tok) AndAlso tok IsNot Nothing AndAlso tok.Type <> JTokenType.Null Then v = tok.ToString
                                v = If(v, "").Trim
                                fieldsStr.SetValue(v, i, j)
                                If Not fields(j - 1).StartsWith("__placeholder_") Then rowOut(fields(j - 1)) = v
                            End If
                        End If
                    Next
                    fromArr.Add(rowOut)
                Next

                Dim jsonStr As String = fromArr.ToString
                dic("json") = jsonStr
                dic("rows") = fieldsStr
                dic("count") = rowCount
                dic("Json") = jsonStr
                dic("数据") = fieldsStr
                dic("行数") = rowCount
                dic("status") = "ok"
                dic("状态") = "ok"
                Return dic
            Catch ex As Exception
                dic("status") = "error:" & ex.Message
                dic("状态") = dic("status")
                Return dic
            End Try
        End Function

        ' ============================================================================
        ' 表格 input 字段彈出窗口值的"位置式"编解码
        ' 把许可证、项汇号、货物对象这三列存的字典，编码为按固定字段顺序的位置序列，
        ' 以全角"｜"分隔；全空返回 ""。
        ' 兼容历史：遇到老格式 "字段=值|字段=值" 也可解码。
        ' ============================================================================
        Private Shared ReadOnly XIANGHUI_POS_FIELDS() As String

        '【表身】拍平到表身json-----------
        Public Function swFlattenBodyJson(ByVal jsonBodyS As String) As String Implements ICDPWebSocket.swFlattenBodyJson
            ' r is never assigned; the function returns the flattened body text.
            Dim r As String = ""
            Dim body As String = ""

            Try
                ' If reading the ".表体" path throws, body becomes "[]", which
                ' FlattenTablePopupFields then returns untouched.
                body = mJson.Get_(jsonBodyS, ".表体")
            Catch
                body = "[]"
            End Try

            Try
                ' Everything up to the Catch is best effort. A failure at any step keeps body as
                ' the last successful step left it.
                Dim totalSummary As String = mJson.Get_(jsonBodyS, ".税单合计")
                Dim itemDetails As String = mJson.Get_(jsonBodyS, ".税单明细")
                '表体数组各项加 itemDetails  totalSummary 空字段
                body = mJson.AddFieldsToArrayItems(body, "$",
                                                        "itemDetails:"""",totalSummary:""""",
                False)
                ' Only element 0 receives the total. With three items, [0] holds the summary and
                ' [1] and [2] keep the empty string added just above.
                body = mJson.Set_(body, "[0].totalSummary", totalSummary, True, True, 0)   '第 0 号的total 
                ' The tax detail value is applied through SetJsonValuesToMatches on the
                ' itemDetails path created by AddFieldsToArrayItems.
                body = mJson.SetJsonValuesToMatches(body, ".itemDetails", itemDetails, False, 0)

            Catch
            End Try

            '表体数组内字段再每个拍平处理：input彈出窗口字段转位置式 ----------
            FlattenTablePopupFields(body)

            ' The text is compact if any popup column changed; otherwise it is as the earlier
            ' steps produced it.
            Return body
        End Function

        ' ---------- 表体数组内字段 拍平处理 ----------
        '  每列数据整理为位置(顺序)的定长字符串，用全角"｜"分隔
        '  值中的换行替换为空格，半角"|"替换为全角"｜"
        '  0. 许可证列表  preDecCiqGoodsLimit
        '  1. 项汇号：preDecCiqXiangHui
        '  2. 目标货物key列表：goodsTargetInput
        ' ---------- ------

        ' 清理单个值：换行转空格，半角竖线转全角竖线
        Private Shared Function PopupPosSanitize(ByVal v As String) As String
            ' Nothing becomes "", so callers can concatenate the result without a check.
            If v Is Nothing Then Return ""
            Dim s As String = v
            ' CRLF is replaced first so that the pair yields one space rather than two. For
            ' example, "a" CRLF "b" becomes "a b".
            s = s.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ") ' 多行情况时：把回车换行统一替换为空格
            s = s.Replace("|"c, "｜"c) ' 半角竖线替换为全角竖线
            Return s.Trim
        End Function

        ' 位置式编码：把 dict 按给定 fields 顺序拼成 "｜"分隔 的一行。全空返回 ""。
        Private Shared Function EncodePopupPositional(ByVal d As Dictionary(Of String, String), ByVal fields() As String) As String
            ' The result is "" when the dictionary is Nothing, when no field is present or every
            ' value is empty, and on any exception. For example, fields {A,B,C} with
            ' d={A:"x",C:"y"} give "x｜｜y".
            Try
                Dim allEmpty As Boolean = True
                Dim sb As New System.Text.StringBuilder
                For i = 0 To fields.Length - 1
                    ' A bar goes before every field after the first, so n fields yield n-1 bars
                    ' whenever the result is not empty.
                    If i > 0 Then sb.Append("｜"c)
                    Dim val As String = ""
                    ' Whether the key lookup ignores case depends on the dictionary's comparer;
                    ' every caller shown builds its dictionary with OrdinalIgnoreCase.
                    If d IsNot Nothing AndAlso d.ContainsKey(fields(i)) Then val = PopupPosSanitize(d(fields(i)))
                    If val <> "" Then allEmpty = False
                    sb.Append(val)
                Next
                If allEmpty Then Return ""
                Return sb.ToString
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ' 是否已是"位置式"串（含 ｜ 且段数吻合）
        Private Shared Function IsPopupPositional(ByVal s As String, ByVal fieldCount As Integer) As Boolean
            If String.IsNullOrEmpty(s) Then Return False
            ' At least one full-width bar and an exact segment count are required. With 3 fields,
            ' "a｜b｜c" is positional and "a｜b" is not; a one-field list can never qualify.
            If s.Contains("｜") Then
                Dim parts() As String = s.Split("｜"c)
                If parts.Length = fieldCount Then Return True '长度一致，是位置式
                Return False
            Else
                Return False
            End If
        End Function

        ' 位置序列 -> Dict（按固定顺序定义；空元素视为未选）
        Private Shared Function DecodePopupPositional(ByVal s As String, ByVal fields() As String) As Dictionary(Of String, String)
            ' Keys ignore case. For example, fields {A,B,C} and "x｜y" give A=x, B=y, C="".
            Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Dim parts() As String = s.Split("｜"c)
            For i = 0 To fields.Length - 1
                ' 段数不够的以""补齐，多余的忽略
                d(fields(i)) = If(i < parts.Length, parts(i), "")
            Next
            Return d
        End Function

        ' 老格式 "字段=值|字段=值" -> Dict
        Private Shared Function ParseOldPopupKv(ByVal s As String) As Dictionary(Of String, String)
            Dim d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            If String.IsNullOrEmpty(s) Then Return d
            ' Splits on the half-width bar, which is the separator of the old key=value format.
            Dim kvs() As String = s.Split("|"c)
            For Each kv As String In kvs
                Dim idx As Integer = kv.IndexOf("="c)
                ' Entries without "=" or with a leading "=" are skipped. The key is trimmed but
                ' the value is not, so "a=1|=2|b=x=y" gives a=1 and b="x=y".
                If idx <= 0 Then       'kv 中非法 项：idx=-1 无=号 ;  or =0 前导=
                    Continue For
                Else
                    ' A repeated key overwrites the earlier value without raising an error.
                    d(kv.Substring(0, idx).Trim()) = kv.Substring(idx + 1)
                End If

            Next
            Return d
        End Function

        ' 把表体数组中 preDecCiqGoodsLimit / preDecCiqXiangHui  / goodsTargetInput 三列，
        '转成位置式字符串 ----------
        Private Sub FlattenTablePopupFields(ByRef json As String)
            ' An empty string or the literal "[]" is left unchanged.
            If String.IsNullOrEmpty(json) OrElse json = "[]" Then Return
            Try
                ' json is reassigned only at the very end, so any exception in this block,
                ' including a non-object array element, leaves the caller's text as it was.
                Dim body As JArray = JArray.Parse(json)
                Dim changed As Boolean = False
                ' preDecCiqGoodsLimit 许可证列表,一行  多字典行 集合Jarray 每行是一个JObject
                ' preDecCiqXiangHui 项汇号 一行 一个字典jObject
                ' goodsTargetInput  货物key  一行 一个字典jObject
                For Each obj As JObject In body
                    ' -------------1 处理 许可证列表 preDecCiqGoodsLimit  多行一个Jarray-------------
                    Dim gl As JToken = obj("preDecCiqGoodsLimit")
                    ' The license list may arrive as JSON text. A string starting with "[" is
                    ' parsed back in place; if parsing fails, the string stays and the array
                    ' branch is skipped.
                    If gl IsNot Nothing AndAlso gl.Type = JTokenType.String Then
                        Dim glText As String = gl.ToString().Trim()
                        If glText.StartsWith("[") Then
                            Try
                                obj("preDecCiqGoodsLimit") = JToken.Parse(glText) ' 字符串再次转换回json对象 
                                gl = obj("preDecCiqGoodsLimit")
                            Catch
                            End Try
                        End If
                    End If
                    ' Each object item is encoded with LICENSE_POS_FIELDS, items that are all
                    ' empty are dropped, and the lines are joined with LF. Two licences give "a｜b"
                    ' LF "c｜d", and an empty array gives "".
                    If gl IsNot Nothing AndAlso gl.Type = JTokenType.Array Then
                        Dim lines As New List(Of String)
                        For Each it As JToken In CType(gl, JArray)
                            Dim io As JObject = TryCast(it, JObject)
                            If io Is Nothing Then Continue For
                            Dim dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                            For Each prop As JProperty In io.Properties()
                                dict(prop.Name) = If(prop.Value Is Nothing OrElse prop.Value.Type = JTokenType.Null, "", prop.Value.ToString())
                            Next
                            Dim dEnc As String = EncodePopupPositional(dict, LICENSE_POS_FIELDS)
                            If dEnc <> "" Then lines.Add(dEnc)
                        Next
                        ' The implicit String-to-JToken conversion stores the joined text as a
                        ' string value.
                        obj("preDecCiqGoodsLimit") = CType(Join(lines.ToArray(), vbLf), JToken)
                        changed = True
                    End If

                    ' --------- 处理 项汇号--------------
                    Dim xh As JToken = obj("preDecCiqXiangHui")
                    ' A string starting with "{" is parsed back into an object for the branch
                    ' below. A string holding both "=" and "|" is read as the old key=value form
                    ' and re-encoded. Any other string is kept as it is.
                    If xh IsNot Nothing AndAlso xh.Type = JTokenType.String Then
                        Dim xhText As String = xh.ToString().Trim()
                        If xhText.StartsWith("{") Then
                            Try
                                obj("preDecCiqXiangHui") = JToken.Parse(xhText) ' 字符串再次转换回json对象 
                                xh = obj("preDecCiqXiangHui")
                            Catch : End Try
                        ElseIf xhText.Contains("=") AndAlso xhText.Contains("|") Then
                            Dim ddd As Dictionary(Of String, String) = ParseOldPopupKv(xhText)
                            obj("preDecCiqXiangHui") = EncodePopupPositional(ddd, XIANGHUI_POS_FIELDS)
                            changed = True
                        End If
                    End If

                    ' This also catches a value just parsed from text, because xh was re-read
                    ' after the parse.
                    If xh IsNot Nothing AndAlso xh.Type = JTokenType.Object Then
                        Dim dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        For Each prop As JProperty In CType(xh, JObject).Properties()
                            dict(prop.Name) = If(prop.Value Is Nothing OrElse prop.Value.Type = JTokenType.Null, "", prop.Value.ToString())
                        Next
                        obj("preDecCiqXiangHui") = EncodePopupPositional(dict, XIANGHUI_POS_FIELDS)
                        changed = True
                    End If
                    ' -------------goodsTargetInput 处理-----------
                    Dim tgt As JToken = obj("goodsTargetInput")
                    ' An object is encoded directly. For a string, one that is already positional
                    ' stays; one containing "=" is read as the old form, even a single "k=v" with
                    ' no bar; anything else is left unchanged.
                    If tgt IsNot Nothing AndAlso tgt.Type = JTokenType.Object Then
                        Dim tio As JObject = CType(tgt, JObject)
                        Dim dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        For Each prop As JProperty In tio.Properties()
                            dict(prop.Name) = If(prop.Value Is Nothing OrElse prop.Value.Type = JTokenType.Null, "", prop.Value.ToString())
                        Next
                        obj("goodsTargetInput") = EncodePopupPositional(dict, GOODS_POS_FIELDS)
                        changed = True
                    ElseIf tgt IsNot Nothing AndAlso tgt.Type = JTokenType.String Then
                        Dim tgs As String = tgt.ToString()
                        If tgs <> "" Then
                            If IsPopupPositional(tgs, GOODS_POS_FIELDS.Length) Then
                                ' 已是位置式的
                            ElseIf tgs.Contains("=") Then
                                Dim d As Dictionary(Of String, String) = ParseOldPopupKv(tgs)
                                obj("goodsTargetInput") = EncodePopupPositional(d, GOODS_POS_FIELDS)
                                changed = True
                            End If
                        End If
                    End If

                Next
                ' The text is re-serialized only if some column was rewritten, in compact form, so
                ' untouched input keeps its original formatting.
                If changed Then json = body.ToString(Newtonsoft.Json.Formatting.None)

            Catch ex As Exception
                '拍平失败：原json有错误 或 Json.net解析/操作 有错误
                DebugLog(String.Format("[FlattenTablePopupFields] 拍平失败: {0}", ex.Message))
            End Try

        End Sub

        '==========单证类列表拼接为格式字符串 -------  -----
        ' 传入二维数组 data，按 col1 列拼接每行内容
        Public Function Data_单证类列表拼接格式字符串(data As Object, Optional title As String = "随附单据", Optional col1 As Integer = 1, Optional col2 As Integer = 0) As String
            ' 检查 data 是否无数据或 data 的数据是 空的
            If data Is Nothing OrElse IsDBNull(data) OrElse TypeName(data) = "Empty" Then
                ' Nothing, DBNull or an Empty variant all give the zero-count text, such as
                ' "随附单据【0份】".
                Return title & "【0份】"
            End If

            ' Only a two-dimensional Object array is accepted; any other type also gives the
            ' zero-count text.
            Dim arr2 As Object(,) = TryCast(data, Object(,))
            If arr2 Is Nothing Then Return title & "【0份】"

            ' The row bounds are read from the array, so 0-based and 1-based arrays both work. A
            ' 1-based array of 3 rows gives rowLb 1, rowUb 3 and rowCount 3. col1 is used as
            ' given, so it must be valid for the array's column base.
            Dim rowLb As Integer = arr2.GetLowerBound(0)
            Dim rowUb As Integer = arr2.GetUpperBound(0)
            Dim colLb As Integer = arr2.GetLowerBound(1)
            Dim rowCount As Integer = rowUb - rowLb + 1 '行数
            '特殊函数特殊处理---------
            Select Case title
                Case "随附单据"
                    ' For this title, col1 and col2 are forced to 1 and 3 whatever the caller
                    ' passed.
                    col1 = 1
                    col2 = 3
                    For r As Integer = rowLb To rowUb
                        Dim cn As String = Convert.ToString(arr2(r, col1))
                        If cn.Contains("报关委托") Then
                            ' A column-1 value "报关委托书" with column 3 holding "123" becomes
                            ' "报关委托书(编号123)". The write goes to the caller's own array object and
                            ' lands in the column read below when the column lower bound is 1.
                            arr2(r, colLb) = cn & "(编号" & Convert.ToString(arr2(r, col2)) & ")"
                        End If
                    Next
            End Select

            ' 每份内容取 col1 列
            Dim items(rowCount - 1) As String

            For i As Integer = 0 To rowCount - 1
                ' Convert.ToString turns Nothing into "", so empty cells join as empty items.
                items(i) = Convert.ToString(arr2(rowLb + i, col1))
            Next

            ' 拼接输出
            If rowCount > 0 Then
                ' For example, title "随附单据" with items {"发票","箱单"} gives "随附单据【2份：发票，箱单】".
                Dim r As String = title & "【" & CStr(rowCount) & "份：" & String.Join("，", items) & "】"
                ' A single row with empty text would read "【1份：】"; it is rewritten to the
                ' zero-count form. Several empty rows are not rewritten.
                r = r.Replace(title & "【1份：】", title & "【0份】")
                Return r
            Else
                ' Reached for arrays that have no rows in the first dimension.
                Return title & "【0份】"
            End If
        End Function

    End Class

End Namespace
