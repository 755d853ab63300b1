' Exports customs declarations and verification lists in batches, driven by the business parameter
' box. Each entry point first reads the parameters (fill mode, save format, save directory, number
' list) into local flags. It then takes its numbers from the number-list line, or from the output
' area when that line is empty, and passes them comma-joined to BusinessRunner. Progress callbacks
' deselect finished rows and update the status bar. Results go either to an output-area 2D routine
' or to a report routine, which logs counts, feeds the fill cache, deselects rows written
' successfully and lists failures.
Imports System.Text
Imports System.Text.RegularExpressions
Imports VelreDex

Partial Public Class FormMain
    Inherits Form

    ' 清单字段标题

    ' 输出区 2D 数据的纯数据缓存

#Region "业务函数：报关单导出"

    ''' <summary> 校验 CDP 返回状态，成功则填报关单表（内嵌通道切回 UI 线程）</summary>
    Private Function DecCheckAndFill(ByVal dic As DictionaryCOM.DictionaryCOM, ByVal dataKey As String, ByVal titles As String(),
                                     ByVal what As String, ByVal quiet As Boolean, ByVal isEmbed As Boolean) As String
        ' An empty err means success; a Nothing dictionary is reported as a connection failure.
        Dim err As String = ""
        If dic Is Nothing Then
            err = "未连接到浏览器（详见日志）"
        Else
            Dim st As String = ""
            ' A missing or unreadable status key leaves st empty, and an empty status passes as
            ' success.
            Try
                st = CStr(dic("status"))
            Catch ex As Exception
            End Try
            ' Only a status beginning with "error" fails, so "ok", "" or any other text goes on to
            ' filling.
            If st.StartsWith("error") Then err = st
        End If
        If err <> "" Then
            ' quiet only suppresses the CheckCdpDicStatus report; the error text is still returned
            ' to the caller.
            If Not quiet Then CheckCdpDicStatus(dic, what, isEmbed)
            Return err
        Else
            ' Only the embedded path queues OutDecSheet through RunOnUi; the other branch calls it
            ' on the current thread.
            If isEmbed Then
                RunOnUi(Sub() OutDecSheet(dic, dataKey, titles, what))
            Else
                OutDecSheet(dic, dataKey, titles, what)
            End If
            ' "ok" is returned once filling has been started, whatever OutDecSheet itself does.
            Return "ok"
        End If
    End Function

    ''' <summary> 批量导出报关单（Chrome 通道 / 内嵌通道），支持缓存填表、输出区模式、批量填表与 JSON 文件模式</summary>
    Private Sub Biz_BatchExportDec(Optional ByVal useEmbed As Boolean = False)
        ' Only the embedded channel passes through BizEmbedGate; a refusal ends the whole run.
        If useEmbed AndAlso Not BizEmbedGate() Then Return
        Dim batchFill As Boolean = False
        Dim batchSize As Integer = 0
        Dim jsonMode As Boolean = False
        Dim saveDir As String = ""
        Dim outMode As String = ""
        Dim outWhat As String = ""
        Dim noList As String = ""
        ' Any exception while reading parameters is swallowed, leaving the defaults: no batch
        ' fill, no JSON, no output mode and no number list.
        Try
            Dim prm As Dictionary(Of String, String) = BizParamDict(Nothing)
            ' When there is no 填表模式 key, the raw-value entry 裸值 is used as the fill mode.
            Dim fillMode As String = BizParamGet(prm, "填表模式", BizParamGet(prm, "裸值", ""))
            ' Cache fill returns before any export starts, so every other option is ignored.
            If fillMode.Contains("缓存填表") Then
                BizFillFromCache("dec")
                Return
            End If
            ' The output-area modes are tested in the order header, body, merge, and the first
            ' match wins if the text holds several.
            If fillMode.Contains("输出区表头") Then
                outMode = "header2D"
                outWhat = "报关单表头"
            ElseIf fillMode.Contains("输出区表体") Then
                outMode = "body2D"
                outWhat = "报关单表体"
            ElseIf fillMode.Contains("输出区合并") Then
                outMode = "merge2D"
                outWhat = "报关单合并"
            End If
            Dim saveFmt As String
            If fillMode.Contains("批量填表") OrElse fillMode.Contains("统一填表") Then
                batchFill = True
                ' Digits after the keyword set the batch size: "批量填表 50" gives 50. A bare keyword
                ' or "批量填表 0" leaves 0, which the log reports as a single write at the end; six
                ' digits at most always fit an Integer.
                Dim bm As Match = Regex.Match(fillMode, "(?:批量填表|统一填表)\s*(\d{1,6})")
                If bm.Success Then
                    Integer.TryParse(bm.Groups(1).Value, batchSize)
                    If batchSize < 1 Then batchSize = 0
                End If
                Log("[业务] 批量填表模式：导出期间不占表格软件" & If(batchSize > 0, "，每 " & batchSize.ToString() & " 票写入存档簿并保存一次", "，结束后一次性写入三表"), True)
            End If
            saveFmt = BizParamGet(prm, "保存格式", "")
            ' JSON mode clears batchFill, so a run with both a fill mode and a JSON save format
            ' only writes files.
            If saveFmt.Contains("JSON") OrElse saveFmt.Contains("json") Then
                jsonMode = True
                batchFill = False
                Log("[业务] JSON 文件模式：每票落原生结构 .json 至保存目录，不填表（填表模式参数已忽略）", True)
            End If
            saveDir = BizParamGet(prm, "保存目录", "")
            noList = BizParamGet(prm, "编号清单", "")
        Catch ex As Exception
        End Try

        ' listNos stays Nothing when there is no number-list line; later code reads Nothing as
        ' "use output-area numbers and auto-select rows".
        Dim listNos As List(Of String) = Nothing
        If noList <> "" Then
            Dim parseErr As String = ""
            listNos = BusinessRunner.SwParseDecNoList(noList, parseErr)
            ' A number-list line that yields no numbers aborts before any export, showing the
            ' parse error or 空.
            If listNos.Count = 0 Then
                SetBizStatus("编号清单行无法解析出编号（" & If(parseErr <> "", parseErr, "空") & "）——首编号须完整，后续可短号/区间逗号分隔", True)
                Return
            End If
            Log("[业务] 编号清单行生效：" & listNos.Count.ToString() & " 票（覆盖输出区取号）", True)
        End If

        ' JSON without a directory is rejected first on both channels; after that the embedded
        ' branch rejects JSON, and the last branch handles the browser channel.
        If jsonMode AndAlso saveDir.Trim() = "" Then
            SetBizStatus("保存格式为 JSON 文件但未填保存目录：请在参数框 保存目录： 行填导出文件夹", True)
        ElseIf useEmbed Then
            If jsonMode Then
                SetBizStatus("JSON 文件模式暂仅支持 Chrome 通道（请把 通道： 设为 Chrome 后重试）", True)
            Else
                ' The supplied number list takes precedence; CollectDecNos is only called when
                ' listNos is Nothing.
                Dim embedNos As List(Of String) = If(listNos, CollectDecNos())
                ' With no numbers, the currently open detail page is exported instead: into the
                ' output area when a mode is set, otherwise into the sheets.
                If embedNos.Count = 0 Then
                    If outMode <> "" Then
                        BizExportCurrentToOutputDec(True, outMode, outWhat)
                    Else
                        SetBizStatus("数据输出区无编号，正在尝试直接导出当前报关单详情页…", False)
                        ReportCurrentDecResult(BusinessRunner.SwExportCurrentDecToSheet(True))
                    End If
                Else
                    ' Selecting all rows when none are selected lets the per-ticket deselection
                    ' mark finished rows; a typed number list leaves the selection untouched.
                    If listNos Is Nothing AndAlso LvmGetSelectedCount() = 0 Then OutSelectAllFast()
                    SetBizStatus("批量导出报关单 " & CStr(embedNos.Count) & " 票进行中（进度见状态栏更新，明细见日志）…", False)
                    Dim joined As String = String.Join(",", embedNos.ToArray())
                    Dim embedRes As DictionaryCOM.DictionaryCOM = Nothing
                    Try
                        ' The embedded call hands OutDeselectByNos to the runner directly as the
                        ' per-item callback and passes an empty save path, since JSON is excluded
                        ' here; the last flag tells the runner whether an output mode is active.
                        embedRes = BusinessRunner.SwBatchExportDec(joined, True, batchFill, batchSize,
                                                                   Sub(s As String) OutDeselectByNos(s),
                                                                   Sub(s As String) SetBizStatus(s, False),
                                                                   "", outMode <> "")
                    Catch ex As Exception
                        ' After an exception embedRes stays Nothing, and both result routines
                        ' below still receive it.
                        Log("[业务] 内嵌批量导出异常：" & BusinessRunner.GetInner(ex).Message, True)
                    End Try
                    If outMode <> "" Then
                        BizBatchExportDecToOutput(embedRes, outMode, outWhat)
                    Else
                        BizReportBatchResult(embedRes)
                    End If
                End If
            End If
        Else
            ' The browser channel mirrors the embedded path, but it also logs the full number list
            ' and supports JSON output.
            Dim nos As List(Of String) = If(listNos, CollectDecNos())
            If nos.Count = 0 Then
                If outMode <> "" Then
                    BizExportCurrentToOutputDec(False, outMode, outWhat)
                Else
                    SetBizStatus("数据输出区无编号，正在尝试直接导出当前报关单详情页…", False)
                    ReportCurrentDecResult(BusinessRunner.SwExportCurrentDecToSheet(False))
                End If
            Else
                Log("[业务] 批量导出报关单 " & CStr(nos.Count) & " 票：" & String.Join(",", nos.ToArray()), True)
                If listNos Is Nothing AndAlso LvmGetSelectedCount() = 0 Then OutSelectAllFast()
                SetBizStatus("批量导出报关单 " & CStr(nos.Count) & " 票进行中（进度见状态栏更新，明细见日志）…", False)
                ' The save directory is passed only in JSON mode, so an empty path means no files.
                ' The progress text is parsed here to deselect finished rows.
                Dim res As DictionaryCOM.DictionaryCOM = BusinessRunner.SwBatchExportDec(String.Join(",", nos.ToArray()), False, batchFill, batchSize, Nothing,
                    Sub(s As String)
                        Try
                            ' The capture runs from "最新完成 " up to the first ASCII ")" or
                            ' full-width "（".
                            Dim pm As Match = Regex.Match(s, "最新完成 ([^)（]+)")
                            If pm.Success Then
                                Dim doneNos As New List(Of String)()
                                ' Items may be "name=value", keeping the value, or bare numbers.
                                ' For example, "最新完成 k=E1,2)" yields E1 and 2.
                                For Each part As String In pm.Groups(1).Value.Split(","c)
                                    Dim item As String = part.Trim()
                                    Dim eq As Integer = item.IndexOf("="c)
                                    If eq >= 0 Then
                                        Dim val As String = item.Substring(eq + 1).Trim()
                                        If val <> "" Then doneNos.Add(val)
                                    ElseIf item <> "" Then
                                        doneNos.Add(item)
                                    End If
                                Next
                                ' Number-like tokens found anywhere in the captured text are added
                                ' as well, so numbers inside longer items are still deselected
                                ' without duplicates.
                                For Each nm As Match In Regex.Matches(pm.Groups(1).Value, "[IE]\d{17,18}|\d{18}")
                                    If Not doneNos.Contains(nm.Value) Then doneNos.Add(nm.Value)
                                Next
                                If doneNos.Count > 0 Then OutDeselectByNos(String.Join(",", doneNos.ToArray()))
                            End If
                        Catch exProg As Exception
                        End Try
                        ' Status and log are updated even when the parsing above fails.
                        SetBizStatus(s, False)
                        BusinessRunner.SwLog("[导出进度] " & s)
                    End Sub, If(jsonMode, saveDir, ""), outMode <> "")
                ' A Nothing result is the only case treated as a channel failure; any other result
                ' goes to the result routines.
                If res Is Nothing Then
                    SetBizStatus("批量导出失败：CDP 通道失败（详见日志）", True)
                Else
                    If outMode <> "" Then
                        BizBatchExportDecToOutput(res, outMode, outWhat)
                    Else
                        BizReportBatchResult(res)
                        ' jsonWritten is read inside Try, so a missing key only drops this log
                        ' line.
                        If jsonMode Then
                            Try
                                Log("[业务] JSON 文件落盘：已写 " & Convert.ToString(res("jsonWritten")) & " 个文件至 " & saveDir.Trim() & "（文件名=统一编号.json）", True)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary> 当前详情页导出结果上报</summary>
    Private Sub ReportCurrentDecResult(ByVal dic As DictionaryCOM.DictionaryCOM)
        If dic Is Nothing Then
            SetBizStatus("导出失败：无返回（详见日志）", True)
        Else
            ' Any status beginning with "ok" counts as success; anything else is shown verbatim as
            ' the error.
            Dim st As String = CStr(dic("status"))
            Log("[业务] 当前页导出（status=" & st & "）", True)
            If st.StartsWith("ok") Then
                ' A single-page export records a count of 1.
                BusinessRunner.RecordBizVotes("昕熙报关助手", "小助理助手", 1)
                SetBizStatus("当前页报关单已导出并填表完成（表头数据/表体数据/合并导出数据三表）", False)
            Else
                SetBizStatus(st, True)
            End If
        End If
    End Sub

    ''' <summary> 批量导出结果上报：统计、缓存入库、取消成功票选中、失败名单</summary>
    Private Sub BizReportBatchResult(ByVal dic As DictionaryCOM.DictionaryCOM)
        If dic Is Nothing Then
            SetBizStatus("批量导出失败：无返回（详见日志）", True)
        Else
            Dim st As String = CStr(dic("status"))
            ' This status is treated as a circuit break. Because the matched phrase is seven
            ' characters long, st always has enough length for Substring(6) to drop its first six
            ' characters.
            If st.Contains("限报关收发货人") Then
                Log("[业务] 批量导出熔断：" & st, True)
                SetBizStatus("批量导出已中断——" & st.Substring(6), True)
            Else
                Dim okStr As String = ""
                Dim failStr As String = ""
                Dim writtenStr As String = ""
                ' Each counter is read separately, so a missing key blanks only that value.
                Try
                    okStr = CStr(dic("successCount"))
                Catch ex As Exception
                End Try
                Try
                    failStr = CStr(dic("failCount"))
                Catch ex As Exception
                End Try
                Try
                    writtenStr = CStr(dic("fillWrittenCount"))
                Catch ex As Exception
                End Try
                Dim okCount As Integer = 0
                Integer.TryParse(okStr, okCount)
                ' written stays -1 when fillWrittenCount is absent or not numeric; that switches
                ' the message from "extracted/written" wording to "success" wording.
                Dim written As Integer = -1
                If Not Integer.TryParse(writtenStr, written) Then written = -1
                ' Example: successCount 5, fillWrittenCount 3 and failCount 2 give "批量导出完成：提取 5
                ' 票，写入存档 3 票，失败 2 票".
                Dim msg As String = If(written >= 0,
                    "批量导出完成：提取 " & If(okStr <> "", okStr, "0") & " 票，写入存档 " & writtenStr & " 票",
                    "批量导出完成：成功 " & If(okStr <> "", okStr, "0") & " 票") &
                    If(Not (failStr = "" OrElse failStr = "0"), "，失败 " & failStr & " 票", "")
                ' Zero written despite successes means nothing reached the archive workbook, so
                ' the message points the user to cache fill.
                If written = 0 AndAlso okCount > 0 Then
                    msg &= "——注意：数据未写入存档工作簿，已全部入缓存；请打开存档工作簿后用缓存填表救回"
                    SetBizStatus(msg, True)
                    Log("[业务] " & msg & "（status=" & st & "）", True)
                Else
                    Log("[业务] " & msg & "（status=" & st & "）", True)
                    SetBizStatus(msg, True)
                End If
                Try
                    ' Every ticket in the result list is added to the dec cache whatever its fill
                    ' status, which is what lets cache fill recover unwritten tickets later.
                    Dim tickets As List(Of DictionaryCOM.DictionaryCOM) = TicketResultsAsList(dic)
                    If tickets IsNot Nothing Then
                        For Each ticket As DictionaryCOM.DictionaryCOM In tickets
                            BusinessRunner.FillCacheAddFromTicketDic("dec", ticket)
                        Next
                    End If
                Catch ex As Exception
                End Try
                ' The recorded count is the written count when it is known and positive; otherwise
                ' it is the success count.
                If written >= 0 Then
                    If written > 0 Then BusinessRunner.RecordBizVotes("昕熙报关助手", "小助理助手", written)
                ElseIf okCount > 0 Then
                    BusinessRunner.RecordBizVotes("昕熙报关助手", "小助理助手", okCount)
                End If
                Try
                    Dim sb As New StringBuilder()
                    ' A second pass collects the numbers of tickets whose fillStatus begins with
                    ' "ok", so only rows actually written are deselected.
                    Dim okTickets As List(Of DictionaryCOM.DictionaryCOM) = TicketResultsAsList(dic)
                    If okTickets IsNot Nothing Then
                        For Each tk As DictionaryCOM.DictionaryCOM In okTickets
                            Dim fillSt As String = ""
                            Try
                                fillSt = CStr(tk("fillStatus"))
                            Catch exFill As Exception
                            End Try
                            If fillSt.StartsWith("ok") Then
                                Dim cusNo As String = ""
                                Try
                                    ' The number comes from the ticket key: cusCiqEntryId with
                                    ' 9–18 digits, or else cusCiqNo as one letter followed by
                                    ' 15–17 digits. For example, "cusCiqEntryId=123456789" gives
                                    ' 123456789.
                                    Dim km As Match = Regex.Match(CStr(tk("key")), "cusCiqEntryId=([0-9]{9,18})|cusCiqNo=([IWEHZ][0-9]{15,17})")
                                    If km.Success Then cusNo = If(km.Groups(1).Value <> "", km.Groups(1).Value, km.Groups(2).Value)
                                Catch exKey As Exception
                                End Try
                                If cusNo <> "" Then sb.Append(cusNo).Append(",")
                            End If
                        Next
                    End If
                    ' When no ticket had an ok fill status, the numbers fall back to the 成功编号
                    ' entry; a lookup failure lands in the Catch below.
                    Dim doneNos As String = If(sb.Length > 0, sb.ToString().TrimEnd(","c), CStr(dic("成功编号")))
                    If doneNos <> "" Then
                        ' Failed or unwritten rows stay selected, so running this function again
                        ' exports just those rows.
                        Dim deselected As Integer = OutDeselectByNos(doneNos)
                        If deselected > 0 Then Log("[业务] 已取消写入存档成功票选中 " & CStr(deselected) & " 行（未写入票保持选中，可补导/缓存填表）", True)
                    End If
                Catch ex As Exception
                End Try
                If failStr <> "" AndAlso failStr <> "0" Then
                    Try
                        Dim failList As ListCOM.ListCOM = CType(dic("failList"), ListCOM.ListCOM)
                        Dim fb As New StringBuilder()
                        ' Failure entries are joined with spaces into one log line.
                        For k As Integer = 0 To failList.Count - 1
                            fb.Append(CStr(failList(k)) & " ")
                        Next
                        Log("[业务] 失败名单：" & fb.ToString(), True)
                    Catch ex As Exception
                    End Try
                    ' The hint warns that reordering rows before a rerun breaks the
                    ' selection-based retry.
                    msg &= "；失败票保持选中，再次执行本功能即补充导出（补导前勿做排序/转置/去重等重排）"
                End If
                ' The final status repeats the full message and is flagged as an error when the
                ' status begins with "error" or nothing was written despite successes; AndAlso
                ' binds tighter than OrElse.
                SetBizStatus(msg, st.StartsWith("error") OrElse written = 0 AndAlso okCount > 0)
            End If
        End If
    End Sub

#End Region

#Region "业务函数：核注清单查询与导出"

    ''' <summary> 获取核注清单查询列表并填入输出区</summary>
    Private Sub Biz_GetInvtQueryList()
        ' The range parameter decides whether every page is fetched and joined, or just the
        ' current one.
        Dim allPages As Boolean = ParseBizRangeParam()
        SetBizStatus("正在获取核注清单查询列表" & If(allPages, "（全量：自动翻页拼接所有分页）", "") & "…", False)
        Dim dic As DictionaryCOM.DictionaryCOM = BusinessRunner.SwGetInvtQueryList(allPages)
        ' CheckCdpDicStatus reports its own failure message, so this method just stops.
        If Not CheckCdpDicStatus(dic, "核注清单查询列表", False) Then Return
        OutInvtQueryListFill(dic)
    End Sub

    ''' <summary> 核注清单查询列表 -> 输出区（替换或累计）</summary>
    Private Sub OutInvtQueryListFill(ByVal dic As DictionaryCOM.DictionaryCOM)
        ' rows must be an Array; a missing or non-array value reports that no list data was
        ' obtained.
        Dim rows As Object = dic("rows")
        If Not TypeOf rows Is Array Then
            SetBizStatus("未取得列表数据", True)
        Else
            Dim append As Boolean = ParseBizAppendParam()
            Dim filterNote As String = ""
            ' A Nothing result from the filter stops the fill with no further status set here.
            Dim data As Array = OutFilterListRows(CType(rows, Array), _invtQueryListHeaders, filterNote)
            If data Is Nothing Then Return
            OutFill2D(data, _invtQueryListHeaders, "核注查询列表", append)
            Try
                ' Columns 2 and 3 are narrowed to 24 only when at least four columns exist; any
                ' failure is ignored.
                If lvBizOut.Columns.Count >= 4 Then
                    lvBizOut.Columns(2).Width = 24
                    lvBizOut.Columns(3).Width = 24
                End If
            Catch ex As Exception
            End Try
            ' The count is read after filling, so in append mode it is the cumulative total.
            Dim rowCount As Integer = _outRows.Count
            Dim listCount As String = ""
            Try
                listCount = CStr(dic("count"))
            Catch ex As Exception
            End Try
            Log("[业务] 核注清单查询列表已获取（输出区" & If(append, "累计 ", "替换为 ") & CStr(rowCount) & " 行）", True)
            ' The fetched count is shown only when it differs from the output-area rows. For
            ' example, a count of 120 against 80 rows adds "（列表实取 120 行）".
            SetBizStatus("核注清单查询列表已获取" &
                         If(Not (listCount = "" OrElse listCount = rowCount.ToString()), "（列表实取 " & listCount & " 行）", "") &
                         "，输出区" & If(append, "累计 " & CStr(rowCount) & " 行（同类型自动累加）", "替换为 " & CStr(rowCount) & " 行") &
                         "（可勾选行后批量导出核注清单）", False)
        End If
    End Sub

    ''' <summary> 批量导出核注清单，支持缓存填表、输出区模式与批量填表</summary>
    Private Sub Biz_BatchExportInvt()
        ' Parameters are handled as for declarations, but there is no JSON format, no save
        ' directory and no embedded channel.
        Dim batchFill As Boolean = False
        Dim batchSize As Integer = 0
        Dim outMode As String = ""
        Dim outWhat As String = ""
        Dim noList As String = ""
        Try
            Dim prm As Dictionary(Of String, String) = BizParamDict(Nothing)
            Dim fillMode As String = BizParamGet(prm, "填表模式", BizParamGet(prm, "裸值", ""))
            If fillMode.Contains("缓存填表") Then
                BizFillFromCache("invt")
                Return
            End If
            If fillMode.Contains("输出区表头") Then
                outMode = "header2D"
                outWhat = "核注表头"
            ElseIf fillMode.Contains("输出区表体") Then
                outMode = "body2D"
                outWhat = "核注表体"
            ElseIf fillMode.Contains("输出区合并") Then
                outMode = "merge2D"
                outWhat = "核注合并"
            End If
            If fillMode.Contains("批量填表") OrElse fillMode.Contains("统一填表") Then
                batchFill = True
                Dim bm As Match = Regex.Match(fillMode, "(?:批量填表|统一填表)\s*(\d{1,6})")
                If bm.Success Then
                    Integer.TryParse(bm.Groups(1).Value, batchSize)
                    If batchSize < 1 Then batchSize = 0
                End If
            End If
            noList = BizParamGet(prm, "编号清单", "")
        Catch ex As Exception
        End Try

        Dim nos As List(Of String) = Nothing
        If noList <> "" Then
            Dim parseErr As String = ""
            nos = BusinessRunner.SwParseDecNoList(noList, parseErr)
            If nos.Count = 0 Then
                SetBizStatus("编号清单行无法解析出编号（" & If(parseErr <> "", parseErr, "空") & "）——首编号须完整，后续可短号/区间逗号分隔", True)
                Return
            End If
            Log("[业务] 编号清单行生效：" & nos.Count.ToString() & " 票（覆盖输出区取号）", True)
        Else
            nos = CollectInvtNos()
        End If

        ' With no numbers, only an output mode can export the open page; otherwise the user is
        ' asked for numbers.
        If nos.Count = 0 Then
            If outMode <> "" Then
                BizExportCurrentToOutputInvt(outMode, outWhat)
            Else
                SetBizStatus("无编号可导出：请先获取核注清单查询列表、检查编号列，或在参数框 编号清单： 行填编号", True)
            End If
        Else
            Log("[业务] 批量导出核注清单 " & CStr(nos.Count) & " 票：" & String.Join(",", nos.ToArray()), True)
            ' Auto-select depends on whether a number list was typed, not on the parsed result.
            If noList = "" AndAlso LvmGetSelectedCount() = 0 Then OutSelectAllFast()
            SetBizStatus("批量导出核注清单 " & CStr(nos.Count) & " 票进行中（进度见状态栏更新，明细见日志）…", False)
            Dim res As DictionaryCOM.DictionaryCOM = BusinessRunner.SwBatchExportInvt(String.Join(",", nos.ToArray()), batchFill, batchSize,
                Sub(s As String)
                    Try
                        ' For "=" items, the text after the last "=" is kept and duplicates are
                        ' skipped. Digit runs are also scanned, 18 digits first, then 8:
                        ' "12345678901" yields 12345678.
                        Dim pm As Match = Regex.Match(s, "最新完成 ([^)（]+)")
                        If pm.Success Then
                            Dim doneNos As New List(Of String)()
                            For Each part As String In pm.Groups(1).Value.Split(","c)
                                Dim item As String = part.Trim()
                                If item <> "" Then
                                    If item.Contains("=") Then item = item.Substring(item.LastIndexOf("="c) + 1).Trim()
                                    If item <> "" AndAlso Not doneNos.Contains(item) Then doneNos.Add(item)
                                End If
                            Next
                            For Each nm As Match In Regex.Matches(pm.Groups(1).Value, "\d{18}|\d{8}")
                                If Not doneNos.Contains(nm.Value) Then doneNos.Add(nm.Value)
                            Next
                            If doneNos.Count > 0 Then OutDeselectByInvtNos(String.Join(",", doneNos.ToArray()))
                        End If
                    Catch exProg As Exception
                    End Try
                    SetBizStatus(s, False)
                    BusinessRunner.SwLog("[导出进度] " & s)
                End Sub, outMode <> "")
            ' A Nothing result means the channel failed; any other result goes to the output-area
            ' routine or to the invt report routine.
            If res Is Nothing Then
                SetBizStatus("批量导出失败：CDP 通道失败（详见日志）", True)
            Else
                If outMode <> "" Then
                    BizBatchExportInvtToOutput(res, outMode, outWhat)
                Else
                    BizReportInvtBatchResult(res)
                End If
            End If
        End If
    End Sub

#End Region

End Class
