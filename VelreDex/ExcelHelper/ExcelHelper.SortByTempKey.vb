' Sorts a sheet's data rows by a temporary key column written just right of the data, then checks
' that the resulting key order is what was expected. SD_SortByTempKey writes the keys, sorts, and
' reads the keys back in their new order. It then either deletes the key column or rewrites it as
' a short serial column. SD_VerifySortedKeys takes that returned key array and appends at most one
' warning about the order. Both methods report problems only through the shared warns list and
' never throw.
Namespace ExcelHelper
    Partial Public Class ExcelHelper
        Implements IExcelHelper


#Region "票类排序 + DI 列追加"
        ''' <summary>
        ''' 在 lastCol 右侧写入临时键列，按该列升序对 firstCol 到键列的数据区域排序。
        ''' 返回排序后读回的键序列（1 起的二维数组）；排序失败时返回 Nothing 并追加预警。
        ''' 排序后删除临时键列，或在 keepAuxCol 时保留并改写为键的后7位。
        ''' </summary>
        Private Function SD_SortByTempKey(sheet As Object, firstRow As Integer, dataRow1 As Integer, dataRow2 As Integer, firstCol As Integer, lastCol As Integer, keys As Array, hasOldAux As Boolean, keepAuxCol As Boolean, sheetLabel As String, warns As List(Of String)) As Array
            ' An empty row range does no sorting and returns Nothing, so the verify step does
            ' nothing either.
            If dataRow2 < dataRow1 Then Return Nothing
            Dim colIndex = lastCol + 1
            Dim keyRange As Object = Nothing
            Dim sortFields As Object = Nothing
            Dim sort As Object = Nothing
            Try
                ' 在 colIndex 列写入临时排序键
                keyRange = sheet.Range(sheet.Cells(dataRow1, colIndex), sheet.Cells(dataRow2, colIndex))
                keyRange.Value2 = keys
                ReleaseComObject(keyRange)
                ' The variable is cleared after each release so the Finally block does not release
                ' the same object again.
                keyRange = Nothing
                ' 每次排序前清空排序字段，避免历史设置干扰
                sort = sheet.Sort
                sortFields = sort.SortFields
                ' Clearing the fields on the shared sheet Sort object ensures only the temporary
                ' key column drives this sort.
                sortFields.Clear()
                ' 按临时键列升序排序
                Dim sortKeyRange As Object = sheet.Range(sheet.Cells(dataRow1, colIndex), sheet.Cells(dataRow2, colIndex))
                Dim sortField As Object = sortFields.Add(sortKeyRange, 0, 1)
                ReleaseComObject(sortField)
                ReleaseComObject(sortKeyRange)
                ' The sort range starts at dataRow1, not firstRow, so the header row at firstRow
                ' stays in place while columns firstCol through the key column move together.
                Dim sortRange As Object = sheet.Range(sheet.Cells(dataRow1, firstCol), sheet.Cells(dataRow2, colIndex))
                sort.SetRange(sortRange)
                ReleaseComObject(sortRange)
                sort.Header = 2
                sort.MatchCase = True
                sort.Apply()
                ' The fields are cleared again so the sheet's sort state does not keep pointing at
                ' a column that may be deleted next.
                sortFields.Clear()
                ' 读回排序后的键序列，供调用方使用
                keyRange = sheet.Range(sheet.Cells(dataRow1, colIndex), sheet.Cells(dataRow2, colIndex))
                Dim keyValues As Object = keyRange.Value2
                ReleaseComObject(keyRange)
                keyRange = Nothing
                Dim rawCount = dataRow2 - dataRow1 + 1
                Dim arr As Array
                ' Value2 gives an array for a multi-cell range but a bare value for one cell, so
                ' every result is normalised to a 1-based two-dimensional array.
                If keyValues Is Nothing OrElse keyValues Is DBNull.Value Then
                    arr = Array.CreateInstance(GetType(Object), {rawCount, 1}, {1, 1})
                ElseIf TypeOf keyValues Is Array Then
                    arr = CType(keyValues, Array)
                Else
                    arr = Array.CreateInstance(GetType(Object), {1, 1}, {1, 1})
                    arr.SetValue(keyValues, 1, 1)
                End If
                If hasOldAux Then
                    ' 已存在旧辅助列时，排序后删除临时键列
                    sheet.Cells(1, colIndex).EntireColumn.Delete()
                ElseIf keepAuxCol Then
                    ' 保留临时键列，只将其值改为键的后7位
                    Dim auxArr As Array = Array.CreateInstance(GetType(Object), {rawCount, 1}, {1, 1})
                    For r = 1 To rawCount
                        Dim rawId As String = TryCast(SD_ArrGet(arr, r, 1), String)
                        ' For example, r = 5 gives "0000005".
                        Dim serialText As String = r.ToString("D7") ' 兜底编号，正常情况下会被键的后7位覆盖
                        ' Only keys of at least 27 characters are trimmed; for a 27-character key,
                        ' characters 21 to 27 are kept.
                        If Not String.IsNullOrEmpty(rawId) AndAlso rawId.Length >= 27 Then
                            ' 取键的后7位
                            serialText = rawId.Substring(rawId.Length - 7)
                        End If
                        SD_ArrSet(auxArr, r, 1, serialText)
                    Next
                    keyRange = sheet.Range(sheet.Cells(dataRow1, colIndex), sheet.Cells(dataRow2, colIndex))
                    keyRange.Value2 = auxArr
                    ReleaseComObject(keyRange)
                    keyRange = Nothing
                    ' The header cell is written after the data so the serial column gets a label
                    ' in the header row.
                    sheet.Cells(firstRow, colIndex).Value2 = "辅助编号"
                Else
                    sheet.Cells(1, colIndex).EntireColumn.Delete()
                End If
                Return arr
            Catch ex As Exception
                warns.Add(String.Format("[{0}] 排序执行失败：{1}（已尝试删除临时键列回滚）", sheetLabel, ex.Message))
                Try
                    ' The rollback delete is best-effort, and any error it raises is swallowed so
                    ' the original failure stays the reported one.
                    sheet.Cells(1, colIndex).EntireColumn.Delete()
                Catch
                End Try
                Return Nothing
            Finally
                ReleaseComObject(keyRange)
                ReleaseComObject(sortFields)
                ReleaseComObject(sort)
            End Try
        End Function

        ''' <summary>
        ''' 排序验证：取出排序后的 temp 键序列，验证票序号在参与行范围内是否升序（允许相等），
        ''' 多余数据行（键以 "Z" 开头）应排在末尾。发现问题时追加 sheet-scoped 预警；正常时不加。
        ''' </summary>
        Private Sub SD_VerifySortedKeys(sortedKeys As Array, matchedCount As Integer, sheetLabel As String, warns As List(Of String))
            If sortedKeys Is Nothing Then Return
            Try
                Dim totalRows = sortedKeys.GetLength(0)
                ' Starting at -1 lets the first serial number pass; equal values are allowed, so
                ' ties are accepted.
                Dim prevNo As Integer = -1
                For r As Integer = 1 To totalRows
                    Dim key As String = TryCast(SD_ArrGet(sortedKeys, r, 1), String)
                    ' Blank keys are skipped in both zones and never break the check.
                    If String.IsNullOrEmpty(key) Then Continue For
                    ' The first matchedCount rows must carry "A" keys and every later row a "Z"
                    ' key, so extra rows are expected after all matched ones.
                    If r <= matchedCount Then
                        If Not key.StartsWith("A") Then
                            warns.Add(String.Format("[{0}] 排序验证异常：第{1}行应为参与排序数据（实际键前缀异常），请人工复核", sheetLabel, r))
                            Return
                        End If
                        ' Characters 2 to 10 are parsed, so "A000000042…" gives 42. A non-numeric
                        ' slice throws and is reported by the catch below.
                        Dim no As Integer = CInt(key.Substring(1, 9)) ' 提取票序号
                        If no < prevNo Then
                            warns.Add(String.Format("[{0}] 排序验证异常：第{1}行票序号逆序，请人工复核", sheetLabel, r))
                            Return
                        End If
                        prevNo = no
                    Else
                        If Not key.StartsWith("Z") Then
                            warns.Add(String.Format("[{0}] 排序验证异常：第{1}行应为多余数据（实际键前缀异常），请人工复核", sheetLabel, r))
                            Return
                        End If
                    End If
                Next
            Catch ex As Exception
                ' Any exception, such as a failed integer parse, produces one read warning instead
                ' of an order warning.
                warns.Add(String.Format("[{0}] 排序验证读取异常：{1}", sheetLabel, ex.Message))
            End Try
        End Sub

#End Region

    End Class
End Namespace
