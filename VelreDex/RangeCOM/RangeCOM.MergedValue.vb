' Reads the wrapped Excel range (_range) into a single two-dimensional Object array, even when the
' selection spans several separate areas. GetMergedValue is the core: it returns a single cell as
' a scalar and reads a single area in one call, falling back to ReadRangeByColumns when that is
' too large or fails. For several areas it either stacks them or arranges them in bands by start
' row, caching results through BuildCacheKey, TryGetCachedValue and SetCachedValue.
' GetMergedValueByColumns and GetMergedValueByColumnsSingle pick chosen columns out of that same
' layout into a 0-based array. Every COM object fetched along the way is passed to
' ReleaseComObjectInternal.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace RangeCOM
Partial Public Class RangeCOM
    Implements IRangeCOM

#Region "私有字段"

    ' ★ Object类型
#Region "常用值"

    ' 大范围值缓存阈值（单元格数<此值时不缓存，以节省内存）
#End Region

#End Region

#Region "常用值"
    ''' <summary>
    ''' Results are 1-based Object arrays with DBNull turned into Nothing, except for a one-cell
    ''' range, which yields a bare scalar, so callers must handle both an array and a non-array.
    ''' </summary>
    Private Function GetMergedValue(Optional useValue2 As Boolean = False) As Object
        '                                                                                           MergedRange | GetMergedValue
        '【功能】获取合并单元格的值
        '【自定义】支持包含：单一区域、多个不连续区域、不同行列数的复合区域
        '【参数】
        ' useValue2       - True=Value2,False=Value（格式显示）
        '【返回】合并后的二维数组；调用异常返回Nothing

        ' ── 空值保护 ──────────────────────────────────────────────────────────
        If _range Is Nothing AndAlso Not EnsureRange() Then Return Nothing

        ' ── 快速路径：单单元格 ───────────────────────────────────────────────
        Try
            ' A one-cell range is read directly, before any cache lookup or area counting. If
            ' Count or Value2 throws, the error is swallowed and the general path runs instead.
            If Convert.ToInt32(_range.Count) = 1 Then
                Dim c As Object = _range.Value2
                If c Is DBNull.Value Then Return Nothing
                Return c
            End If
        Catch ' COM调用可能失败，继续走通用逻辑
        End Try

        ' Zero or one area goes down the single-block path. Several areas are joined further
        ' below.
        Dim areaCount As Integer = GetAreaCount()

        If areaCount <= 1 Then

            Dim rowCount As Integer = 0
            Dim colCount As Integer = 0

            ' The row and column counts size the cache decision and the column-by-column fallback.
            ' If reading them throws, both stay 0, so totalCells is 0, which disables both caching
            ' and the fallback.
            Try
                Dim rowsObj As Object = _range.Rows
                Dim colsObj As Object = _range.Columns
                rowCount = CInt(rowsObj.Count)
                colCount = CInt(colsObj.Count)
                Try
                    ReleaseComObjectInternal(colsObj)
                Catch
                End Try
                Try
                    ReleaseComObjectInternal(rowsObj)
                Catch
                End Try
            Catch ' COM对象获取行列数失败，rowCount/colCount 保持0
            End Try
            ' Both counts are widened to Long before multiplying, so a full-sheet selection cannot
            ' overflow Integer.
            Dim totalCells As Long = If(rowCount > 0 AndAlso colCount > 0,
                                             Convert.ToInt64(rowCount) * Convert.ToInt64(colCount), 0L)

            ' Small ranges get no key and skip the cache lookup. Only blocks of at least
            ' VAL_CACHE_MIN_CELLS cells are looked up here.
            Dim cacheKey As String = If(totalCells >= VAL_CACHE_MIN_CELLS,
                                        BuildCacheKey("mv", useValue2), "")
            If cacheKey <> "" Then
                Dim cachedV As Object = TryGetCachedValue(cacheKey)
                If cachedV IsNot Nothing Then Return cachedV  '返回的二维数组
            End If

            Dim va As Object = Nothing '合并后的二维数组
            ' Above this fixed cell count the single read is not even tried, and va stays Nothing
            ' so the column-by-column path below takes over.
            If totalCells <= 14410464 Then
                Try
                    If useValue2 Then
                        va = _range.Value2
                    Else
                        va = _range.Value
                    End If
                Catch ex As Exception
                    ' 单次读取失败（行列全选等极大范围）
                    Console.WriteLine($"[GetMergedValue] 单次读取失败({rowCount}行×{colCount}列={totalCells}格): {ex.Message}")
                End Try
            End If

            ' 单次读取失败或totalCells>阈值时，降级为逐列读取
            If va Is Nothing AndAlso totalCells > 0 Then
                ' Reached when the single read threw or was skipped, and also when it returned
                ' Nothing. Each column is then read on its own, and the result can still be
                ' Nothing if any column read fails.
                Console.WriteLine($"[GetMergedValue] 降级按列读取：{rowCount}行×{colCount}列={totalCells}格")
                va = ReadRangeByColumns(_range, useValue2, rowCount, colCount)
            End If
            ' The result is stored under the key computed above, including a Nothing result from a
            ' failed read.
            SetCachedValue(cacheKey, va)
            Return va
        End If

        ' Multi-area results always go through the cache, whatever their size.
        Dim cacheKeyM As String = BuildCacheKey("mv", useValue2)
        Dim cachedM As Object = TryGetCachedValue(cacheKeyM)
        If cachedM IsNot Nothing Then Return cachedM  '返回的二维数组

        ' The Areas collection is held for the whole merge and released in the Finally block,
        ' including on early returns.
        Dim areas As Object = _range.Areas
        Try
            Dim areaData As New List(Of Array)
            Dim areaPositions As New List(Of Integer())
            Dim areaRows As New List(Of Integer)

            ' ── 第一步：收集所有区域 ──────────────────────────────────
            For areaIndex As Integer = 1 To areaCount
                ' For each area this records its column span, its first sheet row and its values.
                ' Each area object is released right after it is read.
                Dim currentRange As Object = areas.Item(areaIndex)
                Dim currentStartCol As Integer = currentRange.Column
                Dim currentStartRow As Integer = currentRange.Row
                Dim currentColumns As Object = currentRange.Columns
                Dim currentColumnCount As Integer = currentColumns.Count
                ReleaseComObjectInternal(currentColumns)
                ' Stores the area's first and last sheet columns, e.g. an area C5:E7 has Column 3
                ' and 3 columns, giving {3, 5}.
                areaPositions.Add(New Integer() {currentStartCol, currentStartCol + currentColumnCount - 1})
                Dim areaArray As Object = Nothing
                If useValue2 Then
                    areaArray = currentRange.Value2
                Else
                    areaArray = currentRange.Value
                End If
                ReleaseComObjectInternal(currentRange)

                ' An area whose read returns Nothing adds no data or row entry, but its column
                ' span was already added. The lists can therefore differ in length, which the
                ' check below treats as non-simple.
                If areaArray IsNot Nothing Then
                    If Not TypeOf areaArray Is Array Then
                        Dim singleCellArray As Array = Array.CreateInstance(GetType(Object), {1, 1}, {1, 1})
                        singleCellArray.SetValue(If(areaArray Is DBNull.Value, Nothing, areaArray), 1, 1)
                        areaData.Add(singleCellArray)
                        areaRows.Add(currentStartRow)
                    Else
                        areaData.Add(CType(areaArray, Array))
                        areaRows.Add(currentStartRow)
                    End If
                End If
            Next

            ' Returns Nothing when no area produced any values.
            If areaData.Count = 0 Then Return Nothing

            ' ── 判断是否为简单区域 ────────────────────────────────────
            Dim isSimple As Boolean = True
            ' Simple means every area covers exactly the same sheet columns as the first one, so
            ' the areas can be stacked one under another.
            If areaPositions.Count > 0 Then
                Dim firstStartCol As Integer = areaPositions(0)(0)
                Dim firstEndCol As Integer = areaPositions(0)(1)

                For i As Integer = 1 To areaPositions.Count - 1
                    ' If an area's values were missing, positions and data no longer line up index
                    ' for index, so the stacking shortcut is abandoned.
                    If areaPositions.Count <> areaData.Count Then
                        isSimple = False
                        Exit For
                    End If
                    If areaPositions(i)(0) <> firstStartCol OrElse areaPositions(i)(1) <> firstEndCol Then
                        isSimple = False
                        Exit For
                    End If
                Next
            Else
                isSimple = False
            End If

            ' ── 简单情况：垂直堆叠 ────────────────────────────────────
            If isSimple Then
                ' Stacks areas in the order Excel lists them, not sorted by row. E.g. A1:C2 and
                ' A5:C7 give a 5×3 array, with the rows between them dropped.
                Dim totalRows As Integer = 0
                Dim maxColumns As Integer = areaData(0).GetLength(1)

                For Each arr In areaData
                    totalRows += arr.GetLength(0)
                    If arr.GetLength(1) > maxColumns Then maxColumns = arr.GetLength(1)
                Next

                Dim mergedArray As Array = Array.CreateInstance(
                    GetType(Object), {totalRows, maxColumns}, {1, 1}
                )

                Dim currentRow As Integer = 0
                For Each areaArr In areaData
                    Dim rowCount As Integer = areaArr.GetLength(0)
                    Dim colCount As Integer = areaArr.GetLength(1)
                    Dim arrLowerBoundR As Integer = areaArr.GetLowerBound(0)
                    Dim arrLowerBoundC As Integer = areaArr.GetLowerBound(1)

                    For i As Integer = 0 To rowCount - 1
                        For j As Integer = 0 To colCount - 1
                            Dim cellVal = areaArr.GetValue(arrLowerBoundR + i, arrLowerBoundC + j)
                            ' Source arrays may start at any lower bound, so indices are offset
                            ' from GetLowerBound. The destination row is 1-based and counts rows
                            ' already written by earlier areas.
                            mergedArray.SetValue(If(cellVal Is DBNull.Value, Nothing, cellVal), 1 + currentRow + i, j + 1)
                        Next
                    Next

                    currentRow += rowCount
                Next

                SetCachedValue(cacheKeyM, mergedArray)
                Return mergedArray
            End If

            ' ── 复杂情况：按列行列定位 ─────────────────────────────────
            Dim uniqueShapes As New Dictionary(Of String, List(Of Array))
            ' Complex case: areas are grouped into bands keyed by "rowCount|startRow". Areas with
            ' the same height starting on the same sheet row sit side by side in one band, in area
            ' order.
            Dim shapeKeys As New List(Of String)
            Dim shapeRowCounts As New Dictionary(Of String, Integer)
            Dim shapeStartRows As New Dictionary(Of String, Integer)

            For i As Integer = 0 To areaData.Count - 1
                Dim arr As Array = areaData(i)
                Dim rowCount As Integer = arr.GetLength(0)
                Dim startRow As Integer = areaRows(i)

                ' E.g. A1:B3 and D1:D3 both give "3|1" and share a band 3 rows × 3 columns wide.
                ' F5:F6 gives "2|5", a separate band.
                Dim shapeKey As String = rowCount & "|" & startRow
                If Not uniqueShapes.ContainsKey(shapeKey) Then
                    uniqueShapes(shapeKey) = New List(Of Array)
                    shapeKeys.Add(shapeKey)
                    shapeRowCounts(shapeKey) = rowCount
                    shapeStartRows(shapeKey) = startRow
                End If
                uniqueShapes(shapeKey).Add(arr)
            Next

            ' Bands are placed top to bottom by their first sheet row. Their heights are summed,
            ' with no blank rows for gaps between them.
            shapeKeys.Sort(Function(x, y) shapeStartRows(x).CompareTo(shapeStartRows(y)))

            Dim totalMergedRows As Integer = 0
            Dim totalMergedCols As Integer = 0

            ' The merged width is the widest band. In the example, bands of width 3 and 1 give 3
            ' columns, and the narrower band's extra cells stay Nothing.
            For Each shapeKey In shapeKeys
                Dim rowCount As Integer = shapeRowCounts(shapeKey)
                totalMergedRows += rowCount

                Dim totalCols As Integer = 0
                For Each arr In uniqueShapes(shapeKey)
                    totalCols += arr.GetLength(1)
                Next
                If totalCols > totalMergedCols Then totalMergedCols = totalCols
            Next

            ' Result size in the example is (3+2) rows × 3 columns, 1-based like the single-area
            ' result.
            Dim formattedArray As Array = Array.CreateInstance(
                GetType(Object), {totalMergedRows, totalMergedCols}, {1, 1}
            )

            Dim currentDestRow As Integer = 0
            For Each shapeKey In shapeKeys
                Dim arrList As List(Of Array) = uniqueShapes(shapeKey)
                Dim rowCount As Integer = shapeRowCounts(shapeKey)

                Dim currentDestCol As Integer = 1
                For Each arr In arrList
                    Dim arrRowCount As Integer = arr.GetLength(0)
                    Dim arrColCount As Integer = arr.GetLength(1)
                    Dim arrLowerBoundR As Integer = arr.GetLowerBound(0)
                    Dim arrLowerBoundC As Integer = arr.GetLowerBound(1)

                    ' Filling goes column by column. Each area starts at the band's current
                    ' destination column, and its rows start at the band's first destination row.
                    For j As Integer = 0 To arrColCount - 1
                        For i As Integer = 0 To arrRowCount - 1
                            Dim cellVal = arr.GetValue(arrLowerBoundR + i, arrLowerBoundC + j)
                            formattedArray.SetValue(If(cellVal Is DBNull.Value, Nothing, cellVal), 1 + currentDestRow + i, currentDestCol + j)
                        Next
                    Next

                    ' The next area in the same band continues to the right of this one.
                    currentDestCol += arrColCount
                Next

                ' Moves down by the band's height, which equals every member area's row count
                ' because height is part of the key.
                currentDestRow += rowCount
            Next

            ' The complex-case array is cached under the same key used for the simple case.
            SetCachedValue(cacheKeyM, formattedArray)
            Return formattedArray
        Finally
            ReleaseComObjectInternal(areas)
        End Try

    End Function

    ''' <summary>
    ''' Returns a 0-based (rows, colList.Count) array. Each colList entry is a 1-based column
    ''' position counted across the areas laid side by side in a band, as in GetMergedValue's banded
    ''' layout.
    ''' </summary>
    Private Function GetMergedValueByColumns(useValue2 As Boolean, colList As List(Of Integer)) As Object
        If _range Is Nothing OrElse colList Is Nothing OrElse colList.Count = 0 Then Return Nothing
        Try
            ' A single area is handled by the GetMergedValue-based routine. Any exception below is
            ' logged and yields Nothing.
            Dim areaCount As Integer = GetAreaCount()
            If areaCount <= 1 Then
                Return GetMergedValueByColumnsSingle(useValue2, colList)
            End If
            Dim areas As Object = _range.Areas
            Dim areaData As New List(Of Array)
            Dim areaRows As New List(Of Integer)
            Dim ai As Integer
            For ai = 1 To areaCount
                Dim areaRange As Object = areas.Item(ai)
                Dim areaStartRow As Integer = areaRange.Row
                Dim av As Object = Nothing
                If useValue2 Then
                    av = areaRange.Value2
                Else
                    av = areaRange.Value
                End If
                ReleaseComObjectInternal(areaRange)
                If av Is Nothing Then Continue For
                If Not TypeOf av Is Array Then
                    Dim sa As Array = Array.CreateInstance(GetType(Object), {1, 1}, {1, 1})
                    sa.SetValue(If(av Is DBNull.Value, Nothing, av), 1, 1)
                    areaData.Add(sa) : areaRows.Add(areaStartRow)
                Else
                    areaData.Add(CType(av, Array)) : areaRows.Add(areaStartRow)
                End If
            Next
            ReleaseComObjectInternal(areas)
            If areaData.Count = 0 Then Return Nothing
            Dim shapeMap As New Dictionary(Of String, List(Of Array))
            Dim shapeKeys As New List(Of String)
            Dim shapeRC As New Dictionary(Of String, Integer)
            Dim shapeSR As New Dictionary(Of String, Integer)
            Dim idx As Integer
            For idx = 0 To areaData.Count - 1
                Dim ar As Array = areaData(idx)
                Dim rc As Integer = ar.GetLength(0)
                Dim ss As Integer = areaRows(idx)
                ' Same banding key as GetMergedValue's complex case. Areas with equal column spans
                ' but different start rows still form separate bands here, since no stacking
                ' shortcut is used.
                Dim key As String = rc & "|" & ss
                If Not shapeMap.ContainsKey(key) Then
                    shapeMap(key) = New List(Of Array) : shapeKeys.Add(key) : shapeRC(key) = rc : shapeSR(key) = ss
                End If
                shapeMap(key).Add(ar)
            Next
            shapeKeys.Sort(Function(x, y) shapeSR(x).CompareTo(shapeSR(y)))
            Dim tMR As Integer = 0
            For Each sk As String In shapeKeys
                tMR += shapeRC(sk)
            Next
            Dim nCols As Integer = colList.Count
            ' Rows are the sum of band heights, and columns are exactly the requested count, with
            ' 0-based bounds.
            Dim result(tMR - 1, nCols - 1) As Object
            Dim curRow As Integer = 0
            For Each sk As String In shapeKeys
                Dim arList As List(Of Array) = shapeMap(sk)
                Dim rowCnt As Integer = shapeRC(sk)
                Dim accC As Integer = 0
                For Each ar As Array In arList
                    Dim cc2 As Integer = ar.GetLength(1)
                    Dim lbr As Integer = ar.GetLowerBound(0) : Dim lbc As Integer = ar.GetLowerBound(1)
                    Dim ci As Integer
                    For ci = 0 To nCols - 1
                        Dim tc As Integer = colList(ci)
                        ' accC is the width of the areas already passed in this band. E.g. with
                        ' area widths 2 and 1, a requested column 3 misses the first area (0,2]
                        ' and falls in the second (2,3], giving local column 0.
                        If tc > accC AndAlso tc <= accC + cc2 Then
                            Dim lc As Integer = tc - accC - 1
                            Dim ri As Integer
                            For ri = 0 To rowCnt - 1
                                Dim v = ar.GetValue(lbr + ri, lbc + lc)
                                result(curRow + ri, ci) = If(v Is DBNull.Value, Nothing, v)
                            Next
                        End If
                    Next
                    accC += cc2
                Next
                curRow += rowCnt
            Next
            Return result
        Catch ex As Exception
            ' COM or indexing failures anywhere in the multi-area path end here, and the caller
            ' gets Nothing rather than a partial array.
            Console.WriteLine($"[GetMergedValueByColumns] 异常: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Single-area form of GetMergedValueByColumns: colList holds 1-based column positions inside the
    ''' range; the result is a 0-based (rows, colList.Count) array. A position beyond the range's width
    ''' leaves that column Nothing.
    ''' </summary>
    Private Function GetMergedValueByColumnsSingle(useValue2 As Boolean, colList As List(Of Integer)) As Object
        ' Reuses GetMergedValue, so this path shares its cache and its column-by-column fallback.
        Dim va As Object = GetMergedValue(useValue2)
        If va Is Nothing Then Return Nothing
        ' A one-cell range comes back as a scalar and is wrapped into a 1×1 array so the column
        ' loop can treat it like any other block.
        If Not TypeOf va Is Array Then
            Dim one As Array = Array.CreateInstance(GetType(Object), {1, 1}, {1, 1})
            one.SetValue(If(va Is DBNull.Value, Nothing, va), 1, 1)
            va = one
        End If
        Dim arr As Array = CType(va, Array)
        Dim rowCnt As Integer = arr.GetLength(0), colCnt As Integer = arr.GetLength(1)
        Dim lbr As Integer = arr.GetLowerBound(0), lbc As Integer = arr.GetLowerBound(1)
        Dim result(rowCnt - 1, colList.Count - 1) As Object
        For ci As Integer = 0 To colList.Count - 1
            Dim tc As Integer = colList(ci)
            ' Positions below 1 are skipped as well, leaving that result column Nothing.
            If tc < 1 OrElse tc > colCnt Then Continue For
            For ri As Integer = 0 To rowCnt - 1
                Dim v = arr.GetValue(lbr + ri, lbc + tc - 1)
                result(ri, ci) = If(v Is DBNull.Value, Nothing, v)
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Column-by-column read for ranges too large for one Value read: returns a 1-based (rowCount, colCount)
    ''' array like GetMergedValue, DBNull turned into Nothing. Nothing if a column cannot be read.
    ''' </summary>
    Private Function ReadRangeByColumns(rng As Object, useValue2 As Boolean, rowCount As Integer, colCount As Integer) As Object
        ' Preallocated at full size, so cells a column read does not supply stay Nothing.
        Dim result As Array = Array.CreateInstance(GetType(Object), {rowCount, colCount}, {1, 1})
        Dim cols As Object = Nothing
        Try
            cols = rng.Columns
            For c As Integer = 1 To colCount
                Dim col As Object = cols.Item(c)
                ' Each column is a separate, smaller COM read, so no single call has to carry the
                ' whole range.
                Dim cv As Object = If(useValue2, col.Value2, col.Value)
                ReleaseComObjectInternal(col)
                ' Only the first column of the returned block is used. Math.Min stops at rowCount
                ' even if Excel returns more or fewer rows.
                If TypeOf cv Is Array Then
                    Dim ca As Array = CType(cv, Array)
                    Dim lbr As Integer = ca.GetLowerBound(0), lbc As Integer = ca.GetLowerBound(1)
                    For r As Integer = 1 To Math.Min(rowCount, ca.GetLength(0))
                        Dim v = ca.GetValue(lbr + r - 1, lbc)
                        result.SetValue(If(v Is DBNull.Value, Nothing, v), r, c)
                    Next
                ElseIf cv IsNot Nothing AndAlso cv IsNot DBNull.Value Then
                    ' A one-row range makes each column read a scalar, which fills row 1 of that
                    ' column.
                    result.SetValue(cv, 1, c)
                End If
            Next
            Return result
        Catch ex As Exception
            Console.WriteLine($"[ReadRangeByColumns] 异常: {ex.Message}")
            Return Nothing
        Finally
            ReleaseComObjectInternal(cols)
        End Try
    End Function

#End Region

End Class
End Namespace
