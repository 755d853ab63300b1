' Runs a rule-driven logic check over one customs declaration and returns a 1-based, seven-slot
' result array. When no merge data is supplied, it pulls the currently open declaration through
' swExportSingleDeclaration and returns early if that fails or if the export already carries a
' "logic" array. The merge rows are normalized into a row list, the unit dictionaries feed the
' summary statistics, and each row of the custom-logic sheet drives one rule module. Fixed checks
' follow, covering container weight, total weight, trade-mode pairing, attached documents, legal
' quantities and chemical HS codes. Every message shares the running errCount, so numbering stays
' continuous, and the results are packed into the grid, text and summary slots at the end.
Imports System.Drawing.Imaging
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports VelreDex.DictionaryCOM
Imports Microsoft.VisualBasic.CompilerServices
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports SuperSocket.ClientEngine
Imports WebSocket4Net
Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

    Public Function swLogicCheckDeclaration(Optional mergeData As Object = Nothing, Optional logicData As Object = Nothing, Optional hsData As Object = Nothing, Optional unitData As Object = Nothing, Optional appName As String = "") As Object Implements ICDPWebSocket.swLogicCheckDeclaration
        ' Slots are indexed 1 to 7. Slot 7 carries either the final text report or the
        ' fetch-failure message, and any slot not reached stays Nothing.
        Dim outArr As Object = Array.CreateInstance(GetType(Object), New Integer() {7}, New Integer() {1})
        Try
            ' ====== 自动取数：未传 mergeData 时，从当前已打开的报关单详情页自动提取 ======
            If mergeData Is Nothing OrElse TypeOf mergeData Is Missing Then
                Dim autoDecl As VelreDex.DictionaryCOM.DictionaryCOM = Nothing
                Try
                    ' An export exception is only logged; autoDecl then stays Nothing, autoStatus
                    ' becomes "" and the failure branch below returns.
                    autoDecl = swExportSingleDeclaration(appName, 0, False)
                Catch ex As Exception
                    DebugLog("[swLogicCheckDeclaration] 自动取数异常: " & ex.Message)
                End Try

                Dim autoStatus = If(autoDecl IsNot Nothing, Convert.ToString(autoDecl("status")), "")
                Dim autoCusCiqNo = ""
                If autoStatus.StartsWith("ok") Then
                    Try : autoCusCiqNo = Convert.ToString(autoDecl("cusCiqNo")) : Catch : End Try
                End If
                ' Auto-fetching counts as successful only when the status starts with "ok" and a
                ' non-empty cusCiqNo was read.
                If Not autoStatus.StartsWith("ok") OrElse autoCusCiqNo = "" Then
                    outArr(7) = "* 逻辑校验取数失败（当前页面可能不在报关单详情页 / appName 未授权）：" & If(autoStatus <> "", autoStatus, "无返回")
                    DebugLog("[swLogicCheckDeclaration] " & outArr(7))
                    Return outArr
                End If

                Dim autoMergeStruct As Object = Nothing
                Try
                    autoMergeStruct = autoDecl("logic")
                Catch
                End Try
                ' If the export already produced an array under "logic", that array is returned
                ' as-is and every check below is skipped.
                If autoMergeStruct IsNot Nothing AndAlso IsArray(autoMergeStruct) Then Return autoMergeStruct

                mergeData = autoDecl("merge")
            End If

            Dim m As List(Of Object()) = New List(Of Object())()
            LogicNormalizeMerge(mergeData, m)
            Dim rowCount As Integer = m.Count
            ' With no normalized rows, the array is returned with all slots empty.
            If rowCount < 1 Then Return outArr

            Dim ud As Object() = LogicBuildUnitDicts(unitData)
            ' The three unit dictionaries from ud are passed to the summary in the same order
            ' LogicBuildUnitDicts returned them.
            Dim summary As Object = LogicSummaryStats(m, rowCount, CType(ud(0), Dictionary(Of String, String)), CType(ud(1), Dictionary(Of String, String)), CType(ud(2), Dictionary(Of String, String)))

            Dim logicSheet = LogicGetTableData(logicData, "自定义逻辑")
            ' These keys later serve two checks: hs1 for the supervision-mode/exemption pairing
            ' and hs2 for the repeat double-header consignee check.
            Dim hs1 = LogicColumnKeyDict(logicSheet, 22, 3)
            Dim hs2 = LogicColumnKeyDict(logicSheet, 27, 3)

            Dim hs3 = LogicGetTableData(hsData, "化学品HS")
            Dim hsLog = LogicColumnKeyDict(hs3, 1, 2)

            Dim allErrors As New List(Of String)
            Dim allSuccLogNos As New List(Of String)
            Dim errCount As Integer = 0
            Dim logLastRow As Integer = LogicLastRowInColumn(logicSheet, 1)
            Dim mergedDict = LogicMergeDict()
            Dim mergeCol As Integer = 0
            Dim mergeLabel As String = ""

            ' 逐行遍历自定义逻辑行（第 4 行起）
            For i As Integer = 4 To logLastRow
                Dim flagResult As Boolean = False
                ' Column 2 restricts a rule to declarations whose merge cell (1,6) matches it; an
                ' empty cell applies the rule to every declaration.
                Dim mergeCol76 As String = LogicSheetCell(logicSheet, i, 2)
                If mergeCol76 = "" OrElse mergeCol76 = LogicCell(m, 1, 6) Then
                    Dim moduleLabel As String = LogicSheetCell(logicSheet, i, 5)
                    If moduleLabel = "表体栏目各项不一致" Then
                        LogicBodyColumnsInconsistent(m, rowCount, mergedDict, logicSheet, i, allErrors, errCount)
                    ElseIf moduleLabel = "栏目为空提示" Then
                        LogicColumnEmptyTips(m, rowCount, mergedDict, logicSheet, i, allErrors, errCount)
                    Else
                        ' 工程一/二/三：规则列
                        Dim engInd3 As Integer
                        ' The level is taken from the furthest filled block: column 13 gives 3,
                        ' column 9 gives 2, otherwise 1. The rule column is then (level-1)*4+3, so
                        ' levels 1, 2 and 3 read columns 3, 7 and 11.
                        If LogicSheetCell(logicSheet, i, 13) <> "" Then
                            engInd3 = 3
                        ElseIf LogicSheetCell(logicSheet, i, 9) <> "" Then
                            engInd3 = 2
                        Else
                            engInd3 = 1
                        End If
                        Dim ruleCol3 As String = LogicSheetCell(logicSheet, i, (engInd3 - 1) * 4 + 3)
                        Dim colIdx3 As Integer = LogicTryGetCol(mergedDict, ruleCol3)
                        ' When the rule column is unknown (index 0), mergeCol is not reset and
                        ' keeps the value from an earlier logic row, which starts at 0. Columns
                        ' past 96 and the unit-weight column are judged per body row; all others
                        ' only on row 1.
                        If colIdx3 = 0 Then
                        ElseIf colIdx3 > 96 OrElse ruleCol3 = "单重（逻辑判断用）" Then
                            mergeCol = rowCount
                        Else
                            mergeCol = 1
                        End If
                        For j As Integer = 1 To mergeCol
                            flagResult = False
                            ' Levels are judged in order, and the loop stops at the first level
                            ' that leaves flagResult False.
                            For n As Integer = 1 To engInd3
                                LogicExecSingleJudge(m, rowCount, logicSheet, mergedDict, summary, i, n, j, engInd3, ruleCol3, mergeLabel, errCount, allErrors, allSuccLogNos, flagResult)
                                If Not flagResult Then Exit For
                            Next
                        Next
                    End If
                End If
            Next
            Dim checkStr As String = LogicCell(m, 1, 66)
            If checkStr <> "" Then
                Dim ctn As Object() = LogicParseContainers(checkStr)
                Try
                    ' Header column 50 is divided by the container count in ctn(2) and by 1000.
                    ' For example, 60000 / 2 / 1000 = 30, which reaches 25 and is flagged.
                    ' Conversion failures are ignored.
                    If CDbl(LogicCell(m, 1, 50)) / CDbl(CStr(ctn(2))) / 1000 >= 25 Then
                        errCount += 1 : allErrors.Add($"{errCount}、平均单个集装箱重达25吨！")
                    End If
                Catch
                End Try
                ' ctn(6) holds a string array of container numbers that LogicParseContainers
                ' reports as abnormal.
                If ctn(6) IsNot Nothing Then
                    errCount += 1 : allErrors.Add($"{errCount}、集装箱号异常：{Join(CType(ctn(6), String()), ",")}")
                End If
            End If
            ' summary(8) equal to rowCount means every body row has a weight, so the sum must
            ' match header column 51 exactly.
            If CInt(summary(8)) = rowCount Then
                Try
                    If CDbl(CStr(summary(5))) <> CDbl(LogicCell(m, 1, 51)) Then
                        errCount += 1 : allErrors.Add($"{errCount}、表体每项均有重量，但重量之和不等于表头净重！")
                    End If
                Catch
                End Try
            End If
            Try
                ' This check runs independently of the one above, so a weighted declaration whose
                ' sum exceeds the header gets both messages.
                If CDbl(CStr(summary(5))) > CDbl(LogicCell(m, 1, 51)) Then
                    errCount += 1 : allErrors.Add($"{errCount}、表体商品重量之和不能超过表头净重！")
                End If
            Catch
            End Try
            ' The key is "col33-col34", built from row 1, and the check only applies when the
            ' sheet defined any pairs.
            If hs1.Count > 0 AndAlso Not hs1.ContainsKey($"{LogicCell(m, 1, 33)}-{LogicCell(m, 1, 34)}") Then
                errCount += 1 : allErrors.Add($"{errCount}、根据预设的匹配关系，本监管方式与征免性质不匹配！")
            End If
            If hs2.Count > 0 AndAlso hs2.ContainsKey(LogicCell(m, 1, 14)) Then
                errCount += 1 : allErrors.Add($"{errCount}、此收发货人曾报双抬头！")
            End If
            ' 随附单据检查：从「随附单据【...】」提取单据名称
            Dim attachNames As String = ""
            Try
                Dim relStr As String = LogicCell(m, 1, 54)
                ' Only the first attachment group is kept. For example, "随附单据【发票】随附单据【合同】" has
                ' relStart=1 and relEnd=9, and Left keeps 9-1-5=3 characters, giving "发票】", which
                ' becomes "发票" once 】 is removed.
                Dim relStart = InStr(relStr, "随附单据【")
                If relStart > 0 Then
                    attachNames = Mid(relStr, relStart + Len("随附单据【"))
                    Dim relEnd = InStr(relStart + Len("随附单据【"), relStr, "随附单据【")
                    If relEnd > 0 Then attachNames = Left(attachNames, relEnd - relStart - Len("随附单据【"))
                End If
            Catch
            End Try
            attachNames = Replace(attachNames, "】", "")
            If attachNames = "" Then
                errCount += 1 : allErrors.Add($"{errCount}、未上传随附单据！")
            Else
                ' The listing is also numbered as a message. Because one of these two branches
                ' always adds a message, allErrors is non-empty whenever execution reaches here,
                ' so slots 1 to 3 get filled.
                errCount += 1 : allErrors.Add($"{errCount}、已上传随附单据：{attachNames}")
                If InStr(attachNames, "报关委托协议") = 0 Then
                    errCount += 1 : allErrors.Add($"{errCount}、未上传报关委托协议！")
                End If
            End If
            For rn As Integer = 1 To rowCount
                ' The columns form three pairs: 105/106, 110/111 and 115/116. Whenever the second
                ' cells of two pairs are equal, their first cells must be equal too.
                Dim detCur_Qty As String = LogicCell(m, rn, 105) : Dim detCur_Pro As String = LogicCell(m, rn, 106)
                Dim detF1_Qty As String = LogicCell(m, rn, 110) : Dim detF1_Pro As String = LogicCell(m, rn, 111)
                Dim detF2_Qty As String = LogicCell(m, rn, 115) : Dim detF2_Pro As String = LogicCell(m, rn, 116)
                If LogicVbEquals(detCur_Pro, detF1_Pro) AndAlso Not LogicVbEquals(detCur_Qty, detF1_Qty) Then
                    errCount += 1 : allErrors.Add($"{errCount}、第{rn}项商品:成交与法一数量不一致！")
                End If
                If LogicVbEquals(detCur_Pro, detF2_Pro) AndAlso Not LogicVbEquals(detCur_Qty, detF2_Qty) Then
                    errCount += 1 : allErrors.Add($"{errCount}、第{rn}项商品:成交与法二数量不一致！")
                End If
                If LogicVbEquals(detF1_Pro, detF2_Pro) AndAlso Not LogicVbEquals(detF1_Qty, detF2_Qty) Then
                    errCount += 1 : allErrors.Add($"{errCount}、第{rn}项商品:法一与法二数量不一致！")
                End If
                ' This check runs only when the chemical HS table was found. HS column 101 is
                ' looked up in hsLog, and a match requires column 125 to be filled.
                If hs3 IsNot Nothing Then
                    Dim curHs As String = LogicCell(m, rn, 101)
                    If hsLog.ContainsKey(curHs) Then
                        If LogicCell(m, rn, 125) = "" Then
                            errCount += 1 : allErrors.Add($"{errCount}、第{rn}项商品:属于化学品hs，未填{LOGIC_QL}非危险货物{LOGIC_QR}栏信息！")
                        End If
                    End If
                End If
            Next
            outArr(1) = If(allErrors.Count > 0, allErrors.ToArray(), Nothing)
            If allErrors.Count > 0 Then
                ' The grid is 1-based with one row per message and 8 columns. Declaration info and
                ' the timestamp sit only on row 1, while column 7 lists every message.
                Dim outArr2 As Object = Array.CreateInstance(GetType(Object), New Integer() {allErrors.Count, 8}, New Integer() {1, 1})
                outArr2(1, 1) = ""
                ' Column 4, the customs number, falls back to column 32 when empty, followed by
                ' column 2, the unified number.
                If LogicCell(m, 1, 4) = "" Then
                    outArr2(1, 2) = $"{LogicCell(m, 1, 32)} / {LogicCell(m, 1, 2)}"
                Else
                    outArr2(1, 2) = $"{LogicCell(m, 1, 4)} / {LogicCell(m, 1, 2)}"
                End If
                outArr2(1, 3) = rowCount
                outArr2(1, 4) = summary(4)
                outArr2(1, 5) = summary(5)
                outArr2(1, 6) = summary(6)

                Dim errIndex As Integer = allErrors.Count
                For et As Integer = 1 To errIndex
                    outArr2(et, 7) = allErrors(et - 1)
                Next
                outArr2(1, 8) = Now.ToString("yyyy-MM-dd HH:mm:ss")
                outArr(2) = outArr2
            End If
            If allErrors.Count > 0 Then
                ' Slot 3 repeats the counts and all messages as a line-feed-joined block ending
                ' with a timestamp.
                outArr(3) = "商品项数: " & rowCount & "；数量: " & CStr(summary(4)) & "；重量: " & CStr(summary(5)) & "；金额: " & CStr(summary(6)) & vbLf & Join(allErrors.ToArray(), vbLf) & vbLf & vbLf & Now.ToString("yyyy-MM-dd HH:mm:ss")
            End If
            outArr(4) = summary
            ' Slot 5 stays Nothing unless a rule judge recorded a success number, and slot 6 is
            ' always cleared.
            outArr(5) = If(allSuccLogNos.Count > 0, allSuccLogNos.ToArray(), Nothing)
            outArr(6) = Nothing
            Dim textStr As String = ""
            textStr = "* 统一编号：" & LogicCell(m, 1, 2) & " / 海关编号：" & LogicCell(m, 1, 4)
            textStr &= vbLf & "* 商品项数：" & rowCount & "；总数量：" & CStr(summary(4)) & "；总重量：" & CStr(summary(5)) & "；总金额：" & CStr(summary(6))
            textStr &= vbLf & "* 逻辑校验结果： "
            If allErrors.Count > 0 Then textStr &= vbLf & Join(allErrors.ToArray(), vbLf)
            ' Slot 7 always gets this report on a normal finish, overwriting nothing because it is
            ' only set here or on the early failure return.
            outArr(7) = textStr
        Catch ex As Exception
            ' Any exception is logged and swallowed, and the partly filled outArr is still
            ' returned.
            DebugLog($"[WARN:swLogicCheckDeclaration] {ex.Message}")
        End Try
        Return outArr
    End Function
End Class
End Namespace
