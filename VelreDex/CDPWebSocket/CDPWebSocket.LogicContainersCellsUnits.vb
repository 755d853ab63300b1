' Parses free-text container descriptions into counts, container numbers and size codes, and
' checks each number's check digit in the ISO 6346 style. It also turns merge data and sheet
' arrays into 1-based cell lookups, and builds unit-of-measure dictionaries from a parameter
' table. That table is passed in or fetched once per name and kept in the shared _logicCloudCache.
' LogicBuildUnitDicts reads the table through LogicGetTableData, then asks LogicDetectUnitLayout,
' which relies on LogicIsKnownUnitName, where the unit columns are. The remaining helpers are
' small conversions whose empty or failed input yields "", 0, False or Nothing rather than an
' exception.
Imports System.Reflection
Imports System.Text.RegularExpressions

Namespace CDPWebSocket

Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

    ''' <summary>
    ''' Returns a seven-slot array: 0 is the number before 大, 1 is the raw text between 大 and 小, 2
    ''' is their sum, 3 is the container numbers, 4 is those numbers joined with "|", 5 is the
    ''' normalized specs and 6 is LogicCheckContainerNos's result. Any exception leaves the slots
    ''' reached so far filled and the rest Nothing. Example: "2大1小
    ''' ABCU1234567(40HQ)DEFU7654321(20GP)" gives 2, "1", 3, both numbers and specs "40" and "20".
    ''' </summary>
    Private Shared Function LogicParseContainers(str As String) As Object()
        Dim result(6) As Object
        Try
            ' A single pass only halves runs of spaces, so four spaces become two. Full-width
            ' parentheses are mapped to ASCII so the split on ")" and "(" below sees them.
            str = str.Replace("  ", " ")
            str = str.Replace("（", "(").Replace("）", ")")
            Dim bigPos As Integer = InStr(str, "大")
            Dim smallPos As Integer = InStr(str, "小")
            ' bigPos must be above 1 so that at least one character precedes 大. If that text is
            ' not numeric, slot 0 stays Nothing.
            If bigPos > 1 Then
                Try
                    result(0) = CDbl(Left(str, bigPos - 1))
                Catch ex As Exception
                End Try
            End If
            ' Slot 1 stays a string. The sum in slot 2 is only set when both parts convert to
            ' numbers, because a failed conversion is swallowed.
            If smallPos >= 1 AndAlso smallPos > bigPos Then
                result(1) = Mid(str, bigPos + 1, smallPos - bigPos - 1)
                Try
                    result(2) = CDbl(CStr(result(0))) + CDbl(CStr(result(1)))
                Catch ex As Exception
                End Try
            End If
            Dim containerNos As New List(Of String)
            Dim specs As New List(Of String)
            ' Container text is taken to start after the first space. Without a space, the
            ' parenthesis pass is skipped and the fallback scans the whole string.
            Dim spacePos As Integer = InStr(str, " ")
            If spacePos > 0 Then
                ' Each "NUMBER(SPEC)" group ends at ")". The empty piece after the final ")" is
                ' skipped by the check below.
                Dim parts As String() = Split(Mid(str, spacePos + 1), ")")
                For Each part As String In parts
                    If part <> "" Then
                        Dim pieces As String() = Split(part, "(")
                        ' Slashes are dropped so a number written as "ABCU/1234567" still matches
                        ' the anchored four-letters-seven-digits pattern.
                        Dim containerNo As String = pieces(0).Replace("/", "").Trim().ToUpper()
                        If Regex.IsMatch(containerNo, "^[A-Z]{4}[0-9]{7}$") Then
                            containerNos.Add(containerNo)
                            ' A spec is added only when "(" was present, so specs can be shorter
                            ' than containerNos in this pass.
                            If Not (pieces.Length < 2) Then specs.Add(LogicSpecNormalize(pieces(1)))
                        End If
                    End If
                Next
            End If
            ' Fallback for lists separated by ";" or "," without parentheses. It searches each
            ' token for an unanchored number, so surrounding text is tolerated.
            If containerNos.Count = 0 Then
                Dim text As String = If(spacePos > 0, Mid(str, spacePos + 1), str)
                Dim noRegex As New Regex("[A-Z]{4}[0-9]{7}")
                Dim tokens As New List(Of String)
                Dim i As Integer
                For Each segment As String In Split(text, ";")
                    For Each item As String In Split(segment, ",")
                        Dim token As String = Trim(item)
                        If token <> "" Then tokens.Add(token)
                    Next
                Next
                i = 0
                While i < tokens.Count
                    Dim upperToken As String = tokens(i).ToUpper()
                    Dim found As Match = noRegex.Match(upperToken)
                    If found.Success Then
                        containerNos.Add(found.Value)
                        ' Text after the number in the same token is taken as its spec, with a
                        ' leading "(" removed.
                        Dim rest As String = upperToken.Substring(found.Index + found.Length).Trim()
                        If rest.StartsWith(",") Then rest = rest.Substring(1).Trim()
                        If rest.StartsWith("(") Then rest = rest.Substring(1).Trim()
                        ' When nothing follows the number, the next token is consumed as its spec,
                        ' unless that token holds another container number. For example, tokens
                        ' "ABCU1234567", "40HQ" pair up, while "ABCU1234567", "DEFU7654321" do
                        ' not.
                        If rest = "" AndAlso i + 1 < tokens.Count AndAlso Not noRegex.IsMatch(tokens(i + 1).ToUpper()) Then
                            i += 1
                            rest = tokens(i).ToUpper()
                        End If
                        ' Here a spec is added for every number found, even an empty one, so specs
                        ' stay aligned with containerNos in this pass.
                        specs.Add(LogicSpecNormalize(rest))
                    End If
                    i += 1
                End While
            End If
            result(3) = containerNos.ToArray()
            result(4) = String.Join("|", containerNos)
            result(5) = specs.ToArray()
            result(6) = LogicCheckContainerNos(containerNos)
        Catch ex As Exception
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Maps a size or type text to a two-digit code. An L suffix or "(L)" gives "40", and an S
    ''' suffix or "(S)" gives "20". Otherwise the first two adjacent digits are used, so "45G1"
    ''' gives "45". Text with no such pair, such as "HC", is returned as passed in, untrimmed and in
    ''' its original case.
    ''' </summary>
    Private Shared Function LogicSpecNormalize(spec As String) As String
        Try
            Dim upperSpec As String = Trim(spec).ToUpper()
            If upperSpec = "" Then Return ""
            If upperSpec.Contains("(L)") OrElse upperSpec.EndsWith("L") Then Return "40"
            If upperSpec.Contains("(S)") OrElse upperSpec.EndsWith("S") Then Return "20"
            Dim firstDigit As Integer = 0
            ' pos is 1-based, so upperSpec(firstDigit) in the check below is the character right
            ' after the first digit.
            For pos As Integer = 1 To upperSpec.Length
                If Char.IsDigit(upperSpec(pos - 1)) Then
                    firstDigit = pos
                    Exit For
                End If
            Next
            If firstDigit > 0 AndAlso firstDigit + 1 <= upperSpec.Length AndAlso Char.IsDigit(upperSpec(firstDigit)) Then
                Return upperSpec.Substring(firstDigit - 1, 2)
            End If
            Return spec
        Catch ex As Exception
            Return spec
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when the list is empty or every number passes, otherwise an array of the
    ''' failing numbers. Worked example: CSQU3054383 has C=13, S=30, Q=28, U=32. Weighted by
    ''' 2^position these sum to 6185, and 6185 Mod 11 = 3, which matches the eleventh character "3".
    ''' </summary>
    Private Shared Function LogicCheckContainerNos(contaNo As List(Of String)) As Object
        If contaNo Is Nothing OrElse contaNo.Count = 0 Then
            Return Nothing
        Else
            ' Letter values skip 11, 22 and 33, the multiples of 11, as the ISO 6346 check-digit
            ' scheme requires.
            Dim letterValues As New Dictionary(Of String, Integer) From {{"A", 10}, {"B", 12}, {"C", 13}, {"D", 14}, {"E", 15}, {"F", 16}, {"G", 17}, {"H", 18}, {"I", 19}, {"J", 20}, {"K", 21}, {"L", 23}, {"M", 24}, {"N", 25}, {"O", 26}, {"P", 27}, {"Q", 28}, {"R", 29}, {"S", 30}, {"T", 31}, {"U", 32}, {"V", 34}, {"W", 35}, {"X", 36}, {"Y", 37}, {"Z", 38}}
            ' Remainder 10 maps to check digit "0"; every other remainder maps to itself.
            Dim checkDigits As New Dictionary(Of String, String) From {{"10", "0"}, {"9", "9"}, {"8", "8"}, {"7", "7"}, {"6", "6"}, {"5", "5"}, {"4", "4"}, {"3", "3"}, {"2", "2"}, {"1", "1"}, {"0", "0"}}
            Dim invalidNos As New List(Of String)
            For idx As Integer = 0 To contaNo.Count - 1
                Dim containerNo As String = contaNo(idx)
                Dim chars(9) As Object
                ' Only the first ten characters are weighted. The eleventh is the check digit
                ' compared below.
                Dim head As String = If(Len(containerNo) >= 10, containerNo.Substring(0, 10), containerNo)
                Dim total As Double
                For pos As Integer = 0 To 9
                    If pos < Len(head) Then chars(pos) = Mid(head, pos + 1, 1)
                Next
                Dim letterValue As Integer
                For pos As Integer = 0 To 3
                    ' Only the four owner letters are replaced by their values. A letter not in
                    ' the table stays text, fails the parse below and adds nothing to the total.
                    If chars(pos) IsNot Nothing AndAlso letterValues.TryGetValue(CStr(chars(pos)), letterValue) Then chars(pos) = letterValue
                Next
                total = 0
                For pos As Integer = 0 To 9
                    Dim digit As Double
                    If chars(pos) IsNot Nothing AndAlso Double.TryParse(CStr(chars(pos)), digit) Then
                        chars(pos) = digit * Math.Pow(2, pos)
                        total += CDbl(chars(pos))
                    End If
                Next
                Try
                    ' A number shorter than eleven characters makes Mid return "", which never
                    ' equals a digit, so that number is reported as invalid.
                    Dim remainder As Integer = CInt(total) Mod 11
                    Dim expected As String = ""
                    If checkDigits.TryGetValue(CStr(remainder), expected) Then
                        If expected <> Mid(containerNo, 11, 1) Then invalidNos.Add(containerNo)
                    End If
                Catch ex As Exception
                End Try
            Next
            If invalidNos.Count = 0 Then Return Nothing Else Return invalidNos.ToArray()
        End If
    End Function

    ''' <summary>
    ''' Appends rows to the caller's list from a ListCOM, a 2-D array or a jagged array. Nothing or
    ''' Reflection.Missing, as passed for an omitted optional argument, adds nothing. Items that are
    ''' not Object() rows are skipped.
    ''' </summary>
    Private Shared Sub LogicNormalizeMerge(mergeData As Object, rows As List(Of Object()))
        If mergeData Is Nothing OrElse TypeOf mergeData Is Missing Then Return
        Dim mergeList As ListCOM.ListCOM = TryCast(mergeData, ListCOM.ListCOM)
        Dim table As Object(,)
        Dim jagged As Object()()
        If mergeList IsNot Nothing Then
            For idx As Integer = 0 To mergeList.Count - 1
                Dim row As Object() = TryCast(mergeList(idx), Object())
                If row IsNot Nothing Then rows.Add(row)
            Next
        Else
            ' Each 2-D row is copied into a new zero-based array whatever the source bounds are. A
            ' 1-based 3×4 table therefore yields three rows of length 4.
            table = TryCast(mergeData, Object(,))
            If table IsNot Nothing Then
                Dim rowLow As Integer = table.GetLowerBound(0)
                Dim rowHigh As Integer = table.GetUpperBound(0)
                Dim colLow As Integer = table.GetLowerBound(1)
                Dim colHigh As Integer = table.GetUpperBound(1)
                For r As Integer = rowLow To rowHigh
                    Dim row(colHigh - colLow) As Object
                    For col As Integer = colLow To colHigh
                        row(col - colLow) = table(r, col)
                    Next
                    rows.Add(row)
                Next
            Else
                jagged = TryCast(mergeData, Object()())
                If jagged IsNot Nothing Then
                    ' Jagged rows are added as the same array objects, not copies.
                    For Each row As Object() In jagged
                        If row IsNot Nothing Then rows.Add(row)
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reads a 1-based row and column from the rows built by LogicNormalizeMerge. Out-of-range
    ''' positions, Nothing and values that cannot convert to String all give "".
    ''' </summary>
    Private Shared Function LogicCell(rows As List(Of Object()), rowNo As Integer, colNo As Integer) As String
        If rows Is Nothing OrElse rowNo < 1 OrElse rowNo > rows.Count Then
            Return ""
        Else
            Dim row As Object() = rows(rowNo - 1)
            If row Is Nothing OrElse colNo < 1 OrElse colNo > row.Length Then
                Return ""
            Else
                Dim value As Object = row(colNo - 1)
                If value Is Nothing Then
                    Return ""
                Else
                    Dim text As String = TryCast(value, String)
                    If text IsNot Nothing Then
                        Return text
                    Else
                        Try
                            Return CStr(value)
                        Catch ex As Exception
                            Return ""
                        End Try
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Row and column are 1-based relative to the array's own lower bounds. Row 1 is index 1 in a
    ''' 1-based sheet array and index 0 in a zero-based one.
    ''' </summary>
    Private Shared Function LogicSheetCell(arr As Object(,), row1 As Integer, col1 As Integer) As String
        If arr Is Nothing Then
            Return ""
        Else
            Dim r As Integer = row1 - 1 + arr.GetLowerBound(0)
            Dim c As Integer = col1 - 1 + arr.GetLowerBound(1)
            If r < arr.GetLowerBound(0) OrElse r > arr.GetUpperBound(0) OrElse c < arr.GetLowerBound(1) OrElse c > arr.GetUpperBound(1) Then
                Return ""
            Else
                Dim value As Object = arr(r, c)
                If value Is Nothing Then
                    Return ""
                Else
                    Dim text As String = TryCast(value, String)
                    If text IsNot Nothing Then
                        Return text
                    Else
                        Try
                            Return CStr(value)
                        Catch ex As Exception
                            Return ""
                        End Try
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns 0 for "not found" or an empty name, so a valid column number must be 1 or more.
    ''' mergeDict is only dereferenced when name is non-empty.
    ''' </summary>
    Private Shared Function LogicTryGetCol(mergeDict As Dictionary(Of String, Integer), name As String) As Integer
        If String.IsNullOrEmpty(name) Then
            Return 0
        Else
            Dim col As Integer
            If mergeDict.TryGetValue(name, col) Then Return col Else Return 0
        End If
    End Function

    ''' <summary>
    ''' A 2-D array passed directly wins. Otherwise the named table comes from _logicCloudCache or
    ''' is fetched via CloudTableSync. Only a fetched 2-D array is cached, so a failed or non-array
    ''' fetch returns Nothing and is tried again on the next call.
    ''' </summary>
    Private Shared Function LogicGetTableData(dataParam As Object, cloudTable As String) As Object(,)
        If dataParam IsNot Nothing AndAlso Not TypeOf dataParam Is Missing Then
            Dim table As Object(,) = TryCast(dataParam, Object(,))
            If table IsNot Nothing Then Return table
        End If
        Dim cached As Object(,) = Nothing
        If _logicCloudCache.TryGetValue(cloudTable, cached) Then
            Return cached
        Else
            Try
                Dim sync As New CloudTableSync()
                Dim data As Object = sync.GetData(cloudTable)
                Dim fetched As Object(,) = TryCast(data, Object(,))
                If fetched IsNot Nothing Then _logicCloudCache(cloudTable) = fetched
                Return fetched
            Catch ex As Exception
                Return Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Builds three case-insensitive dictionaries: unit name to kind, unit code to kind, and unit
    ''' code to unit name. The first occurrence of a key wins. When no table is available all three
    ''' are returned empty.
    ''' </summary>
    Private Shared Function LogicBuildUnitDicts(unitData As Object) As Object()
        Dim nameDict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim codeDict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim codeNameDict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim table As Object(,) = Nothing
        If unitData IsNot Nothing AndAlso Not TypeOf unitData Is Missing Then table = TryCast(unitData, Object(,))
        If table Is Nothing Then table = LogicGetTableData(Nothing, "参数")
        Dim result As Object()
        If table IsNot Nothing Then
            ' Prefers the column found by content. If no column holds at least five known unit
            ' names, the fixed positions in the Else branch are used instead.
            Dim layout As Object(,) = LogicDetectUnitLayout(table)
            If layout IsNot Nothing Then
                For r As Integer = layout.GetLowerBound(0) To layout.GetUpperBound(0)
                    Dim unitName As String = Convert.ToString(layout(r, 1))
                    ' Blank rows and the header row "计量单位名称" are skipped in the detected layout.
                    If unitName = "" OrElse unitName = "计量单位名称" Then
                        Continue For
                    End If
                    Dim unitKind As String = Convert.ToString(layout(r, 2))
                    Dim unitCode As String = Convert.ToString(layout(r, 3))
                    If Not nameDict.ContainsKey(unitName) Then nameDict.Add(unitName, unitKind)
                    If Not codeDict.ContainsKey(unitCode) Then codeDict.Add(unitCode, unitKind)
                    If Not codeNameDict.ContainsKey(unitCode) Then codeNameDict.Add(unitCode, unitName)
                Next
            Else
                ' Fixed-layout fallback: relative rows 3 to 125, with name, kind and code in
                ' relative columns 4, 5 and 6. Blank cells here are not skipped, so an empty key
                ' can be added once.
                Dim rowLow As Integer = table.GetLowerBound(0)
                Dim colLow As Integer = table.GetLowerBound(1)
                For r As Integer = rowLow To table.GetUpperBound(0)
                    Dim rowNo As Integer = r - rowLow + 1
                    If rowNo < 3 OrElse rowNo > 125 Then
                        Continue For
                    End If
                    ' Stops when relative column 4 lies past the last column.
                    If colLow + 3 > table.GetUpperBound(1) Then
                        Exit For
                    End If
                    Dim unitName As String = LogicSheetCell(table, rowNo, 4)
                    Dim unitKind As String = LogicSheetCell(table, rowNo, 5)
                    Dim unitCode As String = LogicSheetCell(table, rowNo, 6)
                    If Not nameDict.ContainsKey(unitName) Then nameDict.Add(unitName, unitKind)
                    If Not codeDict.ContainsKey(unitCode) Then codeDict.Add(unitCode, unitKind)
                    If Not codeNameDict.ContainsKey(unitCode) Then codeNameDict.Add(unitCode, unitName)
                Next
            End If
        End If
        result = New Object(2) {}
        result(0) = nameDict
        result(1) = codeDict
        result(2) = codeNameDict
        Return result
    End Function

    ''' <summary>
    ''' Trims the name and classifies it as "数量" for a count unit, "重量" for a weight unit, or "". A
    ''' 千 or 百 prefix is accepted only in front of a count unit from _logicUnitCountSet.
    ''' </summary>
    Private Shared Function LogicClassifyUnitName(u As String) As String
        If String.IsNullOrEmpty(u) Then
            Return ""
        Else
            Dim unitName As String = Trim(u)
            If _logicUnitCountSet.Contains(unitName) Then
                Return "数量"
            ElseIf _logicUnitWeightSet.Contains(unitName) Then
                Return "重量"
            ElseIf unitName.Length >= 2 AndAlso (unitName(0) = "千"c OrElse unitName(0) = "百"c) AndAlso _logicUnitCountSet.Contains(unitName.Substring(1)) Then
                Return "数量"
            Else
                Return ""
            End If
        End If
    End Function

    ''' <summary>
    ''' Same rules as LogicClassifyUnitName but without trimming and returning only whether the name
    ''' is recognised. Callers pass text that is already trimmed.
    ''' </summary>
    Private Shared Function LogicIsKnownUnitName(s As String) As Boolean
        If String.IsNullOrEmpty(s) Then
            Return False
        ElseIf _logicUnitCountSet.Contains(s) OrElse _logicUnitWeightSet.Contains(s) Then
            Return True
        ElseIf s.Length >= 2 AndAlso (s(0) = "千"c OrElse s(0) = "百"c) Then
            Return _logicUnitCountSet.Contains(s.Substring(1))
        Else
            Return False
        End If
    End Function

    Private Shared Function LogicObjToStr(v As Object) As String
        If v Is Nothing Then Return "" Else Return Trim(Convert.ToString(v))
    End Function

    ''' <summary>
    ''' Finds the column with the most recognised unit names. Because the comparison is strict, ties
    ''' keep the leftmost column. The result is a new 1-based rowCount×3 array holding that column
    ''' and the two to its right. Fewer than five hits, an empty array or any exception gives
    ''' Nothing.
    ''' </summary>
    Private Shared Function LogicDetectUnitLayout(arr As Object(,)) As Object(,)
        Try
            Dim rowLow As Integer = arr.GetLowerBound(0)
            Dim rowHigh As Integer = arr.GetUpperBound(0)
            Dim colLow As Integer = arr.GetLowerBound(1)
            Dim colHigh As Integer = arr.GetUpperBound(1)
            Dim bestCol As Integer = -1
            Dim bestCount As Integer = 0
            Dim rowCount As Integer
            Dim layout As Object(,)
            For col As Integer = colLow To colHigh
                Dim hits As Integer = 0
                For r As Integer = rowLow To rowHigh
                    Dim cell As Object = arr(r, col)
                    If cell IsNot Nothing AndAlso LogicIsKnownUnitName(Trim(Convert.ToString(cell))) Then hits += 1
                Next
                If hits > bestCount Then
                    bestCount = hits
                    bestCol = col
                End If
            Next
            If bestCol < 0 OrElse bestCount < 5 Then Return Nothing
            rowCount = rowHigh - rowLow + 1
            ' Array.CreateInstance is used so the layout has lower bounds of 1 in both dimensions,
            ' which the callers' indexes 1 to 3 rely on.
            layout = DirectCast(Array.CreateInstance(GetType(Object), New Integer() {rowCount, 3}, New Integer() {1, 1}), Object(,))
            For r As Integer = rowLow To rowHigh
                Dim target As Integer = r - rowLow + 1
                layout.SetValue(LogicObjToStr(arr(r, bestCol)), target, 1)
                ' Neighbouring columns past the right edge become "". For example, if the best
                ' column is 6 in a 1..6 array, layout columns 2 and 3 are empty.
                layout.SetValue(If(bestCol + 1 <= colHigh, LogicObjToStr(arr(r, bestCol + 1)), ""), target, 2)
                layout.SetValue(If(bestCol + 2 <= colHigh, LogicObjToStr(arr(r, bestCol + 2)), ""), target, 3)
            Next
            Return layout
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps each cell text in a 1-based column to the 1-based row (as a string) of its first
    ''' occurrence at or after startRow1, up to the column's last non-empty row. For example,
    ''' "Head", "A", "B", "A", "" with startRow1 2 gives A→"2" and B→"3".
    ''' </summary>
    Private Shared Function LogicColumnKeyDict(arr As Object(,), colNo1 As Integer, startRow1 As Integer) As Dictionary(Of String, String)
        Dim dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If arr Is Nothing Then
            Return dict
        Else
            Dim col As Integer = colNo1 - 1 + arr.GetLowerBound(1)
            If col > arr.GetUpperBound(1) Then
                Return dict
            Else
                Dim rowLow As Integer = arr.GetLowerBound(0)
                Dim lastRow As Integer = 0
                Dim r As Integer
                Dim cell As Object
                ' The bottom-up scan stops at startRow1, so lastRow stays 0 and the dictionary
                ' stays empty when nothing below that row is filled.
                For r = arr.GetUpperBound(0) To rowLow + startRow1 - 1 Step -1
                    cell = arr(r, col)
                    If cell IsNot Nothing AndAlso CStr(cell) <> "" Then
                        lastRow = r - rowLow + 1
                        Exit For
                    End If
                Next
                ' Blank cells inside the range are keyed as "" to the first blank row.
                For rowNo As Integer = startRow1 To lastRow
                    Dim key As String = LogicSheetCell(arr, rowNo, colNo1)
                    If Not dict.ContainsKey(key) Then dict.Add(key, rowNo.ToString())
                Next
                Return dict
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the 1-based last non-empty row of the column, or 0 if the column is blank or beyond
    ''' the array.
    ''' </summary>
    Private Shared Function LogicLastRowInColumn(arr As Object(,), colNo1 As Integer) As Integer
        If arr Is Nothing Then
            Return 0
        Else
            Dim col As Integer = colNo1 - 1 + arr.GetLowerBound(1)
            If col > arr.GetUpperBound(1) Then
                Return 0
            Else
                Dim rowLow As Integer = arr.GetLowerBound(0)
                For r As Integer = arr.GetUpperBound(0) To rowLow Step -1
                    Dim cell As Object = arr(r, col)
                    If cell IsNot Nothing AndAlso CStr(cell) <> "" Then Return r - rowLow + 1
                Next
                Return 0
            End If
        End If
    End Function

    ''' <summary>
    ''' Element 9 of total is read late-bound and must be an array. m is used against that array's
    ''' own bounds, so it is not shifted to 1-based. Every failure path returns "".
    ''' </summary>
    Private Shared Function LogicUnitWeightAt(total As Object, m As Integer) As String
        Try
            Dim weights As Object = total(9)
            If weights Is Nothing Then Return ""
            Dim values As Array = TryCast(weights, Array)
            If values Is Nothing OrElse m < values.GetLowerBound(0) OrElse m > values.GetUpperBound(0) Then Return ""
            Dim value As Object = values.GetValue(m)
            If value Is Nothing Then Return ""
            Return CStr(value)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty array for Nothing or "" instead of the one-element array holding "" that
    ''' Split gives for empty input.
    ''' </summary>
    Private Shared Function LogicSplitVba(s As String, sep As String) As String()
        If String.IsNullOrEmpty(s) Then Return New String() {} Else Return Split(s, sep)
    End Function

    ''' <summary>
    ''' Compares numerically when both sides parse, so "1.0" equals "1". Otherwise it compares
    ''' ordinally and case-sensitively, with Nothing treated as "".
    ''' </summary>
    Private Shared Function LogicVbEquals(first As String, second As String) As Boolean
        If first Is Nothing Then first = ""
        If second Is Nothing Then second = ""
        Dim firstNumber, secondNumber As Double
        If first <> "" AndAlso second <> "" AndAlso Double.TryParse(first, firstNumber) AndAlso Double.TryParse(second, secondNumber) Then
            Return firstNumber = secondNumber
        Else
            Return String.Equals(first, second, StringComparison.Ordinal)
        End If
    End Function

    ''' <summary>
    ''' _logicHanRegex is only run on non-empty text.
    ''' </summary>
    Private Shared Function LogicContainsChinese(s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return False Else Return _logicHanRegex.IsMatch(s)
    End Function

    ''' <summary>
    ''' Removes at most one leading and one trailing double quote, each independently, so a quote at
    ''' only one end is still stripped.
    ''' </summary>
    Private Shared Function LogicStripQuotes(s As String) As String
        If String.IsNullOrEmpty(s) Then
            Return s
        Else
            ' A single quote character on its own becomes "" here, and the length check keeps the
            ' second step from running on it.
            If s.Length >= 1 AndAlso Left(s, 1) = """" Then s = Mid(s, 2)
            If s.Length >= 1 AndAlso Right(s, 1) = """" Then s = Left(s, Len(s) - 1)
            Return s
        End If
    End Function

    ''' <summary>
    ''' A failed conversion or an index outside quantity leaves the array unchanged, because the
    ''' exception is swallowed.
    ''' </summary>
    Private Shared Sub LogicSetCurrency(ByRef quantity As Decimal(), idx As Integer, s As String)
        Try
            quantity(idx) = CDec(s)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Converts to Double before dividing, so a zero divisor yields Infinity or NaN rather than an
    ''' exception.
    ''' </summary>
    Private Shared Function LogicDiv(value As Decimal, divisor As Double) As Double
        Return Convert.ToDouble(value) / divisor
    End Function

    Private Shared Function LogicMulD(value As Decimal, factor As Double) As Double
        Return Convert.ToDouble(value) * factor
    End Function

    ''' <summary>
    ''' Only Nothing counts as empty; "" and 0 do not.
    ''' </summary>
    Private Shared Function LogicIsEmpty(v As Object) As Boolean
        Return v Is Nothing
    End Function

    ''' <summary>
    ''' Accepts "true" or "false" in any case, or a number, where any non-zero value is True. "2"
    ''' gives True, while "0", "" and unparseable text give False.
    ''' </summary>
    Private Shared Function LogicEvalToBool(result As String) As Boolean
        If String.IsNullOrEmpty(result) Then
            Return False
        ElseIf String.Equals(result, "true", StringComparison.OrdinalIgnoreCase) Then
            Return True
        ElseIf String.Equals(result, "false", StringComparison.OrdinalIgnoreCase) Then
            Return False
        Else
            Dim number As Double
            If Double.TryParse(result, number) Then Return Not (number = 0) Else Return False
        End If
    End Function

End Class

End Namespace
