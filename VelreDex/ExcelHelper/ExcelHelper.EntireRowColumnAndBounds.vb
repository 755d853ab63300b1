' Builds Excel ranges around an anchor: the whole columns or rows it spans, optionally clipped to
' the sheet's data bounds, Offset and Resize results, and a dictionary of bounds and names for a
' worksheet. Each method finds its start point in one of two ways. Either the anchor goes through
' ExtractRange and then ResolveAnchorRange, or a non-empty wb/sht sends it to ResolveSheetByName.
' It then derives the result with Excel's native Range members and wraps it in a RangeCOM; caught
' failures yield a RangeCOM around Nothing. Intermediate COM objects are released in Finally
' blocks, and each local is set to Nothing once it is released or handed to a wrapper, so the
' Finally neither releases it twice nor releases the returned object.
Imports System.Runtime.InteropServices
Imports System.Linq

Imports VelreDex.RangeCOM
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Imports VelreDex.WorksheetCOM

Namespace ExcelHelper
    Partial Public Class ExcelHelper
        Implements IExcelHelper


#Region "单元格-获取单元格的相关信息"

        ''' <summary>
        ''' 添加命名空间 Imports VelreDex 实现全部转到 EntireColumn 方法
        ''' </summary>
        ''' <param name="anchorRange">锚点单元格（可选，默认为"excel"，表示使用当前活动单元格）</param>
        ''' <param name="有效数据区域">是否只返回有效数据区域（true：只返回有数据的行范围内的这些列；false：返回整列范围）</param>
        ''' <returns>RangeCOM 对象，表示列范围，失败返回内部为 nothing 的 RangeCOM</returns>
        Public Function EntireColumn(Optional ByVal anchorRange As Object = "excel", Optional ByVal 有效数据区域 As Boolean = True, Optional ByVal wb As String = "", Optional ByVal sht As String = "") As RangeCOM.RangeCOM Implements IExcelHelper.EntireColumn
            ' These three locals are the only COM objects the outer Finally releases, so each must
            ' be cleared to Nothing the moment it is released or returned.
            Dim targetRange As Object = Nothing
            Dim resultRange As Object = Nothing
            Dim targetSheet As Object = Nothing

            Try
                ' A non-empty wb or sht switches to name mode, and A1 of the resolved sheet then
                ' stands in as the anchor, so in this mode the result is column A.
                If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then
                    targetSheet = ResolveSheetByName(anchorRange, wb, sht)
                    If targetSheet Is Nothing Then
                        Return New RangeCOM.RangeCOM(Nothing)
                    End If
                    targetRange = targetSheet.Range("A1")

                Else
                    ' Anchor mode: the argument is first reduced by ExtractRange and then
                    ' resolved; Nothing means no usable range, and an empty wrapper is returned.
                    targetRange = ResolveAnchorRange(ExtractRange(anchorRange))
                    If targetRange Is Nothing Then
                        Return New RangeCOM.RangeCOM(Nothing)
                    End If
                End If
                ' Spans every column the anchor touches, e.g. an anchor of C5:D7 gives columns
                ' C:D.
                resultRange = targetRange.EntireColumn()
                If resultRange Is Nothing Then
                    ReleaseResolvedAnchor(targetRange, anchorRange)
                    targetRange = Nothing
                    Return New RangeCOM.RangeCOM(Nothing)
                End If
                If 有效数据区域 Then
                    Try
                        ' Only anchor mode reaches here with no sheet, so the sheet is taken from
                        ' the anchor's parent.
                        If targetSheet Is Nothing Then
                            targetSheet = GetParentSheet(targetRange)
                        End If
                        Dim firstRow As Integer
                        Dim firstCol As Integer
                        Dim lastRow As Integer
                        Dim lastCol As Integer
                        ' The full columns are clipped only when GetDataBounds returns True;
                        ' otherwise control falls through to returning the unclipped columns.
                        If targetSheet IsNot Nothing AndAlso GetDataBounds(targetSheet, firstRow, firstCol, lastRow, lastCol) Then
                            Dim currentFirstCol As Integer = resultRange.Column ' resultRange.Column（EntireColumn） 返回结果 的第一列索引（整个工作表的第1列索引为1，第N列索引为N）， 
                            Dim resultColumns = resultRange.Columns
                            Dim currentColCount As Integer = resultColumns.Count ' resultRange.Columns.Count（EntireColumn） 返回结果 的列数
                            ReleaseComObject(resultColumns)
                            ' Worked case: columns C:D give Column 3 and Count 2, so the last
                            ' column is 4; with data rows 2 to 10 the result is C2:D10. Only the
                            ' data rows clip here, while firstCol and lastCol are read but not
                            ' used.
                            Dim currentLastCol As Integer = currentFirstCol + currentColCount - 1 ' 最后一列索引 
                            Dim firstCell = targetSheet.Cells(firstRow, currentFirstCol) ' 左上角单元格（数据首行，第一列）
                            Dim lastCell = targetSheet.Cells(lastRow, currentLastCol)
                            ' Range(cell, cell) builds the rectangle between the two corner cells.
                            Dim resultRange2 = targetSheet.Range(firstCell, lastCell)

                            ' 手动释放中间COM对象
                            ReleaseComObject(firstCell)
                            ReleaseComObject(lastCell)
                            ' Everything except resultRange2 is released and cleared before
                            ' returning, because resultRange2 now belongs to the returned wrapper
                            ' and the outer Finally must find the other locals already Nothing.
                            ReleaseComObject(targetSheet)
                            targetSheet = Nothing
                            ReleaseResolvedAnchor(targetRange, anchorRange)
                            targetRange = Nothing
                            ReleaseComObject(resultRange)
                            resultRange = Nothing
                            Return New RangeCOM.RangeCOM(resultRange2)
                        End If

                    Catch ex As Exception
                        ' 出错时继续返回整列范围
                    Finally
                        ' Runs when clipping did not return (no bounds or an error), so the sheet
                        ' is freed here and the unclipped path below continues with targetSheet
                        ' already Nothing.
                        If targetSheet IsNot Nothing Then
                            ReleaseComObject(targetSheet)
                            targetSheet = Nothing
                        End If
                        ' 手动释放中间COM对象
                    End Try
                End If

                ReleaseResolvedAnchor(targetRange, anchorRange)
                targetRange = Nothing
                ' 手动释放中间COM对象
                Dim rslt = resultRange
                resultRange = Nothing
                Return New RangeCOM.RangeCOM(rslt)

            Catch ex As Exception

                ' Any error yields an empty wrapper; the Finally still releases whatever was
                ' acquired before the failure.
                Return New RangeCOM.RangeCOM(Nothing)
            Finally
                ' 手动释放中间COM对象
                ReleaseComObject(targetSheet)
                ReleaseComObject(resultRange)
                ReleaseResolvedAnchor(targetRange, anchorRange)
            End Try
        End Function

        ''' <summary>
        ''' 添加命名空间 Imports VelreDex 实现全部转到 EntireRow 方法
        ''' </summary>
        ''' <param name="anchorRange">锚点单元格（可选，默认为"excel"，表示使用当前活动单元格）</param>
        ''' <param name="有效数据区域">是否只返回有效数据区域（true：只返回有数据的列范围内的这些行；false：返回整行范围）</param>
        ''' <returns>RangeCOM 对象，表示行范围，失败返回内部为 nothing 的 RangeCOM</returns>
        Public Function EntireRow(Optional ByVal anchorRange As Object = "excel", Optional ByVal 有效数据区域 As Boolean = True, Optional ByVal wb As String = "", Optional ByVal sht As String = "") As RangeCOM.RangeCOM Implements IExcelHelper.EntireRow
            ' Mirrors EntireColumn with rows and columns swapped; the same release-and-clear rule
            ' applies to these three locals.
            Dim targetRange As Object = Nothing
            Dim resultRange As Object = Nothing
            Dim targetSheet As Object = Nothing

            Try


                If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then
                    targetSheet = ResolveSheetByName(anchorRange, wb, sht)
                    If targetSheet Is Nothing Then
                        Return New RangeCOM.RangeCOM(Nothing)
                    End If
                    ' In name mode A1 is the anchor, so the result is row 1.
                    targetRange = targetSheet.Range("A1")

                Else
                    targetRange = ResolveAnchorRange(ExtractRange(anchorRange))
                    If targetRange Is Nothing Then
                        Return New RangeCOM.RangeCOM(Nothing)
                    End If
                End If
                ' Spans every row the anchor touches, e.g. B4:C6 gives rows 4:6.
                resultRange = targetRange.EntireRow()
                If resultRange Is Nothing Then
                    ReleaseResolvedAnchor(targetRange, anchorRange)
                    targetRange = Nothing
                    Return New RangeCOM.RangeCOM(Nothing)
                End If
                If 有效数据区域 Then
                    Try
                        ' 获取数据范围
                        If targetSheet Is Nothing Then
                            targetSheet = GetParentSheet(targetRange)
                        End If
                        Dim firstRow As Integer
                        Dim firstCol As Integer
                        Dim lastRow As Integer
                        Dim lastCol As Integer

                        ' Without bounds from GetDataBounds, the full rows are returned instead.
                        If targetSheet IsNot Nothing AndAlso GetDataBounds(targetSheet, firstRow, firstCol, lastRow, lastCol) Then
                            ' 计算整行范围（从数据范围的第一列到最后一列）
                            Dim currentFirstRow As Integer = resultRange.Row
                            Dim resultRows = resultRange.Rows
                            Dim currentRowCount As Integer = resultRows.Count
                            ReleaseComObject(resultRows)
                            ' Worked case: rows 4:6 give Row 4 and Count 3, so the last row is 6;
                            ' with data columns 2 to 8 the result is columns 2 to 8 of rows 4 to
                            ' 6. Here only the data columns clip, and firstRow and lastRow go
                            ' unused.
                            Dim currentLastRow As Integer = currentFirstRow + currentRowCount - 1
                            Dim firstCell = targetSheet.Cells(currentFirstRow, firstCol)
                            Dim lastCell = targetSheet.Cells(currentLastRow, lastCol)
                            Dim resultRange2 = targetSheet.Range(firstCell, lastCell)

                            ' 手动释放中间COM对象
                            ReleaseComObject(firstCell)
                            ReleaseComObject(lastCell)
                            ' Release and clear everything except resultRange2, which the returned
                            ' wrapper keeps.
                            ReleaseComObject(targetSheet)
                            targetSheet = Nothing
                            ReleaseResolvedAnchor(targetRange, anchorRange)
                            targetRange = Nothing
                            ReleaseComObject(resultRange)
                            resultRange = Nothing
                            Return New RangeCOM.RangeCOM(resultRange2)
                        End If
                    Catch ex As Exception
                        ' 出错时继续返回整行范围
                    Finally
                        ' Reached when clipping did not return, leaving the outer Finally nothing
                        ' to release twice.
                        If targetSheet IsNot Nothing Then
                            ReleaseComObject(targetSheet)
                            targetSheet = Nothing
                        End If
                        ' 手动释放中间COM对象
                    End Try
                End If

                ReleaseResolvedAnchor(targetRange, anchorRange)
                targetRange = Nothing
                ' The result is detached from resultRange so the outer Finally leaves it alive.
                Dim rslt = resultRange
                resultRange = Nothing
                Return New RangeCOM.RangeCOM(rslt)

            Catch ex As Exception
                ' Errors produce an empty wrapper while the Finally releases the acquired objects.
                Return New RangeCOM.RangeCOM(Nothing)
            Finally
                ReleaseComObject(targetSheet)
                ReleaseComObject(resultRange)
                ReleaseResolvedAnchor(targetRange, anchorRange)
            End Try
        End Function

        ''' <summary>
        ''' 获取偏移单元格范围（Excel原生方法，会自动判断边界，越界时抛出异常）
        ''' 添加命名空间 Imports VelreDex 实现全部转到 Offset 方法
        ''' </summary>
        ''' <param name="anchorRange">锚点单元格（可选，默认为"excel"，表示使用当前活动单元格）</param>
        ''' <param name="rowOffset">行偏移量（默认为0）</param>
        ''' <param name="columnOffset">列偏移量（默认为0）</param>
        ''' <returns>RangeCOM 对象，表示偏移后的单元格范围，失败或越界返回内部为 nothing 的 RangeCOM</returns>
        Public Function Offset(Optional ByVal anchorRange As Object = "excel", Optional ByVal rowOffset As Integer = 0, Optional ByVal columnOffset As Integer = 0) As RangeCOM.RangeCOM Implements IExcelHelper.Offset

            ' The extracted value replaces anchorRange itself, so ReleaseResolvedAnchor later
            ' receives the extracted form rather than the caller's original argument.
            anchorRange = ExtractRange(anchorRange)
            Dim targetRange As Object = ResolveAnchorRange(anchorRange)
            If targetRange Is Nothing Then
                Return New RangeCOM.RangeCOM(Nothing)
            Else
                Try
                    ' Excel's Offset throws when the result would leave the sheet, e.g. a row
                    ' offset of -1 from row 1; the Catch turns that into an empty wrapper.
                    Dim resultRange = targetRange.Offset(rowOffset, columnOffset)
                    Return New RangeCOM.RangeCOM(resultRange)

                Catch ex As Exception
                    Return New RangeCOM.RangeCOM(Nothing)
                Finally
                    ' Finally runs after the result is wrapped, so the anchor is released whether
                    ' the offset succeeded or failed.
                    ReleaseResolvedAnchor(targetRange, anchorRange)
                End Try
            End If
        End Function

        ''' <summary>
        ''' 调整单元格范围大小（Excel原生方法，会自动判断边界，越界时抛出异常）
        ''' </summary>
        ''' <param name="anchorRange">锚点单元格（可选，默认为"excel"，表示使用当前活动单元格）</param>
        ''' <param name="rowSize">调整后的行数（必须大于0）</param>
        ''' <param name="columnSize">调整后的列数（必须大于0）</param>
        ''' <returns>RangeCOM 对象，表示调整大小后的单元格范围，失败或越界返回内部为 nothing 的 RangeCOM</returns>
        Public Function Resize(Optional ByVal anchorRange As Object = "excel", Optional ByVal rowSize As Integer = 0, Optional ByVal columnSize As Integer = 0) As RangeCOM.RangeCOM Implements IExcelHelper.Resize
            ' As in Offset, the extracted anchor is the value later passed to
            ' ReleaseResolvedAnchor.
            anchorRange = ExtractRange(anchorRange)
            Dim targetRange As Object = Nothing
            Try
                targetRange = ResolveAnchorRange(anchorRange)
                If targetRange Is Nothing Then
                    Return New RangeCOM.RangeCOM(Nothing)
                End If
                ' Both sizes default to 0, so a call without sizes always returns an empty
                ' wrapper; the check comes after resolution, and the Finally therefore still
                ' releases the anchor.
                If rowSize < 1 OrElse columnSize < 1 Then
                    Return New RangeCOM.RangeCOM(Nothing)
                End If
                ' Resize keeps the anchor's top-left cell, e.g. an anchor at B2 with sizes 3 and 2
                ' gives B2:C4.
                Dim resultRange = targetRange.Resize(rowSize, columnSize)
                Return New RangeCOM.RangeCOM(resultRange)
            Catch ex As Exception
                Return New RangeCOM.RangeCOM(Nothing)
            Finally
                ReleaseResolvedAnchor(targetRange, anchorRange)
            End Try
        End Function

#End Region

#Region "单元格-获取工作表的相关信息"

        ''' <summary>
        ''' 获取工作表的边界信息（基于 UsedRange，准确识别数据边界）
        ''' 支持两种模式：
        ''' 1. anchorRange 模式：从锚点单元格所在工作表获取边界
        ''' 2. wb/sht 模式：通过工作簿名和工作表名访问，不激活工作簿，不依赖 ActiveSheet
        ''' </summary>
        ''' <param name="anchorRange">锚点单元格引用（[Book1]Sheet1!A1 或直接 A1），wb/sht 模式时可忽略</param>
        ''' <param name="表格综合信息及对象">返回的包含所有边界信息的字典对象</param>
        ''' <param name="wb">工作簿名称（可选，wb/sht 模式时使用）</param>
        ''' <param name="sht">工作表名称（可选，wb/sht 模式时使用）</param>
        ''' <returns>包含边界、表名、工作簿名及引用对象的字典</returns>
        Public Function GetBoundsInfo(Optional ByVal anchorRange As Object = "excel", Optional ByVal 表格综合信息及对象 As String = "", Optional ByVal wb As String = "", Optional ByVal sht As String = "") As DictionaryCOM.DictionaryCOM Implements IExcelHelper.GetBoundsInfo
            ' The dictionary is always returned. It stays empty when the sheet cannot be resolved,
            ' keeps whatever keys were added before an exception, and gains an Error entry.
            Dim dict As DictionaryCOM.DictionaryCOM = New DictionaryCOM.DictionaryCOM

            Dim targetSheet As Object = Nothing
            Dim targetBook As Object = Nothing
            Dim usedRng As Object = Nothing
            Dim sheets As Object = Nothing
            Dim anchorRangeObj As Object = Nothing

            Try
                ' 步骤1: 解析工作表
                If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then
                    targetSheet = ResolveSheetByName(anchorRange, wb, sht)
                Else
                    ' Anchor mode keeps the resolved anchor only to find its parent sheet; the
                    ' Finally releases it.
                    anchorRangeObj = ResolveAnchorRange(ExtractRange(anchorRange))
                    If anchorRangeObj Is Nothing Then
                        Return dict
                    End If
                    targetSheet = GetParentSheet(anchorRangeObj)
                End If
                ' Name resolution can fail, and the empty dictionary then tells the caller nothing
                ' was found.
                If targetSheet Is Nothing Then
                    Return dict
                End If

                ' 步骤2: 获取数据边界
                Dim firstRow As Integer
                Dim firstCol As Integer
                Dim lastRow As Integer
                Dim lastCol As Integer
                If GetDataBounds(targetSheet, firstRow, firstCol, lastRow, lastCol) Then
                    ' 使用 ColumnIndexToLetter 构建 A1 格式的范围地址
                    Dim firstColLetter As String = ColumnIndexToLetter(firstCol)
                    Dim lastColLetter As String = ColumnIndexToLetter(lastCol)
                    ' The A1-style address is formed as first-column letters and first row, a
                    ' colon, then last-column letters and last row.
                    Dim rangeAddress As String = firstColLetter & firstRow & ":" & lastColLetter & lastRow
                    Dim dataRange As Object = targetSheet.Range(rangeAddress)
                    dict.Add("DataRange", New RangeCOM.RangeCOM(dataRange), False)
                    dict.Add("FirstRow", firstRow, False)
                    dict.Add("FirstCol", firstCol, False)
                    dict.Add("LastRow", lastRow, False)
                    dict.Add("LastCol", lastCol, False)
                    ' Counts are inclusive, e.g. first row 3 and last row 10 give RowCount 8.
                    dict.Add("RowCount", lastRow - firstRow + 1, False)
                    dict.Add("ColCount", lastCol - firstCol + 1, False)
                Else
                    ' 空工作表，添加空默认值
                    dict.Add("DataRange", New RangeCOM.RangeCOM(Nothing), False)
                    dict.Add("FirstRow", 0, False)
                    dict.Add("FirstCol", 0, False)
                    dict.Add("LastRow", 0, False)
                    dict.Add("LastCol", 0, False)
                    dict.Add("RowCount", 0, False)
                    dict.Add("ColCount", 0, False)
                End If

                ' 步骤3: 获取 UsedRange
                usedRng = targetSheet.UsedRange
                dict.Add("UsedRange", New RangeCOM.RangeCOM(usedRng), False)
                ' UsedRange is now owned by its wrapper, so the local is cleared to keep the
                ' Finally from releasing it.
                usedRng = Nothing

                ' 步骤4: 获取工作表名
                dict.Add("SheetName", CStr(targetSheet.Name), False)

                ' 步骤5: 获取工作簿相关信息
                targetBook = targetSheet.Parent
                If targetBook IsNot Nothing Then
                    dict.Add("BookName", CStr(targetBook.Name), False)

                    ' 获取所有工作表名
                    Dim sheetNames As ListCOM.ListCOM = New ListCOM.ListCOM()
                    sheets = targetBook.Worksheets
                    If sheets IsNot Nothing Then
                        Dim sheetCount As Integer = sheets.Count
                        ' The Worksheets collection is 1-based. Each item is released in its own
                        ' Finally, and unreadable sheets are skipped, so the list may hold fewer
                        ' names than sheetCount.
                        For si = 1 To sheetCount
                            Dim sheetItem As Object = Nothing
                            Try
                                sheetItem = sheets.Item(si)
                                If sheetItem IsNot Nothing Then
                                    sheetNames.Add(CStr(sheetItem.Name))
                                End If
                            Catch ex As Exception
                                ' 跳过无法访问的工作表
                            Finally
                                ReleaseComObject(sheetItem)
                            End Try
                        Next
                        ' Released and cleared here so the outer Finally does not release the
                        ' collection again.
                        ReleaseComObject(sheets)
                        sheets = Nothing
                    End If
                    dict.Add("SheetsName", sheetNames, False)

                End If

            Catch ex As Exception
                ' Only the first error message is kept, and keys already added stay in the
                ' returned dictionary.
                If Not dict.ContainsKey("Error") Then
                    dict.Add("Error", ex.Message, False)
                End If
            Finally
                ' 立即释放 COM 对象，减少引用计数
                ReleaseComObject(sheets)
                ReleaseComObject(targetBook)
                ReleaseComObject(usedRng)
                ReleaseComObject(targetSheet)
                ReleaseResolvedAnchor(anchorRangeObj, anchorRange)
            End Try

            Return dict
        End Function


#End Region

    End Class
End Namespace
