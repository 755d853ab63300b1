' Turns matched cell positions into a single Excel Range or a list result, parses row
' specifications, reports the wrapped range's origin and address, casts picked data, reads
' scattered row blocks in one pass, and releases COM references. BuildUnionResult tries to merge
' matches into one Range through Application.Union. It falls back to BuildRangeListResult when
' there are too many matches, when Application cannot be reached, or on any exception.
' ReadSegmentsFast resolves a sheet, reads each {firstRow, lastRow} block via Range.Value2, and
' stitches the blocks into one 1-based 2D array. COM objects taken along the way go through
' ReleaseComObjectInternal, and Dispose releases the wrapped _range.
Imports System.Runtime.InteropServices

Imports Newtonsoft.Json

Imports VelreDex.ArrayCOM
Imports VelreDex.DataFrameCOM
Imports VelreDex.WorksheetFunctionCOM.Core


Namespace RangeCOM
    Partial Public Class RangeCOM
        Implements IRangeCOM

        ''' <summary>
        ''' 将匹配到的单元格位置依次用 Application.Union(…) 合并为一个 Range 返回。
        ''' 数量超过阈值、无法获取 Application 或出现异常时降级为 range 模式。
        ''' </summary>
        Private Function BuildUnionResult(matchPositions As List(Of Integer()), baseRange As Object) As Object
            ' An empty match list yields a RangeCOM wrapping Nothing rather than a fallback list.
            If matchPositions.Count = 0 Then
                Return New RangeCOM(Nothing)
            End If
            ' 数量超过阈值时降级为 range 模式（避免 N 次 Union COM 调用耗时过长）
            Const MAX_UNION_COUNT As Integer = 500
            ' For example, 501 matches skip Union entirely and go to BuildRangeListResult, while
            ' 500 matches are still unioned.
            If matchPositions.Count > MAX_UNION_COUNT Then
                Console.WriteLine($"[RangeCOM.FindCells] union 模式匹配 {matchPositions.Count} 个，超过 {MAX_UNION_COUNT} 阈值，自动降级为 range 模式")
                Return BuildRangeListResult(matchPositions, baseRange)
            End If
            Try
                Dim ws As Object = baseRange.Worksheet
                ' 通过 Worksheet 获取 Application 实例，调用其 Union 方法
                Dim xlApp As Object = Nothing
                ' A failure to reach Application is swallowed, so xlApp stays Nothing and the loop
                ' takes the fallback branch at the second match.
                Try
                    xlApp = ws.Application
                Catch
                End Try

                Dim unionRange As Object = Nothing
                ' Each position is used as (row, column) relative to the worksheet, because it is
                ' passed straight to ws.Cells.
                For Each pos As Integer() In matchPositions
                    Dim cell As Object = ws.Cells(pos(0), pos(1))
                    ' The first cell seeds the union, so a single match needs no Union call and no
                    ' Application, and the fallback branch can only trigger from the second match
                    ' onward.
                    If unionRange Is Nothing Then
                        unionRange = cell
                    ElseIf xlApp IsNot Nothing Then
                        ' Union returns a new Range covering both arguments, and the merged cell's
                        ' own reference is released right after.
                        unionRange = xlApp.Union(unionRange, cell)
                        ReleaseComObjectInternal(cell)
                    Else
                        ' 无法获取 app 时，释放所有已分配资源后降级为 range 模式
                        ReleaseComObjectInternal(cell)
                        Try : ReleaseComObjectInternal(unionRange) : Catch : End Try
                        Try : ReleaseComObjectInternal(ws) : Catch : End Try
                        Console.WriteLine("[RangeCOM.FindCells] union 模式无法获取 Application，降级为 range 模式")
                        Return BuildRangeListResult(matchPositions, baseRange)
                    End If
                Next
                ' Only ws and xlApp are released here; unionRange is handed to the new RangeCOM as
                ' its wrapped range.
                Try : ReleaseComObjectInternal(ws) : Catch : End Try
                If xlApp IsNot Nothing Then
                    Try : ReleaseComObjectInternal(xlApp) : Catch : End Try
                End If
                Return New RangeCOM(unionRange)
            Catch ex As Exception
                Console.WriteLine($"[RangeCOM.FindCells] union 异常: {ex.Message}，降级为 range 模式")
                Return BuildRangeListResult(matchPositions, baseRange)
            End Try
        End Function

        ' 添加一个共享的匹配逻辑方法
        Private Shared Function IsCellMatch(cellValue As Object, what As String, matchMode As String, ignoreCase As Boolean) As Boolean
            ' The shared comparer takes its arguments as (value, mode, what, ignoreCase), an order
            ' that differs from this method's parameter order.
            Return DataFrameCOM.DataFrameCOM.CompareValuesShared(cellValue, matchMode, what, ignoreCase)
        End Function

        ' 快速匹配：运算符已预先规范化
        Private Shared Function IsCellMatchFast(cellValue As Object, what As String, normalizedOp As String, ignoreCase As Boolean) As Boolean
            ' Same delegation, but for an operator already normalized by the caller, so
            ' normalization is not repeated per cell.
            Return DataFrameCOM.DataFrameCOM.CompareValuesSharedNormalized(cellValue, normalizedOp, what, ignoreCase)
        End Function

        ' 支持单个行号/列号
        Private Shared Function ParseRowSpec(rowRef As Object, totalRows As Integer) As List(Of Integer)
            ' Returns 1-based row numbers, with negatives counting from the end: with totalRows
            ' 10, -1 gives 10 and -3 gives 8, and 0 is dropped. Results are not bounds-checked
            ' against totalRows, deduplicated or sorted.
            Dim result As New List(Of Integer)
            If rowRef Is Nothing OrElse totalRows <= 0 Then Return result
            ' Only Int16, Int32 and Int64 take this branch. Other numbers fall through to string
            ' parsing, so a Double 3 gives row 3 but 2.5 gives nothing.
            If TypeOf rowRef Is Int32 OrElse TypeOf rowRef Is Int64 OrElse TypeOf rowRef Is Int16 Then ' 整数行
                Dim num As Integer = CInt(rowRef)
                If num > 0 Then
                    result.Add(num)
                ElseIf num < 0 Then
                    result.Add(totalRows + num + 1)
                End If
                Return result
            End If

            ' Arrays and ListCOM recurse element by element, so numbers, strings and nested arrays
            ' can be mixed, and element order is kept in the result.
            If TypeOf rowRef Is Array Then  ' 数组
                Dim arr As Array = CType(rowRef, Array)
                For i As Integer = 0 To arr.Length - 1
                    result.AddRange(ParseRowSpec(arr.GetValue(i), totalRows))
                Next
                Return result
            End If

            If TypeOf rowRef Is ListCOM.ListCOM Then ' ListCOM
                Dim list As ListCOM.ListCOM = CType(rowRef, ListCOM.ListCOM)
                ' ListCOM is indexed here from 1 to Count.
                For i As Integer = 1 To list.Count
                    result.AddRange(ParseRowSpec(list(i), totalRows))
                Next
                Return result
            End If

            Dim s As String = ""
            Try
                ' If ToString fails, or the trimmed text is empty, the result is an empty list.
                s = rowRef.ToString().Trim()
            Catch
                Return result
            End Try
            If String.IsNullOrEmpty(s) Then Return result

            ' 逗号分隔
            If s.Contains(",") Then
                ' Commas are checked before colons, so "1:3,7" splits into "1:3" and "7" and gives
                ' 1, 2, 3, 7.
                Dim parts() As String = s.Split(","c)
                For Each part As String In parts
                    result.AddRange(ParseRowSpec(part.Trim(), totalRows))
                Next
                Return result
            End If
            ' A range needs exactly two parts, each parsed recursively, so negatives work: with
            ' totalRows 10, "-3:-1" gives 8, 9, 10. "5:2" is swapped to 2..5, and "1:2:3" or an
            ' unparsable end gives nothing.
            If s.Contains(":") Then
                Dim parts() As String = s.Split(":"c)
                If parts.Length = 2 Then
                    Dim r1 = ParseRowSpec(parts(0).Trim(), totalRows)
                    Dim r2 = ParseRowSpec(parts(1).Trim(), totalRows)
                    If r1.Count > 0 AndAlso r2.Count > 0 Then
                        ' Only the first number produced by each end is used as the bound.
                        Dim start As Integer = r1(0)
                        Dim finish As Integer = r2(0)
                        If start > finish Then Dim t = start : start = finish : finish = t
                        For i As Integer = start To finish
                            result.Add(i)
                        Next
                    End If
                End If
                Return result
            End If

            Dim val As Integer
            ' Text that is not an integer, such as "A", leaves the list empty.
            If Integer.TryParse(s, val) Then
                If val > 0 Then
                    result.Add(val)
                ElseIf val < 0 Then
                    result.Add(totalRows + val + 1)
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Falls back to row 1 when no range can be obtained or Row cannot be read, so callers
        ''' still get a 1-based origin.
        ''' </summary>
        Private Function GetRangeFirstRow() As Integer
            If _range Is Nothing Then
                If Not EnsureRange() Then
                    Return 1
                End If
            End If

            Try
                Return CInt(_range.Row)
            Catch
                Return 1
            End Try
        End Function

        ''' <summary>
        ''' Falls back to column 1 under the same conditions as the row lookup.
        ''' </summary>
        Private Function GetRangeFirstColumn() As Integer
            If _range Is Nothing Then
                If Not EnsureRange() Then
                    Return 1
                End If
            End If

            Try
                Return CInt(_range.Column)
            Catch
                Return 1
            End Try
        End Function

        ''' <summary>
        ''' Address(False, False) gives the relative form without dollar signs, such as "B2:D5";
        ''' failure gives an empty string.
        ''' </summary>
        Private Function GetRangeAddress() As String
            If _range Is Nothing Then
                If Not EnsureRange() Then
                    Return ""
                End If
            End If

            Try
                Return CStr(_range.Address(False, False))
            Catch
                Return ""
            End Try
        End Function

        ' Cast：将 Pick 取出的数据交给 ArrayCOM.Cast 转换
        Public Function Cast(Optional to_ As String = "1d", Optional spec_ As String = "", Optional arg As Object = Nothing, Optional base_ As Integer = 0, Optional wb As String = "", Optional sht As String = "", Optional includeHeader As Boolean = False, Optional addRowIndex As Boolean = False) As Object Implements IRangeCOM.Cast
            Try
                ' Pick is called with fixed values for its trailing options; what those options
                ' mean is defined by Pick.
                Dim result = Pick(spec_, arg, wb, sht, includeHeader, addRowIndex, False, Nothing, "same", "", Nothing)
                ' Both Nothing and DBNull count as an empty pick.
                If result Is Nothing OrElse IsDBNull(result) Then
                    ' 空段：显式返回空数组，避免非 COM 客户端收到 DBNull
                    Return New Object() {}
                End If
                ' 直接用已取出的数据调用 ArrayCOM.Cast，避免再次调用 Pick 重读 Excel
                Dim tempCast As New ArrayCOM.ArrayCOM()
                Return tempCast.Cast(result, to_, "", base_, Nothing)
            Catch ex As Exception
                ' Any error, including one from Pick, is rethrown as a plain Exception carrying
                ' only the message, so the original type and stack are lost.
                Throw New Exception($"RangeCOM.Cast error: {ex.Message}")
            End Try
        End Function

        ''' <summary>
        ''' 将筛选后的行号列表压缩为连续段，逐段调用 Excel Range.Value2，返回每段的二维数组。
        ''' 每次 COM 调用只处理连续行，互不依赖，避免非连续行号的索引偏差。
        ''' </summary>
        ''' <param name="wb">工作簿名称</param>
        ''' <param name="sht">工作表名称</param>
        ''' <param name="rowSegments">连续行范围列表，每段为 {firstRow, lastRow}（绝对行号）</param>
        ''' <param name="colFirst">绝对列号第一列（如 1）</param>
        ''' <param name="colLast">绝对列号最后一列（如 1）</param>
        ''' <returns>二维数组（行=绝对行号顺序，列=colFirst..colLast），与 rowSegments 中绝对行号一一对应；失败返回 Nothing</returns>
        Friend Function ReadSegmentsFast(wb As String, sht As String, rowSegments As List(Of Integer()), colFirst As Integer, colLast As Integer) As Array
            ' Null or empty segment lists return Nothing, the same as a failed read.
            If rowSegments Is Nothing OrElse rowSegments.Count = 0 Then Return Nothing
            Dim wsRef = ResolveSheet("excel", wb, sht)
            If wsRef Is Nothing Then Return Nothing
            Dim rangeRef As Object = Nothing
            Try
                ' Column letters and segment rows form A1 addresses, e.g. columns 1 and 3 with
                ' segment {5, 9} give "A5:C9".
                Dim cFirst As String = ColumnIndexToLetter(colFirst)
                Dim cLast As String = ColumnIndexToLetter(colLast)
                ' 读第一段，用它的列数作为结果数组的列数
                Dim firstSeg = rowSegments(0)
                rangeRef = wsRef.Range(cFirst & firstSeg(0) & ":" & cLast & firstSeg(1))
                Dim firstVal = rangeRef.Value2
                ReleaseComObjectInternal(rangeRef)
                rangeRef = Nothing
                Dim i_ As Integer = 1  ' 列数（在循环前已知，用于预分配 segArrays）
                ' The column count comes from the first segment; a scalar first value, as from a
                ' single-cell range, counts as one column.
                If TypeOf firstVal Is Array Then i_ = DirectCast(firstVal, Array).GetLength(1)
                Dim firstArr As Array = Nothing
                If TypeOf firstVal Is Array Then
                    firstArr = DirectCast(firstVal, Array)
                End If
                ' 逐段读取（首段不是数组时从第一段重新读取）
                Dim segArrays As New List(Of Array)
                If firstArr IsNot Nothing Then segArrays.Add(firstArr)
                ' If the first segment was not an array, the loop starts at segment 0 so it is
                ' re-read and handled by the empty or scalar branches; otherwise it starts at 1.
                For si As Integer = If(firstArr Is Nothing, 0, 1) To rowSegments.Count - 1
                    Dim seg = rowSegments(si)
                    rangeRef = wsRef.Range(cFirst & seg(0) & ":" & cLast & seg(1))
                    Dim val = rangeRef.Value2
                    ReleaseComObjectInternal(rangeRef)
                    rangeRef = Nothing
                    ' A Nothing value becomes an empty block sized by segment height and i_, so it
                    ' still contributes the expected row count.
                    If val Is Nothing Then
                        Dim emptyArr As Array = Array.CreateInstance(GetType(Object), {seg(1) - seg(0) + 1, i_}, {1, 1})
                        segArrays.Add(emptyArr)
                    ElseIf Not TypeOf val Is Array Then
                        Dim [single] As Array = Array.CreateInstance(GetType(Object), {1, 1}, {1, 1})
                        [single].SetValue(If(val Is DBNull.Value, Nothing, val), 1, 1)
                        segArrays.Add([single])
                    Else
                        segArrays.Add(CType(val, Array))
                    End If
                Next
                ' 计算行数是否一致，不一致则视为不完整数据，返回 Nothing
                Dim totalRowsExpected As Integer = 0
                ' For example, segments {2, 4} and {7, 7} expect 3 + 1 = 4 rows; any mismatch with
                ' the rows actually read returns Nothing.
                For Each seg2 In rowSegments
                    totalRowsExpected += seg2(1) - seg2(0) + 1
                Next
                Dim totalRowsActual As Integer = 0
                For Each arr2 In segArrays
                    totalRowsActual += arr2.GetLength(0)
                Next
                If totalRowsActual <> totalRowsExpected Then
                    Console.WriteLine($"[ReadSegmentsFast] 完整性校验失败: {totalRowsActual}≠{totalRowsExpected}，返回 Nothing")
                    Return Nothing
                End If
                ' The result is 1-based in both dimensions, like the arrays Value2 returns.
                Dim result As Array = Array.CreateInstance(GetType(Object), {totalRowsActual, i_}, {1, 1})
                Dim rowPtr As Integer = 1
                For Each arr2 In segArrays
                    ' Lower bounds are read per array, so Excel's arrays and the ones created
                    ' above copy correctly whatever their base.
                    Dim base0 = arr2.GetLowerBound(0)
                    Dim base1 = arr2.GetLowerBound(1)
                    Dim segRows = arr2.GetLength(0)
                    Dim segCols = arr2.GetLength(1)
                    ' 按实际列数与目标列数中的较小值写入，多余列自然丢弃
                    Dim writeCols = Math.Min(segCols, i_)
                    ' Segments narrower than i_ leave their remaining result cells as Nothing.
                    For r = 0 To segRows - 1
                        For c2 = 0 To writeCols - 1
                            result.SetValue(arr2.GetValue(base0 + r, base1 + c2), rowPtr, c2 + 1)
                        Next
                        rowPtr += 1
                    Next
                Next
                Return result
            Catch ex As Exception
                Console.WriteLine($"[ReadSegmentsFast] 异常: {ex.Message}")
                Return Nothing
            Finally
                ' This runs on every exit path; rangeRef is set to Nothing after each normal
                ' release, so it is not released twice.
                If rangeRef IsNot Nothing Then ReleaseComObjectInternal(rangeRef)
                If wsRef IsNot Nothing Then ReleaseComObjectInternal(wsRef)
            End Try
        End Function

        ''' <summary>
        ''' Errors from ReleaseComObject, such as when obj is not a COM object, are swallowed.
        ''' </summary>
        Private Sub ReleaseComObjectInternal(obj As Object)
            If obj Is Nothing Then Return
            Try
                System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' A second call does nothing, because _range is cleared after the first release.
        ''' </summary>
        Public Sub Dispose() Implements IRangeCOM.Dispose
            If _range IsNot Nothing Then
                Try
                    ReleaseComObjectInternal(_range)
                Catch ex As Exception
                    Console.WriteLine($"[RangeCOM.Dispose] ReleaseComObject 异常: {ex.Message}")
                End Try
                _range = Nothing
            End If
        End Sub

        Public Class SearchSpecInfo
            Public IsRowSearch As Boolean
            Public AxisSpec As String
            Public WholeShift As Integer
            Public SingleMode As Boolean
            Public SingleDR As Integer
            Public SingleDC As Integer
        End Class

        ' 条件：(列索引, 运算符, 值, 是否 Not)
        Private Class FilterCondition
            Public ColIndex As Integer
            Public Op As String
            Public Value As Object
            Public TakeNot As Boolean
        End Class
    End Class
End Namespace
