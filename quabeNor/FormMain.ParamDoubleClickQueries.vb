' Handles the parameter lines in the business input box, which take the form name：value with a
' full-width or ASCII colon and may end in a cycle tail that lists ring labels. A double-click on
' such a line switches or rotates its value. Other methods read the same lines back and run the
' customs declaration and checklist queries. DecQueryParseParams turns the box's lines into query
' fields for Biz_DecQueryExecute, and Biz_InvtQueryExecute can write a page-supplied code back
' through BizInvtBackfillTradeCode. Each rewrite saves the first visible line before assigning
' Lines and scrolls by that count afterwards, so the view stays where the user left it.
Imports System.Text.RegularExpressions

Partial Public Class FormMain
    Inherits Form

    ' 日期组轮换的保底字段名（行尾无轮换项时使用）

    Private Sub TxtBizIn_MouseDoubleClick(sender As Object, e As MouseEventArgs)
        ' 双击参数行(名称：值) → 按参数名切换/轮换值，光标所在行和滚动位置不动
        Dim biz As String = ""
        ' SelectedItem may be null, which leaves biz empty. The Try block also swallows a failing
        ' ToString. In both cases the empty name fails the whitelist below and the handler exits.
        If lbBiz.SelectedItem IsNot Nothing Then
            Try : biz = lbBiz.SelectedItem.ToString() : Catch : End Try
        End If
        ' Only the business names listed here react to a double-click. Any other selection,
        ' including none, leaves the text untouched.
        If biz <> "报关数据查询" AndAlso biz <> "内嵌浏览器-报关数据查询" AndAlso
           biz <> "导入报关单数据" AndAlso biz <> "内嵌浏览器-导入报关单数据" AndAlso
           biz <> "获取报关单数据" AndAlso biz <> "内嵌浏览器-获取报关单数据" AndAlso
           biz <> "获取报关查询列表" AndAlso biz <> "内嵌浏览器-获取报关查询列表" AndAlso
           biz <> "获取核注清单查询列表" AndAlso biz <> "登录单一窗口" AndAlso
           biz <> "批量导出报关单" AndAlso biz <> "批量导出核注清单" AndAlso biz <> "内嵌浏览器-批量导出报关单" AndAlso
           biz <> "核注数据查询" AndAlso
           biz <> "遍历查询提取" AndAlso biz <> "内嵌浏览器-遍历查询提取" AndAlso
           biz <> "导入转关单数据" AndAlso biz <> "内嵌浏览器-导入转关单数据" AndAlso
           biz <> "转关单模版上传" AndAlso biz <> "内嵌浏览器-转关单模版上传" AndAlso biz <> "导入核注清单数据" AndAlso biz <> "报关单逻辑检查" AndAlso
           biz <> "下载报关单" Then Exit Sub
        ' The caret line, not the mouse point, picks the target line. The double-click has already
        ' moved SelectionStart into the clicked word.
        Dim lineIdx As Integer = txtBizIn.GetLineFromCharIndex(txtBizIn.SelectionStart)
        Dim lines() As String = txtBizIn.Lines
        If lineIdx < 0 OrElse lineIdx >= lines.Length Then Exit Sub
        Dim lineText As String = lines(lineIdx).Trim()
        If lineText = "" Then Exit Sub  ' 空行不变形
        Dim paramName As String = lineText
        Dim paramVal As String = ""
        ' The full-width colon is searched first and the ASCII colon second. A line without a
        ' colon becomes a bare name with an empty value, so only name-based branches can still
        ' match it.
        Dim pColon As Integer = lineText.IndexOf("："c)
        If pColon < 0 Then pColon = lineText.IndexOf(":"c)
        If pColon >= 0 Then
            paramName = lineText.Substring(0, pColon).Trim()
            paramVal = lineText.Substring(pColon + 1).Trim()
        End If
        ' 行尾轮换修饰：取出轮换项，并从值中剥离，写回时原样补回
        Dim lineTail As String = BizCycleTailText(paramVal)
        Dim cycleRing() As String = Nothing
        If lineTail <> "" Then
            cycleRing = BizCycleRingItems(lineTail)
            paramVal = BizCleanCycleTail(paramVal)
        End If
        ' 有轮换项的行按轮换项循环，Ctrl 反向；其余按参数名切换
        If lineTail <> "" AndAlso Not paramName.Contains("导入内容") AndAlso
           Not paramName.Contains("查询区间") AndAlso Not paramName.Contains("日期区间") Then
            Dim curIndex As Integer = -1
            For ri As Integer = 0 To cycleRing.Length - 1
                ' Each ring item's label is the text before '='. The label "空" stands for an empty
                ' value, so an empty value matches it.
                Dim ringLabel As String = cycleRing(ri).Split("="c)(0).Trim()
                If (If(ringLabel = "空", "", ringLabel)) = paramVal Then
                    curIndex = ri
                    Exit For
                End If
            Next
            ' Holding Ctrl during the double-click reverses the direction.
            Dim stepSign As Integer = If((Control.ModifierKeys And Keys.Control) <> 0, -1, 1)
            ' The index wraps around the ring. With 3 items, going forward from index 2 gives
            ' (2+1+3) mod 3 = 0, and going back from 0 gives (0-1+3) mod 3 = 2. A value not in the
            ' ring jumps to the first item, or to the last item when Ctrl is held.
            Dim nextLab As String = cycleRing((If(curIndex < 0, (If(stepSign < 0, cycleRing.Length - 1, 0)), (curIndex + stepSign + cycleRing.Length) Mod cycleRing.Length))).Split("="c)(0).Trim()
            paramVal = If(nextLab = "空", "", nextLab)
        ElseIf biz.Contains("遍历查询提取") AndAlso paramName.Contains("进出口标志") Then
            ' 空 → 进口 → 出口 → 空
            paramVal = If(paramVal = "", "进口", (If(paramVal = "进口", "出口", "")))
        ElseIf biz.Contains("遍历查询提取") AndAlso paramName.Contains("是否结关") Then
            ' 空 → 是 → 否 → 空
            paramVal = If(paramVal = "", "是", (If(paramVal = "是", "否", "")))
        ElseIf paramName.Contains("间隔月数") Then
            ' An unrecognized value restarts at "1", and "12" wraps back to "1".
            Dim ms() As String = {"1", "3", "6", "12"}
            Dim mi As Integer = Array.IndexOf(ms, paramVal)
            paramVal = ms(If(mi < 0, 0, (mi + 1) Mod ms.Length))
        ElseIf paramName.Contains("去重") Then
            paramVal = If(paramVal = "是", "否", "是")
        ElseIf paramName.Contains("报关单类型") Then
            Dim dts() As String = {"一般报关单", "备案清单"}
            ' Only an exact first entry flips to the second. Any other value, including empty,
            ' becomes the first entry.
            paramVal = dts(If(paramVal = dts(0), 1, 0))
        ElseIf paramName.Contains("进出口标志") Then
            paramVal = If(paramVal = "进口", "出口", "进口")
        ElseIf paramName.Contains("是否结关") Then
            paramVal = If(paramVal = "是", "否", "是")
        ElseIf paramName.Contains("企业类别") Then
            Dim cats() As String = {"报关申报单位", "报关收发货人"}
            paramVal = cats(If(paramVal = cats(0), 1, 0))
        ElseIf paramName.Contains("获取内容") Then
            Dim cs() As String = {"表头", "表体", "合并数据"}
            Dim ci As Integer = Array.IndexOf(cs, paramVal)
            paramVal = cs(If(ci < 0, 0, (ci + 1) Mod cs.Length))
        ElseIf paramName.Contains("获取范围") Then
            ' A Contains test lets decorated values such as "全量导出" still toggle.
            paramVal = If(paramVal.Contains("全量"), "当前页", "全量")
        ElseIf paramName.Contains("筛选方式") Then
            ' 黑/白名单筛选模式：空 → 排除 → 保留
            Dim fs() As String = {"", "排除", "保留"}
            ' Because "" is at index 0, an unrecognized value falls back to the empty state.
            Dim fi As Integer = Array.IndexOf(fs, paramVal)
            paramVal = fs(If(fi < 0, 0, (fi + 1) Mod fs.Length))
        ElseIf paramName.Contains("累加模式") Then
            paramVal = If(paramVal.Contains("累加"), "替换", "累加")
        ElseIf paramName.Contains("导入内容") Then
            ' 双击"导入内容"循环：表头 → 表体 → 全部 → 表头
            Dim cs() As String = {"表头", "表体", "全部"}
            ' Unknown values restart at 表头. This branch rewrites the whole text instead of one
            ' line, which is why it exits on its own.
            Dim ci As Integer = Array.IndexOf(cs, paramVal)
            paramVal = cs(If(ci < 0, 0, (ci + 1) Mod cs.Length))
            ' 去掉核注表体参数行，其余行照常保留
            Dim specialParams As String() = {"料号前段", "料号起始值", "报关单商品序号", "危化品标志", "进出口"}
            Dim keepList2 As New List(Of String)
            For Each ln As String In lines
                Dim lt As String = ln.Trim()
                Dim ld2 As Integer = lt.IndexOf("："c)
                If ld2 < 0 Then ld2 = lt.IndexOf(":"c)
                ' Lines with no colon, or with the colon in the first position, get an empty name
                ' and are always kept.
                Dim lt2 As String = If(ld2 > 0, lt.Substring(0, ld2).Trim(), "")
                Dim del2 As Boolean = False
                For Each sp As String In specialParams
                    If lt2 = sp Then del2 = True
                Next
                If Not del2 Then keepList2.Add(ln)
            Next
            lines = keepList2.ToArray()
            ' The first visible line is read before the text is replaced.
            Dim firstLine As Integer = CInt(EmSendMessage(txtBizIn.Handle, EM_GETFIRSTVISIBLELINE, 0, 0))  ' 垂直滚动位置
            ' Removing lines shifts the indices, so the target line is found again by its 导入内容
            ' prefix. The caret line index is used only if no such line remains.
            Dim naIdx As Integer = lineIdx
            For du As Integer = 0 To lines.Length - 1
                If lines(du).Trim().StartsWith("导入内容") Then naIdx = du : Exit For
            Next
            lines(naIdx) = paramName & "：" & paramVal & lineTail
            txtBizIn.Lines = lines : EmSendMessage(txtBizIn.Handle, EM_LINESCROLL, 0, firstLine)
            SetBizStatus("已切换：" & paramName & " → " & paramVal & If(paramVal = "核注表体", "（已列出核注表体参数）", "（已恢复报关单参数）"), False) : Exit Sub
        ElseIf paramName.Contains("导入模式") Then
            ' Any value mentioning 核注清单 switches to 报关单合并. Everything else, including empty,
            ' switches to 核注清单合并.
            paramVal = If(paramVal.Contains("核注清单"), "报关单合并", "核注清单合并")
        ElseIf paramName.Contains("表体模式") Then
            paramVal = If(paramVal = "追加", "重载", "追加")
        ElseIf paramName.Contains("填表模式") Then
            ' 填表模式循环：批量填表 → 缓存填表 → 逐票填表 → 输出区表头 → 输出区表体 → 输出区合并
            Dim fms() As String = {"批量填表", "缓存填表", "逐票填表", "输出区表头", "输出区表体", "输出区合并"}
            Dim fi As Integer = Array.IndexOf(fms, paramVal)
            ' An unknown mode restarts at 批量填表, and 输出区合并 wraps back to the first entry.
            paramVal = fms(If(fi < 0, 0, (fi + 1) Mod fms.Length))
        ElseIf paramName.Contains("保存格式") Then
            ' 导入转关单数据·保存格式 二项切换
            paramVal = If(paramVal.Contains("JSON") OrElse paramVal.Contains("json"), "Excel表格", "JSON文件")
        ElseIf paramName.Contains("报关单商品序号") Then
            ' Any value containing 是, 1 or 开 counts as on and becomes 否. Everything else becomes
            ' 是.
            paramVal = If(paramVal.Contains("是") OrElse paramVal.Contains("1") OrElse paramVal.Contains("开"), "否", "是")
        ElseIf paramName.Contains("危化品标志") Then
            ' 空 → 是 → 否 → 空 三态循环
            paramVal = If(paramVal = "", "是", (If(paramVal = "是", "否", "")))
        ElseIf paramName.Contains("企业类型") Then
            paramVal = If(paramVal.Contains("经营"), "申报单位", "经营单位")
        ElseIf paramName.Contains("日期组") Then
            paramVal = If(paramVal.Contains("申报"), "录入日期", "申报日期")
        ElseIf paramName.Contains("查询区间") Then
            ' 常用语循环：今天 → 昨天 → 本周 → 本月 → 默认区间，Ctrl 反向
            Dim rangeWords() As String = {"今天", "昨天", "本周", "本月", "默认"}
            Dim rangeStep As Integer = If((Control.ModifierKeys And Keys.Control) <> 0, -1, 1)
            ' Only the first space-separated word is compared, so "本月 20260301-20260331" is still
            ' recognized as 本月.
            Dim rangeIdx As Integer = Array.IndexOf(rangeWords, paramVal.Split(" "c)(0).Trim())
            Dim nextRange As String = rangeWords((If(rangeIdx < 0, (If(rangeStep < 0, rangeWords.Length - 1, 0)), (rangeIdx + rangeStep + rangeWords.Length) Mod rangeWords.Length)))
            ' 默认 is written out as a 90-day window ending today. For example, if today is
            ' 2026-03-15 the value becomes "默认 20251215-20260315". The other words are expanded by
            ' DecQueryDateWordNow.
            If nextRange = "默认" Then
                paramVal = "默认 " & Date.Today.AddDays(-90).ToString("yyyyMMdd") & "-" & Date.Today.ToString("yyyyMMdd")
            Else
                paramVal = DecQueryDateWordNow(nextRange)
            End If
        ElseIf paramName.Contains("通道") Then
            ' An ordinal search for 内嵌 decides the current channel. Anything without it switches
            ' to the embedded browser.
            paramVal = If(paramVal.IndexOf("内嵌", StringComparison.Ordinal) >= 0, "Chrome", "内嵌浏览器")
        ElseIf paramName.Contains("进出口") Then
            ' This branch sits after 进出口标志, so only other import/export names reach it. A value
            ' containing 出 or E flips to 进口, and anything else becomes 出口.
            paramVal = If(paramVal.Contains("出") OrElse paramVal.Contains("E"), "进口", "出口")
        ElseIf paramName.Contains("日期") AndAlso Not paramName.Contains("预计抵运") Then
            ' 日期行：值为常用语，按行尾轮换项（无则用保底清单）循环，Ctrl 反向
            Dim dategroup As String() = DecQueryDateRing
            ' Labels from the line's own ring replace the fallback list. Blank labels are skipped,
            ' and if none remain the fallback list is kept.
            If cycleRing IsNot Nothing AndAlso cycleRing.Length > 0 Then
                Dim names As New List(Of String)
                For Each ln As String In cycleRing
                    Dim nm As String = ln.Split("="c)(0).Trim()
                    If nm <> "" Then names.Add(nm)
                Next
                If names.Count > 0 Then dategroup = names.ToArray()
            End If
            ' Only the leading word is matched, so the appended digits and any next/prev marker do
            ' not prevent a match.
            Dim rawField As String = paramVal.Split(" "c)(0).Trim()
            Dim fi As Integer = -1
            For fj As Integer = 0 To dategroup.Length - 1
                If rawField = dategroup(fj) Then
                    fi = fj
                    Exit For
                End If
            Next
            Dim stepSign As Integer = If((Control.ModifierKeys And Keys.Control) <> 0, -1, 1)
            ' This uses the same wrap-around step as the ring branch. An unmatched word starts at
            ' the first entry, or at the last when Ctrl is held.
            Dim nextWord As String = dategroup(If(fi < 0, (If(stepSign < 0, dategroup.Length - 1, 0)), (fi + stepSign + dategroup.Length) Mod dategroup.Length))
            Dim firstLine As Integer = CInt(EmSendMessage(txtBizIn.Handle, EM_GETFIRSTVISIBLELINE, 0, 0))  ' 垂直滚动位置
            ' The marker is detected case-insensitively but is written back in lowercase with a
            ' leading space.
            Dim nav2 As String = If(paramVal.ToLower().Contains("next"), " next", If(paramVal.ToLower().Contains("prev"), " prev", ""))  ' 保留 next/prev 滚动标记
            ' The new word is stored expanded, with its current digits, so the digits follow the
            ' word. This avoids the word-versus-digits mismatch that DecQueryParseParams reports.
            lines(lineIdx) = paramName & "：" & DecQueryDateWordNow(nextWord) & nav2 & lineTail
            txtBizIn.Lines = lines
            EmSendMessage(txtBizIn.Handle, EM_LINESCROLL, 0, firstLine)  ' 复位视图
            Dim ds2, de2 As Date
            ' The word is expanded a second time only so the status bar can show the resolved
            ' dates.
            DecQueryExpandDateWord(nextWord, ds2, de2)
            SetBizStatus("已切换：" & paramName & " → " & nextWord & "（" & ds2.ToString("yyyy-MM-dd") & " 至 " & de2.ToString("yyyy-MM-dd") & "）", False)
            Exit Sub
        Else
            ' Lines whose names match no branch are left unchanged and produce no status message.
            Exit Sub
        End If
        ' This is the shared write-back for every branch that reaches this point. The rebuilt line
        ' always uses the full-width colon, so an ASCII colon is normalized here.
        Dim vFirstLine As Integer = CInt(EmSendMessage(txtBizIn.Handle, EM_GETFIRSTVISIBLELINE, 0, 0))  ' 垂直滚动位置
        lines(lineIdx) = paramName & "：" & paramVal & lineTail
        txtBizIn.Lines = lines
        EmSendMessage(txtBizIn.Handle, EM_LINESCROLL, 0, vFirstLine)
        ' For the transit-document businesses only, the new value is also passed to
        ' TransitTestModeSync.
        If biz = "导入转关单数据" OrElse biz = "内嵌浏览器-导入转关单数据" Then
            TransitTestModeSync(paramName, paramVal)   ' 切测试模式行时同步
        End If
        SetBizStatus("已切换：" & paramName & " → " & If(paramVal = "", "（空）", paramVal), False)
    End Sub

    ''' <summary>
    ''' Reads every non-empty line and routes values by name. A later matching line overwrites an
    ''' earlier one. dateNav is not reset here, so callers must pass it in empty. The function
    ''' returns False only when the date text cannot be understood or when no date is present at
    ''' all.
    ''' </summary>
    Private Function DecQueryParseParams(ByRef declType As String, ByRef ieFlag As String, ByRef closedFlag As String, ByRef etpsCategory As String, ByRef dateStart As String, ByRef dateEnd As String, ByRef dateWord As String, Optional ByRef dateNav As String = "") As Boolean
        declType = ""
        ieFlag = ""
        closedFlag = ""
        etpsCategory = ""
        dateStart = ""
        dateEnd = ""
        dateWord = ""
        Dim lines() As String = txtBizIn.Lines
        Dim dateRaw As String = ""
        For idx As Integer = 0 To lines.Length - 1
            Dim lineText As String = lines(idx).Trim()
            If lineText = "" Then
                Continue For
            End If
            Dim key As String = lineText
            Dim val As String = ""
            Dim pos As Integer = lineText.IndexOf("："c)
            If pos < 0 Then pos = lineText.IndexOf(":"c)
            If pos >= 0 Then
                key = lineText.Substring(0, pos).Trim()
                ' The value keeps its cycle tail stripped, so ring labels never reach the query
                ' fields.
                val = BizCleanCycleTail(lineText.Substring(pos + 1))
            End If
            ' Branch order matters. A name that contains both a field keyword and 日期 is caught by
            ' the earlier field branch.
            If key.Contains("报关单类型") Then
                declType = val
            ElseIf key.Contains("进出口标志") Then
                ieFlag = val
            ElseIf key.Contains("是否结关") Then
                closedFlag = val
            ElseIf key.Contains("企业类别") Then
                etpsCategory = val
            ElseIf key.Contains("日期") Then
                dateRaw = val
                ' The first next/prev marker is cut out of the text. For example, "本月 next" gives
                ' dateNav "next" and dateRaw "本月".
                Dim navMatch As Match = Regex.Match(dateRaw, "(?i)(next|prev)")
                If navMatch.Success Then
                    dateNav = navMatch.Groups(1).Value.ToLower()
                    dateRaw = (dateRaw.Substring(0, navMatch.Index) & " " & dateRaw.Substring(navMatch.Index + navMatch.Length)).Trim()
                End If
                ' This handles a two-line form in which the date line holds one 8-digit date and
                ' the following line holds the end date.
                If Regex.IsMatch(dateRaw, "^\d{8}$") AndAlso idx + 1 < lines.Length AndAlso Regex.IsMatch(lines(idx + 1).Trim(), "^\d{8}$") Then
                    dateStart = dateRaw
                    dateEnd = lines(idx + 1).Trim()
                End If
            End If
        Next
        Dim wordStart, wordEnd As Date
        Dim parsedStart, parsedEnd As Date
        ' A bare marker with no word leaves the range empty. The execute step works it out later
        ' by scrolling.
        If dateNav <> "" AndAlso dateRaw = "" Then
            ' 只有 next/prev：区间由执行时滚动推算
        ElseIf dateStart = "" AndAlso dateRaw <> "" Then
            ' The word is optional. "本月 20260301-20260331" gives word 本月, start 20260301 and end
            ' 20260331. "20260301-20260331" matches with group 1 absent, and -, ~ or ～ can
            ' separate the dates.
            Dim wordRange As Match = Regex.Match(dateRaw, "^(\S+)?\s*(\d{8})\s*[-~～]\s*(\d{8})")
            If wordRange.Success Then
                dateStart = wordRange.Groups(2).Value
                dateEnd = wordRange.Groups(3).Value
                If wordRange.Groups(1).Success Then dateWord = wordRange.Groups(1).Value.Trim()
                If dateWord <> "" Then
                    If DecQueryExpandDateWord(dateWord, wordStart, wordEnd) Then
                        Dim wordStartText As String = wordStart.ToString("yyyyMMdd")
                        Dim wordEndText As String = wordEnd.ToString("yyyyMMdd")
                        ' The digits always win. A disagreeing word only produces a hint, and the
                        ' function still returns True.
                        If wordStartText <> dateStart OrElse wordEndText <> dateEnd Then SetBizStatus("提示：常用语【" & dateWord & "】与数字区间不一致，本次按数字区间 " & dateStart & "-" & dateEnd & " 执行（双击换词会联动重算数字）", False)
                    End If
                End If
            Else
                Dim plainRange As Match = Regex.Match(dateRaw, "^(\d{8})\s*[-~～]\s*(\d{8})$")
                If plainRange.Success Then
                    dateStart = plainRange.Groups(1).Value
                    dateEnd = plainRange.Groups(2).Value
                Else
                    dateWord = dateRaw
                    ' A word alone must expand to a range. Otherwise the raw text is reported and
                    ' parsing fails.
                    If Not DecQueryExpandDateWord(dateWord, parsedStart, parsedEnd) Then
                        SetBizStatus("日期区间无法识别：" & dateRaw & "（支持常用语 本月/上月/半年/今年/最近7天，可加 next/prev 滚动，或 20261001-20261031）", True)
                        Return False
                    End If
                    dateStart = parsedStart.ToString("yyyyMMdd")
                    dateEnd = parsedEnd.ToString("yyyyMMdd")
                End If
            End If
        ElseIf dateStart = "" AndAlso dateRaw = "" Then
            ' No date line and no two-line range means the parameters were never filled in, so the
            ' function stops here.
            SetBizStatus("参数为空——请在功能列表重新选中【报关数据查询】以预填默认参数（五行：报关单类型/进出口标志/是否结关/企业类别/日期区间）", True)
            Return False
        End If
        ' With a marker present, the explicit digits are dropped so that navigation decides the
        ' range.
        If dateNav <> "" Then
            dateStart = ""
            dateEnd = ""
        End If
        Return True
    End Function

    ''' <summary>
    ''' The embedded path hands the raw fields, including the marker, to a background run. The
    ''' direct path resolves navigation itself before calling BusinessRunner.
    ''' </summary>
    Private Sub Biz_DecQueryExecute(Optional useEmbed As Boolean = False)
        ' The embedded path stops silently if BizEmbedGate refuses.
        If useEmbed AndAlso Not BizEmbedGate() Then Return
        Dim declType As String = ""
        Dim ieFlag As String = ""
        Dim closedFlag As String = ""
        Dim etpsCategory As String = ""
        Dim dateStart As String = ""
        Dim dateEnd As String = ""
        Dim dateWord As String = ""
        Dim dateNav As String = ""
        If Not DecQueryParseParams(declType, ieFlag, closedFlag, etpsCategory, dateStart, dateEnd, dateWord, dateNav) Then Return
        Dim startText, endText, navNote, rangeText, result As String
        Dim navStart, navEnd As Date
        If useEmbed Then
            SetBizStatus("内嵌浏览器正在填写查询条件并执行查询…", False)
            RunEmbedBackground(Sub() DecQueryEmbedRun(declType, ieFlag, closedFlag, etpsCategory, dateStart, dateEnd, dateWord, dateNav))
        Else
            startText = dateStart
            endText = dateEnd
            navNote = ""
            If dateNav <> "" Then
                Dim navLabel As String = ""
                Dim navResult As String = DecQueryResolveNav(False, dateWord, dateNav, navStart, navEnd, navLabel)
                ' A navigation result not starting with "ok" becomes the displayed outcome, and no
                ' query is run.
                If Not navResult.StartsWith("ok") Then
                    DecQueryResultFill(navResult, dateNav & " 滚动")
                    Return
                End If
                startText = navStart.ToString("yyyyMMdd")
                endText = navEnd.ToString("yyyyMMdd")
                ' DecQueryApplyNav is given the resolved word, marker, label and dates before the
                ' query runs.
                DecQueryApplyNav(dateWord, dateNav, navLabel, navStart, navEnd)
                navNote = dateNav & " → " & startText & "-" & endText & "；"
            End If
            ' For example, with next, word 本月 and a resolved range of 20260401-20260430, the text
            ' reads "next → 20260401-20260430；本月 20260401-20260430".
            rangeText = navNote & If(dateWord <> "", dateWord & " ", "") & startText & "-" & endText
            SetBizStatus("正在填写查询条件并执行查询（" & rangeText & "）…", False)
            result = BusinessRunner.SwDecQueryExecute(declType, ieFlag, closedFlag, etpsCategory, startText, endText, False, False)
            DecQueryResultFill(result, rangeText)
        End If
    End Sub

    Private Sub Biz_InvtQueryExecute()
        ' These defaults apply to anything InvtQueryParseParams leaves unchanged.
        Dim invtScope As String = "全部"
        Dim tradeCode As String = ""
        Dim ieFlag As String = "进口"
        Dim invtNo As String = ""
        Dim entryNo As String = ""
        Dim etpsRole As String = "申报单位"
        Dim pageCount As Integer = 1
        Dim dateWord As String = ""
        If Not InvtQueryParseParams(invtScope, tradeCode, ieFlag, invtNo, entryNo, etpsRole, pageCount, dateWord) Then Return
        Dim dateStart As String = ""
        Dim dateEnd As String = ""
        Dim rangeText, result As String
        Dim today, wordStart, wordEnd As Date
        ' An empty word or 默认 means the last 90 days up to today.
        If dateWord = "默认" OrElse dateWord = "" Then
            today = Date.Today
            dateStart = today.AddDays(-90).ToString("yyyyMMdd")
            dateEnd = today.ToString("yyyyMMdd")
        ElseIf dateWord <> "" Then
            If DecQueryExpandDateWord(dateWord, wordStart, wordEnd) Then
                dateStart = wordStart.ToString("yyyyMMdd")
                dateEnd = wordEnd.ToString("yyyyMMdd")
            Else
                ' This search is not anchored, so a range embedded anywhere in the text is
                ' accepted when the word cannot be expanded.
                Dim rangeMatch As Match = Regex.Match(dateWord, "(\d{8})\s*[-~～]\s*(\d{8})")
                If rangeMatch.Success Then
                    dateStart = rangeMatch.Groups(1).Value
                    dateEnd = rangeMatch.Groups(2).Value
                Else
                    SetBizStatus("查询区间无法识别：" & dateWord & "（支持 今天/昨天/本周/本月/默认，或 20260815-20261113）", True)
                    Return
                End If
            End If
        End If
        ' The default case is labelled 默认区间. Otherwise the word is shown before the digits.
        rangeText = If(Not (dateWord <> "" AndAlso dateWord <> "默认"), "默认区间 " & dateStart & "-" & dateEnd, dateWord & " " & dateStart & "-" & dateEnd)
        SetBizStatus("正在填写核注清单查询条件并执行查询（" & rangeText & "）…", False)
        result = BusinessRunner.SwInvtQueryExecute(invtScope, tradeCode, ieFlag, invtNo, entryNo, dateStart, dateEnd, etpsRole, pageCount)
        If result.StartsWith("ok") Then
            Log("[业务] 核注清单查询完成（" & rangeText & "）：" & result, True)
            ' The result text carries "编码=自动取预设" followed by the code, up to the next '|'. That
            ' code is written back into the parameter box.
            Dim codeMatch As Match = Regex.Match(result, "编码=自动取预设([^\|]+)")
            If codeMatch.Success Then
                BizInvtBackfillTradeCode(codeMatch.Groups(1).Value.Trim())
                SetBizStatus("核注查询已执行（" & rangeText & "）；企业海关编码参数留空，已自动取页面预设首项反填：" & codeMatch.Groups(1).Value.Trim(), False)
            Else
                SetBizStatus("核注查询已执行（" & rangeText & "），结果可执行【获取核注清单查询列表】获取", False)
            End If
        Else
            Log("[业务] 核注清单查询失败：" & result, True)
            SetBizStatus("核注清单查询失败：" & result, True)
        End If
    End Sub

    ''' <summary>
    ''' Writes the code into the first line whose name contains 企业海关编码. The whole value, including
    ''' any cycle tail, is replaced, and the scroll position is restored. A blank code or a missing
    ''' line changes nothing.
    ''' </summary>
    Private Sub BizInvtBackfillTradeCode(code As String)
        If String.IsNullOrWhiteSpace(code) Then Return
        Dim lines() As String = txtBizIn.Lines
        For idx As Integer = 0 To lines.Length - 1
            Dim pos As Integer = lines(idx).IndexOf("："c)
            If pos < 0 Then pos = lines(idx).IndexOf(":"c)
            ' pos > 0 skips lines that have no name before the colon.
            If pos > 0 AndAlso lines(idx).Substring(0, pos).Trim().Contains("企业海关编码") Then
                Dim firstLine As Integer = CInt(EmSendMessage(txtBizIn.Handle, EM_GETFIRSTVISIBLELINE, 0, 0))
                lines(idx) = lines(idx).Substring(0, pos) & "：" & code.Trim()
                txtBizIn.Lines = lines
                EmSendMessage(txtBizIn.Handle, EM_LINESCROLL, 0, firstLine)
                Exit For
            End If
        Next
    End Sub

End Class
