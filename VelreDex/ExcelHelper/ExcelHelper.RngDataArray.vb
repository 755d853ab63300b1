' Reads cell values from the detected data block of a resolved worksheet and returns them as a
' 1-based two-dimensional Object array. It also returns the block's first or last row as a wrapped
' range. RngDataArray finds the sheet, its data bounds and the requested row window. It then turns
' the column argument (all columns, the user's selection, or a list resolved from the header row)
' into A1 address parts and passes them to ReadAndMergeParts. ReadAndMergeParts reads each part,
' places parts that share a start row side by side, and stacks those groups by row. Column lists
' containing 0 take a separate per-column path that builds the array directly, and RngDataArray
' releases the sheet on every exit that obtained one.
Namespace ExcelHelper
    Partial Public Class ExcelHelper

#Region "RngDataArray"

        ''' <summary>列表拼接合成式取数：列间依次排列，多区域取数叠自然朝下拼接。</summary>
        Public Function RngDataArray(Optional wb As String = "",
                                          Optional sht As String = "",
                                          Optional columns As Object = Nothing,
                                          Optional startRow As Object = 1,
                                          Optional includeHeader As Boolean = False,
                                          Optional anchorRange As Object = "excel") As Object Implements IExcelHelper.RngDataArray
            ' Declared outside the Try so the Catch block can still release the sheet if any later
            ' step throws.
            Dim sheet As Object = Nothing
            Try
                ' Every failure in RngDataArray ends in a Nothing result, never an exception,
                ' because the outer Catch swallows everything.
                sheet = ResolveTargetSheet(wb, sht, anchorRange)
                If sheet Is Nothing Then
                    WriteLog($"[EH取数] sheet=Nothing（wb='{wb}' sht='{sht}' 解析失败，含未命中回退后无活动簿表）")
                    Return Nothing
                End If

                ' 日志用 "工作表@工作簿" 形式
                Dim shtLog As String = "?"
                ' Building the log label touches sheet.Parent, which may throw; the empty Catch
                ' keeps the "?" placeholder instead of aborting the read.
                Try
                    shtLog = CStr(sheet.Name) & "@" & CStr(sheet.Parent.Name)
                Catch
                End Try
                Dim r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer
                ' GetDataBounds fills r1, c1, r2 and c2 by reference; below, r1 is treated as the
                ' header row and c1 as position 1 of the column numbering used for column
                ' arguments.
                If Not GetDataBounds(sheet, r1, c1, r2, c2) Then
                    WriteLog($"[EH取数] 边界探测失败 sheet={shtLog}")
                    ReleaseComObject(sheet)
                    Return Nothing
                End If
                WriteLog($"[EH取数] sheet={shtLog} 边界 r{r1}:{r2} c{c1}:{c2} 列参数={If(columns Is Nothing, "", columns.ToString())} startRow={If(startRow Is Nothing, "Nothing", startRow.ToString())}")

                ' 由 startRow 解析出数据起止行
                Dim sr1 As Integer, sr2 As Integer
                ' ResolveStartRow maps startRow onto the bounds and returns sr1/sr2 as the first
                ' and last rows to read; a False result aborts with Nothing.
                If Not ResolveStartRow(sheet, startRow, r1, r2, sr1, sr2) Then
                    ReleaseComObject(sheet)
                    Return Nothing
                End If
                Dim dataStartRow As Integer = sr1
                Dim dataEndRow As Integer = sr2
                ' 需要表头且起始行在表头之下时，表头单独作为一段读取
                Dim skipHeader As Boolean = includeHeader AndAlso sr1 > r1
                ' When the header is the window's own first row, data proper starts one row lower,
                ' so sr1=1 stores 2; otherwise the window start itself is stored.
                If includeHeader AndAlso Not skipHeader Then
                    _lastSourceStartRow = dataStartRow + 1
                Else
                    _lastSourceStartRow = dataStartRow
                End If

                Dim parts As New List(Of String)
                ' A missing or empty-string column argument means every column from c1 to c2.
                Dim useDefault As Boolean = columns Is Nothing OrElse
                    (TypeOf columns Is String AndAlso String.IsNullOrEmpty(CStr(columns)))

                ' ===== 内置 "选择区域" 列：取用户选区与本表的列相交 =====
                ' 只接受字符串形式 "selection"/"选择区域"(不区分大小写)；
                ' 选区有多个不连续Area时全部纳入(用户圈几列就取几列)
                If Not useDefault AndAlso TypeOf columns Is String Then
                    ' Trim and ToLower make the keyword match ignore case and surrounding spaces;
                    ' any other string falls through to header-based resolution.
                    Dim colKey = CStr(columns).Trim().ToLower()
                    If colKey = "selection" OrElse colKey = "选择区域" Then
                        Dim selColumns = ResolveSelectionColumns(sheet, c1, c2)
                        ' An empty result means the selection does not intersect this sheet's
                        ' columns, and the call returns Nothing rather than falling back to all
                        ' columns.
                        If selColumns <> "" Then
                            columns = selColumns
                            Console.WriteLine($"[RngDataArray] columns=selection → {CStr(columns)} (选区列相交，含所有Area)")
                        Else
                            ' 用户选区与该表完全不相交：不猜默认列，返回空
                            ReleaseComObject(sheet)
                            Return Nothing
                        End If
                    End If
                End If

                ' The same three row layouts recur in every path: a header adjacent to the data
                ' (sr1 = r1+1) is read with it as one block, a gap gives a one-row header part
                ' plus a data part, and no separate header gives only the data window. Example:
                ' r1=1, sr1=5, sr2=10 over B..D yields "B1:D1" and "B5:D10".
                If useDefault Then
                    ' ===== 默认模式：采集 c1 到 c2 之间的所有列 =====
                    If skipHeader AndAlso dataStartRow = r1 + 1 Then
                        ' 表头与数据相连：一段读取
                        parts.Add(ColumnIndexToLetter(c1) & CStr(r1) & ":" & ColumnIndexToLetter(c2) & CStr(dataEndRow))
                    ElseIf skipHeader Then
                        ' 表头与数据不相连：表头一段，数据一段
                        parts.Add(ColumnIndexToLetter(c1) & CStr(r1) & ":" & ColumnIndexToLetter(c2) & CStr(r1))
                        parts.Add(ColumnIndexToLetter(c1) & CStr(dataStartRow) & ":" & ColumnIndexToLetter(c2) & CStr(dataEndRow))
                    Else
                        parts.Add(ColumnIndexToLetter(c1) & CStr(dataStartRow) & ":" & ColumnIndexToLetter(c2) & CStr(dataEndRow))
                    End If
                Else
                    ' ===== 指定列模式：按表头行解析列参数 =====
                    Dim ht As String = ColumnIndexToLetter(c1) & CStr(r1) & ":" & ColumnIndexToLetter(c2) & CStr(r1)
                    ' The column argument is resolved against the header cells of c1..c2 only.
                    Dim headerRng As Object = sheet.Range(ht)
                    Dim colList As Global.VelreDex.ListCOM.ListCOM = Nothing
                    Try
                        Dim headerCom As New Global.VelreDex.RangeCOM.RangeCOM(headerRng)
                        ' The resolved list holds 1-based positions counted from c1, with 0
                        ' standing for a blank output column.
                        colList = DirectCast(headerCom.ResolveColumnsPublic(columns, True), Global.VelreDex.ListCOM.ListCOM)
                    Finally
                        ' Released in Finally so the header range is freed even when resolution
                        ' throws.
                        ReleaseComObject(headerRng)
                    End Try
                    If colList Is Nothing OrElse colList.Count = 0 Then
                        ReleaseComObject(sheet)
                        Return Nothing
                    End If

                    Dim colIndexes As New List(Of Integer)
                    For idx As Integer = 0 To colList.Count - 1
                        colIndexes.Add(CInt(colList(idx)))
                    Next

                    ' Any 0 switches to the per-column path, which keeps every entry as its own
                    ' output column in argument order; the path below drops duplicates and merges
                    ' neighbours.
                    Dim hasBlankColumn As Boolean = colIndexes.Contains(0)
                    If hasBlankColumn Then
                        ' 含空列(0)：逐列读取，保持列参数顺序
                        Dim segments As New List(Of Tuple(Of Integer, Integer))
                        If skipHeader AndAlso dataStartRow = r1 + 1 Then
                            segments.Add(Tuple.Create(Of Integer, Integer)(r1, dataEndRow))
                        ElseIf skipHeader Then
                            segments.Add(Tuple.Create(Of Integer, Integer)(r1, r1))
                            segments.Add(Tuple.Create(Of Integer, Integer)(dataStartRow, dataEndRow))
                        Else
                            segments.Add(Tuple.Create(Of Integer, Integer)(dataStartRow, dataEndRow))
                        End If

                        ' Example: segments (1,1) and (5,10) give totalRows = 1 + 6 = 7.
                        Dim totalRows As Integer = 0
                        For Each seg In segments
                            totalRows += seg.Item2 - seg.Item1 + 1
                        Next

                        Dim colArrays As New List(Of Array)
                        For Each colNo In colIndexes
                            If colNo = 0 Then
                                Dim blankCol As Array = Array.CreateInstance(GetType(Object), New Integer() {totalRows, 1}, New Integer() {1, 1})
                                colArrays.Add(blankCol)
                            Else
                                ' With c1=2 (column B), position 3 maps to 2+3-1 = 4, column D;
                                ' positions outside c1..c2 yield an all-empty column rather than
                                ' an error.
                                Dim sheetCol As Integer = c1 + colNo - 1
                                If sheetCol < c1 OrElse sheetCol > c2 Then
                                    Dim outCol As Array = Array.CreateInstance(GetType(Object), New Integer() {totalRows, 1}, New Integer() {1, 1})
                                    colArrays.Add(outCol)
                                Else
                                    Dim colArr As Array = Array.CreateInstance(GetType(Object), New Integer() {totalRows, 1}, New Integer() {1, 1})
                                    Dim writeRow As Integer = 1
                                    For Each seg In segments
                                        Dim segAddr As String = ColumnIndexToLetter(sheetCol) & CStr(seg.Item1) & ":" & ColumnIndexToLetter(sheetCol) & CStr(seg.Item2)
                                        Dim segRng As Object = sheet.Range(segAddr)
                                        ' Value2 is a scalar for a one-cell segment and a 2-D
                                        ' array otherwise; DateTime values become OLE Automation
                                        ' numbers so dates come out numeric.
                                        Dim segVal As Object = segRng.Value2
                                        If TypeOf segVal Is DateTime Then segVal = CDate(segVal).ToOADate()
                                        ReleaseComObject(segRng)
                                        If segVal Is Nothing Then
                                            ' 空段保持为空
                                        ElseIf Not TypeOf segVal Is Array Then
                                            ' A single cell lands at writeRow, with DBNull stored
                                            ' as Nothing.
                                            colArr.SetValue(If(segVal Is DBNull.Value, Nothing, segVal), writeRow, 1)
                                        Else
                                            Dim segArr As Array = DirectCast(segVal, Array)
                                            Dim lo As Integer = segArr.GetLowerBound(0)
                                            Dim hi As Integer = segArr.GetUpperBound(0)
                                            For rr As Integer = lo To hi
                                                Dim cellVal As Object = segArr.GetValue(rr, segArr.GetLowerBound(1))
                                                If TypeOf cellVal Is DateTime Then cellVal = CDate(cellVal).ToOADate()
                                                ' Indexing relative to the source array's lower
                                                ' bound keeps the copy correct whatever base the
                                                ' returned array uses.
                                                colArr.SetValue(If(cellVal Is DBNull.Value, Nothing, cellVal), writeRow + (rr - lo), 1)
                                            Next
                                        End If
                                        ' writeRow advances by the segment's row count even when
                                        ' the segment read back Nothing, keeping later segments on
                                        ' their own rows.
                                        writeRow += seg.Item2 - seg.Item1 + 1
                                    Next
                                    colArrays.Add(colArr)
                                End If
                            End If
                        Next

                        ' One output column per list entry, in list order, totalRows high, 1-based
                        ' in both dimensions.
                        Dim merged As Array = Array.CreateInstance(GetType(Object), New Integer() {totalRows, colArrays.Count}, New Integer() {1, 1})
                        For colPos As Integer = 0 To colArrays.Count - 1
                            Dim srcCol As Array = colArrays(colPos)
                            Dim srcRows As Integer = srcCol.GetLength(0)
                            Dim copyRows As Integer = Math.Min(totalRows, srcRows)
                            For rowPos As Integer = 1 To copyRows
                                merged.SetValue(srcCol.GetValue(rowPos, 1), rowPos, colPos + 1)
                            Next
                        Next
                        ReleaseComObject(sheet)
                        Return merged
                    End If

                    ' 无空列：去重后合并相邻列为连续区间，按段读取
                    Dim sheetCols As New List(Of Integer)
                    Dim seenCols As New HashSet(Of Integer)
                    For Each colNo In colIndexes
                        Dim sheetCol As Integer = c1 + colNo - 1
                        ' HashSet.Add returns False for a repeat, so duplicate columns and columns
                        ' outside c1..c2 are dropped while first-seen order is kept.
                        If sheetCol >= c1 AndAlso sheetCol <= c2 AndAlso seenCols.Add(sheetCol) Then sheetCols.Add(sheetCol)
                    Next
                    ' If every requested position fell outside the bounds, nothing is read.
                    If sheetCols.Count = 0 Then
                        ReleaseComObject(sheet)
                        Return Nothing
                    End If

                    ' Each element is used as a from/to pair of sheet columns, and each pair
                    ' becomes one rectangular part, cutting the number of Range reads.
                    Dim colRanges As List(Of Integer()) = MergeContiguousPreserveOrder(sheetCols)
                    For Each colRange In colRanges
                        ' Clamping to c1..c2 guards each pair; a pair left empty is skipped.
                        Dim fromCol As Integer = Math.Max(colRange(0), c1)
                        Dim toCol As Integer = Math.Min(colRange(1), c2)
                        If fromCol > toCol Then
                            ' 区间在用量区外，跳过
                        ElseIf skipHeader AndAlso dataStartRow = r1 + 1 Then
                            parts.Add(ColumnIndexToLetter(fromCol) & CStr(r1) & ":" & ColumnIndexToLetter(toCol) & CStr(dataEndRow))
                        ElseIf skipHeader Then
                            parts.Add(ColumnIndexToLetter(fromCol) & CStr(r1) & ":" & ColumnIndexToLetter(toCol) & CStr(r1))
                            parts.Add(ColumnIndexToLetter(fromCol) & CStr(dataStartRow) & ":" & ColumnIndexToLetter(toCol) & CStr(dataEndRow))
                        Else
                            parts.Add(ColumnIndexToLetter(fromCol) & CStr(dataStartRow) & ":" & ColumnIndexToLetter(toCol) & CStr(dataEndRow))
                        End If
                    Next
                End If

                ' Reachable when every column pair was skipped.
                If parts.Count = 0 Then
                    ReleaseComObject(sheet)
                    Return Nothing
                End If
                ' 多部分：拼接
                Dim result As Object = ReadAndMergeParts(sheet, parts)
                ReleaseComObject(sheet)
                Return result
            Catch ex As Exception
                ' The exception may arrive after the sheet was resolved, so it is released here
                ' too.
                If sheet IsNot Nothing Then ReleaseComObject(sheet)
                Return Nothing
            End Try
        End Function

        ' 逐段读取 Value2（日期转为数字），按起始行分组：组内横向拼接，组间纵向叠放
        Private Function ReadAndMergeParts(sheet As Object, parts As List(Of String)) As Object
            ' arrays and startRows run in parallel: entry i holds the values and top sheet row of
            ' parts(i).
            Dim arrays As New List(Of Array)
            Dim startRows As New List(Of Integer)
            ' Caps the DateTime conversion log at five entries per call.
            Dim logCount As Integer = 0
            For Each part In parts
                Dim rng As Object = sheet.Range(part)
                ' The part's top row is the grouping key: parts with the same top row end up side
                ' by side.
                startRows.Add(CInt(rng.Row))
                Dim v As Object = rng.Value2
                If TypeOf v Is DateTime Then
                    Dim oaValue As Double = CDate(v).ToOADate()
                    If logCount < 5 Then
                        WriteLog($"[EH取数] Value2返回DateTime '{v.ToString()}' 区域{part} → 转数字 {oaValue.ToString()}")
                        logCount += 1
                    End If
                    v = oaValue
                End If
                ' An empty read still contributes a 1x1 cell so the part keeps a slot in its
                ' group.
                If v Is Nothing Then
                    Dim emptyArr As Array = Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1})
                    arrays.Add(emptyArr)
                ElseIf Not TypeOf v Is Array Then
                    Dim cellArr As Array = Array.CreateInstance(GetType(Object), New Integer() {1, 1}, New Integer() {1, 1})
                    cellArr.SetValue(If(v Is DBNull.Value, Nothing, v), 1, 1)
                    arrays.Add(cellArr)
                Else
                    Dim valArr As Array = DirectCast(v, Array)
                    For r As Integer = valArr.GetLowerBound(0) To valArr.GetUpperBound(0)
                        For c As Integer = valArr.GetLowerBound(1) To valArr.GetUpperBound(1)
                            Dim cell As Object = valArr.GetValue(r, c)
                            ' Dates inside a multi-cell read are replaced in place in the array
                            ' Value2 returned.
                            If TypeOf cell Is DateTime Then valArr.SetValue(CDate(cell).ToOADate(), r, c)
                        Next
                    Next
                    arrays.Add(valArr)
                End If
                ReleaseComObject(rng)
            Next

            If arrays.Count = 0 Then Return Nothing
            ' A single part is returned exactly as read, keeping whatever bounds Value2 produced.
            If arrays.Count = 1 Then Return arrays(0)

            ' 分组：按起始行分组，起始行相同的段横向拼接
            Dim groups As New Dictionary(Of Integer, List(Of Array))
            ' groupKeys records each distinct start row once, giving an ordering the dictionary
            ' alone does not.
            Dim groupKeys As New List(Of Integer)
            For idx As Integer = 0 To arrays.Count - 1
                Dim arr = arrays(idx)
                Dim gr = startRows(idx)
                If Not groups.ContainsKey(gr) Then
                    groups(gr) = New List(Of Array)()
                    groupKeys.Add(gr)
                End If
                groups(gr).Add(arr)
            Next

            ' 按起始行升序排序
            groupKeys.Sort()

            ' 总行数为各组行数之和，列数取各组列数之和的最大值
            Dim result2Rows As Integer = 0
            Dim maxCols As Integer = 0
            For Each k In groupKeys
                ' A group's height comes from its first array and its width is the sum of its
                ' arrays' widths; the widest group sets maxCols. Example: heights 1 and 6 for
                ' groups at rows 1 and 5, each two parts wide 2 and 1, give 7 rows by 3 columns.
                result2Rows += groups(k)(0).GetLength(0)
                Dim kColSum As Integer = 0
                For Each arr In groups(k)
                    kColSum += arr.GetLength(1)
                Next
                If kColSum > maxCols Then maxCols = kColSum
            Next

            ' Cells not covered by a narrower group stay Nothing.
            Dim result2 As Array = Array.CreateInstance(GetType(Object), New Integer() {result2Rows, maxCols}, New Integer() {1, 1})
            Dim rowOffset = 0

            For Each k In groupKeys
                Dim groupArrays = groups(k)
                Dim colOffset = 1
                For Each arr In groupArrays
                    Dim h = arr.GetLength(0)
                    Dim w = arr.GetLength(1)
                    Dim lb0 = arr.GetLowerBound(0)
                    Dim lb1 = arr.GetLowerBound(1)
                    For i = 0 To h - 1
                        For j = 0 To w - 1
                            ' Source indices are offset by each array's own lower bounds, while
                            ' output positions are 1-based.
                            result2(rowOffset + i + 1, colOffset + j) = arr.GetValue(lb0 + i, lb1 + j)
                        Next
                    Next
                    colOffset += w
                Next
                ' The next group starts below this one, offset by the first array's height.
                rowOffset += groupArrays(0).GetLength(0)
            Next

            Return result2
        End Function

#End Region

#Region "RngFirstRow/RngLastRow"

        ''' <summary>首行：返回自动探测的数据区首行。返回 COM Range 需要调用者自行释放。</summary>
        Public Function RngFirstRow(Optional wb As String = "",
                                         Optional sht As String = "",
                                         Optional anchorRange As Object = "excel") As Global.VelreDex.RangeCOM.RangeCOM Implements IExcelHelper.RngFirstRow
            Try
                Dim sheet = ResolveTargetSheet(wb, sht, anchorRange)
                ' Failures return a RangeCOM wrapping Nothing rather than Nothing, so callers
                ' always receive an object.
                If sheet Is Nothing Then Return New Global.VelreDex.RangeCOM.RangeCOM(Nothing)
                Dim r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer
                If Not GetDataBounds(sheet, r1, c1, r2, c2) Then
                    ReleaseComObject(sheet) : Return New Global.VelreDex.RangeCOM.RangeCOM(Nothing)
                End If
                ' Only the first detected row across c1..c2, e.g. "B1:F1" for bounds B1:F20.
                Dim rg As String = ColumnIndexToLetter(c1) & CStr(r1) & ":" & ColumnIndexToLetter(c2) & CStr(r1)
                ' The sheet is released once the Range is obtained; the Range itself goes into the
                ' wrapper for the caller to release.
                Dim result = sheet.Range(rg) : ReleaseComObject(sheet)
                Return New Global.VelreDex.RangeCOM.RangeCOM(result)
            Catch
                Return New Global.VelreDex.RangeCOM.RangeCOM(Nothing)
            End Try
        End Function

        ''' <summary>末行：返回自动探测的数据区末行。返回 COM Range 需要调用者自行释放。</summary>
        Public Function RngLastRow(Optional wb As String = "",
                                        Optional sht As String = "",
                                        Optional anchorRange As Object = "excel") As Global.VelreDex.RangeCOM.RangeCOM Implements IExcelHelper.RngLastRow
            Try
                Dim sheet = ResolveTargetSheet(wb, sht, anchorRange)
                If sheet Is Nothing Then Return New Global.VelreDex.RangeCOM.RangeCOM(Nothing)
                Dim r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer
                If Not GetDataBounds(sheet, r1, c1, r2, c2) Then
                    ReleaseComObject(sheet) : Return New Global.VelreDex.RangeCOM.RangeCOM(Nothing)
                End If
                ' Built from r2, the last detected row, e.g. "B20:F20" for bounds B1:F20.
                Dim rg As String = ColumnIndexToLetter(c1) & CStr(r2) & ":" & ColumnIndexToLetter(c2) & CStr(r2)
                Dim result = sheet.Range(rg) : ReleaseComObject(sheet)
                Return New Global.VelreDex.RangeCOM.RangeCOM(result)
            Catch
                ' Any exception, including one from resolving the sheet, yields an empty wrapper.
                Return New Global.VelreDex.RangeCOM.RangeCOM(Nothing)
            End Try
        End Function

#End Region

    End Class
End Namespace
