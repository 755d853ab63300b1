' Times two ways of reading the same number of worksheet rows: many small reads, either by direct
' Range.Value2 calls or through RangeCOM addressing, against one contiguous Range.Value2 read. It
' also provides private helpers that normalize and classify ID lists, find header columns, read
' single columns, and parse row order and item numbers. ReadRowsBenchmark runs in a fixed order:
' resolve the sheet and its data bounds, plan the row segments, do an untimed warm-up read, time
' the segment reads, time their assembly into one 1-based array, time the baseline read, then fill
' the result dictionary. The SD_ helpers share no state. SD_ReadAuxOrder builds on SD_ReadColumn,
' which copies through SD_ArrGet and SD_ArrSet, and SD_NormalizeIds feeds every item to SD_NormId
' and calls itself on unwrapped Value2 values. Option Strict Off is required because the sheet,
' range and idList objects are accessed late-bound.
Option Strict Off

Imports System.Linq
Imports System.IO
Imports System.Runtime.InteropServices
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM

Namespace ExcelHelper

    Partial Public Class ExcelHelper

        ' ======================================================================
        '  性能基准测试：分段分批 vs 单段整块
        '
        '  用途：对比 ReadRows 分段读取方案和一整块读取的耗时差异
        '  参数：
        '    wb          - 工作簿名
        '    sht         - 工作表名
        '    mode        - "segment"(分段不同段之间有间隔) | "chunk"(分段顺序排列不间隔) | "rangecom"(用RangeCOM寻址分段)
        '    rowsPerRead - 每段读多少行（默认1）
        '    readCount   - 读几段（默认100）
        '    startRow    - 从第几行开始（默认2，跳表头）
        '    columns     - 列范围，如 "A:Z"（默认工作表实际使用范围）
        '    returnArray - 是否在结果中返回拼接后的二维数组（默认False）
        '
        '  返回词典包含以下字段：
        '    模式           - segment | chunk | rangecom
        '    段数           - 实际读取的段数
        '    每段行数       - 每段的行数
        '    总行数         - 拼接后的总行数
        '    列数           - 总列数
        '    分段读取ms     - 所有分段读取的耗时
        '    拼接ms         - 仅数组拼接的耗时
        '    单次读取平均ms - 分段读取总ms / 段数
        '    基线整块ms     - 一个整块大范围 Value2 读取耗时
        '    基线整块行数   - 整块读取返回的行数（用于健全性检查）
        '    分段是整块倍数 - (分段读取ms + 拼接ms) / 整块ms（越大分段开销越大）
        '    数组           - 拼接后的二维数组（仅 returnArray=true 时返回）
        '    错误           - 异常/错误信息（正常时不返回）
        '
        '  使用示例（VBScript）：
        '    r = Excel.ReadRowsBenchmark() ' 100段各1行
        '    r = Excel.ReadRowsBenchmark(sht:="Sheet1", rowsPerRead:=1, readCount:=100)
        '    r = Excel.ReadRowsBenchmark(sht:="Sheet1", rowsPerRead:=5, readCount:=50, returnArray:=True)
        ' ======================================================================

        ' 基准测试返回词典：
        '   out("模式")          - 读取方式：segment / chunk / rangecom
        '   out("段数")          - 分段读取的段数
        '   out("每段行数")      - 每段读取的行数
        '   out("总行数")        - 最终拼接后的行数
        '   out("列数")          - 拼接后的列数
        '   out("分段读取ms")    - 所有分段读取耗时（ms）
        '   out("拼接ms")        - 数组拼接耗时（ms）
        '   out("单次读取平均ms") - 分段读取总ms / 段数
        '   out("基线整块ms")    - 一整块大范围读取的耗时（ms）
        '   out("基线整块行数")  - 整块读取返回的行数（健全性检查）
        '   out("分段是整块倍数")  - (分段读取ms + 拼接ms) / 整块ms，越大分段开销越大
        '   out("数组")          - 拼接后的二维数组（仅 returnArray=true 时有此字段）

        Function ReadRowsBenchmark(Optional wb As String = "", Optional sht As String = "", _
                                    Optional mode As String = "segment", _
                                    Optional rowsPerRead As Integer = 1, _
                                    Optional readCount As Integer = 100, _
                                    Optional startRow As Integer = 2, _
                                    Optional columns As Object = Nothing, _
                                    Optional returnArray As Boolean = False) As DictionaryCOM.DictionaryCOM Implements IExcelHelper.ReadRowsBenchmark

            Dim out As New DictionaryCOM.DictionaryCOM
            ' One Stopwatch is restarted for each timed phase, so each elapsed value covers only
            ' its own phase.
            Dim sw As New Stopwatch()
            Dim ws As Object = Nothing
            Dim rng As Object = Nothing

            ' Every failure path, including exceptions, returns the dictionary with an "错误" entry
            ' rather than throwing, and Finally releases whatever COM range and sheet are still
            ' held.
            Try
                ' ---- 参数校验 ----
                If rowsPerRead < 1 Then rowsPerRead = 1
                ' Values below 1 are raised to 1 silently, so a zero or negative argument never
                ' produces an empty or backwards segment.
                If readCount < 1 Then readCount = 1

                ' 规范化 mode
                Dim md As String = If(mode Is Nothing, "segment", mode.Trim().ToLower())
                ' An unrecognized mode, or an absent one, falls back to "segment", so the "模式"
                ' entry always holds one of the three modes.
                If md <> "chunk" AndAlso md <> "rangecom" Then md = "segment"

                out.Add("模式", md, False)
                out.Add("段数", readCount, False)
                out.Add("每段行数", rowsPerRead, False)

                ' ---- 定位工作表 ----
                ws = ResolveTargetSheet(wb, sht, "excel")
                If ws Is Nothing Then
                    out.Add("错误", "未找到工作表", False)
                    Return out
                End If

                ' ---- 确定列范围 ----
                ' 先获取工作表实际数据边界，限制列范围不超过实际数据
                Dim sFirstRow As Integer, sFirstCol As Integer, sLastRow As Integer, sLastCol As Integer
                ' The data bounds drive the default columns and cap the rows. Segments never start
                ' above the first data row or run past the last one.
                If Not GetDataBounds(ws, sFirstRow, sFirstCol, sLastRow, sLastCol) Then
                    out.Add("错误", "工作表无数据", False)
                    Return out
                End If

                Dim colStart As Integer = sFirstCol
                Dim colEnd As Integer = sLastCol

                ' An explicit column spec replaces the data bounds. For example, "B:D" gives
                ' columns 2 to 4, and a single letter such as "C" gives 3 to 3.
                If columns IsNot Nothing AndAlso Not (TypeOf columns Is String AndAlso CStr(columns).Trim() = "") Then
                    Dim cParts() As String = CStr(columns).Trim().Split(":"c)
                    colStart = ColumnLetterToIndex(cParts(0).Trim())
                    colEnd = If(cParts.Length > 1, ColumnLetterToIndex(cParts(1).Trim()), colStart)
                End If

                Dim colAddr_So As String = ColumnIndexToLetter(colStart)
                Dim colAddr_Eo As String = ColumnIndexToLetter(colEnd)

                ' ---- 生成行段列表 ----
                Dim rowSegments As New List(Of Tuple(Of Integer, Integer))() ' (startRow, endRow)
                ' Planning starts from the later of the requested start row and the first data
                ' row.
                Dim currRow As Integer = Math.Max(startRow, sFirstRow)

                ' Worked example with startRow 2, rowsPerRead 3, readCount 3 and last data row
                ' 100: chunk mode gives rows 2-4, 5-7 and 8-10.
                If md = "chunk" Then
                    ' chunk: 顺序排列，不留间隔
                    For si As Integer = 1 To readCount
                        Dim segEnd As Integer = currRow + rowsPerRead - 1
                        If segEnd > sLastRow Then Exit For
                        rowSegments.Add(Tuple.Create(currRow, segEnd))
                        currRow = segEnd + 1
                    Next
                Else
                    ' segment / rangecom: 段之间留 rowsPerRead 行间隔
                    For si As Integer = 1 To readCount
                        ' Planning stops at the first segment that would pass the last data row,
                        ' so fewer than readCount segments may be produced.
                        Dim segEnd As Integer = currRow + rowsPerRead - 1
                        If segEnd > sLastRow Then Exit For
                        rowSegments.Add(Tuple.Create(currRow, segEnd))
                        ' Each step skips a gap as tall as a segment. With the same example,
                        ' segment mode gives rows 2-4, 8-10 and 14-16.
                        currRow = currRow + rowsPerRead * 2
                    Next
                End If

                ' Reached when even the first segment would end past the last data row, for
                ' example 5 rows per read with only 3 data rows left.
                If rowSegments.Count = 0 Then
                    out.Add("错误", "可用行数不足", False)
                    Return out
                End If

                ' The reported segment count and the per-read average both use the number of
                ' segments actually planned, not the number requested.
                readCount = rowSegments.Count
                out.Add("段数", readCount, False)

                ' ---- 先读第一段取列数 ----
                Dim colCount_Total As Integer = 1

                ' This warm-up read of the first segment sits outside the timed region. It only
                ' fixes the column count used to size placeholders and the final array.
                rng = ws.Range(colAddr_So & rowSegments(0).Item1 & ":" & colAddr_Eo & rowSegments(0).Item2)
                Dim warmValue As Object = rng.Value2

                ReleaseComObject(rng)
                rng = Nothing

                ' A single-cell Value2 is a scalar, not an array, so the column count then stays
                ' at its initial value of 1.
                If TypeOf warmValue Is Array Then
                    colCount_Total = CType(warmValue, Array).GetLength(1)
                End If
                ReleaseComObject(warmValue)

                ' ---- 分段读取 ----
                Dim segments As New List(Of Array)
                Dim tableName As String = CStr(ws.Name)

                sw.Restart()

                ' In rangecom mode each segment address is prefixed with the sheet name, so
                ' RangeCOM resolves the sheet by name on every read.
                If md = "rangecom" Then
                    ' 使用 RangeCOM 方式：模拟实战中的寻址-读取路径
                    Dim rcObj As New VelreDex.RangeCOM.RangeCOM

                    For Each seg In rowSegments
                        Dim addr As String = tableName & "!" & colAddr_So & seg.Item1 & ":" & colAddr_Eo & seg.Item2
                        Dim segRC = rcObj.FromAddress(addr, "excel", "", "")

                        Dim v = segRC.To2DArray(Nothing)

                        ' Results are normalized just as in the Value2 branch below, so the
                        ' assembly step only ever receives 2-D arrays.
                        If TypeOf v Is Array Then
                            segments.Add(CType(v, Array))
                        ElseIf v IsNot Nothing Then
                            Dim tmp = Array.CreateInstance(GetType(Object), {1, 1}, {1, 1})
                            tmp.SetValue(If(v Is DBNull.Value, Nothing, v), 1, 1)
                            segments.Add(tmp)
                        Else
                            ' A Nothing result still adds a correctly sized empty block, so the
                            ' assembled row count still counts that segment.
                            Dim tmp = Array.CreateInstance(GetType(Object), {seg.Item2 - seg.Item1 + 1, colCount_Total}, {1, 1})
                            segments.Add(tmp)
                        End If
                    Next
                Else
                    ' segment / chunk: 直接用 Range.Value2
                    For Each seg In rowSegments
                        ' Each range is released straight after its Value2 read and the variable
                        ' is cleared, so the Finally block cannot release it a second time.
                        rng = ws.Range(colAddr_So & seg.Item1 & ":" & colAddr_Eo & seg.Item2)
                        Dim v = rng.Value2

                        ReleaseComObject(rng)
                        rng = Nothing

                        If v Is Nothing Then
                            Dim tmp = Array.CreateInstance(GetType(Object), {seg.Item2 - seg.Item1 + 1, colCount_Total}, {1, 1})
                            segments.Add(tmp)
                        ElseIf Not TypeOf v Is Array Then
                            Dim tmp = Array.CreateInstance(GetType(Object), {1, 1}, {1, 1})
                            tmp.SetValue(If(v Is DBNull.Value, Nothing, v), 1, 1)
                            segments.Add(tmp)
                        Else
                            segments.Add(CType(v, Array))
                        End If
                    Next
                End If

                sw.Stop()
                Dim segReadMs As Long = sw.ElapsedMilliseconds

                ' ---- 拼接数组 ----
                sw.Restart()

                ' The row count is summed from the actual segment arrays, so a 1x1 wrapped scalar
                ' counts as one row.
                Dim totalRows As Integer = 0
                For Each segArr As Array In segments
                    totalRows += segArr.GetLength(0)
                Next

                ' The final array is 1-based in both dimensions, matching the layout of Excel
                ' Value2 arrays.
                Dim finalArr As Array = Array.CreateInstance(GetType(Object), {totalRows, colCount_Total}, {1, 1})
                Dim fIdx As Integer = 1

                For Each segArr As Array In segments
                    Dim sFirst As Integer = segArr.GetLowerBound(0)
                    Dim sLeft As Integer = segArr.GetLowerBound(1)
                    Dim sRows As Integer = segArr.GetLength(0)
                    Dim sCols As Integer = segArr.GetLength(1)
                    For sr As Integer = 0 To sRows - 1
                        ' Each segment is copied by its own lower bounds. Columns beyond the
                        ' warm-up count are dropped, and missing columns stay Nothing.
                        For sc As Integer = 0 To Math.Min(sCols, colCount_Total) - 1
                            finalArr.SetValue(segArr.GetValue(sFirst + sr, sLeft + sc), fIdx, sc + 1)
                        Next
                        fIdx += 1
                    Next
                Next

                sw.Stop()
                Dim assembleMs As Long = sw.ElapsedMilliseconds

                ' ---- 基线：一整块大范围读取 ----
                sw.Restart()

                ' The baseline covers as many rows as were assembled, starting at the first
                ' segment. In segment and rangecom modes the gaps between segments are inside this
                ' block, so it reads the same number of rows but not the same rows.
                Dim bigRng As Object = ws.Range(colAddr_So & rowSegments(0).Item1 & ":" & colAddr_Eo & (rowSegments(0).Item1 + totalRows - 1))

                Dim bigValue As Object = bigRng.Value2

                ReleaseComObject(bigRng)

                sw.Stop()
                Dim singleReadMs As Long = sw.ElapsedMilliseconds

                Dim singleRows As Integer = 0
                ' The baseline row count is a sanity check: it should equal the total row count
                ' unless the read returned a scalar.
                If TypeOf bigValue Is Array Then singleRows = CType(bigValue, Array).GetLength(0)
                ReleaseComObject(bigValue)


                ' ---- 结果 ----
                out.Add("总行数", totalRows, False)
                out.Add("列数", colCount_Total, False)
                out.Add("分段读取ms", segReadMs, False)
                out.Add("拼接ms", assembleMs, False)
                out.Add("单次读取平均ms", If(readCount > 0, Math.Round(segReadMs * 1.0 / readCount, 2), 0), False)
                out.Add("基线整块ms", singleReadMs, False)
                out.Add("基线整块行数", singleRows, False)
                ' For example, 40 ms of segment reads plus 2 ms of assembly against a 6 ms
                ' baseline gives 7.0. A baseline that rounds to 0 ms reports 0 instead of dividing
                ' by zero.
                out.Add("分段是整块倍数", If(singleReadMs > 0, Math.Round((segReadMs + assembleMs) * 1.0 / singleReadMs, 1), 0), False)

                If returnArray Then
                    out.Add("数组", finalArr, False)
                End If

                ' Console 简要对比
                Console.WriteLine($"[ReadRowsBenchmark] 模式={md} 段数={readCount} 每段={rowsPerRead}行 总={totalRows}行×{colCount_Total}列 " & _
                                  $"| 分段读取={segReadMs}ms(均{If(readCount > 0, Math.Round(segReadMs * 1.0 / readCount, 2), 0)}ms/次) 拼接={assembleMs}ms " & _
                                  $"| 整块基线={singleReadMs}ms | 分段/整块={If(singleReadMs > 0, Math.Round((segReadMs + assembleMs) * 1.0 / singleReadMs, 1), 0)}倍")

                Return out

            Catch ex As Exception
                ' A partial result is possible here, because entries added before the exception
                ' stay in the dictionary next to the error.
                out.Add("错误", ex.Message, False)
                Return out
            Finally
                ReleaseComObject(rng)
                ReleaseComObject(ws)
            End Try
        End Function

        ' 基准测试专用 Range 构建（跳过列边界检查）
        Private Function BuildBenchRange(sheet As Object, rowStart As Integer, rowEnd As Integer, colAddr As String) As Object
            ' Builds a range from a column spec in the same "B:D" or single-letter form as
            ' ReadRowsBenchmark. An empty spec falls back to the sheet's data-bound columns.
            Dim cIdxS As Integer, cIdxE As Integer

            If String.IsNullOrEmpty(colAddr) Then
                ' 不限定列，用工作表实际使用范围
                Dim fr As Integer, fc As Integer, lr As Integer, lc As Integer
                ' The success result of GetDataBounds is not checked here, so the column indices
                ' are whatever it leaves in its ByRef outputs.
                GetDataBounds(sheet, fr, fc, lr, lc)
                cIdxS = fc : cIdxE = lc
            Else
                Dim cp() As String = colAddr.Split(":"c)
                cIdxS = ColumnLetterToIndex(cp(0).Trim())
                cIdxE = If(cp.Length > 1, ColumnLetterToIndex(cp(1).Trim()), cIdxS)
            End If

            Dim addrStr As String = ColumnIndexToLetter(cIdxS) & rowStart & ":" & ColumnIndexToLetter(cIdxE) & rowEnd
            Return sheet.Range(addrStr)

        End Function


        ' Strict Off（V2.0）语境下 Array(idx) 行为不稳，统一手工 Lower+n-1 索引
        Private Shared Function SD_ArrGet(a As Array, i As Integer, j As Integer) As Object
            ' Maps 1-based logical indices onto the array's real lower bounds. For example, on a
            ' 0-based array, (1,1) reads element (0,0). A Nothing array yields Nothing.
            If a Is Nothing Then Return Nothing
            Return a.GetValue(a.GetLowerBound(0) + i - 1, a.GetLowerBound(1) + j - 1)
        End Function

        ''' <summary>
        ''' Same index mapping as SD_ArrGet, but there is no Nothing check, so the caller must pass
        ''' an allocated array.
        ''' </summary>
        Private Shared Sub SD_ArrSet(a As Array, i As Integer, j As Integer, v As Object)
            a.SetValue(v, a.GetLowerBound(0) + i - 1, a.GetLowerBound(1) + j - 1)
        End Sub

        Private Function SD_ResolveColor(extraColor As Object) As Integer
            ' Reflection.Missing is what an omitted optional COM argument arrives as, so it is
            ' treated like Nothing.
            If extraColor IsNot Nothing AndAlso Not (TypeOf extraColor Is System.Reflection.Missing) Then
                Try
                    ' A value that CInt cannot convert is swallowed here and the default below is
                    ' used.
                    Return CInt(extraColor)
                Catch
                End Try
            End If
            ' Any absent, omitted or unconvertible color ends here with this fixed default value.
            Return 10284031 ' 默认高亮色
        End Function

        Private Function SD_NormId(v As Object) As String
            ' Returns "" for empty input, and callers drop "" entries, so blank cells never become
            ' IDs.
            If v Is Nothing OrElse v Is DBNull.Value Then Return ""
            Try
                If TypeOf v Is Double OrElse TypeOf v Is Single Then
                    ' Numbers are formatted with no decimals, so a cell value of 12345.0 becomes
                    ' "12345", matching the same ID typed as text.
                    Return CDbl(v).ToString("0")
                ElseIf TypeOf v Is Date Then
                    ' Date cells are treated as having no ID.
                    Return ""
                Else
                    ' Text is trimmed and upper-cased, so " e123 " becomes "E123" and matches
                    ' "E123" elsewhere.
                    Return CStr(v).Trim().ToUpperInvariant()
                End If
            Catch
                Return ""
            End Try
        End Function

        Private Function SD_DetectIdType(ids As List(Of String)) As String
            ' Unified and customs numbers mixed in one list give "" (the caller aborts: "不可混传").
            Dim found As String = ""
            ' Empty strings and IDs that match neither pattern are skipped, so an unclassifiable
            ' entry does not stop detection.
            For Each s In ids
                If String.IsNullOrEmpty(s) Then Continue For
                Dim t As String = ""
                Dim c = s(0)
                If c = "I"c OrElse c = "E"c Then t = "统一编号"
                ' An ID of exactly 18 characters, all ASCII digits, is classified as "海关编号".
                If s.Length = 18 Then
                    Dim allDigit = True
                    For Each ch In s
                        If ch < "0"c OrElse ch > "9"c Then allDigit = False : Exit For
                    Next
                    If allDigit Then t = "海关编号"
                End If
                If t = "" Then Continue For
                If found <> "" AndAlso t <> found Then Return ""
                found = t
            Next
            Return found
        End Function

        Private Function SD_NormalizeIds(idList As Object, warns As List(Of String)) As List(Of String)
            Dim result As New List(Of String)
            ' An omitted COM argument gives an empty list, so the caller sees no IDs.
            If idList Is Nothing OrElse TypeOf idList Is System.Reflection.Missing Then Return result

            Try
                ' A RangeCOM is unwrapped to its raw range and its Value2 is normalized
                ' recursively. A failed Value2 read leaves the list empty.
                If TypeOf idList Is VelreDex.RangeCOM.RangeCOM Then
                    Dim rgRaw = ExtractRange(idList)
                    Dim v2 As Object = Nothing

                    Try
                        v2 = rgRaw.Value2
                    Catch
                    End Try

                    If v2 IsNot Nothing Then Return SD_NormalizeIds(v2, warns)

                    Return result
                End If

                If TypeOf idList Is VelreDex.ListCOM.ListCOM Then
                    Dim arr = ConvertListComToArray(CType(idList, VelreDex.ListCOM.ListCOM))

                    For Each item In arr
                        Dim s = SD_NormId(item)
                        If s <> "" Then result.Add(s)
                    Next

                ElseIf TypeOf idList Is Array Then
                    Dim a As Array = CType(idList, Array)

                    ' One-dimensional arrays are walked from their own lower bound, so both
                    ' 0-based and 1-based arrays work.
                    If a.Rank = 1 Then
                        For i = 0 To a.Length - 1
                            Dim s = SD_NormId(a.GetValue(a.GetLowerBound(0) + i))
                            If s <> "" Then result.Add(s)
                        Next

                    ElseIf a.Rank = 2 Then
                        Dim rows As Integer = a.GetLength(0)
                        Dim cols As Integer = a.GetLength(1)

                        ' A 2-D array is accepted only as a single column or a single row, such as
                        ' Value2 from "A2:A50" or "A2:Z2".
                        If cols = 1 Then
                            For i = 0 To rows - 1
                                Dim s = SD_NormId(a.GetValue(a.GetLowerBound(0) + i, a.GetLowerBound(1)))
                                If s <> "" Then result.Add(s)
                            Next
                        ElseIf rows = 1 Then
                            For i = 0 To cols - 1
                                Dim s = SD_NormId(a.GetValue(a.GetLowerBound(0), a.GetLowerBound(1) + i))
                                If s <> "" Then result.Add(s)
                            Next
                        Else
                            ' Any other shape adds a warning and returns an empty list rather than
                            ' guessing an orientation.
                            warns.Add("编号清单为多行多列二维数组（仅支持一维/单行/单列），已忽略并改按表头顺序排序")
                        End If
                    Else
                        warns.Add("编号清单数组维度不支持（仅支持一维/单行/单列），已忽略并改按表头顺序排序")
                    End If

                ElseIf TypeOf idList Is String Then
                    Dim s = SD_NormId(idList)
                    If s <> "" Then result.Add(s)
                Else
                    ' Any other object gets a late-bound Value2 attempt. When that yields an
                    ' array, string or number, it is normalized recursively; otherwise the object
                    ' itself goes through SD_NormId.
                    Dim v2 As Object = Nothing

                    Try
                        v2 = idList.Value2
                    Catch
                    End Try

                    If v2 IsNot Nothing AndAlso (TypeOf v2 Is Array OrElse TypeOf v2 Is String OrElse TypeOf v2 Is Double OrElse TypeOf v2 Is Single) Then
                        Return SD_NormalizeIds(v2, warns)
                    End If

                    Dim s = SD_NormId(idList)
                    If s <> "" Then result.Add(s)
                End If
            Catch ex As Exception
                ' Parse errors become a warning, and whatever IDs were collected before the error
                ' are still returned. Duplicates are kept throughout.
                warns.Add($"编号清单解析异常：{ex.Message}")
            End Try

            Return result
        End Function

        ''' <summary>
        ''' The cache maps a header title to its 1-based position within the header range. For
        ''' example, with firstCol 3 and position 2 the result is sheet column 4, and 0 means not
        ''' found.
        ''' </summary>
        Private Shared Function SD_FindCol(cache As Dictionary(Of String, Integer), title As String, firstCol As Integer) As Integer
            If cache Is Nothing Then Return 0

            Dim rel As Integer = 0
            If cache.TryGetValue(title, rel) Then Return firstCol + rel - 1

            Return 0
        End Function

        Private Function SD_ReadColumn(sheet As Object, colIdx As Integer, row1 As Integer, row2 As Integer) As Array
            ' Returns a 1x1 empty array when the range is inverted, so callers always get at least
            ' one row.
            If row2 < row1 Then
                Return Array.CreateInstance(GetType(Object), {1, 1}, {1, 1})
            End If

            Dim rng As Object = Nothing

            Try
                ' Cells-based corners avoid building an address string from the column index.
                rng = sheet.Range(sheet.Cells(row1, colIdx), sheet.Cells(row2, colIdx))
                Dim raw As Object = rng.Value2
                Dim n As Integer = row2 - row1 + 1

                ' On success the result is an n x 1 array based at 1, whatever bounds Value2 used.
                If raw Is Nothing OrElse TypeOf raw Is DBNull Then
                    Return Array.CreateInstance(GetType(Object), {n, 1}, {1, 1})
                ElseIf TypeOf raw Is Array Then
                    Dim a As Array = CType(raw, Array)
                    Dim outArr As Array = Array.CreateInstance(GetType(Object), {n, 1}, {1, 1})

                    For i = 1 To n
                        SD_ArrSet(outArr, i, 1, SD_ArrGet(a, i, 1))
                    Next

                    Return outArr
                Else
                    ' A scalar Value2 comes only from a one-row range, so a 1x1 array fully
                    ' represents it.
                    Dim outArr As Array = Array.CreateInstance(GetType(Object), {1, 1}, {1, 1})
                    outArr.SetValue(raw, 1, 1)
                    Return outArr
                End If
            Catch
                ' On any COM error the caller still gets an empty column of the expected height,
                ' at least one row.
                Dim n As Integer = Math.Max(1, row2 - row1 + 1)
                Return Array.CreateInstance(GetType(Object), {n, 1}, {1, 1})
            Finally
                ReleaseComObject(rng)
            End Try
        End Function

        Private Function SD_ReadAuxOrder(sheet As Object, auxColPos As Integer, dataRow1 As Integer, dataRow2 As Integer) As Integer()
            Dim n As Integer = dataRow2 - dataRow1 + 1
            ' The array is declared 0 to n, and only slots 1 to n are filled, so index i lines up
            ' with the i-th data row.
            Dim order(n) As Integer

            If auxColPos > 0 Then
                Dim aux As Array = SD_ReadColumn(sheet, auxColPos, dataRow1, dataRow2)

                For i = 1 To n
                    Dim v As Object = SD_ArrGet(aux, i, 1)
                    Dim no As Integer = 0

                    ' Numbers from Value2 pass only when their text is an integer, so 5.0 gives 5,
                    ' while 5.5 or "x" fall back to the row position.
                    If v IsNot Nothing AndAlso v IsNot DBNull.Value AndAlso Integer.TryParse(v.ToString().Trim(), no) AndAlso _
                       no >= 1 AndAlso no <= 9999999 Then
                        order(i) = no
                    Else
                        ' For example, aux values 5, "x", 2 give order 5, 2, 2. Duplicate order
                        ' numbers are not rejected here.
                        order(i) = i
                    End If
                Next
            Else
                ' With no aux column, the order is the current row order 1 to n.
                For i = 1 To n
                    order(i) = i
                Next
            End If

            Return order
        End Function

        Private Shared Function SD_ParseItemNo(v As Object) As Integer
            ' -1 is the only "not an item number" result. Every valid result lies between 1 and
            ' 999999.
            If v Is Nothing OrElse v Is DBNull.Value Then Return -1

            Try
                ' Numeric values must be whole within 1e-6, so 3.0000001 gives 3 while 3.5 gives
                ' -1.
                If TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Integer OrElse TypeOf v Is Long Then
                    Dim d = CDbl(v)
                    If d >= 1 AndAlso d <= 999999 AndAlso Math.Abs(d - Math.Round(d)) < 0.000001 Then
                        Return CInt(d)
                    End If
                    Return -1
                End If

                Dim i As Integer

                ' Text must parse as a plain integer after trimming, so " 12 " gives 12, while
                ' "12.0" gives -1.
                If Integer.TryParse(v.ToString().Trim(), i) AndAlso i >= 1 AndAlso i <= 999999 Then
                    Return i
                End If

                Return -1
            Catch
                Return -1
            End Try
        End Function

    End Class


End Namespace
