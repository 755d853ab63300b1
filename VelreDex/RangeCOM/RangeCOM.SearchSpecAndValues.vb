' Wraps an Excel range behind a COM interface: finding a sheet's used data bounds, parsing
' search-spec strings, shifting hit indices, and reading, writing and querying the wrapped range.
' GetDataBoundsInternal runs wildcard Find calls on values and formulas, merges the results, then
' trims empty edge columns and rows. ParseSearchSpec turns a prefixed spec into a SearchSpecInfo
' by peeling off, in order, the prefix, the "@" single-cell offsets and a trailing signed shift.
' Reads and writes share the cached _range. GetValue can instead serve rows from a deferred row
' list and caches that result keyed by the row-index flag.
Imports System.Windows.Forms
Imports Newtonsoft.Json
Imports System.Runtime.InteropServices
Imports Microsoft.Web.WebView2.WinForms
Imports Microsoft.Web.WebView2.Core
Namespace RangeCOM
    ' RangeCOM.vb - Excel 区域包装 COM 组件（部分类）
    Partial Public Class RangeCOM
        Implements IRangeCOM

        ''' <summary>
        ''' 获取数据区域边界：分别按值（xlValues）和公式（xlFormulas）查找，两者都成功时取并集，只有一种成功时使用该结果
        ''' 两种查找均失败时返回 False，绝不回退到 xlCellTypeLastCell
        ''' </summary>
        Private Function GetDataBoundsInternal(sheet As Object,
                                       ByRef firstRow As Integer, ByRef firstCol As Integer,
                                       ByRef lastRow As Integer, ByRef lastCol As Integer) As Boolean
            ' Every COM reference is declared before the Try so the Finally block can release
            ' whichever ones were actually obtained, even after an exception.
            Dim cellsColl As Object = Nothing
            Dim searchCell As Object = Nothing
            Dim firstValueCell As Object = Nothing
            Dim firstRowValueCell As Object = Nothing
            Dim lastRowValueCell As Object = Nothing
            Dim lastColValueCell As Object = Nothing
            Dim firstFormulaCell As Object = Nothing
            Dim firstRowFormulaCell As Object = Nothing
            Dim lastRowFormulaCell As Object = Nothing
            Dim lastColFormulaCell As Object = Nothing
            Try
                cellsColl = sheet.Cells
                Dim sheetRowCount As Integer = sheet.Rows.Count
                Dim sheetColCount As Integer = sheet.Columns.Count

                ' ── 首个单元格：从末单元格之后开始按列向后查找 ──
                searchCell = sheet.Cells(sheetRowCount, sheetColCount)
                ' After is the bottom-right cell, so an xlNext search wraps round to A1; searching
                ' by columns, the first hit lies in the left-most used column.
                firstValueCell = cellsColl.Find("*", searchCell, -4163, 2, 2, 1, False, False, False)
                firstFormulaCell = cellsColl.Find("*", searchCell, -4123, 2, 2, 1, False, False, False)
                ' The by-columns hit lies in the left-most used column but not always in the top
                ' used row, so the first row comes from a by-rows search (SearchOrder 1).
                firstRowValueCell = cellsColl.Find("*", searchCell, -4163, 2, 1, 1, False, False, False)
                ' Searching by rows from the same start gives the top-most used row, which the
                ' by-columns hit does not guarantee.
                firstRowFormulaCell = cellsColl.Find("*", searchCell, -4123, 2, 1, 1, False, False, False)

                ' ── 末行：从 A1 开始按行向前查找 ──
                searchCell = sheet.Cells(1, 1)
                ' From A1 with xlPrevious the search wraps to the sheet end; by rows, the first
                ' hit is on the bottom-most used row.
                lastRowValueCell = cellsColl.Find("*", searchCell, -4163, 2, 1, 2, False, False, False)
                lastRowFormulaCell = cellsColl.Find("*", searchCell, -4123, 2, 1, 2, False, False, False)

                ' ── 末列：从 A1 开始按列向前查找 ──
                searchCell = sheet.Cells(1, 1)
                ' Same wrap-around, but by columns, so the hit is in the right-most used column.
                lastColValueCell = cellsColl.Find("*", searchCell, -4163, 2, 2, 2, False, False, False)
                lastColFormulaCell = cellsColl.Find("*", searchCell, -4123, 2, 2, 2, False, False, False)

                ' 检查值查找是否成功（三个结果全部有效）
                Dim valueFound As Boolean = (firstValueCell IsNot Nothing AndAlso
                                             lastRowValueCell IsNot Nothing AndAlso
                                             lastColValueCell IsNot Nothing)

                ' 检查公式查找是否成功
                Dim formulaFound As Boolean = (firstFormulaCell IsNot Nothing AndAlso
                                               lastRowFormulaCell IsNot Nothing AndAlso
                                               lastColFormulaCell IsNot Nothing)

                ' Neither search found anything, so the sheet is treated as empty and the ByRef
                ' bounds are left unassigned.
                If Not valueFound AndAlso Not formulaFound Then
                    Return False
                End If

                ' Union example: values span rows 2-10, cols 1-4 and formulas rows 5-12, cols 2-6,
                ' giving firstRow 2, firstCol 1, lastRow 12, lastCol 6.
                If valueFound AndAlso formulaFound Then
                    ' 两种查找都成功 → 取两者的合并范围
                    firstRow = Math.Min(CInt(firstRowValueCell.Row), CInt(firstRowFormulaCell.Row))
                    firstCol = Math.Min(CInt(firstValueCell.Column), CInt(firstFormulaCell.Column))
                    lastRow = Math.Max(CInt(lastRowValueCell.Row), CInt(lastRowFormulaCell.Row))
                    lastCol = Math.Max(CInt(lastColValueCell.Column), CInt(lastColFormulaCell.Column))
                ElseIf valueFound Then
                    firstRow = firstRowValueCell.Row
                    firstCol = firstValueCell.Column
                    lastRow = lastRowValueCell.Row
                    lastCol = lastColValueCell.Column
                Else
                    firstRow = firstRowFormulaCell.Row
                    firstCol = firstFormulaCell.Column
                    lastRow = lastRowFormulaCell.Row
                    lastCol = lastColFormulaCell.Column
                End If

                ' ── 裁剪宽度：从末列向前逐列收缩，直到该列在数据行范围内有内容 ──
                Do While lastCol > firstCol
                    ' 检查 Range(Cells(firstRow, lastCol), Cells(lastRow, lastCol)) 是否有内容
                    Dim rng As Object = sheet.Range(sheet.Cells(firstRow, lastCol),
                                                    sheet.Cells(lastRow, lastCol))
                    Dim found As Object = Nothing
                    Try
                        ' With no After argument the search starts after the range's first cell
                        ' and wraps, so the whole column slice is covered. Formulas are tried
                        ' before values, and a thrown error counts as not found, which trims that
                        ' column.
                        found = rng.Find("*", , -4123, 2, 1, 1, False, False, False)
                        If found Is Nothing Then
                            found = rng.Find("*", , -4163, 2, 1, 1, False, False, False)
                        End If
                    Catch
                    End Try
                    ' The slice range is released on every pass, whether or not it held content.
                    ReleaseComObjectInternal(rng)
                    If found IsNot Nothing Then
                        ReleaseComObjectInternal(found)
                        Exit Do
                    End If
                    lastCol -= 1
                Loop

                ' ── 裁剪长度：从末行向上逐行收缩 ──
                Do While lastRow > firstRow
                    ' Width is trimmed first, so each row test spans only firstCol to the already
                    ' reduced lastCol.
                    Dim rng As Object = sheet.Range(sheet.Cells(lastRow, firstCol),
                                                    sheet.Cells(lastRow, lastCol))
                    Dim found As Object = Nothing
                    Try
                        found = rng.Find("*", , -4123, 2, 1, 1, False, False, False)
                        If found Is Nothing Then
                            found = rng.Find("*", , -4163, 2, 1, 1, False, False, False)
                        End If
                    Catch
                    End Try
                    ReleaseComObjectInternal(rng)
                    If found IsNot Nothing Then
                        ReleaseComObjectInternal(found)
                        Exit Do
                    End If
                    lastRow -= 1
                Loop

                ' Success leaves all four ByRef bounds set, with firstRow <= lastRow and firstCol
                ' <= lastCol.
                Return True
            Catch ex As Exception
                ' On an exception the bounds may be partly written, and callers must rely only on
                ' the False result.
                Console.WriteLine("[RangeCOM.GetDataBoundsInternal] 异常: " & ex.Message)
                Return False
            Finally
                ' 释放 COM 对象
                If firstValueCell IsNot Nothing Then ReleaseComObjectInternal(firstValueCell)
                If lastRowValueCell IsNot Nothing Then ReleaseComObjectInternal(lastRowValueCell)
                If lastColValueCell IsNot Nothing Then ReleaseComObjectInternal(lastColValueCell)
                If firstFormulaCell IsNot Nothing Then ReleaseComObjectInternal(firstFormulaCell)
                If firstRowValueCell IsNot Nothing Then ReleaseComObjectInternal(firstRowValueCell)
                If firstRowFormulaCell IsNot Nothing Then ReleaseComObjectInternal(firstRowFormulaCell)
                If lastRowFormulaCell IsNot Nothing Then ReleaseComObjectInternal(lastRowFormulaCell)
                If lastColFormulaCell IsNot Nothing Then ReleaseComObjectInternal(lastColFormulaCell)
                If searchCell IsNot Nothing Then ReleaseComObjectInternal(searchCell)
                If cellsColl IsNot Nothing Then ReleaseComObjectInternal(cellsColl)
            End Try
        End Function

        ' ==================== 查找区域值解析 ====================
        ' 查找区域值的格式：
        ' "查行" 或 "查" .. 行/列说明 .. ["+/-" 偏移] .. ["@" 行偏移 "," 列偏移]

        ''' <summary>
        ''' 解析查找区域值字符串。
        ''' 返回 Nothing=格式无效，返回 SearchSpecInfo=成功
        ''' </summary>
        Friend Shared Function ParseSearchSpec(specText As String) As SearchSpecInfo
            ' The steps run in a fixed order because each one cuts its piece off s before the next
            ' looks at it. Example: "查B+2@1,3" gives SingleDR 1, SingleDC 3, WholeShift 2,
            ' AxisSpec "B".
            Dim s As String = specText
            Dim info As New SearchSpecInfo()

            ' ── 1. 解析前缀 ──
            If s.StartsWith("查行") AndAlso s.Length > 2 Then
                ' The longer "查行" prefix is tested first, because "查" alone would also match it.
                info.IsRowSearch = True
                s = s.Substring(2)
            ElseIf s.StartsWith("查") AndAlso s.Length > 1 Then
                info.IsRowSearch = False
                s = s.Substring(1)
            Else
                Return Nothing ' "查行" / "查" 单独 → 无效
            End If

            ' ── 2. 提取 "@" 之后的单格偏移部分 ──
            Dim axisIdx As Integer = s.IndexOf("@"c)
            ' Everything after the first "@" is the offset part; s keeps only the text before it.
            If axisIdx >= 0 Then
                Dim axisPart As String = s.Substring(axisIdx + 1).Trim()
                s = s.Substring(0, axisIdx).Trim()

                ' 解析偏移：逗号分隔行偏移与列偏移
                Dim parts() As String = axisPart.Split(","c)
                ' At most one comma is allowed, so "1,2,3" is rejected.
                If parts.Length > 2 Then
                    Return Nothing
                End If
                ' An empty side such as "@,3" leaves that offset unassigned. SingleMode is still
                ' set even when both sides are empty.
                If parts.Length >= 1 AndAlso parts(0).Trim() <> "" Then
                    If Not Integer.TryParse(parts(0).Trim(), info.SingleDR) Then Return Nothing
                End If
                If parts.Length >= 2 AndAlso parts(1).Trim() <> "" Then
                    If Not Integer.TryParse(parts(1).Trim(), info.SingleDC) Then Return Nothing
                End If
                info.SingleMode = True
            End If

            ' ── 3. 提取末尾的行/列位移数 ──
            Dim matchNum As System.Text.RegularExpressions.Match =
                System.Text.RegularExpressions.Regex.Match(s, "([+-]\d+)$")
            ' Only a signed integer at the very end counts as a shift, for example "+2" in "B+2".
            If matchNum.Success Then
                Dim digit As Char = matchNum.Groups(1).Value(0)
                ' True when s holds nothing but digits, minus signs, colons and commas, meaning it
                ' looks like a row-number spec.
                Dim rowAlreadySpec As Boolean = System.Text.RegularExpressions.Regex.IsMatch(s, "^[-\d:,]+$")
                ' 查行 + 纯行格式(如"25:18-4")：检测末段是否为位移
                If info.IsRowSearch AndAlso digit = "-"c AndAlso rowAlreadySpec Then
                    ' 只有当整个 s 不是有效行格式时，才检查尾段
                    If Not IsValidRowSpecText(s) Then
                        Dim lastSeg As String = matchNum.Groups(1).Value
                        Dim preLast As String = s.Substring(0, matchNum.Index).Trim()
                        If IsValidRowSpecText(preLast) Then
                            Integer.TryParse(lastSeg, info.WholeShift)
                            s = preLast
                        Else
                            ' If text before the trailing segment is still not a valid row spec,
                            ' the whole spec is rejected.
                            Return Nothing
                        End If
                    End If
                Else
                    ' Every other case treats the trailing signed number as the shift and strips
                    ' it.
                    Integer.TryParse(matchNum.Groups(1).Value, info.WholeShift)
                    s = s.Substring(0, matchNum.Index).Trim()
                End If
            End If

            ' ── 4. 剩余部分不为空 → 作为行/列说明 ──
            If s = "" Then Return Nothing

            ' AxisSpec gets the remaining text unchecked; only the row-spec branch above validates
            ' its shape.
            info.AxisSpec = s
            Return info
        End Function

        ''' <summary>
        ''' 【测试用】公开包装：解析查找区域值字符串
        ''' 返回 Nothing=格式无效，否则返回 SearchSpecInfo
        ''' </summary>
        Public Shared Function DebugParseSearchSpec(specText As String) As SearchSpecInfo
            ' Exposes the parser publicly with identical results.
            Return ParseSearchSpec(specText)
        End Function

        ''' <summary>行格式文本的验证（用于判断尾段之前是否仍为有效行格式）</summary>
        Private Shared Function IsValidRowSpecText(t As String) As Boolean
            ' Accepts comma-separated items, each an optionally negative integer or a pair joined
            ' by ":", for example "1:5,-3,7:-1".
            Return t IsNot Nothing AndAlso t.Trim() <> "" AndAlso
                   System.Text.RegularExpressions.Regex.IsMatch(t.Trim(), "^-?\d+(:-?\d+)?(,-?\d+(:-?\d+)?)*$")
        End Function

        ''' <summary>
        ''' 将命中索引列表向 上/下(行) 或 左/右(列) 平移
        ''' 平移后超出 1~maxVal 范围的项以及重复项被丢弃。
        ''' </summary>
        Friend Shared Function ShiftHitIndices(hits As List(Of Integer), shift As Integer, maxVal As Integer) As List(Of Integer)
            ' For a zero shift or an empty or Nothing list, the same list instance comes back
            ' rather than a copy.
            If shift = 0 OrElse hits Is Nothing OrElse hits.Count = 0 Then Return hits
            Dim result As New List(Of Integer)()
            Dim seen As New System.Collections.Generic.HashSet(Of Integer)()
            Dim shiftDir As String = If(shift > 0, "+", "")

            ' Input order is kept. Example: hits [1,3,5], shift -2, maxVal 10 gives [1,3], since
            ' -1 is dropped. Hits [2,2] with shift 1 give [3].
            For Each v In hits
                Dim sv As Integer = v + shift
                If sv >= 1 AndAlso sv <= maxVal AndAlso seen.Add(sv) Then
                    result.Add(sv)
                End If
            Next
            Return result
        End Function

        ''' <summary>
        ''' 判断当前 RangeCOM 是否为空区域（无延迟行列表且无区域对象）
        ''' </summary>
        Public Function IsEmptyRange() As Boolean Implements IRangeCOM.IsEmptyRange
            ' 延迟行列表有效时不算空
            If _deferredRows IsNot Nothing AndAlso _deferredRows.Count > 0 Then
                ' A non-empty deferred row list counts as content even before _range is created.
                Return False
            End If
            Return (_range Is Nothing)
        End Function

        ''' <summary>
        ''' 获取内部缓存的 Range 对象（可能为 Nothing）
        ''' </summary>
        Public Function GetInternalRange() As Object Implements IRangeCOM.GetInternalRange
            ' Returns Nothing whenever EnsureUsableRange reports failure.
            If Not EnsureUsableRange() Then Return Nothing
            Return _range
        End Function

        ' ==================== 获取值 ====================

        Public Function GetValue(Optional columns As Object = Nothing,
                                 Optional addRowIndex As Boolean = False) As Object Implements IRangeCOM.GetValue

            ' ── 延迟行路径 ──
            If _deferredRows IsNot Nothing AndAlso _deferredRows.Count > 0 Then
                ' ① 缓存命中 → 直接返回
                If _deferredCache IsNot Nothing AndAlso _deferredCacheHasIdx = addRowIndex Then
                    ' A cache hit needs the same addRowIndex flag as the cached read. Calling with
                    ' the other flag rereads the rows and replaces the cache.
                    Return _deferredCache
                End If
                ' ② 确保 _range 已初始化
                If Not EnsureRange(_deferredWb, _deferredSht) Then
                    Return Nothing
                End If
                ' ③ 逐行读取
                Dim sp As Integer = 0
                ' The deferred path ignores the columns argument and reads exactly the listed
                ' rows.
                Dim result As Object = ReadRowsByIndex(_deferredRows, sp)
                If result Is Nothing Then Return Nothing
                If addRowIndex Then
                    result = AppendRowIndex(result)
                End If
                ' ④ 保存结果到缓存，后续调用复用
                _deferredCache = result
                _deferredCacheHasIdx = addRowIndex
                Return result
            End If

            ' ── 原有路径 ──
            If Not EnsureRange() Then Return Nothing

            Try
                Dim val As Object
                ' When the columns value resolves to no columns, the whole merged value is
                ' returned instead.
                If columns IsNot Nothing Then
                    Dim cols = ResolveColumns(columns, False)
                    If cols.Count > 0 Then
                        val = GetMergedValueByColumns(False, cols)
                    Else
                        val = GetMergedValue(False)
                    End If
                Else
                    val = GetMergedValue(False)
                End If

                If addRowIndex Then
                    val = AppendRowIndex(val)
                End If
                Return val
            Catch
                ' Any failure while reading or appending the index yields Nothing rather than an
                ' error.
                Return Nothing
            End Try
        End Function

        Public Function GetSelectionData(Optional anchorRange As Object = "excel") As Object Implements IRangeCOM.GetSelectionData
            Try
                ' The default anchor is the string "excel". Any exception from building or
                ' converting the selection yields Nothing.
                Return FromSelection(anchorRange).To2DArray(Nothing)
            Catch
                Return Nothing
            End Try
        End Function

        ' ==================== 设置值 ====================

        Public Function SetValue(val As Object) As RangeCOM Implements IRangeCOM.SetValue
            ' Returns Me in every case so calls can be chained. When no usable range exists the
            ' write is skipped silently.
            If Not EnsureUsableRange() Then Return Me
            Try
                _range.Value = val
            Catch ex As Exception
                ' Write errors go only to the console; the caller cannot tell that the value was
                ' not set.
                Console.WriteLine("[RangeCOM.SetValue] 异常: " & ex.Message)
            End Try
            Return Me
        End Function

        ''' <summary>
        ''' 设置多个数据（逻辑同 SetValue，语义上区分单值和多值场景）
        ''' </summary>
        Public Function SetValues(values As Object) As RangeCOM Implements IRangeCOM.SetValues
            ' Same flow as SetValue: chainable, skipped without a usable range, and errors only
            ' logged to the console.
            If Not EnsureUsableRange() Then Return Me
            Try
                _range.Value = values
            Catch ex As Exception
                Console.WriteLine("[RangeCOM.SetValues] 异常: " & ex.Message)
            End Try
            Return Me
        End Function

        ' ==================== 获取内容 ====================

        Public Function GetText() As String Implements IRangeCOM.GetText
            ' Unlike GetValue, EnsureRange runs only when _range is still Nothing. Failure gives
            ' an empty string.
            If _range Is Nothing AndAlso Not EnsureRange() Then Return ""
            Try
                Return _range.Text
            Catch
                Return ""
            End Try
        End Function

        Public Function GetFormula() As String Implements IRangeCOM.GetFormula
            ' Same guard as GetText. A formula read that fails also returns an empty string.
            If _range Is Nothing AndAlso Not EnsureRange() Then Return ""
            Try
                Return _range.Formula
            Catch
                Return ""
            End Try
        End Function

    End Class
End Namespace
