' Gives callers field-number legends for three query kinds, and turns the varied data they pass
' into a uniform List of case-insensitive string dictionaries. SwTraverseNormalizeQueryData
' handles JSON text, dictionaries, header-row tables and lists, and passes each element to
' SwTraverseObjectToDict. SwTraverseParseNoList instead reads the input as a list of 18-character
' document numbers. Each item is classified by SwNoItemKind, short codes are completed from the
' last complete number by SwNoCompleteShort, and ranges are resolved by SwNoResolveEndpoint and
' expanded by SwNoExpandRange. Because every short code borrows digits from the number before it,
' items are processed left to right with the last number carried as shared state, and one bad item
' rejects the whole list.
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports WebSocket4Net
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json.Linq


Namespace CDPWebSocket
    Partial Public Class CDPWebSocket
        Implements ICDPWebSocket

#Region " PopupFieldLegend - 查询字段含义帮助"

#End Region

#Region " 查询字段序号含义对照 "
        ''' <summary>
        ''' 返回指定查询类型的字段序号含义对照
        ''' </summary>
        ''' <param name="fieldName">查询类型：
        '''<para>license/预减免：(国)全|1=序号,2=单证类别代码,3=单证类别名称,4=单证编号,5=核销货物序号,6=核销数量,7=核销计量单位代码,8=核销计量单位名称,9=生产日期,10=单证类别名称(显示键),11=tableFlag(内部),12=measUnitCode(内部)|</para>
        '''<para>xianghui/享惠：(国)全|1=优惠贸易协定名称,2=协定代码,3=原产地证据类型,4=原产地证据编号,5=RCEP原产地声明类型代码,6=RCEP原产地声明类型名称,7=原产地证明事项序号|</para>
        '''<para>goodsTargetInput：|1=成分/原料/组分,2=产品有效期,3=产品保质期(天),4=境外生产企业,5=货物规格,6=货物型号,7=货物品牌,8=生产日期,9=生产批次,10=生产单位代码|</para>
        ''' </param>
        ''' <returns>序号含义对照-等号前为序号-等号后为该序号含义</returns>
        Public Function PopupFieldLegend(Optional fieldName As String = "goodsTargetInput") As String Implements ICDPWebSocket.PopupFieldLegend
            ' Null becomes empty, and case and outer spaces are ignored, so "GOODS", " goods " and
            ' Nothing all reach the first branch. The Contains tests let Chinese or longer keys
            ' match too, for example "predecLicense" lowercased contains "predec".
            Dim fieldKey As String = If(fieldName, "").Trim().ToLower()
            'goodsTargetInput：|1=成分/原料/组分,2=产品有效期,3=产品保质期(天),4=境外生产企业,5=货物规格,6=货物型号,7=货物品牌,8=生产日期,9=生产批次,10=生产单位代码|
            If fieldKey = "" OrElse fieldKey = "goods" OrElse fieldKey = "goodstargetinput" OrElse fieldKey.Contains("规格") Then
                Return "1=成分/原料/组分,2=产品有效期,3=产品保质期(天),4=境外生产企业,5=货物规格,6=货物型号,7=货物品牌,8=生产日期,9=生产批次,10=生产单位代码"
                'license/预减免：(国)全|1=序号,2=单证类别代码,3=单证类别名称,4=单证编号,5=核销货物序号,6=核销数量,7=核销计量单位代码,8=核销计量单位名称,9=生产日期,10=单证类别名称(显示键),11=tableFlag(内部),12=measUnitCode(内部)|
            ElseIf fieldKey = "license" OrElse fieldKey.Contains("predec") OrElse fieldKey.Contains("资质") Then
                Return "1=序号,2=单证类别代码,3=单证类别名称,4=单证编号,5=核销货物序号,6=核销数量,7=核销计量单位代码,8=核销计量单位名称,9=生产日期,10=单证类别名称(显示键),11=tableFlag(内部),12=measUnitCode(内部)"
                'xianghui/享惠：(国)全|1=优惠贸易协定名称,2=协定代码,3=原产地证据类型,4=原产地证据编号,5=RCEP原产地声明类型代码,6=RCEP原产地声明类型名称,7=原产地证明事项序号|
            ElseIf fieldKey = "xianghui" OrElse fieldKey.Contains("xianghui") OrElse fieldKey.Contains("享惠") Then
                Return "1=优惠贸易协定名称,2=协定代码,3=原产地证据类型,4=原产地证据编号,5=RCEP原产地声明类型代码,6=RCEP原产地声明类型名称,7=原产地证明事项序号"
            Else
                ' Unrecognised keys give an empty string rather than an error, so callers must
                ' treat "" as no legend.
                Return ""
            End If
        End Function

#End Region

#Region " 统一查询入口 - 数据遍历归一化/编号解析"

        ''' <summary>
        ''' 将调用方传入的数据归一化为List‹Dictionary‹String,String››
        ''' ·调用方可传：String JSON(数组或对象) / DictionaryCOM / Dictionary‹String,Object› / Dictionary‹String,String› / Array二维(首行为表头) / Array一维 / ListCOM
        ''' ·非JSON的非空字符串放入键"值"
        ''' </summary>
        Private Function SwTraverseNormalizeQueryData(dataList As Object) As List(Of Dictionary(Of String, String))
            ' Every exit returns this list, so null, empty or unparsable input gives an empty
            ' list, not Nothing.
            Dim L_s_w_resultList As New List(Of Dictionary(Of String, String))()
            If dataList Is Nothing Then Return L_s_w_resultList
            Try
                '-1. 快捷类型分支：ListCOM / DictionaryCOM / Array
                If TypeOf dataList Is ListCOM.ListCOM Then
                    Dim L_s_w_comList As ListCOM.ListCOM = DirectCast(dataList, ListCOM.ListCOM)
                    For L_s_w_i As Integer = 0 To L_s_w_comList.Count - 1
                        Dim L_s_w_itemDict = SwTraverseObjectToDict(L_s_w_comList(L_s_w_i))
                        If L_s_w_itemDict IsNot Nothing Then L_s_w_resultList.Add(L_s_w_itemDict)
                    Next
                    Return L_s_w_resultList
                End If
                ' A single dictionary becomes a one-row result; an empty dictionary yields an
                ' empty list instead of one blank row.
                If TypeOf dataList Is DictionaryCOM.DictionaryCOM OrElse TypeOf dataList Is Dictionary(Of String, Object) OrElse TypeOf dataList Is Dictionary(Of String, String) Then
                    Dim L_s_w_singleDict = SwTraverseObjectToDict(dataList)
                    If L_s_w_singleDict IsNot Nothing AndAlso L_s_w_singleDict.Count > 0 Then L_s_w_resultList.Add(L_s_w_singleDict)
                    Return L_s_w_resultList
                End If
                If TypeOf dataList Is Array Then
                    Dim L_s_w_array As Array = DirectCast(dataList, Array)
                    ' Two-dimensional arrays are read as a table: the first row along dimension 0
                    ' holds the headers, and each later row becomes one dictionary. Bounds come
                    ' from GetLowerBound and GetUpperBound, so arrays with a lower bound of 1 work
                    ' as well as 0-based ones.
                    If L_s_w_array.Rank = 2 Then
                        Dim L_s_w_lower0 = L_s_w_array.GetLowerBound(0)
                        Dim L_s_w_upper0 = L_s_w_array.GetUpperBound(0)
                        Dim L_s_w_lower1 = L_s_w_array.GetLowerBound(1)
                        Dim L_s_w_upper1 = L_s_w_array.GetUpperBound(1)
                        Dim L_s_w_colCount = L_s_w_upper1 - L_s_w_lower1 + 1
                        ' A table needs at least one data row below the header; a header-only
                        ' array returns an empty list.
                        If L_s_w_upper0 > L_s_w_lower0 Then
                            Dim L_s_w_headerNames(L_s_w_colCount - 1) As String
                            For L_s_w_j As Integer = 0 To L_s_w_colCount - 1
                                L_s_w_headerNames(L_s_w_j) = Convert.ToString(L_s_w_array.GetValue(L_s_w_lower0, L_s_w_lower1 + L_s_w_j)).Trim()
                            Next
                            For L_s_w_row As Integer = L_s_w_lower0 + 1 To L_s_w_upper0
                                Dim L_s_w_rowDict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                                For L_s_w_j As Integer = 0 To L_s_w_colCount - 1
                                    ' Columns with a blank header are dropped. Because the row
                                    ' dictionary ignores case, two headers differing only in case
                                    ' share one key and the later column wins.
                                    If L_s_w_headerNames(L_s_w_j) = "" Then Continue For
                                    Dim L_s_w_cell = L_s_w_array.GetValue(L_s_w_row, L_s_w_lower1 + L_s_w_j)
                                    L_s_w_rowDict(L_s_w_headerNames(L_s_w_j)) = If(L_s_w_cell Is Nothing, "", Convert.ToString(L_s_w_cell))
                                Next
                                ' Rows where every header was blank produce no entries and are
                                ' skipped. Rows whose cells are all empty are still added, because
                                ' their keys exist.
                                If L_s_w_rowDict.Count > 0 Then L_s_w_resultList.Add(L_s_w_rowDict)
                            Next
                        End If
                    ElseIf L_s_w_array.Rank = 1 Then
                        Dim L_s_w_lower0 = L_s_w_array.GetLowerBound(0)
                        Dim L_s_w_upper0 = L_s_w_array.GetUpperBound(0)
                        For L_s_w_i As Integer = L_s_w_lower0 To L_s_w_upper0
                            Dim L_s_w_itemDict = SwTraverseObjectToDict(L_s_w_array.GetValue(L_s_w_i))
                            If L_s_w_itemDict IsNot Nothing Then L_s_w_resultList.Add(L_s_w_itemDict)
                        Next
                    End If
                    Return L_s_w_resultList
                End If
                '0. 序列化字符串(DataList位) 判断类型
                Dim L_s_w_strValue As String = Convert.ToString(dataList).Trim()
                ' A JSON array gives one dictionary per element. Scalar elements end up under the
                ' fallback key "值" through SwTraverseObjectToDict.
                If L_s_w_strValue.StartsWith("[") Then
                    '0.1已经是列表数组
                    Dim L_s_w_jsonArray As JArray = JArray.Parse(L_s_w_strValue)
                    For Each L_s_w_jToken As JToken In L_s_w_jsonArray
                        Dim L_s_w_itemDict = SwTraverseObjectToDict(L_s_w_jToken)
                        If L_s_w_itemDict IsNot Nothing Then L_s_w_resultList.Add(L_s_w_itemDict)
                    Next
                ElseIf L_s_w_strValue.StartsWith("{") Then
                    '0.2-1 JSON字符串 {...} 可解析
                    Dim L_s_w_jsonObj As JObject = JObject.Parse(L_s_w_strValue)
                    Dim L_s_w_singleDict = SwTraverseObjectToDict(L_s_w_jsonObj)
                    If L_s_w_singleDict IsNot Nothing Then L_s_w_resultList.Add(L_s_w_singleDict)
                ElseIf L_s_w_strValue <> "" Then
                    '0.2-2 不是JSON格式也非COM/Array对象 直接填入第一项第一个字段
                    Dim L_s_w_singleDict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    L_s_w_singleDict("值") = L_s_w_strValue
                    L_s_w_resultList.Add(L_s_w_singleDict)
                End If
            Catch ex As Exception
                ' Errors are logged and swallowed so the method always ends with a list.
                DebugLog($"[SwTraverseNormalizeQueryData] 异常: {ex.Message}")
            End Try
            Return L_s_w_resultList
        End Function

        ''' <summary>
        ''' 将单个对象(JToken/JSON/Dictionary/DictionaryCOM等)遍历后转为标准字典
        ''' </summary>
        Private Function SwTraverseObjectToDict(obj As Object) As Dictionary(Of String, String)
            Try
                If obj Is Nothing Then Return Nothing
                ' Keys compare case-insensitively, so source keys that differ only in case
                ' collapse into one entry, and the last one read wins.
                Dim L_s_w_resultDict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

                'DictionaryCOM
                If TypeOf obj Is DictionaryCOM.DictionaryCOM Then
                    Dim L_s_w_comDict As DictionaryCOM.DictionaryCOM = DirectCast(obj, DictionaryCOM.DictionaryCOM)
                    ' The key collection is cast to an Object array. Each key is read back through
                    ' the indexer with CStr, and Nothing values become empty strings.
                    Dim L_s_w_keys = CType(L_s_w_comDict.Keys(False), Object())
                    If L_s_w_keys IsNot Nothing Then
                        For Each L_s_w_key As Object In L_s_w_keys
                            Dim L_s_w_val = L_s_w_comDict(CStr(L_s_w_key))
                            L_s_w_resultDict(CStr(L_s_w_key)) = If(L_s_w_val Is Nothing, "", Convert.ToString(L_s_w_val))
                        Next
                    End If
                    Return L_s_w_resultDict
                End If

                '其他字典
                If TypeOf obj Is Dictionary(Of String, Object) Then
                    For Each L_s_w_kv In DirectCast(obj, Dictionary(Of String, Object))
                        L_s_w_resultDict(L_s_w_kv.Key) = If(L_s_w_kv.Value Is Nothing, "", Convert.ToString(L_s_w_kv.Value))
                    Next
                    Return L_s_w_resultDict
                End If
                If TypeOf obj Is Dictionary(Of String, String) Then
                    For Each L_s_w_kv In DirectCast(obj, Dictionary(Of String, String))
                        L_s_w_resultDict(L_s_w_kv.Key) = If(L_s_w_kv.Value Is Nothing, "", L_s_w_kv.Value)
                    Next
                    Return L_s_w_resultDict
                End If

                'JObject/JSON
                If TypeOf obj Is JObject Then
                    For Each L_s_w_prop In DirectCast(obj, JObject).Properties()
                        ' JSON null becomes "". Strings come out without quotes, and nested
                        ' objects or arrays come out as their JSON text via JToken.ToString.
                        L_s_w_resultDict(L_s_w_prop.Name) = If(L_s_w_prop.Value IsNot Nothing AndAlso L_s_w_prop.Value.Type <> JTokenType.Null, L_s_w_prop.Value.ToString(), "")
                    Next
                    Return L_s_w_resultDict
                End If
                If TypeOf obj Is JToken AndAlso DirectCast(obj, JToken).Type = JTokenType.Object Then
                    Return SwTraverseObjectToDict(obj)
                End If

                '子项无时，若为非空数据，将兜底键"值"置入
                Dim L_s_w_str As String = Convert.ToString(obj)
                If L_s_w_str <> "" Then L_s_w_resultDict("值") = L_s_w_str
                Return L_s_w_resultDict
            Catch ex As Exception
                DebugLog($"[SwTraverseObjectToDict] 异常: {ex.Message}")
                ' Nothing here makes callers skip the item instead of adding a row.
                Return Nothing
            End Try
        End Function

#Region " 编号类别判断 - 统一编号/清单编号/报关单号"

        ''' <summary>是否非空且全为数字</summary>
        Private Function SwIsAllDigits(s As String) As Boolean
            ' Char.IsDigit accepts any Unicode decimal digit, not only 0-9. Null or empty input
            ' gives False.
            If String.IsNullOrEmpty(s) Then Return False
            For L_s_w_i As Integer = 0 To s.Length - 1
                If Not Char.IsDigit(s(L_s_w_i)) Then Return False
            Next
            Return True
        End Function

        ''' <summary>完整18位编号类型：1=E/I统一编号(字母+17位数字)，2=QD清单编号(QD前缀+16位数字)，0=18位纯数字，否则-1</summary>
        Private Function SwNoFullType(s As String) As Integer
            ' Only exact 18-character values qualify, and the letter tests are case-sensitive, so
            ' callers must uppercase first. Example: "E12345678901234567" gives 1,
            ' "QD1234567890123456" gives 2, and eighteen digits give 0.
            If String.IsNullOrEmpty(s) OrElse s.Length <> 18 Then Return -1
            Select Case s(0)
                Case "I"c, "E"c : If SwIsAllDigits(s.Substring(1)) Then Return 1
                Case "Q"c : If s(1) = "D"c AndAlso SwIsAllDigits(s.Substring(2)) Then Return 2
            End Select
            ' A value starting with I, E or Q whose digit test failed also reaches here. It gives
            ' -1, because its first character is not a digit.
            Return If(SwIsAllDigits(s), 0, -1)
        End Function

        ''' <summary>短码类型(不足18位)：0=纯数字短码，1=E/I开头统一编号短码，2=QD开头清单编号短码，否则-1</summary>
        Private Function SwNoShortKind(s As String) As Integer
            ' Anything of 18 characters or more is not a short code, even if it is not a valid
            ' full number either.
            If String.IsNullOrEmpty(s) OrElse s.Length >= 18 Then Return -1
            If SwIsAllDigits(s) Then Return 0
            Select Case s(0)
                ' The length checks demand at least one digit after the prefix, so "E" or "QD"
                ' alone give -1.
                Case "I"c, "E"c : If s.Length >= 2 AndAlso SwIsAllDigits(s.Substring(1)) Then Return 1
                Case "Q"c : If s.Length >= 3 AndAlso s(1) = "D"c AndAlso SwIsAllDigits(s.Substring(2)) Then Return 2
            End Select
            Return -1
        End Function

        ''' <summary>取该编号的数字部分</summary>
        Private Function SwNoDigitsPart(fullNo As String, noType As Integer) As String
            ' noType must come from SwNoFullType of the same value. With the 18-character layout,
            ' the result is 17 digits for type 1, 16 for type 2 and all 18 for type 0.
            Select Case noType
                Case 1 : Return fullNo.Substring(1)
                Case 2 : Return fullNo.Substring(2)
                Case Else : Return fullNo
            End Select
        End Function

        ''' <summary>判断单项的编号形态：0=完整编号，1=短码，2=区间(冒号或减号分隔)，否则-1；短码"位数不足"只在补齐时才体现</summary>
        Private Function SwNoItemKind(s As String) As Integer
            If String.IsNullOrEmpty(s) Then Return -1
            If SwNoFullType(s) >= 0 Then Return 0
            ' When both ':' and '-' appear, the colon is used. So "1-2:3" splits into "1-2" and
            ' "3", and it fails because "1-2" is no number form.
            If s.Contains(":") OrElse s.Contains("-") Then
                Dim L_s_w_sep As Char = If(s.IndexOf(":"c) >= 0, ":"c, "-"c)
                Dim L_s_w_parts = s.Split(L_s_w_sep)
                If L_s_w_parts.Length <> 2 Then Return -1
                Dim L_s_w_a = L_s_w_parts(0).Trim()
                Dim L_s_w_b = L_s_w_parts(1).Trim()
                If L_s_w_a = "" OrElse L_s_w_b = "" Then Return -1
                ' Each side may be full or short. Whether a short side can actually be completed
                ' is decided later, in SwNoCompleteShort.
                If (SwNoFullType(L_s_w_a) >= 0 OrElse SwNoShortKind(L_s_w_a) >= 0) AndAlso (SwNoFullType(L_s_w_b) >= 0 OrElse SwNoShortKind(L_s_w_b) >= 0) Then Return 2
                Return -1
            End If
            If SwNoShortKind(s) >= 0 Then Return 1
            Return -1
        End Function

        ''' <summary>短码补齐：取上一完整编号数字部分的前几位补足位数；E/I与QD短码须与上一编号同类型</summary>
        Private Function SwNoCompleteShort(shortNo As String, shortKind As Integer, prevType As Integer, prevDigits As String, prevPrefix As String) As String
            ' A short code needs an earlier full number to borrow from. Without one, the empty
            ' result makes the caller reject the list.
            If prevType < 0 OrElse prevDigits = "" Then Return ""
            Select Case shortKind
                ' A pure-digit short code takes the type of the previous number, and its digits
                ' replace the last digits of that number's digit part.
                Case 0 '纯数字短码：按上一编号的类型补齐
                    Select Case prevType
                        Case 1
                            If shortNo.Length > 17 Then Return ""
                            ' Example: previous "E12345678901234567" with short "89" keeps the
                            ' first 15 of the 17 digits and gives "E12345678901234589".
                            Return prevPrefix & prevDigits.Substring(0, 17 - shortNo.Length) & shortNo
                        Case 2
                            If shortNo.Length > 16 Then Return ""
                            ' Same rule with 16 digits: previous "QD1234567890123456" with short
                            ' "7" gives "QD1234567890123457".
                            Return "QD" & prevDigits.Substring(0, 16 - shortNo.Length) & shortNo
                        Case Else
                            ' For an 18-digit previous number, the short code replaces its last
                            ' digits and no prefix is added; SwNoShortKind already keeps the short
                            ' code below 18 characters.
                            Return prevDigits.Substring(0, 18 - shortNo.Length) & shortNo
                    End Select
                Case 1
                    If prevType <> 1 Then Return ""
                    Dim storeNo = shortNo.Substring(1)
                    If storeNo.Length = 0 OrElse storeNo.Length > 17 Then Return ""
                    ' A lettered short code is completed only after an E/I number, and it keeps
                    ' its own letter: "I5" after "E12345678901234567" gives "I12345678901234565".
                    Return (shortNo(0) & prevDigits.Substring(0, 17 - storeNo.Length) & storeNo)
                Case 2
                    ' A QD short code is completed only after a QD number.
                    If prevType <> 2 Then Return ""
                    Dim qdlNo = shortNo.Substring(2)
                    If qdlNo.Length = 0 OrElse qdlNo.Length > 16 Then Return ""
                    Return "QD" & prevDigits.Substring(0, 16 - qdlNo.Length) & qdlNo
            End Select
            Return ""
        End Function

        ''' <summary>将区间端点转为18位标准编号；端点已是完整编号则直接返回</summary>
        Private Function SwNoResolveEndpoint(ep As String, baseType As Integer, baseDigits As String, basePrefix As String) As String
            ' A full endpoint is used unchanged. A short one is completed against the given base,
            ' and anything else yields "".
            If SwNoFullType(ep) >= 0 Then Return ep
            Dim k = SwNoShortKind(ep)
            If k < 0 Then Return ""
            Return SwNoCompleteShort(ep, k, baseType, baseDigits, basePrefix)
        End Function

        ''' <summary>展开同前缀等长数字段；第一个数字之前的为前缀，之后为序号，要求前缀大小写非敏感相同，数字段等长且终点不小于起点，展开数量上限为SW_NO_RANGE_MAX</summary>
        Private Function SwNoExpandRange(a As String, b As String) As List(Of String)
            Try
                ' Both ends must have the same total length so their prefix and number parts can
                ' be compared. Nothing marks any rejected range.
                If a Is Nothing OrElse b Is Nothing OrElse a.Length <> b.Length Then Return Nothing
                Dim L_s_w_startIdx As Integer = 0
                ' The prefix is every character before the first digit, so "QD0001" has prefix
                ' "QD" and number "0001".
                Do While L_s_w_startIdx < a.Length AndAlso Not Char.IsDigit(a(L_s_w_startIdx))
                    L_s_w_startIdx += 1 '  - 起点前缀 -
                Loop
                Dim L_s_w_endIdx As Integer = 0
                Do While L_s_w_endIdx < b.Length AndAlso Not Char.IsDigit(b(L_s_w_endIdx))
                    L_s_w_endIdx += 1 '  - 终点前缀 -
                Loop
                If L_s_w_startIdx <> L_s_w_endIdx Then Return Nothing
                Dim L_s_w_prefix As String = a.Substring(0, L_s_w_startIdx)
                If Not String.Equals(L_s_w_prefix, b.Substring(0, L_s_w_endIdx), StringComparison.OrdinalIgnoreCase) Then Return Nothing
                Dim L_s_w_numA As String = a.Substring(L_s_w_startIdx)
                Dim L_s_w_numB As String = b.Substring(L_s_w_endIdx)
                If L_s_w_numA.Length = 0 OrElse L_s_w_numA.Length <> L_s_w_numB.Length Then Return Nothing
                Dim L_s_w_nA As Long, L_s_w_nB As Long
                ' Both number parts must parse as Long, run upward, and span no more than
                ' SW_NO_RANGE_MAX numbers; 18 digits fit in a Long. A reversed range is rejected,
                ' not swapped.
                If Not Long.TryParse(L_s_w_numA, L_s_w_nA) OrElse Not Long.TryParse(L_s_w_numB, L_s_w_nB) OrElse L_s_w_nB < L_s_w_nA OrElse (L_s_w_nB - L_s_w_nA + 1) > SW_NO_RANGE_MAX Then Return Nothing
                Dim L_s_w_ret As New List(Of String)
                For L_s_w_k As Long = L_s_w_nA To L_s_w_nB
                    ' PadLeft restores the leading zeros to the original width. Example:
                    ' "QD0000000000000008" to "QD0000000000000010" gives …008, …009 and …010.
                    L_s_w_ret.Add(L_s_w_prefix & L_s_w_k.ToString().PadLeft(L_s_w_numA.Length, "0"c))
                Next
                Return L_s_w_ret
            Catch ex As Exception
                DebugLog($"[SwNoExpandRange] 异常: {ex.Message}")
                Return Nothing
            End Try
        End Function

#End Region

#Region " 编号列表解析（统一编号/清单编号/报关单号）"

        ''' <summary>解析编号列表：自动补全短码，展开区间，非编号列表时返回空列表且parsedOk=False</summary>
        Private Function SwTraverseParseNoList(dataList As Object, detailAction As String, ByRef parsedOk As Boolean) As List(Of Dictionary(Of String, String))
            Dim L_s_w_result As New List(Of Dictionary(Of String, String))
            ' parsedOk becomes True only on full success; on every other path it stays False and
            ' the returned list is empty.
            parsedOk = False
            Try
                Dim L_s_w_rawList As New List(Of String)
                If TypeOf dataList Is String Then
                    Dim L_s_w_str As String = DirectCast(dataList, String).Trim()
                    ' Text starting with { or [ is treated as structured data, not a number list,
                    ' and is rejected at once.
                    If L_s_w_str = "" OrElse L_s_w_str.StartsWith("{") OrElse L_s_w_str.StartsWith("[") Then Return L_s_w_result
                    ' Items may be separated by ASCII or full-width commas and semicolons, or by
                    ' '|', and empty pieces are dropped. Example: "E12345678901234567，89" gives
                    ' two raw items.
                    Dim L_s_w_parts = L_s_w_str.Split({","c, "，"c, ";"c, "；"c, "|"c}, StringSplitOptions.RemoveEmptyEntries)
                    For Each L_s_w_p In L_s_w_parts
                        Dim L_s_w_t = L_s_w_p.Trim()
                        If L_s_w_t <> "" Then L_s_w_rawList.Add(L_s_w_t)
                    Next
                ElseIf TypeOf dataList Is Array AndAlso DirectCast(dataList, Array).Rank = 1 Then
                    Dim L_s_w_arr As Array = DirectCast(dataList, Array)
                    For L_s_w_i As Integer = L_s_w_arr.GetLowerBound(0) To L_s_w_arr.GetUpperBound(0)
                        ' A Nothing element rejects the whole array rather than being skipped.
                        If L_s_w_arr.GetValue(L_s_w_i) Is Nothing Then Return L_s_w_result
                        Dim L_s_w_e = Trim(L_s_w_arr.GetValue(L_s_w_i).ToString())
                        If L_s_w_e <> "" Then L_s_w_rawList.Add(L_s_w_e)
                    Next
                ElseIf TypeOf dataList Is ListCOM.ListCOM Then
                    Dim L_s_w_com As ListCOM.ListCOM = DirectCast(dataList, ListCOM.ListCOM)
                    For L_s_w_i As Integer = 0 To L_s_w_com.Count - 1
                        Dim L_s_w_e = L_s_w_com(L_s_w_i)
                        ' A DictionaryCOM, JObject or Nothing element means structured rows, so
                        ' the whole list is rejected.
                        If TypeOf L_s_w_e Is DictionaryCOM.DictionaryCOM OrElse TypeOf L_s_w_e Is JObject Then Return L_s_w_result
                        If L_s_w_e Is Nothing Then Return L_s_w_result
                        Dim L_s_w_t As String = Trim(L_s_w_e.ToString())
                        If L_s_w_t <> "" Then L_s_w_rawList.Add(L_s_w_t)
                    Next
                Else
                    ' Other input types, including 2-D arrays and dictionaries, are never read as
                    ' number lists.
                    Return L_s_w_result
                End If
                If L_s_w_rawList.Count = 0 Then Return L_s_w_result

                Dim L_s_w_expanded As New List(Of String)
                ' refType, refDigits and refPrefix describe the last complete number produced, and
                ' short codes and range starts borrow from them. They carry across items, so input
                ' order decides how each short code is completed.
                Dim L_s_w_refType As Integer = -1, L_s_w_refDigits As String = ""
                Dim L_s_w_refPrefix As String = "" '第一个数字之前的前缀
                Dim L_s_w_reason As String = ""
                For Each L_s_w_raw In L_s_w_rawList
                    Dim L_s_w_item As String = L_s_w_raw.ToUpper()
                    ' Uppercasing lets lower-case prefixes pass the case-sensitive tests.
                    ' Full-width colon, full-width hyphen and the em dash are mapped to ':' and
                    ' '-' so ranges typed with those marks are recognised.
                    L_s_w_item = L_s_w_item.Replace("："c, ":"c).Replace("－"c, "-"c).Replace("—"c, "-"c)
                    Select Case SwNoItemKind(L_s_w_item)
                        Case 0
                            L_s_w_expanded.Add(L_s_w_item)
                            ' Each full number becomes the new reference.
                            L_s_w_refType = SwNoFullType(L_s_w_item)
                            L_s_w_refDigits = SwNoDigitsPart(L_s_w_item, L_s_w_refType)
                            Select Case L_s_w_refType
                                Case 1 : L_s_w_refPrefix = L_s_w_item.Substring(0, 1)
                                Case 2 : L_s_w_refPrefix = "QD"
                                Case Else : L_s_w_refPrefix = ""
                            End Select
                        Case 1
                            Dim L_s_w_c As String = SwNoCompleteShort(L_s_w_item, SwNoShortKind(L_s_w_item), L_s_w_refType, L_s_w_refDigits, L_s_w_refPrefix)
                            ' The loop stops at the first failing item and the reason is logged.
                            ' The position shown is the count of numbers expanded so far plus one.
                            If L_s_w_c = "" Then L_s_w_reason = $"第{L_s_w_expanded.Count + 1}项[{L_s_w_item}]为短编号但无同类型前缀可补" : Exit For
                            L_s_w_expanded.Add(L_s_w_c)
                            L_s_w_refType = SwNoFullType(L_s_w_c)
                            L_s_w_refDigits = SwNoDigitsPart(L_s_w_c, L_s_w_refType)
                            Select Case L_s_w_refType
                                Case 1 : L_s_w_refPrefix = L_s_w_c.Substring(0, 1)
                                Case 2 : L_s_w_refPrefix = "QD"
                                Case Else : L_s_w_refPrefix = ""
                            End Select
                        Case 2
                            Dim L_s_w_sp = L_s_w_item.Split(If(L_s_w_item.IndexOf(":"c) >= 0, ":"c, "-"c))
                            ' The range start is completed from the previous reference, but the
                            ' end is completed from the resolved start. So "E12345678901234567:89"
                            ' expands E…567 through E…589, 23 numbers.
                            Dim L_s_w_from As String = SwNoResolveEndpoint(L_s_w_sp(0).Trim(), L_s_w_refType, L_s_w_refDigits, L_s_w_refPrefix)
                            If L_s_w_from = "" Then L_s_w_reason = $"第{L_s_w_expanded.Count + 1}项[{L_s_w_item}]区间起点无法解析" : Exit For
                            Dim L_s_w_fromType As Integer = SwNoFullType(L_s_w_from)
                            Dim L_s_w_fromDigits As String = SwNoDigitsPart(L_s_w_from, L_s_w_fromType)
                            Dim L_s_w_fromPrefix As String
                            Select Case L_s_w_fromType
                                Case 1 : L_s_w_fromPrefix = L_s_w_from.Substring(0, 1)
                                Case 2 : L_s_w_fromPrefix = "QD"
                                Case Else : L_s_w_fromPrefix = ""
                            End Select
                            Dim L_s_w_to As String = SwNoResolveEndpoint(L_s_w_sp(1).Trim(), L_s_w_fromType, L_s_w_fromDigits, L_s_w_fromPrefix)
                            If L_s_w_to = "" Then L_s_w_reason = $"第{L_s_w_expanded.Count + 1}项[{L_s_w_item}]区间终点无法解析" : Exit For
                            Dim L_s_w_rng = SwNoExpandRange(L_s_w_from, L_s_w_to)
                            If L_s_w_rng Is Nothing Then L_s_w_reason = $"第{L_s_w_expanded.Count + 1}项[{L_s_w_item}]区间非法(倒序/前后缀不一/超{SW_NO_RANGE_MAX})" : Exit For
                            L_s_w_expanded.AddRange(L_s_w_rng)
                            ' After a range, its end becomes the reference for the following
                            ' items.
                            L_s_w_refType = SwNoFullType(L_s_w_to)
                            L_s_w_refDigits = SwNoDigitsPart(L_s_w_to, L_s_w_refType)
                            Select Case L_s_w_refType
                                Case 1 : L_s_w_refPrefix = L_s_w_to.Substring(0, 1)
                                Case 2 : L_s_w_refPrefix = "QD"
                                Case Else : L_s_w_refPrefix = ""
                            End Select
                        Case Else
                            L_s_w_reason = $"第{L_s_w_expanded.Count + 1}项[{L_s_w_item}]非编号形态" : Exit For
                    End Select
                    ' SwNoExpandRange caps each range on its own; this check caps the total across
                    ' all items.
                    If L_s_w_expanded.Count > SW_NO_RANGE_MAX Then L_s_w_reason = $"展开票数超{SW_NO_RANGE_MAX}" : Exit For
                Next

                If L_s_w_reason = "" Then
                    Dim L_s_w_action As String = If(detailAction, "").Trim().ToLower()
                    ' Only these action names, compared after trimming and lowercasing, count as
                    ' inventory actions; a null action counts as none.
                    Dim L_s_w_isInvtAction As Boolean = (L_s_w_action = "invt" OrElse L_s_w_action = "核注清单" OrElse L_s_w_action = "核注" OrElse L_s_w_action = "invtexport" OrElse L_s_w_action = "核注导出") OrElse L_s_w_action = "清单导出"
                    For Each L_s_w_v In L_s_w_expanded
                        Dim L_s_w_d As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        ' Each number becomes a one-key row whose key depends on its prefix. Pure
                        ' 18-digit numbers are keyed 预录入统一编号 for inventory actions and 报关单号
                        ' otherwise.
                        If L_s_w_v.StartsWith("I") OrElse L_s_w_v.StartsWith("E") Then
                            L_s_w_d("统一编号") = L_s_w_v
                        ElseIf L_s_w_v.StartsWith("QD") Then
                            L_s_w_d("清单编号") = L_s_w_v
                        Else
                            If L_s_w_isInvtAction Then 'action=invt 时
                                L_s_w_d("预录入统一编号") = L_s_w_v
                            Else '非action=invt时 
                                L_s_w_d("报关单号") = L_s_w_v
                            End If
                        End If
                        L_s_w_result.Add(L_s_w_d)
                    Next
                    parsedOk = True
                Else
                    DebugLog($"[SwTraverseParseNoList] 非编号列表({L_s_w_reason})，回落原解析")
                    ' Any rejection discards the partial results, so a half-parsed list is never
                    ' returned.
                    L_s_w_result.Clear()
                End If
            Catch ex As Exception
                ' Unexpected errors are handled the same way as a rejected list.
                DebugLog($"[SwTraverseParseNoList] 异常(回落原解析): {ex.Message}")
                L_s_w_result.Clear()
                parsedOk = False
            End Try
            Return L_s_w_result
        End Function

#End Region

#End Region

    End Class
End Namespace
