' Wraps a late-bound worksheet Range from Excel or WPS for COM callers, turns column references
' into 1-based column numbers, and writes cell values as JSON text. Column resolution runs in
' stages. ResolveColumns reads the wrapped range's column count. It loads the header row into a
' dictionary only when NeedsHeaderLookup finds a token that is not a number or one to three
' letters. ResolveColumnsCore then splits the input and resolves each token through
' ResolveColumnsSingleCore. FromCell finds a worksheet through ResolveAnchorToSheet and returns a
' new wrapper around one cell, or a wrapper holding Nothing when any step fails. The value-cache
' dictionaries are Shared, so they are process-wide state shared by every instance.
Imports Newtonsoft.Json
Imports System.Diagnostics
Imports System.Runtime.InteropServices.Marshal
Imports System.Text.RegularExpressions
Imports System.Windows.Forms

Namespace RangeCOM
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.Guid("2669CCD3-56B6-4EA1-A63C-F1231C146BDD")>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
<System.Runtime.InteropServices.ProgId("VelreDex.RangeCOM")>
Partial Public Class RangeCOM
    Implements IRangeCOM

    ''' <summary>
    ''' The late-bound Range this instance wraps. It is Nothing in failure results from FromCell,
    ''' and LoadHeaderCache calls EnsureRange before using it when it is Nothing.
    ''' </summary>
    Private _range As Object
    '  ── 延迟批量镜像 ──
    '  JS setCell/setRow 调用时，若镜像值尚未建立，则只记录 (wb,sht,row)，
    '  由 readRangeAsJson 取到本表 valCache 时一次性补齐欠账行的镜像值。
    Private _deferredRows As List(Of Integer) = Nothing   ' Nothing = 无欠账
    Private _deferredWb   As String = ""
    Private _deferredSht  As String = ""
    Private _deferredCache As Object = Nothing          ' readRangeAsJson 生成的 valCache
    Private _deferredCacheHasIdx As Boolean = False      ' 是否有 Idx 列（影响取列号方式）

    '  ── 值缓存 ──
    '  仅对大表（>1.5M cells）启用
    '  180 秒自动过期；最多缓存 5 张表
    Private Shared _valCache As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Like _valCache this is Shared, so ages measured here are visible to every RangeCOM instance
    ''' in the process, not just the one that filled the cache.
    ''' </summary>
    Private Shared _valCacheTimers As New Dictionary(Of String, Stopwatch)
    Private Const VAL_CACHE_SECONDS As Integer = 180
    Private Const VAL_CACHE_MAX As Integer = 5
    Private Const VAL_CACHE_MIN_CELLS As Long = 1500000

    Private Const MIRROR_DEFER_THRESHOLD As Integer = 30
    Private _autoProbeBind As Boolean = False

    Private Const ROW_SEGMENT_LIMIT As Integer = 15

    ''' <summary>
    ''' COM creation through the ProgId needs a public parameterless constructor; no range is bound
    ''' here and _autoProbeBind is set instead.
    ''' </summary>
    Public Sub New()
        _autoProbeBind = True
    End Sub

    ''' <summary>
    ''' Wraps an existing range object as given; Nothing is accepted and is how FromCell reports
    ''' failure without throwing.
    ''' </summary>
    Public Sub New(rangeObj As Object)
        _range = rangeObj
        _autoProbeBind = False
    End Sub

    ''' <summary>
    ''' Reads a property by late binding. Any exception is logged with the inner message preferred,
    ''' because reflection wraps the COM error, and Nothing is returned, so a failed read looks the
    ''' same to callers as a property whose value is Nothing.
    ''' </summary>
    Private Function InvokeGetProperty(obj As Object, propName As String, Optional params As Object() = Nothing) As Object
        If obj Is Nothing Then Return Nothing
        Try
            If params Is Nothing OrElse params.Length = 0 Then
                Return CallByName(obj, propName, CallType.Get)
            End If
            Return CallByName(obj, propName, CallType.Get, params)
        Catch ex As Exception
            Dim msg As String = If(ex.InnerException?.Message, ex.Message)
            Console.WriteLine(String.Format("[RangeCOM.InvokeGetProperty] 属性 {0} 读取异常: {1} - {2}", propName, ex.GetType().Name, msg))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Calls a member by name and swallows any exception the same way, returning Nothing after
    ''' logging it to the console.
    ''' </summary>
    Private Function InvokeMethod(obj As Object, memberName As String, ParamArray args As Object()) As Object
        If obj Is Nothing Then Return Nothing
        Try
            Return CallByName(obj, memberName, CallType.Get, args)
        Catch ex As Exception
            Dim msg As String = If(ex.InnerException?.Message, ex.Message)
            Console.WriteLine(String.Format("[RangeCOM.InvokeMethod] {0} 调用异常: {1} - {2}", memberName, ex.GetType().Name, msg))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Integer types are returned as they are. Text is trimmed and upper-cased, then read as a
    ''' number or as column letters, and anything else goes to Convert.ToInt32, so Double 3.0 gives
    ''' 3. "A1" fails both string tests, and Convert throws, so the result is 0. Negative values
    ''' such as "-2" come back unchanged, because there is no from-the-end handling here.
    ''' </summary>
    Private Function ParseColumnReference(colRef As Object) As Integer
        If colRef Is Nothing Then Return 0
        Try
            If TypeOf colRef Is Integer OrElse TypeOf colRef Is Long OrElse TypeOf colRef Is Short Then
                Return CInt(colRef)
            End If
            If TypeOf colRef Is String Then
                Dim text As String = CStr(colRef).Trim().ToUpper()
                If String.IsNullOrEmpty(text) Then Return 0
                Dim num As Integer
                If Integer.TryParse(text, num) Then Return num
                If Regex.IsMatch(text, "^[A-Z]+$") Then Return ColumnLetterToIndex(text)
            End If
            Return Convert.ToInt32(colRef)
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.ParseColumnReference] 异常: " & ex.Message)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Bijective base 26 with no zero digit, so "AB" is 1*26+2 = 28. Any non-letter gives 0,
    ''' results are capped at 16384, and a whitespace-only string passes the empty check but loops
    ''' zero times, so it yields 1.
    ''' </summary>
    Private Shared Function ColumnLetterToIndex(letter As String) As Integer
        If String.IsNullOrEmpty(letter) Then Return 0
        letter = letter.ToUpper().Trim()
        Dim result As Integer = 0
        For Each ch As Char In letter
            If ch < "A"c OrElse ch > "Z"c Then Return 0
            result = result * 26 + (Asc(ch) - 65 + 1)
        Next
        If result > 16384 Then Return 16384
        If result < 1 Then Return 1
        Return result
    End Function

    ''' <summary>
    ''' Inverse of ColumnLetterToIndex. Decrementing before the Mod makes 26 give "Z", and 28 gives
    ''' n=27, which is "B" with n=1, then n=0, which is "A", for "AB". Values below 1 return "A".
    ''' </summary>
    Private Function ColumnIndexToLetter(colIndex As Integer) As String
        If colIndex < 1 Then Return "A"
        If colIndex > 16384 Then colIndex = 16384
        Dim result As String = ""
        Dim n As Integer = colIndex
        Do While n > 0
            n -= 1
            result = CStr(Chr(65 + n Mod 26)) & result
            n \= 26
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Convenience overload that drops unresolved entries instead of keeping 0 placeholders.
    ''' </summary>
    Public Shared Function ResolveColumnsCore(columns As Object, totalCols As Integer, Optional headerCache As Dictionary(Of String, Integer) = Nothing) As List(Of Integer)
        Return ResolveColumnsCore(columns, totalCols, headerCache, False)
    End Function

    ''' <summary>
    ''' Accepts an integer, an Array, a ListCOM or text, and returns an empty list when columns is
    ''' Nothing or totalCols is not positive. With keepPlaceholder, each unresolved entry adds a 0,
    ''' so the output keeps one slot per input entry, except that a resolved range expands to
    ''' several slots.
    ''' </summary>
    Public Shared Function ResolveColumnsCore(columns As Object, totalCols As Integer, headerCache As Dictionary(Of String, Integer), keepPlaceholder As Boolean) As List(Of Integer)
        Dim result As New List(Of Integer)()
        If columns Is Nothing Then Return result
        If Not (totalCols > 0) Then Return result

        ' A negative number counts back from the last column. With totalCols=10, -1 gives 10 and
        ' -10 gives 1, while -11 and 0 add nothing, even when keepPlaceholder is set.
        If TypeOf columns Is Integer OrElse TypeOf columns Is Long OrElse TypeOf columns Is Short Then
            Dim n As Integer = CInt(columns)
            If n > 0 Then
                result.Add(n)
            ElseIf n < 0 Then
                If totalCols + n + 1 > 0 Then result.Add(totalCols + n + 1)
            End If
            Return result
        End If

        If TypeOf columns Is Array Then
            Dim arr As Array = DirectCast(columns, Array)
            For i As Integer = 0 To arr.Length - 1
                Dim col As Integer = ResolveColumnsSingleCore(arr.GetValue(i), totalCols, headerCache)
                If col > 0 Then
                    result.Add(col)
                ElseIf keepPlaceholder Then
                    result.Add(0)
                End If
            Next
            Return result
        End If

        ' ListCOM is walked with a 1-based indexer from 1 to Count.
        If TypeOf columns Is Global.VelreDex.ListCOM.ListCOM Then
            Dim list As Global.VelreDex.ListCOM.ListCOM = DirectCast(columns, Global.VelreDex.ListCOM.ListCOM)
            For i As Integer = 1 To list.Count
                Dim col As Integer = ResolveColumnsSingleCore(list(i), totalCols, headerCache)
                If col > 0 Then
                    result.Add(col)
                ElseIf keepPlaceholder Then
                    result.Add(0)
                End If
            Next
            Return result
        End If

        ' Any other object is resolved through its text form; if ToString throws, the result is
        ' empty.
        Dim text As String = ""
        Try
            text = columns.ToString().Trim()
        Catch ex As Exception
            Return result
        End Try
        If String.IsNullOrEmpty(text) Then Return result

        ' Both ASCII and full-width colons and commas count as separators; text with none of them
        ' is one single reference.
        If Not text.Contains(":") AndAlso Not text.Contains("：") AndAlso Not text.Contains(",") AndAlso Not text.Contains("，") Then
            Dim col As Integer = ResolveColumnsSingleCore(text, totalCols, headerCache)
            If col > 0 Then
                result.Add(col)
            ElseIf keepPlaceholder Then
                result.Add(0)
            End If
            Return result
        End If

        ' Example: "A:C,Name", with Name in the fourth header cell, gives 1,2,3,4. Reversed bounds
        ' such as "C:A" still give 1,2,3. A part with more than one colon, or with an unresolved
        ' bound, adds a single 0 only when keepPlaceholder is set.
        For Each part As String In text.Split(New Char() {","c, "，"c}, StringSplitOptions.RemoveEmptyEntries)
            part = part.Trim()
            If String.IsNullOrEmpty(part) Then Continue For
            If part.Contains(":") OrElse part.Contains("：") Then
                Dim bounds As String() = part.Split(New Char() {":"c, "："c})
                If bounds.Length = 2 Then
                    Dim startCol As Integer = ResolveColumnsSingleCore(bounds(0).Trim(), totalCols, headerCache)
                    Dim endCol As Integer = ResolveColumnsSingleCore(bounds(1).Trim(), totalCols, headerCache)
                    If startCol > 0 AndAlso endCol > 0 Then
                        Dim lo As Integer = Math.Min(startCol, endCol)
                        Dim hi As Integer = Math.Max(startCol, endCol)
                        For c As Integer = lo To hi
                            result.Add(c)
                        Next
                    ElseIf keepPlaceholder Then
                        result.Add(0)
                    End If
                ElseIf keepPlaceholder Then
                    result.Add(0)
                End If
            Else
                Dim col As Integer = ResolveColumnsSingleCore(part, totalCols, headerCache)
                If col > 0 Then
                    result.Add(col)
                ElseIf keepPlaceholder Then
                    result.Add(0)
                End If
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' totalCols comes from the wrapped range, and any exception leaves it at 0, so the result is
    ''' empty. The header row is read only when some token needs a name lookup, which avoids a COM
    ''' round trip for plain numbers and letters.
    ''' </summary>
    Private Function ResolveColumns(columns As Object, Optional keepPlaceholder As Boolean = False) As List(Of Integer)
        If columns Is Nothing Then Return New List(Of Integer)()
        Dim totalCols As Integer = 0
        Try
            If _range IsNot Nothing Then totalCols = GetColumnCount()
        Catch ex As Exception
        End Try
        If Not (totalCols > 0) Then Return New List(Of Integer)()
        Dim headerCache As Dictionary(Of String, Integer) = Nothing
        If NeedsHeaderLookup(columns) Then headerCache = LoadHeaderCache()
        Return ResolveColumnsCore(columns, totalCols, headerCache, keepPlaceholder)
    End Function

    ''' <summary>
    ''' Tries, in order: integer types, numeric text, one to three letters, then an exact header
    ''' match, then a substring match. Because letters come first, a header named "ID" is never
    ''' reached by name; it resolves as column 9*26+4 = 238.
    ''' </summary>
    Private Shared Function ResolveColumnsSingleCore(colRef As Object, totalCols As Integer, headerCache As Dictionary(Of String, Integer)) As Integer
        If colRef Is Nothing Then Return 0

        If TypeOf colRef Is Integer OrElse TypeOf colRef Is Long OrElse TypeOf colRef Is Short Then
            Dim n As Integer = CInt(colRef)
            If n > 0 Then Return n
            ' The result is not checked for range here. With totalCols=5, -7 gives -1, which every
            ' caller treats as unresolved because they keep only values above 0.
            If n < 0 Then Return totalCols + n + 1
            Return 0
        End If

        Dim text As String = ""
        Try
            text = colRef.ToString().Trim()
        Catch ex As Exception
            Return 0
        End Try
        If String.IsNullOrEmpty(text) Then Return 0

        Dim num As Integer
        If Integer.TryParse(text, num) Then
            If num > 0 Then Return num
            If num < 0 Then Return totalCols + num + 1
            Return 0
        End If

        If Regex.IsMatch(text, "^[A-Za-z]{1,3}$") Then Return ColumnLetterToIndex(text)

        If headerCache IsNot Nothing Then
            ' The dictionary built by LoadHeaderCache is already case-insensitive, but public
            ' callers of ResolveColumnsCore may pass any dictionary, so the comparison is made
            ' explicitly here.
            For Each kv As KeyValuePair(Of String, Integer) In headerCache
                If String.Equals(kv.Key, text, StringComparison.OrdinalIgnoreCase) Then Return kv.Value
            Next

            ' Fallback: the shortest header containing the text wins, so "Amt" matches "Amount"
            ' rather than "Total Amount". On equal lengths the first one met in enumeration order
            ' is kept.
            If Not text.Contains(":") AndAlso Not text.Contains("：") AndAlso Not text.Contains(",") AndAlso Not text.Contains("，") Then
                Dim bestKey As String = Nothing
                Dim bestLen As Integer = Integer.MaxValue
                For Each kv As KeyValuePair(Of String, Integer) In headerCache
                    If kv.Key.IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        If kv.Key.Length < bestLen Then
                            bestLen = kv.Key.Length
                            bestKey = kv.Key
                        End If
                    End If
                Next
                If bestKey IsNot Nothing Then Return headerCache(bestKey)
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns True as soon as any comma- or colon-separated token is neither integer text nor one
    ''' to three letters. "A:C,5" gives False and "Name:C" gives True. Arrays and ListCOM items are
    ''' checked one by one through recursion.
    ''' </summary>
    Public Shared Function NeedsHeaderLookup(columns As Object) As Boolean
        If columns Is Nothing Then Return False
        If TypeOf columns Is Integer OrElse TypeOf columns Is Long OrElse TypeOf columns Is Short Then Return False

        If TypeOf columns Is Array Then
            For Each item As Object In DirectCast(columns, Array)
                If NeedsHeaderLookup(item) Then Return True
            Next
            Return False
        End If

        If TypeOf columns Is Global.VelreDex.ListCOM.ListCOM Then
            Dim list As Global.VelreDex.ListCOM.ListCOM = DirectCast(columns, Global.VelreDex.ListCOM.ListCOM)
            For i As Integer = 1 To list.Count
                If NeedsHeaderLookup(list(i)) Then Return True
            Next
            Return False
        End If

        Dim text As String = ""
        Try
            text = columns.ToString().Trim()
        Catch ex As Exception
            Return False
        End Try
        If String.IsNullOrEmpty(text) Then Return False

        For Each part As String In text.Split(New Char() {","c, "，"c}, StringSplitOptions.RemoveEmptyEntries)
            part = part.Trim()
            If String.IsNullOrEmpty(part) Then Continue For
            For Each token As String In part.Split(New Char() {":"c, "："c})
                token = token.Trim()
                If String.IsNullOrEmpty(token) Then Continue For
                Dim num As Integer = 0
                If Not Integer.TryParse(token, num) AndAlso Not Regex.IsMatch(token, "^[A-Za-z]{1,3}$") Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' For a single area, the range's first row gives the headers. For a multi-area range, each
    ''' area's first row is read, and its column numbers are offset by the widths of the areas
    ''' before it. The numbers therefore count across the joined areas, not worksheet columns. On
    ''' any exception, whatever was collected so far is returned.
    ''' </summary>
    Private Function LoadHeaderCache() As Dictionary(Of String, Integer)
        Dim dict As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Try
            If _range Is Nothing AndAlso Not EnsureRange() Then Return dict
            Dim areaCount As Integer = GetAreaCount()
            If Not (areaCount > 1) Then
                LoadHeaderFromArea(_range, dict, 0)
            Else
                Dim areas As Object = _range.Areas
                Dim colOffset As Integer = 0
                For i As Integer = 1 To areaCount
                    Dim area As Object = areas.Item(i)
                    Dim cols As Object = area.Columns
                    Dim colCount As Integer = Convert.ToInt32(cols.Count)
                    ' The column count is read and its COM object released before this area's
                    ' headers are loaded, so the offset for the next area is already known.
                    ReleaseComObjectInternal(cols)
                    LoadHeaderFromArea(area, dict, colOffset)
                    colOffset += colCount
                    ReleaseComObjectInternal(area)
                Next
                ReleaseComObjectInternal(areas)
            End If
        Catch ex As Exception
        End Try
        Return dict
    End Function

    ''' <summary>
    ''' Reading Value on a one-cell row returns a scalar, not an array, so it is wrapped in a
    ''' 1-based 1x1 array and one loop handles both cases. Example: with colOffset=3, the third cell
    ''' maps to 3+2+1 = 6. Duplicate headers keep their first column.
    ''' </summary>
    Private Sub LoadHeaderFromArea(areaObj As Object, dict As Dictionary(Of String, Integer), colOffset As Integer)
        Try
            If areaObj Is Nothing Then Return
            Dim rows As Object = areaObj.Rows
            If rows Is Nothing Then Return
            Dim firstRow As Object = rows.Item(1)
            ReleaseComObjectInternal(rows)
            If firstRow Is Nothing Then Return
            Dim values As Object = firstRow.Value
            ReleaseComObjectInternal(firstRow)
            If values Is Nothing Then Return

            Dim arr As Array
            Dim colCount, rowLb, colLb As Integer
            If Not TypeOf values Is Array Then
                Dim wrapped As Array = Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1})
                wrapped.SetValue(If(values Is DBNull.Value, Nothing, values), 1, 1)
                values = wrapped
            End If
            arr = DirectCast(values, Array)
            colCount = arr.GetLength(1)
            rowLb = arr.GetLowerBound(0)
            colLb = arr.GetLowerBound(1)
            For i As Integer = 0 To colCount - 1
                Dim cell As Object = arr.GetValue(rowLb, colLb + i)
                If cell IsNot Nothing Then
                    Dim header As String = cell.ToString()
                    If Not String.IsNullOrEmpty(header) AndAlso Not dict.ContainsKey(header) Then dict(header) = colOffset + i + 1
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

    Private Function EscapeJson(s As String) As String
        If String.IsNullOrEmpty(s) Then Return ""
        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In s
            Select Case ch
                Case """"c
                    sb.Append("\""")
                Case "\"c
                    sb.Append("\\")
                Case ChrW(8)
                    sb.Append("\b")
                Case ChrW(12)
                    sb.Append("\f")
                Case ChrW(10)
                    sb.Append("\n")
                Case ChrW(13)
                    sb.Append("\r")
                Case ChrW(9)
                    sb.Append("\t")
                Case Else
                    If ch < " "c Then
                        sb.AppendFormat("\u{0:X4}", AscW(ch))
                    Else
                        sb.Append(ch)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Numbers are formatted with the invariant culture, so the decimal separator is always "."
    ''' whatever the locale. Dates become quoted "yyyy-MM-dd HH:mm:ss" text, and any other type
    ''' falls back to its quoted Convert.ToString text.
    ''' </summary>
    Private Function ValueToJson(val As Object) As String
        If val Is Nothing OrElse val Is DBNull.Value Then Return "null"
        If TypeOf val Is Boolean Then Return If(CBool(val), "true", "false")
        If TypeOf val Is String Then Return """" & EscapeJson(CStr(val)) & """"
        If TypeOf val Is Integer OrElse TypeOf val Is Long OrElse TypeOf val Is Short OrElse TypeOf val Is Double OrElse
           TypeOf val Is Decimal OrElse TypeOf val Is Single OrElse TypeOf val Is Byte OrElse TypeOf val Is SByte OrElse
           TypeOf val Is UInteger OrElse TypeOf val Is ULong OrElse TypeOf val Is UShort Then
            Return Convert.ToString(val, System.Globalization.CultureInfo.InvariantCulture)
        End If
        If TypeOf val Is Date Then Return """" & EscapeJson(CDate(val).ToString("yyyy-MM-dd HH:mm:ss")) & """"
        Return """" & EscapeJson(Convert.ToString(val)) & """"
    End Function

    ' A JSON key must be a string, so a key that is not text (a number, a date or an empty cell)
    ' is quoted.
    Private Function KeyToJson(val As Object) As String
        Dim json As String = ValueToJson(val)
        ' Example: 42 gives "42" and an empty cell gives "null" as a quoted string, while string
        ' values are already quoted and returned as they are.
        Return If(json.StartsWith(""""), json, """" & json & """")
    End Function

    ''' <summary>
    ''' A RangeCOM is unwrapped to its inner range. For any other non-string object, its Worksheet
    ''' property is used if present. If instead it exposes Worksheets, the result is Nothing;
    ''' otherwise the object itself is taken as the sheet. A string is only a hint about which
    ''' application to search.
    ''' </summary>
    Private Function ResolveAnchorToSheet(anchor As Object) As Object
        If anchor IsNot Nothing AndAlso TypeOf anchor Is RangeCOM Then anchor = DirectCast(anchor, RangeCOM).GetInternalRange()

        If anchor IsNot Nothing AndAlso Not TypeOf anchor Is String Then
            Dim sheet As Object = InvokeGetProperty(anchor, "Worksheet")
            If sheet IsNot Nothing Then Return sheet
            Dim sheets As Object = InvokeGetProperty(anchor, "Worksheets")
            If sheets IsNot Nothing Then
                ReleaseComObjectInternal(sheets)
                Return Nothing
            End If
            Return anchor
        End If

        Dim appHint As String = ""
        If anchor IsNot Nothing AndAlso TypeOf anchor Is String Then appHint = CStr(anchor).Trim().ToLower()

        Dim anchoredApp As Object = Nothing
        ' An anchored application takes precedence over any string hint. If its ActiveSheet cannot
        ' be read, Nothing is returned without falling back to the ProgID probe.
        If Global.VelreDex.ExcelHelper.ExcelHelper.TryGetAnchoredApp(anchoredApp) Then
            Try
                Dim activeSheet As Object = anchoredApp.ActiveSheet
                If activeSheet IsNot Nothing Then Return activeSheet
            Catch ex As Exception
            End Try
            Return Nothing
        End If

        Dim progIds As New List(Of String)()
        ' "wps", compared case-insensitively, puts the WPS ProgIDs first; any other text,
        ' including the default "excel", tries Excel first. The first running application that has
        ' an active sheet wins.
        If appHint = "wps" Then
            progIds.AddRange(New String() {"ET.Application", "Ket.Application", "KWPS.Application", "Excel.Application"})
        Else
            progIds.AddRange(New String() {"Excel.Application", "ET.Application", "Ket.Application", "KWPS.Application"})
        End If

        For Each progId As String In progIds
            Try
                Dim app As Object = ExcelHelper.ExcelHelper.GetActiveObject(progId)
                If app IsNot Nothing Then
                    Dim activeSheet As Object = app.ActiveSheet
                    ReleaseComObjectInternal(app)
                    If activeSheet IsNot Nothing Then Return activeSheet
                End If
            Catch ex As Exception
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The column goes through ParseColumnReference, so numbers and letters work here, but header
    ''' names and negative columns give a result below 1. Every failure path, including an
    ''' exception, returns a wrapper holding Nothing rather than throwing to the COM caller.
    ''' </summary>
    Public Function FromCell(row As Object, column As Object, Optional anchorRange As Object = "excel") As RangeCOM Implements IRangeCOM.FromCell
        ' Checked before any sheet lookup, so a missing row costs no COM calls.
        If row Is Nothing Then Return New RangeCOM(Nothing)
        Try
            Dim sheet As Object = ResolveAnchorToSheet(anchorRange)
            If sheet Is Nothing Then Return New RangeCOM(Nothing)

            Dim rowCount As Integer = CInt(sheet.Rows.Count)
            Dim rowNum As Integer = ResolveRowNumber(row, rowCount)
            If rowNum < 1 Then
                ReleaseComObjectInternal(sheet)
                Return New RangeCOM(Nothing)
            End If

            Dim colNum As Integer = ParseColumnReference(column)
            If colNum < 1 Then
                ReleaseComObjectInternal(sheet)
                Return New RangeCOM(Nothing)
            End If

            ' The sheet is released once the cell is taken, while the cell itself is handed to the
            ' new wrapper and stays unreleased.
            Dim cell As Object = sheet.Cells(rowNum, colNum)
            ReleaseComObjectInternal(sheet)
            Return New RangeCOM(cell)
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.FromCell] 异常: " & ex.Message)
            Return New RangeCOM(Nothing)
        End Try
    End Function

End Class
End Namespace
