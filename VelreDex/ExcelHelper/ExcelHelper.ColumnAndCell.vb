' Finds an Excel worksheet and returns part of it wrapped in RangeCOM: a set of columns from the
' sheet's data area, one cell by row and column, or a range by address. The sheet comes either
' from a workbook/sheet name pair or from the sheet that owns an anchor range. Each public
' function follows the same path: get the sheet, check the inputs, build the range through the
' worksheet's COM methods, release the sheet, then wrap the result. A failed lookup, invalid input
' or exception returns a RangeCOM wrapping Nothing instead of throwing. GetAppFromAnchor and
' FindSheetInApp do the name lookup for GetCell and GetCellByAddress.
Imports System.Runtime.InteropServices

Namespace ExcelHelper
Partial Public Class ExcelHelper


    ' ============================================================
    '  GetColumnRange / GetCell / GetCellByAddress
    ' [Advanced] ExcelHelper.GetColumnRange / GetCell / GetCellByAddress
    ' ============================================================
    Public Function GetColumnRange(Optional anchorRange As Object = "excel", Optional columnRef As Object = 1, Optional 返回整列 As Boolean = False, Optional wb As String = "", Optional sht As String = "") As RangeCOM.RangeCOM Implements IExcelHelper.GetColumnRange
        Try
            Dim ws As Object = Nothing

            ' 方式A: wb/sht 指定时，直接从 App 查找 sheet
            If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then
                ws = ResolveSheetByName(anchorRange, wb, sht)
            Else
                ' 方式B: 从 anchorRange 获取
                Dim realRange = ResolveAnchorRange(ExtractRange(anchorRange))
                If realRange IsNot Nothing Then
                    ws = GetParentSheet(realRange)
                    ' The resolved anchor is only needed to reach its parent sheet, so it is
                    ' released here; ws is released separately on every later return.
                    ReleaseResolvedAnchor(realRange, anchorRange)
                End If
            End If

            If ws Is Nothing Then Return New RangeCOM.RangeCOM(Nothing)

            Dim firstRow As Integer, firstCol As Integer
            Dim lastRow As Integer, lastCol As Integer
            ' GetDataBounds fills the four bounds ByRef; when it reports failure there is no data
            ' area to take columns from.
            If Not GetDataBounds(ws, firstRow, firstCol, lastRow, lastCol) Then
                ReleaseComObject(ws)
                Return New RangeCOM.RangeCOM(Nothing)
            End If

            ' Column references are resolved against the width of the data area, not against sheet
            ' columns; firstCol=3 and lastCol=7 give totalCols=5.
            Dim totalCols As Integer = lastCol - firstCol + 1
            Dim headerCache As Dictionary(Of String, Integer) = Nothing
            ' The header dictionary is built only when columnRef needs a name lookup, reading the
            ' header row at firstRow across the data columns.
            If RangeCOM.RangeCOM.NeedsHeaderLookup(columnRef) Then
                headerCache = BuildHeaderCacheFromSheet(ws, firstRow, firstCol, lastCol)
            End If

            Dim resolvedCols As List(Of Integer) = RangeCOM.RangeCOM.ResolveColumnsCore(columnRef, totalCols, headerCache)
            If resolvedCols.Count = 0 Then
                ReleaseComObject(ws)
                Return New RangeCOM.RangeCOM(Nothing)
            End If

            Dim dataColumns As New List(Of Integer)()
            For Each relIdx As Integer In resolvedCols
                ' Resolved indexes are 1-based positions inside the data area; with firstCol=3,
                ' relIdx=2 becomes absolute column 4, and anything outside firstCol..lastCol is
                ' dropped.
                Dim absCol As Integer = firstCol + relIdx - 1
                If absCol >= firstCol AndAlso absCol <= lastCol Then dataColumns.Add(absCol)
            Next

            If dataColumns.Count = 0 Then
                ReleaseComObject(ws)
                Return New RangeCOM.RangeCOM(Nothing)
            End If

            ' Sorting and de-duplicating give MergeContiguous an ascending, unique list; input
            ' such as 5,3,4,3 becomes 3,4,5.
            dataColumns.Sort()
            dataColumns = dataColumns.Distinct().ToList()
            Dim mergedColumns = MergeContiguous(dataColumns)

            ' Each merged pair is used as the first and last column of a block; whole-column mode
            ' yields addresses like "C:E", otherwise blocks are limited to the data rows, like
            ' "C1:E20".
            If 返回整列 Then
                Dim colAddrs As New List(Of String)()
                For Each pair As Integer() In mergedColumns
                    colAddrs.Add(ColumnIndexToLetter(pair(0)) & ":" & ColumnIndexToLetter(pair(1)))
                Next
                ' Joining the blocks with commas makes Worksheet.Range return one multi-area
                ' range.
                Dim result = ws.Range(String.Join(",", colAddrs.ToArray()))
                ReleaseComObject(ws)
                Return New RangeCOM.RangeCOM(result)
            End If

            Dim addrs As New List(Of String)()
            For Each pair As Integer() In mergedColumns
                addrs.Add(ColumnIndexToLetter(pair(0)) & firstRow & ":" & ColumnIndexToLetter(pair(1)) & lastRow)
            Next
            Dim resultFull = ws.Range(String.Join(",", addrs.ToArray()))
            ReleaseComObject(ws)
            Return New RangeCOM.RangeCOM(resultFull)
        Catch ex As Exception
            Return New RangeCOM.RangeCOM(Nothing)
        End Try
    End Function

    Public Function GetCell(Optional anchorRange As Object = "excel", Optional row As Integer = 1, Optional columnRef As Object = "A", Optional 返回单元格 As String = "", Optional wb As String = "", Optional sh As String = "") As RangeCOM.RangeCOM Implements IExcelHelper.GetCell
        Try
            Dim ws As Object = Nothing

            If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sh) Then
                Dim app = GetAppFromAnchor(anchorRange)
                If app IsNot Nothing Then
                    ws = FindSheetInApp(app, wb, sh)
                    ReleaseComObject(app)
                End If
            Else
                Dim realRange = ResolveAnchorRange(ExtractRange(anchorRange))
                If realRange IsNot Nothing Then
                    ws = GetParentSheet(realRange)
                    ReleaseResolvedAnchor(realRange, anchorRange)
                End If
            End If

            If ws Is Nothing Then Return New RangeCOM.RangeCOM(Nothing)

            ' ParseColumnReference turns columnRef into a column number; a result below 1, or a
            ' row below 1, is treated as invalid.
            Dim colNum As Integer = ParseColumnReference(columnRef)
            If colNum < 1 OrElse row < 1 Then
                ReleaseComObject(ws)
                Return New RangeCOM.RangeCOM(Nothing)
            End If

            ' Cells takes 1-based row and column numbers on this sheet.
            Dim cell As Object = ws.Cells(row, colNum)
            ReleaseComObject(ws)
            Return New RangeCOM.RangeCOM(cell)
        Catch ex As Exception
            Return New RangeCOM.RangeCOM(Nothing)
        End Try
    End Function

    Public Function GetCellByAddress(Optional anchorRange As Object = "excel", Optional address As String = "", Optional wb As String = "", Optional sh As String = "") As RangeCOM.RangeCOM Implements IExcelHelper.GetCellByAddress
        Try
            ' An empty address is rejected before any COM object is obtained.
            If String.IsNullOrEmpty(address) Then Return New RangeCOM.RangeCOM(Nothing)

            Dim ws As Object = Nothing
            If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sh) Then
                Dim app = GetAppFromAnchor(anchorRange)
                If app IsNot Nothing Then
                    ws = FindSheetInApp(app, wb, sh)
                    ReleaseComObject(app)
                End If
            Else
                Dim realRange = ResolveAnchorRange(ExtractRange(anchorRange))
                If realRange IsNot Nothing Then
                    ws = GetParentSheet(realRange)
                    ReleaseResolvedAnchor(realRange, anchorRange)
                End If
            End If

            If ws Is Nothing Then Return New RangeCOM.RangeCOM(Nothing)

            ' The address is interpreted by Worksheet.Range on the found sheet, so it may name a
            ' single cell or a larger range.
            Dim result As Object = ws.Range(address)
            ReleaseComObject(ws)
            Return New RangeCOM.RangeCOM(result)
        Catch ex As Exception
            Return New RangeCOM.RangeCOM(Nothing)
        End Try
    End Function


    ''' <summary>从 anchorRange 反查 Application 对象（用于遍历 Workbooks）</summary>
    Private Function GetAppFromAnchor(anchorRange As Object) As Object
        ' The anchor is unwrapped first; a string anchor is resolved to a real range, which this
        ' function owns and releases on each exit path.
        anchorRange = ExtractRange(anchorRange)
        Try
            If anchorRange Is Nothing Then Return Nothing
            If TypeOf anchorRange Is String Then
                Dim realRange = ResolveAnchorRange(anchorRange)
                If realRange Is Nothing Then Return Nothing ' ← 用 realRange，不是 anchorRange
                Try
                    Dim ws = GetParentSheet(realRange)
                    If ws Is Nothing Then
                        ReleaseComObject(realRange)
                        Return Nothing
                    End If
                    ' The worksheet's Parent is its workbook, and the workbook's Application is
                    ' the host used to walk Workbooks.
                    Dim wb = ws.Parent
                    If wb Is Nothing Then
                        ReleaseComObject(ws) : ReleaseComObject(realRange)
                        Return Nothing
                    End If
                    Dim app = wb.Application
                    ' Intermediate objects are released, but app is returned to the caller, which
                    ' releases it after FindSheetInApp.
                    ReleaseComObject(wb) : ReleaseComObject(ws) : ReleaseComObject(realRange)
                    Return app
                Catch
                    ReleaseComObject(realRange)
                    Return Nothing
                End Try
            End If
            ' For a non-string anchor the Application property is tried directly; any error is
            ' swallowed and the code falls back to walking sheet, workbook and application.
            Try
                Dim app = anchorRange.Application
                If app IsNot Nothing Then Return app
            Catch : End Try
            Dim sheet = GetParentSheet(anchorRange)
            If sheet IsNot Nothing Then
                Dim wb = sheet.Parent
                If wb Is Nothing Then
                    ReleaseComObject(sheet)
                    Return Nothing
                End If
                Dim app = wb.Application
                ReleaseComObject(wb) : ReleaseComObject(sheet)
                Return app
            End If
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>从 App 查找 Worksheet（用于遍历 Workbooks）</summary>
    Private Function FindSheetInApp(app As Object, wbName As String, shName As String) As Object
        ' Declared outside the Try so the Catch block can release the workbook if a later COM call
        ' fails.
        Dim targetWb As Object = Nothing, targetWs As Object = Nothing
        Try
            Dim books = app.Workbooks
            Dim bookCount As Integer = CInt(books.Count)
            ' With no workbook name the active workbook is used, or the first open workbook when
            ' none is active.
            If String.IsNullOrEmpty(wbName) Then
                targetWb = app.ActiveWorkbook
                If targetWb Is Nothing AndAlso bookCount > 0 Then targetWb = books.Item(1)
            Else
                For i As Integer = 1 To bookCount
                    Dim b = books.Item(i)
                    ' Both sides are lowercased before Like, so the match ignores case and the
                    ' name may carry wildcards such as "*" or "?"; the first match is kept
                    ' unreleased and every non-match is released.
                    If LCase(b.Name) Like LCase(wbName) Then targetWb = b : Exit For
                    ReleaseComObject(b)
                Next
            End If
            ReleaseComObject(books)
            If targetWb Is Nothing Then Return Nothing
            Dim sheets = targetWb.Worksheets
            Dim sheetCount As Integer = CInt(sheets.Count)
            ' Sheet choice mirrors the workbook choice: the active sheet when no name is given,
            ' else the first case-insensitive Like match.
            If String.IsNullOrEmpty(shName) Then
                targetWs = targetWb.ActiveSheet
                If targetWs Is Nothing AndAlso sheetCount > 0 Then targetWs = sheets.Item(1)
            Else
                For i As Integer = 1 To sheetCount
                    Dim s = sheets.Item(i)
                    If LCase(s.Name) Like LCase(shName) Then targetWs = s : Exit For
                    ReleaseComObject(s)
                Next
            End If
            ReleaseComObject(sheets)
            ' Only the worksheet leaves this function; the workbook and collections are released,
            ' and the caller must release the returned sheet.
            ReleaseComObject(targetWb)
            Return targetWs
        Catch ex As Exception
            If targetWb IsNot Nothing Then ReleaseComObject(targetWb)
            Return Nothing
        End Try
    End Function


End Class
End Namespace
