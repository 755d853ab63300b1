' Works out which rows and columns of an Excel worksheet an operation should cover, using
' late-bound COM objects. Row resolution takes either the keyword "selection" (English or Chinese)
' or a numeric start offset, and clips the result to the firstRow..lastRow data range. Column
' resolution reads every area of the current selection, clips each area to firstCol..lastCol,
' joins overlapping or touching spans, and writes them as column-letter ranges. Both selection
' paths first activate the sheet's workbook and the sheet itself, because Application.Selection
' only reflects the active window. COM objects are released through ReleaseComObject once their
' values have been read.
Imports System.Data.OleDb
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Namespace ExcelHelper
Partial Public Class ExcelHelper
    Implements IExcelHelper
    ''' <summary>
    ''' 解析行区域：连续行 (r1, r2)。
    ''' </summary>
    Private Function ResolveStartRow(ByVal sheet As Object,
                                     ByVal startRow As Object,
                                     ByVal firstRow As Integer,
                                     ByVal lastRow As Integer,
                                     ByRef r1 As Integer,
                                     ByRef r2 As Integer) As Boolean
        ' The text is trimmed and lower-cased first, so " Selection " also takes this path. Any
        ' other value, including Nothing, goes to the numeric branch.
        If TypeOf startRow Is String AndAlso
           (CStr(startRow).Trim().ToLower() = "selection" OrElse
            CStr(startRow).Trim().ToLower() = "选择区域") Then
            Try
                Dim app As Object = sheet.Application  ' 获取Application对象
                If app Is Nothing Then
                    Return False
                End If

                ' 验证并修正活动窗口
                Try
                    ' Workbook names are compared case-insensitively. If they differ, the sheet's
                    ' parent workbook is activated so that app.Selection belongs to it. Errors in
                    ' this block are swallowed, and the selection is read anyway.
                    Dim activeWb = app.ActiveWorkbook  ' 当前活动工作簿
                    Dim activeSheet = app.ActiveSheet 'IMPORTANT
                    Dim parentWb = InvokeGetProperty(sheet, "Parent", Nothing)
                    Dim activeWbName As String = If(activeWb IsNot Nothing, CStr(InvokeGetProperty(activeWb, "Name", Nothing)), "")
                    Dim parentWbName As String = If(parentWb IsNot Nothing, CStr(InvokeGetProperty(parentWb, "Name", Nothing)), "")
                    Dim isSameWb As Boolean = String.Equals(activeWbName, parentWbName, StringComparison.OrdinalIgnoreCase)
                    If Not isSameWb Then
                        If parentWb IsNot Nothing Then parentWb.Activate()
                    End If
                    If activeWb IsNot Nothing Then ReleaseComObject(activeWb)

                    Dim activeSheetName As String = If(activeSheet IsNot Nothing, CStr(InvokeGetProperty(activeSheet, "Name", Nothing)), "")
                    Dim targetSheetName = CStr(InvokeGetProperty(sheet, "Name", Nothing))

                    ' 检查目标工作表是否不是活动工作表，若不是则激活


                    If String.Equals(activeSheetName, targetSheetName, StringComparison.OrdinalIgnoreCase) = False Then
                        ' Selecting the sheet makes it active, so that Selection refers to cells
                        ' on this sheet.
                        sheet.Select()
                    End If
                    If activeSheet IsNot Nothing Then ReleaseComObject(activeSheet)
                    If parentWb IsNot Nothing Then ReleaseComObject(parentWb)
                Catch ex As Exception : End Try
                ' The Application object is released only after Selection has been taken from it.
                Dim selection = app.Selection  ' 获取当前选定区域
                ReleaseComObject(app)  ' 释放Application对象的COM引用，避免内存泄漏
                If selection Is Nothing Then Return False
                Dim selRow As Integer = CInt(selection.Row)  ' 获取选定区域的起始行号
                Dim selRows = selection.Rows
                Dim selRowCount As Integer = CInt(selRows.Count)  ' 获取选定区域的行数（可能包含合并等特殊情况）
                ReleaseComObject(selRows)
                ReleaseComObject(selection)  ' 释放Selection对象的COM引用，避免内存泄漏
                ' For example, a selection of rows 5..12 gives selRow 5, a count of 8 and
                ' selLastRow 12. With firstRow 2 and lastRow 10, the result is r1 = 5 and r2 = 10.
                ' The function returns False when the selection lies entirely outside the data
                ' range.
                Dim selLastRow As Integer = selRow + selRowCount - 1  ' 计算选定区域的末行号
                r1 = Math.Max(selRow, firstRow)
                r2 = Math.Min(selLastRow, lastRow)
                Return r1 <= r2
            Catch ex As Exception
                Return False
            End Try
        Else
            ' 解析负数表示从末尾倒数计算起始行号（-1 表示最后一行，-2 表示倒数第二行...），0 或 1 表示从数据首行开始，正数 N 表示从数据第 N 行开始
            Dim intVal As Integer = 1
            ' Integer, Long and Short values are converted directly. A string that fails to parse
            ' makes Integer.TryParse set intVal to 0, which selects the whole range. Other types
            ' keep the default 1, which also selects the whole range.
            If (TypeOf startRow Is Integer OrElse TypeOf startRow Is Long OrElse TypeOf startRow Is Short) Then
                intVal = CInt(startRow)
            ElseIf TypeOf startRow Is String AndAlso Integer.TryParse(CStr(startRow), intVal) Then
            End If
            ' With firstRow 2 and lastRow 10: startRow 3 gives r1 = 4; startRow -2 gives r1 = 9;
            ' startRow -20 gives -9, which is clamped to 2. A start beyond lastRow leaves r1 > r2,
            ' so the function returns False.
            If intVal > 0 Then
                r1 = firstRow + intVal - 1
                r2 = lastRow
            ElseIf intVal < 0 Then
                r1 = lastRow + intVal + 1
                r2 = lastRow
                If r1 < firstRow Then r1 = firstRow
            Else
                r1 = firstRow
                r2 = lastRow
            End If
            Return r1 <= r2
        End If
    End Function

    ''' <summary>
    ''' 解析当前选择区域的列范围，返回合并后的列字母区域（如 "A:C,E:F"）。
    ''' </summary>
    Private Function ResolveSelectionColumns(ByVal sheet As Object, ByVal firstCol As Integer, ByVal lastCol As Integer) As String
        Try
            Dim app As Object = sheet.Application  ' 获取Application对象
            ' An empty string means there is no usable selection. The same value is returned on
            ' any exception.
            If app Is Nothing Then Return ""
            ' 验证并修正活动窗口
            Try
                Dim activeWb = app.ActiveWorkbook
                Dim activeSheet = app.ActiveSheet
                Dim parentWb = InvokeGetProperty(sheet, "Parent", Nothing)
                Dim activeWbName As String = If(activeWb IsNot Nothing, CStr(InvokeGetProperty(activeWb, "Name", Nothing)), "")
                Dim parentWbName As String = If(parentWb IsNot Nothing, CStr(InvokeGetProperty(parentWb, "Name", Nothing)), "")
                Dim isSameWb As Boolean = String.Equals(activeWbName, parentWbName, StringComparison.OrdinalIgnoreCase)
                If Not isSameWb Then
                    If parentWb IsNot Nothing Then parentWb.Activate()
                End If
                If activeWb IsNot Nothing Then ReleaseComObject(activeWb)

                Dim activeSheetName As String = If(activeSheet IsNot Nothing, CStr(InvokeGetProperty(activeSheet, "Name", Nothing)), "")
                Dim targetSheetName = CStr(InvokeGetProperty(sheet, "Name", Nothing))

                If Not String.Equals(activeSheetName, targetSheetName, StringComparison.OrdinalIgnoreCase) Then
                    sheet.Select()
                End If
                If activeSheet IsNot Nothing Then ReleaseComObject(activeSheet)
                If parentWb IsNot Nothing Then ReleaseComObject(parentWb)
            Catch ex As Exception : End Try
            Dim selection = app.Selection
            ReleaseComObject(app)
            If selection Is Nothing Then Return ""
            ' Areas covers multi-area selections made with Ctrl-click. Each area's column span is
            ' clipped to firstCol..lastCol and dropped if nothing is left.
            Dim areas = selection.Areas
            Dim areaCount As Integer = CInt(areas.Count)
            Dim areaRanges As New List(Of Integer())
            For i As Integer = 1 To areaCount
                Dim area = areas.Item(i)
                Dim selColIdx As Integer = CInt(area.Column)
                Dim areaCols = area.Columns
                Dim selColCount As Integer = CInt(areaCols.Count)
                ReleaseComObject(areaCols)
                ReleaseComObject(area)
                Dim sc1 As Integer = Math.Max(selColIdx, firstCol)
                Dim sc2 As Integer = Math.Min(selColIdx + selColCount - 1, lastCol)
                If sc1 <= sc2 Then areaRanges.Add(New Integer() {sc1, sc2})
            Next
            ReleaseComObject(areas)
            ReleaseComObject(selection)
            If areaRanges.Count = 0 Then Return ""
            ' Each span is joined into the first merged entry it overlaps or sits directly next
            ' to; otherwise it is appended. For example, spans 1..2, 3..3 and 5..6 become 1..3 and
            ' 5..6, giving "A:C,E:F". Entries are changed in place, and the output keeps selection
            ' order rather than sorted order.
            Dim merged As New List(Of Integer())
            merged.Add(areaRanges(0))
            For k As Integer = 1 To areaRanges.Count - 1
                Dim cur = areaRanges(k)
                Dim mergedFlag As Boolean = False
                For j As Integer = 0 To merged.Count - 1
                    Dim prev = merged(j)
                    If cur(0) <= prev(1) + 1 AndAlso cur(1) >= prev(0) - 1 Then
                        prev(0) = Math.Min(prev(0), cur(0))
                        prev(1) = Math.Max(prev(1), cur(1))
                        mergedFlag = True : Exit For
                    End If
                Next
                If Not mergedFlag Then merged.Add(cur)
            Next
            Dim strs As New List(Of String)
            For Each rng In merged
                ' Each merged span is turned into a "start:end" letter pair by
                ' ColumnIndexToLetter.
                strs.Add(ColumnIndexToLetter(rng(0)) & ":" & ColumnIndexToLetter(rng(1)))
            Next
            Return String.Join(",", strs.ToArray())
        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
End Namespace
