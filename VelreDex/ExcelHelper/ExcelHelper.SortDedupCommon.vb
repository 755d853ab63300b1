Imports System.Runtime.InteropServices

Namespace ExcelHelper
Partial Public Class ExcelHelper

#Region "报关三表排序/去重：共用辅助"

    ''' <summary>
    ''' 把 1 起的 (n,1) 数组整体写入 col 列的 row1..row2 行（一次 COM 交互）。写入失败只记预警，不抛出。
    ''' </summary>
    Private Sub SD_WriteArray(ByVal sheet As Object, ByVal col As Integer, ByVal row1 As Integer, ByVal row2 As Integer,
                              ByVal values As Array, ByVal warns As List(Of String))
        ' A column of 0 means the title was not found, so the write is skipped; an empty row range
        ' is skipped too, and neither case adds a warning.
        If col < 1 OrElse row2 < row1 Then Return
        Dim rng As Object = Nothing
        Try
            rng = sheet.Range(sheet.Cells(row1, col), sheet.Cells(row2, col))
            ' The whole 1-based array goes through Value2 in one assignment; in
            ' SD_ProcessDetailSheet it has dataCount rows, which matches row1..row2 exactly.
            rng.Value2 = values
        Catch ex As Exception
            warns.Add(String.Format("第{0}列（第{1}~{2}行）写入失败：{3}", col, row1, row2, ex.Message))
        Finally
            ' Runs on both success and failure, so the range reference is released even when
            ' Value2 throws.
            ReleaseComObject(rng)
        End Try
    End Sub

    ''' <summary>
    ''' 排序后多余数据（"Z" 键）沉在数据区末尾：清除数据区 B:C 底色后，把末尾 extraCount 行标为传入颜色。
    ''' </summary>
    Private Sub SD_MarkExtraRows(ByVal sheet As Object, ByVal dataRow1 As Integer, ByVal lastRow As Integer,
                                 ByVal extraCount As Integer, ByVal colorVal As Integer)
        ' n is the number of data rows, and n - extraCount is how many sorted rows come before the
        ' extra block. For example, rows 2..11 give n = 10, and 3 extra rows leave 7 ahead of
        ' them.
        Dim n As Integer = lastRow - dataRow1 + 1
        SD_MarkDedupExtraBlock(sheet, dataRow1, n, n - extraCount, extraCount, colorVal)
    End Sub

    ''' <summary>
    ''' 表体/合并表按表头最终顺序整段排序：按票段（SD_SplitTickets）生成临时键，
    ''' 表头中有基准位置（orderMap 命中）的票按表头首行位置+出现次序+项号+原顺序排在前，
    ''' 其余票（无编号/不在基准中）作为多余数据按原顺序沉底并标色；序号列按新顺序重写。
    ''' 预检、列定位或原生排序失败时 Ok=False（表未改动或已回滚）。
    ''' </summary>
    Private Function SD_ProcessDetailSheet(ByVal sheet As Object, ByVal sheetLabel As String,
                                           ByVal orderMap As Dictionary(Of String, Integer),
                                           ByVal rowMap As Dictionary(Of String, List(Of Integer)),
                                           ByVal keepAuxCol As Boolean, ByVal colorVal As Integer,
                                           ByVal warns As List(Of String)) As SortDeclSheetStat
        Dim stat As New SortDeclSheetStat()
        Dim headerRow, firstCol, lastRow, lastCol As Integer
        ' No data is a skip, not a failure: Ok keeps its default here, while the column and
        ' precheck failures below set Ok = False.
        If Not GetDataBounds(sheet, headerRow, firstCol, lastRow, lastCol) OrElse lastRow <= headerRow Then
            warns.Add(String.Format("[{0}] 无数据行，已跳过", sheetLabel))
            Return stat
        End If
        Dim cache As Dictionary(Of String, Integer) = BuildHeaderCacheFromSheet(sheet, headerRow, firstCol, lastCol)
        Dim colUid As Integer = SD_FindCol(cache, "统一编号", firstCol)
        Dim colItem As Integer = SD_FindCol(cache, "项号", firstCol)
        Dim colSeq As Integer = SD_FindCol(cache, "序号", firstCol)
        Dim colAux As Integer = SD_FindCol(cache, "辅助编号", firstCol)
        ' Only these two columns are required; the sequence and auxiliary columns stay 0 when
        ' absent and are then skipped.
        If colUid = 0 OrElse colItem = 0 Then
            warns.Add(String.Format("[{0}] 未找到[统一编号]或[项号]标题列，无法切段排序", sheetLabel))
            stat.Ok = False
            Return stat
        End If
        ' Runs before any cell is changed, so a failed precheck leaves the sheet untouched.
        If Not SD_PrecheckSheet(sheet, headerRow, firstCol, lastRow, lastCol, sheetLabel, warns) Then
            stat.Ok = False
            Return stat
        End If

        Dim dataRow1 As Integer = headerRow + 1
        Dim dataCount As Integer = lastRow - dataRow1 + 1
        stat.TotalRows = dataCount
        Dim itemVals() As Integer = Nothing
        ' Ticket StartIdx/EndIdx are 1-based data positions, the same indexing used for keys,
        ' itemVals and auxArr. itemVals is filled by this call.
        Dim tickets As List(Of SortDeclTicket) = SD_SplitTickets(sheet, sheetLabel, colUid, colItem, dataRow1, lastRow, itemVals)
        Dim auxArr() As Integer = SD_ReadAuxOrder(sheet, colAux, dataRow1, lastRow)
        ' The 1-based (dataCount, 1) Object array has the same layout Excel uses for a one-column
        ' Value2.
        Dim keys As Array = Array.CreateInstance(GetType(Object), {dataCount, 1}, {1, 1})
        ' Counts how many segments of each ticket id have appeared so far, giving each segment its
        ' occurrence number.
        Dim seen As New Dictionary(Of String, Integer)
        For Each t As SortDeclTicket In tickets
            stat.TicketIds.Add(t.Id)
            Dim occurrence As Integer = 1
            If t.Id <> "" Then
                ' A ticket split into three separate segments gets occurrences 1, 2 and 3, so the
                ' segments keep their original order behind the same base.
                If seen.ContainsKey(t.Id) Then seen(t.Id) += 1 : occurrence = seen(t.Id) Else seen.Add(t.Id, 1)
                ' Per-id totals add up across all segments; blank ids never enter these maps, but
                ' their rows still count toward ExtraRows below.
                If stat.TicketRows.ContainsKey(t.Id) Then stat.TicketRows(t.Id) += t.RowCount Else stat.TicketRows.Add(t.Id, t.RowCount)
                If stat.TicketSegCount.ContainsKey(t.Id) Then stat.TicketSegCount(t.Id) += 1 Else stat.TicketSegCount.Add(t.Id, 1)
            End If
            ' Both maps must hold the id; an id present in orderMap but missing from rowMap goes
            ' to the extra block.
            Dim matched As Boolean = t.Id <> "" AndAlso orderMap.ContainsKey(t.Id) AndAlso rowMap.ContainsKey(t.Id)
            Dim blockKey As String
            If matched Then
                ' The base is the ticket's first row in the header's final order, so repeats of a
                ' ticket stay contiguous behind its first segment.
                blockKey = "A" & rowMap(t.Id)(0).ToString("D9") & occurrence.ToString("D4")
                ' Key layout is "A" + 9-digit base row + 4-digit occurrence. For example, base 12
                ' and the second segment give "A000000012" & "0002".
                stat.MatchedRows += t.RowCount
            Else
                ' Extra segments all use occurrence 0001 and are ordered by the auxiliary order of
                ' their first row, so they keep their original sequence after every "A" key.
                blockKey = "Z" & auxArr(t.StartIdx).ToString("D9") & "0001"
                stat.ExtraRows += t.RowCount
            End If
            For rr As Integer = t.StartIdx To t.EndIdx
                ' A missing or non-positive item number falls back to the row's position in its
                ' segment, so the third row gets 3.
                Dim itemFull As Integer = If(itemVals(rr) > 0, itemVals(rr), rr - t.StartIdx + 1)
                ' Zero padding makes text order follow numeric order: item 2 becomes "000002" and
                ' sorts before 10, which becomes "000010". The auxiliary order breaks ties between
                ' equal items.
                SD_ArrSet(keys, rr, 1, blockKey & itemFull.ToString("D6") & auxArr(rr).ToString("D7"))
            Next
        Next

        ' Returns Nothing on failure. colAux > 0 tells the sort whether an auxiliary column
        ' already exists, and keepAuxCol is passed through unchanged.
        Dim sortedKeys As Array = SD_SortByTempKey(sheet, headerRow, dataRow1, lastRow, firstCol, lastCol, keys, colAux > 0, keepAuxCol, sheetLabel, warns)
        If sortedKeys Is Nothing Then
            stat.Ok = False
            Return stat
        End If
        ' Problems found here only add warnings; the sort result is kept.
        SD_VerifySortedKeys(sortedKeys, stat.MatchedRows, sheetLabel, warns)
        ' Rows have moved, so the sequence column is rewritten as 1..dataCount in the new order.
        If colSeq > 0 Then
            Dim seqValues As Array = Array.CreateInstance(GetType(Object), {dataCount, 1}, {1, 1})
            For k As Integer = 1 To dataCount
                SD_ArrSet(seqValues, k, 1, CDbl(k))
            Next
            SD_WriteArray(sheet, colSeq, dataRow1, lastRow, seqValues, warns)
        End If
        ' After sorting, the ExtraRows rows are exactly the last rows of the data area.
        SD_MarkExtraRows(sheet, dataRow1, lastRow, stat.ExtraRows, colorVal)
        Return stat
    End Function

    ''' <summary>字符串清单转 ListCOM（保持顺序）。</summary>
    Private Function SD_ToListCom(ByVal items As List(Of String)) As ListCOM.ListCOM
        Dim lc As New ListCOM.ListCOM()
        ' A Nothing list yields an empty ListCOM.
        If items IsNot Nothing Then
            For Each s As String In items
                lc.Add(s)
            Next
        End If
        Return lc
    End Function

    ''' <summary>
    ''' 写入剪贴板（剪贴板要求 STA 线程，故另起 STA 线程执行）。成功返回 True；剪贴板不可用时返回 False，不抛出。
    ''' </summary>
    Private Function SD_SetClipboardText(ByVal text As String) As Boolean
        Dim ok As Boolean = False
        Try
            ' The lambda captures ok, so the value set on the worker thread is what gets returned.
            Dim th As New System.Threading.Thread(Sub()
                                                      Try
                                                          Clipboard.SetText(text)
                                                          ok = True
                                                      Catch
                                                      End Try
                                                  End Sub)
            ' The apartment state must be set before Start for the clipboard call to run on an STA
            ' thread.
            th.SetApartmentState(System.Threading.ApartmentState.STA)
            th.Start()
            ' Join returns after at most 5000 ms; if the clipboard call is still running, ok is
            ' read as it stands then.
            th.Join(5000)
        Catch
        End Try
        Return ok
    End Function

    ''' <summary>
    ''' 段内容比对时跳过的列（1 起，相对 firstCol）：序号、辅助编号、表体：票序号（各段本就不同），
    ''' 以及调用方 IgnoreCols 指定的标题列。
    ''' </summary>
    Private Function SD_BuildExcludeCols(ByVal sheet As Object, ByVal headerRow As Integer, ByVal firstCol As Integer,
                                         ByVal lastCol As Integer, ByVal skipTitles As HashSet(Of String)) As HashSet(Of Integer)
        Dim result As New HashSet(Of Integer)
        Dim cache As Dictionary(Of String, Integer) = BuildHeaderCacheFromSheet(sheet, headerRow, firstCol, lastCol)
        ' These three titles are always excluded; skipTitles are added after them, and duplicates
        ' collapse in the HashSet.
        Dim titles As New List(Of String) From {"序号", "辅助编号", "表体：票序号"}
        If skipTitles IsNot Nothing Then titles.AddRange(skipTitles)
        For Each title As String In titles
            Dim col As Integer = SD_FindCol(cache, title, firstCol)
            ' Converts to the 1-based column of the segment array. For example, firstCol 2 and
            ' sheet column 5 give 4, which is the c index checked in SD_CompareSegArrays.
            If col > 0 Then result.Add(col - firstCol + 1)
        Next
        Return result
    End Function

    ''' <summary>
    ''' 比较两段数据（SD_ReadSegArray 的结果）：行列数相同且除跳过列外逐格文本相等（空与 Nothing 视为相同）才返回 True。
    ''' </summary>
    Private Function SD_CompareSegArrays(ByVal a As Array, ByVal b As Array, ByVal excludeCols As HashSet(Of Integer)) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        ' Different row or column counts mean the segments differ, with no cell checks.
        If a.GetLength(0) <> b.GetLength(0) OrElse a.GetLength(1) <> b.GetLength(1) Then Return False
        ' Loops run from 1 to each length, matching the 1-based arrays.
        For r As Integer = 1 To a.GetLength(0)
            For c As Integer = 1 To a.GetLength(1)
                If excludeCols IsNot Nothing AndAlso excludeCols.Contains(c) Then Continue For
                Dim va As Object = SD_ArrGet(a, r, c), vb As Object = SD_ArrGet(b, r, c)
                ' Values are trimmed, so " 5" equals "5", and Nothing equals an empty cell.
                Dim sa As String = If(va Is Nothing, "", Convert.ToString(va).Trim())
                Dim sb As String = If(vb Is Nothing, "", Convert.ToString(vb).Trim())
                If sa <> sb Then Return False
            Next
        Next
        Return True
    End Function

#End Region

#Region "窗口枚举（Win32）"

    ''' <summary>
    ''' Both enumerations call the delegate once per window and keep going while it returns True.
    ''' </summary>
    Private Declare Function EnumWindows Lib "user32.dll" (ByVal lpEnumFunc As SD_EnumWindowsProc, ByVal lParam As IntPtr) As Boolean
    Private Declare Function EnumChildWindows Lib "user32.dll" (ByVal hWndParent As IntPtr, ByVal lpEnumFunc As SD_EnumWindowsProc, ByVal lParam As IntPtr) As Boolean
    Private Declare Function AccessibleObjectFromWindow Lib "oleacc.dll" (ByVal hwnd As IntPtr, ByVal dwObjectID As UInteger, ByRef riid As Guid, <MarshalAs(UnmanagedType.IDispatch)> ByRef ppvObject As Object) As Integer
    Private Declare Function CreateBindCtx Lib "ole32.dll" (ByVal reserved As Integer, <MarshalAs(UnmanagedType.IUnknown)> ByRef ppbc As Object) As Integer

    ''' <summary>EnumWindows 回调的承载对象：收集每个顶层窗口及其全部子窗口的句柄。</summary>
    Private Class SD_Win32Worker
        ''' <summary>
        ''' Callback adds to this list without creating it, so the caller must assign Hwnds before
        ''' enumerating.
        ''' </summary>
        Public Hwnds As List(Of IntPtr)

        Public Function Callback(ByVal hwnd As IntPtr, ByVal lParam As IntPtr) As Boolean
            Hwnds.Add(hwnd)
            Try
                ' EnumChildWindows walks all descendants, not only direct children, so each
                ' top-level handle is followed by its whole window tree. Errors are swallowed so
                ' one window cannot stop the outer enumeration.
                EnumChildWindows(hwnd, AddressOf ChildCallback, IntPtr.Zero)
            Catch
            End Try
            ' Returning True lets EnumWindows continue to the next top-level window.
            Return True
        End Function

        Private Function ChildCallback(ByVal hwnd As IntPtr, ByVal lParam As IntPtr) As Boolean
            Hwnds.Add(hwnd)
            Return True
        End Function
    End Class

#End Region

End Class
End Namespace
