' Navigates from the wrapped Excel range to related ranges: whole rows or columns, the current
' region, edge cells of the sheet's data, End-style jumps with an offset, single cells by
' coordinates relative to the range, and row subsets chosen by an index expression. Most public
' methods first bind `_range` through `EnsureRange` or `EnsureUsableRange`, then make one or a few
' COM calls and wrap the result in a new `RangeCOM`. Failures come back as `New
' RangeCOM(Nothing)`, not as exceptions. Intermediate COM objects are passed to
' `ReleaseComObjectInternal` once the object derived from them is in hand. Row selection runs
' `ParseRowIndexList`, then a sort, then `MergeContiguous`, and ends in an address string or a
' chain of `Union` calls.
Imports System.Runtime.InteropServices

Namespace RangeCOM
    Partial Public Class RangeCOM
        Implements IRangeCOM

        ''' <summary>
        ''' resolve the last used row from the parent worksheet.
        ''' </summary>
        Private Function GetSheetLastRow() As Integer
            ' The sheet is reached through the range's `Parent`. `Find` is given no `After` cell
            ' and searches backward by rows, so it wraps from the sheet's start to its
            ' bottom-right, and the first match is the last used row.
            Try
                Dim wsRef = _range.Parent
                If wsRef Is Nothing Then Return 1
                Dim wsCells = wsRef.Cells
                ' -4163 = xlValues, -4123 = xlFormulas, 1 = xlByRows, 2 = xlPrevious
                Dim first = wsCells.Find("*", Type.Missing, -4163, Type.Missing, 1, 2, False, False, Type.Missing)
                ' A second search over formulas covers cells that the values search alone can
                ' miss; the larger of the two rows wins.
                Dim last = wsCells.Find("*", Type.Missing, -4123, Type.Missing, 1, 2, False, False, Type.Missing)
                ' The sheet and its `Cells` are released as soon as both searches have run; only
                ' the found cells are still read after this.
                ReleaseComObjectInternal(wsCells)
                ReleaseComObjectInternal(wsRef)
                ' If neither search finds anything (an empty sheet), the result stays at 1.
                Dim result As Integer = 1
                If first IsNot Nothing Then result = first.Row
                If last IsNot Nothing Then result = Math.Max(result, last.Row)
                If first IsNot Nothing Then ReleaseComObjectInternal(first)
                If last IsNot Nothing Then ReleaseComObjectInternal(last)
                Return result
            Catch
                ' Any COM failure also yields 1, so callers cannot tell an error from an empty
                ' sheet.
                Return 1
            End Try
        End Function

        ''' <summary>
        ''' resolve the last used column from the parent worksheet.
        ''' </summary>
        Private Function GetSheetLastCol() As Integer
            ' Same approach as `GetSheetLastRow`, but with a by-columns search order, so the first
            ' backward match is the last used column.
            Try
                Dim wsRef = _range.Parent
                If wsRef Is Nothing Then Return 1
                Dim wsCells = wsRef.Cells
                ' -4163 = xlValues, -4123 = xlFormulas, 2 = xlByColumns, 2 = xlPrevious
                Dim first = wsCells.Find("*", Type.Missing, -4163, Type.Missing, 2, 2, False, False, Type.Missing)
                Dim last = wsCells.Find("*", Type.Missing, -4123, Type.Missing, 2, 2, False, False, Type.Missing)
                ReleaseComObjectInternal(wsCells)
                ReleaseComObjectInternal(wsRef)
                Dim result As Integer = 1
                If first IsNot Nothing Then result = first.Column
                ' Takes the larger column of the values search and the formulas search, falling
                ' back to 1 when both find nothing.
                If last IsNot Nothing Then result = Math.Max(result, last.Column)
                If first IsNot Nothing Then ReleaseComObjectInternal(first)
                If last IsNot Nothing Then ReleaseComObjectInternal(last)
                Return result
            Catch
                Return 1
            End Try
        End Function

        ' ========================================
        ' 获取连续数据区域（类似 EndDataUp/Down/Left/Right）
        ' ========================================

        ''' <summary>
        ''' 获取整列（从第一行到最后一行，包含上下文格式/公式）
        ''' </summary>
        Public Function EntireColumn() As RangeCOM Implements IRangeCOM.EntireColumn
            ' Binding is attempted only when no range is held yet; if it fails, an empty wrapper
            ' is returned rather than an exception.
            If _range Is Nothing AndAlso Not EnsureRange() Then Return New RangeCOM(Nothing)

            Try
                ' Excel's `EntireColumn` spans every column the range touches, over the full
                ' height of the sheet.
                Dim comRange = _range.EntireColumn
                Return New RangeCOM(comRange)
            Catch

                Return New RangeCOM(Nothing)
            End Try
        End Function

        ''' <summary>
        ''' 获取整行（从第一列到最后一列，包含上下文格式/公式）
        ''' </summary>
        Public Function EntireRow() As RangeCOM Implements IRangeCOM.EntireRow
            If _range Is Nothing AndAlso Not EnsureRange() Then Return New RangeCOM(Nothing)

            Try
                ' Excel's `EntireRow` spans every row the range touches, across the full width of
                ' the sheet.
                Dim comRange = _range.EntireRow
                Return New RangeCOM(comRange)
            Catch

                Return New RangeCOM(Nothing)
            End Try
        End Function

        ''' <summary>
        ''' 获取全连续数据区域（类 Excel CurrentRegion，保留格式/公式）
        ''' </summary>
        Public Function CurrentRegion() As RangeCOM Implements IRangeCOM.CurrentRegion
            If _range Is Nothing AndAlso Not EnsureRange() Then Return New RangeCOM(Nothing)

            Try
                ' Excel expands from the range to the block bounded by empty rows and columns; the
                ' result is wrapped as is.
                Dim comRange = _range.CurrentRegion
                Return New RangeCOM(comRange)
            Catch

                Return New RangeCOM(Nothing)
            End Try
        End Function

        ''' <summary>
        ''' 从当前单元格向上拓展获取连续数据区域（类似 Ctrl+Shift+↑）
        ''' </summary>
        Public Function EndDataUp() As RangeCOM Implements IRangeCOM.EndDataUp
            ' All four `EndData*` methods share one helper and differ only in the direction key.
            Return EndDataDirection("up")
        End Function

        ''' <summary>
        ''' 从当前单元格向下拓展获取连续数据区域（类似 Ctrl+Shift+↓）
        ''' </summary>
        Public Function EndDataDown() As RangeCOM Implements IRangeCOM.EndDataDown
            Return EndDataDirection("down")
        End Function

        ''' <summary>
        ''' 从当前单元格向左拓展获取连续数据区域（类似 Ctrl+Shift+←）
        ''' </summary>
        Public Function EndDataLeft() As RangeCOM Implements IRangeCOM.EndDataLeft
            Return EndDataDirection("left")
        End Function

        ''' <summary>
        ''' 从当前单元格向右拓展获取连续数据区域（类似 Ctrl+Shift+→）
        ''' </summary>
        Public Function EndDataRight() As RangeCOM Implements IRangeCOM.EndDataRight
            Return EndDataDirection("right")
        End Function

        ''' <summary>
        ''' 沿单轴方向拓展获取连续数据区域（上下左右的通用方法）
        ''' </summary>
        Private Function EndDataDirection(direction As String) As RangeCOM
            Dim minRow As Integer, minCol As Integer, maxRow As Integer, maxCol As Integer
            ' Local bounds are filled by reference from `GetDataBoundsInternal` below; a failure
            ' there ends in an empty result.
            If _range Is Nothing AndAlso Not EnsureRange() Then Return New RangeCOM(Nothing)

            Try
                Dim wsRef = GetWorksheet()
                If wsRef Is Nothing Then Return New RangeCOM(Nothing)

                ' When no data bounds can be found, the sheet reference is released before
                ' returning empty.
                If Not GetDataBoundsInternal(wsRef, minRow, minCol, maxRow, maxCol) Then
                    ReleaseComObjectInternal(wsRef)
                    Return New RangeCOM(Nothing)
                End If

                ' `targetRow` and `targetCol` start at the current cell, so an unmatched direction
                ' string or a cell outside the data leaves the result at the current cell.
                Dim curRow As Integer = GetRow()
                Dim curCol As Integer = GetColumn()
                Dim targetRow As Integer = curRow
                Dim targetCol As Integer = curCol

                ' Example: data bounds rows 2–50 and columns 1–4, current cell C10. "up" gives C2,
                ' "down" gives C50, "left" gives A10 and "right" gives D10. From F10, column 6
                ' lies outside 1–4, so "up" and "down" return F10 itself.
                Select Case direction
                    Case "up"
                        If curCol >= minCol AndAlso curCol <= maxCol Then
                            targetRow = minRow
                        End If
                    Case "down"
                        If curCol >= minCol AndAlso curCol <= maxCol Then
                            targetRow = Math.Max(Math.Min(curRow, maxRow), minRow)
                            ' The final value of `targetRow` is always the bottom data row
                            ' whenever the column check passes.
                            targetRow = maxRow
                        End If
                    Case "left"
                        If curRow >= minRow AndAlso curRow <= maxRow Then
                            targetCol = minCol
                        End If
                    Case "right"
                        If curRow >= minRow AndAlso curRow <= maxRow Then
                            targetCol = Math.Max(Math.Min(curCol, maxCol), minCol)
                            ' The final value of `targetCol` is always the last data column
                            ' whenever the row check passes.
                            targetCol = maxCol
                        End If
                End Select

                ' Only one cell is returned, the edge cell, not a range stretching from the
                ' current cell to it.
                Dim comCell = wsRef.Cells(targetRow, targetCol)
                ReleaseComObjectInternal(wsRef)
                Return New RangeCOM(comCell)
            Catch ex As Exception
                Console.WriteLine("[RangeCOM.EndDataDirection] 异常: " & ex.Message)
                Return New RangeCOM(Nothing)
            End Try
        End Function

        ''' <summary>
        ''' 从当前单元格向上达到边界的位置（偏移保留格式/公式，对齐 Excel .End()）
        ''' </summary>
        Public Function EndUp(Optional offsetX As Integer = 0, Optional offsetY As Integer = 0) As RangeCOM Implements IRangeCOM.EndUp
            ' Each `End*` wrapper passes a fixed direction constant straight to `Range.End`
            ' through `EndDirection`.
            Return EndDirection(-4162, offsetX, offsetY)
        End Function

        ''' <summary>
        ''' 从当前单元格向下达到边界的位置（偏移保留格式/公式，对齐 Excel .End()）
        ''' </summary>
        Public Function EndDown(Optional offsetX As Integer = 0, Optional offsetY As Integer = 0) As RangeCOM Implements IRangeCOM.EndDown
            Return EndDirection(-4121, offsetX, offsetY)
        End Function

        ''' <summary>
        ''' 从当前单元格向左达到边界的位置（偏移保留格式/公式，对齐 Excel .End()）
        ''' </summary>
        Public Function EndLeft(Optional offsetX As Integer = 0, Optional offsetY As Integer = 0) As RangeCOM Implements IRangeCOM.EndLeft
            Return EndDirection(-4159, offsetX, offsetY)
        End Function

        ''' <summary>
        ''' 从当前单元格向右达到边界的位置（偏移保留格式/公式，对齐 Excel .End()）
        ''' </summary>
        Public Function EndRight(Optional offsetX As Integer = 0, Optional offsetY As Integer = 0) As RangeCOM Implements IRangeCOM.EndRight
            Return EndDirection(-4161, offsetX, offsetY)
        End Function

        ''' <summary>
        ''' 沿单轴方向使用 Excel COM End 方法获取目标单元格并偏移（内部公共逻辑）
        ''' </summary>
        Private Function EndDirection(direction As Integer, offsetX As Integer, offsetY As Integer) As RangeCOM
            If _range Is Nothing AndAlso Not EnsureRange() Then Return New RangeCOM(Nothing)

            Try
                ' `Range.End` jumps the way Ctrl+arrow does, starting from the wrapped range.
                Dim comCell = _range.End(direction)
                ' With both offsets zero, the end cell is returned directly, with no extra COM
                ' call.
                If offsetX = 0 AndAlso offsetY = 0 Then Return New RangeCOM(comCell)
                ' `Offset` takes the row offset first, so `offsetY` moves rows and `offsetX` moves
                ' columns. Example: `EndDown(2, 1)` from A1 with data ending at A10 gives A10
                ' shifted one row and two columns, C11. An offset that leaves the sheet throws,
                ' and the catch returns empty.
                Dim offsetCell = comCell.Offset(offsetY, offsetX)
                ReleaseComObjectInternal(comCell)
                Return New RangeCOM(offsetCell)
            Catch

                Return New RangeCOM(Nothing)
            End Try
        End Function

        ''' <summary>
        ''' 读取指定行指定列交叉处的单元格（双轴定位，类 Excel Cells(r, c)）
        ''' </summary>
        Public Function GetCell(row As Integer, column As Object) As RangeCOM Implements IRangeCOM.GetCell
            ' mirror 物化 range：走物化路径确保逐格拿到 COM 对象
            If Not EnsureUsableRange() Then
                ' A pending deferred-rows state means the mirror could not be materialised, so
                ' there is no fallback to plain binding.
                If _deferredRows IsNot Nothing Then
                    Console.WriteLine("[RangeCOM.GetCell] mirror 物化失败，返回空")
                    Return New RangeCOM(Nothing)
                End If
                ' Without deferred rows, plain binding is tried as a second chance.
                If Not EnsureRange() Then
                    Console.WriteLine("[RangeCOM.GetCell] 无法绑定数据区，返回空")
                    Return New RangeCOM(Nothing)
                End If
            End If

            Try
                ' column 接受 int/long/short（列号）或 string（列字母，如 "D"/"AB"）
                Dim colIdx As Integer = ParseColumnReference(column)
                ' Only the lower bound is checked; row and column are never compared with the
                ' range size, so `Offset` can reach cells past the range's own extent.
                If colIdx < 1 OrElse row < 1 Then
                    Console.WriteLine($"[RangeCOM.GetCell] 参数无效 row={row}, column={column}")
                    Return New RangeCOM(Nothing)
                End If

                ' 拉取整个 worksheet 的 UsedRange 不可行（远性能/性能）
                ' 方案：用 _range.Resize(1,1) 取首格作为定位基准，再用 Offset(row-1, col-1)
                ' 映射到目标格。一个 COM 根调用拿整个 target Cell，不需要再拆分。
                Dim baseCell = _range.Resize(1, 1)
                ' Coordinates are relative to the range's top-left cell. Example: range B3:E10 and
                ' `GetCell(2, "C")` parse to column 3, giving B3 shifted by (1, 2), which is D4.
                ' For (1, 1) the `Offset` call is skipped and the top-left cell itself is
                ' returned.
                If row > 1 OrElse colIdx > 1 Then
                    Dim target = baseCell.Offset(row - 1, colIdx - 1)
                    ReleaseComObjectInternal(baseCell)
                    baseCell = target
                End If

                Return New RangeCOM(baseCell)
            Catch ex As Exception
                Console.WriteLine($"[RangeCOM.GetCell] ({row},{column}) 取格失败: {ex.Message}")
                Return New RangeCOM(Nothing)
            End Try
        End Function

        ''' <summary>
        ''' 读取区域的第一个单元格
        ''' </summary>
        Public Function GetFirstCell() As RangeCOM Implements IRangeCOM.GetFirstCell
            ' (1, 1) maps onto the top-left cell of the range through `GetCell`.
            Return GetCell(1, 1)
        End Function

        ''' <summary>
        ''' 读取区域的最后一个单元格
        ''' </summary>
        Public Function GetLastCell() As RangeCOM Implements IRangeCOM.GetLastCell
            If _range Is Nothing AndAlso Not EnsureRange() Then Return New RangeCOM(Nothing)

            Try
                ' Example: for B3:E10 the counts are 8 and 4, so `GetCell(8, 4)` offsets B3 by (7,
                ' 3) and lands on E10. A count of zero fails the check in `GetCell` and gives an
                ' empty result.
                Dim rowCount = GetRowCount()
                Dim colCount = GetColumnCount()
                Return GetCell(rowCount, colCount)
            Catch
                Return New RangeCOM(Nothing)
            End Try
        End Function

        ''' <summary>
        ''' 将单一/多行选择器参数解析为行号列表。支持：
        ''' 1) 正整数（类 Excel 1-based）；
        ''' 2) 负整数（类 Python 负索引，-1=最后一行）；
        ''' 3) 数组语法字符串：
        '''    - 单个数字："1" / "-1"
        '''    - 逗号路组："1,3,5"、"-1,-3,-5"
        '''    - 冒号区间：左闭右闭，如 "1:5" → 1~5，"-1:-5" 推荐按数值从小到端
        '''      取完整区间（自动识别正负）。
        ''' 超出范围的行被静默忽略。
        ''' </summary>
        Private Function ParseRowIndexList(rowRef As Object, Optional totalRows As Integer = 0) As List(Of Integer)
            Dim result As New List(Of Integer)
            If rowRef Is Nothing Then Return result

            ' Negative indexes count from the end when `totalRows` is known. Example: with 10
            ' rows, -1 becomes 10 and -3 becomes 8. With `totalRows` 0, negatives stay negative
            ' and are dropped by the later check for values of at least 1.
            Dim convertNegative = Function(v As Integer) As Integer
                                      If v < 0 AndAlso totalRows > 0 Then
                                          Return totalRows + v + 1
                                      End If
                                      Return v
                                  End Function

            ' Whole numbers are taken one at a time. `CInt` on a `Long` outside the `Integer`
            ' range throws `OverflowException`, which this method does not catch. Any non-string,
            ' non-integer type falls through and yields an empty list.
            If TypeOf rowRef Is Integer OrElse TypeOf rowRef Is Long OrElse TypeOf rowRef Is Short Then
                Dim singleRaw = CInt(rowRef)
                Dim [single] = convertNegative(singleRaw)
                If [single] >= 1 Then result.Add([single])
                Return result
            End If

            If TypeOf rowRef Is String Then
                Dim s As String = CStr(rowRef).Trim()
                If String.IsNullOrEmpty(s) Then Return result

                Dim numItem As Integer
                ' A plain number string takes the single-index path before any splitting.
                If Integer.TryParse(s, numItem) Then
                    Dim resolved As Integer = convertNegative(numItem)
                    If resolved >= 1 Then result.Add(resolved)
                    Return result
                End If

                ' Example with 10 rows: "1,3:5,-1" gives [1, 3, 4, 5, 10]. Items keep input order,
                ' and duplicates are kept, so "1:5,3" lists 3 twice.
                Dim items = s.Split(","c)
                For Each item In items
                    item = item.Trim()
                    If String.IsNullOrEmpty(item) Then Continue For

                    If item.Contains(":") Then
                        Dim parts = item.Split(":"c)
                        If parts.Length = 2 Then
                            Dim p0, p1 As Integer
                            If Integer.TryParse(parts(0).Trim(), p0) AndAlso Integer.TryParse(parts(1).Trim(), p1) Then
                                Dim left As Integer = convertNegative(p0)
                                Dim right As Integer = convertNegative(p1)
                                ' A range with either end resolving below 1 is skipped whole; an
                                ' item with more than one colon is ignored. Upper bounds are not
                                ' checked here; `GetRows` clips them.
                                If left < 1 OrElse right < 1 Then Continue For
                                ' The endpoints are ordered before expansion, so "-1:-3" with 10
                                ' rows becomes 8 through 10, and a mixed range such as "2:-1"
                                ' becomes 2 through 10.
                                Dim first = Math.Min(left, right)
                                Dim last = Math.Max(left, right)
                                For idx = first To last
                                    result.Add(idx)
                                Next
                            End If
                        End If
                    Else
                        Dim raw As Integer
                        If Integer.TryParse(item, raw) Then
                            Dim resolved As Integer = convertNegative(raw)
                            If resolved >= 1 Then result.Add(resolved)
                        End If
                    End If
                Next
            End If

            Return result
        End Function

        ''' <summary>
        ''' 将已排序的行号列表合并为连续区段的二元组列表。
        ''' </summary>
        Private Function MergeContiguous(sorted As List(Of Integer)) As List(Of Integer())
            Dim segs As New List(Of Integer())
            ' The input must be in ascending order. Example: [1, 2, 2, 3, 5, 7, 8] becomes {1,3},
            ' {5,5}, {7,8}.
            If sorted.Count = 0 Then Return segs

            Dim curStart As Integer = sorted(0)
            Dim curEnd As Integer = sorted(0)

            For i As Integer = 1 To sorted.Count - 1
                ' A value equal to the current end is a duplicate and is skipped, so repeated rows
                ' never create empty or overlapping segments.
                If sorted(i) = curEnd Then Continue For
                If sorted(i) = curEnd + 1 Then
                    curEnd = sorted(i)
                Else
                    segs.Add({curStart, curEnd})
                    curStart = sorted(i)
                    curEnd = sorted(i)
                End If
            Next
            ' The run still open when the loop ends is always added, so a non-empty input yields
            ' at least one segment.
            segs.Add({curStart, curEnd})

            Return segs
        End Function

        ''' <summary>
        ''' 将已排序的列号列表合并为连续区段的二元组列表（保持顺序不排序）。
        ''' </summary>
        Private Function MergeContiguousPreserveOrder(cols As List(Of Integer)) As List(Of Integer())
            Dim segs As New List(Of Integer())
            ' The logic matches `MergeContiguous`, but the input is not required to be sorted.
            ' Example: [5, 6, 2, 3] gives {5,6} then {2,3}, and [3, 2] gives {3,3} then {2,2},
            ' because only a step of +1 extends a run.
            If cols.Count = 0 Then Return segs

            Dim curStart As Integer = cols(0)
            Dim curEnd As Integer = cols(0)

            For i As Integer = 1 To cols.Count - 1
                ' Duplicates collapse only when they are adjacent in the input.
                If cols(i) = curEnd Then Continue For
                If cols(i) = curEnd + 1 Then
                    curEnd = cols(i)
                Else
                    segs.Add({curStart, curEnd})
                    curStart = cols(i)
                    curEnd = cols(i)
                End If
            Next
            segs.Add({curStart, curEnd})

            Return segs
        End Function


        ''' <summary>
        ''' 选择行：接受 ':' 分隔的数组语法（行号计 1-based 形式，支持负索引）。默认为全部行。
        ''' 通过 COM Application.Union 合并选中行，避免了逐格逐格枚举的构建方式。
        ''' </summary>
        Public Function GetRows(Optional rowIndex As Object = 1, Optional wb As String = "", Optional sht As String = "") As RangeCOM Implements IRangeCOM.GetRows
            ' If binding to the workbook and sheet fails, the current instance itself is returned
            ' rather than an empty wrapper. With the default `rowIndex` of 1, only the range's
            ' first row is selected.
            If Not EnsureRange(wb, sht) Then Return Me

            Try
                ' Passing the range's row count lets negative indexes count back from the range's
                ' last row, not the sheet's.
                Dim rows = ParseRowIndexList(rowIndex, GetRowCount())
                If rows.Count = 0 Then Return New RangeCOM(Nothing)

                Dim rangeRow = GetRow()
                Dim rangeMaxRow = rangeRow + GetRowCount() - 1
                Dim rangeCol = GetColumn()
                Dim rangeMaxCol = rangeCol + GetColumnCount() - 1

                Dim startColLetter = ColumnIndexToLetter(rangeCol)
                Dim endColLetter = ColumnIndexToLetter(rangeMaxCol)

                ' Sorting is needed because `ParseRowIndexList` keeps input order, while
                ' `MergeContiguous` depends on ascending values.
                rows.Sort()
                Dim segments = MergeContiguous(rows)
                Dim rowAddressParts As New List(Of String)

                For Each seg In segments
                    ' Relative row numbers become sheet rows. Example: range B5:D20 (16 rows) with
                    ' "1:2,-1" gives rows [1, 2, 16], segments {1,2} and {16,16}, and the address
                    ' "B5:D6,B20:D20".
                    Dim absStart = rangeRow + seg(0) - 1
                    Dim absEnd = rangeRow + seg(1) - 1
                    ' Segments past the range's last row are dropped, and a segment that crosses
                    ' it is clipped. Example: "15:30" on 16 rows becomes B19:D20.
                    If absStart > rangeMaxRow Then Continue For
                    If absEnd > rangeMaxRow Then absEnd = rangeMaxRow
                    If absStart > absEnd Then Continue For
                    rowAddressParts.Add(startColLetter & absStart & ":" & endColLetter & absEnd)
                Next

                If rowAddressParts.Count = 0 Then Return New RangeCOM(Nothing)

                Dim addr As String = String.Join(",", rowAddressParts.ToArray())

                Dim ws = GetWorksheet()
                If ws Is Nothing Then Return New RangeCOM(Nothing)

                ' Excel's `Range` accepts address text only up to a limited length, so long
                ' multi-area addresses are built piece by piece with `Application.Union` instead.
                If addr.Length > 250 Then
                    Dim application = ws.Application
                    Dim unioned As Object = Nothing
                    For Each segStr In rowAddressParts
                        Dim segComObj = ws.Range(segStr)
                        ' The first segment seeds the union. After each later merge, both the
                        ' segment piece and the previous union are released, leaving only the
                        ' newest union alive.
                        If unioned Is Nothing Then
                            unioned = segComObj
                        Else
                            Dim oldUnioned = unioned
                            unioned = application.Union(unioned, segComObj)
                            ReleaseComObjectInternal(segComObj)
                            ReleaseComObjectInternal(oldUnioned)
                        End If
                    Next
                    ReleaseComObjectInternal(ws)
                    Return New RangeCOM(unioned)
                End If

                ' Short addresses resolve in a single `Range` call, which returns a multi-area
                ' range when the address has several parts.
                Dim comRange = ws.Range(addr)
                ReleaseComObjectInternal(ws)
                Return New RangeCOM(comRange)
            Catch ex As Exception
                Console.WriteLine("[RangeCOM.GetRows] 异常: " & ex.Message)
                Return New RangeCOM(Nothing)
            End Try
        End Function


    End Class
End Namespace
