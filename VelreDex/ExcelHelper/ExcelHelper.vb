' Locates edge cells of an Excel worksheet through late-bound COM: the last filled cell in a row
' or column, the empty cell just past it, and the sheet's used range. Each lookup finds its sheet
' by workbook or sheet name when wb or sht is given, or else from the sheet that owns the anchor
' object. The row and column searches run Range.Find twice, once over values and once over
' formulas, and keep whichever hit lies further out. The _Down and _Right variants call
' GetLastRowCell or GetLastColCell, then step one cell on with Offset or fall back to GetCell. A
' missing sheet or a caught exception becomes a RangeCOM wrapping Nothing, and intermediate COM
' objects are released in Finally blocks.
Namespace ExcelHelper
    Partial Public Class ExcelHelper

        ''' <summary>
        ''' 获取当前Sheet页中指定行内最后一个非空单元格
        '''说明：如果该行没有非空单元格，则返回空的RangeCOM
        '''参数：rowIndex - 行号，从1开始
        ''' </summary>
        Public Function GetLastColCell(
                       Optional ByVal anchorRange As Object = "excel",
                       Optional ByVal rowIndex As Integer = 1,
                       Optional ByVal [该行最后非空单元格] As String = "",
                       Optional ByVal wb As String = "",
                       Optional ByVal sht As String = "") As RangeCOM.RangeCOM Implements IExcelHelper.GetLastColCell
            ' A row number below 1 cannot address a sheet row, so an empty wrapper is returned
            ' before any COM object is touched.
            If rowIndex < 1 Then
                Return New RangeCOM.RangeCOM(Nothing)
            End If

            Dim sheet As Object = Nothing
            Dim rowRange As Object = Nothing
            Dim firstCell As Object = Nothing

            Try
                '1 使用文档锚定对象定位页签
                If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then
                    ' If either name is given, the name lookup is used and the anchor is only
                    ' passed along to ResolveSheetByName.
                    sheet = ResolveSheetByName(anchorRange, wb, sht)
                Else
                    ' Without names, the sheet is taken from the anchor's parent, and the resolved
                    ' anchor is handed back through ReleaseResolvedAnchor because only the sheet
                    ' is needed after this point.
                    Dim anchorCell As Object = ResolveAnchorRange(ExtractRange(anchorRange))
                    If anchorCell IsNot Nothing Then
                        sheet = GetParentSheet(anchorCell)
                        ReleaseResolvedAnchor(anchorCell, anchorRange)
                    End If
                End If

                ' A name that matches nothing, or an anchor that resolves to no cell, ends the
                ' call here with an empty result.
                If sheet Is Nothing Then
                    Return New RangeCOM.RangeCOM(Nothing)
                End If

                '2 获取指定行的Range对象
                rowRange = sheet.Rows(rowIndex)

                '3 在当前行范围内搜索所有值（包含公式、空格字符串、合并空单元格等的单元格特殊值）
                Dim after As Object = Reflection.Missing.Value

                ' 搜索所有非空单元格
                firstCell = rowRange.Find("*", after,
                            -4163, 2, 2, 2, False, False, False)

                ' Both searches use "*" with xlPart, xlByColumns and xlPrevious and no After cell,
                ' so each starts at the row's first cell and wraps backwards to the rightmost
                ' match; -4163 searches values and -4123 searches formulas, and the two can stop
                ' on different cells.
                Dim lastCell As Object = rowRange.Find("*", after,
                            -4123, 2, 2, 2, False, False, False)

                '4 比较firstCell与lastCell的首次出现所在的列，返回其中列号较大的那个单元格
                Dim result As Object = Nothing

                ' Worked case: if the value search stops at column 4 and the formula search at
                ' column 6, the column-6 cell is kept and the column-4 cell is released; on a tie
                ' the value-search cell is kept.
                If firstCell IsNot Nothing AndAlso lastCell IsNot Nothing Then
                    If lastCell.Column > firstCell.Column Then
                        ReleaseComObject(firstCell)
                        firstCell = Nothing
                        result = lastCell
                        ' Clearing the chosen variable hands the COM object to the returned
                        ' RangeCOM, so the Finally block does not release the cell being returned.
                        lastCell = Nothing
                    Else
                        ReleaseComObject(lastCell)
                        lastCell = Nothing
                        result = firstCell
                        firstCell = Nothing
                    End If
                ElseIf firstCell IsNot Nothing Then
                    result = firstCell
                    firstCell = Nothing
                ElseIf lastCell IsNot Nothing Then
                    result = lastCell
                    lastCell = Nothing
                End If

                If result IsNot Nothing Then
                    Return New RangeCOM.RangeCOM(result)
                End If
                Return New RangeCOM.RangeCOM(Nothing)

            Catch ex As Exception
                ' Any exception from the COM calls gives the same empty wrapper as a row with no
                ' content, so callers check IsEmptyRange instead of catching.
                Return New RangeCOM.RangeCOM(Nothing)
            Finally
                ' Only the intermediate objects are released here; lastCell is dealt with in the
                ' branches above, either handed to the result or released.
                ReleaseComObject(firstCell)
                ReleaseComObject(rowRange)
                ReleaseComObject(sheet)
            End Try
        End Function
        ''' <summary>
        ''' 获取当前Sheet页中指定列内最后一个非空单元格
        ''' 说明：如果该列没有非空单元格，则返回空的RangeCOM
        ''' 参数：columnRef - 列引用（列号或列字母）
        ''' </summary>
        Public Function GetLastRowCell(
                       Optional ByVal anchorRange As Object = "excel",
                       Optional ByVal columnRef As Object = "A",
                       Optional ByVal [该列最后非空单元格] As String = "",
                       Optional ByVal wb As String = "",
                       Optional ByVal sht As String = "") As RangeCOM.RangeCOM Implements IExcelHelper.GetLastRowCell
            Dim sheet As Object = Nothing
            Dim colRange As Object = Nothing
            Dim firstCell As Object = Nothing
            Dim lastCell As Object = Nothing

            Try
                ' Sheet lookup is delegated to ResolveTargetSheet, and a Nothing result ends the
                ' call with an empty wrapper.
                sheet = ResolveTargetSheet(wb, sht, anchorRange)
                If sheet Is Nothing Then Return New RangeCOM.RangeCOM(Nothing)

                ' columnRef is passed straight to Columns, so either a column number or a letter
                ' string such as "A" selects the column.
                colRange = sheet.Columns(columnRef)
                Dim after As Object = Reflection.Missing.Value
                ' xlValues then xlFormulas, each with xlPart, xlByRows and xlPrevious, so the search
                ' wraps to the lowest match in the column; the lower of the two wins.
                firstCell = colRange.Find("*", after, -4163, 2, 1, 2, False, False, False)
                lastCell = colRange.Find("*", after, -4123, 2, 1, 2, False, False, False)

                Dim result As Object = Nothing
                ' The higher row wins. For example, a value hit on row 8 and a formula hit on row
                ' 12 return row 12. Clearing the chosen variable keeps Finally from releasing it,
                ' while the other hit is released there.
                If firstCell IsNot Nothing AndAlso lastCell IsNot Nothing Then
                    If lastCell.Row > firstCell.Row Then
                        result = lastCell : lastCell = Nothing
                    Else
                        result = firstCell : firstCell = Nothing
                    End If
                ElseIf firstCell IsNot Nothing Then
                    result = firstCell : firstCell = Nothing
                ElseIf lastCell IsNot Nothing Then
                    result = lastCell : lastCell = Nothing
                End If
                ' result stays Nothing when the column is empty, which gives an empty wrapper.
                Return New RangeCOM.RangeCOM(result)
            Catch ex As Exception
                Return New RangeCOM.RangeCOM(Nothing)
            Finally
                ReleaseComObject(firstCell)
                ReleaseComObject(lastCell)
                ReleaseComObject(colRange)
                ReleaseComObject(sheet)
            End Try
        End Function
        ''' <summary>
        ''' 获取当前Sheet页中指定列内最后一个非空单元格下空单元格
        ''' 说明：如果该列没有非空单元格，则返回该列第1行的单元格
        ''' 参数：columnRef - 列引用（列号或列字母）
        ''' </summary>
        Public Function GetLastRowCell_Down(
                   Optional anchorRange As Object = "excel",
                   Optional columnRef As Object = "A",
                   Optional ByVal [该列最后有效单元格下空单元格] As String = "",
                   Optional ByVal wb As String = "",
                   Optional ByVal sht As String = "") As RangeCOM.RangeCOM Implements IExcelHelper.GetLastRowCell_Down

            ' By default the anchor itself is passed down, and it is replaced only when a sheet is
            ' resolved by name.
            Dim currentSheet As Object = anchorRange
            Dim resolvedSheet As Object = Nothing

            '检查锚点指向的sht页面是否存在，存在并返回sht，不存在则返回空
            If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then
                currentSheet = ResolveSheetByName(anchorRange, wb, sht)
                If currentSheet Is Nothing Then
                    Return New RangeCOM.RangeCOM(Nothing)
                End If
                ' resolvedSheet marks the name-resolved sheet as owned by this method, so only
                ' that sheet is released on exit and a caller-supplied anchor is left alone.
                resolvedSheet = currentSheet
            End If

            Try
                ' The names are passed empty, so GetLastRowCell works from currentSheet and does
                ' not resolve the names a second time.
                Dim lastRowCell As RangeCOM.RangeCOM = GetLastRowCell(currentSheet, columnRef, "", "", "")

                ' Example: a last filled cell of A10 gives A11, and an empty column gives row 1 of
                ' that column, the first cell to fill.
                If lastRowCell.IsEmptyRange() Then
                    '为空，说明currentSheet中没有该列最后有效单元格，则返回第1行和columnRef交叉的单元格
                    Return GetCell(currentSheet, 1, columnRef, "", "", "")
                Else
                    '返回lastRowCell的下一个单元格（lastRowCell的Offset(1,0)）
                    Return Offset(lastRowCell, 1, 0)
                End If
            Finally
                ReleaseComObject(resolvedSheet)
            End Try

        End Function
        ''' <summary>
        ''' 获取当前Sheet页中指定行内最后一个非空单元格右侧空单元格
        ''' </summary>
        Public Function GetLastColCell_Right(
                    Optional anchorRange As Object = "excel",
                    Optional rowIndex As Integer = 1,
                    Optional [该行最后有效单元格右空单元格] As String = "",
                    Optional ByVal wb As String = "",
                    Optional ByVal sht As String = "") As RangeCOM.RangeCOM Implements IExcelHelper.GetLastColCell_Right

            ' Works like GetLastRowCell_Down, but along a row: the ownership of a name-resolved
            ' sheet, the empty fallback and the one-step move are handled the same way.
            Dim currentSheet As Object = anchorRange
            Dim resolvedSheet As Object = Nothing

            '检查锚点指向的sht页面是否存在，存在并返回sht，不存在则返回空
            If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then
                currentSheet = ResolveSheetByName(anchorRange, wb, sht)
                If currentSheet Is Nothing Then
                    Return New RangeCOM.RangeCOM(Nothing)
                End If
                resolvedSheet = currentSheet
            End If

            Try
                ' Example: if the last filled cell of row 3 is E3, Offset(0, 1) returns F3; an
                ' empty row returns column 1 of rowIndex.
                Dim lastColCell As RangeCOM.RangeCOM = GetLastColCell(currentSheet, rowIndex, "", "", "")

                If lastColCell.IsEmptyRange() Then
                    '为空，说明currentSheet中没有该行最后有效单元格，则返回rowIndex和第1列交叉的单元格
                    Return GetCell(currentSheet, rowIndex, 1, "", "", "")
                Else
                    '返回lastColCell的下一个单元格（lastColCell的Offset(0,1)）
                    Return Offset(lastColCell, 0, 1)
                End If
            Finally
                ReleaseComObject(resolvedSheet)
            End Try

        End Function
        ''' <summary>
        ''' 获取当前Sheet的已使用区域（非空单元格区域）
        ''' </summary>
        Public Function GetUsedRange(Optional anchorRange As Object = "excel",
                               Optional ByVal [已使用区域] As String = "",
                               Optional ByVal wb As String = "",
                               Optional ByVal sht As String = "") As RangeCOM.RangeCOM Implements IExcelHelper.GetUsedRange

            Try
                Dim currentSheet As Object = Nothing

                If Not String.IsNullOrEmpty(wb) OrElse Not String.IsNullOrEmpty(sht) Then
                    ' 指定工作簿和/或工作表，则按名称解析，
                    currentSheet = ResolveSheetByName(anchorRange, wb, sht)
                Else
                    ' 使用锚定对象所在工作簿/工作表
                    Dim anchorCell As Object = ResolveAnchorRange(ExtractRange(anchorRange))
                    If anchorCell IsNot Nothing Then
                        currentSheet = GetParentSheet(anchorCell)
                        ReleaseResolvedAnchor(anchorCell, anchorRange)
                    End If
                End If

                If currentSheet Is Nothing Then
                    Return New RangeCOM.RangeCOM(Nothing)
                End If

                ' UsedRange runs from the first to the last cell that Excel counts as used, which
                ' can include formatted but empty cells. The sheet is released once the range is
                ' read, and the range itself goes to the caller inside the wrapper.
                Dim usedRange As Object = currentSheet.UsedRange

                ReleaseComObject(currentSheet)

                Return New RangeCOM.RangeCOM(usedRange)

            Catch ex As Exception
                ' Any error while resolving the sheet or reading UsedRange returns an empty
                ' wrapper.
                Return New RangeCOM.RangeCOM(Nothing)
            End Try
        End Function

    End Class
End Namespace
