' Rewrites the business-input text for transit declarations and turns declaration-query date
' phrases into concrete date ranges. UpgradeTransitParams converts old parameter text line by line
' into the current titles and options. TransitTestModePrefill fills fixed test values into
' txtBizIn when the customs-area line is in test mode, and TransitTestModeSync clears those same
' values again when that line leaves test mode. For queries, DecQueryExpandDateWord and
' DecQueryCycleSpan interpret a phrase. DecQueryResolveNav reads the page's current dates and
' shifts them by one period, and DecQueryApplyNav takes the range it produced, writes it back into
' the box, logs it and updates the status.
Imports System.Runtime.InteropServices

Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class FormMain
    Inherits System.Windows.Forms.Form

    ''' <summary> 转关单参数升级：旧标题改为新标题，"生成后自动上传"改为"执行环节"，
    ''' 关区行缺"测试模式"选项时补全选项环。出错时原样返回。 </summary>
    Private Function UpgradeTransitParams(srcText As String) As String
        ' Both the Try path and the Catch path assign result, so any exception returns the input
        ' text unchanged.
        Dim result As String
        Try
            If String.IsNullOrEmpty(srcText) Then Return srcText
            ' A key matches only the exact trimmed text before the first colon, so a longer title
            ' that merely starts with a key is left alone.
            Dim renames As New Dictionary(Of String, String)
            renames("预计抵运日期") = "预计抵运指运地日期"
            renames("特设模型") = "特殊模式"
            renames("箱模式") = "箱号模式"
            renames("全部商品") = "所有商品完整录入"
            renames("带数量") = "成交数量"
            renames("经由运输名称") = "境内运输方式名称"
            renames("船名") = "境内运输工具编号"
            renames("车次号") = "车次号/航次"
            renames("英文船名") = "运输工具英文名"
            renames("承运单位") = "承运单位名称"
            Dim outLines As New List(Of String)
            ' Normalising CRLF and CR to LF lets a single split work for any line ending. Every
            ' line is trimmed, and the output is rejoined with CRLF.
            For Each ln In srcText.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ControlChars.Lf)
                Dim t As String = ln.Trim
                ' Example: "生成后自动上传：是" becomes "执行环节：两者均做", while "否" or an empty value becomes
                ' "仅生成模版". Any other value is kept, and the cycle tail is dropped first. A line
                ' with no colon falls through and is kept as it is.
                If t.StartsWith("生成后自动上传") Then
                    Dim ri = t.IndexOf("："c)
                    If ri < 0 Then ri = t.IndexOf(":"c)
                    If ri > 0 Then
                        Dim v As String = BizCleanCycleTail(t.Substring(ri + 1).Trim)
                        t = "执行环节：" & If(v = "是", "两者均做", If(v = "否" OrElse v = "", "仅生成模版", v))
                        outLines.Add(t)
                        Continue For
                    End If
                End If
                ' Lines starting with 关区 never go through renaming. They are rebuilt only when
                ' they carry a ring that lacks 测试模式; otherwise they are kept unchanged.
                If t.StartsWith("关区") Then
                    Dim ring As String = BizCycleTailText(t)
                    If ring <> "" AndAlso Array.IndexOf(BizCycleRingItems(ring), "测试模式") < 0 Then
                        ' Stripping either title form and then the ring tail leaves just the
                        ' current value. It is re-emitted under the title 关区模式 with the fixed
                        ' four-item ring.
                        Dim cur As String = BizCleanCycleTail(StripParamTitle(StripParamTitle(t, "关区模式："), "关区："))
                        outLines.Add("关区模式：" & BizCleanCycleTail(cur) & " （重庆关区|成都关区|郑州关区|测试模式）")
                        Continue For
                    End If
                Else
                    Dim ci = t.IndexOf("："c)
                    If ci < 0 Then ci = t.IndexOf(":"c)
                    If ci > 0 Then
                        Dim oldTitle As String = t.Substring(0, ci).Trim
                        ' Substring(ci) keeps the original colon character and the value, e.g.
                        ' "船名：ABC" becomes "境内运输工具编号：ABC".
                        If renames.ContainsKey(oldTitle) Then t = renames(oldTitle) & t.Substring(ci)
                    End If
                End If
                outLines.Add(t)
            Next
            result = String.Join(vbCrLf, outLines.ToArray)
        Catch
            result = srcText
        End Try
        Return result
    End Function

    ''' <summary> 转关单导入测试模式：若缺转关方式/预计抵运指运地日期/承运单位名称/备注则预填默认值
    ''' （预计抵运指运地日期固定 20261130；转关方式 EE；承运单位名称/备注填测试值） </summary>
    Private Sub TransitTestModePrefill(bizName As String)
        Try
            If bizName <> "导入转关单数据" AndAlso bizName <> "内嵌浏览器-导入转关单数据" Then Return
            If txtBizIn Is Nothing OrElse txtBizIn.Text.Trim = "" Then Return
            Dim lines = txtBizIn.Lines
            If lines Is Nothing OrElse lines.Length = 0 Then Return

            ' Test mode is decided by the first line starting with 关区 only, and that line is not
            ' trimmed first. Any later 关区 lines are ignored.
            Dim testMode As Boolean = False
            For Each ln In lines
                If ln.StartsWith("关区") Then
                    If BizCleanCycleTail(StripParamTitle(StripParamTitle(ln, "关区模式："), "关区：")) = "测试模式" Then testMode = True
                    Exit For
                End If
            Next
            If Not testMode Then Return

            Dim outLines As New List(Of String)
            For Each ln In lines
                Dim nl As String = ln
                Dim ci = nl.IndexOf("："c)
                If ci < 0 Then ci = nl.IndexOf(":"c)
                ' A line without a colon after at least one character gets an empty title, matches
                ' no Case and is kept. The ring tail is removed before the emptiness test, so a
                ' line holding only a ring still counts as empty.
                Dim title As String = If(ci > 0, nl.Substring(0, ci).Trim, "")
                Dim val As String = If(ci > 0, BizCleanCycleTail(nl.Substring(ci + 1).Trim), "")
                ' Only empty values are filled, so anything the user already typed is kept.
                If val = "" Then
                    Select Case title
                        Case "转关方式"
                            nl = "转关方式：EE"
                        Case "预计抵运指运地日期"
                            nl = "预计抵运指运地日期：20261130 （" & TransitDateRing() & "）"
                        Case "承运单位名称"
                            nl = "承运单位名称：承运单位测试"
                        Case "备注"
                            nl = "备注：备注测试"
                    End Select
                End If
                outLines.Add(nl)
            Next
            ' The whole box is rewritten with CRLF. Because exceptions are swallowed, a failure
            ' leaves the text as it was.
            txtBizIn.Text = String.Join(vbCrLf, outLines.ToArray)
        Catch
        End Try
    End Sub

    ''' <summary> 转关单导入测试模式联动：切入时为空项预填、切出时把预填值清掉 </summary>
    Private Sub TransitTestModeSync(key As String, newValue As String)
        Try
            If key <> "关区模式" Then Return
            If newValue = "测试模式" Then
                TransitTestModePrefill(_curBizName)
                Return
            End If
            ' A value is cleared only when it equals the exact constant written by
            ' TransitTestModePrefill, so user-entered values survive. The two methods' constants
            ' must stay identical.
            Dim lines = txtBizIn.Lines
            If lines Is Nothing OrElse lines.Length = 0 Then Return
            Dim outLines As New List(Of String)
            For Each ln In lines
                Dim nl As String = ln
                Dim ci = nl.IndexOf("："c)
                If ci < 0 Then ci = nl.IndexOf(":"c)
                If ci > 0 Then
                    Dim title As String = nl.Substring(0, ci).Trim
                    Dim val As String = BizCleanCycleTail(nl.Substring(ci + 1).Trim)
                    Select Case title
                        Case "转关方式"
                            If val = "EE" Then nl = "转关方式："
                        Case "预计抵运指运地日期"
                            ' After clearing, the date line keeps its ring tail, matching the
                            ' prefill layout.
                            If val = "20261130" Then nl = "预计抵运指运地日期： （" & TransitDateRing() & "）"
                        Case "承运单位名称"
                            If val = "承运单位测试" Then nl = "承运单位名称："
                        Case "备注"
                            If val = "备注测试" Then nl = "备注："
                    End Select
                End If
                outLines.Add(nl)
            Next
            txtBizIn.Text = String.Join(vbCrLf, outLines.ToArray)
        Catch
        End Try
    End Sub

    ''' <summary> 报关数据查询：把"日期常用语"扩展成 {start, end}（起止含端，均按 DateTime.Today 计算）。
    ''' 不是日期常用语时返回 False。 </summary>
    Private Function DecQueryExpandDateWord(word As String, ByRef d1 As Date, ByRef d2 As Date) As Boolean
        Dim w As String = (If(word, "")).Trim
        Dim today As Date = Date.Today
        If w = "" Then Return False
        Select Case w
            Case "今天"
                d1 = today : d2 = today : Return True
            Case "昨天"
                d1 = today.AddDays(-1) : d2 = today.AddDays(-1) : Return True
            Case "本周"
                ' DayOfWeek counts Sunday as 0, and (dow+6) Mod 7 gives the days since Monday. For
                ' example, Wednesday (3) gives 2, and Sunday (0) gives 6.
                Dim monday As Date = today.AddDays(-((CInt(today.DayOfWeek) + 6) Mod 7))
                d1 = monday : d2 = today : Return True
            Case "上周"
                Dim lastMon As Date = today.AddDays(-((CInt(today.DayOfWeek) + 6) Mod 7)).AddDays(-7)   ' 上周一
                d1 = lastMon : d2 = lastMon.AddDays(6) : Return True    ' 上周一 ~ 上周日
            Case "本月"
                d1 = New Date(today.Year, today.Month, 1) : d2 = today : Return True
            Case "上月"
                Dim firstOfThis As New Date(today.Year, today.Month, 1)
                ' d1 is the first day of the previous month. d2 is the day before this month's
                ' first, so the previous month's length never needs computing.
                d1 = firstOfThis.AddMonths(-1) : d2 = firstOfThis.AddDays(-1) : Return True
            Case "半年"
                d1 = today.AddMonths(-6) : d2 = today : Return True
            Case "今年"
                d1 = New Date(today.Year, 1, 1) : d2 = today : Return True
            Case Else
                ' 最近N天 counts today, so 最近7天 gives today-6 through today, seven days. 最近N月 starts
                ' N calendar months back. N outside 1 to 365 returns False, and a digit run too
                ' large for Integer makes CInt throw here.
                Dim m = System.Text.RegularExpressions.Regex.Match(w, "^最近(\d+)(天|月)$")
                If m.Success Then
                    Dim n As Integer = CInt(m.Groups(1).Value)
                    If n >= 1 AndAlso n <= 365 Then
                        If m.Groups(2).Value = "天" Then
                            d1 = today.AddDays(-(n - 1)) : d2 = today
                        Else
                            d1 = today.AddMonths(-n) : d2 = today
                        End If
                        Return True
                    End If
                End If
                Return False
        End Select
    End Function

    ''' <summary> 报关数据查询：把日期常用语扩展成 "常用语 起日-止日"。不可扩展→原样返回。 </summary>
    Private Function DecQueryDateWordNow(word As String) As String
        Dim d1 As Date, d2 As Date
        ' An unrecognised phrase comes back untouched; otherwise the result looks like "本月
        ' yyyyMMdd-yyyyMMdd".
        If Not DecQueryExpandDateWord(word, d1, d2) Then Return word
        Return word & " " & d1.ToString("yyyyMMdd") & "-" & d2.ToString("yyyyMMdd")
    End Function

    ''' <summary> 报关数据查询翻页：把"日期常用语"换算成一个周期的月/天跨度
    ''' （日：1天；周：7天；月：1月；半年：6月；今年：12月；最近N天/N月：N）。其他按 1 月。 </summary>
    Private Sub DecQueryCycleSpan(word As String, ByRef months As Integer, ByRef days As Integer)
        ' Both outputs are reset, so exactly one of months or days ends non-zero.
        months = 0 : days = 0
        Dim w As String = (If(word, "")).Trim
        Select Case w
            Case "今天", "昨天" : days = 1 : Return
            Case "本周", "上周", "最近7天" : days = 7 : Return
            Case "本月", "上月", "最近1月" : months = 1 : Return
            Case "半年" : months = 6 : Return
            Case "今年" : months = 12 : Return
            Case Else
                Dim m = System.Text.RegularExpressions.Regex.Match(w, "^最近(\d+)(天|月)$")
                ' Unlike the expansion, this has no 365 cap. Zero, and any non-phrase, falls back
                ' to one month.
                If m.Success AndAlso CInt(m.Groups(1).Value) >= 1 Then
                    If m.Groups(2).Value = "天" Then days = CInt(m.Groups(1).Value) Else months = CInt(m.Groups(1).Value)
                Else
                    months = 1            ' 非日期语 → 按月兜底
                End If
        End Select
    End Sub

    ''' <summary> 向前/向后翻页：读取页面查询日期，按查询语的周期跨度求新区间 nd1/nd2。
    ''' 向后翻：页面止日次日 ~ 次日+跨度的前一天；向前翻：起日-跨度 ~ 页面起日前一天。
    ''' 返回 ok 或 error:消息。 </summary>
    Private Function DecQueryResolveNav(useEmbed As Boolean, cycleWord As String, nav As String,
                                        ByRef nd1 As Date, ByRef nd2 As Date, ByRef baseDesc As String) As String
        Dim rv As String = BusinessRunner.SwDecQueryReadPageDates(useEmbed)
        ' A good reply is "ok|start|end" in yyyy-MM-dd. Otherwise any "error:" prefix is cut off
        ' (6 characters) so it is not doubled.
        If Not rv.StartsWith("ok|") Then Return "error:" & rv.Substring(If(rv.StartsWith("error:"), 6, 0))
        Dim parts = rv.Split("|"c)
        ' ParseExact throws on a different format, and nothing here catches it.
        Dim ps As Date = Date.ParseExact(parts(1), "yyyy-MM-dd", Nothing)
        Dim pe As Date = Date.ParseExact(parts(2), "yyyy-MM-dd", Nothing)
        Dim months As Integer = 0, days As Integer = 0
        DecQueryCycleSpan(cycleWord, months, days)
        If nav = "next" Then       ' 向后翻：从页面止日次日起
            nd1 = pe.AddDays(1)
            ' Moving next with days=7 from page end X gives X+1 to X+7, which is 7 inclusive days.
            ' With months=1 the range runs from X+1 to one month later minus a day.
            nd2 = If(months > 0, nd1.AddMonths(months).AddDays(-1), pe.AddDays(days))
        Else                       ' 向前翻：到页面起日前一天止
            nd2 = ps.AddDays(-1)
            ' Moving back with days=7 from page start S gives S-7 to S-1. A month span runs from S
            ' minus the months up to S-1.
            nd1 = If(months > 0, ps.AddMonths(-months), ps.AddDays(-days))
        End If
        baseDesc = ps.ToString("yyyy-MM-dd") & " 至 " & pe.ToString("yyyy-MM-dd")
        ' The count is inclusive; since both dates are at midnight, TotalDays is whole. A 12-month
        ' span such as 今年 always exceeds 184 and is rejected.
        If CInt((nd2 - nd1).TotalDays) + 1 > 184 Then Return "error:滚动后区间超过单一窗口 184 天上限（" & nd1.ToString("yyyyMMdd") & "-" & nd2.ToString("yyyyMMdd") & "），请改用更短周期常用语"
        Return "ok"
    End Function

    ''' <summary> 翻页成功后：回填"报关数据"框中标题含"日期"的行（保留"常用语 起止简写"写法）+ 记录 + 提示 </summary>
    Private Sub DecQueryApplyNav(cycleWord As String, nav As String, baseDesc As String, nd1 As Date, nd2 As Date)
        Try
            Dim lList = txtBizIn.Lines
            If lList IsNot Nothing Then
                ' The first visible line is saved because assigning Lines reloads the text.
                ' EM_LINESCROLL then scrolls down by that many lines to restore the view.
                Dim topLine = EmSendMessage(txtBizIn.Handle, EM_GETFIRSTVISIBLELINE, 0, 0).ToInt32
                For i = 0 To lList.Length - 1
                    Dim t0 As String = (If(lList(i), "")).Trim
                    Dim ci = t0.IndexOf("："c) : If ci < 0 Then ci = t0.IndexOf(":"c)
                    ' Only the first line whose title contains 日期 is rewritten, and unlike
                    ' elsewhere a colon at index 0 is accepted.
                    If ci >= 0 AndAlso t0.Substring(0, ci).Contains("日期") Then
                        ' The rebuilt value always uses a full-width colon, e.g. "查询日期：本月
                        ' yyyyMMdd-yyyyMMdd next", followed by the original ring tail. An empty
                        ' cycleWord omits the phrase.
                        lList(i) = t0.Substring(0, ci) & "：" & If(cycleWord <> "", cycleWord & " ", "") & nd1.ToString("yyyyMMdd") & "-" & nd2.ToString("yyyyMMdd") & " " & nav & BizCycleTailText(t0.Substring(ci + 1))
                        txtBizIn.Lines = lList
                        EmSendMessage(txtBizIn.Handle, EM_LINESCROLL, 0, topLine)
                        Exit For
                    End If
                Next
            End If
        Catch : End Try
        ' A failure while rewriting the box is swallowed, but the log entry and status text are
        ' still produced.
        Dim dirTxt As String = If(nav = "next", "向后", "向前")
        Log("[业务] 报关数据查询 " & nav & "：页面基点 " & baseDesc & " " & dirTxt & "一个周期 → " & nd1.ToString("yyyyMMdd") & "-" & nd2.ToString("yyyyMMdd"), True)
        SetBizStatus("以页面日期（" & baseDesc & "）为基点" & dirTxt & "一个周期 → " & nd1.ToString("yyyy-MM-dd") & " 至 " & nd2.ToString("yyyy-MM-dd"), False)
    End Sub

End Class
