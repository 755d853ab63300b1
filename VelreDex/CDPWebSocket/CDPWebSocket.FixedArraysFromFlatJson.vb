' Turns flat JSON returned for a declaration into fixed-width rows. Header fields and body item
' fields become cells placed by position or by a column-index map, and a merge grid joins them,
' either by explicit target indices or by a fixed 147-column layout.
' BuildFixedHeaderArrayFromFlatJson and BuildFixedBodyArrayFromFlatJson resolve each field through
' ProcessHeaderField or ProcessBodyField, then pass the result through SwNormalizeDateValue. Their
' outputs are the inputs to BuildFixedMergeArray. SwRenumberDecResult later rewrites the sequence
' cells of finished 2D arrays, using the same column 96 that the merge writes.
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports System.Text.RegularExpressions

Namespace CDPWebSocket
Partial Public Class CDPWebSocket

    Public Function BuildFixedHeaderArrayFromFlatJson(flatJson As String, fieldList As ListCOM.ListCOM, cusCiqNo As String, bodyRowCount As Integer, Optional colIndices As ListCOM.ListCOM = Nothing) As ListCOM.ListCOM
        Dim result As New ListCOM.ListCOM()
        Try
            Dim headerDict As Dictionary(Of String, String) = FlattenJsonToDict(flatJson)

            '确定进出口标识：从cusCiqNo首字符获取
            Dim ieFlag As String = If(cusCiqNo.Length > 0, cusCiqNo.Substring(0, 1), "")
            ' If the passed cusCiqNo is empty, the flag falls back first to the first character of
            ' cusCiqNo in the JSON, then to the whole impexpMarkcd value. A Nothing cusCiqNo
            ' throws on Length; the outer catch handles it and an empty list is returned.
            If ieFlag = "" Then
                Dim cusCiqNoFromJson As String = GetDictValue(headerDict, "cusCiqNo", "")
                If cusCiqNoFromJson.Length > 0 Then ieFlag = cusCiqNoFromJson.Substring(0, 1)
            End If
            If ieFlag = "" Then
                ieFlag = GetDictValue(headerDict, "impexpMarkcd", "")
            End If

            ' The width is the larger of the field count and the highest mapped index. For
            ' example, three fields with colIndices {0,5,2} give maxIndex 5, so six blank cells;
            ' column 1 and columns 3–4 stay blank.
            Dim maxIndex As Integer = fieldList.Count - 1
            If colIndices IsNot Nothing AndAlso colIndices.Count > 0 Then
                For i As Integer = 0 To colIndices.Count - 1
                    Dim idx As Integer = CInt(colIndices(i))
                    If idx > maxIndex Then maxIndex = idx
                Next
            End If

            For i As Integer = 0 To maxIndex
                result.Add("")
            Next

            For i As Integer = 0 To fieldList.Count - 1
                Dim rawFieldName As String = If(fieldList(i) Is Nothing, "", fieldList(i).ToString())
                ' A field with no matching colIndices entry keeps its own position i. Negative or
                ' out-of-range targets are skipped instead of growing the list.
                Dim targetIdx As Integer = If(colIndices IsNot Nothing AndAlso i < colIndices.Count, CInt(colIndices(i)), i)
                If targetIdx < 0 OrElse targetIdx > maxIndex Then Continue For
                ' The sequence number is the field's position in fieldList plus one, not its
                ' target column.
                Dim processedValue As String = ProcessHeaderField(rawFieldName, headerDict, i + 1, ieFlag, bodyRowCount)
                result(targetIdx) = SwNormalizeDateValue(rawFieldName, processedValue)
            Next

        Catch ex As Exception
            DebugLog($"[WARN:BuildFixedHeaderArrayFromFlatJson] 异常: {ex.Message}")
        End Try
        Return result
    End Function

    Private Function ProcessHeaderField(fieldName As String, headerDict As Dictionary(Of String, String), seqNo As Integer, ieFlag As String, bodyRowCount As Integer) As String
        Try
            ' Overrides win over every other rule, including the blank-name and selector checks
            ' below.
            If _fieldOverrides IsNot Nothing AndAlso _fieldOverrides.ContainsKey(fieldName) Then
                Return _fieldOverrides(fieldName)
            End If
            ' A name that is empty, two single quotes or two double quotes marks a deliberately
            ' blank column.
            If String.IsNullOrEmpty(fieldName) OrElse fieldName = "''" OrElse fieldName = """""" Then
                Return ""
            End If

            ' Any name containing '#', '>', '[', '(' or '.' is read from the page instead of the
            ' JSON, so a JSON key with a dot can never be fetched through this method.
            If IsCssSelector(fieldName) Then
                Return ProcessCssSelectorField(fieldName)
            End If

            Select Case fieldName
                Case "序号"
                    Return seqNo.ToString()

                Case "进出口标识"
                    Return ieFlag

                Case "集装箱号"
                    Return GetDictValue(headerDict, "containerNo", "")

                ' Both names read preDecUserList. An empty list, written as [] or () with or
                ' without an inner space, becomes blank.
                Case "使用人", "preDecUserList"
                    Dim rawVal As String = GetDictValue(headerDict, "preDecUserList", "")
                    If rawVal IsNot Nothing Then
                        Dim trimmed As String = rawVal.Trim()
                        If trimmed = "[]" OrElse trimmed = "()" OrElse trimmed = "[ ]" OrElse trimmed = "( )" Then Return ""
                    End If
                    Return rawVal

                Case "原箱运输"
                    Return GetDictValue(headerDict, "origBoxTrans", "")

                ' This column is always left blank, whatever the JSON holds.
                Case "启动港"
                    Return ""

                ' Any other name is used directly as a top-level key of the header JSON; missing
                ' keys give "".
                Case Else
                    Return GetDictValue(headerDict, fieldName, "")
            End Select
        Catch ex As Exception
            DebugLog($"[WARN:ProcessHeaderField] 字段[{fieldName}]异常: {ex.Message}")
            Return ""
        End Try
    End Function

    Public Function BuildFixedBodyArrayFromFlatJson(flatBodyJson As String, fieldList As ListCOM.ListCOM, headerDict As Dictionary(Of String, String), Optional colIndices As ListCOM.ListCOM = Nothing) As ListCOM.ListCOM
        Dim result As New ListCOM.ListCOM()
        Try
            ' An empty or "[]" body still yields exactly one all-blank row, so the merge step
            ' always has a row to pair with the header.
            If String.IsNullOrWhiteSpace(flatBodyJson) OrElse flatBodyJson = "[]" Then
                ' Here, unlike the header, a non-empty colIndices sets the width to its highest
                ' index plus one, whatever the field count. For example, colIndices {3,1} gives
                ' four cells. All-negative indices leave the width at 1.
                Dim emptyTotalCols As Integer = fieldList.Count
                If colIndices IsNot Nothing AndAlso colIndices.Count > 0 Then
                    Dim emptyMaxIdx As Integer = 0
                    For i As Integer = 0 To colIndices.Count - 1
                        Dim idx As Integer = CInt(colIndices(i))
                        If idx > emptyMaxIdx Then emptyMaxIdx = idx
                    Next
                    emptyTotalCols = emptyMaxIdx + 1
                End If
                Dim emptyRow(emptyTotalCols - 1) As Object
                For i As Integer = 0 To emptyTotalCols - 1
                    emptyRow(i) = ""
                Next
                result.Add(emptyRow)
                Return result
            End If

            ' Anything other than a JSON array throws here; the outer catch then returns the empty
            ' list.
            Dim arr As JArray = JArray.Parse(flatBodyJson)

            ' Diagnostic only. It logs up to six field names and up to four non-empty keys of the
            ' first row, and its own empty catch keeps a logging failure from stopping the build.
            Try
                Dim sb As New System.Text.StringBuilder()
                For fi As Integer = 0 To Math.Min(5, fieldList.Count - 1)
                    If fi > 0 Then sb.Append(",")
                    sb.Append(System.Convert.ToString(fieldList(fi)))
                Next
                Dim firstRowKeys As String = ""
                If arr.Count > 0 Then
                    Dim firstObj As JObject = TryCast(arr(0), JObject)
                    If firstObj IsNot Nothing Then
                        Dim keys As New List(Of String)
                        For Each prop As JProperty In firstObj.Properties()
                            If prop.Value IsNot Nothing AndAlso prop.Value.ToString() <> "" Then
                                keys.Add(prop.Name)
                            End If
                            If keys.Count >= 4 Then Exit For
                        Next
                        firstRowKeys = String.Join(",", keys.ToArray())
                    End If
                End If
                DebugLog("[B-E诊断] fieldList前6=" & sb.ToString() & "；首行非空键=" & firstRowKeys)
            Catch
            End Try

            Dim totalCols As Integer = fieldList.Count
            If colIndices IsNot Nothing AndAlso colIndices.Count > 0 Then
                Dim maxColIdx As Integer = 0
                For i As Integer = 0 To colIndices.Count - 1
                    Dim idx As Integer = CInt(colIndices(i))
                    If idx > maxColIdx Then maxColIdx = idx
                Next
                totalCols = maxColIdx + 1
            End If

            ' An element that is not a JSON object gets an empty dictionary. Its row then holds
            ' only values that come from overrides, the row number or, on row 1, the header.
            For rowIdx As Integer = 0 To arr.Count - 1
                Dim rowObj As JObject = TryCast(arr(rowIdx), JObject)
                Dim rowDict As Dictionary(Of String, String)
                If rowObj IsNot Nothing Then
                    rowDict = FlattenJObjectToDict(rowObj)
                Else
                    rowDict = New Dictionary(Of String, String)()
                End If

                Dim rowArray(totalCols - 1) As Object
                For i As Integer = 0 To totalCols - 1
                    rowArray(i) = ""
                Next

                For i As Integer = 0 To fieldList.Count - 1
                    Dim rawFieldName As String = If(fieldList(i) Is Nothing, "", fieldList(i).ToString())
                    Dim targetIdx As Integer = If(colIndices IsNot Nothing AndAlso i < colIndices.Count, CInt(colIndices(i)), i)
                    If targetIdx < 0 OrElse targetIdx >= totalCols Then Continue For
                    ' Rows are numbered from 1 in array order. This number also decides which
                    ' fields are filled only on the first row.
                    Dim processedValue As String = ProcessBodyField(rawFieldName, rowDict, headerDict, rowIdx + 1)
                    rowArray(targetIdx) = SwNormalizeDateValue(rawFieldName, processedValue)
                Next

                result.Add(rowArray)
            Next

        Catch ex As Exception
            DebugLog($"[WARN:BuildFixedBodyArrayFromFlatJson] 异常: {ex.Message}")
        End Try
        Return result
    End Function

    Private Function ProcessBodyField(fieldName As String, rowDict As Dictionary(Of String, String), headerDict As Dictionary(Of String, String), rowSeqNo As Integer) As String
        Try
            If _fieldOverrides IsNot Nothing AndAlso _fieldOverrides.ContainsKey(fieldName) Then
                Return _fieldOverrides(fieldName)
            End If
            ' Unlike the header path, there is no check for two double quotes and no page-selector
            ' path. Body names containing '.' or '[' are looked up as row keys.
            If String.IsNullOrEmpty(fieldName) OrElse fieldName = "''" Then
                Return ""
            End If

            Select Case fieldName
                Case "序号"
                    Return rowSeqNo.ToString()

                ' Header identifiers are copied into row 1 only; every later row gets "" in these
                ' columns.
                Case "统一编号", "cusCiqNo"
                    Return If(rowSeqNo = 1, GetDictValue(headerDict, "cusCiqNo", ""), "")

                Case "海关编号", "entryId"
                    Return If(rowSeqNo = 1, GetDictValue(headerDict, "entryId", ""), "")

                Case "提运单号", "billNo"
                    Return If(rowSeqNo = 1, GetDictValue(headerDict, "billNo", ""), "")

                Case "收发货人中文名称", "收发货人", "consigneeCname"
                    ' The consignor name is the default when consigneeCname is missing.
                    Return If(rowSeqNo = 1, GetDictValue(headerDict, "consigneeCname", GetDictValue(headerDict, "consignorCname", "")), "")

                Case "合计税额"
                    Return GetDictValue(rowDict, "totalSummary", "")

                Case "商品项税额"
                    Return GetDictValue(rowDict, "itemDetails", "")

                Case "生产批次"
                    Return GetDictValue(rowDict, "prodBatchNo", "")

                Case Else
                    Return GetDictValue(rowDict, fieldName, "")
            End Select
        Catch ex As Exception
            DebugLog($"[WARN:ProcessBodyField] 字段[{fieldName}]异常: {ex.Message}")
            Return ""
        End Try
    End Function

    Public Function BuildFixedMergeArray(fixedHeader As ListCOM.ListCOM, fixedBody As ListCOM.ListCOM, Optional hMergeColIndices As ListCOM.ListCOM = Nothing, Optional bMergeColIndices As ListCOM.ListCOM = Nothing, Optional mergeTotalCols As Integer = 0) As ListCOM.ListCOM
        Dim merge2D As New ListCOM.ListCOM()
        ' cusCiqNoVal is simply the first header cell. The merge copies it into column 96 of every
        ' row.
        Dim bodyCount As Integer = If(fixedBody IsNot Nothing, fixedBody.Count, 0)
        Dim cusCiqNoVal As String = If(fixedHeader IsNot Nothing AndAlso fixedHeader.Count > 0, System.Convert.ToString(fixedHeader(0)), "")

        ' Target-index mode needs both index lists to be non-empty and a positive width. Otherwise
        ' the fixed 147-column layout below is used.
        Dim useTargetIdx As Boolean = (hMergeColIndices IsNot Nothing AndAlso hMergeColIndices.Count > 0 _
                                       AndAlso bMergeColIndices IsNot Nothing AndAlso bMergeColIndices.Count > 0 _
                                       AndAlso mergeTotalCols > 0)

        If useTargetIdx Then
            ' With no body rows, the loop still runs once (r = 0), giving a single header-only
            ' row. With three body rows, r runs 0 to 2.
            Dim loopCount As Integer = If(bodyCount = 0, 0, bodyCount - 1)
            For r As Integer = 0 To loopCount
                Dim totalColsArr(mergeTotalCols - 1) As Object
                For i As Integer = 0 To mergeTotalCols - 1 : totalColsArr(i) = "" : Next

                If fixedHeader IsNot Nothing Then
                    For hi As Integer = 0 To hMergeColIndices.Count - 1
                        Dim targetIdx As Integer = CInt(hMergeColIndices(hi))
                        ' Header cell hi goes to hMergeColIndices(hi). Indices past the header's
                        ' length or outside the width are ignored.
                        If targetIdx >= 0 AndAlso targetIdx < mergeTotalCols AndAlso hi < fixedHeader.Count Then
                            totalColsArr(targetIdx) = If(fixedHeader(hi) Is Nothing, "", fixedHeader(hi))
                        End If
                    Next
                End If

                ' Body cells are written after the header cells, so a body value replaces a header
                ' value mapped to the same column.
                If bodyCount > 0 Then
                    Dim bodyRowArr As Object() = TryCast(fixedBody(r), Object())
                    If bodyRowArr IsNot Nothing Then
                        For bi As Integer = 0 To bMergeColIndices.Count - 1
                            Dim targetIdx As Integer = CInt(bMergeColIndices(bi))
                            If targetIdx >= 0 AndAlso targetIdx < mergeTotalCols AndAlso bi < bodyRowArr.Length Then
                                totalColsArr(targetIdx) = If(bodyRowArr(bi) Is Nothing, "", bodyRowArr(bi))
                            End If
                        Next
                    End If
                End If

                ' Column 96 is set last, so cusCiqNoVal overrides any header or body value mapped
                ' there, but only when the grid is at least 97 wide.
                Dim purePurposeCol As Integer = 96
                If purePurposeCol < mergeTotalCols Then
                    totalColsArr(purePurposeCol) = cusCiqNoVal
                End If

                For i As Integer = 0 To mergeTotalCols - 1
                    If totalColsArr(i) Is Nothing Then totalColsArr(i) = ""
                Next
                merge2D.Add(totalColsArr)
            Next
            Return merge2D
        End If

        ' The fixed layout is 147 columns: header cells in 0–95, column 96 and the body slots in
        ' 96–146. With no body rows, only the header part is filled.
        If bodyCount = 0 Then
            Dim bodyRow(146) As Object
            For i As Integer = 0 To 95
                bodyRow(i) = If(fixedHeader IsNot Nothing AndAlso i < fixedHeader.Count, fixedHeader(i), "")
            Next
            For i As Integer = 96 To 146
                bodyRow(i) = ""
            Next
            merge2D.Add(bodyRow)
            Return merge2D
        End If


        For rowIdx As Integer = 0 To bodyCount - 1
            Dim bodyRow(146) As Object

            Dim bodyRowArr As Object() = TryCast(fixedBody(rowIdx), Object())

            For i As Integer = 0 To 95
                bodyRow(i) = If(fixedHeader IsNot Nothing AndAlso i < fixedHeader.Count, fixedHeader(i), "")
            Next

            bodyRow(96) = cusCiqNoVal

            If bodyRowArr IsNot Nothing Then
                ' Body cells 5 to 50 shift to columns 97 to 142; for example, cell 5 lands in 97
                ' and cell 50 in 142. Body cells 0–4 are not copied.
                For i As Integer = 5 To 50
                    Dim targetIdx As Integer = 97 + (i - 5)
                    If i < bodyRowArr.Length Then
                        bodyRow(targetIdx) = bodyRowArr(i)
                    Else
                        bodyRow(targetIdx) = ""
                    End If
                Next
            End If

            ' Columns 143 and 144 are always blank in this layout.
            bodyRow(143) = ""
            bodyRow(144) = ""

            If bodyRowArr IsNot Nothing Then
                ' Body cells 51 and 52 go to the last two columns. When the row is not an
                ' Object(), columns 97–146 stay Nothing until the loop below blanks them.
                bodyRow(145) = If(bodyRowArr.Length > 51, bodyRowArr(51), "")
                bodyRow(146) = If(bodyRowArr.Length > 52, bodyRowArr(52), "")
            End If

            For i As Integer = 0 To 146
                If bodyRow(i) Is Nothing Then bodyRow(i) = ""
            Next

            merge2D.Add(bodyRow)
        Next
        Return merge2D
    End Function

    Public Shared Function SwRenumberDecResult(dic As DictionaryCOM.DictionaryCOM, Optional headerStart As Integer = 1, Optional detailStart As Integer = 1) As DictionaryCOM.DictionaryCOM
        If dic Is Nothing Then Return dic
        Dim status As String = ""
        Try
            status = Convert.ToString(dic("status"))
        Catch
        End Try
        ' Results whose status starts with "error" are returned untouched. If status cannot be
        ' read, it stays "" and renumbering goes ahead.
        If status.StartsWith("error") Then Return dic
        Try
            Dim header As System.Array = TryCast(dic("header2D"), System.Array)
            If header IsNot Nothing AndAlso header.Rank = 2 AndAlso header.GetLength(0) >= 1 Then
                ' Only the first header cell is rewritten. Offsets are taken from the array's
                ' lower bounds, so 0-based and 1-based arrays both work.
                header.SetValue(CStr(headerStart), header.GetLowerBound(0), header.GetLowerBound(1))
            End If
            Dim body As System.Array = TryCast(dic("body2D"), System.Array)
            If body IsNot Nothing AndAlso body.Rank = 2 Then
                Dim bLb0 As Integer = body.GetLowerBound(0)
                Dim bLb1 As Integer = body.GetLowerBound(1)
                ' The first column of each body row is numbered from detailStart. For example,
                ' detailStart 5 with three rows writes "5", "6", "7".
                For i As Integer = 0 To body.GetLength(0) - 1
                    body.SetValue(CStr(detailStart + i), bLb0 + i, bLb1)
                Next
            End If
            Dim merge As System.Array = TryCast(dic("merge2D"), System.Array)
            If merge IsNot Nothing AndAlso merge.Rank = 2 Then
                Dim mLb0 As Integer = merge.GetLowerBound(0)
                Dim mLb1 As Integer = merge.GetLowerBound(1)
                ' Only grids with at least 97 columns have the column at offset 96, which
                ' BuildFixedMergeArray fills with the header identifier. It is set to headerStart
                ' on every row.
                Dim mergeHasTargetMerge As Boolean = merge.GetLength(1) >= 97
                For i As Integer = 0 To merge.GetLength(0) - 1
                    merge.SetValue(CStr(detailStart + i), mLb0 + i, mLb1)
                    If mergeHasTargetMerge Then
                        merge.SetValue(CStr(headerStart), mLb0 + i, mLb1 + 96)
                    End If
                Next
            End If
        Catch
        End Try
        Return dic
    End Function

    Private Function IsCssSelector(fieldName As String) As Boolean
        Return (fieldName.Contains("#") OrElse fieldName.Contains(">")) OrElse fieldName.Contains("[") OrElse fieldName.Contains("(") OrElse fieldName.Contains(".")
    End Function

    Private Function ProcessCssSelectorField(selector As String) As String
        Try
            ' A page extractor, when set, handles every selector. Its exceptions become "" rather
            ' than falling through to the element lookup.
            Dim extractor As Func(Of String, String) = Me.EmbedPageCss
            If extractor IsNot Nothing Then
                Try : Return extractor(selector) : Catch : Return "" : End Try
            End If
            Dim element As IWebElement = FE(selector, "", 0, 1, 2, "", 0F, 0, "and或or", "", "")
            ' With no element, the column is blank.
            If element Is Nothing Then Return ""
            Dim tagName As String = element.TagName().ToLower()
            ' Form controls give their value attribute. An input of type checkbox or radio with an
            ' empty value reports "是" when checked, otherwise "".
            If tagName = "input" OrElse tagName = "textarea" OrElse tagName = "select" Then
                Dim valueAttr As String = element.GetAttribute("value")
                If String.IsNullOrEmpty(valueAttr) AndAlso tagName = "input" Then
                    Dim typeAttr = element.GetAttribute("type")
                    If typeAttr = "checkbox" OrElse typeAttr = "radio" Then
                        Dim checkedAttr = element.GetAttribute("checked")
                        Return If(checkedAttr = "true" OrElse checkedAttr = "checked", "是", "")
                    End If
                End If
                Return valueAttr
            End If
            Return System.Convert.ToString(element(False))
        Catch ex As Exception
            DebugLog($"[WARN:ProcessCssSelectorField] 选择器[{selector}]异常: {ex.Message}")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Matching is case-insensitive on the trimmed name. The exact-name list is tried first; after
    ''' that, any name containing "date" or "日期", or ending in "dt", counts, so "receiptDt"
    ''' qualifies.
    ''' </summary>
    Private Shared Function IsDateLikeField(fieldName As String) As Boolean
        If String.IsNullOrEmpty(fieldName) Then Return False
        Dim f As String = fieldName.Trim().ToLower()
        For Each exactName As String In SW_DATE_FIELD_EXACT
            If f = exactName.ToLower() Then Return True
        Next
        If f.Contains("date") OrElse f.EndsWith("dt") OrElse f.Contains("日期") Then Return True
        Return False
    End Function

    Friend Shared Function SwNormalizeDateValue(fieldName As String, value As String) As String
        Try
            ' Only non-empty values of date-like fields are reformatted; everything else is
            ' returned unchanged.
            If String.IsNullOrEmpty(value) OrElse Not IsDateLikeField(fieldName) Then Return value
            Dim v As String = value.Trim()
            Dim dt As DateTime
            ' Exactly eight digits are read as yyyyMMdd and rewritten as yyyy-MM-dd. Exactly
            ' fourteen digits are read as yyyyMMddHHmmss and get the time appended. Digit strings
            ' that are not valid dates, such as month 13, fail TryParseExact and are returned as
            ' given.
            If Regex.IsMatch(v, "^\d{8}$") Then
                If DateTime.TryParseExact(v, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dt) Then
                    Return dt.ToString("yyyy-MM-dd")
                End If
            End If
            If Regex.IsMatch(v, "^\d{14}$") Then
                If DateTime.TryParseExact(v, "yyyyMMddHHmmss", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, dt) Then
                    Return dt.ToString("yyyy-MM-dd HH:mm:ss")
                End If
            End If
        Catch
        End Try
        ' When no pattern applies, the original value is returned, untrimmed.
        Return value
    End Function

    ''' <summary>
    ''' Only top-level properties are kept. Nested objects and arrays are stored as their JSON text,
    ''' and JSON nulls become "". A parse failure is logged and yields an empty dictionary.
    ''' </summary>
    Private Function FlattenJsonToDict(jsonStr As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)()
        Try
            If String.IsNullOrWhiteSpace(jsonStr) OrElse jsonStr = "{}" Then Return result
            Dim obj As JObject = JObject.Parse(jsonStr)
            For Each prop As JProperty In obj.Properties()
                If prop.Value IsNot Nothing AndAlso prop.Value.Type <> JTokenType.Null Then
                    result(prop.Name) = prop.Value.ToString()
                Else
                    result(prop.Name) = ""
                End If
            Next
        Catch ex As Exception
            DebugLog($"[WARN:FlattenJsonToDict] 异常: {ex.Message}")
        End Try
        Return result
    End Function

End Class
End Namespace
