' Removes everything below and to the right of each worksheet's data, optionally with every shape
' and every non-built-in cell style, then saves the workbook. CleanWorkbook gets the Excel
' application and turns off screen updating, alerts and events. It then picks the workbook: the
' active one, one opened from a file path, or one matched by name through ResolveWorkbookByName.
' Each worksheet goes through CleanWorksheetInternal, which calls CleanShapesInternal. The Finally
' block closes a workbook only if it was opened here, releases the COM objects it holds and puts
' the three application settings back.
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.IO
Imports System.Net.Http

Namespace ExcelHelper
    Partial Public Class ExcelHelper
        Implements IExcelHelper

#Region "Excel工作簿清理"

        ''' <summary>
        ''' 清理Excel工作簿的空白区域，删除已填充单元格边界之外、已使用区域之内的空白行列以优化文件大小。
        ''' </summary>
        ''' <param name="workbookRef">工作簿引用，支持文件路径、工作簿名称（空则取ActiveWorkbook）</param>
        ''' <param name="cleanShapes">是否同时删除各工作表中的所有形状</param>
        ''' <param name="cleanStyles">是否清理未使用的自定义命名单元格样式（保留Excel内置样式）</param>
        ''' <param name="anchorRange">操作对象，支持工作表名称或Excel应用程序，默认为"excel"表示使用默认Excel实例</param>
        ''' <returns>清理成功返回True，失败返回False</returns>
        Public Function CleanWorkbook(
            Optional ByVal workbookRef As String = "",
            Optional ByVal cleanShapes As Boolean = True,
            Optional ByVal cleanStyles As Boolean = True,
            Optional anchorRange As Object = "excel") As Boolean Implements IExcelHelper.CleanWorkbook

            ' Comes from GetApplication and is never released here; only its three settings are
            ' changed and then restored.
            Dim app As Object = Nothing
            Dim wb As Object = Nothing
            Dim wss As Object = Nothing
            ' These default to True, so if reading the real values fails, the Finally block sets
            ' all three settings back to True.
            Dim oldScreenUpdating As Boolean = True
            Dim oldDisplayAlerts As Boolean = True
            Dim oldEnableEvents As Boolean = True
            Dim openedByUs As Boolean = False

            Try
                ' 获取Excel应用对象
                app = GetApplication(anchorRange)

                ' Returns before any setting is changed; the Finally block skips the restore
                ' because app is Nothing.
                If app Is Nothing Then
                    Return False
                End If

                ' 保存原始应用状态
                oldScreenUpdating = CBool(app.ScreenUpdating)
                oldDisplayAlerts = CBool(app.DisplayAlerts)
                oldEnableEvents = CBool(app.EnableEvents)

                ' 关闭不必要的通知和事件以提高性能
                app.ScreenUpdating = False
                app.DisplayAlerts = False
                app.EnableEvents = False

                '' 1. 确定目标工作簿
                If String.IsNullOrEmpty(workbookRef) Then
                    ' 使用ActiveWorkbook
                    wb = app.ActiveWorkbook
                    ' Returning inside Try still runs the Finally block, so the application
                    ' settings are restored on this early exit too.
                    If wb Is Nothing Then
                        Return False
                    End If
                ElseIf System.IO.File.Exists(workbookRef) Then
                    ' 按路径打开
                    wb = app.Workbooks.Open(workbookRef)
                    ' Marks the workbook for Close(False) in Finally, which is safe to do because
                    ' the changes are already saved by then.
                    openedByUs = True
                Else
                    ' 按名称匹配，使用统一的工作簿解析函数
                    wb = ResolveWorkbookByName(app, workbookRef)
                    If wb Is Nothing Then
                        Return False
                    End If
                End If

                '' 2. 清理自定义命名单元格样式
                If cleanStyles Then
                    Dim styles As Object = Nothing
                    Try
                        styles = wb.Styles
                        ' Counts down because deleting an item shifts the ones after it; counting
                        ' up would skip the style that moves into the freed index.
                        For i As Integer = styles.Count To 1 Step -1
                            Dim style As Object = Nothing
                            Try
                                style = styles.Item(i)
                                ' Any style whose BuiltIn is False is deleted. Nothing checks
                                ' whether cells still use it.
                                If Not CBool(style.BuiltIn) Then
                                    style.Delete()
                                End If
                            Catch
                                ' 单个样式删除失败不影响整体，静默跳过
                            Finally
                                ReleaseComObject(style)
                            End Try
                        Next
                    Catch
                        ' 样式枚举失败不影响整体操作，静默跳过
                    Finally
                        ReleaseComObject(styles)
                    End Try
                End If

                '' 3. 遍历所有工作表，清理空白区域
                wss = wb.Worksheets
                ' The count is read once; cleaning rows, columns and shapes does not change how
                ' many worksheets there are.
                Dim wsCount As Integer = wss.Count

                For wsIdx As Integer = 1 To wsCount
                    Dim ws As Object = Nothing
                    Try
                        ws = wss.Item(wsIdx)
                        ' An error on one sheet is swallowed, so later sheets are still processed
                        ' and the method can still return True.
                        CleanWorksheetInternal(ws, cleanShapes)
                    Catch ex As Exception
                        ' 单个工作表处理失败不影响其他工作表
                    Finally
                        ReleaseComObject(ws)
                    End Try
                Next

                ' 强制重新计算并保存工作簿以应用更改
                Try
                    wb.Calculate()
                Catch
                    ' 计算失败不影响保存
                End Try

                ' Save is not wrapped in its own Try, so a failed save jumps to the outer Catch
                ' and the method returns False.
                wb.Save()

                Return True

            Catch ex As Exception
                Return False
            Finally
                ' 释放Excel对象以避免内存泄漏
                ReleaseComObject(wss)
                ' A workbook that was already open (active or matched by name) stays open; only
                ' one opened from a path is closed.
                If openedByUs Then
                    If wb IsNot Nothing Then
                        Try
                            wb.Close(False)
                        Catch
                        End Try
                    End If
                End If
                ReleaseComObject(wb)
                ' 恢复应用状态
                If app IsNot Nothing Then
                    Try
                        ' Runs on success, on failure and on every early return, so the
                        ' application's display settings are never left switched off.
                        app.ScreenUpdating = oldScreenUpdating
                        app.DisplayAlerts = oldDisplayAlerts
                        app.EnableEvents = oldEnableEvents
                    Catch
                    End Try
                End If
                ' 注意：app是通过GetApplication获取的，不能释放
            End Try
        End Function

        ''' <summary>
        ''' 按名称匹配工作簿（供CleanWorkbook复用）
        ''' </summary>
        Private Function ResolveWorkbookByName(app As Object, wbName As String) As Object
            Dim workbooks As Object = Nothing
            Try
                workbooks = app.Workbooks
                ' The Finally block still runs after this return and releases the collection.
                If workbooks Is Nothing Then Return Nothing

                Dim count As Integer = workbooks.Count

                ' 优先：精确匹配Name
                For i As Integer = 1 To count
                    Dim item As Object = workbooks.Item(i)
                    If item IsNot Nothing Then
                        Dim n As String = CStr(item.Name)
                        If String.Equals(n, wbName, System.StringComparison.OrdinalIgnoreCase) Then
                            ' The matched item is returned without being released, so the caller
                            ' owns it; each item that does not match is released before the next
                            ' one is read.
                            Return item
                        End If
                        ReleaseComObject(item)
                    End If
                Next

                ' 其次：通配匹配
                For i As Integer = 1 To count
                    Dim item As Object = workbooks.Item(i)
                    If item IsNot Nothing Then
                        Dim n As String = CStr(item.Name)
                        ' Uses the VB Like operator, so a name such as "Report*.xlsx" matches
                        ' "Report_2.xlsx".
                        If n Like wbName Then
                            Return item
                        End If
                        ReleaseComObject(item)
                    End If
                Next

                ' 再次:子串匹配
                For i As Integer = 1 To count
                    Dim item As Object = workbooks.Item(i)
                    If item IsNot Nothing Then
                        Dim n As String = CStr(item.Name)
                        ' For example, "sales" matches "Q1_Sales.xlsx" because the comparison
                        ' ignores case.
                        If n.IndexOf(wbName, System.StringComparison.OrdinalIgnoreCase) >= 0 Then
                            Return item
                        End If
                        ReleaseComObject(item)
                    End If
                Next

                Return Nothing
            Catch
                Return Nothing
            Finally
                ReleaseComObject(workbooks)
            End Try
        End Function

        ''' <summary>
        ''' 清理单个工作表的空白行列
        ''' </summary>
        Private Sub CleanWorksheetInternal(ws As Object, cleanShapes As Boolean)
            ' 获取数据边界
            Dim firstRow As Integer, lastRow As Integer, firstCol As Integer, lastCol As Integer
            ' When GetDataBounds reports no data, no rows or columns are deleted, but shapes can
            ' still be removed.
            If Not GetDataBounds(ws, firstRow, firstCol, lastRow, lastCol) Then
                ' 无数据，但仍可清理形状
                If cleanShapes Then
                    CleanShapesInternal(ws)
                End If
                Return
            End If

            ' 获取已使用区域边界用于确定删除范围
            Dim usedRange As Object = Nothing
            ' Starting from the data bounds means that if UsedRange fails, both comparisons below
            ' are false and nothing is deleted.
            Dim usedLastRow As Integer = lastRow
            Dim usedLastCol As Integer = lastCol
            Try
                usedRange = ws.UsedRange
                If usedRange IsNot Nothing Then
                    ' Last used row is the first row plus the row count minus one. For example,
                    ' UsedRange starting at row 3 with 10 rows gives 3 + 10 - 1 = 12, so with
                    ' lastRow = 8 the rows 9 to 12 are deleted.
                    usedLastRow = CInt(usedRange.Row) + CInt(usedRange.Rows.Count) - 1
                    usedLastCol = CInt(usedRange.Column) + CInt(usedRange.Columns.Count) - 1
                End If
            Catch
            Finally
                ReleaseComObject(usedRange)
            End Try

            ' 删除数据区域下方的空白行
            If usedLastRow > lastRow Then
                Dim deleteRow As Object = Nothing
                Try
                    ' The range is built in column 1 only, and EntireRow widens it to full rows.
                    deleteRow = ws.Range(ws.Cells(lastRow + 1, 1), ws.Cells(usedLastRow, 1))
                    deleteRow.EntireRow.Delete()
                Catch ex As Exception
                Finally
                    ReleaseComObject(deleteRow)
                End Try
            End If

            ' 删除数据区域右侧的空白列
            If usedLastCol > lastCol Then
                Dim deleteCol As Object = Nothing
                Try
                    ' The range is built in row 1 only, and EntireColumn widens it to full
                    ' columns. Deleting rows first does not change the column numbers used here.
                    deleteCol = ws.Range(ws.Cells(1, lastCol + 1), ws.Cells(1, usedLastCol))
                    deleteCol.EntireColumn.Delete()
                Catch ex As Exception
                Finally
                    ReleaseComObject(deleteCol)
                End Try
            End If

            ' 清理形状
            If cleanShapes Then
                CleanShapesInternal(ws)
            End If
        End Sub

        ''' <summary>
        ''' 删除工作表中的所有形状
        ''' </summary>
        Private Sub CleanShapesInternal(ws As Object)
            Dim shapes As Object = Nothing
            Try
                shapes = ws.Shapes
                ' 倒序删除，避免集合索引偏移
                For i As Integer = shapes.Count To 1 Step -1
                    Dim sh As Object = Nothing
                    Try
                        sh = shapes.Item(i)
                        ' 删除所有形状（空白工作表上的形状通常不需要）
                        sh.Delete()
                    Catch
                        ' 单个形状删除失败不影响整体
                    Finally
                        ReleaseComObject(sh)
                    End Try
                Next
            Catch
                ' 形状枚举失败不影响整体操作
            Finally
                ReleaseComObject(shapes)
            End Try
        End Sub

#End Region

    End Class
End Namespace
