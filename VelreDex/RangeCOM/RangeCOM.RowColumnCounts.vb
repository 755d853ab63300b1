' Reports the position, size and row or column numbers of the wrapped Excel range, and builds
' offset or resized copies of it, all through late-bound COM calls. Each public method first calls
' EnsureRange when _range is Nothing and returns 0, an empty ListCOM or a RangeCOM wrapping
' Nothing if that fails. Multi-area selections are read by walking _range.Areas, and each
' temporary COM object (Areas, an area, Rows, Columns) goes to ReleaseComObjectInternal once its
' values are read. GetRowList, GetColumnList and Resize reuse GetRow, GetColumn, GetRowCount and
' GetColumnCount, so changing how those count also changes these results.
Imports System.Runtime.InteropServices
Imports VelreDex.ListCOM

Namespace RangeCOM
Partial Public Class RangeCOM
    Implements IRangeCOM

    ' 内部存储 Excel Range 或 ListRow 对象
    ' 延迟附加的单元格行索引（基于1的行索引），在 SetValue 中使用

    ' 获取行号
    Public Function GetRow() As Integer Implements IRangeCOM.GetRow
        ' 如果底层范围未初始化，尝试通过 EnsureRange() 初始化
        If _range Is Nothing Then
            ' The lazy initialisation here lets callers query a RangeCOM before its range is
            ' attached; a failed attach is reported as 0, the same value as a failed COM read.
            If Not EnsureRange() Then
                Return 0
            End If
        End If

        Try
            ' For a multi-area range this is the row of the first area only, because Excel's Row
            ' property reads the first area.
            Return Convert.ToInt32(_range.Row)
        Catch
            ' Any COM or conversion error is swallowed and returns 0, so callers cannot tell an
            ' error from an invalid row.
            Return 0
        End Try
    End Function

    ' 获取列号
    Public Function GetColumn() As Integer Implements IRangeCOM.GetColumn
        ' 如果底层范围未初始化，尝试通过 EnsureRange() 初始化
        If _range Is Nothing Then
            If Not EnsureRange() Then
                Return 0
            End If
        End If

        Try
            Return Convert.ToInt32(_range.Column)
        Catch
            Return 0
        End Try
    End Function

    ' 获取行数
    Public Function GetRowCount() As Integer Implements IRangeCOM.GetRowCount
        ' 优先使用延迟附加的单元格行索引
        If _deferredRows IsNot Nothing AndAlso _deferredRows.Count > 0 Then
            ' The deferred row indices take priority over the real range, so the count can differ
            ' from _range.Rows.Count; GetRowList and Resize inherit this through their calls to
            ' GetRowCount.
            Return _deferredRows.Count
        End If

        ' 如果底层范围未初始化，尝试通过 EnsureRange() 初始化
        If _range Is Nothing Then
            If Not EnsureRange() Then
                Return 0
            End If
        End If

        Try
            ' 获取区域数量
            Dim areaCount As Integer = GetAreaCount()

            ' 如果只有一个区域，直接返回行数
            If areaCount <= 1 Then
                ' With one area, Rows.Count is the answer, and the Rows object is released before
                ' the value is returned.
                Dim singleRows As Object = _range.Rows
                Dim singleRowCount As Integer = Convert.ToInt32(singleRows.Count)
                ReleaseComObjectInternal(singleRows)
                Return singleRowCount
            End If

            ' 多区域时，使用无空单元格算法统计总行数
            Dim areas As Object = _range.Areas
            ' These four parallel lists are indexed from 0 in area order, while the COM Areas
            ' collection is indexed from 1.
            Dim areaColStart As New List(Of Integer)
            Dim areaColEnd As New List(Of Integer)
            Dim areaRows As New List(Of Integer)
            Dim areaRowStart As New List(Of Integer)

            ' 收集所有区域的列和行范围
            For i As Integer = 1 To areaCount
                Dim area As Object = areas.Item(i)
                Dim colStart As Integer = area.Column
                Dim rowStart As Integer = area.Row
                Dim cols As Object = area.Columns
                Dim colCount As Integer = cols.Count
                ReleaseComObjectInternal(cols)
                Dim rows As Object = area.Rows
                Dim rowCount As Integer = rows.Count
                ReleaseComObjectInternal(rows)
                ReleaseComObjectInternal(area)

                areaColStart.Add(colStart)
                ' The inclusive end column is start + count - 1, so B1:D5 gives start 2 and end 4.
                areaColEnd.Add(colStart + colCount - 1)
                areaRows.Add(rowCount)
                areaRowStart.Add(rowStart)

            Next
            ReleaseComObjectInternal(areas)

            ' 检查是否所有区域列范围相同
            Dim allSameColRange As Boolean = True
            ' The loop starts at list index 1 and compares every area with area 0; one mismatch is
            ' enough to leave the common-column path.
            For i As Integer = 1 To areaCount - 1
                If areaColStart(i) <> areaColStart(0) OrElse areaColEnd(i) <> areaColEnd(0) Then
                    allSameColRange = False
                    Exit For
                End If
            Next

            ' 如果所有区域列范围相同，直接返回总行数
            If allSameColRange Then
                ' When all areas span the same columns, their row counts are summed: A1:B3 plus
                ' A10:B12 gives 3 + 3 = 6. Overlapping areas are summed without deduplication.
                Dim totalRowsSum As Integer = 0
                For i As Integer = 0 To areaCount - 1
                    totalRowsSum += areaRows(i)
                Next
                Return totalRowsSum
            End If

            ' 否则使用无空单元格算法
            ' 使用行范围字典来减少重复行数
            Dim rowRangeDict As New Dictionary(Of String, Integer)
            For i As Integer = 0 To areaCount - 1
                Dim rowCount As Integer = areaRows(i)
                ' The key combines row count and start row, so areas covering the same rows in
                ' different columns are counted once: A1:A3 and C1:C3 both give "3|1" and count 3
                ' rows, while A1:A3 and C5:C6 give "3|1" and "2|5" for 5.
                Dim key As String = rowCount & "|" & areaRowStart(i)
                If Not rowRangeDict.ContainsKey(key) Then
                    rowRangeDict(key) = rowCount
                End If
            Next

            ' 计算总行数
            Dim totalRowsSum2 As Integer = 0
            For Each kvp As KeyValuePair(Of String, Integer) In rowRangeDict
                totalRowsSum2 += kvp.Value
            Next
            Return totalRowsSum2
        Catch
            ' Errors anywhere in the multi-area walk, including a failed Areas.Item, return 0.
            ' Objects already taken from Areas at that point are not released by this handler.
            Return 0
        End Try
    End Function

    ' 获取列数
    Public Function GetColumnCount() As Integer Implements IRangeCOM.GetColumnCount
        ' 如果底层范围未初始化，尝试通过 EnsureRange() 初始化
        If _range Is Nothing Then
            If Not EnsureRange() Then
                Return 0
            End If
        End If

        Try
            ' 获取区域数量
            Dim areaCount As Integer = GetAreaCount()

            ' 如果只有一个区域，直接返回列数
            If areaCount <= 1 Then
                ' The single-area case mirrors GetRowCount, but GetColumnCount does not consult
                ' the deferred rows.
                Dim singleCols As Object = _range.Columns
                Dim singleColCount As Integer = Convert.ToInt32(singleCols.Count)
                ReleaseComObjectInternal(singleCols)
                Return singleColCount
            End If

            ' 多区域时，使用无空单元格算法统计总列数
            Dim areas As Object = _range.Areas
            Dim areaColStart As New List(Of Integer)
            Dim areaColEnd As New List(Of Integer)
            Dim areaRowCounts As New List(Of Integer)
            Dim areaCols As New List(Of Integer)
            Dim areaRowStart As New List(Of Integer)

            ' 收集所有区域的列和行范围
            For i As Integer = 1 To areaCount
                ' This collection loop is the same as in GetRowCount, with each area's column
                ' count also kept in areaCols.
                Dim area As Object = areas.Item(i)
                Dim colStart As Integer = area.Column
                Dim rowStart As Integer = area.Row
                Dim cols As Object = area.Columns
                Dim colCount As Integer = cols.Count
                ReleaseComObjectInternal(cols)
                Dim rows As Object = area.Rows
                Dim rowCount As Integer = rows.Count
                ReleaseComObjectInternal(rows)
                ReleaseComObjectInternal(area)

                areaColStart.Add(colStart)
                areaColEnd.Add(colStart + colCount - 1)
                areaRowCounts.Add(rowCount)
                areaCols.Add(colCount)
                areaRowStart.Add(rowStart)
            Next
            ReleaseComObjectInternal(areas)

            ' 检查是否所有区域列范围相同
            Dim allSameColRange As Boolean = True
            For i As Integer = 1 To areaCount - 1
                If areaColStart(i) <> areaColStart(0) OrElse areaColEnd(i) <> areaColEnd(0) Then
                    allSameColRange = False
                    Exit For
                End If
            Next

            ' 如果所有区域列范围相同，直接返回列数
            If allSameColRange Then
                ' When the column spans match, the width of the first area is the width of the
                ' whole selection.
                Return areaCols(0)
            End If

            ' 否则使用无空单元格算法
            ' 按行范围分组，累加各组的列数
            Dim colRangeDict As New Dictionary(Of String, Integer)
            ' Areas with the same row count and start row sit side by side, so their column counts
            ' are added: A1:A3 and C1:D3 both key "3|1" and total 1 + 2 = 3.
            For i As Integer = 0 To areaCount - 1
                Dim rowCount As Integer = areaRowCounts(i)
                Dim key As String = rowCount & "|" & areaRowStart(i)
                If colRangeDict.ContainsKey(key) Then
                    ' The += adds the area's columns to a group that already exists.
                    colRangeDict(key) += areaCols(i)
                Else
                    colRangeDict(key) = areaCols(i)
                End If
            Next

            ' 找到最大列范围的列数
            Dim maxColCount As Integer = 0
            ' The result is the widest group, not a sum across groups: A1:B3 ("3|1", 2 columns)
            ' and C10:C12 ("3|10", 1 column) give 2.
            For Each kvp As KeyValuePair(Of String, Integer) In colRangeDict
                If kvp.Value > maxColCount Then
                    maxColCount = kvp.Value
                End If
            Next

            Return maxColCount
        Catch
            Return 0
        End Try
    End Function

    ' 获取单元格数量
    Public Function GetCellCount() As Integer Implements IRangeCOM.GetCellCount
        ' 如果底层范围未初始化，尝试通过 EnsureRange() 初始化
        If _range Is Nothing Then
            If Not EnsureRange() Then
                Return 0
            End If
        End If

        Try
            ' 获取区域数量
            Dim areaCount As Integer = GetAreaCount()
            If areaCount <= 1 Then
                ' 单区域时，直接返回行数*列数
                Dim rows As Object = _range.Rows
                Dim rowCount As Integer = Convert.ToInt32(rows.Count)
                ReleaseComObjectInternal(rows)
                Dim cols As Object = _range.Columns
                Dim colCount As Integer = Convert.ToInt32(cols.Count)
                ReleaseComObjectInternal(cols)
                ' A single rectangle has rows × columns cells; Integer overflow for very large
                ' ranges lands in the Catch and returns 0.
                Return rowCount * colCount
            End If

            ' 多区域时，求和每个区域的行数*列数
            Dim totalCells As Integer = 0
            Dim areas As Object = _range.Areas
            ' Each area contributes its own rectangle, so A1:B3 plus D5:D6 gives 6 + 2 = 8;
            ' overlapping cells are counted once per area.
            For i As Integer = 1 To areaCount
                Dim area As Object = areas.Item(i)
                Dim rows As Object = area.Rows
                Dim cols As Object = area.Columns
                totalCells += Convert.ToInt32(rows.Count) * Convert.ToInt32(cols.Count)
                ReleaseComObjectInternal(cols)
                ReleaseComObjectInternal(rows)
                ReleaseComObjectInternal(area)
            Next
            ReleaseComObjectInternal(areas)
            Return totalCells
        Catch ex As Exception
            ' Unlike the row and column getters, this failure is written to the console before 0
            ' is returned.
            Console.WriteLine("[RangeCOM.GetCellCount] 异常: " & ex.Message)
            Return 0
        End Try
    End Function

    ' 获取行号列表
    Public Function GetRowList() As ListCOM.ListCOM Implements IRangeCOM.GetRowList
        Dim list As New ListCOM.ListCOM()

        ' 如果底层范围未初始化，尝试通过 EnsureRange() 初始化
        If _range Is Nothing Then
            If Not EnsureRange() Then
                Return list
            End If
        End If

        Try
            ' 获取区域数量
            Dim areaCount As Integer = GetAreaCount()
            ' 使用HashSet去重
            Dim existingRows As New HashSet(Of Integer)
            If areaCount <= 1 Then
                ' 单区域时，直接返回所有行
                Dim startRow As Integer = GetRow()
                ' The count comes from GetRowCount, so when deferred rows exist the list length
                ' follows their count while starting at the range's first row.
                Dim rowCount As Integer = GetRowCount()
                For i As Integer = startRow To startRow + rowCount - 1
                    If existingRows.Add(i) Then
                        list.Add(i)
                    End If
                Next
            Else
                ' 多区域时，返回所有行的列表（带行去重）
                Dim areas As Object = _range.Areas
                ' The HashSet lets each row number appear once, in first-seen order: A1:A3 then
                ' C2:C5 yields 1, 2, 3, 4, 5.
                For i As Integer = 1 To areaCount
                    Dim area As Object = areas.Item(i)
                    Dim rows As Object = area.Rows
                    Dim startRow As Integer = area.Row
                    Dim rowCount As Integer = rows.Count
                    ReleaseComObjectInternal(rows)
                    ' Each area's rows are start .. start + count - 1, inclusive.
                    For j As Integer = startRow To startRow + rowCount - 1
                        If existingRows.Add(j) Then
                            list.Add(j)
                        End If
                    Next
                    ReleaseComObjectInternal(area)
                Next
                ReleaseComObjectInternal(areas)
            End If
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.GetRowList] 异常: " & ex.Message)
        End Try

        Return list
    End Function

    ' 获取列号列表
    Public Function GetColumnList() As ListCOM.ListCOM Implements IRangeCOM.GetColumnList
        Dim list As New ListCOM.ListCOM()

        ' 如果底层范围未初始化，尝试通过 EnsureRange() 初始化
        If _range Is Nothing Then
            If Not EnsureRange() Then
                Return list
            End If
        End If

        Try
            ' 获取区域数量
            Dim areaCount As Integer = GetAreaCount()
            ' 使用HashSet去重
            Dim existingCols As New HashSet(Of Integer)
            If areaCount <= 1 Then
                ' 单区域时，直接返回所有列
                Dim startCol As Integer = GetColumn()
                ' For a single area, GetColumnCount returns Columns.Count, so the list runs from
                ' the first column across the range's width.
                Dim colCount As Integer = GetColumnCount()
                For i As Integer = startCol To startCol + colCount - 1
                    If existingCols.Add(i) Then
                        list.Add(i)
                    End If
                Next
            Else
                ' 多区域时，返回所有列的列表（带列去重）
                Dim areas As Object = _range.Areas
                ' The multi-area column walk follows GetRowList: duplicate columns from different
                ' areas are skipped, and area order decides list order.
                For i As Integer = 1 To areaCount
                    Dim area As Object = areas.Item(i)
                    Dim cols As Object = area.Columns
                    Dim startCol As Integer = area.Column
                    Dim colCount As Integer = cols.Count
                    ReleaseComObjectInternal(cols)
                    For j As Integer = startCol To startCol + colCount - 1
                        If existingCols.Add(j) Then
                            list.Add(j)
                        End If
                    Next
                    ReleaseComObjectInternal(area)
                Next
                ReleaseComObjectInternal(areas)
            End If
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.GetColumnList] 异常: " & ex.Message)
        End Try

        Return list
    End Function

    ' 基于偏移量定位单元格
    Public Function Offset(Optional rowOffset As Integer = 0, Optional columnOffset As Integer = 0) As RangeCOM Implements IRangeCOM.Offset
        ' 如果底层范围未初始化，尝试通过 EnsureRange() 初始化
        If _range Is Nothing Then
            If Not EnsureRange() Then
                Return New RangeCOM(Nothing)
            End If
        End If

        Try
            ' Excel's Offset returns a new Range object that is wrapped in a fresh RangeCOM; an
            ' offset that leaves the sheet throws and is caught below.
            Dim offsetRange As Object = _range.Offset(rowOffset, columnOffset)
            Return New RangeCOM(offsetRange)
        Catch
            ' Failures return a RangeCOM wrapping Nothing instead of Nothing itself, so callers
            ' can keep chaining calls.
            Return New RangeCOM(Nothing)
        End Try
    End Function

    ' 调整区域大小
    Public Function Resize(Optional rowSize As Integer = 0, Optional columnSize As Integer = 0) As RangeCOM Implements IRangeCOM.Resize
        ' 如果底层范围未初始化，尝试通过 EnsureRange() 初始化
        If _range Is Nothing Then
            If Not EnsureRange() Then
                Return New RangeCOM(Nothing)
            End If
        End If

        ' The new size is anchored at the current top-left cell, and the default size comes from
        ' GetRowCount and GetColumnCount, so a multi-area or deferred range resizes from those
        ' derived counts.
        Try
            ' 获取当前起始单元格
            Dim startRow As Integer = _range.Row
            Dim startCol As Integer = _range.Column
            ' 获取当前行列数（使用无空单元格算法）
            Dim origRowCount As Integer = GetRowCount()
            Dim origColCount As Integer = GetColumnCount()
            ' 使用当前范围作为默认范围
            Dim newRowCount As Integer = origRowCount
            Dim newColCount As Integer = origColCount

            ' 处理行数
            If rowSize = -1 Then
                ' 行数为-1时，以工作表的最后一行作为这个范围的新行数
                Dim lastRow As Integer = GetSheetLastRow()
                ' A rowSize of -1 stretches to the sheet's last row: start row 5 and last row 20
                ' give 20 - 5 + 1 = 16 rows.
                newRowCount = lastRow - startRow + 1
                ' 如果行数小于1，保持原区域
                If newRowCount < 1 Then
                    ' If the last row lies above the start row, the current row count is kept
                    ' instead of producing zero or a negative size.
                    newRowCount = origRowCount
                End If
            ElseIf rowSize > 0 Then
                ' A rowSize of 0 or any negative value other than -1 leaves the current row count
                ' unchanged.
                newRowCount = rowSize
            End If

            ' 处理列数
            If columnSize = -1 Then
                ' 列数为-1时，以工作表的最后一列作为这个范围的新列数
                Dim lastCol As Integer = GetSheetLastCol()
                ' Columns follow the same rule: start column 3 and last column 8 give 6 columns.
                newColCount = lastCol - startCol + 1
                ' 如果列数小于1，保持原区域
                If newColCount < 1 Then
                    newColCount = origColCount
                End If
            ElseIf columnSize > 0 Then
                newColCount = columnSize
            End If

            ' 确保行数和列数至少为1
            If newRowCount < 1 OrElse newColCount < 1 Then
                ' This guard catches a zero current count, for example when GetRowCount failed and
                ' returned 0.
                Return New RangeCOM(Nothing)
            End If

            ' Excel's Resize keeps the first cell of the range and returns a new Range object,
            ' which is wrapped like Offset's result.
            Dim resizeRange As Object = _range.Resize(newRowCount, newColCount)
            Return New RangeCOM(resizeRange)
        Catch
            Return New RangeCOM(Nothing)
        End Try
    End Function


End Class
End Namespace
