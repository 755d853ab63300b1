' Splits a detail sheet's data rows into tickets and uses that split to remove duplicate tickets.
' Rows are grouped into ticket segments that carry 1-based row numbers relative to the first data
' row. Each ticket is then tagged A (keep), M (extra rows that are coloured but kept) or Z
' (delete). SD_DedupDetailSheet runs the steps in this order: split, build sort keys, sort, verify
' the block layout, colour M, delete the trailing Z rows, renumber. Each step relies on the row
' layout the previous step left behind. SD_FixTicketNoAfterDedup splits the sheet again after
' deletion to refill the ticket-number column from header data, and every step reports problems by
' appending to a shared warns list.
Imports System.Runtime.InteropServices
Imports VelreDex.ListCOM

Namespace ExcelHelper
Partial Public Class ExcelHelper

#Region "自动排序：分票 / 票段扫描 / 去重块判定 / 按块排序 / 去重执行 / 去重验证 / 去重票序号修正 / 辅助逻辑"

    ''' <summary>
    ''' 分票：按有效行顺序识别票段。
    ''' 规则：SubmitOrderUid 出现变化 = 新票开始；当前行 SubmitOrderItem=1 = 新票开始；
    '''       明细内部同一笔可含多行（表体行），只作新票起点判定，不再递归分组。
    ''' 返回 List(Of SortDeclTicket)，StartIdx/EndIdx 为 1-based 数据区相对行号。
    ''' </summary>
    ''' <param name="itemVals">每行 SubmitOrderItem 数值（1-based 相对行号），供新票判定复用</param>
    Private Function SD_SplitTickets(ByVal sheet As Object, ByVal sheetLabel As String,
                                     ByVal colUid As Integer, ByVal colItem As Integer,
                                     ByVal dataRow1 As Integer, ByVal lastRow As Integer,
                                     ByRef itemVals() As Integer) As List(Of SortDeclTicket)
        ' Rows are numbered 1..dataCount relative to dataRow1. itemVals gets dataCount+1 slots so
        ' it can be indexed by those numbers directly, and slot 0 is left unused.
        Dim dataCount As Integer = lastRow - dataRow1 + 1
        Dim tickets As New List(Of SortDeclTicket)
        ReDim itemVals(dataCount)
        ' Both key columns are read once before the loop, so the loop works only on in-memory
        ' arrays.
        Dim uidArr As Array = SD_ReadColumn(sheet, colUid, dataRow1, lastRow)
        Dim itemArr As Array = SD_ReadColumn(sheet, colItem, dataRow1, lastRow)
        Dim cur As SortDeclTicket = Nothing
        For rr As Integer = 1 To dataCount
            Dim uid As String = SD_NormId(SD_ArrGet(uidArr, rr, 1))
            ' The item number is stored for every row, not just ticket starts, so callers can
            ' build per-row keys without reading the column again.
            itemVals(rr) = SD_ParseItemNo(SD_ArrGet(itemArr, rr, 1))

            ' Branch order matters: item=1 starts a ticket even when the uid is unchanged.
            ' Example: uids A,A,B with items 1,2,1 give tickets 1..2 and 3..3. Uids A,"",A with
            ' items 1,2,3 give one ticket 1..3, because an empty uid neither splits a ticket nor
            ' replaces its id.
            If cur Is Nothing Then
                ' 第一笔有效行
                cur = New SortDeclTicket With {.StartIdx = rr, .Id = uid}
                tickets.Add(cur)
            ElseIf itemVals(rr) = 1 Then
                ' 明确新票起点
                cur.EndIdx = rr - 1
                cur = New SortDeclTicket With {.StartIdx = rr, .Id = uid}
                tickets.Add(cur)
            ElseIf uid <> "" AndAlso cur.Id <> "" AndAlso uid <> cur.Id Then
                ' uid 与当前票不一致：只有在有效 uid 下才切新票，避免空行误切断票
                cur.EndIdx = rr - 1
                cur = New SortDeclTicket With {.StartIdx = rr, .Id = uid}
                tickets.Add(cur)
            ElseIf uid <> "" AndAlso cur.Id = "" Then
                ' 当前票 id 尚未确认，首笔有效 uid 补上
                cur.Id = uid
            End If
            ' 其余：同一笔的表体行，无需处理
        Next
        ' The last open ticket runs to the final data row. With zero data rows the loop never runs
        ' and an empty list is returned.
        If cur IsNot Nothing Then cur.EndIdx = dataCount
        Return tickets
    End Function

    ''' <summary>
    ''' 明细某个Sheet的指定列，按 UID 分组收集票段（用于明细去重，不改表，仅扫描）。
    ''' 基于 SD_SplitTickets，通过分票结果构建 UID → List(Of (StartIdx,EndIdx)) 字典。
    ''' </summary>
    Private Function SD_ScanDetailSegs(ByVal sheet As Object, ByVal sheetLabel As String,
                                            ByVal colUid As Integer, ByVal colItem As Integer,
                                            ByVal dataRow1 As Integer, ByVal lastRow As Integer,
                                            ByVal warns As List(Of String)) As Dictionary(Of String, List(Of Integer()))
        Dim itemVals() As Integer = Nothing
        ' Only the ticket boundaries are used here; the item values are discarded.
        Dim tickets As List(Of SortDeclTicket) = SD_SplitTickets(sheet, sheetLabel, colUid, colItem, dataRow1, lastRow, itemVals)
        Dim result As New Dictionary(Of String, List(Of Integer()))
        Dim noUidCount As Integer = 0
        ' One uid can map to several segments, one per ticket occurrence, in sheet order. Example:
        ' X at rows 1..2 and 7..9 gives X → {1,2},{7,9}.
        For Each t As SortDeclTicket In tickets
            ' Tickets without an id are left out of the dictionary but counted, so a single
            ' summary warning covers all of them.
            If t.Id = "" Then
                noUidCount += 1
                Continue For
            End If
            If Not result.ContainsKey(t.Id) Then result(t.Id) = New List(Of Integer())
            result(t.Id).Add(New Integer() {t.StartIdx, t.EndIdx})
        Next
        If noUidCount > 0 Then
            warns.Add(String.Format("[{0}] 存在 {1} 个无统一编号票段，将按多余数据标色沉底", sheetLabel, noUidCount))
        End If
        Return result
    End Function

    ''' <summary>
    ''' 批量读取一个票段（行范围 startIdx..endIdx，列范围 firstCol..lastCol）到二维数组。
    ''' 利用 Excel 连续区域可整体取值的特性，一次 COM 交互完成，避免逐格读写。
    ''' </summary>
    Private Function SD_ReadSegArray(ByVal sheet As Object, ByVal dataRow1 As Integer,
                                     ByVal startIdx As Integer, ByVal endIdx As Integer,
                                     ByVal firstCol As Integer, ByVal lastCol As Integer) As System.Array
        ' Converts relative row numbers to sheet rows. Example: dataRow1=3, startIdx=2, endIdx=4
        ' gives sheet rows 4..6.
        Dim firstRow As Integer = dataRow1 + startIdx - 1
        Dim lastRow As Integer = dataRow1 + endIdx - 1
        Dim rowCount As Integer = lastRow - firstRow + 1
        Dim colCount As Integer = lastCol - firstCol + 1
        ' The result is always 1-based in both dimensions and sized from the requested range,
        ' whatever shape Value2 returns.
        Dim result As Array = Array.CreateInstance(GetType(Object), {rowCount, colCount}, {1, 1})

        Dim rng As Object = Nothing
        Try
            rng = sheet.Range(sheet.Cells(firstRow, firstCol), sheet.Cells(lastRow, lastCol))
            Dim raw As Object = rng.Value2
            ' The bounds of Value2's array are not assumed. GetLowerBound offsets map each cell
            ' into the 1-based result, and DBNull becomes Nothing.
            If TypeOf raw Is System.Array Then
                Dim tmp As System.Array = CType(raw, System.Array)
                For r As Integer = 1 To rowCount
                    For c As Integer = 1 To colCount
                        Dim v As Object = tmp.GetValue(tmp.GetLowerBound(0) + r - 1, tmp.GetLowerBound(1) + c - 1)
                        SD_ArrSet(result, r, c, If(v Is DBNull.Value, Nothing, v))
                    Next
                Next
            ElseIf raw IsNot Nothing AndAlso rowCount = 1 AndAlso colCount = 1 Then
                ' 单格区域：Value2 直接返回标量
                SD_ArrSet(result, 1, 1, If(raw Is DBNull.Value, Nothing, raw))
            End If
        Finally
            ' Released in Finally, so the range reference is freed even if Range or Value2 throws.
            ReleaseComObject(rng)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' 去重解析后校验：重排后的键值列必须已按块重新堆叠（A块连续→M块连续→Z块连续），
    ''' 且 A/M 块内原始顺序非降。防止解析管线产出的顺序/范围错位被当成块结构写入文件后被删。
    ''' 任一不满足 → 返回 False，调用方据此拒绝删除（文件不会被破坏）。
    ''' </summary>
    Private Function SD_VerifyDedupKeys(ByVal sortedKeys As Array, ByVal matched As Integer,
                                        ByVal extra As Integer, ByVal del As Integer,
                                        ByVal sheetLabel As String, ByVal warns As List(Of String)) As Boolean
        If sortedKeys Is Nothing Then Return False
        Try
            ' Every key row must fall into exactly one of the three counts. Otherwise the
            ' positional checks below, and the later bottom-up delete, would not line up.
            Dim rows As Integer = sortedKeys.GetLength(0)
            If rows <> matched + extra + del Then
                warns.Add(String.Format("[{0}] 去重验证异常：行数 {1} ≠ 保留{2}+标色{3}+待删{4}，请人工复核", sheetLabel, rows, matched, extra, del))
                Return False
            End If
            ' ChrW(0) never equals A, M or Z, so the first row is never checked for order.
            Dim prevPrefix As Char = ChrW(0)
            Dim prevSeq As Integer = -1
            For r As Integer = 1 To rows
                Dim s As String = TryCast(SD_ArrGet(sortedKeys, r, 1), String)
                ' Keys start with a block letter followed by a 9-digit original order. Anything
                ' shorter than 10 characters cannot hold both parts.
                If String.IsNullOrEmpty(s) OrElse s.Length < 10 Then
                    warns.Add(String.Format("[{0}] 去重验证异常：第{1}行键值异常，请人工复核", sheetLabel, r))
                    Return False
                End If
                Dim prefix As Char = s(0)
                ' The expected letter comes from the row position alone. Example: matched=2,
                ' extra=1, del=1 gives rows 1-2 A, row 3 M, row 4 Z. Deletion later removes the
                ' last del rows without looking at them, so a stray letter here means wrong rows
                ' would be deleted.
                Dim expected As Char = If(r <= matched, "A"c, If(r <= matched + extra, "M"c, "Z"c))
                If prefix <> expected Then
                    warns.Add(String.Format("[{0}] 去重验证异常：第{1}行前缀 {2} 应为 {3}（块结构被破坏，禁止删除），请人工复核", sheetLabel, r, prefix, expected))
                    Return False
                End If
                ' Characters 2..10 hold the ticket's zero-padded start order, which must not
                ' decrease within one letter and resets when the letter changes. Non-numeric text
                ' makes CInt throw, and the Catch below turns that into failure.
                Dim seq As Integer = CInt(s.Substring(1, 9))
                If prefix = prevPrefix AndAlso seq < prevSeq Then
                    warns.Add(String.Format("[{0}] 去重验证异常：第{1}行块内原始顺序逆序，请人工复核", sheetLabel, r))
                    Return False
                End If
                prevPrefix = prefix
                prevSeq = seq
            Next
            Return True
        Catch ex As Exception
            warns.Add(String.Format("[{0}] 去重验证读取异常：{1}", sheetLabel, ex.Message))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 在排序结果中为「多余数据」块标色：
    ''' 先清除数据区（共 n 行）B:C 列的底色，再将紧随保留块之后的多余数据区间
    ''' [数据起始行+matched, 数据起始行+matched+extra-1] 的 B:C 列标为传入颜色。
    ''' </summary>
    ''' <param name="n">数据区总行数</param>
    Private Sub SD_MarkDedupExtraBlock(ByVal sheet As Object, ByVal dataRow1 As Integer,
                                       ByVal n As Integer, ByVal matched As Integer,
                                       ByVal extra As Integer, ByVal colorVal As Integer)
        ' With no data rows there is nothing to clear or colour.
        If n < 1 Then Return
        Dim rng As Object = Nothing
        Dim interior As Object = Nothing
        Try
            ' 先清除整个数据区的底色
            rng = sheet.Range(sheet.Cells(dataRow1, 2), sheet.Cells(dataRow1 + n - 1, 3))
            interior = rng.Interior
            interior.Pattern = -4142 ' xlPatternNone
            ReleaseComObject(interior) : interior = Nothing
            ' References are released and set to Nothing before the variables are reused, so the
            ' Finally block does not release them a second time.
            ReleaseComObject(rng) : rng = Nothing

            ' 再标多余数据（M 区间，用传入颜色）
            If extra > 0 AndAlso matched + extra <= n Then
                rng = sheet.Range(sheet.Cells(dataRow1 + matched, 2), sheet.Cells(dataRow1 + matched + extra - 1, 3))
                interior = rng.Interior
                interior.Pattern = 1 ' xlPatternSolid
                interior.Color = colorVal
            End If
        Finally
            ReleaseComObject(interior)
            ReleaseComObject(rng)
        End Try
    End Sub

    ''' <summary>
    ''' 去重删除执行后的票序号修正：
    ''' 排序会把同一票的多行（1条报关单可含多行表体）物理上拼回一段，
    ''' 故按票（票段）扫描：
    '''   - 表头在案（Id 命中 headMap）→ 整票填入 headMap 的票序号值，
    '''     覆盖原序号列的冗余残留（不管原是空是断号是错号）；
    '''   - 表头不在案 → 清空该票所有行（多余数据票，其票序号已无意义）。
    ''' 返回：被修正行数(fixedRows)、被清空行数(clearedRows)，并通过 warns 提示。
    ''' </summary>
    Private Sub SD_FixTicketNoAfterDedup(ByVal sheet As Object, ByVal sheetLabel As String,
                                         ByVal colUid As Integer, ByVal colItem As Integer,
                                         ByVal colTicketNo As Integer,
                                         ByVal dataRow1 As Integer, ByVal lastRow As Integer,
                                         ByVal headMap As Dictionary(Of String, Integer),
                                         ByVal warns As List(Of String),
                                         ByRef fixedRows As Integer, ByRef clearedRows As Integer)
        ' Both outputs are zeroed before the early return. A colTicketNo of 0 means there is no
        ' ticket-number column to fill.
        fixedRows = 0 : clearedRows = 0
        If colTicketNo = 0 OrElse lastRow < dataRow1 Then Return
        Dim itemVals() As Integer = Nothing
        ' The sheet is split again because the earlier sort and delete moved rows, so the old
        ' ticket positions are stale.
        Dim tickets As List(Of SortDeclTicket) = SD_SplitTickets(sheet, sheetLabel, colUid, colItem, dataRow1, lastRow, itemVals)

        Dim dataCount As Integer = lastRow - dataRow1 + 1
        ' The whole column is built in memory and written in one call. Entries left as Nothing
        ' clear their cells.
        Dim tnArr As Array = Array.CreateInstance(GetType(Object), {dataCount, 1}, {1, 1})
        For Each t As SortDeclTicket In tickets
            Dim val As Object = Nothing
            ' val stays Nothing for tickets with no id or no entry in headMap, so those rows are
            ' cleared. Matched tickets get the header number as a Double on every row.
            If t.Id <> "" AndAlso headMap.ContainsKey(t.Id) Then
                val = CDbl(headMap(t.Id))    ' 填入表头票序号，覆盖冗余残留
                fixedRows += t.RowCount
            Else
                clearedRows += t.RowCount
            End If
            For rr As Integer = t.StartIdx To t.EndIdx
                SD_ArrSet(tnArr, rr, 1, val)
            Next
        Next
        SD_WriteArray(sheet, colTicketNo, dataRow1, lastRow, tnArr, warns)
        If clearedRows > 0 Then
            warns.Add(String.Format("[{0}] 已清空 {1} 行的[表体：票序号]（去重后表头中无对应票，原值已失效）", sheetLabel, clearedRows))
        End If
    End Sub

    ''' <summary>
    ''' 明细 Sheet 去重：先分票并判定每票所属块（A=保留，M=多余数据，Z=待删除），
    ''' 再按块排序、校验块结构、为多余数据标色，最后删除末尾 Z 块并重写序号。
    ''' 被降级的票段、无UID或表头中不存在的票段归 M 块，仅标色不删。
    ''' </summary>
    Private Sub SD_DedupDetailSheet(ByVal sheet As Object, ByVal sheetLabel As String,
                                    ByVal plans As Dictionary(Of String, SD_DedupPlan),
                                    ByVal headUidSet As HashSet(Of String),
                                    ByVal keepFirst As Boolean,
                                    ByVal firstRow As Integer, ByVal firstCol As Integer,
                                    ByVal lastRow As Integer, ByVal lastCol As Integer,
                                    ByVal colUid As Integer, ByVal colItem As Integer,
                                    ByVal colSeq As Integer, ByVal colAux As Integer,
                                    ByVal colorVal As Integer,
                                    ByVal warns As List(Of String),
                                    ByRef matchedRows As Integer,
                                    ByRef extraRows As Integer, ByRef delRows As Integer)
        ' firstRow is the header row, so data starts on the row below it.
        Dim dataRow1 As Integer = firstRow + 1
        Dim dataCount As Integer = lastRow - dataRow1 + 1

        ' 1. 先做分票并得到票数
        Dim itemVals() As Integer = Nothing
        Dim tickets As List(Of SortDeclTicket) = SD_SplitTickets(sheet, sheetLabel, colUid, colItem, dataRow1, lastRow, itemVals)

        ' 每个blockKey的总票数
        Dim blockTotalTickets As New Dictionary(Of String, Integer)
        ' Without keepFirst, the tickets of each planned uid are counted so that the last
        ' occurrence can be recognised as the one to keep.
        If Not keepFirst Then
            For Each t As SortDeclTicket In tickets
                If t.Id <> "" AndAlso plans.ContainsKey(t.Id) Then
                    If blockTotalTickets.ContainsKey(t.Id) Then blockTotalTickets(t.Id) += 1 Else blockTotalTickets(t.Id) = 1
                End If
            Next
        End If

        Dim auxArr() As Integer = SD_ReadAuxOrder(sheet, colAux, dataRow1, lastRow)
        Dim sortData As Array = Array.CreateInstance(GetType(Object), {dataCount, 1}, {1, 1})
        Dim blockSeen As New Dictionary(Of String, Integer)
        matchedRows = 0 : extraRows = 0 : delRows = 0

        For Each t As SortDeclTicket In tickets
            Dim plan As SD_DedupPlan = Nothing
            Dim inPlan As Boolean = t.Id <> "" AndAlso plans.TryGetValue(t.Id, plan)

            ' 块内票序号
            Dim ticketNo As Integer = 1
            If t.Id <> "" Then
                ' blockSeen numbers each uid's tickets 1, 2, 3… in sheet order, including uids not
                ' in the plan. Tickets without an id stay at ticketNo 1.
                If blockSeen.ContainsKey(t.Id) Then blockSeen(t.Id) += 1 : ticketNo = blockSeen(t.Id) Else blockSeen.Add(t.Id, 1)
            End If

            Dim blockKey As String
            ' 无uid的票段，归M组
            If t.Id = "" Then
                ' The letters sort A < M < Z, so sorting on the key stacks the keep, extra and
                ' delete blocks in that order. The 9-digit order of the ticket's first row keeps
                ' tickets in their original order within each block.
                blockKey = "M" & auxArr(t.StartIdx).ToString("D9") : extraRows += t.RowCount
            ElseIf inPlan AndAlso Not plan.Downgraded Then
                ' Example: uid X appears in three tickets. With keepFirst, occurrence 1 → A and
                ' occurrences 2 and 3 → Z. Otherwise blockTotalTickets(X)=3, so occurrences 1 and
                ' 2 → Z and occurrence 3 → A.
                Dim keepTotal As Integer = If(keepFirst, 1, blockTotalTickets(t.Id))
                If ticketNo <> keepTotal Then
                    ' 票序号不等于保留的那一份，移到最后，即Z组
                    blockKey = "Z" & auxArr(t.StartIdx).ToString("D9") : delRows += t.RowCount
                Else
                    ' 保留的部分，归A组
                    blockKey = "A" & auxArr(t.StartIdx).ToString("D9") : matchedRows += t.RowCount
                End If
            ElseIf inPlan AndAlso plan.Downgraded Then
                ' A downgraded plan entry never deletes: all of that uid's tickets are kept as M.
                blockKey = "M" & auxArr(t.StartIdx).ToString("D9") : extraRows += t.RowCount
            ElseIf headUidSet Is Nothing OrElse Not headUidSet.Contains(t.Id) Then
                ' 有uid但表头中不存在，归M组
                blockKey = "M" & auxArr(t.StartIdx).ToString("D9") : extraRows += t.RowCount
            Else
                ' A uid with no plan entry that exists in the header set is kept unchanged in the
                ' A block.
                blockKey = "A" & auxArr(t.StartIdx).ToString("D9") : matchedRows += t.RowCount
            End If

            ' 票内每行的排序键：块键+票序号+项号+原顺序；项号缺失时按票内行位次补充
            For rr As Integer = t.StartIdx To t.EndIdx
                ' Fixed-width fields make string order equal numeric order. The key is letter,
                ' 9-digit start order, 4-digit ticketNo, 6-digit item, then 7-digit row order.
                ' Example: a missing item on a ticket's third row becomes 000003.
                Dim itemFull As Integer = If(itemVals(rr) > 0, itemVals(rr), rr - t.StartIdx + 1)
                SD_ArrSet(sortData, rr, 1, blockKey & ticketNo.ToString("D4") & itemFull.ToString("D6") & auxArr(rr).ToString("D7"))
            Next
        Next

        ' 2. 按临时键排序
        Dim sortedKeys As Array = SD_SortByTempKey(sheet, firstRow, dataRow1, lastRow, firstCol, lastCol, sortData, colAux > 0, False, sheetLabel, warns)
        If sortedKeys Is Nothing Then
            Throw New Exception(String.Format("[{0}] 去重排序执行失败，已中止（此前已处理的表可能已变更，请核查后重跑）", sheetLabel))
        End If

        ' 3. 排序后做校验，key：块键+票序号+项数+原顺序
        If Not SD_VerifyDedupKeys(sortedKeys, matchedRows, extraRows, delRows, sheetLabel, warns) Then
            Throw New Exception(String.Format("[{0}] 去重验证未通过（块结构异常），为防误删已中止删除；该表已排序未删除，请核查后重跑", sheetLabel))
        End If

        ' 4. 清除数据区底色后，为多余数据（M 区间）标色
        SD_MarkDedupExtraBlock(sheet, dataRow1, dataCount, matchedRows, extraRows, colorVal)

        ' 5. 删除末尾的 Z 块（共 del 行）
        If delRows > 0 Then
            ' The Z block is the last delRows rows. Example: dataRow1=2, dataCount=10, delRows=3
            ' deletes sheet rows 9..11 as whole rows.
            Dim delFromRow As Integer = dataRow1 + dataCount - delRows
            Dim delRng As Object = sheet.Range(sheet.Cells(delFromRow, 1), sheet.Cells(dataRow1 + dataCount - 1, 1))
            delRng.EntireRow.Delete()
            ReleaseComObject(delRng)
        End If

        ' 6. 序号无论有没有删除都覆写
        Dim remainCount As Integer = dataCount - delRows
        ' The sequence column is rewritten 1..remainCount as Double over the rows that remain,
        ' whether or not anything was deleted.
        If colSeq > 0 AndAlso remainCount > 0 Then
            Dim seqData As Array = Array.CreateInstance(GetType(Object), {remainCount, 1}, {1, 1})
            For k As Integer = 1 To remainCount
                SD_ArrSet(seqData, k, 1, CDbl(k))
            Next
            SD_WriteArray(sheet, colSeq, dataRow1, dataRow1 + remainCount - 1, seqData, warns)
        End If
    End Sub

    ''' <summary>解析 IgnoreCols 参数为列标题集合（不区分大小写），支持逗号分隔字符串、ListCOM 或数组</summary>
    Private Function SD_ParseIgnoreCols(ByVal ignoreCols As Object) As HashSet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            ' An omitted COM optional argument (Missing) or Nothing yields an empty set.
            If ignoreCols Is Nothing OrElse TypeOf ignoreCols Is Reflection.Missing Then Return result
            If TypeOf ignoreCols Is String Then
                ' Splits on both the ASCII comma and the full-width comma, trims each entry and
                ' drops blanks.
                For Each s As String In CStr(ignoreCols).Split(","c, "，"c)
                    If s.Trim() <> "" Then result.Add(s.Trim())
                Next
            ElseIf TypeOf ignoreCols Is ListCOM.ListCOM Then
                For Each o As Object In ConvertListComToArray(CType(ignoreCols, ListCOM.ListCOM))
                    If o IsNot Nothing AndAlso CStr(o).Trim() <> "" Then result.Add(CStr(o).Trim())
                Next
            ElseIf TypeOf ignoreCols Is Array Then
                ' Other input types match no branch, and an exception during conversion is
                ' swallowed. Either way, whatever was added so far is returned.
                For Each o As Object In CType(ignoreCols, Array)
                    If o IsNot Nothing AndAlso CStr(o).Trim() <> "" Then result.Add(CStr(o).Trim())
                Next
            End If
        Catch ex As Exception
        End Try
        Return result
    End Function

#End Region

End Class
End Namespace
