' Works out the used data area of an Excel worksheet through late-bound COM calls (which is why
' Option Strict is Off) and returns it wrapped in RangeCOM objects. GetDataBounds finds the outer
' content bounds with Range.Find searches, then trims empty trailing columns and rows. GetLastCell
' and GetDataRange each resolve a worksheet, either from an anchor or from workbook and sheet
' names, and pass it to GetDataBounds. GetData chains onto GetDataRange to read values.
' Intermediate COM objects are released as soon as they are no longer needed, while the range that
' is returned belongs to its RangeCOM wrapper.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices

Namespace ExcelHelper
Partial Public Class ExcelHelper
    Implements IExcelHelper

    ''' <summary>
    ''' Fills the four ByRef bounds with 1-based row and column numbers and returns True when
    ''' content exists. It returns False when neither search mode finds anything or when any COM
    ''' call throws, and callers then ignore the out values. For example, content in B2 and D5 gives
    ''' firstRow 2, firstCol 2, lastRow 5, lastCol 4.
    ''' </summary>
    Private Function GetDataBounds(sheet As Object, ByRef firstRow As Integer, ByRef firstCol As Integer, ByRef lastRow As Integer, ByRef lastCol As Integer) As Boolean
        ' 用 Find 查找工作表中有内容的单元格范围（按值与按公式各查一次）
        Dim cells As Object = Nothing
        Dim startCell As Object = Nothing
        Dim firstValueCell As Object = Nothing
        Dim firstRowValueCell As Object = Nothing
        Dim firstRowFormulaCell As Object = Nothing
        Dim lastRowValueCell As Object = Nothing
        Dim lastColValueCell As Object = Nothing
        Dim firstFormulaCell As Object = Nothing
        Dim lastRowFormulaCell As Object = Nothing
        Dim lastColFormulaCell As Object = Nothing
        Try
            cells = sheet.Cells
            ' These counts are the sheet's full size, so startCell is the bottom-right cell. Find
            ' starts after its After cell and wraps round, so searching forward from here checks
            ' A1 first.
            Dim lastRowNum As Integer = sheet.Rows.Count
            Dim lastColNum As Integer = sheet.Columns.Count

            ' 从工作表最后一个单元格开始向后查找（按列），得到第一个有内容的单元格
            ' -4163 = xlValues, -4123 = xlFormulas
            startCell = sheet.Cells(lastRowNum, lastColNum)
            ' Each bound is searched twice, once per LookIn mode. A cell whose formula yields an
            ' empty string is seen by xlFormulas but not by xlValues, so the two results are
            ' merged below.
            firstValueCell = cells.Find("*", startCell, -4163, 2, 2, 1, False, False, False)
            firstFormulaCell = cells.Find("*", startCell, -4123, 2, 2, 1, False, False, False)
            ' The same search by rows gives the first row with content.
            firstRowValueCell = cells.Find("*", startCell, -4163, 2, 1, 1, False, False, False)
            firstRowFormulaCell = cells.Find("*", startCell, -4123, 2, 1, 1, False, False, False)

            ' 从 A1 开始向前查找（按行），得到最后一行
            startCell = sheet.Cells(1, 1)
            lastRowValueCell = cells.Find("*", startCell, -4163, 2, 1, 2, False, False, False)
            lastRowFormulaCell = cells.Find("*", startCell, -4123, 2, 1, 2, False, False, False)

            ' 从 A1 开始向前查找（按列），得到最后一列
            startCell = sheet.Cells(1, 1)
            lastColValueCell = cells.Find("*", startCell, -4163, 2, 2, 2, False, False, False)
            lastColFormulaCell = cells.Find("*", startCell, -4123, 2, 2, 2, False, False, False)

            ' A LookIn mode counts only if all four of its searches hit. One miss drops that
            ' whole mode.
            Dim foundByValues As Boolean = firstValueCell IsNot Nothing AndAlso firstRowValueCell IsNot Nothing AndAlso lastRowValueCell IsNot Nothing AndAlso lastColValueCell IsNot Nothing
            Dim foundByFormulas As Boolean = firstFormulaCell IsNot Nothing AndAlso firstRowFormulaCell IsNot Nothing AndAlso lastRowFormulaCell IsNot Nothing AndAlso lastColFormulaCell IsNot Nothing

            ' 没有任何内容
            If Not foundByValues AndAlso Not foundByFormulas Then Return False

            ' When both modes hit, the wider extent wins. For example, value rows 3 to 10 and
            ' formula rows 2 to 12 give firstRow 2 and lastRow 12.
            If foundByValues AndAlso foundByFormulas Then
                firstRow = Math.Min(CInt(firstRowValueCell.Row), CInt(firstRowFormulaCell.Row))
                firstCol = Math.Min(CInt(firstValueCell.Column), CInt(firstFormulaCell.Column))
                lastRow = Math.Max(CInt(lastRowValueCell.Row), CInt(lastRowFormulaCell.Row))
                lastCol = Math.Max(CInt(lastColValueCell.Column), CInt(lastColFormulaCell.Column))
            ElseIf foundByValues Then
                firstRow = CInt(firstRowValueCell.Row)
                firstCol = CInt(firstValueCell.Column)
                lastRow = CInt(lastRowValueCell.Row)
                lastCol = CInt(lastColValueCell.Column)
            Else
                firstRow = CInt(firstRowFormulaCell.Row)
                firstCol = CInt(firstFormulaCell.Column)
                lastRow = CInt(lastRowFormulaCell.Row)
                lastCol = CInt(lastColFormulaCell.Column)
            End If

            Dim sheetRange As Object

            ' Each pass checks the strip of column lastCol between firstRow and lastRow, formulas
            ' first and then values. The loop stops at the first strip with content and never
            ' moves past firstCol. If Find throws, foundCell stays Nothing, so that column is
            ' treated as empty and dropped.
            Do While lastCol > firstCol

                ' 从最后一列向前逐列检查，去掉没有内容的列

                sheetRange = sheet.Range(sheet.Cells(firstRow, lastCol), sheet.Cells(lastRow, lastCol))

                Dim currentRange As Object = sheetRange
                Dim foundCell As Object = Nothing
                Try
                    foundCell = currentRange.Find("*", , -4123, 2, 1, 1, False, False, False)
                    If foundCell Is Nothing Then foundCell = currentRange.Find("*", , -4163, 2, 1, 1, False, False, False)
                Catch findError As Exception
                End Try
                ' The strip range is released whether or not a cell was found; a found cell is
                ' released separately just before leaving the loop.
                ReleaseComObject(currentRange)
                If foundCell IsNot Nothing Then

                    ReleaseComObject(foundCell)
                    Exit Do
                End If

                lastCol -= 1

            Loop

            ' Rows are trimmed after columns, so each row strip already spans only the narrowed
            ' width firstCol to lastCol.
            Do While lastRow > firstRow

                ' 从最后一行向前逐行检查，去掉没有内容的行

                sheetRange = sheet.Range(sheet.Cells(lastRow, firstCol), sheet.Cells(lastRow, lastCol))

                Dim currentRange As Object = sheetRange
                Dim foundCell As Object = Nothing
                Try
                    foundCell = currentRange.Find("*", , -4123, 2, 1, 1, False, False, False)
                    If foundCell Is Nothing Then foundCell = currentRange.Find("*", , -4163, 2, 1, 1, False, False, False)
                Catch findError As Exception
                End Try
                ReleaseComObject(currentRange)
                If foundCell IsNot Nothing Then

                    ReleaseComObject(foundCell)
                    Exit Do
                End If


                lastRow -= 1

            Loop


            Return True

        Catch ex As Exception
            Return False
        Finally

            ' This runs on every exit, including the early Return False. startCell by then refers
            ' only to the last cell assigned to it, A1.
            ReleaseComObject(firstValueCell)
            ReleaseComObject(firstRowValueCell)
            ReleaseComObject(firstRowFormulaCell)
            ReleaseComObject(lastRowValueCell)
            ReleaseComObject(lastColValueCell)
            ReleaseComObject(firstFormulaCell)
            ReleaseComObject(lastRowFormulaCell)
            ReleaseComObject(lastColFormulaCell)
            ReleaseComObject(startCell)

            ReleaseComObject(cells)
        End Try

    End Function

    ''' <summary>
    ''' 取得最后一个单元格RangeCOM
    ''' </summary>
    ''' <param name="anchorRange">锚点单元格</param>
    ''' <param name="最后一个单元格">保留参数，未使用</param>
    ''' <returns>数据区域最后一行、最后一列所在的单元格</returns>
    ''' <remarks>
    ''' <p>测试代码：GetLastCell("excel").Value("列8")</p>
    ''' </remarks>

    Public Function GetLastCell(Optional anchorRange As Object = "excel",
                                Optional 最后一个单元格 As String = "",
                                Optional wb As String = "",
                                Optional sht As String = "") As RangeCOM.RangeCOM Implements IExcelHelper.GetLastCell

        Try
            Dim sheet As Object = Nothing
            ' Giving either name switches to lookup by name, and anchorRange is then passed as
            ' given rather than through ExtractRange.
            If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then
                sheet = ResolveSheetByName(anchorRange, wb, sht)
            Else
                Dim anchorCell As Object = ResolveAnchorRange(ExtractRange(anchorRange))
                If anchorCell IsNot Nothing Then
                    sheet = GetParentSheet(anchorCell)
                    ' The anchor is released once its parent sheet has been taken.
                    ReleaseResolvedAnchor(anchorCell, anchorRange)
                End If
            End If

            If sheet Is Nothing Then
                Return New RangeCOM.RangeCOM(Nothing)
            End If

            ' 查找工作表中数据区域的边界（第一行、第一列、最后一行、最后一列）
            Dim firstRow As Integer, firstCol As Integer, lastRow As Integer, lastCol As Integer

            ' 应用数据区域边界查找函数
            If GetDataBounds(sheet, firstRow, firstCol, lastRow, lastCol) Then

                ' Only the bottom-right corner of the trimmed bounds is used, and firstRow and
                ' firstCol are discarded. The cell's ownership passes to the returned wrapper.
                Dim lastCell As Object = sheet.Cells(lastRow, lastCol)

                ' 清理当前工作表COM对象，避免内存泄漏
                ReleaseComObject(sheet)

                Return New RangeCOM.RangeCOM(lastCell)
            Else

                ReleaseComObject(sheet)

                Return New RangeCOM.RangeCOM(Nothing)
            End If

        Catch ex As Exception
            ' Every failure path returns a wrapper around Nothing rather than Nothing itself, so
            ' callers can chain onto the result.
            Return New RangeCOM.RangeCOM(Nothing)
        End Try
    End Function

    ''' <summary>
    ''' 分析工作表的真实数据范围
    ''' </summary>
    ''' <param name="startRow">起始行号</param>
    ''' <param name="startCol">起始列号</param>
    Public Function GetDataRange(Optional anchorRange As Object = "excel",
                                 Optional startRow As Integer = 1, Optional startCol As Object = 1,
                                 Optional wb As String = "", Optional sht As String = "",
                                 Optional 实际数据区域 As String = "") As RangeCOM.RangeCOM Implements IExcelHelper.GetDataRange

        ' 如果之前有定义，先对region进行判断排除特殊定义方式
        anchorRange = ExtractRange(anchorRange)

        ' 获取锚点单元格，包括单元格、区域
        Dim anchorCell As Object = ResolveAnchorRange(anchorRange)

        ' This return comes before the Try, so the anchor release in Finally is not reached; there
        ' is no anchor to release here.
        If anchorCell Is Nothing Then
            ' 锚定单元格不存在，直接返回Nothing
            Return New RangeCOM.RangeCOM(Nothing)
        End If

        Dim sheet As Object = Nothing
        Try

            ' With both names empty, the sheet comes from the resolved anchor cell. Otherwise
            ' ResolveSheetFromAnchor receives both the resolved cell and the extracted anchor.
            If wb = "" AndAlso sht = "" Then
                ' 获取工作表，锚点在工作簿、工作表上下文中
                sheet = GetParentSheet(anchorCell)
            Else
                ' 获取工作表：按工作簿名称、工作表名称定位
                sheet = ResolveSheetFromAnchor(anchorCell, anchorRange, wb, sht)
            End If

            If sheet Is Nothing Then
                Return New RangeCOM.RangeCOM(Nothing)
            End If

            ' 查找工作表中数据区域的边界（第一行、第一列、最后一行、最后一列）
            Dim firstRow As Integer, firstCol As Integer, lastRow As Integer, lastCol As Integer

            ' 应用数据区域边界查找函数
            If Not GetDataBounds(sheet, firstRow, firstCol, lastRow, lastCol) Then

                ReleaseComObject(sheet)

                Return New RangeCOM.RangeCOM(Nothing)

            End If

            ' 处理列号参数：转换为数字索引
            Dim startColIndex As Integer = ParseColumnReference(startCol)
            ' A parsed column below 1 is raised to column 1, so the range never starts left of A.
            If startColIndex < 1 Then startColIndex = 1

            ' 确保最后一行、最后一列不小于起始行、起始列
            If lastRow < startRow Then lastRow = startRow
            ' The range always starts at startRow and startColIndex, and the found first row and
            ' column are ignored. If data ends above or left of the start, the end is pulled up to
            ' it. For example, with data only in row 1 and startRow 3, the range is the single row
            ' 3.
            If lastCol < startColIndex Then lastCol = startColIndex


            ' 构建数据区域的地址：第startRow行、第startCol列到最后一行、最后一列

            Dim firstRowAddress As String = ColumnIndexToLetter(startColIndex) & startRow
            ' With startRow 2, startColIndex 2, lastRow 10 and lastCol 5, the address joins the
            ' letters for columns 2 and 5 with the row numbers, giving B2:E10.
            Dim lastRowAddress As String = ColumnIndexToLetter(lastCol) & lastRow
            ' 数据范围的第一个和最后一个单元格

            Dim excludeHeaderRowAddress As String = firstRowAddress & ":" & lastRowAddress

            ' 应用范围地址
            Dim realRange As Object = sheet.Range(excludeHeaderRowAddress)
            ' The sheet is released once the Range is built; realRange is handed to the wrapper.
            ReleaseComObject(sheet)

            Return New RangeCOM.RangeCOM(realRange)

        Catch ex As Exception
            ' A startRow below 1 yields an address that Range rejects, and the exception ends up
            ' here.
            ReleaseComObject(sheet)
            Return New RangeCOM.RangeCOM(Nothing)
        Finally
            ' Every path that reaches the Try releases the anchor here, whatever the outcome.
            ReleaseResolvedAnchor(anchorCell, anchorRange)
        End Try

    End Function

    ''' <summary>
    ''' 获取数据区域的值
    ''' </summary>
    Public Function GetData(Optional anchorRange As Object = "excel",
                                  Optional startRow As Integer = 1, Optional startCol As Object = 1,
                                  Optional wb As String = "", Optional sht As String = "",
                                  Optional 实际数据区域 As String = "",
                                  Optional columns As Object = Nothing) As Object Implements IExcelHelper.GetData
        ' The last argument is passed as an empty string. Every return path of GetDataRange yields
        ' a wrapper, even an empty one, so GetValue is always called on an object.
        Return GetDataRange(anchorRange, startRow, startCol, wb, sht, "").GetValue(columns, False)
    End Function


End Class
End Namespace
