' Builds an Excel range over a sheet's data rows, optionally with the header row, for either every
' column or a chosen column list. RngData is the public entry point and forwards its arguments to
' GetRngDataRange. That method resolves the sheet, reads its data bounds and picks the row span. A
' column list is resolved against the header row, deduplicated and grouped into contiguous runs,
' and the runs are joined into one range with Union. Failures return a RangeCOM wrapping Nothing
' instead of throwing. Option Strict Off allows the late-bound calls such as Range,
' Application.Union and Count.
Option Strict Off

Namespace ExcelHelper
Partial Public Class ExcelHelper
    Implements IExcelHelper

    ''' <summary>
    ''' RngData 上次调用返回的源文件起始行（1-based）。
    ''' </summary>
    Friend Shared _lastSourceStartRow As Integer

    ''' <summary>
    ''' 内部实现：获取 Excel 工作表数据区域。
    '''   columns 支持 selection/选择区域：自动使用 anchorRange 选区的列范围
    ''' </summary>
    Private Function GetRngDataRange(wb As String, sht As String, anchorRange As Object,
                                     Optional columns As Object = Nothing,
                                     Optional startRow As Object = 1,
                                     Optional includeHeader As Boolean = False,
                                     Optional preserveOrder As Boolean = True) As RangeCOM.RangeCOM
        ' Declared outside the Try so that the outer Catch can release the sheet if a later step
        ' throws.
        Dim targetSheet As Object = Nothing
        Try
            ' anchorRange=excel → 活动Sheet，否则按 wb/sht → anchorRange
            targetSheet = ResolveTargetSheet(wb, sht, anchorRange)
            If targetSheet Is Nothing Then Return New RangeCOM.RangeCOM(Nothing)

            ' 获取数据边界
            Dim dataRowEnd As Integer
            Dim firstCol As Integer
            Dim dataRowStart As Integer
            Dim lastCol As Integer
            ' A False result and an exception from GetDataBounds both end the same way: the sheet
            ' is released and an empty RangeCOM is returned.
            Try
                If Not GetDataBounds(targetSheet, dataRowStart, firstCol, dataRowEnd, lastCol) Then
                    ReleaseComObject(targetSheet)
                    Return New RangeCOM.RangeCOM(Nothing)
                End If
            Catch
                ReleaseComObject(targetSheet)
                Return New RangeCOM.RangeCOM(Nothing)
            End Try

            ' 确定起始行 → 数据区域 r1~r2
            Dim r1 As Integer
            Dim r2 As Integer
            ' When ResolveStartRow cannot produce a row span r1..r2, the call ends with an empty
            ' result.
            If Not ResolveStartRow(targetSheet, startRow, dataRowStart, dataRowEnd, r1, r2) Then
                ReleaseComObject(targetSheet)
                Return New RangeCOM.RangeCOM(Nothing)
            End If
            Dim dataR1 As Integer = r1
            Dim dataR2 As Integer = r2

            ' ===== 包含标题 =====
            ' includeHeader = True 且起始行在标题行之下时，把标题行纳入返回范围。
            Dim needHeader As Boolean = includeHeader AndAlso r1 > dataRowStart

            ' ===== 记录实际返回的源文件起始行（1-based）=====
            If includeHeader AndAlso Not needHeader Then
                ' The header row was requested but r1 is already at or above it, so the recorded
                ' start is the row after it. For example, dataRowStart 1 and r1 1 record 2. The
                ' shared field is written before any range is built, so it changes even if a later
                ' step fails.
                _lastSourceStartRow = r1 + 1
            Else
                _lastSourceStartRow = r1
            End If

            ' columns 空 = 使用全部列
            Dim useAllCols As Boolean = (columns Is Nothing OrElse (TypeOf columns Is String AndAlso String.IsNullOrEmpty(CStr(columns))))

            ' columns 为 "selection"/"选择区域" → 用 anchorRange 选区的列范围（兼容所有 Area）
            If Not useAllCols AndAlso TypeOf columns Is String Then
                ' Trimming and lower-casing let " Selection " match as well.
                Dim colsStr As String = CStr(columns).Trim().ToLower()
                If colsStr = "selection" OrElse colsStr = "选择区域" Then
                    Dim selectionCols As String = ResolveSelectionColumns(targetSheet, firstCol, lastCol)
                    ' An empty selection column string means there are no usable columns, so the
                    ' call returns an empty result.
                    If selectionCols <> "" Then
                        columns = selectionCols
                        Console.WriteLine($"[RngData] columns=selection → {CStr(columns)} (选区列相交，含所有Area)")
                    Else
                        ReleaseComObject(targetSheet)
                        Return New RangeCOM.RangeCOM(Nothing)
                    End If
                End If
            End If

            ' ===== 构建地址列表 =====
            ' useAllCols=True：整列范围直接构建 Range
            ' useAllCols=False：逐列构建 Range 地址列表
            If useAllCols Then
                Dim resultRangeContainer As Object = Nothing
                ' Data starts directly under the header, so one rectangle covers both. For
                ' example, header row 1, r1 2 and r2 10 give a single address spanning rows 1 to
                ' 10.
                If needHeader AndAlso r1 = dataRowStart + 1 Then
                    ' 数据起始行紧贴标题行 → 从标题行到数据末行一个区域
                    Dim combinedAddr = ColumnIndexToLetter(firstCol) & dataRowStart & ":" & ColumnIndexToLetter(lastCol) & r2
                    Dim container = targetSheet.Range(combinedAddr)
                    resultRangeContainer = container
                ElseIf needHeader Then
                    ' 标题行与数据行不相邻 → 标题行 + 数据行 2 个 Area，Union 后转 RangeCOM
                    Dim headerPart = ColumnIndexToLetter(firstCol) & dataRowStart & ":" & ColumnIndexToLetter(lastCol) & dataRowStart
                    Dim dataPart = ColumnIndexToLetter(firstCol) & r1 & ":" & ColumnIndexToLetter(lastCol) & r2
                    Dim headerRange = targetSheet.Range(headerPart)
                    Dim dataRange = targetSheet.Range(dataPart)
                    Dim combinedRange = targetSheet.Application.Union(headerRange, dataRange)
                    resultRangeContainer = combinedRange
                    ' Union returns its own range object, so the two part ranges can be released.
                    ' Only the combined range is passed to RangeCOM.
                    ReleaseComObject(headerRange)
                    ReleaseComObject(dataRange)
                Else
                    ' 连续范围，直接转换
                    Dim rangeAddr = ColumnIndexToLetter(firstCol) & r1 & ":" & ColumnIndexToLetter(lastCol) & r2
                    Dim container = targetSheet.Range(rangeAddr)
                    resultRangeContainer = container
                End If
                ReleaseComObject(targetSheet)
                Return New RangeCOM.RangeCOM(resultRangeContainer)
            End If

            ' ===== 以下为指定列列表的情形：仍需 COM 解析 + 切分 =====
            ' 用标题行解析列
            Dim addr As String = ColumnIndexToLetter(firstCol) & dataRowStart & ":" & ColumnIndexToLetter(lastCol) & dataRowStart
            ' The header row across firstCol..lastCol is the reference range for
            ' ResolveColumnsPublic. The values it returns are therefore 1-based offsets from
            ' firstCol.
            Dim anchor As Object = targetSheet.Range(addr)
            Dim anchorRangeCOM As New RangeCOM.RangeCOM(anchor)

            ' 解析列 → 相对列号列表
            Dim absColList As Object = anchorRangeCOM.ResolveColumnsPublic(columns)
            ReleaseComObject(anchor)

            If absColList Is Nothing Then
                ReleaseComObject(targetSheet)
                Return New RangeCOM.RangeCOM(Nothing)
            End If

            ' 转绝对列号
            Dim colList As New List(Of Integer)()
            ' The result is read late-bound through Count and a zero-based Item.
            Dim nCols As Integer = CInt(absColList.Count)
            For i = 0 To nCols - 1
                Dim relCol As Integer = CInt(absColList.Item(i))
                ' Converts a relative offset to a sheet column. For example, firstCol 3 and offset
                ' 2 give column 4. Columns outside firstCol..lastCol are silently dropped.
                Dim absCol As Integer = firstCol + relCol - 1
                If absCol >= firstCol AndAlso absCol <= lastCol Then colList.Add(absCol)
            Next
            If colList.Count = 0 Then
                ReleaseComObject(targetSheet)
                Return New RangeCOM.RangeCOM(Nothing)
            End If

            ' 去重（Area 不能重复），按需排序，连续列合并
            Dim groups As List(Of Integer())
            ' HashSet.Add returns False for repeats, so the first occurrence of each column is
            ' kept. For example, [5,3,5,4] becomes [5,3,4] before grouping.
            If preserveOrder Then
                ' 保持原始顺序：不排序，仅去重
                Dim seen As New HashSet(Of Integer)()
                Dim deduped As New List(Of Integer)()
                For Each c In colList
                    If seen.Add(c) Then deduped.Add(c)
                Next
                colList = deduped
                groups = MergeContiguousPreserveOrder(colList)
            Else
                ' Distinct on a sorted list keeps the sorted order. For example, [5,3,5,4] becomes
                ' [3,4,5] before contiguous runs are merged.
                colList.Sort()
                colList = colList.Distinct().ToList()
                groups = MergeContiguous(colList)
            End If

            ' 调试日志
            Console.WriteLine($"[RngData] firstCol={firstCol}, lastCol={lastCol}, firstRow={dataRowStart}, r1={r1}, r2={r2}, dataR1={dataR1}, dataR2={dataR2}, headerNeeded={needHeader}, preserveOrder={preserveOrder}")
            Console.Write("[RngData] absCols=[")
            For Each c In colList
                Console.Write(c & ",")
            Next
            Console.WriteLine("]")
            Console.Write("[RngData] groups=[")
            For Each g In groups
                Console.Write($"{{{g(0)},{g(1)}}},")
            Next
            Console.WriteLine("]")

            Dim parts As New List(Of String)()
            For Each group In groups
                ' Each group is a start and end column pair, clamped to the data bounds. A group
                ' that lies entirely outside the bounds is skipped.
                Dim ca As Integer = Math.Max(group(0), firstCol)
                Dim ce As Integer = Math.Min(group(1), lastCol)
                If ca > ce Then Continue For
                ' These are the same three header cases as the all-columns path, applied per
                ' column group. With a non-adjacent header, each group adds two address parts.
                If needHeader AndAlso r1 = dataRowStart + 1 Then
                    ' 标题行与数据行连续 → 一个 Area
                    parts.Add(ColumnIndexToLetter(ca) & dataRowStart & ":" & ColumnIndexToLetter(ce) & r2)
                ElseIf needHeader Then
                    ' 标题行与数据行不相邻 → 两个独立 Area
                    ' 标题行 Area
                    parts.Add(ColumnIndexToLetter(ca) & dataRowStart & ":" & ColumnIndexToLetter(ce) & dataRowStart)
                    ' 数据行 Area
                    parts.Add(ColumnIndexToLetter(ca) & r1 & ":" & ColumnIndexToLetter(ce) & r2)
                Else
                    parts.Add(ColumnIndexToLetter(ca) & r1 & ":" & ColumnIndexToLetter(ce) & r2)
                End If
            Next

            Console.Write("[RngData] parts=[")
            For Each p In parts
                Console.Write(p & ",")
            Next
            Console.WriteLine("]")

            ' No parts remain when every group was skipped.
            If parts.Count = 0 Then
                ReleaseComObject(targetSheet)
                Return New RangeCOM.RangeCOM(Nothing)
            End If

            ' 逐 Part 创建独立 Range COM 对象，Union 成一个
            Dim unionRangeRaw As Object = Nothing
            ' A single part needs no Union. Otherwise the parts are folded left to right into one
            ' range, and each temporary part range is released once it has been merged.
            If parts.Count = 1 Then
                unionRangeRaw = targetSheet.Range(parts(0))
            Else
                Dim app As Object = targetSheet.Application
                unionRangeRaw = targetSheet.Range(parts(0))
                For i = 1 To parts.Count - 1
                    Dim r As Object = targetSheet.Range(parts(i))
                    unionRangeRaw = app.Union(unionRangeRaw, r)
                    ReleaseComObject(r)
                Next
                ' The Application object taken from the sheet is released after the loop. The
                ' sheet itself is released before the result is wrapped.
                ReleaseComObject(app)
            End If

            ReleaseComObject(targetSheet)
            Return New RangeCOM.RangeCOM(unionRangeRaw)

        Catch ex As Exception
            ' Any exception in the body, including from Range or Union, yields an empty RangeCOM.
            ' The sheet is released only if it had been resolved.
            If targetSheet IsNot Nothing Then ReleaseComObject(targetSheet)
            Return New RangeCOM.RangeCOM(Nothing)
        End Try
    End Function

    ''' <summary>
    ''' RngData — 获取数据区域，返回 RangeCOM。
    ''' <para>columns 可为 "selection"/"选择区域"，自动使用 anchorRange 选区列范围。</para>
    ''' </summary>
    ''' <param name="wb">Excel 工作簿标识</param>
    ''' <param name="sht">工作表标识</param>
    ''' <param name="columns">列号（空=全部）；"selection"/"选择区域"=选区列</param>
    ''' <param name="startRow">数据起始行</param>
    ''' <param name="includeHeader">是否将标题行纳入返回范围</param>
    ''' <param name="anchorRange">锚点区域："excel" 表示活动Sheet</param>
    ''' <param name="preserveOrder">保持列原始顺序（不排序），默认True</param>
    Public Function RngData(Optional wb As String = "",
                            Optional sht As String = "",
                            Optional columns As Object = Nothing,
                            Optional startRow As Object = 1,
                            Optional includeHeader As Boolean = False,
                            Optional anchorRange As Object = "excel",
                            Optional preserveOrder As Boolean = True) As RangeCOM.RangeCOM Implements IExcelHelper.RngData
        ' The public parameter order differs from the internal one. anchorRange moves from sixth
        ' to third position, and "excel" is its default.
        Return GetRngDataRange(wb, sht, anchorRange, columns, startRow, includeHeader, preserveOrder)
    End Function

End Class
End Namespace
