' Wraps an Excel range through COM: it writes formulas and values, reads addresses, and reads
' Value2 either from a deferred row set with a per-instance cache or directly through the
' merged-value helpers. A shared cache, keyed by address strings from BuildCacheKey and
' BuildColCacheKey, holds at most five values and expires each one 180 seconds after it was
' stored. AppendRowIndex walks the range's Areas to map each row of a 2-D result back to its
' worksheet row number. Write methods log failures to the console and always return Me, so chained
' calls continue after an error.
Imports System.Runtime.InteropServices
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace RangeCOM

Partial Public Class RangeCOM
    Implements IRangeCOM

    ' ============================================================
    '  3. 范围操作
    ' ============================================================

    ''' <summary>设置单元格公式，格式如 "=A1*B1"。</summary>
    Public Function SetFormula(ByVal formula As String) As RangeCOM Implements IRangeCOM.SetFormula
        ' When the range can't be made usable, nothing is written but Me is still returned, so
        ' callers in a chain can't tell the write was skipped.
        If Not EnsureUsableRange() Then Return Me
        Try
            _range.[Formula] = formula
        Catch ex As Exception
            ' COM errors are only logged here; the method returns Me either way.
            Console.WriteLine("[RangeCOM.SetFormula] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

    Public Function GetAddress(Optional rowAbsolute As Boolean = True, Optional columnAbsolute As Boolean = True) As String Implements IRangeCOM.GetAddress
        ' EnsureRange is tried only when _range is Nothing; an unresolvable range gives an empty
        ' string rather than Nothing.
        If _range Is Nothing AndAlso Not EnsureRange() Then Return ""
        Try
            ' Arguments follow Excel's Range.Address: 1 is A1 reference style and External=False
            ' leaves out the workbook and sheet, so the defaults give "$A$1:$C$10" and passing
            ' False, False gives "A1:C10".
            Return _range.Address(rowAbsolute, columnAbsolute, 1, False, Nothing)
        Catch
            Return ""
        End Try
    End Function

    ' ============================================================
    '  15. 数据值读写
    ' ============================================================

    ''' <summary>获取值时是否追加行号由 addRowIndex 参数控制。</summary>
    Public Function GetValue2(Optional columns As Object = Nothing, Optional addRowIndex As Boolean = False) As Object Implements IRangeCOM.GetValue2
        ' ---- 延迟路径：直接返回已读取的缓存（仅读1次COM） ----
        If _deferredRows IsNot Nothing AndAlso _deferredRows.Count > 0 Then
            ' 缓存可用且行号列与请求一致则直接返回
            If _deferredCache IsNot Nothing AndAlso _deferredCacheHasIdx = addRowIndex Then
                ' The cache is reused only when its row-index flag matches the request; switching
                ' addRowIndex forces a fresh COM read instead of adding or stripping the column.
                Return _deferredCache
            End If
            ' On the deferred path the columns argument is ignored and rows are read by index
            ' after resolving the range in the stored workbook and sheet.
            If Not EnsureRange(_deferredWb, _deferredSht) Then Return Nothing
            Dim deferredAo As Integer = 0
            Dim result As Object = ReadRowsByIndex(_deferredRows, deferredAo)
            If result Is Nothing Then Return Nothing
            ' The index column is added before caching, so _deferredCacheHasIdx records which
            ' shape the cached array has.
            If addRowIndex Then result = AppendRowIndex(result)
            ' 存缓存供后续利用
            _deferredCache = result
            _deferredCacheHasIdx = addRowIndex
            Return result
        End If

        ' ---- 非延迟路径：只读 Value2 一次 COM ----
        If Not EnsureRange() Then Return Nothing
        Try
            Dim result As Object
            If columns IsNot Nothing Then
                ' If the columns argument resolves to an empty list, the full merged read is used,
                ' so all columns are returned.
                Dim colList As List(Of Integer) = ResolveColumns(columns, False)
                If colList.Count > 0 Then
                    result = GetMergedValueByColumns(True, colList)
                Else
                    result = GetMergedValue(True)
                End If
            Else
                result = GetMergedValue(True)
            End If
            If addRowIndex Then result = AppendRowIndex(result)
            Return result
        Catch
            ' Any exception, including one from AppendRowIndex, yields Nothing rather than a
            ' partial result.
            Return Nothing
        End Try
    End Function

#Region "取值缓存"

    ''' <summary>设置单元格值。</summary>
    Public Function SetValue2(ByVal val As Object) As RangeCOM Implements IRangeCOM.SetValue2
        If Not EnsureUsableRange() Then Return Me
        Try
            ' Per Excel's Value2 rules, a scalar fills every cell of a multi-cell range, while an
            ' array should match the range's shape.
            _range.Value2 = val
        Catch ex As Exception
            Console.WriteLine("[RangeCOM.SetValue2] 异常: " & ex.Message)
        End Try
        Return Me
    End Function

#End Region

#Region "辅助"

    ''' <summary>
    ''' Builds keys like "prefix|[Book.xlsx]Sheet1!A1:C10|v1"; External=True adds the workbook and
    ''' sheet, so identical addresses on different sheets give different keys.
    ''' </summary>
    Private Function BuildCacheKey(ByVal prefix As String, ByVal useValue2 As Boolean) As String
        ' An empty key means no caching, because TryGetCachedValue and SetCachedValue both ignore
        ' empty keys.
        If _range Is Nothing AndAlso Not EnsureRange() Then Return ""
        Try
            Dim ac As String = _range.Address(False, False, 1, True, Nothing)
            Return prefix & "|" & ac & "|v" & If(useValue2, "1", "0")
        Catch
            Return ""
        End Try
    End Function

    Private Function BuildColCacheKey(ByVal useValue2 As Boolean, ByVal colList As List(Of Integer)) As String
        If _range Is Nothing AndAlso Not EnsureRange() Then Return ""
        Try
            Dim ac As String = _range.Address(False, False, 1, True, Nothing)
            Dim sb As New System.Text.StringBuilder
            ' Columns are joined in the given order, so lists 3,1 and 1,3 produce different keys,
            ' for example "mc|...|v1|cols:3,1".
            For j As Integer = 0 To colList.Count - 1
                If j > 0 Then sb.Append(","c)
                sb.Append(colList(j))
            Next
            Return "mc|" & ac & "|v" & If(useValue2, "1", "0") & "|cols:" & sb.ToString
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function TryGetCachedValue(ByVal key As String) As Object
        If String.IsNullOrEmpty(key) Then Return Nothing
        ' An entry counts only when both dictionaries hold the key. Age comes from the stopwatch
        ' started when the entry was stored: at 179.9 s the value is returned, and from 180 s it
        ' is evicted on this read and Nothing is returned.
        If _valCache.ContainsKey(key) AndAlso _valCacheTimers.ContainsKey(key) Then
            If _valCacheTimers(key).Elapsed.TotalSeconds < 180 Then Return _valCache(key)
            _valCache.Remove(key)
            _valCacheTimers(key).Stop() : _valCacheTimers.Remove(key)
        End If
        Return Nothing
    End Function

    ' 仅缓存不少于150万单元格的大范围数据

    Private Shared Sub SetCachedValue(ByVal key As String, ByVal value As Object)
        ' Nothing values are never stored, so a cache miss and a cached Nothing can't be confused.
        If String.IsNullOrEmpty(key) OrElse value Is Nothing Then Return
        ' 仅缓存大范围数据（≥ 150万单元格），小数据走 COM 更快
        If TypeOf value Is System.Array Then
            Dim arr As System.Array = DirectCast(value, System.Array)
            ' Multiplying as Long keeps large products exact, for example 50,000 rows × 40 columns
            ' = 2,000,000 cells.
            Dim cells As Long = CLng(arr.GetLength(0)) * CLng(arr.GetLength(1))
            If cells < VAL_CACHE_MIN_CELLS Then Return
        End If
        ' At five entries the whole cache is cleared instead of evicting the oldest one, so after
        ' the sixth store only that entry remains.
        If _valCache.Count >= 5 Then
            _valCache.Clear()
            For Each sw In _valCacheTimers.Values : sw.Stop() : Next
            _valCacheTimers.Clear()
        End If
        _valCache(key) = value
        Dim s As New Stopwatch() : s.Start()
        _valCacheTimers(key) = s
    End Sub

    ''' <summary>清除共享值缓存和计时器</summary>
    Public Shared Sub ClearValueCacheShared()
        ' The cache and its timers are Shared, so clearing here affects every RangeCOM instance.
        _valCache.Clear()
        For Each sw In _valCacheTimers.Values : sw.Stop() : Next
        _valCacheTimers.Clear()
    End Sub

    ''' <summary>清除共享缓存</summary>
    Public Function ClearCache() As RangeCOM Implements IRangeCOM.ClearCache
        ClearValueCacheShared()
        Return Me
    End Function

    ' ============================================================
    '  16. 二维数组 / JSON
    ' ============================================================

    ''' <summary>返回与 Value2 一一对应的 Excel 真实行号数组（1-based）。</summary>
    Private Function BuildExcelRowNumbers(ByVal rowCount As Integer) As Integer()
        ' A rowCount of 0 gives an empty array. Any entry not filled below stays 0.
        Dim rn(rowCount - 1) As Integer
        Dim startRows As New List(Of Integer)
        Dim rowCounts As New List(Of Integer)
        If _range IsNot Nothing Then
            Try
                ' Collects each area's top row and row count in Areas order, releasing the COM
                ' objects on every pass. An exception part-way leaves only the areas read so far.
                Dim areas = _range.[Areas]
                For ai As Integer = 1 To areas.[Count]
                    Dim area = areas.[Item](ai)
                    startRows.Add(area.Row)
                    Dim rows = area.[Rows]
                    rowCounts.Add(rows.[Count])
                    Try
                        ReleaseComObjectInternal(rows)
                    Catch
                    End Try
                    ReleaseComObjectInternal(area)
                Next
                ReleaseComObjectInternal(areas)
            Catch
            End Try
        End If
        ' If no areas were read, rows are numbered consecutively from _range.Row; if that also
        ' throws, for example when _range is Nothing, every entry stays 0.
        If startRows.Count = 0 Then
            Try
                Dim r As Integer = _range.Row
                For i As Integer = 0 To rowCount - 1 : rn(i) = r + i : Next
            Catch
            End Try
            Return rn
        End If
        If startRows.Count = 1 Then
            Dim baseRow As Integer = startRows(0)
            For i As Integer = 0 To rowCount - 1 : rn(i) = baseRow + i : Next
            Return rn
        End If
        ' 多区域 UNION
        Dim groupStartRow As New Dictionary(Of String, Integer)
        Dim groupKeys As New List(Of String)
        Dim groupRowCount As New Dictionary(Of String, Integer)
        Dim groupSortRow As New Dictionary(Of String, Integer)
        For i As Integer = 0 To startRows.Count - 1
            Dim rc As Integer = rowCounts(i)
            Dim sr As Integer = startRows(i)
            ' The key joins row count and start row, so areas covering the same rows count once.
            ' For A1:B3, D1:D3 and A10:B11 the keys are "3|1", "3|1" and "2|10", and the result is
            ' 1, 2, 3, 10, 11.
            Dim key As String = CStr(rc) & "|" & CStr(sr)
            If Not groupStartRow.ContainsKey(key) Then
                groupStartRow(key) = sr
                groupKeys.Add(key)
                groupRowCount(key) = rc
                groupSortRow(key) = sr
            End If
        Next
        ' Groups are ordered by start row, so the result doesn't depend on the order in which the
        ' areas were selected.
        groupKeys.Sort(Function(ka, kb) groupSortRow(ka).CompareTo(groupSortRow(kb)))
        Dim pos As Integer = 0
        For Each gk As String In groupKeys
            Dim fr As Integer = groupRowCount(gk)
            Dim sr As Integer = groupStartRow(gk)
            For i As Integer = 0 To fr - 1
                ' Rows beyond rowCount are dropped; if the groups cover fewer rows, the trailing
                ' entries stay 0.
                If pos + i < rowCount Then rn(pos + i) = sr + i
            Next
            pos += fr
        Next
        Return rn
    End Function

    ''' <summary>为二维数组末尾追加额外一列，存放真实行号。</summary>
    Private Function AppendRowIndex(ByVal arr As Object) As Object
        ' Non-array or non-2-D input is returned unchanged, without a row-number column.
        If arr Is Nothing OrElse TypeOf arr IsNot Array Then Return arr
        Dim a As Array = CType(arr, Array)
        If a.Rank <> 2 Then Return arr
        Dim l0 As Integer = a.GetLowerBound(0)
        Dim u0 As Integer = a.GetUpperBound(0)
        Dim l1 As Integer = a.GetLowerBound(1)
        Dim u1 As Integer = a.GetUpperBound(1)
        ' Counts come from the bounds, so both Excel's 1-based arrays and 0-based arrays are
        ' handled.
        Dim rc As Integer = u0 - l0 + 1
        Dim cc As Integer = u1 - l1 + 1

        ' ---- 按 Areas 顺序收集行号 ----
        Dim startRows As New List(Of Integer)
        ' Row numbers come from _range's Areas using the same grouping as BuildExcelRowNumbers.
        Dim rowCounts As New List(Of Integer)
        If _range IsNot Nothing Then
            Try
                Dim areas = _range.[Areas]
                For k As Integer = 1 To areas.[Count]
                    Dim area = areas.[Item](k)
                    startRows.Add(area.Row)
                    Dim rows = area.[Rows]
                    rowCounts.Add(rows.[Count])
                    Try
                        ReleaseComObjectInternal(rows)
                    Catch
                    End Try
                    ReleaseComObjectInternal(area)
                Next
                ReleaseComObjectInternal(areas)
            Catch
            End Try
        End If

        Dim rowNums(rc - 1) As Integer
        ' With no areas read, numbering starts at _range.Row; if that throws, the numbers stay 0.
        If startRows.Count = 0 Then
            Try
                Dim sr As Integer = _range.Row
                For i As Integer = 0 To rc - 1 : rowNums(i) = sr + i : Next
            Catch
            End Try
        ElseIf startRows.Count = 1 Then
            Dim baseRow As Integer = startRows(0)
            For i As Integer = 0 To rc - 1 : rowNums(i) = baseRow + i : Next
        Else
            ' 按起始行排序，使行号在底层数组中递增
            Dim groupStartRow As New Dictionary(Of String, Integer)
            Dim groupKeys As New List(Of String)
            Dim groupRowCount As New Dictionary(Of String, Integer)
            Dim groupSortRow As New Dictionary(Of String, Integer)   ' 用于排序 key
            For i As Integer = 0 To startRows.Count - 1
                Dim sr As Integer = startRows(i)
                Dim rWidth As Integer = rowCounts(i)
                ' Areas with the same row count and start row share one group, so side-by-side
                ' columns of a union aren't counted twice.
                Dim key As String = CStr(rWidth) & "|" & CStr(sr)
                If Not groupStartRow.ContainsKey(key) Then
                    groupStartRow(key) = sr
                    groupKeys.Add(key)
                    groupRowCount(key) = rWidth
                    groupSortRow(key) = sr
                End If
            Next
            groupKeys.Sort(Function(ka, kb) groupSortRow(ka).CompareTo(groupSortRow(kb)))
            Dim pos As Integer = 0
            For Each gk As String In groupKeys
                Dim fr As Integer = groupRowCount(gk)
                Dim sr As Integer = groupStartRow(gk)
                For i As Integer = 0 To fr - 1
                    If pos + i < rc Then rowNums(pos + i) = sr + i
                Next
                pos += fr
            Next
        End If

        ' The output is always 1-based in both dimensions with one extra column; a 3×2 input
        ' becomes 3×3, with column 3 holding the row numbers.
        Dim l As Array = Array.CreateInstance(GetType(Object), {rc, cc + 1}, {1, 1})
        For r As Integer = 0 To rc - 1
            For c As Integer = 0 To cc - 1
                Dim v As Object = a.GetValue(l0 + r, l1 + c)
                ' DBNull cells are turned into Nothing so callers see empty cells consistently.
                l.SetValue(If(v Is DBNull.Value, Nothing, v), 1 + r, 1 + c)
            Next
            ' The worksheet row number is stored as a boxed Integer in the last column.
            l.SetValue(rowNums(r), 1 + r, cc + 1)
        Next
        Return l
    End Function

#End Region
End Class

End Namespace
