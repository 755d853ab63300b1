' Reads chosen rows of a worksheet range as 2-D value arrays through late-bound COM, and turns the
' application's current selection into a range clipped to this one. ReadRowsByIndex sorts the
' wanted rows, merges them into spans and reads them in comma-joined address batches through
' FlushRowBatch. When the batches fail or return the wrong row total, it reads the whole range and
' picks the rows out instead. The selection helpers intersect each selection area with _range; the
' row variant builds a deferred RangeCOM holding only a row list once the count exceeds
' MIRROR_DEFER_THRESHOLD. Intermediate COM objects are passed to ReleaseComObjectInternal once the
' code is done with them.
Imports System.Runtime.InteropServices

Namespace RangeCOM
    Partial Public Class RangeCOM
        Implements IRangeCOM

        ''' <summary>
        ''' Puts this range's first row, narrowed to the result's columns when the result is
        ''' narrower, in front of the result through Application.Union. The result comes back
        ''' unchanged when no header is asked for, the result is empty, the result already starts at
        ''' or above this range's first row, no Application is reachable, or any step throws.
        ''' </summary>
        Private Function ApplyIncludeHeaderIfNeeded(result As RangeCOM, includeHeader As Boolean) As RangeCOM
            If Not includeHeader Then Return result
            If result Is Nothing OrElse result.IsEmptyRange() Then Return result
            Try
                Dim curStartRow As Integer = Me.GetRow()
                Dim resultStartRow As Integer = result.GetRow()
                ' Example: this range starts at row 5 and the result starts at row 5, so the
                ' header row is already inside the result.
                If resultStartRow <= curStartRow Then Return result
                Dim headerRange As RangeCOM = Me.GetRows(1, "", "")
                If headerRange Is Nothing OrElse headerRange.IsEmptyRange() Then Return result
                Dim colCount As Integer = Me.GetColumnCount()
                If result.GetColumnCount() < colCount Then
                    Dim cl As ListCOM.ListCOM = result.GetColumnList()
                    Dim startColIdx As Integer = Me.GetColumn()
                    Dim intersectCols As New List(Of String)
                    For Each c As Object In cl
                        ' Treats each column-list entry as an absolute column and turns it into a
                        ' 1-based position inside this range; e.g. this range starts at column 3
                        ' and the result holds column 5, so the header keeps column "3".
                        Dim colIdx As Integer = CInt(c) - startColIdx + 1
                        intersectCols.Add(CStr(colIdx))
                    Next
                    headerRange = headerRange.GetColumns(String.Join(",", intersectCols.ToArray()), "", "")
                End If
                Dim app As Object = Nothing
                If Not _range Is Nothing Then app = _range.Application
                If app Is Nothing Then Return result
                Dim unionObj As Object = app.Union(headerRange._range, result._range)
                ' Only the Application reference is released here; unionObj becomes owned by the
                ' new RangeCOM.
                ReleaseComObjectInternal(app)
                If Not unionObj Is Nothing Then
                    Return New RangeCOM(unionObj)
                End If
            Catch ex As Exception
                Console.WriteLine("[PickRange] includeHeader 扩展失败: " & ex.Message)
            End Try
            Return result
        End Function

        ' ===== 延迟求值 COM 链工具方法（30 行以上用） =====

        Private Function CreateDeferredRangeCOM(rowList As List(Of Integer), wb As String, sht As String) As RangeCOM
            ' The new object has no COM range. It keeps a copy of the row list, so later changes
            ' to the caller's list do not reach it, and it keeps wb/sht, which ReadRowsByIndex
            ' later passes to EnsureRange.
            Dim rc As New RangeCOM(Nothing)
            rc._deferredRows = New List(Of Integer)(rowList)
            rc._deferredWb = wb
            rc._deferredSht = sht
            Return rc
        End Function

        ''' <summary>
        ''' Returns a 1-based Object(rows, cols) array with one row per requested 1-based row
        ''' position, and sets colCount to its width. An empty or Nothing list gives Nothing with
        ''' colCount 0.
        ''' </summary>
        Private Function ReadRowsByIndex(rowList As List(Of Integer), ByRef colCount As Integer) As Array
            colCount = 0
            If rowList Is Nothing OrElse rowList.Count = 0 Then Return Nothing

            ' A sorted copy leaves the caller's list alone. Each span is used as a start/end pair,
            ' so spans [3,5] and [7,7] give expectedRows 4.
            Dim sorted As New List(Of Integer)(rowList)
            sorted.Sort()
            Dim ranges As List(Of Integer()) = MergeContiguous(sorted)
            Dim expectedRows As Integer = 0
            For Each r As Integer() In ranges
                expectedRows += r(1) - r(0) + 1
            Next

            Dim totalRowCount As Integer = Me.GetRowCount()
            ' Large requests, more than 10000 rows or more than half the range (e.g. 51 of 100
            ' rows), skip batching and fall through to the full read below.
            If rowList.Count > 10000 OrElse (totalRowCount > 0 AndAlso rowList.Count > totalRowCount * 0.5) Then
            Else
                Dim results As New List(Of Array)
                Dim parts As New List(Of String)
                Dim currentLen As Integer = 0
                Dim anyFailed As Boolean = False

                For Each r As Integer() In ranges
                    ' A single row becomes "7" and a span becomes "3:5".
                    Dim part As String = If(r(0) = r(1), CStr(r(0)), CStr(r(0)) & ":" & CStr(r(1)))
                    Dim add As Integer = part.Length + If(parts.Count > 0, 1, 0)
                    ' Keeps each joined address under about 240 characters. When the next part
                    ' would cross that limit, the gathered parts are read first. A failed batch is
                    ' retried one part at a time, and the first part that still fails stops all
                    ' batching.
                    If currentLen + add > 240 AndAlso parts.Count > 0 Then
                        Dim batch As New List(Of String)(parts)
                        If Not FlushRowBatch(batch, results, colCount) Then
                            For Each s As String In batch
                                Dim singleBatch As New List(Of String) From {s}
                                If Not FlushRowBatch(singleBatch, results, colCount) Then
                                    anyFailed = True
                                    Exit For
                                End If
                            Next
                        End If
                        ' Parts are cleared even after a failed flush. The part being handled then
                        ' starts the next batch.
                        parts.Clear() : currentLen = 0
                        If anyFailed Then Exit For
                    End If
                    parts.Add(part) : currentLen += add
                Next
                ' The leftover parts get the same batch-then-single-part retry.
                If Not anyFailed AndAlso parts.Count > 0 Then
                    Dim lastBatch As New List(Of String)(parts)
                    If Not FlushRowBatch(lastBatch, results, colCount) Then
                        For Each s As String In lastBatch
                            Dim singleBatch As New List(Of String) From {s}
                            If Not FlushRowBatch(singleBatch, results, colCount) Then
                                anyFailed = True
                                Exit For
                            End If
                        Next
                    End If
                    parts.Clear()
                End If

                Dim totalRows As Integer = 0
                For Each part As Array In results
                    totalRows += part.GetLength(0)
                Next
                ' Falls back to the full read when any part failed, nothing was read, or fewer or
                ' more rows came back than the spans cover. Only the count mismatch is logged.
                If anyFailed OrElse results.Count = 0 OrElse totalRows <> expectedRows Then
                    If Not anyFailed AndAlso results.Count > 0 Then
                        Console.WriteLine(String.Format("[ReadRowsByIndex] 完整性校验失败: 读取{0}行 ≠ 期望{1}行，退全量保底", totalRows, expectedRows))
                    End If
                Else
                    ' Rows land in ascending span order, not the caller's order. Width comes from
                    ' the first successful batch, and wider parts are cut to it by Math.Min.
                    Dim merged As Array = Array.CreateInstance(GetType(Object), New Integer() {totalRows, colCount}, New Integer() {1, 1})

                    Dim curRow As Integer = 1
                    For Each part As Array In results
                        ' Each part's own lower bounds are used, so copying works whatever base
                        ' the returned array has.
                        Dim pLB0 As Integer = part.GetLowerBound(0)
                        Dim pLB1 As Integer = part.GetLowerBound(1)
                        Dim pRows As Integer = part.GetLength(0)
                        Dim pCols As Integer = part.GetLength(1)
                        For pr As Integer = 0 To pRows - 1
                            For pc As Integer = 0 To Math.Min(pCols, colCount) - 1
                                merged.SetValue(part.GetValue(pLB0 + pr, pLB1 + pc), curRow, pc + 1)
                            Next
                            curRow += 1
                        Next
                    Next
                    Return merged
                End If
            End If

            Console.WriteLine(String.Format("[ReadRowsByIndex] {0}行走全量保底", rowList.Count))

            ' For a deferred object this binds _range from the stored workbook and sheet names.
            If Not EnsureRange(_deferredWb, _deferredSht) Then Return Nothing

            ' The deferred list is cleared around the read, so GetValue2 sees no row list on this
            ' object. Finally puts it back even if the read throws.
            Dim savedDeferred As List(Of Integer) = _deferredRows
            _deferredRows = Nothing

            Dim fullResult As Object
            Try
                fullResult = GetValue2(Nothing, False)
            Finally
                _deferredRows = savedDeferred
            End Try

            If TypeOf fullResult IsNot Array Then Return Nothing

            Dim fullArray As Array = DirectCast(fullResult, Array)
            If fullArray.Rank <> 2 Then Return Nothing

            ' colCount is overwritten with the full range width, replacing anything set by the
            ' batches.
            colCount = fullArray.GetLength(1)
            Dim lbR As Integer = fullArray.GetLowerBound(0)
            Dim lbC As Integer = fullArray.GetLowerBound(1)

            Dim merged2 As Array = Array.CreateInstance(GetType(Object), New Integer() {rowList.Count, colCount}, New Integer() {1, 1})
            For ri As Integer = 0 To rowList.Count - 1
                For ci As Integer = 0 To colCount - 1
                    ' Row position n maps to array row lbR + n - 1. Rows keep the caller's order
                    ' and duplicates are repeated. A position past the range makes GetValue throw.
                    merged2.SetValue(fullArray.GetValue(lbR + rowList(ri) - 1, lbC + ci), ri + 1, ci + 1)
                Next
            Next
            Return merged2
        End Function

        ''' <summary>
        ''' Joins the parts into one address such as "3:5,7", reads it through GetRows and
        ''' GetValue2, and appends the 2-D array. It returns False on no parts, an empty range, a
        ''' non-array or non-2-D value, or an exception, which is logged with the address.
        ''' </summary>
        Private Function FlushRowBatch(parts As List(Of String), resultParts As List(Of Array), ByRef colCount As Integer) As Boolean
            If parts Is Nothing OrElse parts.Count = 0 Then Return False
            Dim addr As String = String.Join(",", parts.ToArray())
            Try
                Dim rng As RangeCOM = Me.GetRows(addr, "", "")
                If rng.IsEmptyRange() Then Return False
                Dim val As Object = rng.GetValue2(Nothing, False)
                If TypeOf val IsNot Array Then Return False
                Dim arr As Array = DirectCast(val, Array)
                If arr.Rank <> 2 Then Return False
                ' Only the first successful batch sets the width; later batches do not change it.
                If colCount = 0 Then colCount = arr.GetLength(1)
                resultParts.Add(arr)
                Return True
            Catch ex As Exception
                Console.WriteLine(String.Format("[ReadRowsByIndex.FlushRowBatch] 批 '{0}' 读取失败: {1}", addr, ex.Message))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Intersects every area of Application.Selection with _range and unions the pieces into
        ''' one range. An empty RangeCOM comes back when there is no range, no selection, no
        ''' overlap, or an exception.
        ''' </summary>
        Private Function ResolveSelectionToRange() As RangeCOM
            If _range Is Nothing Then
                If Not EnsureRange() Then Return New RangeCOM(Nothing)
            End If
            Try
                Dim app As Object = _range.Application
                If app Is Nothing Then Return New RangeCOM(Nothing)
                Dim sel As Object = app.Selection
                If sel Is Nothing Then
                    ReleaseComObjectInternal(app)
                    Return New RangeCOM(Nothing)
                End If
                Dim areas As Object = sel.Areas
                Dim areaCount As Integer = areas.Count
                Dim validAreas As New List(Of Object)
                For ai As Integer = 1 To areaCount
                    Dim area As Object = areas.Item(ai)
                    Dim intxRange As Object = Nothing
                    Try
                        ' Intersect gives Nothing for an area outside this range, and a COM error
                        ' is swallowed the same way, so that area is just skipped.
                        intxRange = app.Intersect(_range, area)
                    Catch
                    End Try
                    ReleaseComObjectInternal(area)
                    If Not intxRange Is Nothing Then validAreas.Add(intxRange)
                Next
                ReleaseComObjectInternal(areas)
                ReleaseComObjectInternal(sel)
                ReleaseComObjectInternal(app)
                If validAreas.Count = 0 Then Return New RangeCOM(Nothing)
                If validAreas.Count = 1 Then Return New RangeCOM(validAreas(0))
                Dim accumulated As Object = validAreas(0)
                For di As Integer = 1 To validAreas.Count - 1
                    Dim union As Object = Nothing
                    Try
                        Dim ap As Object = _range.Application
                        ' Unions pairwise into accumulated. On success the old accumulated object
                        ' is released. On failure the area is released and dropped, so the result
                        ' can cover fewer areas than the selection.
                        union = ap.Union(accumulated, validAreas(di))
                        ReleaseComObjectInternal(ap)
                    Catch
                    End Try
                    If Not union Is Nothing Then
                        ReleaseComObjectInternal(accumulated)
                        accumulated = union
                    Else
                        ReleaseComObjectInternal(validAreas(di))
                    End If
                Next
                Return New RangeCOM(accumulated)
            Catch ex As Exception
                Console.WriteLine("[PickRange.selection] 异常: " & ex.Message)
                Return New RangeCOM(Nothing)
            End Try
        End Function

        ''' <summary>
        ''' Turns the selection's row extent into row positions relative to this range, ignoring
        ''' columns. Example: this range covers rows 10–20 and an area covers rows 8–12, so it adds
        ''' 1, 2, 3.
        ''' </summary>
        Private Function ResolveSelectionRowsToRange() As RangeCOM
            If _range Is Nothing AndAlso Not EnsureRange() Then Return New RangeCOM(Nothing)
            Try
                Dim app As Object = _range.Application
                If app Is Nothing Then Return New RangeCOM(Nothing)
                Dim sel As Object = app.Selection
                ReleaseComObjectInternal(app)
                If sel Is Nothing Then Return New RangeCOM(Nothing)
                ' GetRow and GetRowCount give this range's absolute first and last rows for
                ' clipping.
                Dim curStartRow As Integer = GetRow()
                Dim curEndRow As Integer = curStartRow + GetRowCount() - 1
                Dim areas As Object = sel.Areas
                Dim areaCount As Integer = areas.Count
                Dim nums As New List(Of Integer)
                For ai As Integer = 1 To areaCount
                    Dim area As Object = areas.Item(ai)
                    Dim aRow As Integer = area.Row
                    Dim aRows As Object = area.Rows
                    Dim aCount As Integer = aRows.Count
                    ReleaseComObjectInternal(aRows)
                    ReleaseComObjectInternal(area)
                    Dim aEndRow As Integer = aRow + aCount - 1
                    Dim intersectStart As Integer = Math.Max(aRow, curStartRow)
                    Dim intersectEnd As Integer = Math.Min(aEndRow, curEndRow)
                    ' When an area lies outside this range, intersectStart exceeds intersectEnd
                    ' and nothing is added. Overlapping areas add the same position more than
                    ' once.
                    For row As Integer = intersectStart To intersectEnd
                        nums.Add(row - curStartRow + 1)
                    Next
                Next
                ReleaseComObjectInternal(areas)
                ReleaseComObjectInternal(sel)
                If nums.Count = 0 Then Return New RangeCOM(Nothing)

                ' Above the threshold, a deferred object with empty workbook and sheet names is
                ' returned instead of a long address. Below it, each row is listed singly, e.g.
                ' "1,2,3", for GetRows.
                If nums.Count > MIRROR_DEFER_THRESHOLD Then
                    Console.WriteLine(String.Format("[PickRange] 选择行 生成 {0} 个不连续行，超阈值30，返回镜像（延迟求值）", nums.Count))
                    Return CreateDeferredRangeCOM(nums, "", "")
                Else
                    Dim addresses As New List(Of String)
                    For Each n As Integer In nums
                        addresses.Add(CStr(n))
                    Next
                    Return GetRows(String.Join(",", addresses.ToArray()), "", "")
                End If
            Catch ex As Exception
                Console.WriteLine("[PickRange.选择行] 异常: " & ex.Message)
                Return New RangeCOM(Nothing)
            End Try
        End Function

    End Class
End Namespace
