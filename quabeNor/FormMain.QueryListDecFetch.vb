' Reads labelled key:value lines from the business input box (txtBizIn) and drives the
' single-window login, the declaration query list and declaration header/body/merged fetches on
' the main form. InvtQueryParseParams, ParseBizRangeParam, ParseBizAppendParam and
' ParseBizListFilterParam each rescan the box on every call and split each line at its first
' full-width or ASCII colon, so that text is the state they share. Query-list results go from
' BusinessRunner.SwGetQueryList to OutQueryListFill, which filters rows through OutFilterListRows
' and BizFilterCellHit, masks columns, then fills the output grid. Declaration data goes from
' Biz_GetDecDataUnified to Biz_GetDecData and then to DecFetchOne once per number, guarded by
' _decFetchBusy. Login, list and single fetches either queue work through RunEmbedBackground or
' call BusinessRunner directly.
Imports System.ComponentModel
Imports System.Text
Imports Newtonsoft.Json

Partial Public Class FormMain
    Inherits Form

    ''' <summary>
    ''' Sets only the ByRef values whose keyword appears, so a parameter with no matching line keeps
    ''' the caller's value; it returns True in every case.
    ''' </summary>
    Private Function InvtQueryParseParams(ByRef dataStatus As String, ByRef tradeCode As String, ByRef ieMark As String,
                                          ByRef bondInvtNo As String, ByRef seqNo As String, ByRef entType As String,
                                          ByRef dateMode As Int32, ByRef dateWord As String) As Boolean
        '解析清单查询参数段（取得值并清理循环小尾巴）
        Dim whole As String = If(txtBizIn.Text, "").Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
        For Each line As String In whole.Split(vbLf)
            Dim s As String = line.Trim()
            If s = "" Then Continue For
            Dim kw As String = s
            Dim val As String = ""
            ' With no colon the whole line becomes the keyword and the value stays empty, so a
            ' bare 企业海关编码 line clears tradeCode. A colon at position 0 is still accepted here and
            ' gives an empty keyword, which matches no branch.
            Dim sp As Int32 = s.IndexOf("："c)
            If sp < 0 Then sp = s.IndexOf(":"c)
            If sp >= 0 Then
                kw = s.Substring(0, sp).Trim()
                val = BizCleanCycleTail(s.Substring(sp + 1))
            End If
            ' Branch order matters: 进出口标志 is caught by its own empty branch before the broader 进出口
            ' test, so that key never changes ieMark.
            If kw.Contains("企业海关编码") Then
                tradeCode = val
            ElseIf kw.Contains("企业类型") Then
                If val <> "" Then entType = val
            ElseIf kw.Contains("进出口标志") Then
            ElseIf kw.Contains("进出口") Then
                If val <> "" Then ieMark = val
            ElseIf kw.Contains("日期组") Then
                ' Any value mentioning 申报 selects mode 2; anything else, including an empty value,
                ' selects 1.
                dateMode = If(val.Contains("申报"), 2, 1)
            ElseIf kw.Contains("查询区间") Then
                ' Only the first space-separated token is kept, so 'A B' gives 'A'; an empty value
                ' becomes 默认.
                dateWord = If(val <> "", val.Split(" "c)(0).Trim(), "默认")
            ElseIf kw.Contains("数据状态") Then
                ' Unlike tradeCode, an empty status value is replaced by 全部 rather than stored as
                ' empty.
                dataStatus = If(val <> "", val, "全部")
            ElseIf kw.Contains("统一编号") Then
                seqNo = val
            ElseIf kw.Contains("清单编号") Then
                bondInvtNo = val
            End If
        Next
        Return True
    End Function


    ''' <summary>
    ''' Success means the status text starts with 'ok'. A Nothing status is normalised to empty and
    ''' is therefore reported as a failure with an empty reason.
    ''' </summary>
    Private Sub DecQueryResultFill(st As String, dateDesc As String)
        '报关数据查询结果提示（日志+状态栏）
        If st Is Nothing Then st = ""
        If st.StartsWith("ok") Then
            Log("[业务] 报关数据查询完成（" & dateDesc & "）：" & st, True)
            SetBizStatus("查询已执行（" & dateDesc & "），结果可执行【获取报关查询列表】获取", False)
        Else
            Log("[业务] 报关数据查询失败：" & st, True)
            SetBizStatus("报关数据查询失败：" & st, True)
        End If
    End Sub


    Private Sub Biz_SwLogin()
        '登录单一窗口（纯外调；留空则按单一窗口默认版块+默认口令，兜底登录）
        Dim portal As String = ""   '版块/网址（留空=默认版块）
        Dim token As String = ""    '卡口令（留空=默认口令）
        Dim ch As String = ""       '通道（内嵌通道=内嵌浏览器）
        ' Any exception while reading the parameters is swallowed and leaves all three values
        ' empty, which later means the default section and the default password.
        Try
            Dim d0 As Dictionary(Of String, String) = BizParamDict(Nothing)
            '版块按输入表模板键优先：带括号注释的模板键（如"版块序号/网址（1=货物申报…）"）以其序号为版块值；无注释键则值为序号/裸网址
            portal = BizParamGet(d0, "版块序号/网址", BizParamGet(d0, "版块/网址", ""))
            token = BizParamGet(d0, "卡口令", "")
            ch = BizParamGet(d0, "通道", "")
            If portal = "" Then portal = BizParamGet(d0, "裸值", "")   '兼容裸文本入参
        Catch
        End Try
        '版块值若带括号注释则截去（防残留括号进入登录入口）
        Dim pb As Int32 = portal.IndexOf("（1=货物申报", StringComparison.Ordinal)
        ' The value is cut where the marker starts, so '3（1=货物申报…' becomes '3'.
        If pb >= 0 Then portal = portal.Substring(0, pb).Trim()
        '兜底：若输入参数段是其它功能的输入表残留（版块值不可能是那些模板），按单一窗口默认处理，不让它当版块/网址走登录入口
        If IsOtherBizParamResidue(If(txtBizIn.Text, "")) Then
            Log("[业务] 登录单一窗口：功能参数为其他功能模板残留（第1行=" & portal & "），已按默认版块（1 货物申报）+默认口令执行", True)
            SetBizStatus("功能参数为其他功能残留，已按默认版块执行登录；如需指定版块请清空参数后填序号/网址", False)
            ' The channel is reset as well, so a residue line cannot select the embedded path.
            portal = "" : token = "" : ch = ""
        End If
        Dim pShow As String = If(portal = "", "1（货物申报·默认）", portal)
        ' The embedded path is chosen whenever the channel text contains 内嵌. After queueing the
        ' work this method returns and logs no outcome itself.
        If ch.IndexOf("内嵌", StringComparison.Ordinal) >= 0 Then
            '内嵌浏览器通道：软件内登录单一窗口
            SetBizStatus("正在唤起内嵌浏览器并登录单一窗口（" & pShow & "）…首次初始化约需数秒，进度见日志", False)
            Log("[业务] 登录单一窗口：内嵌浏览器通道开始（版块=" & pShow & "）", True)
            RunEmbedBackground(Sub() BizEmbedEnsureLogin(portal, token))
            Return
        End If

        SetBizStatus("正在登录单一窗口（" & pShow & "）…拉起浏览器与登录约需十几秒，进度见日志", False)
        Log("[业务] 登录单一窗口：开始（版块=" & pShow & "）", True)
        ' The direct path waits for the Boolean result before it reports anything.
        Dim ok As Boolean = BusinessRunner.SwLoginChrome(portal, token)
        If ok Then
            Log("[业务] 登录单一窗口成功（" & pShow & "）", True)
            SetBizStatus("登录单一窗口成功（" & pShow & "），可继续执行查询列表/表头/表体/合并/批量导出等功能", False)
        Else
            ' When BusinessRunner gives no reason, the status bar lists common causes instead.
            Dim reason As String = BusinessRunner.SwLoginLastFailReason
            Log("[业务] 登录单一窗口失败（" & pShow & "）" & If(reason <> "", "｜真因：" & reason, ""), True)
            SetBizStatus("登录单一窗口失败（" & pShow & "）" & If(reason <> "", "——" & reason, "——常见原因：卡口令不对、网络不通、浏览器未就绪（详见日志）"), True)
        End If
    End Sub


    ''' <summary>
    ''' Returns at the first line whose keyword contains 获取范围, so any later duplicate is ignored.
    ''' Lines without a colon, or with a colon at position 0, are skipped.
    ''' </summary>
    Private Function ParseBizRangeParam() As Boolean
        '解析统一参数段"获取范围"（"全量"/"全部"=True一次取全分页拼接，其它/未填=False）
        For Each line As String In txtBizIn.Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf)
            Dim s As String = line.Trim()
            If s = "" Then Continue For
            Dim sp As Int32 = s.IndexOf("："c)
            If sp < 0 Then sp = s.IndexOf(":"c)
            If sp <= 0 Then Continue For
            Dim kw As String = s.Substring(0, sp).Trim()
            If kw.Contains("获取范围") Then
                Dim v As String = BizCleanCycleTail(s.Substring(sp + 1))
                Return v.Contains("全量") OrElse v.Contains("全部")
            End If
        Next
        Return False
    End Function


    Private Sub ParseBizListFilterParam(headers As String(), ByRef modeOut As String, ByRef colListOut As List(Of Int32),
                                        ByRef colArgsOut As List(Of List(Of List(Of String))), ByRef errOut As String)
        '解析列表筛选三参：筛选方式/筛选栏目/筛选文本（批量导出时按条件只导出符合项）
        '筛选栏目：逗号分隔，纯数字=列号(1起)，否则按列头名(精确优先，否则模糊含/被含唯一匹配)
        '筛选文本：|分隔，与栏目一一对应；每字段内分号(;)分组、组内逗号(,)分条；N-M(纯数字区间)展开为逐个数字条件；[-] [,] [;] 为转义
        '方式：含"排除"=排除，否则保留；三段均填才输出
        modeOut = "" : colListOut = Nothing : colArgsOut = Nothing : errOut = ""
        ' Later lines overwrite earlier ones. Each keyword test is independent, so one line whose
        ' keyword contains several names feeds several values.
        Dim modeV As String = "", colsV As String = "", argsV As String = ""
        For Each line As String In txtBizIn.Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf)
            Dim s As String = If(line, "").Trim()
            If s = "" Then Continue For
            Dim sp As Int32 = s.IndexOf("："c)
            If sp < 0 Then sp = s.IndexOf(":"c)
            If sp <= 0 Then Continue For
            Dim kw As String = s.Substring(0, sp).Trim()
            Dim v As String = BizCleanCycleTail(s.Substring(sp + 1))
            If kw.Contains("筛选方式") Then modeV = v
            If kw.Contains("筛选栏目") Then colsV = v
            If kw.Contains("筛选文本") Then argsV = v
        Next
        ' Returning here leaves errOut empty and colListOut Nothing, which OutFilterListRows reads
        ' as no filter.
        If modeV = "" OrElse colsV = "" OrElse argsV = "" Then Return   '三参不全不生效（保持原样）
        modeOut = If(modeV.Contains("排除"), "排除", "保留")
        colListOut = New List(Of Int32)
        For Each cf As String In colsV.Split(","c)
            Dim c As String = cf.Trim()
            If c = "" Then Continue For
            Dim cn As Int32 = 0
            ' Numbers below 1 fall through to header-name matching; '3' becomes index 2.
            If Int32.TryParse(c, cn) AndAlso cn >= 1 Then
                colListOut.Add(cn - 1)   '列号纯数字=该列（1起→0起）
            Else
                '列头名：精确优先，否则模糊（含/被含）唯一匹配；多名命中=歧义报错、无名=报错
                Dim exIdx As Int32 = -1, moCnt As Int32 = 0, moIdx As Int32 = -1
                Dim moNames As New List(Of String)()
                If Not headers Is Nothing Then
                    For hi As Int32 = 0 To headers.Length - 1
                        Dim hn As String = (headers(hi) & "").Trim()
                        If hn = "" Then Continue For
                        ' An exact match ends the scan, and because it is checked first any fuzzy
                        ' hits already counted are ignored.
                        If hn = c Then exIdx = hi : Exit For
                        ' Fuzzy matching works both ways. For example, the term 申报 with headers
                        ' 申报日期 and 申报地海关 gives two hits and the ambiguity error.
                        If hn.Contains(c) OrElse c.Contains(hn) Then
                            moCnt += 1 : moIdx = hi : moNames.Add(hn)
                        End If
                    Next
                End If
                If exIdx >= 0 Then
                    colListOut.Add(exIdx)
                ElseIf moCnt = 1 Then
                    colListOut.Add(moIdx)
                ElseIf moCnt > 1 Then
                    ' Errors return at once and leave colArgsOut Nothing, so callers must check
                    ' errOut before using the outputs.
                    errOut = "筛选栏目列名有歧义：" & c & "（命中 " & moCnt & " 列：" & String.Join("、", moNames.ToArray()) & "）——请改用精确列名或列号" : Return
                Else
                    errOut = "筛选栏目列名未匹配：" & c & "（输出区列头无此名，请核对后重填）" : Return
                End If
            End If
        Next
        ' Reached only when every comma piece was blank, for example ', ,'.
        If colListOut.Count = 0 Then errOut = "筛选栏目未解析出任何列（格式：列号或列头名，逗号分隔）" : Return
        '筛选文本：与栏目一一对应按|分
        Dim argFields As String() = argsV.Split("|"c)
        ' Two columns need exactly one '|', as in 'A|B'.
        If argFields.Length <> colListOut.Count Then errOut = "筛选文本字段数（" & argFields.Length & "）与筛选栏目列数（" & colListOut.Count & "）不一致（多字段用 | 分隔）" : Return
        colArgsOut = New List(Of List(Of List(Of String)))()
        For ai As Int32 = 0 To argFields.Length - 1
            Dim argVal As String = argFields(ai).Trim()
            ' The escapes become control characters 1–3 before splitting, so the separators they
            ' stand for survive the splits. Each item restores them at the end.
            argVal = argVal.Replace("[-]", ChrW(1)).Replace("[,]", ChrW(2)).Replace("[;]", ChrW(3))   '转义
            Dim groups As New List(Of List(Of String))()
            For Each g As String In argVal.Split(";"c)
                Dim items As New List(Of String)()
                For Each it As String In g.Split(","c)
                    Dim t As String = it.Trim()
                    If t = "" Then Continue For
                    '纯数字区间 N-M：展开为逐个数字条件（须首<=尾）
                    Dim rm As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(t, "^(\d+)-(\d+)$")
                    Dim rs As Int64 = 0, re As Int64 = 0
                    ' Digits too large for Int64 fail TryParse, so the text is kept as a literal
                    ' item.
                    If rm.Success AndAlso Int64.TryParse(rm.Groups(1).Value, rs) AndAlso Int64.TryParse(rm.Groups(2).Value, re) Then
                        If rs > re Then errOut = "筛选文本横杠区间需从小到大：" & t : Return
                        For rk As Int64 = rs To re
                            items.Add(rk.ToString())
                        Next
                    Else
                        items.Add(t.Replace(ChrW(1), "-").Replace(ChrW(2), ",").Replace(ChrW(3), ";"))   '还原转义
                    End If
                Next
                ' Groups that end up empty, such as the middle one in 'a;;b', are dropped rather
                ' than reported.
                If items.Count > 0 Then groups.Add(items)
            Next
            ' A field that yields no group at all, such as a blank field or one with only
            ' separators, is an error.
            If groups.Count = 0 Then errOut = "筛选文本第 " & (ai + 1) & " 字段为空" : Return
            colArgsOut.Add(groups)
        Next
    End Sub


    ''' <summary>
    ''' Expects a two-dimensional array. The filter column indices are offsets from the lower bound
    ''' of the second dimension.
    ''' </summary>
    Private Function OutFilterListRows(arrRows As Array, headers As String(), ByRef statOut As String) As Array
        '列表批量导出前筛选行：无筛选/参数残缺→原样；参数错误→日志报错返Nothing；0行命中=不输出（返Nothing）
        '保留=各筛选栏均命中才保留；排除=任一栏命中即排除
        statOut = ""
        Dim modeOut As String = Nothing
        Dim colListOut As List(Of Int32) = Nothing, colArgsOut As List(Of List(Of List(Of String))) = Nothing, errOut As String = ""
        ParseBizListFilterParam(headers, modeOut, colListOut, colArgsOut, errOut)
        If errOut <> "" Then SetBizStatus("列表筛选参数有误：" & errOut, True) : Log("[业务] 列表筛选参数有误：" & errOut, True) : Return Nothing
        ' In this case the caller receives the same array object it passed in.
        If modeOut = "" OrElse colListOut Is Nothing Then Return arrRows   '无筛选/参数残缺→原样
        '列号越界校验
        Dim w As Int32 = arrRows.GetLength(1)
        For Each col As Int32 In colListOut
            ' This check runs before any row is read, so a bad column never causes an index error
            ' in the loop below.
            If col < 0 OrElse col >= w Then SetBizStatus("列表筛选列号越界：" & (col + 1) & "（输出区仅 " & w & " 列）", True) : Log("[业务] 列表筛选列号越界：" & (col + 1), True) : Return Nothing
        Next
        ' h2 is used only for the before and after counts in statOut.
        Dim lb0 As Int32 = arrRows.GetLowerBound(0), lb1 As Int32 = arrRows.GetLowerBound(1), h2 As Int32 = arrRows.GetLength(0)
        Dim keep As Boolean = (modeOut = "保留")
        Dim hitRows As New List(Of Int32)()
        For r As Int32 = lb0 To arrRows.GetUpperBound(0)
            ' Both flags are built for every row, then the mode picks one. With two columns where
            ' only the first hits, keep rejects the row because not all hit, and exclude also
            ' drops it because one hit.
            Dim andHit As Boolean = True, anyHit As Boolean = False
            For colIdx As Int32 = 0 To colListOut.Count - 1
                Dim cellObj As Object = arrRows.GetValue(r, lb1 + colListOut(colIdx))
                Dim cellHit As Boolean = BizFilterCellHit(colArgsOut(colIdx), If(cellObj Is Nothing, "", cellObj.ToString()))
                andHit = andHit AndAlso cellHit
                anyHit = anyHit OrElse cellHit
            Next
            If If(keep, andHit, Not anyHit) Then hitRows.Add(r)   '保留=AND全中/排除=OR任一中即排除
        Next
        If hitRows.Count = 0 Then SetBizStatus("列表筛选（" & modeOut & "）后 0 行（条件过严或无匹配），输出区保持原样", True) : Log("[业务] 列表筛选（" & modeOut & "）后 0 行（条件过严或无匹配）", True) : Return Nothing
        ' The result keeps the source lower bounds, so a 1-based array stays 1-based and kept rows
        ' are packed from lb0 in their original order.
        Dim newA As Array = Array.CreateInstance(GetType(Object), {hitRows.Count, w}, {lb0, lb1})   '保持2D边界
        For nr As Int32 = 0 To hitRows.Count - 1
            For wc As Int32 = 0 To w - 1
                newA.SetValue(arrRows.GetValue(hitRows(nr), lb1 + wc), lb0 + nr, lb1 + wc)
            Next
        Next
        statOut = "筛选（" & modeOut & "）" & h2 & "→" & hitRows.Count & " 行"
        ' Column numbers are logged 1-based, the same way they are typed.
        Log("[业务] 列表筛选：" & statOut & "（栏目列 " & String.Join(",", colListOut.ConvertAll(Of String)(Function(x) (x + 1).ToString()).ToArray()) & "）", True)
        Return newA
    End Function

    ''' <summary>
    ''' An empty group list returns True, because nothing fails.
    ''' </summary>
    Private Function BizFilterCellHit(groups As List(Of List(Of String)), cell As String) As Boolean
        '单元格筛选判定：组内任一条命中即该组命中，各组均命中才算命中；单条 reg开头=正则/fun开头=表达式/其余=包含（不分大小写）
        For Each group As List(Of String) In groups
            Dim groupHit As Boolean = False
            For Each it As String In group
                ' A prefix needs at least one more character, so a bare 'reg' or 'fun' is matched
                ' as plain text. An invalid pattern counts as a miss instead of throwing.
                If it.Length > 3 AndAlso it.Substring(0, 3).Equals("reg", StringComparison.OrdinalIgnoreCase) Then
                    Try : groupHit = System.Text.RegularExpressions.Regex.IsMatch(cell, it.Substring(3).Trim()) : Catch : groupHit = False : End Try
                ElseIf it.Length > 3 AndAlso it.Substring(0, 3).Equals("fun", StringComparison.OrdinalIgnoreCase) Then
                    Dim expr As String = it.Substring(3).Trim()
                    Try
                        ' The evaluator is created on the first fun item and kept in _bizEval for
                        ' later cells.
                        If _bizEval Is Nothing Then _bizEval = New VelreDex.MethodCOM.MethodCOM()
                        ' The trimmed cell text is passed as the second argument, and the returned
                        ' text is converted by BizEvalToBool. Any exception counts as a miss.
                        groupHit = BizEvalToBool(_bizEval.MyEvaluate(expr, If(cell, "").Trim(), ""))
                    Catch : groupHit = False : End Try
                Else
                    ' Plain items are case-insensitive substring tests, so the item '12' matches
                    ' both '12' and '312'.
                    groupHit = cell.IndexOf(it, StringComparison.OrdinalIgnoreCase) >= 0
                End If
                ' The first hit ends its group. The first group without a hit ends the whole check
                ' with False.
                If groupHit Then Exit For
            Next
            If Not groupHit Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' 'true' in any case gives True. A number whose absolute value exceeds 0.000001 gives True, so
    ''' '0.5' is True and '0.0000001' is False. Every other text gives False.
    ''' </summary>
    Private Function BizEvalToBool(r As String) As Boolean
        If r Is Nothing Then Return False
        Dim t As String = r.Trim().ToLowerInvariant()
        If t = "true" Then Return True
        If t = "false" OrElse t = "" Then Return False
        Dim dn As Double = 0
        If Double.TryParse(t, dn) Then Return Math.Abs(dn) > 0.000001
        Return False
    End Function


    ''' <summary>
    ''' Uses the same first-match rule as ParseBizRangeParam: only the first line with this keyword
    ''' counts.
    ''' </summary>
    Private Function ParseBizAppendParam() As Boolean
        '解析统一参数段"累加模式"（默认不累加→输出区替换）：含"累加"=True
        For Each line As String In txtBizIn.Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf)
            Dim s As String = If(line, "").Trim()
            If s = "" Then Continue For
            Dim sp As Int32 = s.IndexOf("："c)
            If sp < 0 Then sp = s.IndexOf(":"c)
            If sp <= 0 Then Continue For
            If s.Substring(0, sp).Trim().Contains("累加模式") Then Return BizCleanCycleTail(s.Substring(sp + 1)).Contains("累加")
        Next
        Return False
    End Function


    Private Sub Biz_GetDecQueryList(Optional useEmbed As Boolean = False)
        '获取报关查询列表（纯外调）；支持"获取范围"选全量（一次取全分页拼接）
        If useEmbed AndAlso Not BizEmbedGate() Then Return
        ' The range flag is read before branching, so both paths use the same choice.
        Dim _all As Boolean = ParseBizRangeParam()
        SetBizStatus("正在获取报关查询列表" & If(_all, "（全量：自动翻页拼接所有分页）", "") & "…", False)
        If useEmbed Then
            RunEmbedBackground(Sub() BizEmbedGetQueryList(_all))
            Return
        End If
        Dim dic = BusinessRunner.SwGetQueryList(False, _all)   '返回结果回到本层，解析+填表在业务层
        ' The grid is touched only after CheckCdpDicStatus accepts the dictionary.
        If Not CheckCdpDicStatus(dic, "报关查询列表", useEmbed) Then Return
        OutQueryListFill(dic)
    End Sub


    Private Sub OutQueryListFill(dic As VelreDex.DictionaryCOM.DictionaryCOM)
        '报关查询列表结果→输出区（2D rows + 固定表头；先筛选、整列加密处理后填表）
        '累加模式：同类型累加，不同类型替换；未选累加=替换

        Dim rowsObj = dic("rows")
        ' A missing or non-array rows value leaves the output grid untouched.
        If Not TypeOf rowsObj Is Array Then SetBizStatus("未取得列表数据", True) : Return   '非数组容错
        Dim arrRows As Array = CType(rowsObj, Array)

        Dim accm As Boolean = ParseBizAppendParam()   '累加模式
        Dim lfStat As String = ""   '列表筛选统计（仅筛选时有值）
        ' Filter column names resolve against the fixed _queryListHeaders, not against the current
        ' grid titles.
        Dim flt = OutFilterListRows(arrRows, _queryListHeaders, lfStat)
        If flt Is Nothing Then Return   '筛选参数有误/0行命中→不输出，已日志/提示报错
        arrRows = flt
        arrRows = OutMaskEncryptColumn(arrRows, _queryListHeaders)   '整列加密页面不见的列改空串
        OutFill2D(arrRows, _queryListHeaders, "查询列表", accm)
        ' total is read after OutFill2D, so in append mode it includes rows that were already
        ' there.
        Dim total As Int32 = _outRows.Count
        Dim shown As String = ""   '列表实取行数
        ' A missing count leaves shown empty. The 'actually fetched' note appears only when count
        ' is present and differs from total.
        Try : shown = dic("count") : Catch : End Try
        Log("[业务] 报关查询列表已获取（输出区" & If(accm, "累计 ", "替换为 ") & total & " 行）" & If(lfStat <> "", "｜" & lfStat, ""), True)
        SetBizStatus("报关查询列表已获取" & If(shown = "" OrElse shown = total.ToString(), "", "（列表实取 " & shown & " 行）") & "，输出区" & If(accm, "累计 " & total & " 行（同类型自动累加）", "替换为 " & total & " 行") & If(lfStat <> "", "，" & lfStat, "") & "（可勾选行后批量导出）", False)
    End Sub


    Private Sub Biz_GetDecDataUnified(Optional useEmbed As Boolean = False)
        '统一入口：按"获取内容"参数（含表头/表体，其余或留空=合并数据）分发到 表头/表体/合并
        If useEmbed AndAlso Not BizEmbedGate() Then Return
        ' Keys are tested in order, so a value containing both 表头 and 表体 selects the header. Empty
        ' or other text keeps the merged default.
        Dim what As String = "合并数据"
        Dim pNo As String = ""
        ' Any exception while reading parameters is swallowed and keeps the merged default with no
        ' number list.
        Try
            Dim d0 As Dictionary(Of String, String) = BizParamDict(Nothing)
            Dim content As String = BizParamGet(d0, "获取内容", BizParamGet(d0, "导入内容", ""))   '兼容旧键"导入内容"
            If content.Contains("表头") Then
                what = "表头"
            ElseIf content.Contains("表体") Then
                what = "表体"
            ElseIf content <> "" Then
                what = "合并数据"
            End If
            '编号清单入参：单编号/逗号分隔清单
            pNo = BizParamGet(d0, "编号清单", "")
            ' Only when no number-list key is given is a bare value used as the list.
            If pNo = "" Then pNo = BizParamGet(d0, "裸值", "")   '兼容裸文本入参
        Catch
        End Try
        Log("[业务] 获取报关单数据·获取内容=" & what, True)
        ' Each choice passes its own data key and title array, which DecFetchOne then uses for
        ' checking and filling.
        Select Case what
            Case "表头" : Biz_GetDecData("header2D", _decHeaderTitles, "报关单表头", "表头", useEmbed, pNo)
            Case "表体" : Biz_GetDecData("body2D", _decBodyTitles, "报关单表体", "表体", useEmbed, pNo)
            Case Else : Biz_GetDecData("merge2D", _decMergeTitles, "报关单合并", "合并数据", useEmbed, pNo)
        End Select
    End Sub


    Private Sub Biz_GetDecData(dataKey As String, titles As String(), what As String, shortName As String, Optional useEmbed As Boolean = False, Optional paramOverride As String = Nothing)
        '获取报关单·表头/表体/合并：小批量逐票入表（上限100票，超出请改用批量导出）
        '入参优先用 paramOverride，否则取功能参数；单编号/无编号=按当前详情页提取；多编号=逐票提取，失败票跳过并在批末汇总
        Dim whatIn As String = If(paramOverride IsNot Nothing, paramOverride, GetBizInput())
        Dim noText As String = StripParamTitle(whatIn, "编号清单")
        Dim parseStatus As String = ""
        Dim nos As New List(Of String)()
        If Not (noText Is Nothing OrElse noText.Trim() = "") Then
            nos = BusinessRunner.SwParseDecNoList(noText, parseStatus)
            ' The limit is checked before the busy flag, so a rejected request never takes the
            ' flag.
            If nos.Count > 100 Then
                Dim bye As String = "编号展开 " & nos.Count & " 票，超出小批量上限 100——请改用【批量导出报关单】（导出+填表一体的批量模式）"
                Log("[业务] " & bye, True)
                SetBizStatus("编号超 100 票：本功能限小批量，请改用批量导出", True)
                Return
            End If
            If nos.Count = 0 Then   '填了非空值但无效：提示后按当前页面提取
                Dim warn As String = If(parseStatus <> "", "功能参数不是有效编号清单（" & parseStatus & "），已按当前页面提取", "功能参数不是有效编号清单，已按当前页面提取")
                Log("[业务] " & warn, True)
                SetBizStatus(warn, False)
            End If
        End If
        ' The flag is checked and set on the calling thread and cleared in Finally, so every
        ' return inside the Try releases it, including the authorisation abort.
        If _decFetchBusy Then SetBizStatus("上一批提取还在进行中，请稍候再执行", True) : Return
        _decFetchBusy = True
        Try
            ' Zero or one number takes the single path, where an empty number means the current
            ' detail page.
            If Not (nos.Count > 1) Then
                Dim only As String = If(nos.Count = 1, nos(0), "")
                SetBizStatus(If(only = "", "正在提取当前详情页" & shortName & "…", "正在进入 [" & only & "] 详情页提取" & shortName & "…"), False)
                DecFetchOne(only, dataKey, titles, what, useEmbed, False)
                Return
            End If
            Dim bad As New List(Of String), okN As Int32 = 0   '多编号清单循环，逐票累加，失败票不拦继续，批完报失败全部票号
            For idx As Int32 = 0 To nos.Count - 1
                Dim no As String = nos(idx)
                SetBizStatus("正在提取" & shortName & "（" & (idx + 1) & "/" & nos.Count & "）：[" & no & "] 进详情提取中…", False)
                Dim r As String = DecFetchOne(no, dataKey, titles, what, useEmbed, True)   '批量静默
                If r = "ok" Then
                    okN += 1
                Else
                    bad.Add(no)
                    Log("[业务] 提取失败（" & no & "）：" & r & "——已跳过继续下一票", True)
                    ' A failure text containing 授权 stops the whole batch and skips the end
                    ' summary.
                    If r.Contains("授权") Then SetBizStatus("授权未通过：本功能需授权使用，请联系软件提供方获取授权（整批终止）", True) : Return
                End If
            Next
            ' The success count and the number of grid rows are reported separately, because one
            ' declaration can add several rows.
            If bad.Count = 0 Then
                SetBizStatus(shortName & "小批量提取完成：" & okN & " 票全部成功，输出区累计 " & _outRows.Count & " 行", False)
            Else
                Dim tip As String = shortName & "小批量提取完成：成功 " & okN & " 票 / 失败 " & bad.Count & " 票（" & String.Join("、", bad) & "）——失败票可重跑补齐"
                BizOut(tip)
                Log("[业务] " & tip, True)
                SetBizStatus("小批量提取有失败票（详见输出区），成功票已累加", True)
            End If
        Finally
            _decFetchBusy = False
        End Try
    End Sub

    Private Function DecFetchOne(no As String, dataKey As String, titles As String(), what As String, useEmbed As Boolean, quiet As Boolean) As String
        '单票提取+入表；返"ok"或失败原因
        Dim mCur As Int32 = If(_outBizType = what, _outRows.Count, 0)   '输出区同类型已有行数，否则 0
        Dim pre0 As Int32 = 0   '输出区同类型已有的不同业务号数（第2列去重计数）
        Dim seenNos As New HashSet(Of String)()
        ' For example, 5 rows of the same type whose second column holds A, A and B give mCur 5
        ' and pre0 2, and both are passed to the fetch call.
        If _outBizType = what Then
            For Each row In _outRows
                If row IsNot Nothing AndAlso row.Length > 1 Then
                    Dim rowNo As String = If(CObj(row(1)) Is Nothing, "", row(1).ToString().Trim())
                    If rowNo <> "" Then seenNos.Add(rowNo)
                End If
            Next
            pre0 = seenNos.Count
        End If
        Dim fetched As VelreDex.DictionaryCOM.DictionaryCOM
        ' r starts as 'ok', and the embedded path overwrites it from inside the lambda.
        Dim r As String = "ok"
        If useEmbed Then
            RunEmbedBackground(Sub() r = BizEmbedFetchSwDec(no, pre0, mCur, dataKey, titles, what, quiet))
        Else
            ' Here the single-number call waits for the fetched dictionary, then DecCheckAndFill
            ' turns it into the result text.
            fetched = BusinessRunner.SwExportSingleDeclarationRenumbered(no, pre0, mCur, False, quiet)   '按票逐次入表
            r = DecCheckAndFill(fetched, dataKey, titles, what, quiet, False)   '校验结果后令牌填表/输出区累加
        End If
        Return r
    End Function


End Class
