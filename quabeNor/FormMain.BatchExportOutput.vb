' Turns export results delivered as DictionaryCOM objects into status-bar text, log lines, cache
' entries, vote counts and a 2D table written to the output area. TicketResultsAsList gives every
' batch handler one way to walk the tickets under "ticketResults". The Invt and Dec batch handlers
' share one flow: they stop when the status contains "限报关收发货人" and keep only tickets whose status
' starts with "ok". They then flatten each ticket's 2D array into string rows, cap the column
' count at the title count and pass the matrix to OutFill2D. The current-page exporters fetch one
' detail dictionary and reuse WriteDetailToOutput.
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Imports System.Management
Imports System.Text.Encoding
Imports System.Net.Configuration
Imports VelreDex.COMfromNET
Imports VelreDex.TextHandler
Imports VelreDex.VariantHandler
Imports System.Linq
Imports System.IO.Compression
Imports System.Data

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ' 展开 ticketResults：兼容 ListCOM 与 List(Of DictionaryCOM)。
    ' 先按 ListCOM 按 Count / (i) 逐项取出，否则按 List(Of DictionaryCOM) 取；无法解析时返回 Nothing
    Private Function TicketResultsAsList(ByVal dic As DictionaryCOM) As List(Of DictionaryCOM)
        ' A Nothing input gives a Nothing result, so every caller must check for Nothing before
        ' iterating.
        If dic Is Nothing Then Return Nothing
        Dim lc As ListCOM = TryCast(dic("ticketResults"), ListCOM)
        If lc IsNot Nothing Then
            Dim out As New List(Of DictionaryCOM)
            ' Items in the ListCOM that are not DictionaryCOM are skipped, so the result can be
            ' shorter than lc.Count.
            For i As Integer = 0 To lc.Count - 1
                Dim it As DictionaryCOM = TryCast(lc(i), DictionaryCOM)
                If it IsNot Nothing Then out.Add(it)
            Next
            Return out
        End If
        ' Used when the entry is already a List(Of DictionaryCOM); any other type gives Nothing
        ' through TryCast.
        Return TryCast(dic("ticketResults"), List(Of DictionaryCOM))
    End Function

    ' 核注清单 批量导出结果 → 状态行 + 日志；成功票入缓存、投票，并取消写入存档成功票的选中
    Private Sub BizReportInvtBatchResult(ByVal dic As DictionaryCOM)
        ' With no result at all, only a failure status is shown; cache, votes and deselection are
        ' all skipped.
        If dic Is Nothing Then
            SetBizStatus("批量导出失败：无返回（详见日志）", True)
            Return
        End If

        ' status 含"限报关收发货人"时中断批量导出
        Dim status As String = CStr(dic("status"))
        ' A status containing "限报关收发货人" stops the batch: no cache, no votes and no deselection
        ' happen. Substring(6) drops the first six characters of the status before showing it.
        If status.Contains("限报关收发货人") Then
            Log($"[业务] 批量导出熔断：{status}", True)
            SetBizStatus("批量导出已中断——" & status.Substring(6), True)
            Return
        End If

        Dim okCnt As String = ""       ' 提取成功的票数，由 successCount 取
        Dim failCnt As String = ""
        Dim fillWritten As String = ""  ' "" = 无 fillWrittenCount 键

        ' Each count is read in its own Try, so a missing or unconvertible entry leaves only that
        ' string empty and the report goes on.
        Try
            okCnt = CStr(dic("successCount"))
        Catch
        End Try
        Try
            failCnt = CStr(dic("failCount"))
        Catch
        End Try
        Try
            fillWritten = CStr(dic("fillWrittenCount"))
        Catch
        End Try
        Dim okCountAll As Integer = 0
        ' okCountAll stays 0 when successCount is empty or not numeric.
        Integer.TryParse(okCnt, okCountAll)
        Dim fillCount As Integer = -1    ' >=0 表示已写入存档票数
        ' TryParse writes 0 on failure, so fillCount must be reset to -1 to keep "no
        ' fillWrittenCount" apart from "zero written".
        If Not Integer.TryParse(fillWritten, fillCount) Then fillCount = -1

        ' With a fill count the text reads as extracted and written; without one it reads as
        ' succeeded. The failure suffix appears only for a non-empty count other than "0". For
        ' example, successCount "5", fillWrittenCount "3" and failCount "1" give "…提取 5 票，写入存档 3
        ' 票，失败 1 票".
        Dim msg As String = If(fillCount >= 0,
            "批量导出核注清单完成：提取 " & If(okCnt <> "", okCnt, "0") & " 票，" &
                "写入存档 " & fillWritten & " 票",
            "批量导出核注清单完成：成功 " & If(okCnt <> "", okCnt, "0") & " 票") &
            If(failCnt <> "" AndAlso failCnt <> "0", "，失败 " & failCnt & " 票", "")
        ' Zero written with at least one success means nothing reached the archive workbook. The
        ' warning is appended, and both branches still log and set the status.
        If fillCount = 0 AndAlso okCountAll > 0 Then
            msg &= "——注意：数据未写入存档工作簿，已全部入缓存；请打开存档工作簿后用缓存填表救回"
            SetBizStatus(msg, True)
            Log($"[业务] {msg}（status={status}）", True)
        Else
            Log($"[业务] {msg}（status={status}）", True)
            SetBizStatus(msg, True)
        End If

        ' 全部票入缓存
        Try
            ' Every ticket is cached whatever its fillStatus. An exception while adding ends
            ' caching for the remaining tickets without any message.
            Dim ticketList = TicketResultsAsList(dic)
            If ticketList IsNot Nothing Then
                For Each tk As DictionaryCOM In ticketList
                    BusinessRunner.FillCacheAddFromTicketDic("invt", tk)
                Next
            End If
        Catch
        End Try
        ' Votes use fillWrittenCount when it is present and successCount only when it is absent.
        ' For example, fill 0 with success 5 records no vote.
        If fillCount >= 0 Then
            If fillCount > 0 Then BusinessRunner.RecordBizVotes("加工贸易软件", "小助理加贸", fillCount)
        ElseIf okCountAll > 0 Then
            ' 无 fillWrittenCount 时用 successCount 计票
            BusinessRunner.RecordBizVotes("加工贸易软件", "小助理加贸", okCountAll)
        End If

        ' 只把写入存档成功的票取消选中
        Try
            ' 成功票按各自 ticketResults 的 key 提取编号
            Dim sb As New StringBuilder
            Dim ticketList = TicketResultsAsList(dic)
            If ticketList IsNot Nothing Then
                For Each tr As DictionaryCOM In ticketList
                    Dim sts As String = ""
                    Try : sts = CStr(tr("fillStatus")) : Catch : End Try
                    ' Only tickets whose fillStatus starts with "ok" are deselected, so tickets
                    ' that were not written stay selected for a later re-export.
                    If Not sts.StartsWith("ok") Then Continue For
                    ' 取有效编号（cusCiqEntryId 或 cusCiqNo）
                    Dim uid As String = ""
                    Try
                        ' Group 1 takes 9–18 digits after cusCiqEntryId=, and group 2 takes a
                        ' letter from IWEHZ plus 15–17 digits after cusCiqNo=. Only one group is
                        ' filled per match. For example, the key "cusCiqEntryId=123456789" gives
                        ' "123456789".
                        Dim mCiq = Regex.Match(CStr(tr("key")), "cusCiqEntryId=([0-9]{9,18})|cusCiqNo=([IWEHZ][0-9]{15,17})")
                        If mCiq.Success Then uid = If(mCiq.Groups(1).Value <> "", mCiq.Groups(1).Value, mCiq.Groups(2).Value)
                    Catch
                    End Try
                    ' The ids are collected as a comma-separated list for one deselection call.
                    If uid <> "" Then sb.Append(uid & ",")
                Next
            End If
            ' The trailing comma is trimmed. When no ticket yields an id, the dictionary's 成功编号
            ' entry is used instead.
            Dim succeedKeys As String = If(sb.Length > 0, sb.ToString().TrimEnd(","c), CStr(dic("成功编号")))
            If succeedKeys <> "" Then
                ' OutDeselectByInvtNos returns the number of rows it deselected, and a log line is
                ' written only when that number is positive.
                Dim removed As Integer = OutDeselectByInvtNos(succeedKeys)
                If removed > 0 Then Log($"[业务] 已取消写入存档成功票选中 {removed} 行（未写入票保持选中，可补导/缓存填表）", True)
            End If
        Catch
        End Try
        ' 失败票编号名单写入日志；失败票保持选中，再次执行本功能即补充导出
        If failCnt <> "" AndAlso failCnt <> "0" Then
            Try
                ' failList is expected to be a ListCOM. Any other value throws inside the Try,
                ' which skips the name list, but the re-export hint below is still appended.
                Dim flist As VelreDex.ListCOM.ListCOM = CType(dic("failList"), VelreDex.ListCOM.ListCOM)
                Dim sbx As New StringBuilder
                For i As Integer = 0 To flist.Count - 1
                    sbx.Append(CStr(flist(i)) & " ")
                Next
                Log($"[业务] 失败名单：{sbx.ToString}", True)
            Catch
            End Try
            ' This hint is added after the status was already set, so the final SetBizStatus shows
            ' the message again with the hint included.
            msg &= "；失败票保持选中，再次执行本功能即补充导出（补导前勿做排序/转置/去重等重排）"
        End If
        ' The error flag is set when the status starts with "error" or when successes exist but
        ' zero were written to the archive.
        SetBizStatus(msg, status.StartsWith("error") OrElse (fillCount = 0 AndAlso okCountAll > 0))
    End Sub

    ' 合并大宽表头：总序号 + 票表头，再两列空白与"表体数据："，最后表体段
    Private Shared Function InvtOutMergeTitles() As String()
        ' The size is the head block plus three spacer cells plus a 33-cell body block. For
        ' example, 40 head titles give 76 cells.
        Dim hb(InvtOutHeadTitles.Length - 1 + 3 + 33) As String
        hb(0) = "总序号"
        ' Head title 0 is replaced by "总序号", and titles 1 to N-1 keep their positions.
        Array.Copy(InvtOutHeadTitles, 1, hb, 1, InvtOutHeadTitles.Length - 1)
        ' Positions N and N+1 are blank, and N+2 holds "表体数据：".
        Array.Copy({"", "", "表体数据："}, 0, hb, InvtOutHeadTitles.Length, 3)
        ' 表体段：首列票序号，后接表体标题
        Dim b(32) As String
        b(0) = "票序号"
        ' The body block is "票序号", then body titles 2–4, then titles 7–35 (29 of them), giving
        ' 1+3+29 = 33 cells. Body titles 0, 1, 5 and 6 are left out.
        Array.Copy(InvtOutBodyTitles, 2, b, 1, 3)
        Array.Copy(InvtOutBodyTitles, 7, b, 4, 29)
        ' The body block starts at N+3 and fills the array to its end.
        Array.Copy(b, 0, hb, InvtOutHeadTitles.Length + 3, b.Length)
        Return hb
    End Function

    ' 核注清单 批量导出票详情 → 输出区（一次性填写一张完整大宽表）
    Private Sub BizBatchExportInvtToOutput(ByVal dic As DictionaryCOM, ByVal outKey As String, ByVal outWhat As String)
        Dim status As String = CStr(dic("status"))

        If status.Contains("限报关收发货人") Then
            Log($"[业务] 批量导出熔断：{status}", True)
            SetBizStatus("批量导出已中断——" & status.Substring(6), True)
            Return
        End If

        Dim mergeRows As New List(Of String())
        Dim okCnt As Integer = 0, failCnt As Integer = 0, okPages As Integer = 0
        ' bigStart is the number of rows already collected from earlier tickets. okPages numbers
        ' the successful tickets from 1.
        Dim bigStart As Integer = 0   ' bigStart: 累计各票详表真实行数; okPages: 有效票计数
        Dim ticketList = TicketResultsAsList(dic)

        If ticketList IsNot Nothing Then
            ' 遍历票明细，只取 status 以 ok 开头的成功票
            For Each tk As DictionaryCOM In ticketList
                If tk Is Nothing Then Continue For
                Dim sts As String = ""
                Try : sts = CStr(tk("status")) : Catch : End Try

                ' 取详情：优先 detailResult 子对象，否则票元素自身即含数据
                Dim dr As DictionaryCOM = TryCast(tk("detailResult"), DictionaryCOM)
                ' Without a detailResult, the ticket itself is used when it holds an array under
                ' outKey.
                If dr Is Nothing AndAlso TypeOf tk(outKey) Is System.Array Then dr = tk
                ' A ticket counts as failed if its status is not "ok…" or it has no detail source.
                ' A ticket that is ok but has no 2D array still counts as ok and adds no rows.
                If Not sts.StartsWith("ok") OrElse dr Is Nothing Then
                    failCnt += 1 : Continue For
                End If
                okCnt += 1
                okPages += 1         ' 当前票序号
                Dim detail As System.Array = Nothing
                Try
                    detail = TryCast(dr(outKey), System.Array)
                Catch
                End Try

                If detail Is Nothing OrElse detail.Rank <> 2 Then Continue For

                ' Rows are copied whatever bounds the array uses, and Nothing cells become "".
                For r As Integer = detail.GetLowerBound(0) To detail.GetUpperBound(0) ' 逐行 → mergeRows，首列改写为总序号
                    Dim rowArr(detail.GetUpperBound(1) - detail.GetLowerBound(1)) As String
                    For c As Integer = detail.GetLowerBound(1) To detail.GetUpperBound(1)
                        Dim v = detail.GetValue(r, c)
                        rowArr(c - detail.GetLowerBound(1)) = If(v Is Nothing, "", v.ToString())
                    Next
                    ' Column 0 is overwritten with a running row number. For example, if the first
                    ' ticket has 3 rows (1–3), the second ticket starts at 4.
                    rowArr(0) = CStr(bigStart + r - detail.GetLowerBound(0) + 1)
                    ' For merge2D, index 58 is overwritten with this ticket's ordinal.
                    If outKey = "merge2D" AndAlso rowArr.Length > 58 Then rowArr(58) = CStr(okPages) ' 第59列 票序号 = okPages
                    mergeRows.Add(rowArr)
                Next
                ' bigStart moves forward by this ticket's row count so the next ticket continues
                ' the numbering.
                bigStart += detail.GetUpperBound(0) - detail.GetLowerBound(0) + 1
            Next
        End If

        ' With no rows, the output area is left untouched and no votes are recorded.
        If mergeRows.Count = 0 Then
            SetBizStatus($"批量导出核注清单：提取成功 0 票（失败 {failCnt.ToString()}）——输出区未写入", True)
            Return
        End If

        ' 列数取最宽行，但不超过表头数
        Dim titles As String() = InvtOutHeadTitles
        If outKey = "body2D" Then
            titles = InvtOutBodyTitles
        ElseIf outKey = "merge2D" Then
            titles = InvtOutMergeTitles()
        End If
        Dim colCount As Integer = 0
        For Each r As String() In mergeRows
            If r.Length > colCount Then colCount = r.Length
        Next
        ' The widest row sets the column count, capped at the title count when titles exist. For
        ' example, rows 80 wide with 76 titles give 76 columns.
        If titles.Length > 0 AndAlso titles.Length < colCount Then colCount = titles.Length

        Dim m(mergeRows.Count - 1, colCount - 1) As String
        For rr As Integer = 0 To mergeRows.Count - 1
            For cc As Integer = 0 To colCount - 1
                ' Every cell is read through OutColAt, including positions past the end of shorter
                ' rows.
                m(rr, cc) = OutColAt(mergeRows(rr), cc)
            Next
        Next
        OutFill2D(m, titles, outWhat, False)
        Dim msg As String = $"批量导出核注清单完成：提取 {okCnt.ToString()} 票" &
            If(failCnt > 0, $"，失败 {failCnt} 票", "") & $"，输出区写入 {mergeRows.Count.ToString()} 行（{outWhat}）"
        Log($"[业务] {msg}", True)
        SetBizStatus(msg, failCnt > 0)
        If failCnt > 0 Then Log("[业务] 失败票名单见上方导出进度日志——输出区已被本批数据替换，补导请重新获取核注清单查询列表后勾选失败票重跑", True)
        ' The vote counts every ok ticket, including ok tickets that added no rows.
        If okCnt > 0 Then BusinessRunner.RecordBizVotes("加工贸易软件", "小助理加贸", okCnt)  ' 加贸小助理投票
    End Sub

    ' 报关单 批量导出票详情 → 输出区（一次性填写一张完整大宽表）
    Private Sub BizBatchExportDecToOutput(ByVal dic As DictionaryCOM, ByVal outKey As String, ByVal outWhat As String)
        Dim status As String = CStr(dic("status"))

        If status.Contains("限报关收发货人") Then
            Log($"[业务] 批量导出熔断：{status}", True)
            SetBizStatus("批量导出已中断——" & status.Substring(6), True)
            Return
        End If

        Dim mergeRows As New List(Of String())
        Dim okCnt As Integer = 0, failCnt As Integer = 0, okPages As Integer = 0
        Dim bigStart As Integer = 0
        Dim ticketList = TicketResultsAsList(dic)

        If ticketList IsNot Nothing Then
            For Each tk As DictionaryCOM In ticketList
                If tk Is Nothing Then Continue For
                Dim sts As String = ""
                Try : sts = CStr(tk("status")) : Catch : End Try

                Dim dr As DictionaryCOM = TryCast(tk("detailResult"), DictionaryCOM)
                If dr Is Nothing AndAlso TypeOf tk(outKey) Is System.Array Then dr = tk
                If Not sts.StartsWith("ok") OrElse dr Is Nothing Then
                    failCnt += 1 : Continue For
                End If
                okCnt += 1
                okPages += 1         ' 当前票序号
                ' Numbering is delegated to RenumberTicketDic before the array is read, instead of
                ' rewriting column 0 as the Invt handler does. For example, the second ticket
                ' after a 3-row first ticket gets (2, 4).
                BusinessRunner.RenumberTicketDic(dr, okPages, bigStart + 1)  ' 按票序号与票起始行重新编号票明细

                Dim detail As System.Array = Nothing
                Try
                    detail = TryCast(dr(outKey), System.Array)
                Catch
                End Try

                If detail Is Nothing OrElse detail.Rank <> 2 Then Continue For
                For r As Integer = detail.GetLowerBound(0) To detail.GetUpperBound(0)
                    Dim rowArr(detail.GetUpperBound(1) - detail.GetLowerBound(1)) As String
                    For c As Integer = detail.GetLowerBound(1) To detail.GetUpperBound(1)
                        Dim v = detail.GetValue(r, c)
                        rowArr(c - detail.GetLowerBound(1)) = If(v Is Nothing, "", v.ToString())
                    Next
                    ' Rows are added unchanged; any numbering comes from RenumberTicketDic.
                    mergeRows.Add(rowArr)
                Next
                bigStart += detail.GetUpperBound(0) - detail.GetLowerBound(0) + 1
            Next
        End If

        If mergeRows.Count = 0 Then
            SetBizStatus($"批量导出报关单：提取成功 0 票（失败 {failCnt.ToString()}）——输出区未写入", True)
            Return
        End If

        ' The Dec titles come from form fields, and the chosen set is used for both the column cap
        ' and the output headers.
        Dim titles As String() = _decHeaderTitles
        If outKey = "body2D" Then
            titles = _decBodyTitles
        ElseIf outKey = "merge2D" Then
            titles = _decMergeTitles
        End If
        Dim colCount As Integer = 0
        For Each r As String() In mergeRows
            If r.Length > colCount Then colCount = r.Length
        Next
        If titles.Length > 0 AndAlso titles.Length < colCount Then colCount = titles.Length

        Dim m(mergeRows.Count - 1, colCount - 1) As String
        For rr As Integer = 0 To mergeRows.Count - 1
            For cc As Integer = 0 To colCount - 1
                m(rr, cc) = OutColAt(mergeRows(rr), cc)
            Next
        Next
        OutFill2D(m, titles, outWhat, False)
        Dim msg As String = $"批量导出报关单完成：提取 {okCnt.ToString()} 票" &
            If(failCnt > 0, $"，失败 {failCnt} 票", "") & $"，输出区写入 {mergeRows.Count.ToString()} 行（{outWhat}）"
        Log($"[业务] {msg}", True)
        SetBizStatus(msg, failCnt > 0)
        If failCnt > 0 Then Log("[业务] 失败票名单见上方导出进度日志——输出区已被本批数据替换，补导请重新获取报关查询列表后勾选失败票重跑", True)
        If okCnt > 0 Then BusinessRunner.RecordBizVotes("昕熙报关助手", "小助理助手", okCnt) ' 报关小助理投票
    End Sub

    ' 单票详情 → 输出区：取 outKey 对应的二维数组逐行拼装后一次写入
    Private Sub WriteDetailToOutput(ByVal dr As DictionaryCOM, ByVal outKey As String, ByVal outWhat As String, ByVal titles As String())
        Dim rows As New List(Of String())
        Dim detail As System.Array = Nothing
        Try
            ' An exception while reading outKey leaves detail as Nothing, so the steps below see
            ' no rows.
            detail = TryCast(dr(outKey), System.Array)
        Catch
        End Try

        ' Arrays that are not two-dimensional produce no rows.
        If detail IsNot Nothing AndAlso detail.Rank = 2 Then
            For r As Integer = detail.GetLowerBound(0) To detail.GetUpperBound(0)
                Dim rowArr(detail.GetUpperBound(1) - detail.GetLowerBound(1)) As String
                For c As Integer = detail.GetLowerBound(1) To detail.GetUpperBound(1)
                    Dim v = detail.GetValue(r, c)
                    rowArr(c - detail.GetLowerBound(1)) = If(v Is Nothing, "", v.ToString())
                Next
                rows.Add(rowArr)
            Next
        End If

        ' The status message names outWhat so the user can see which view came back empty.
        If rows.Count = 0 Then
            SetBizStatus("当前页提取成功但无明细数据（" & outWhat & " 无行）——输出区未写入", True)
            Return
        End If

        Dim colCount As Integer = 0
        For Each row As String() In rows
            If row.Length > colCount Then colCount = row.Length
        Next
        ' The column count follows the same rule as the batch handlers: widest row, capped at the
        ' title count.
        If titles.Length > 0 AndAlso titles.Length < colCount Then colCount = titles.Length

        Dim m(rows.Count - 1, colCount - 1) As String
        For rr As Integer = 0 To rows.Count - 1
            For cc As Integer = 0 To colCount - 1
                m(rr, cc) = OutColAt(rows(rr), cc)
            Next
        Next
        OutFill2D(m, titles, outWhat, False)
    End Sub

    ' 输出区无编号时：直接提取当前报关单详情页写入输出区
    Private Sub BizExportCurrentToOutputDec(ByVal useEmbed As Boolean, ByVal outKey As String, ByVal outWhat As String)
        SetBizStatus("输出区无编号，正在提取当前报关单详情页到输出区…", False)
        Dim dr As DictionaryCOM = BusinessRunner.SwExportSingleDeclaration("", useEmbed, False)
        Dim st As String = ""
        If dr IsNot Nothing Then
            Try : st = CStr(dr("status")) : Catch : End Try
        End If
        Log($"[业务] 当前页直达输出区（status={st}）", True)
        ' The export fails when there is no result or the status does not start with "ok"; the
        ' message shows the status, or 无返回 when it is empty.
        If dr Is Nothing OrElse Not st.StartsWith("ok") Then
            SetBizStatus("导出失败：" & If(st <> "", st, "无返回") & "（请在报关单详情页面执行，或先获取报关查询列表/在编号清单行填编号）", True)
            Return
        End If
        Dim t As String() = _decHeaderTitles
        If outKey = "body2D" Then
            t = _decBodyTitles
        ElseIf outKey = "merge2D" Then
            t = _decMergeTitles
        End If
        ' The column count and headers follow the Dec title set chosen just above.
        WriteDetailToOutput(dr, outKey, outWhat, t)
        SetBizStatus("当前页报关单已写入输出区（" & outWhat & "）", False)
        ' One vote is recorded per current-page export, after the status has been set.
        BusinessRunner.RecordBizVotes("昕熙报关助手", "小助理助手", 1)
    End Sub

    ' 输出区无编号时：直接提取当前核注清单详情页写入输出区
    Private Sub BizExportCurrentToOutputInvt(ByVal outKey As String, ByVal outWhat As String)
        SetBizStatus("输出区无编号，正在提取当前核注清单详情页到输出区…", False)
        Dim dr As DictionaryCOM = Nothing
        ' Here the export call is wrapped in a Try, so an exception becomes a Nothing result and
        ' is reported as 无返回.
        Try
            dr = BusinessRunner.SwExportCurrentInvt("")
        Catch
        End Try
        Dim st As String = ""
        If dr IsNot Nothing Then
            Try : st = CStr(dr("status")) : Catch : End Try
        End If
        Log($"[业务] 核注当前页直达输出区（status={st}）", True)
        If dr Is Nothing OrElse Not st.StartsWith("ok") Then
            SetBizStatus("导出失败：" & If(st <> "", st, "无返回") & "（请在核注清单详情/编辑页面执行，或先获取核注清单查询列表/在编号清单行填编号）", True)
            Return
        End If
        Dim t As String() = InvtOutHeadTitles
        If outKey = "body2D" Then
            t = InvtOutBodyTitles
        ElseIf outKey = "merge2D" Then
            ' The merged title array is built anew on every call.
            t = InvtOutMergeTitles()
        End If
        WriteDetailToOutput(dr, outKey, outWhat, t)
        SetBizStatus("当前页核注清单已写入输出区（" & outWhat & "）", False)
        ' One vote is recorded for the single ticket that was written.
        BusinessRunner.RecordBizVotes("加工贸易软件", "小助理加贸", 1)
    End Sub

End Class
