' Turns anchors (COM range objects, "[book]sheet!cell" path strings, or an application preference
' such as "wps" or "excel") into worksheet range objects, and supplies the column-letter
' conversion, header lookup and area splitting used alongside them. ResolveAnchorRange decides how
' each anchor is handled: non-string objects are probed late-bound, path strings go to
' ResolveAnchorByPath, and other strings ask running application instances for their selection in
' a ProgID order. ResolveAnchorByPath tries the anchored application first, then each ProgID
' through GetActiveObject, and hands every instance to TryGetRangeFromApp. Intermediate COM
' objects are released through ReleaseComObject, while returned ranges are left to the caller.
' Most failures are swallowed and come back as Nothing, 0 or a fallback value.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace ExcelHelper
Partial Public Class ExcelHelper
    Implements IExcelHelper

    ''' <summary>
    ''' 首行表头列名缓存：列名(去首尾空白) -> 列号(1-based)
    ''' </summary>
    Private Function BuildHeaderCacheFromSheet(sheet As Object, firstRow As Integer, firstCol As Integer, lastCol As Integer) As Dictionary(Of String, Integer)
        ' Keys are compared case-insensitively. Values are positions inside the header range
        ' rather than sheet columns, so with firstCol 3 a header in column C maps to 1.
        Dim r As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Try
            If sheet Is Nothing OrElse lastCol < firstCol Then Return r
            ' With firstRow 1, firstCol 1 and lastCol 3 this builds "A1:C1".
            Dim headerRange As String = ColumnIndexToLetter(firstCol) & firstRow & ":" & ColumnIndexToLetter(lastCol) & firstRow
            Dim hRangeObj = sheet.Range(headerRange)
            Dim data As Object = hRangeObj.Value
            ' Only the values are needed, so the range object is released as soon as Value has
            ' been read.
            ReleaseComObject(hRangeObj)
            If data IsNot Nothing AndAlso TypeOf data Is Array Then
                Dim arr As Array = CType(data, Array)
                ' Bounds are read from the array instead of assumed, so the loop works whatever
                ' the array's base index is.
                Dim cLowerBound As Integer = arr.GetLowerBound(1)
                Dim cols As Integer = arr.GetLength(1)
                For ci As Integer = 0 To cols - 1
                    Dim hv = arr.GetValue(arr.GetLowerBound(0), cLowerBound + ci)
                    If hv IsNot Nothing Then
                        Dim name As String = hv.ToString().Trim()
                        ' Blank headers are skipped, and for duplicate names the first column wins
                        ' because later ones are ignored.
                        If name <> "" AndAlso Not r.ContainsKey(name) Then r(name) = ci + 1
                    End If
                Next
            ElseIf data IsNot Nothing Then
                ' 单列表头时 Value 为单个值
                Dim name As String = data.ToString().Trim()
                ' A single-cell header range yields a scalar, and its name always maps to position
                ' 1.
                If name <> "" Then r(name) = 1
            End If
        Catch
        End Try
        ' An exception part way through still returns whatever entries were collected before it.
        Return r
    End Function

    ''' <summary>
    ''' 解析列参数：支持 Integer、Long、数字字符串("1"/"15")、列字符串("A"/"O"/"AB")转为Integer
    ''' </summary>
    Private Function ParseColumnReference(colRef As Object) As Integer
        ' A result of 0 means "no usable column" for every rejected input.
        If colRef Is Nothing Then Return 0
        Try
            ' A Long above Integer range throws in CInt and ends up as 0 through the Catch.
            If TypeOf colRef Is Integer OrElse TypeOf colRef Is Long OrElse TypeOf colRef Is Short Then
                Return CInt(colRef)
            End If
            If TypeOf colRef Is String Then
                Dim s As String = CStr(colRef).Trim().ToUpper()
                If String.IsNullOrEmpty(s) Then Return 0
                Dim n As Integer
                ' Numeric text is tried before letters and is not range-checked, so "15" gives 15
                ' and "-3" gives -3.
                If Integer.TryParse(s, n) Then Return n
                ' Only pure letters are converted, e.g. "ab" becomes "AB" and then 28; mixed text
                ' such as "A1" falls through to 0.
                If Regex.IsMatch(s, "^[A-Z]+$") Then Return ColumnLetterToIndex(s)
                Return 0
            End If
            ' Other types such as Double go through Convert.ToInt32, which rounds half to even, so
            ' 2.5 becomes 2.
            Return Convert.ToInt32(colRef)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' 将Excel列标题字符串转换为列索引
    ''' E -> 5, O -> 15, AA -> 27
    ''' </summary>
    Public Function ColumnLetterToIndex(letter As String) As Integer Implements IExcelHelper.ColumnLetterToIndex
        ' Only a Nothing or zero-length string returns 0 here.
        If String.IsNullOrEmpty(letter) Then Return 0
        letter = letter.ToUpper().Trim()

        Dim result As Integer = 0
        For Each c As Char In letter
            ' Any non-letter character, e.g. the "1" in "A1", makes the whole result 0.
            If c < "A"c OrElse c > "Z"c Then Return 0 ' 非法字符
            ' Bijective base 26: "AB" is 1*26 + 2 = 28, and "XFD" is 16384.
            result = result * 26 + (Asc(c) - Asc("A"c) + 1)
        Next

        ' 验证列索引范围 (Excel支持最多16384列，即XFD列)
        If result > 16384 Then Return 16384
        ' This is reached by an all-whitespace string, which trims to nothing and leaves result 0,
        ' so "   " gives 1 while "" gives 0.
        If result < 1 Then Return 1

        Return result
    End Function

    ''' <summary>
    ''' 将列索引转换为Excel列标题字符串
    ''' 5 -> E, 15 -> O, 27 -> AA
    ''' </summary>
    Public Function ColumnIndexToLetter(colIndex As Integer) As String Implements IExcelHelper.ColumnIndexToLetter
        ' Zero and negative indexes all map to column A instead of failing.
        If colIndex < 1 Then Return "A"
        If colIndex > 16384 Then colIndex = 16384 ' Excel最大列数
        Dim result As String = ""
        Do While colIndex > 0
            ' Subtracting 1 before each Mod makes the digits run 1 to 26: 28 becomes 27, giving
            ' "B", then 27 \ 26 = 1 becomes 0, giving "A", so the result is "AB".
            colIndex -= 1
            result = Chr(Asc("A"c) + (colIndex Mod 26)) & result
            colIndex \= 26
        Loop
        Return result
    End Function

    ''' <summary>
    ''' 获取范围所属工作表。
    ''' 无法获取 Worksheet 时：工作簿/应用对象返回 Nothing，其他对象原样返回。
    ''' </summary>
    Private Function GetParentSheet(rangeObj As Object) As Object
        ' Three outcomes: the object's own Worksheet, Nothing for objects that expose Worksheets,
        ' or the object itself.
        If rangeObj Is Nothing Then Return Nothing
        Try
            Try
                ' The late-bound Worksheet property exists on range objects; if it throws, the
                ' object is classified below.
                Return rangeObj.Worksheet
            Catch
            End Try
            ' 检查是否是工作簿/应用对象
            Dim isWorkbook As Boolean = False
            Try
                ' The call is only a probe. Succeeding means the object is treated as a workbook
                ' or application, which has no single parent sheet.
                rangeObj.Worksheets()
                isWorkbook = True
            Catch
            End Try
            If isWorkbook Then Return Nothing
            ' 其他对象直接透传
            Return rangeObj
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function InvokeGetProperty(obj As Object, propName As String, Optional params As Object() = Nothing) As Object
        If obj Is Nothing Then Return Nothing
        Try
            ' GetProperty binding with optional arguments also reads indexed properties; any
            ' binding or COM failure yields Nothing.
            Return obj.GetType().InvokeMember(propName, Reflection.BindingFlags.GetProperty, Nothing, obj, If(params, Array.Empty(Of Object)()))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' 安全释放COM对象
    ''' </summary>
    Private Shared Sub ReleaseComObject(obj As Object)
        If obj Is Nothing Then Return
        Try
            ' Errors are ignored, including the exception raised for a non-COM object, so callers
            ' may pass any value.
            Marshal.ReleaseComObject(obj)
        Catch ex As Exception
            ' 忽略释放错误
        End Try
    End Sub


    ''' <summary>
    ''' 获取选区的面积数量（与 Excel 的 Areas.Count 逻辑一致）。
    ''' </summary>
    Private Function GetRangeAreaCountInternal(rangeCom As RangeCOM.RangeCOM) As Integer
        ' An empty range has no areas; once a raw range exists, the count is never below 1 except
        ' when Excel itself reports it.
        If rangeCom Is Nothing OrElse rangeCom.IsEmptyRange() Then Return 0
        Try
            Dim rawRange = rangeCom.GetInternalRange()
            If rawRange Is Nothing Then Return 0
            Dim areas = rawRange.Areas
            ' An object without an Areas collection is counted as one contiguous block.
            If areas Is Nothing Then Return 1
            Dim count As Integer = areas.Count
            ReleaseComObject(areas)
            Return count
        Catch ex As Exception
            ' A failure after the empty check counts as a single area rather than zero.
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' 将一个（可能是非连续的）Range 拆分为 ListCOM(Of RangeCOM)，每个区域一个 RangeCOM。
    ''' </summary>
    Private Function GetRangeAreasInternal(rangeCom As RangeCOM.RangeCOM) As ListCOM.ListCOM
        ' The list is empty only for a missing or empty range; every other path adds at least the
        ' original range unless all area reads fail.
        Dim result As New ListCOM.ListCOM()
        If rangeCom Is Nothing OrElse rangeCom.IsEmptyRange() Then Return result
        Try
            Dim raw = rangeCom.GetInternalRange()
            If raw Is Nothing Then Return result
            Dim areas = raw.Areas
            If areas Is Nothing Then
                result.Add(rangeCom)
                Return result
            End If
            Dim count As Integer = areas.Count
            ' A contiguous range is returned as the caller's own RangeCOM instance, not a new
            ' wrapper.
            If count <= 1 Then
                ReleaseComObject(areas)
                result.Add(rangeCom)
                Return result
            End If
            ' COM collections here are indexed from 1.
            For i As Integer = 1 To count
                Try
                    Dim area = areas.Item(i)
                    If area IsNot Nothing Then
                        ' Each area gets a new wrapper; an area whose Item call throws is skipped,
                        ' so the list can be shorter than count.
                        result.Add(New RangeCOM.RangeCOM(area))
                    End If
                Catch
                End Try
            Next
            ReleaseComObject(areas)
            Return result
        Catch ex As Exception
            ' On failure the whole range is returned as one element, matching the single-area
            ' fallback of GetRangeAreaCountInternal.
            result.Add(rangeCom)
            Return result
        End Try
    End Function
    ''' <summary>
    ''' 将锚点值解析为 Excel 或 WPS 单元格范围。
    ''' 支持的输入类型：
    '''   1. COM 对象（Range 直接返回，无 Worksheet 的对象取其 A1）
    '''   2. 字符串 "[工作簿]工作表!单元格" → 按路径定位
    '''   3. 字符串 "wps"     → 优先获取 WPS 应用的 Selection
    '''   4. 字符串 "excel"/"" 或其他 → 优先获取 Excel 应用的 Selection
    ''' </summary>
    Private Function ResolveAnchorRange(anchor As Object) As Object
        anchor = ExtractRange(anchor)
        If anchor IsNot Nothing AndAlso Not TypeOf anchor Is String Then
            Dim isRangeObj As Boolean = False
            Try
                ' The Worksheet call is only a probe; objects that lack it are handled as
                ' containers below.
                anchor.Worksheet()
            Catch
                isRangeObj = True
            End Try
            If isRangeObj Then
                Try
                    ' For an object such as a worksheet, its A1 cell becomes the anchor.
                    Dim cellA1 = anchor.Range("A1")
                    If cellA1 IsNot Nothing Then
                        Return cellA1
                    End If
                Catch
                End Try
            End If
            ' Objects with a Worksheet, and containers whose A1 lookup fails, are returned as they
            ' are.
            Return anchor
        End If
        Dim preferApp As String = ""
        If TypeOf anchor Is String Then preferApp = CStr(anchor).Trim()
        ' Nothing and blank strings both behave as the "excel" preference.
        If String.IsNullOrEmpty(preferApp) Then preferApp = "excel"
        ' Any "!" sends the string to path parsing, so "Sheet1!C5" is a path even without a
        ' workbook part.
        If preferApp.StartsWith("[") OrElse preferApp.Contains("!") Then
            Return ResolveAnchorByPath(preferApp)
        End If
        Dim anchoredApp As Object = Nothing
        ' An anchored application takes precedence over the preference text, which is only
        ' consulted when none is available.
        If TryGetAnchoredApp(anchoredApp) Then
            Return GetSelectionFromAppObject(anchoredApp)
        End If
        preferApp = preferApp.ToLower()
        Dim progIds As New List(Of String)
        ' The lists hold the same four ProgIDs and differ only in which application is asked
        ' first.
        If preferApp = "wps" Then
            progIds.AddRange({"ET.Application", "Ket.Application", "KWPS.Application", "Excel.Application"})
        ElseIf preferApp = "excel" Then
            progIds.AddRange({"Excel.Application", "ET.Application", "Ket.Application", "KWPS.Application"})
        Else
            progIds.AddRange({"Excel.Application", "ET.Application", "Ket.Application", "KWPS.Application"})
        End If
        ' The set keeps a ProgID from being queried twice if the list ever repeats one.
        Dim triedProgIds As New HashSet(Of String)
        For Each pid In progIds
            If triedProgIds.Contains(pid) Then Continue For
            triedProgIds.Add(pid)
            Dim sel = GetSelectionFromApplication(pid)
            If sel IsNot Nothing Then
                Return sel
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' 通过文件路径定位目标单元格。
    ''' 格式：[工作簿]工作表名!单元格地址
    ''' 例如：
    '''   [Book5.xlsx]Sheet1!A1
    '''   [Book5]Sheet1!B3
    '''   Sheet1!C5                  (省略工作簿，使用活动工作簿)
    ''' </summary>
    Private Function ResolveAnchorByPath(path As String) As Object
        Dim wbName As String = ""
        Dim shtName As String = ""
        Dim cellAddr As String = ""
        Dim parts As String = path
        ' Trace for "[Book5]Sheet1!B3": wbName becomes "Book5", parts becomes "Sheet1!B3", shtName
        ' "Sheet1" and cellAddr "B3".
        Dim bracketStart As Integer = parts.IndexOf("[")
        Dim bracketEnd As Integer = parts.IndexOf("]")

        ' Without a "]" after the "[", the whole string is parsed as sheet and cell, and wbName
        ' stays empty.
        If bracketStart >= 0 AndAlso bracketEnd > bracketStart Then
            wbName = parts.Substring(bracketStart + 1, bracketEnd - bracketStart - 1)
            parts = parts.Substring(bracketEnd + 1)
        End If
        Dim exclaimIdx As Integer = parts.IndexOf("!")
        If exclaimIdx >= 0 Then
            cellAddr = parts.Substring(exclaimIdx + 1).Trim()
            shtName = parts.Substring(0, exclaimIdx).Trim()
        Else
            ' Without "!" the text is taken as a sheet name, and the cell defaults to A1 below.
            shtName = parts.Trim()
        End If

        If cellAddr = "" Then cellAddr = "A1"

        Dim anchoredApp As Object = Nothing
        ' Exceptions from the anchored application are swallowed so that the running-instance
        ' search below still runs.
        If TryGetAnchoredApp(anchoredApp) Then
            Try
                Dim result = TryGetRangeFromApp(anchoredApp, wbName, shtName, cellAddr)
                If result IsNot Nothing Then
                    Return result
                End If
            Catch
            End Try
        End If

        ' Path lookups always ask Excel first, whatever preference ResolveAnchorRange was given.
        Dim progIds() As String = {"Excel.Application", "ET.Application", "Ket.Application", "KWPS.Application"}
        Dim triedProgIds As New HashSet(Of String)
        For Each pid In progIds
            If triedProgIds.Contains(pid) Then Continue For
            triedProgIds.Add(pid)
            Dim app As Object = Nothing
            Try
                ' GetActiveObject throws when no instance with that ProgID is running, and that
                ' ProgID is then skipped.
                app = GetActiveObject(pid)
            Catch
                Continue For
            End Try

            If app Is Nothing Then Continue For

            Try
                Dim result = TryGetRangeFromApp(app, wbName, shtName, cellAddr)
                If result IsNot Nothing Then
                    ' Each instance object is released on both the success path and the miss path.
                    ReleaseComObject(app)
                    Return result
                End If
            Catch
            End Try

            ReleaseComObject(app)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' 从已知的应用程序实例中按指定的工作簿名、工作表名和单元格地址解析 Range。
    ''' </summary>
    Private Function TryGetRangeFromApp(app As Object, wbName As String, shtName As String, cellAddr As String) As Object
        ' Every intermediate object is held in these locals so the Finally block can release it on
        ' any exit.
        Dim wbs As Object = Nothing
        Dim tgtWb As Object = Nothing
        Dim wsp As Object = Nothing
        Dim tgtSht As Object = Nothing
        Dim result As Object = Nothing
        Try
            wbs = app.Workbooks
            If wbs Is Nothing Then Return Nothing

            Dim wbCount As Integer = wbs.Count
            ' Workbook matching is two-pass: an exact case-insensitive name first, then a Like
            ' pattern.
            If wbName <> "" Then
                ' 精确匹配工作簿名
                For i As Integer = 1 To wbCount
                    Dim bk = wbs.Item(i)
                    If bk IsNot Nothing Then
                        Dim nm As String = bk.Name
                        If String.Equals(nm, wbName, StringComparison.OrdinalIgnoreCase) Then
                            tgtWb = bk
                            Exit For
                        Else
                            ' Non-matching workbooks are released immediately; only the match
                            ' survives into tgtWb.
                            ReleaseComObject(bk)
                        End If
                    End If
                Next
                If tgtWb Is Nothing Then
                    For i As Integer = 1 To wbCount
                        Dim bk = wbs.Item(i)
                        If bk IsNot Nothing Then
                            Dim nm As String = bk.Name
                            ' The second pass uses VB Like, so wbName can carry wildcards such as
                            ' "Book*" or leave out the extension; case handling follows Option Compare.
                            If nm Like wbName OrElse nm Like wbName & ".*" Then
                                tgtWb = bk
                                Exit For
                            Else
                                ReleaseComObject(bk)
                            End If
                        End If
                    Next
                End If
            End If

            If tgtWb Is Nothing AndAlso wbName = "" Then
                ' An empty workbook name falls back to the active workbook; an unmatched name
                ' returns Nothing so other instances can be searched.
                tgtWb = app.ActiveWorkbook
            End If
            ' A named workbook that matched nothing, or an application without an active workbook,
            ' ends the search for this instance.
            If tgtWb Is Nothing Then Return Nothing

            ' 定位工作表
            If shtName <> "" Then
                ' Sheets use the same two passes, but the Like pass has no extension variant.
                wsp = tgtWb.Worksheets
                If wsp IsNot Nothing Then
                    Dim shtCount As Integer = wsp.Count
                    For j As Integer = 1 To shtCount
                        Dim sh = wsp.Item(j)
                        If sh IsNot Nothing Then
                            Dim snm As String = sh.Name
                            If String.Equals(snm, shtName, StringComparison.OrdinalIgnoreCase) Then
                                tgtSht = sh
                                Exit For
                            Else
                                ReleaseComObject(sh)
                            End If
                        End If
                    Next
                    If tgtSht Is Nothing Then
                        For j As Integer = 1 To shtCount
                            Dim sh = wsp.Item(j)
                            If sh IsNot Nothing Then
                                Dim snm As String = sh.Name
                                If snm Like shtName Then
                                    tgtSht = sh
                                    Exit For
                                Else
                                    ReleaseComObject(sh)
                                End If
                            End If
                        Next
                    End If
                    ' Clearing wsp after release keeps the Finally block from releasing it a
                    ' second time.
                    ReleaseComObject(wsp)
                    wsp = Nothing
                End If
            End If

            ' Unlike the workbook name, an unmatched or empty sheet name does not fail; it falls
            ' back to the active sheet.
            If tgtSht Is Nothing Then
                tgtSht = tgtWb.ActiveSheet
            End If
            If tgtSht Is Nothing Then Return Nothing

            ' 获取单元格 Range
            result = tgtSht.Range(cellAddr)

            Return result
        Finally
            ' The sheet is kept only if Range returned the same object; the workbook and
            ' collections are always released.
            If tgtSht IsNot Nothing AndAlso tgtSht IsNot result Then
                ReleaseComObject(tgtSht)
            End If
            If tgtWb IsNot Nothing Then
                ReleaseComObject(tgtWb)
            End If
            If wsp IsNot Nothing Then
                ReleaseComObject(wsp)
            End If
            If wbs IsNot Nothing Then
                ReleaseComObject(wbs)
            End If

        End Try
    End Function
    ''' <summary>
    ''' 根据指定的工作簿和工作表名称从进程中匹配目标 Sheet。
    ''' </summary>
    Private Function ResolveSheetByName(anchorRange As Object, Optional wb As String = "", Optional sht As String = "") As Object
        ' With neither a workbook nor a sheet name given, the anchor is never resolved.
        If String.IsNullOrEmpty(wb) AndAlso String.IsNullOrEmpty(sht) Then Return Nothing
        Dim anchorR = ResolveAnchorRange(ExtractRange(anchorRange))
        Try
            Return ResolveSheetFromAnchor(anchorR, anchorRange, wb, sht)
        Finally
            ' The resolved anchor is released whether or not the sheet lookup succeeds, unless it
            ' is the caller's own object.
            ReleaseResolvedAnchor(anchorR, anchorRange)
        End Try
    End Function
    ''' <summary>
    ''' 释放 ResolveAnchorRange 解析出的锚点；它就是调用方传入的 Range（或其 RangeCOM 内部的 Range）时不释放。
    ''' </summary>
    Private Sub ReleaseResolvedAnchor(resolved As Object, anchorRange As Object)
        ' References are compared, so only objects produced during resolution are released, never
        ' the caller's range or the range inside its RangeCOM.
        If resolved IsNot ExtractRange(anchorRange) Then ReleaseComObject(resolved)
    End Sub
    Private Shared Sub WriteLog(msg As String)
        Try
            ' Each message is appended to a log file on the desktop with a millisecond timestamp,
            ' and any I/O failure is ignored.
            Dim logFile = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), "LBF_debug.log")
            System.IO.File.AppendAllText(logFile, Format(Now, "yyyy-MM-dd HH:mm:ss.fff") & " " & msg & vbCrLf)
        Catch
        End Try
    End Sub

End Class
End Namespace
