' Sorts three related worksheets (a header sheet, a body sheet and a merged sheet) into one shared
' ticket order keyed on the unified-number column, then cross-checks them and reports the
' findings. The order comes from a caller's id list when one is given; otherwise it comes from the
' header sheet's existing row order. The header sheet is read and, in list or mergeDup mode,
' re-sorted through temporary text keys. Its resulting order feeds `orderMap` and `rowMap`, which
' `SD_ProcessDetailSheet` applies to the body and merged sheets. Per-ticket row counts, missing
' ids, set differences and declared item counts are then compared, and any abort is reported as a
' warning rather than thrown. `Finally` restores Excel's screen-updating and event settings and
' releases the sheet references before the summary dictionary is built.
Imports System.Text

Namespace ExcelHelper
    Partial Public Class ExcelHelper
        Implements IExcelHelper

        ''' <summary>
        ''' Exceptions raised inside the main block are caught and turned into `errorMessage`, so
        ''' the caller always gets a dictionary back, filled with whatever was computed before the
        ''' abort. Per the error text, `wb` defaults to a fixed workbook name and an empty string
        ''' targets the active workbook. `mergeDup` turns on header sorting without a list, so
        ''' repeated tickets are grouped together.
        ''' </summary>
        Public Function SortDeclarationSheets(Optional ByVal idList As Object = Nothing, Optional ByVal wb As String = "报关自动化助手", Optional ByVal shtHeader As String = "表头数据", Optional ByVal shtBody As String = "表体数据", Optional ByVal shtMerged As String = "合并导出数据", Optional ByVal anchorRange As Object = "excel", Optional ByVal keepAuxCol As Boolean = True, Optional ByVal extraColor As Object = Nothing, Optional ByVal toClipboard As Boolean = False, Optional ByVal mergeDup As Boolean = False) As VelreDex.DictionaryCOM.DictionaryCOM Implements IExcelHelper.SortDeclarationSheets
            Dim result As New VelreDex.DictionaryCOM.DictionaryCOM()
            Dim watch As Stopwatch = Stopwatch.StartNew()
            Dim warnings As New List(Of String)()
            Dim headerSheet As Object = Nothing
            Dim bodySheet As Object = Nothing
            Dim mergedSheet As Object = Nothing
            Dim xlApp As Object = Nothing
            ' These hold the settings seen before this call so that `Finally` can put them back;
            ' `appStateChanged` records whether they were actually overwritten.
            Dim oldScreenUpdating As Boolean = True
            Dim oldEnableEvents As Boolean = True
            Dim appStateChanged As Boolean = False
            Dim extraColorValue As Integer = SD_ResolveColor(extraColor)
            Dim useList As Boolean = False
            Dim idType As String = ""
            Dim listCount As Integer = 0
            Dim matchedCount As Integer = 0
            Dim headerCount As Integer = 0
            Dim headerExtraCount As Integer = 0
            Dim headerDupCount As Integer = 0
            ' Stats stay Nothing when a detail sheet is missing or never reached; later checks and
            ' the result sections for that sheet are then skipped.
            Dim bodyStat As SortDeclSheetStat = Nothing
            Dim mergedStat As SortDeclSheetStat = Nothing
            Dim bodyMissing As New List(Of String)()
            Dim mergedMissing As New List(Of String)()
            Dim missingIds As New List(Of String)()
            Dim bodyMissingCom As New VelreDex.ListCOM.ListCOM()
            Dim mergedMissingCom As New VelreDex.ListCOM.ListCOM()
            Dim missingIdsCom As New VelreDex.ListCOM.ListCOM()
            Dim listDiffCom As New VelreDex.ListCOM.ListCOM()
            Dim headerDiffCom As New VelreDex.ListCOM.ListCOM()
            Dim bodyDiffCom As New VelreDex.ListCOM.ListCOM()
            Dim mergedDiffCom As New VelreDex.ListCOM.ListCOM()
            Dim matchCount As Integer = 0
            Dim mismatchCount As Integer = 0
            Dim bodyRowTotal As Integer = 0
            Dim mergedRowTotal As Integer = 0
            Dim mismatchDetails As New List(Of String)()
            ' Stays Nothing unless both detail sheets produced stats; the result section uses it
            ' as the signal that the body/merged correspondence check ran.
            Dim mismatchCom As VelreDex.ListCOM.ListCOM = Nothing
            Dim mismatchIds As New List(Of String)()
            Dim mismatchIdsCom As VelreDex.ListCOM.ListCOM = Nothing
            Dim missingText As String = ""
            Dim clipboardOk As Boolean = False
            Dim errorMessage As String = ""
            Try
                ' A COM caller that omits an optional Object argument passes
                ' `System.Reflection.Missing`, so the warning fires only when something was really
                ' passed and it normalized to no ids.
                Dim listIds As List(Of String) = SD_NormalizeIds(idList, warnings)
                If idList IsNot Nothing AndAlso Not TypeOf idList Is System.Reflection.Missing AndAlso listIds.Count = 0 Then warnings.Add("传入的编号清单为空或格式不支持，改按[表头数据]现有顺序排序")
                useList = listIds.Count > 0
                If useList Then
                    ' An empty type means the list could not be classified (per the message, mixed
                    ' or unrecognized formats); the run stops before any sheet is touched.
                    idType = SD_DetectIdType(listIds)
                    If idType = "" Then
                        errorMessage = "编号清单类型无法识别：应为首字母 I/E（统一编号）或 18 位纯数字（海关编号），且不可混传"
                        Throw New Exception(errorMessage)
                    End If
                    listCount = listIds.Count
                End If
                ' Only the header sheet is mandatory; a missing body or merged sheet is recorded
                ' as a warning and that sheet's processing and checks are skipped.
                headerSheet = ResolveSheetByName(anchorRange, wb, shtHeader)
                If headerSheet Is Nothing Then
                    Dim wbLabel As String = If(wb = "", "活动工作簿", wb)
                    errorMessage = String.Format("未找到工作表[{0}]（目标工作簿：{1}）。注意：wb 默认为""报关自动化助手""且未找到时会回退活动工作簿；若目标不符请显式传入 wb（传空串 = 活动工作簿），已中止", shtHeader, wbLabel)
                    Throw New Exception(errorMessage)
                End If
                bodySheet = ResolveSheetByName(anchorRange, wb, shtBody)
                If bodySheet Is Nothing Then warnings.Add(String.Format("未找到工作表[{0}]，已跳过", shtBody))
                mergedSheet = ResolveSheetByName(anchorRange, wb, shtMerged)
                If mergedSheet Is Nothing Then warnings.Add(String.Format("未找到工作表[{0}]，已跳过", shtMerged))
                ' Each Excel property access gets its own guard, so a failure to read or set one
                ' setting never stops the sort.
                xlApp = headerSheet.Application
                Try
                    oldScreenUpdating = CBool(xlApp.ScreenUpdating)
                Catch
                End Try
                Try
                    oldEnableEvents = CBool(xlApp.EnableEvents)
                Catch
                End Try
                Try
                    xlApp.ScreenUpdating = False
                    xlApp.EnableEvents = False
                    ' This is set only after both assignments succeed, and it is the only
                    ' condition under which `Finally` writes the saved values back.
                    appStateChanged = True
                Catch
                End Try
                Dim headerRow, firstCol, lastRow, lastCol As Integer
                ' `GetDataBounds` fills the header row, the first and last column and the last
                ' data row; a False return means there is nothing to sort.
                If Not GetDataBounds(headerSheet, headerRow, firstCol, lastRow, lastCol) Then
                    errorMessage = String.Format("工作表[{0}]无数据，已中止", shtHeader)
                    Throw New Exception(errorMessage)
                End If
                Dim headerCache As Dictionary(Of String, Integer) = BuildHeaderCacheFromSheet(headerSheet, headerRow, firstCol, lastCol)
                ' `SD_FindCol` yields 0 for an absent title, as the checks below show. Only the
                ' unified-number column is required; the other columns switch on optional steps.
                Dim colUnified As Integer = SD_FindCol(headerCache, "统一编号", firstCol)
                Dim colCustoms As Integer = SD_FindCol(headerCache, "海关编号", firstCol)
                Dim colItemCount As Integer = SD_FindCol(headerCache, "商品项数", firstCol)
                Dim colSeq As Integer = SD_FindCol(headerCache, "序号", firstCol)
                Dim colAux As Integer = SD_FindCol(headerCache, "辅助编号", firstCol)
                If colUnified = 0 Then
                    Dim sheetName As String = ""
                    Try
                        sheetName = CStr(headerSheet.Name)
                    Catch
                    End Try
                    errorMessage = String.Format("工作表[{0}]中未找到[统一编号]标题列（若非预期工作表请检查 wb 参数，传空串表示活动工作簿），已中止", sheetName)
                    Throw New Exception(errorMessage)
                End If
                Dim dataStartRow As Integer = headerRow + 1
                Dim headerIds As New List(Of String)()
                Dim headerCustomsIds As New List(Of String)()
                ' Columns are read as whole 1-based two-dimensional arrays. `rowIdx` 1 is
                ' `dataStartRow`, and index `rowIdx`-1 in the id lists refers to the same row.
                Dim unifiedValues As Array = SD_ReadColumn(headerSheet, colUnified, dataStartRow, lastRow)
                Dim customsValues As Array = If(colCustoms > 0, SD_ReadColumn(headerSheet, colCustoms, dataStartRow, lastRow), Nothing)
                Dim itemCountValues As Array = If(colItemCount > 0, SD_ReadColumn(headerSheet, colItemCount, dataStartRow, lastRow), Nothing)
                Dim hasNumericCustoms As Boolean = False
                Dim rowCount As Integer = lastRow - dataStartRow + 1
                For rowIdx As Integer = 1 To rowCount
                    headerIds.Add(SD_NormId(SD_ArrGet(unifiedValues, rowIdx, 1)))
                    Dim cellValue As Object = If(customsValues IsNot Nothing, SD_ArrGet(customsValues, rowIdx, 1), Nothing)
                    ' A Double keeps only about 15–17 significant digits, so an 18-digit customs
                    ' number stored as a number cannot round-trip. Such cells are flagged, but
                    ' their normalized text is still used.
                    If TypeOf cellValue Is Double OrElse TypeOf cellValue Is Single Then hasNumericCustoms = True
                    headerCustomsIds.Add(SD_NormId(cellValue))
                Next
                If hasNumericCustoms Then warnings.Add("表头[海关编号]列存在数值格式单元格：18位数字存为数值必然精度失真，建议编号列以文本格式存储")
                headerCount = headerIds.Count
                ' Blank ids are left out, so they can never match a list entry.
                Dim headerIdSet As New HashSet(Of String)()
                For Each hid As String In headerIds
                    If hid <> "" Then headerIdSet.Add(hid)
                Next
                ' `orderMap` maps each unified id to its 1-based rank (its list position, or its
                ' header row index in header mode). `matchedUnified` and `matchedListIds` are
                ' parallel, so a matched unified id can be reported back as the exact entry the
                ' caller supplied.
                Dim orderMap As New Dictionary(Of String, Integer)()
                Dim listNotFound As New List(Of String)()
                Dim listNotFoundSet As New HashSet(Of String)()
                Dim listDupCount As Integer = 0
                Dim listDupSample As String = ""
                Dim matchedUnified As New List(Of String)()
                Dim matchedListIds As New List(Of String)()
                If useList Then
                    If idType = "海关编号" Then
                        ' The first header row wins for each customs number, and rows missing
                        ' either number are ignored.
                        Dim customsToUnified As New Dictionary(Of String, String)()
                        For idx As Integer = 0 To headerIds.Count - 1
                            Dim customsId As String = headerCustomsIds(idx)
                            If customsId <> "" AndAlso headerIds(idx) <> "" AndAlso Not customsToUnified.ContainsKey(customsId) Then customsToUnified.Add(customsId, headerIds(idx))
                        Next
                        ' Example: list [C1, C2, C1], with C1→U5 and C2→U7. This gives U5=1 and
                        ' U7=2; the third entry counts as a duplicate with sample C1. Two
                        ' different customs numbers that resolve to the same unified id also count
                        ' as a duplicate.
                        For idx As Integer = 0 To listIds.Count - 1
                            Dim unifiedId As String = ""
                            If customsToUnified.TryGetValue(listIds(idx), unifiedId) AndAlso headerIdSet.Contains(unifiedId) Then
                                If Not orderMap.ContainsKey(unifiedId) Then
                                    orderMap.Add(unifiedId, idx + 1)
                                    matchedUnified.Add(unifiedId)
                                    matchedListIds.Add(listIds(idx))
                                Else
                                    listDupCount += 1
                                    If listDupSample = "" Then listDupSample = listIds(idx)
                                End If
                            Else
                                ' The set keeps each unfound entry once while the list keeps
                                ' first-seen order.
                                If listNotFoundSet.Add(listIds(idx)) Then listNotFound.Add(listIds(idx))
                            End If
                        Next
                    Else
                        ' For unified ids the list entry is the key itself, so both parallel lists
                        ' receive the same value.
                        For idx As Integer = 0 To listIds.Count - 1
                            If headerIdSet.Contains(listIds(idx)) Then
                                If Not orderMap.ContainsKey(listIds(idx)) Then
                                    orderMap.Add(listIds(idx), idx + 1)
                                    matchedUnified.Add(listIds(idx))
                                    matchedListIds.Add(listIds(idx))
                                Else
                                    listDupCount += 1
                                    If listDupSample = "" Then listDupSample = listIds(idx)
                                End If
                            ElseIf listNotFoundSet.Add(listIds(idx)) Then
                                listNotFound.Add(listIds(idx))
                            End If
                        Next
                    End If
                    ' Only the earliest list position of a repeated id sets its rank.
                    If listDupCount > 0 Then warnings.Add(String.Format("清单存在重复编号 {0} 处（如 {1}），仅首个位置生效", listDupCount, listDupSample))
                Else
                    ' In header mode the rank is the header row of the id's first occurrence.
                    ' Blank rows get no rank, and later repeats reuse the first rank.
                    Dim emptyCount As Integer = 0
                    Dim dupRowCount As Integer = 0
                    Dim dupSample As String = ""
                    For idx As Integer = 0 To headerIds.Count - 1
                        Dim rowId As String = headerIds(idx)
                        If rowId = "" Then
                            emptyCount += 1
                        Else
                            If Not orderMap.ContainsKey(rowId) Then
                                orderMap.Add(rowId, idx + 1)
                            Else
                                dupRowCount += 1
                                If dupSample = "" Then dupSample = rowId
                            End If
                        End If
                    Next
                    If emptyCount > 0 Then warnings.Add(String.Format("[表头数据] 有 {0} 行统一编号为空，未参与排序基准", emptyCount))
                    If dupRowCount > 0 Then warnings.Add(String.Format("表头数据存在重复统一编号 {0} 行（如 {1}），重复行排在首次出现行之后", dupRowCount, dupSample))
                End If
                ' Counts distinct ranked unified ids, not rows.
                matchedCount = orderMap.Count
                ' The header is physically reordered only in list mode or with `mergeDup`. The
                ' precheck runs before any write, so a blocked sheet aborts with all three sheets
                ' untouched.
                If (useList OrElse mergeDup) AndAlso headerIds.Count > 0 Then
                    If Not SD_PrecheckSheet(headerSheet, headerRow, firstCol, lastRow, lastCol, shtHeader, warnings) Then
                        errorMessage = String.Format("[{0}] 预检未通过（保护/筛选/合并单元格），三表无法同步排序，已中止", shtHeader)
                        Throw New Exception(errorMessage)
                    End If
                    Dim total As Integer = headerIds.Count
                    ' `auxOrder` is indexed by the 1-based data row. `occurrences` numbers
                    ' repeated ids 1, 2, 3… in current row order so that their copies stay
                    ' together after the first.
                    Dim auxOrder As Integer() = SD_ReadAuxOrder(headerSheet, colAux, dataStartRow, lastRow)
                    Dim sortKeys As Array = Array.CreateInstance(GetType(Object), New Integer() {total, 1}, New Integer() {1, 1})
                    Dim keyedCount As Integer = 0
                    Dim occurrences As New Dictionary(Of String, Integer)()
                    For rowNo As Integer = 1 To total
                        Dim rowId As String = headerIds(rowNo - 1)
                        Dim occurrence As Integer = 1
                        If rowId <> "" Then
                            If occurrences.ContainsKey(rowId) Then
                                occurrences(rowId) += 1
                                occurrence = occurrences(rowId)
                            Else
                                occurrences.Add(rowId, 1)
                            End If
                        End If
                        If rowId <> "" AndAlso orderMap.ContainsKey(rowId) Then
                            ' Fixed-width fields make plain text comparison follow rank, then
                            ' occurrence, then aux order. Example: rank 3, second occurrence, aux
                            ' 15 gives "A000000003" + "0002" + "000001" + "0000015".
                            SD_ArrSet(sortKeys, rowNo, 1, "A" & orderMap(rowId).ToString("D9") & occurrence.ToString("D4") & "000001" & auxOrder(rowNo).ToString("D7"))
                            keyedCount += 1
                        Else
                            ' Unranked or blank rows get a "Z" key built from their aux order.
                            ' Since "Z" sorts after "A", they follow every ranked row and keep
                            ' their aux order among themselves.
                            SD_ArrSet(sortKeys, rowNo, 1, "Z" & auxOrder(rowNo).ToString("D9") & "0001000001" & auxOrder(rowNo).ToString("D7"))
                            headerExtraCount += 1
                        End If
                    Next
                    ' A Nothing return means the sort failed. The run then stops before the body
                    ' and merged sheets are reordered, so the three sheets cannot end up in
                    ' different orders.
                    Dim sortedKeys As Array = SD_SortByTempKey(headerSheet, headerRow, dataStartRow, lastRow, firstCol, lastCol, sortKeys, (colAux > 0), keepAuxCol, shtHeader, warnings)
                    If sortedKeys Is Nothing Then
                        errorMessage = String.Format("[{0}] 排序执行失败，为避免三个工作表顺序不一致已整体中止（表头数据已回滚保持原状）", shtHeader)
                        Throw New Exception(errorMessage)
                    End If
                    SD_VerifySortedKeys(sortedKeys, keyedCount, shtHeader, warnings)
                    ' After sorting, 序号 is rewritten as 1..total so it matches the new physical
                    ' order.
                    If colSeq > 0 Then
                        Dim seqValues As Array = Array.CreateInstance(GetType(Object), New Integer() {total, 1}, New Integer() {1, 1})
                        For seqNo As Integer = 1 To total
                            SD_ArrSet(seqValues, seqNo, 1, CDbl(seqNo))
                        Next
                        SD_WriteArray(headerSheet, colSeq, dataStartRow, lastRow, seqValues, warnings)
                    End If
                    ' Receives the number of "Z" rows and the resolved colour.
                    SD_MarkExtraRows(headerSheet, dataStartRow, lastRow, headerExtraCount, extraColorValue)
                ElseIf Not useList AndAlso Not mergeDup AndAlso headerIds.Count > 0 AndAlso colSeq > 0 Then
                    Dim total As Integer = headerIds.Count
                    Dim seqValues As Array = Array.CreateInstance(GetType(Object), New Integer() {total, 1}, New Integer() {1, 1})
                    For seqNo As Integer = 1 To total
                        SD_ArrSet(seqValues, seqNo, 1, CDbl(seqNo))
                    Next
                    SD_WriteArray(headerSheet, colSeq, dataStartRow, lastRow, seqValues, warnings)
                    If keepAuxCol AndAlso colAux = 0 Then
                        Dim auxCol As Integer = lastCol + 1
                        headerSheet.Cells(headerRow, auxCol).Value2 = "辅助编号"
                        Dim auxValues As Array = Array.CreateInstance(GetType(Object), New Integer() {total, 1}, New Integer() {1, 1})
                        For auxNo As Integer = 1 To total
                            ' Values are seven-digit zero-padded text, for example row 12 becomes
                            ' "0000012", which records the current row order.
                            SD_ArrSet(auxValues, auxNo, 1, auxNo.ToString("D7"))
                        Next
                        SD_WriteArray(headerSheet, auxCol, dataStartRow, lastRow, auxValues, warnings)
                    End If
                End If
                Dim rowMap As New Dictionary(Of String, List(Of Integer))()
                Dim idCounts As New Dictionary(Of String, Integer)()
                ' `headerDupCount` counts distinct ids that appear on two or more rows, not extra
                ' rows. For example, U1 on three rows and U2 on two rows gives 2.
                For Each hid As String In headerIds
                    If hid <> "" Then
                        If idCounts.ContainsKey(hid) Then
                            idCounts(hid) += 1
                        Else
                            idCounts.Add(hid, 1)
                        End If
                    End If
                Next
                For Each kv As KeyValuePair(Of String, Integer) In idCounts
                    If kv.Value >= 2 Then headerDupCount += 1
                Next
                ' The wording depends on whether the header was actually regrouped by the sort
                ' above.
                If headerDupCount > 0 Then
                    If useList OrElse mergeDup Then
                        warnings.Add(String.Format("[表头数据] 检测到 {0} 票重复导出：重复行已连续排列（首次导出行在前），请注意核对", headerDupCount))
                    Else
                        warnings.Add(String.Format("[表头数据] 检测到 {0} 票重复导出：表头按基准保持现有顺序（重复行未移动），表体/合并的重复段已连续排列，请注意核对", headerDupCount))
                    End If
                End If
                ' After a sort the header rows have moved, so the unified column is read again.
                ' `rowMap` then lists, per id, the 1-based data rows in the new order.
                If useList OrElse mergeDup Then
                    Dim sortedIds As Array = SD_ReadColumn(headerSheet, colUnified, dataStartRow, lastRow)
                    Dim sortedCount As Integer = lastRow - dataStartRow + 1
                    For rowIdx As Integer = 1 To sortedCount
                        Dim rowId As String = SD_NormId(SD_ArrGet(sortedIds, rowIdx, 1))
                        If rowId <> "" Then
                            Dim rows As List(Of Integer) = Nothing
                            If Not rowMap.TryGetValue(rowId, rows) Then
                                rows = New List(Of Integer)()
                                rowMap(rowId) = rows
                            End If
                            rows.Add(rowIdx)
                        End If
                    Next
                Else
                    ' Without a sort the in-memory ids still match the sheet, so no re-read is
                    ' needed.
                    For idx As Integer = 0 To headerIds.Count - 1
                        If headerIds(idx) <> "" Then
                            Dim rows As List(Of Integer) = Nothing
                            If Not rowMap.TryGetValue(headerIds(idx), rows) Then
                                rows = New List(Of Integer)()
                                rowMap(headerIds(idx)) = rows
                            End If
                            rows.Add(idx + 1)
                        End If
                    Next
                End If
                If bodySheet IsNot Nothing Then
                    ' Both detail sheets share the same `orderMap` and `rowMap`. A failed sheet
                    ' aborts the run, and the message notes that the header already carries its
                    ' new order.
                    bodyStat = SD_ProcessDetailSheet(bodySheet, shtBody, orderMap, rowMap, keepAuxCol, extraColorValue, warnings)
                    If bodyStat IsNot Nothing AndAlso Not bodyStat.Ok Then
                        errorMessage = String.Format("[{0}] 排序失败（预检/列定位/原生排序），三表一致性保障已中止；表头已新序，请处理障碍后重跑以恢复", shtBody)
                        Throw New Exception(errorMessage)
                    End If
                End If
                If mergedSheet IsNot Nothing Then
                    mergedStat = SD_ProcessDetailSheet(mergedSheet, shtMerged, orderMap, rowMap, keepAuxCol, extraColorValue, warnings)
                    If mergedStat IsNot Nothing AndAlso Not mergedStat.Ok Then
                        errorMessage = String.Format("[{0}] 排序失败（预检/列定位/原生排序），三表一致性保障已中止；表头已新序，请处理障碍后重跑以恢复", shtMerged)
                        Throw New Exception(errorMessage)
                    End If
                End If
                ' Row counts are compared only when both detail sheets were processed. The
                ' `SortedSet` visits tickets in ordinal id order, and a ticket absent from one
                ' sheet counts as 0 rows there.
                If bodyStat IsNot Nothing AndAlso mergedStat IsNot Nothing Then
                    Dim allTickets As New SortedSet(Of String)(StringComparer.Ordinal)
                    For Each key As String In bodyStat.TicketRows.Keys
                        allTickets.Add(key)
                    Next
                    For Each key As String In mergedStat.TicketRows.Keys
                        allTickets.Add(key)
                    Next
                    For Each ticket As String In allTickets
                        Dim bodyRows As Integer = 0
                        Dim mergedRows As Integer = 0
                        If Not bodyStat.TicketRows.TryGetValue(ticket, bodyRows) Then bodyRows = 0
                        If Not mergedStat.TicketRows.TryGetValue(ticket, mergedRows) Then mergedRows = 0
                        bodyRowTotal += bodyRows
                        mergedRowTotal += mergedRows
                        If bodyRows = mergedRows Then
                            matchCount += 1
                        Else
                            mismatchCount += 1
                            mismatchIds.Add(ticket)
                            ' The difference is merged minus body, for example 3 body rows against
                            ' 5 merged rows gives "+2".
                            Dim rowDiff As Integer = mergedRows - bodyRows
                            mismatchDetails.Add(String.Format("{0} | 表体{1}行 | 合并{2}行 | 差{3}", ticket, bodyRows, mergedRows, If(rowDiff > 0, "+" & rowDiff.ToString(), rowDiff.ToString())))
                        End If
                    Next
                    If mismatchCount > 0 Then
                        Dim totalDiff As Integer = mergedRowTotal - bodyRowTotal
                        warnings.Add(String.Format("[对应性] {0} 票表体与合并行数不一致（表体{1}行 vs 合并{2}行，总差{3}；常见原因：单侧手工增删行/导出不完整/两批导出版本不同；明细见[对应差异]）", mismatchCount, bodyRowTotal, mergedRowTotal, If(totalDiff > 0, "+" & totalDiff.ToString(), totalDiff.ToString())))
                    End If
                    mismatchCom = SD_ToListCom(mismatchDetails)
                    mismatchIdsCom = SD_ToListCom(mismatchIds)
                End If
                ' These sets of non-blank ticket ids feed the missing checks and the differences
                ' below.
                Dim bodyIdSet As New HashSet(Of String)()
                If bodyStat IsNot Nothing Then
                    For Each tid As String In bodyStat.TicketIds
                        If tid <> "" Then bodyIdSet.Add(tid)
                    Next
                End If
                Dim mergedIdSet As New HashSet(Of String)()
                If mergedStat IsNot Nothing Then
                    For Each tid As String In mergedStat.TicketIds
                        If tid <> "" Then mergedIdSet.Add(tid)
                    Next
                End If
                ' The base set is what the detail sheets are measured against: the matched ids in
                ' list mode, or every non-blank header id otherwise.
                Dim baseIdSet As New HashSet(Of String)()
                If useList Then
                    For Each key As String In orderMap.Keys
                        baseIdSet.Add(key)
                    Next
                Else
                    For Each key As String In headerIdSet
                        baseIdSet.Add(key)
                    Next
                End If
                ' Missing ids are collected only from a sheet that succeeded and has rows. List
                ' mode checks matched ids; header mode checks each distinct header id once, in
                ' header order.
                If bodyStat IsNot Nothing AndAlso bodyStat.Ok AndAlso bodyStat.TotalRows > 0 Then
                    If useList Then
                        For Each uid As String In matchedUnified
                            If Not bodyIdSet.Contains(uid) Then bodyMissing.Add(uid)
                        Next
                    Else
                        Dim seenBody As New HashSet(Of String)()
                        For Each hid As String In headerIds
                            If hid <> "" AndAlso seenBody.Add(hid) AndAlso Not bodyIdSet.Contains(hid) Then bodyMissing.Add(hid)
                        Next
                    End If
                End If
                If mergedStat IsNot Nothing AndAlso mergedStat.Ok AndAlso mergedStat.TotalRows > 0 Then
                    If useList Then
                        For Each uid As String In matchedUnified
                            If Not mergedIdSet.Contains(uid) Then mergedMissing.Add(uid)
                        Next
                    Else
                        Dim seenMerged As New HashSet(Of String)()
                        For Each hid As String In headerIds
                            If hid <> "" AndAlso seenMerged.Add(hid) AndAlso Not mergedIdSet.Contains(hid) Then mergedMissing.Add(hid)
                        Next
                    End If
                End If
                ' The declared count is taken from the first header row of each id, and values
                ' that do not parse as an integer after trimming are ignored.
                If itemCountValues IsNot Nothing AndAlso bodyStat IsNot Nothing AndAlso bodyStat.Ok AndAlso bodyStat.TicketRows.Count > 0 Then
                    Dim declaredItems As New Dictionary(Of String, Integer)()
                    For idx As Integer = 0 To headerIds.Count - 1
                        Dim rowId As String = headerIds(idx)
                        If rowId = "" OrElse declaredItems.ContainsKey(rowId) Then
                            Continue For
                        End If
                        Dim itemValue As Object = SD_ArrGet(itemCountValues, idx + 1, 1)
                        Dim parsed As Integer
                        If itemValue IsNot Nothing AndAlso itemValue IsNot DBNull.Value AndAlso Integer.TryParse(itemValue.ToString().Trim(), parsed) Then declaredItems.Add(rowId, parsed)
                    Next
                    Dim itemMismatch As Integer = 0
                    Dim dupSkipped As Integer = 0
                    For Each kv As KeyValuePair(Of String, Integer) In bodyStat.TicketRows
                        ' Tickets with two or more segments in the body (the warning calls them
                        ' repeated exports) are skipped, because their row count spans several
                        ' copies.
                        If bodyStat.TicketSegCount.ContainsKey(kv.Key) AndAlso bodyStat.TicketSegCount(kv.Key) >= 2 Then
                            dupSkipped += 1
                        Else
                            Dim declared As Integer
                            If declaredItems.TryGetValue(kv.Key, declared) AndAlso declared <> kv.Value Then
                                itemMismatch += 1
                                ' Only the first 10 mismatches get their own line; the total is
                                ' reported below.
                                If itemMismatch <= 10 Then warnings.Add(String.Format("[{0}] 表头申报商品项数 {1} ≠ 表体实际 {2} 行", kv.Key, declared, kv.Value))
                            End If
                        End If
                    Next
                    If itemMismatch > 10 Then warnings.Add(String.Format("共 {0} 票商品项数与表体行数不符（仅列前 10 票）", itemMismatch))
                    If dupSkipped > 0 Then warnings.Add(String.Format("有 {0} 票重复导出，未参与商品项数校验", dupSkipped))
                End If
                ' The list difference exists only in list mode and holds list entries with no
                ' header match.
                listDiffCom = If(useList, SD_ToListCom(listNotFound), New VelreDex.ListCOM.ListCOM())
                Dim headerOnly As New List(Of String)()
                Dim seenHeader As New HashSet(Of String)()
                For Each hid As String In headerIds
                    ' Blank ids and repeats are skipped by the empty branch. In list mode a header
                    ' id is header-only when it is unranked; otherwise it is header-only when it
                    ' is in neither detail sheet, so every header id qualifies when both detail
                    ' sheets are absent.
                    If hid = "" OrElse Not seenHeader.Add(hid) Then
                    ElseIf useList Then
                        If Not orderMap.ContainsKey(hid) Then headerOnly.Add(hid)
                    Else
                        If Not bodyIdSet.Contains(hid) AndAlso Not mergedIdSet.Contains(hid) Then headerOnly.Add(hid)
                    End If
                Next
                headerDiffCom = SD_ToListCom(headerOnly)
                Dim bodyOnly As New List(Of String)()
                If bodyStat IsNot Nothing Then
                    Dim seenBodyIds As New HashSet(Of String)()
                    ' Detail-sheet ids outside the base set are listed once each, in the order
                    ' `TicketIds` gives them.
                    For Each tid As String In bodyStat.TicketIds
                        If tid = "" OrElse Not seenBodyIds.Add(tid) Then
                        ElseIf Not baseIdSet.Contains(tid) Then
                            bodyOnly.Add(tid)
                        End If
                    Next
                End If
                bodyDiffCom = SD_ToListCom(bodyOnly)
                Dim mergedOnly As New List(Of String)()
                If mergedStat IsNot Nothing Then
                    Dim seenMergedIds As New HashSet(Of String)()
                    For Each tid As String In mergedStat.TicketIds
                        If tid = "" OrElse Not seenMergedIds.Add(tid) Then
                        ElseIf Not baseIdSet.Contains(tid) Then
                            mergedOnly.Add(tid)
                        End If
                    Next
                End If
                mergedDiffCom = SD_ToListCom(mergedOnly)
                ' The parallel lists let list-mode gaps be reported as the caller's own entries,
                ' for example customs numbers rather than unified ids.
                Dim listMissingBody As New List(Of String)()
                If useList AndAlso bodyStat IsNot Nothing AndAlso bodyStat.Ok AndAlso bodyStat.TotalRows > 0 Then
                    For idx As Integer = 0 To matchedUnified.Count - 1
                        If Not bodyIdSet.Contains(matchedUnified(idx)) Then listMissingBody.Add(matchedListIds(idx))
                    Next
                End If
                Dim listMissingMerged As New List(Of String)()
                If useList AndAlso mergedStat IsNot Nothing AndAlso mergedStat.Ok AndAlso mergedStat.TotalRows > 0 Then
                    For idx As Integer = 0 To matchedUnified.Count - 1
                        If Not mergedIdSet.Contains(matchedUnified(idx)) Then listMissingMerged.Add(matchedListIds(idx))
                    Next
                End If
                bodyMissingCom = SD_ToListCom(If(useList, listMissingBody, bodyMissing))
                mergedMissingCom = SD_ToListCom(If(useList, listMissingMerged, mergedMissing))
                ' In list mode the missing ids are the list entries not found in the header.
                ' Otherwise they are the ids missing from either detail sheet, in header row
                ' order.
                If useList Then
                    missingIds = listNotFound
                Else
                    Dim missingSet As New HashSet(Of String)()
                    For Each mid As String In bodyMissing
                        missingSet.Add(mid)
                    Next
                    For Each mid As String In mergedMissing
                        missingSet.Add(mid)
                    Next
                    If missingSet.Count > 0 Then
                        For Each hid As String In headerIds
                            If hid <> "" AndAlso missingSet.Contains(hid) Then missingIds.Add(hid)
                        Next
                    End If
                End If
                missingIdsCom = SD_ToListCom(missingIds)
                ' The clipboard is written only when requested and when there is something to
                ' copy.
                missingText = String.Join(vbCrLf, missingIds.ToArray())
                If toClipboard AndAlso missingText <> "" Then clipboardOk = SD_SetClipboardText(missingText)
            Catch err As Exception
                errorMessage = err.Message
            Finally
                Try
                    ' Settings are restored only when this call changed them, and the sheet and
                    ' application references are released on every path.
                    If appStateChanged AndAlso xlApp IsNot Nothing Then
                        xlApp.ScreenUpdating = oldScreenUpdating
                        xlApp.EnableEvents = oldEnableEvents
                    End If
                Catch
                End Try
                ReleaseComObject(xlApp)
                ReleaseComObject(headerSheet)
                ReleaseComObject(bodySheet)
                ReleaseComObject(mergedSheet)
            End Try
            ' Result assembly has its own guard, so an error here leaves a partial dictionary
            ' instead of propagating. `ContainsKey` keeps each key from being added twice.
            Try
                If Not result.ContainsKey("模式") Then result.Add("模式", If(useList, "清单排序", If(mergeDup, "表头基准排序(重复项集中)", "表头基准排序")), False)
                If useList AndAlso Not result.ContainsKey("编号类型") Then result.Add("编号类型", idType, False)
                If useList AndAlso Not result.ContainsKey("清单编号数") Then result.Add("清单编号数", listCount, False)
                If Not result.ContainsKey("匹配票数") Then result.Add("匹配票数", matchedCount, False)
                If Not result.ContainsKey("表头_票数") Then result.Add("表头_票数", headerCount, False)
                If Not result.ContainsKey("表头_多余票数") Then result.Add("表头_多余票数", headerExtraCount, False)
                If Not result.ContainsKey("表头_重复票数") Then result.Add("表头_重复票数", headerDupCount, False)
                If bodyStat IsNot Nothing Then
                    If Not result.ContainsKey("表体_总行数") Then result.Add("表体_总行数", bodyStat.TotalRows, False)
                    If Not result.ContainsKey("表体_参与行数") Then result.Add("表体_参与行数", bodyStat.MatchedRows, False)
                    If Not result.ContainsKey("表体_多余行数") Then result.Add("表体_多余行数", bodyStat.ExtraRows, False)
                    If Not result.ContainsKey("表体_票数") Then result.Add("表体_票数", bodyStat.TicketIds.Count, False)
                    If Not result.ContainsKey("表体_重复票数") Then result.Add("表体_重复票数", bodyStat.DupTicketCount, False)
                End If
                If mergedStat IsNot Nothing Then
                    If Not result.ContainsKey("合并_总行数") Then result.Add("合并_总行数", mergedStat.TotalRows, False)
                    If Not result.ContainsKey("合并_参与行数") Then result.Add("合并_参与行数", mergedStat.MatchedRows, False)
                    If Not result.ContainsKey("合并_多余行数") Then result.Add("合并_多余行数", mergedStat.ExtraRows, False)
                    If Not result.ContainsKey("合并_票数") Then result.Add("合并_票数", mergedStat.TicketIds.Count, False)
                    If Not result.ContainsKey("合并_重复票数") Then result.Add("合并_重复票数", mergedStat.DupTicketCount, False)
                End If
                ' These counts always use unified ids; in list mode they match the lengths of the
                ' caller-id lists under 缺失_表体/缺失_合并, because those come from the same parallel
                ' positions.
                If Not result.ContainsKey("表体_缺失票数") Then result.Add("表体_缺失票数", bodyMissing.Count, False)
                If Not result.ContainsKey("合并_缺失票数") Then result.Add("合并_缺失票数", mergedMissing.Count, False)
                ' The correspondence keys appear only when the body/merged comparison ran.
                If mismatchCom IsNot Nothing Then
                    If Not result.ContainsKey("对应一致票数") Then result.Add("对应一致票数", matchCount, False)
                    If Not result.ContainsKey("对应差异票数") Then result.Add("对应差异票数", mismatchCount, False)
                    If Not result.ContainsKey("对应差异") Then result.Add("对应差异", mismatchCom, False)
                    If Not result.ContainsKey("对应差异编号") Then result.Add("对应差异编号", mismatchIdsCom, False)
                End If
                If Not result.ContainsKey("差集_清单") Then result.Add("差集_清单", listDiffCom, False)
                If Not result.ContainsKey("差集_表头") Then result.Add("差集_表头", headerDiffCom, False)
                If Not result.ContainsKey("差集_表体") Then result.Add("差集_表体", bodyDiffCom, False)
                If Not result.ContainsKey("差集_合并") Then result.Add("差集_合并", mergedDiffCom, False)
                If Not result.ContainsKey("缺失_表体") Then result.Add("缺失_表体", bodyMissingCom, False)
                If Not result.ContainsKey("缺失_合并") Then result.Add("缺失_合并", mergedMissingCom, False)
                If Not result.ContainsKey("缺失编号数") Then result.Add("缺失编号数", missingIds.Count, False)
                If Not result.ContainsKey("缺失编号") Then result.Add("缺失编号", missingIdsCom, False)
                If Not result.ContainsKey("缺失编号串") Then result.Add("缺失编号串", missingText, False)
                If Not result.ContainsKey("剪贴板写入") Then result.Add("剪贴板写入", clipboardOk, False)
                If Not result.ContainsKey("辅助列保留") Then result.Add("辅助列保留", keepAuxCol, False)
                If bodyMissing.Count > 0 Then warnings.Add(String.Format("有 {0} 个基准票未出现在[{1}]中", bodyMissing.Count, shtBody))
                If mergedMissing.Count > 0 Then warnings.Add(String.Format("有 {0} 个基准票未出现在[{1}]中", mergedMissing.Count, shtMerged))
                ' The abort reason is appended after all other warnings, so it ends the warning
                ' text.
                If errorMessage <> "" Then warnings.Add(String.Format("★ 错误中止：{0}", errorMessage))
                Dim warningText As String = String.Join(vbCrLf, warnings.ToArray())
                ' The 警告 key is present only when at least one warning or error exists.
                If warningText <> "" Then result.Add("警告", warningText, False)
                Dim sb As New StringBuilder()
                sb.AppendLine("========== 总览 ==========")
                sb.AppendLine(String.Format("运行模式：{0}", If(useList, "清单排序(" & idType & ")", If(mergeDup, "表头基准排序(重复项集中)", "表头基准排序"))))
                If useList Then sb.AppendLine(String.Format("清单编号数：{0}", listCount))
                sb.AppendLine(String.Format("匹配票数：{0}", matchedCount))
                ' In plain header mode the summary says the header was left unsorted.
                Dim unsortedNote As String = If(Not (useList OrElse mergeDup), "，表头未排序", "")
                sb.AppendLine(String.Format("表头_票数：{0} (多余:{1}, 重复:{2}{3})", headerCount, headerExtraCount, headerDupCount, unsortedNote))
                If bodyStat IsNot Nothing Then
                    sb.AppendLine(String.Format("表体_总行数：{0} (参与:{1}, 多余:{2}, 缺失票:{3}, 重复票:{4})", bodyStat.TotalRows, bodyStat.MatchedRows, bodyStat.ExtraRows, bodyMissing.Count, bodyStat.DupTicketCount))
                Else
                    sb.AppendLine("表体_总行数：未处理(0或被跳过)")
                End If
                If mergedStat IsNot Nothing Then
                    sb.AppendLine(String.Format("合并_总行数：{0} (参与:{1}, 多余:{2}, 缺失票:{3}, 重复票:{4})", mergedStat.TotalRows, mergedStat.MatchedRows, mergedStat.ExtraRows, mergedMissing.Count, mergedStat.DupTicketCount))
                Else
                    sb.AppendLine("合并_总行数：未处理(0或被跳过)")
                End If
                Dim overview As String
                If mismatchCom IsNot Nothing Then
                    ' The same merged-minus-body sign rule applies as in the per-ticket details.
                    Dim sumDiff As Integer = mergedRowTotal - bodyRowTotal
                    If mismatchCount = 0 Then
                        sb.AppendLine(String.Format("表体/合并对应：{0}/{1} 票行数一致（表体合计{2}行, 合并合计{3}行）", matchCount, matchCount + mismatchCount, bodyRowTotal, mergedRowTotal))
                    Else
                        sb.AppendLine(String.Format("表体/合并对应：{0}/{1} 票一致，{2} 票行数不一致（表体合计{3}行, 合并合计{4}行, 总差{5}；明细见[对应差异]）", matchCount, matchCount + mismatchCount, mismatchCount, bodyRowTotal, mergedRowTotal, If(sumDiff > 0, "+" & sumDiff.ToString(), sumDiff.ToString())))
                    End If
                Else
                    sb.AppendLine("表体/合并对应：未检查(仅处理一表或检查前异常)")
                End If
                sb.AppendLine(String.Format("缺失编号数：{0} (明细见[缺失编号]/[缺失_表体]/[缺失_合并])", missingIds.Count))
                sb.AppendLine(String.Format("辅助列保留：{0}, 剪贴板写入：{1}", keepAuxCol, clipboardOk))
                If warningText <> "" Then
                    sb.AppendLine("---------------- 警告/错误 ----------------")
                    sb.Append(warningText)
                    sb.AppendLine()
                Else
                    sb.AppendLine("警告/错误：无")
                End If
                ' Elapsed time is taken while building the summary, and the same text is stored
                ' under both 总览 and info.
                sb.Append(String.Format("耗时：{0} ms", watch.ElapsedMilliseconds))
                overview = sb.ToString()
                result.Add("总览", overview, False)
                result.Add("info", overview, False)
            Catch
            End Try
            Try
                ' This is added in its own guard so the timing is still returned when summary
                ' building failed part way.
                result.Add("耗时ms", watch.ElapsedMilliseconds, False)
            Catch
            End Try
            Return result
        End Function

    End Class

End Namespace
