' Prepares Excel sheet-fill work for the embedded page: it stacks several tickets' two-dimensional
' results into one array per data key and passes them to SwTraverseFillSheetGeneric. It also
' parses the fillSheet setting into an on flag, a batch flag, a batch interval and three target
' specs. Other helpers write diagnostic logs, describe workbooks and data, and reset row heights
' on the rows just written. Most helpers catch every exception and return a placeholder, zero or
' Nothing rather than throwing.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports VelreDex.DictionaryCOM
Imports VelreDex.ExcelHelper
Imports VelreDex.SWWebView2


Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

    ''' <summary>
    ''' Probes the application base directory once by writing and deleting a temporary file. If that
    ''' fails, it falls back to the Desktop. The result is cached in the shared _logDirPathS, so
    ''' later calls never probe again.
    ''' </summary>
    Private Shared Function LogFilePathS(fileName As String) As String
        If _logDirPathS Is Nothing Then
            Try
                Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
                Dim probe As String = Path.Combine(dir, "logdir_probe.tmp")
                File.WriteAllText(probe, "t") : File.Delete(probe)
                _logDirPathS = dir
            Catch
                _logDirPathS = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            End Try
        End If
        Return Path.Combine(_logDirPathS, fileName)
    End Function
    Private Sub SwDiagLog(prefix As String, msg As String)
        Try
            ' DebugLog always runs. The message then goes either to the CoreLogSink delegate or,
            ' when no sink is set, to the log file, never to both.
            DebugLog(prefix & " " & msg)
            Dim fn = SWWebView2Core.CoreLogSink
            ' The file line is tagged by whether EmbedPageText is set and stamped with month-day
            ' time. Any failure, including an I/O error, is swallowed by the empty Catch.
            If fn IsNot Nothing Then fn(prefix & " " & msg) Else File.AppendAllText(LogFilePathS("quabeNor_SW日志.txt"), "[" & If(Me.EmbedPageText IsNot Nothing, "内嵌", "Chrome") & "] " & Date.Now.ToString("MM-dd HH:mm:ss") & " " & prefix & " " & msg & vbCrLf)
        Catch : End Try
    End Sub

    ''' <summary>
    ''' Uses late binding on the workbook, trying FullName and then Name; each failure falls through
    ''' to the next attempt, and the last resort is "?".
    ''' </summary>
    Private Function SwFillWbPath(wb As Object) As String
        Try
            If wb Is Nothing Then Return "(空)"
            Try : Return wb.FullName : Catch : End Try
            Try : Return wb.Name : Catch : End Try
            Return "?"
        Catch : Return "?" : End Try
    End Function
    ''' <summary>
    ''' A 2-D array counts its first dimension as rows. Any other array counts every element, and a
    ''' non-array counts as 0.
    ''' </summary>
    Private Function SwFillDataRowCount(data As Object) As Integer
        Try
            If data Is Nothing OrElse Not TypeOf data Is Array Then Return 0
            Dim a = CType(data, Array)
            If a.Rank = 2 Then Return a.GetLength(0)
            Return a.Length
        Catch : Return 0 : End Try
    End Function
    ''' <summary>
    ''' Finds the sheet in wb first, otherwise in the first open Excel workbook that has a sheet
    ''' with this name. It then sets the last N used rows to the sheet's standard height.
    ''' </summary>
    Private Sub SwFillNormalizeRowHeight(xh As Global.VelreDex.ExcelHelper.ExcelHelper, sheetName As String, data As Object, Optional wb As Object = Nothing)
        Try
            Dim rows = SwFillDataRowCount(data) : If rows < 1 OrElse String.IsNullOrEmpty(sheetName) Then Exit Sub
            Dim ws As Object = Nothing
            If wb IsNot Nothing Then
                Try : ws = wb.Worksheets(sheetName) : Catch : End Try
            End If
            If ws Is Nothing AndAlso xh IsNot Nothing Then
                Dim app As Object = Nothing : Try : app = xh.GetApplication("excel") : Catch : End Try
                If app IsNot Nothing Then
                    For Each w As Object In app.Workbooks
                        Try
                            ws = w.Worksheets(sheetName)
                            If ws IsNot Nothing Then Exit For
                        Catch
                        End Try
                    Next
                End If
            End If
            If ws Is Nothing Then Exit Sub
            Dim h As Double = 15 : Try : h = CDbl(ws.StandardHeight) : Catch : End Try
            ' Heights outside 5–100 are treated as unreadable and replaced by 15.
            If h < 5 OrElse h > 100 Then h = 15
            Dim ur = ws.UsedRange : If ur Is Nothing Then Exit Sub
            ' Assumes the data was appended at the bottom of UsedRange. Example: UsedRange
            ' starting at row 1 with 20 rows and 5 data rows gives r2=20 and r1=16; if data has
            ' more rows than the range reaches, r1 drops below 1 and nothing changes.
            Dim r2 As Integer = CInt(ur.Row) + CInt(ur.Rows.Count) - 1, r1 As Integer = r2 - rows + 1
            If r1 < 1 Then Exit Sub
            ws.Range(ws.Cells(r1, 1), ws.Cells(r2, 1)).EntireRow.RowHeight = h
        Catch : End Try
    End Sub
    ''' <summary>
    ''' Builds a short description of the data's shape for log messages: rows×columns for 2-D, item
    ''' count for 1-D, otherwise the type name.
    ''' </summary>
    Private Function SwFillDataRows(data As Object) As String
        Try
            If data Is Nothing Then Return "(空)"
            If TypeOf data Is Array Then
                Dim a = CType(data, Array)
                If a.Rank = 2 Then Return a.GetLength(0) & "行×" & a.GetLength(1) & "列"
                Return a.Length & "项(一维)"
            End If
            Return data.GetType().Name
        Catch : Return "?" : End Try
    End Function

    '' 内嵌填表：委托 SwTraverseFillSheetGeneric。
    Public Function SwFillSheetForEmbed(xh As Global.VelreDex.ExcelHelper.ExcelHelper, detailResult As Global.VelreDex.DictionaryCOM.DictionaryCOM, fillKeys() As String, fillSpecs() As String, seqMode As String, bizKind As String) As String
        Return SwTraverseFillSheetGeneric(xh, detailResult, fillKeys, fillSpecs, seqMode, bizKind)
    End Function
    '' 内嵌批量填表：将多票按 fillkey 纵向拼接为一张二维数据再委托 SwTraverseFillSheetGeneric。
    Public Function SwFillSheetBatchForEmbed(xh As Global.VelreDex.ExcelHelper.ExcelHelper, ticketResults As List(Of Global.VelreDex.DictionaryCOM.DictionaryCOM), fillKeys() As String, fillSpecs() As String, seqMode As String, bizKind As String) As String
        ' Null tickets are dropped here so the generic batch routine only sees real results.
        Dim tix As New List(Of Global.VelreDex.DictionaryCOM.DictionaryCOM)
        If ticketResults IsNot Nothing Then
            For Each t In ticketResults
                If t IsNot Nothing Then tix.Add(t)
            Next
        End If
        Return SwFillSheetBatchGeneric(xh, tix, fillKeys, fillSpecs, seqMode, bizKind)
    End Function

    ''' <summary>
    ''' For each fill key, it collects that key's 2-D array from every ticket and stacks them.
    ''' Missing, non-array, non-2-D or throwing entries are skipped per ticket. A key with no pieces
    ''' is left out of merged, and any column mismatch aborts the whole batch.
    ''' </summary>
    Private Function SwFillSheetBatchGeneric(xh As Global.VelreDex.ExcelHelper.ExcelHelper, tickets As List(Of Global.VelreDex.DictionaryCOM.DictionaryCOM), fillKeys() As String, fillSpecs() As String, seqMode As String, bizKind As String) As String
        Try
            If xh Is Nothing Then Return "填表组件未初始化"
            If tickets Is Nothing OrElse tickets.Count = 0 Then Return "无票可填"
            Dim merged As New Global.VelreDex.DictionaryCOM.DictionaryCOM
            For fi = 0 To fillKeys.Length - 1
                Dim key = fillKeys(fi)
                '' 各票该键的二维数据先收齐，再竖向拼接
                Dim pieces As New List(Of Array)
                For Each t In tickets
                    Try
                        Dim v = t(key)
                        If v IsNot Nothing AndAlso TypeOf v Is Array Then
                            Dim a = CType(v, Array)
                            If a.Rank = 2 Then pieces.Add(a)
                        End If
                    Catch : End Try
                Next
                If pieces.Count = 0 Then Continue For
                '' 按列数竖拼（预扫各票列数，不一致即全盘放弃、不静默丢票）
                Dim concat = SwConcat2DRows(pieces)
                If concat Is Nothing Then
                    Return "合并失败: 数据键[" & key & "] 各票列数不一致（放弃批量防错位拼接，可改逐票填表）"
                End If
                ' merged holds one stacked array per key, so the generic filler runs once for the
                ' whole batch.
                merged(key) = concat
            Next
            If merged.Count = 0 Then Return "缓冲票均无二维数据（各数据键全缺）"
            ' A null fillKeys throws at the loop and is reported through the Catch below as a
            ' batch exception message.
            Return SwTraverseFillSheetGeneric(xh, merged, fillKeys, fillSpecs, seqMode, bizKind)
        Catch ex As Exception
            Return "批量填表异常: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Returns a 1-based Object(,) holding every input's rows in list order. Example: a 2×3 array
    ''' then a 4×3 array give 6×3, where rows 1–2 come from the first and rows 3–6 from the second.
    ''' Nothing is returned on empty input, a non-2-D input, unequal column counts or zero total
    ''' rows.
    ''' </summary>
    Private Function SwConcat2DRows(arrays As List(Of Array)) As Array
        Try
            If arrays Is Nothing OrElse arrays.Count = 0 Then Return Nothing
            Dim cols As Integer = -1, totalRows As Integer = 0
            For Each a In arrays
                If a Is Nothing OrElse a.Rank <> 2 Then Return Nothing
                Dim c As Integer = a.GetLength(1)
                If cols = -1 Then cols = c
                '' 列数不一致：放弃，防错位
                If c <> cols Then Return Nothing
                totalRows += a.GetLength(0)
            Next
            If totalRows <= 0 OrElse cols <= 0 Then Return Nothing
            Dim res(,) As Object = CType(Array.CreateInstance(GetType(Object), New Integer() {totalRows, cols}, New Integer() {1, 1}), Object(,))
            Dim idx As Integer = 0
            For Each a In arrays
                ' Source arrays may have any lower bounds, so rows and columns are read relative
                ' to each array's own bounds.
                Dim r0 = a.GetLowerBound(0), r1 = a.GetUpperBound(0)
                For r = r0 To r1
                    idx += 1
                    For c = 0 To cols - 1
                        res(idx, c + 1) = a.GetValue(r, a.GetLowerBound(1) + c)
                    Next
                Next
            Next
            Return res
        Catch : Return Nothing : End Try
    End Function

    '' 内嵌扫尾复用 swTopbarTabClose 内核
    Private Function SwTraverseCleanup(cleanupMode As String) As Integer
        ' Mode matching is trimmed and case-insensitive. Only the close-other-tabs aliases do any
        ' work; empty, none and unknown modes return 0, and unknown ones are logged.
        Dim cm = (If(cleanupMode, "")).Trim().ToLower()
        Try
            If cm = "closeothertabs" OrElse cm = "关其他标签" OrElse cm = "关闭其他标签" Then
                Return swTopbarTabClose(Nothing, "其他", True, "")
            ElseIf cm = "none" OrElse cm = "无" OrElse cm = "" Then
                Return 0
            Else
                DebugLog(String.Format("[SwTraverseCleanup] 未知扫尾模式: {0}", cleanupMode))
                Return 0
            End If
        Catch ex As Exception
            DebugLog(String.Format("[SwTraverseCleanup] 异常: {0}", ex.Message))
            Return 0
        End Try
    End Function

    '' item 类型的 key 显示: 拼接全部 k=v（超 60 字截断）, 否则 item_N
    Private Function SwTraverseItemKey(item As Dictionary(Of String, String), seq As Integer) As String
        Try
            If item IsNot Nothing AndAlso item.Count > 0 Then
                Dim sb As New System.Text.StringBuilder()
                For Each kv In item
                    If sb.Length > 0 Then sb.Append(",")
                    sb.Append(kv.Key).Append("=").Append(kv.Value)
                Next
                Dim s = sb.ToString()
                If s.Length > 60 Then s = s.Substring(0, 60) & "..."
                Return s
            End If
        Catch : End Try
        Return "item_" & seq.ToString()
    End Function


    '' 解析 fillSheet 文本:
    ''   返回空串=成功; 返回错误信息=校验失败(段数超限)
    '' 设 fillOn / fillBatch / fillSpecs / fillBatchEveryN
    ''   fillSpecs 为长度 3 的数组: [0]=表头 / [1]=表体 / [2]=合并页
    '' 路由：
    ''   - "none" / "off" / "关" 等 → 不填表
    ''   - "on" / "auto" / "开" 等 → fillOn=True, 使用默认 fillSpecs
    ''   - "batch" / "批量填表" / "统一填表" / "最后填表" → fillBatch=True, fillBatchEveryN=0 (最后一次性)
    ''   - "batchN" / "批量填表N" 等带数字 → fillBatch=True, fillBatchEveryN=N (阶梯触发)
    ''   - 其它 → 即时单票填表 (向后兼容)
    Private Function SwTraverseParseFillSheet(fillSheet As String, ByRef fillOn As Boolean, ByRef fillBatch As Boolean, ByRef fillSpecs As String(), ByRef fillBatchEveryN As Integer) As String
        fillOn = False : fillBatch = False : fillBatchEveryN = 0
        fillSpecs = {"表头数据!a@down+1", "表体数据!a@down+1", "合并导出数据!a@down+1"}
        Dim s = (If(fillSheet, "")).Trim()
        If s = "" Then Return ""  ' 留空 = 不写
        '' 批量阶梯填表: "batch3" / "批量填表3" / "统一填表5" 等
        Dim mEv = System.Text.RegularExpressions.Regex.Match(s, "^(batch|批量填表|统一填表|最后填表|批量)(\d+)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If mEv.Success Then
            fillOn = True : fillBatch = True
            Integer.TryParse(mEv.Groups(2).Value, fillBatchEveryN)
            If fillBatchEveryN < 1 Then fillBatchEveryN = 0
            Return ""
        End If
        ' Keywords are checked only after the numbered batch pattern has failed; anything matching
        ' no keyword falls through to be parsed as sheet specs.
        Select Case s.ToLower()
            Case "none", "无", "off", "否", "false", "关"
                Return ""
            Case "on", "auto", "true", "是", "填表", "开"
                fillOn = True : Return ""
            Case "batch", "批量", "批量填表", "统一填表", "最后填表"
                fillOn = True : fillBatch = True : Return ""
        End Select
        ' Both ASCII and full-width comma and semicolon separators are accepted.
        Dim parts = s.Split(","c, ";"c, "|"c, "，"c, "；"c)
        For i = 0 To parts.Length - 1 : parts(i) = parts(i).Trim() : Next
        ' When there are too many parts, fillOn stays False, so the error also disables filling.
        If parts.Length > 3 Then Return "fillSheet 段数超限(>3)，已忽略填表"
        fillOn = True
        If parts.Length = 1 Then
            ' One part applies to all three targets. Example: "Sheet1" becomes "Sheet1!a@down+1"
            ' for header, body and merged export.
            Dim sp = If(parts(0).IndexOf("!"c) >= 0, parts(0), parts(0) & "!a@down+1")
            fillSpecs = {sp, sp, sp}
        Else
            For i = 0 To parts.Length - 1
                ' An empty part keeps its default spec, and "-" is stored literally. Example:
                ' "A,,-" gives "A!a@down+1", the default body spec, and "-".
                If parts(i) = "" Then Continue For
                If parts(i) = "-" Then fillSpecs(i) = "-" : Continue For
                fillSpecs(i) = If(parts(i).IndexOf("!"c) >= 0, parts(i), parts(i) & "!a@down+1")
            Next
        End If
        Return ""
    End Function
End Class
End Namespace
