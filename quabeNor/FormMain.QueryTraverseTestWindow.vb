' Adds two features to the main form: a traverse job that splits a date range into segments,
' expands the declaration conditions into every combination, runs a query and a list fetch for
' each segment-and-combination pair, and merges the rows into one output table; and a separate
' test window whose start button runs the checked groups A, B and C in order. The traverse entry
' parses the input, builds the segments and combinations, and hands them to the loop. While the
' loop runs, the _traverseRunning and _traverseStop flags and the run button caption mark the job
' as in progress. The test window is built once and hidden rather than closed. It shares
' _testRunning and _testStop with its start and stop buttons, and _lastOutcome drives the resume
' prompt.
Partial Public Class FormMain
    Inherits Form


#Region "第二页：业务"


#End Region

#Region "第二页：业务·遍历查询提取"
    ' 遍历查询提取当次 outBizType：toast/结论用它反推展示语
    ' 遍历查询提取在跑标志：防串跑
    ' 遍历查询提取终止标志：循环间检查，中断已完成照常写入输出区

    ''' <summary>遍历查询提取：给一组条件（留空取默认组合）+ 一段日期区间，逐段逐组合查询、提取数据；区间按间隔月数切段，多段合并出一张表。可选参数行：间隔月数（1~12，默认 6）、去重（默认是，填 否/N/no/0 关闭）。不支持 next/prev 滚动。</summary>
    ''' <param name="useEmbed">true=内嵌重定向；false=默认Chrome网页</param>
    Private Sub Biz_DecQueryTraverse(Optional ByVal useEmbed As Boolean = False)
        ' In embedded mode BizEmbedGate must pass first; otherwise the method returns before any
        ' input is parsed.
        If useEmbed AndAlso Not BizEmbedGate() Then Exit Sub
        ' 解析参数
        Dim declType As String = ""
        Dim ieFlag As String = ""
        Dim closedFlag As String = ""
        Dim etpsCategory As String = ""
        Dim dateStart As String = ""
        Dim dateEnd As String = ""
        Dim dateWord As String = ""
        Dim dateNav As String = ""
        ' Fills all eight values by reference from the input; a False return ends the run here.
        If Not DecQueryParseParams(declType, ieFlag, closedFlag, etpsCategory, dateStart, dateEnd, dateWord, dateNav) Then Exit Sub
        ' 解析末尾可选参数行：间隔月数/去重
        Dim segMonths As Integer = 6
        Dim dedup As Boolean = True
        ' Reads the optional interval and dedup lines, and the defaults above stay when those
        ' lines are absent; the 1~12 range is checked later in TraverseSplitDateSegs, not here.
        If Not TraverseParseExtraParams(segMonths, dedup) Then Exit Sub
        ' 日期区间校验
        If dateNav <> "" Then
            ' dateNav holds a next/prev scroll request, which this mode rejects; the date range must be
            ' explicit.
            SetBizStatus("【遍历查询提取】不支持 next/prev 滚动——超级日期本身按段推进，请填具体区间或常用语", True) : Exit Sub
        End If
        If dateStart = "" OrElse dateEnd = "" Then
            SetBizStatus("【日期区间：】必填——填 8位起-8位止（如 20250305-20261114）或常用语（本月等）", True) : Exit Sub
        End If
        ' 日期切分（按 segMonths 月向后切段：段末=起点 AddMonths(segMonths)-1 天，止=d2）
        Dim d1, d2 As Date
        ' Both ends must parse as exact yyyyMMdd strings; anything else stops the run and shows
        ' the raw text in the status.
        If Not Date.TryParseExact(dateStart, "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, d1) _
            OrElse Not Date.TryParseExact(dateEnd, "yyyyMMdd", Nothing, Globalization.DateTimeStyles.None, d2) _
            Then SetBizStatus("日期区间无法识别：" & dateStart & "-" & dateEnd, True) : Exit Sub
        ' Equal dates are allowed and produce a single one-day segment.
        If d2 < d1 Then SetBizStatus("终止日期早于起始日期：" & dateStart & "-" & dateEnd, True) : Exit Sub
        Dim dateSegs As New List(Of String())
        ' Fills dateSegs in place, and a non-empty return is the message to show; e.g.
        ' 20250305-20251231 with 6 months gives 20250305-20250904 and 20250905-20251231.
        Dim dateSplitErr As String = TraverseSplitDateSegs(d1, d2, segMonths, dateSegs)
        If dateSplitErr <> "" Then SetBizStatus(dateSplitErr, True) : Exit Sub
        Log("[业务] 遍历查询提取：日期区间 " & dateStart & "-" & dateEnd & " 切成 " & dateSegs.Count & " 段（间隔 " & segMonths & " 个月）", True)


        ' 展开条件组合（空行/缺省=默认值笛卡尔积）
        Dim declTypes As New List(Of String)
        ' A blank field, or "空" for the declaration type, expands to both default values, so a
        ' fully blank set gives 2×2×2 = 8 combinations; a filled field contributes only its own
        ' value.
        If declType = "" OrElse declType = "空" Then declTypes.Add("一般报关单") : declTypes.Add("备案清单") Else declTypes.Add(declType)
        Dim ieFlags As New List(Of String)
        If ieFlag = "" Then ieFlags.Add("进口") : ieFlags.Add("出口") Else ieFlags.Add(ieFlag)
        Dim closedFlags As New List(Of String)
        If closedFlag = "" Then closedFlags.Add("是") : closedFlags.Add("否") Else closedFlags.Add(closedFlag)
        ' Each combination is {declaration type, import/export, closed flag}, the order in which
        ' SwDecQueryExecute receives them.
        Dim combos As New List(Of String())
        For Each b As String In declTypes
            For Each i As String In ieFlags
                For Each l As String In closedFlags
                    combos.Add({b, i, l})
                Next
            Next
        Next
        Log("[业务] 条件组合 " & combos.Count & " 组：" & TraverseCombosDesc(combos), True)


        ' 一次把所有组合的查询+提取跑完，逐段/逐组合提取并合并
        _traverseRunning = True : _traverseStop = False
        Dim oldBtnText As String = btnBizRun.Text
        btnBizRun.Text = "正在遍历…点此停止"
        Dim merged As New List(Of String())   ' 合并后的全部记录行
        Dim seen As New HashSet(Of String)    ' 去重用：海关报关单编号
        Dim statLines As New List(Of String)  ' 分段×分组计数汇总（状态栏抽查入口）
        Dim t0 As Date = Date.Now
        Dim stopErr As String = ""
        ' Try/Finally restores the running flag and the button caption even if the loop throws;
        ' the exception itself still propagates.
        Try
            stopErr = TraverseRunLoops(combos, dateSegs, etpsCategory, useEmbed, dedup, merged, seen, statLines)
        Finally
            _traverseRunning = False
            btnBizRun.Text = oldBtnText
        End Try
        ' 合并输出（即使中断也照常写入已完成部分）
        If merged.Count > 0 Then
            ' The column count comes from the first merged row; a shorter later row leaves its
            ' trailing cells empty, and a longer one is cut to this width.
            Dim hh As Integer = merged(0).Length
            Dim m2 As Array = Array.CreateInstance(GetType(String), merged.Count, hh)
            For i As Integer = 0 To merged.Count - 1
                ' Column 0 becomes the 1-based output serial, because the loop blanked the source
                ' value, so copying starts at column 1.
                m2.SetValue((i + 1).ToString(), i, 0)
                Dim a As String() = merged(i)
                For c As Integer = 1 To Math.Min(hh, a.Length) - 1
                    m2.SetValue(a(c), i, c)
                Next
            Next
            m2 = OutMaskEncryptColumn(m2, _queryListHeaders)
            ' Cleared before filling, because the toast and conclusion text are derived from
            ' _outBizType.
            _outBizType = ""
            OutFill2D(m2, _queryListHeaders, "查询列表", True)
        End If
        For Each sl As String In statLines : Log("[业务] " & sl, True) : Next
        ' Rounded to a tenth of a minute; e.g. 95 seconds shows as 1.6.
        Dim durMin As Double = Math.Round((Date.Now - t0).TotalMinutes, 1)
        Dim statBlock As String = String.Join(vbCrLf, statLines.ToArray())
        ' stopErr is "" for a normal finish, "stop" for a user stop, and any other value is the
        ' failure text from the query step.
        If stopErr = "" Then
            ' 第一行=汇总（计数+耗时）+ 其后=分组明细（供人工抽查）
            If merged.Count = 0 Then
                SetBizStatus("遍历完成：0 票（" & dateSegs.Count & " 段 × " & combos.Count & " 组，耗时 " & durMin & " 分钟，区间/条件下无数据）", False)
            Else
                SetBizStatus("遍历完成：共 " & merged.Count & " 票（" & dateSegs.Count & " 段 × " & combos.Count & " 组，耗时 " & durMin & " 分钟）" & vbCrLf & "——双击状态栏看分组明细" & vbCrLf & statBlock & vbCrLf & "——抽查=照明细人工设条件执行报关数据查询", False)
            End If
            Log("[业务] 遍历查询提取完成：共 " & merged.Count & " 票，耗时 " & durMin & " 分钟", True)
        ElseIf stopErr = "stop" Then
            Log("[业务] 遍历已停止：已完成 " & merged.Count & " 票写入输出区", True)
            SetBizStatus("遍历已停止（用户请求）：已完成 " & merged.Count & " 票，照常写入输出区" & vbCrLf & "——双击状态栏看分组明细" & vbCrLf & statBlock, False)
        Else
            SetBizStatus("遍历中断：已完成 " & merged.Count & " 票写入输出区；中断原因：" & stopErr & vbCrLf & "——双击状态栏看已完成明细" & vbCrLf & statBlock, True)
        End If
    End Sub
    ''' <summary>遍历查询提取的日期段循环 + 内层组合循环：逐段逐组合 SwDecQueryExecute→SwGetQueryList→逐行合并去重→汇总+段间限速；终止/中断时 statLines 已含已完成明细（段-组）。</summary>
    ''' <param name="statLines">本轮已完成项的人类可读行（段-组+计数），供状态栏分组抽查</param>
    Private Function TraverseRunLoops(ByVal combos As List(Of String()), ByVal dateSegs As List(Of String()), ByVal etpsCategory As String, ByVal useEmbed As Boolean, ByVal dedup As Boolean, ByVal merged As List(Of String()), ByVal seen As HashSet(Of String), ByVal statLines As List(Of String)) As String
        ' Returns "" when every segment×combination pair ran, "stop" when _traverseStop was seen,
        ' or the failing query result. merged, seen and statLines are filled in place, so the
        ' caller keeps all the work completed before an early return.
        Dim segCount As Integer = dateSegs.Count
        For s As Integer = 1 To segCount
            Dim segStart As String = dateSegs(s - 1)(0)
            Dim segEnd As String = dateSegs(s - 1)(1)
            Dim ncombo As Integer = combos.Count
            For gi As Integer = 1 To ncombo
                ' Stop is checked before each query starts, so a request never cuts a query or an
                ' extraction in half.
                If _traverseStop Then Return "stop"
                Dim combo As String() = combos(gi - 1)
                ' e.g. "段2/3 20250905-20260304 组1/8 一般报关单/进口/是".
                Dim label As String = "段" & s & "/" & dateSegs.Count & " " & segStart & "-" & segEnd & " 组" & gi & "/" & combos.Count & " " & String.Concat(combo(0), "/", combo(1), "/", combo(2))
                SetBizStatus("遍历查询提取 " & label & " 查询中…（已提取 " & merged.Count & " 票）", False)
                ' 执行查询（useEmbed 区分内嵌）
                Dim queryResult As String = BusinessRunner.SwDecQueryExecute(combo(0), combo(1), combo(2), etpsCategory, segStart, segEnd, useEmbed, True)
                ' Any result that does not begin with "ok" aborts the whole traverse, and its text
                ' becomes the interruption reason.
                If Not queryResult.StartsWith("ok") Then Log("[业务] ✘ 遍历中断：" & queryResult, True) : Return queryResult
                SetBizStatus("遍历查询提取 " & label & " 提取中…（已提取 " & merged.Count & " 票）", False)
                ' 取 rows 二维数组；取不到则按无数据处理
                Dim listDic As VelreDex.DictionaryCOM.DictionaryCOM = BusinessRunner.SwGetQueryList(useEmbed, True)
                Dim rowsV As Object = Nothing
                ' A missing "rows" key or a failed lookup leaves rowsV as Nothing, which counts as
                ' zero rows rather than an error.
                Try : rowsV = listDic("rows") : Catch : End Try
                Dim added As Integer = 0
                Dim lostDup As Integer = 0
                ' Only a two-dimensional array is read; any other value records 0 for this pair.
                If TypeOf rowsV Is Array AndAlso CType(rowsV, Array).Rank = 2 Then
                    Dim m2 As Array = CType(rowsV, Array)
                    ' 逐行合并+去重（按第二列编号）
                    For r As Integer = m2.GetLowerBound(0) To m2.GetUpperBound(0)
                        Dim ln As New List(Of String)
                        For c As Integer = m2.GetLowerBound(1) To m2.GetUpperBound(1)
                            Dim v As Object = m2.GetValue(r, c)
                            ln.Add(If(v Is Nothing, "", v.ToString()))
                        Next
                        ' 全空行跳过
                        Dim allEmpty As Boolean = True
                        For Each cell As String In ln
                            If cell.Trim() <> "" Then allEmpty = False : Exit For
                        Next
                        If allEmpty Then Continue For
                        ' The source serial number is dropped because serials from different
                        ' queries would collide once the rows are merged.
                        ln(0) = ""  ' 首列清空，输出时重编序号
                        ' 去重：按第二列
                        If dedup Then
                            ' The key is the trimmed second column, and a single-column row uses
                            ' the empty string. seen is shared across all segments and
                            ' combinations, so the first occurrence anywhere is kept and later
                            ' ones only raise lostDup.
                            Dim dedupKey As String = If(ln.Count > 1, ln(1).Trim(), "")
                            If seen.Contains(dedupKey) Then lostDup += 1 : Continue For
                            seen.Add(dedupKey)
                        End If
                        merged.Add(ln.ToArray()) : added += 1
                    Next
                End If
                ' e.g. "…：12 票（去重 3）"; the dedup note appears only when lostDup is above zero.
                statLines.Add(label & "：" & added & " 票" & If(lostDup > 0, "（去重 " & lostDup & "）", ""))
                Log("[业务] " & label & " → 本轮 " & added & " 票" & If(lostDup > 0, "，去重 " & lostDup & " 票", "") & "，累计 " & merged.Count & " 票", True)
                SetBizStatus("遍历查询提取 " & label & " 完成：" & added & " 票（累计 " & merged.Count & " 票）" & vbCrLf & String.Join(vbCrLf, statLines.ToArray()), False)
                ' 段/组间限速：末段末组不插，等待后检查停止
                If s <> segCount OrElse gi <> combos.Count Then TraverseSleepRandom(3500, 6000) : If _traverseStop Then Return "stop"
            Next
        Next
        Return ""
    End Function
    ''' <summary>遍历查询提取的日期切分：按间隔月数向后切段，末段止于区间终点；每段 {起, 止}（yyyyMMdd）写入 dateSegs，出错返回提示语。</summary>
    ''' <param name="segMonths">段间隔月数</param>
    Private Function TraverseSplitDateSegs(ByVal d1 As Date, ByVal d2 As Date, ByVal segMonths As Integer, ByVal dateSegs As List(Of String())) As String
        ' An interval outside 1~12 is rejected before any segment is added.
        If segMonths < 1 OrElse segMonths > 12 Then Return "间隔月数须在 1~12 之间（当前 " & segMonths & "；默认 6）"
        ' 切分边界钳在当天
        Dim maxDate As Date = Date.Today
        ' d1 equal to today is still allowed and yields one one-day segment.
        If d1 > maxDate Then Return "起始日期 " & d1.ToString("yyyyMMdd") & " 在当天之后（无可查数据）"
        ' 逐段向后切——起点 d1→段末=起点+segMonths 月-1 天（钳在当天、d2 前）
        Dim segStart As Date = d1
        Do While segStart <= d2
            ' e.g. start 20250305 with 6 months: AddMonths gives 20250905, and minus one day gives
            ' 20250904, a span of exactly 184 days.
            Dim segEnd As Date = segStart.AddMonths(segMonths).AddDays(-1)
            If segEnd > maxDate Then segEnd = maxDate
            If segEnd > d2 Then segEnd = d2
            ' The 184-day cap is checked after clamping, so a larger interval passes only when
            ' today or d2 cuts the segment short. e.g. 7 months from 20250305 ends at 20251004,
            ' which is 214 days, and fails.
            If (segEnd - segStart).Days + 1 > 184 Then Return "间隔月数 " & segMonths & " 使单段超半年上限（184 天）——请改用 6 或更小月数"
            dateSegs.Add({segStart.ToString("yyyyMMdd"), segEnd.ToString("yyyyMMdd")})
            ' The count is checked after adding, so 36 segments pass and a 37th fails; at one
            ' month per segment that is about three years.
            If dateSegs.Count > 36 Then Return "日期段超过 36 段（区间过长或间隔月数过小）——请加大间隔月数或缩小区间"
            ' The loop ends when a segment reaches d2 or today, so a d2 after today makes the last
            ' segment stop at today.
            If segEnd >= d2 OrElse segEnd >= maxDate Then Exit Do
            ' The next segment starts the day after, so segments are contiguous and never overlap.
            segStart = segEnd.AddDays(1)
        Loop
        If dateSegs.Count = 0 Then Return "日期区间切分结果为空（" & d1.ToString("yyyyMMdd") & "-" & d2.ToString("yyyyMMdd") & "）"
        Return ""
    End Function
    ''' <summary>遍历查询提取的末尾可选参数行解析：按行分割，键含“间隔月数”→段切分月数，键含“去重”→去重开关（默认是，否/N/no/0 关闭）。</summary>
    ''' <param name="segMonths">段间隔月数（ByRef 写出）</param>
    Private Function TraverseParseExtraParams(ByRef segMonths As Integer, ByRef dedup As Boolean) As Boolean
        ' Scans the whole input box, not only its last line; all three line-ending styles are
        ' normalized to LF before the split.
        For Each ln As String In txtBizIn.Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(ChrW(10))
            Dim t As String = ln.Trim()
            If t = "" Then Continue For
            ' The full-width colon is preferred, and the ASCII colon is used only when no
            ' full-width one exists; ci <= 0 skips lines with no colon or with an empty key.
            Dim ci As Integer = t.IndexOf("："c)
            If ci < 0 Then ci = t.IndexOf(":"c)
            If ci <= 0 Then Continue For
            Dim key As String = t.Substring(0, ci).Trim()
            ' 值先去掉末尾的循环尾巴
            Dim valStr As String = BizCleanCycleTail(t.Substring(ci + 1))
            ' Keys are matched by substring, and a later matching line overwrites the value of an
            ' earlier one.
            If key.Contains("间隔月数") Then
                ' 间隔月数：每段按此月数切分
                If valStr <> "" AndAlso Not Integer.TryParse(valStr, segMonths) Then SetBizStatus("间隔月数无法识别：" & valStr & "（填数字，默认 6）", True) : Return False
            ElseIf key.Contains("去重") Then
                ' 去重（默认开）：按海关编号只留首见一行
                dedup = (valStr <> "否" AndAlso valStr <> "N" AndAlso valStr <> "no" AndAlso valStr <> "0")
            End If
        Next
        Return True
    End Function
    ''' <summary>随机等待（msMin~msMax ms），循环中 DoEvents + 200ms sleep，保持界面响应（段间限速）。</summary>
    Private Sub TraverseSleepRandom(ByVal msMin As Integer, ByVal msMax As Integer)
        Dim r As New Random()
        ' Random.Next excludes its upper bound, so the +1 makes msMax reachable; (3500, 6000)
        ' picks from 3500 to 6000 inclusive.
        Dim totalMs As Integer = r.Next(msMin, msMax + 1)
        Dim sw As System.Diagnostics.Stopwatch = Stopwatch.StartNew()
        ' Waits in 200 ms slices with DoEvents so the UI, including a stop click, stays
        ' responsive; the actual wait can overshoot by up to one slice.
        Do While sw.ElapsedMilliseconds < totalMs : Application.DoEvents() : Threading.Thread.Sleep(200) : Loop
    End Sub
    ''' <summary>遍历查询提取条件组合人类可读描述——用顿号分隔：组1、组2…（日志复用）。</summary>
    Private Function TraverseCombosDesc(ByVal combos As List(Of String())) As String
        Dim outs As New List(Of String)
        ' e.g. "一般报关单/进口/是、一般报关单/进口/否、…".
        For Each cb As String() In combos : outs.Add(String.Concat(cb(0), "/", cb(1), "/", cb(2))) : Next
        Return String.Join("、", outs.ToArray())
    End Function

#End Region


    ' 最近一次结果（键=测试项编号，值="PASS"/"FAIL"），本次会话内留着——【开始测试】点时有上轮未过项就先问是否接着跑

#Region "★报关单记录数：条带高度统一公共常量"

#End Region

#Region "第二页：业务"

    ''' <summary>测试窗体：独立窗体 + 顶部条测试组多选组（A Chrome / B 内嵌 / C 核注清单Chrome）+ 底部开始/终止/状态，测试项清单由 BizTestBuildItems 组 A+B+C。</summary>
    Friend Sub BizTestOpenWindow()
        ' From a worker thread, this marshals the show onto the UI thread and then blocks, polling
        ' every 200 ms until the window is hidden, disposed or unset. On the UI thread it shows
        ' the window and returns at once.
        If Me.InvokeRequired Then
            Me.Invoke(DirectCast(AddressOf BizTestShowWindow, Action))
            ' 等测试窗体关掉再返回
            While _frmTest IsNot Nothing AndAlso Not _frmTest.IsDisposed AndAlso _frmTest.Visible : Threading.Thread.Sleep(200) : End While
        Else
            BizTestShowWindow()
        End If
    End Sub
    Private Sub BizTestShowWindow()
        ' The window is built lazily and rebuilt only when disposed; a user close only hides it,
        ' so its log and list survive.
        If _frmTest Is Nothing OrElse _frmTest.IsDisposed Then BizTestBuildWindow()
        ShowView(2)
        _frmTest.Show() : _frmTest.Activate()
    End Sub
    Private Sub BizTestBuildWindow()
        Dim frm As New Form() With {.Text = "通关业务全链测试（开发机专属）", .FormBorderStyle = FormBorderStyle.Sizable, .StartPosition = FormStartPosition.CenterScreen, .Size = New Size(780, 620),
            .MinimumSize = New Size(700, 500), .BackColor = Color.White, .Icon = Me.Icon, .Font = New Font("微软雅黑", 9.5F)}
        ' FormClosing turns a user close into a hide.
        AddHandler frm.FormClosing, AddressOf FrmTest_FormClosing
        ' 日志：Fill 铺满剩余区（Consolas）
        _txtTestLog = New TextBox() With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill,
            .BackColor = Color.White, .ForeColor = Color.FromArgb(&H37, &H41, &H4B), .Font = New Font("Consolas", 9.75F)}
        ' The Fill log is added before the Bottom and Top panels, because WinForms docks the
        ' last-added controls first; the log therefore receives only the space the panels leave.
        frm.Controls.Add(_txtTestLog)
        ' 底部停靠 64：开始+终止+状态行
        Dim pnlBot As New Panel() With {.Dock = DockStyle.Bottom, .Height = 64, .BackColor = Color.FromArgb(&HF0, &HF6, &HF7)}
        _btnTestStart = New Button() With {.Text = "开始测试", .Size = New Size(120, 36), .Location = New Point(14, 14), .FlatStyle = FlatStyle.Flat, .BackColor = Color.FromArgb(&H5F, &H9E, &HA0),
            .ForeColor = Color.White, .Font = New Font("微软雅黑", 10.0F, FontStyle.Bold), .Cursor = Cursors.Hand}
        AddHandler _btnTestStart.Click, AddressOf BtnTestStart_Click
        _btnTestStop = New Button() With {.Text = "终止", .Size = New Size(88, 36), .Location = New Point(144, 14), .FlatStyle = FlatStyle.Flat, .BackColor = Color.White,
            .ForeColor = Color.FromArgb(&H3C, &H78, &H7A), .Font = New Font("微软雅黑", 10.0F, FontStyle.Bold),
            .Cursor = Cursors.Hand, .Enabled = False}
        ' The border settings apply because FlatStyle is Flat.
        _btnTestStop.FlatAppearance.BorderSize = 1 : _btnTestStop.FlatAppearance.BorderColor = Color.FromArgb(&H5F, &H9E, &HA0)
        AddHandler _btnTestStop.Click, AddressOf BtnTestStop_Click
        _lblTestState = New Label() With {.Text = "就绪。勾选测试组后点【开始测试】。", .Location = New Point(246, 22), .AutoSize = False, .Size = New Size(500, 24),
            .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .ForeColor = Color.FromArgb(&H5A, &H64, &H6E),
            .Cursor = Cursors.Hand}
        ' A double-click on the state label calls ShowDoubleClickBiz.
        AddHandler _lblTestState.DoubleClick, Sub(o, ev) ShowDoubleClickBiz()
        ' 测试态标识：单行长串放不下——只显示前段，鼠标悬停看说明；双击出完整弹窗
        Dim tip As New ToolTip() With {.InitialDelay = 300, .AutoPopDelay = 8000, .ReshowDelay = 200}
        tip.SetToolTip(_lblTestState, "显示当前测试进度与结果（单行放不下时只显示前段）" & vbCrLf & "双击本行=弹窗显示完整信息，并已自动复制到剪贴板")
        tip.SetToolTip(_btnTestStop, "请求终止测试：当前正在执行的步骤结束后即停（非立即打断）" & vbCrLf & "人工门等待中点终止=门立即收起并终止全部" & vbCrLf & "已完成测试项的记录照常保留，可勾选后点【开始测试】续跑")
        pnlBot.Controls.Add(_btnTestStart) : pnlBot.Controls.Add(_btnTestStop) : pnlBot.Controls.Add(_lblTestState)
        frm.Controls.Add(pnlBot)
        ' 顶部条：填写说明+测试组多选+测试项清单
        Dim pnlTop As New Panel() With {.Dock = DockStyle.Top, .Height = 236, .BackColor = Color.FromArgb(&HF0, &HF6, &HF7)}
        Dim lblHint As New Label() With {.Text = "串链自动测试：前一项输出=后一项输入；需人工的节点弹提示，完成后点继续。" & vbCrLf & "整轮跑=勾选组后点【开始测试】；只跑一项=在下方列表双击该项；上轮已过的项可续跑免重跑。", .Dock = DockStyle.Top, .Height = 56, .Padding = New Padding(6, 6, 6, 0), .ForeColor = Color.FromArgb(&H5A, &H64, &H6E)}
        Dim pnlChk As New FlowLayoutPanel() With {.Dock = DockStyle.Top, .Height = 32, .Padding = New Padding(2)}
        _chkTestA = New CheckBox() With {.Text = "组A Chrome全链", .Checked = True, .AutoSize = True}
        _chkTestB = New CheckBox() With {.Text = "组B 内嵌全链", .Checked = True, .AutoSize = True}
        _chkTestC = New CheckBox() With {.Text = "组C 核注清单（Chrome）", .Checked = True, .AutoSize = True}
        pnlChk.Controls.Add(_chkTestA) : pnlChk.Controls.Add(_chkTestB) : pnlChk.Controls.Add(_chkTestC)
        _lstTestItems = New ListView() With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True, .MultiSelect = False,
            .HeaderStyle = ColumnHeaderStyle.Nonclickable, .Font = New Font("微软雅黑", 9.0F), .BackColor = Color.White}
        _lstTestItems.Columns.Add("编号", 60) : _lstTestItems.Columns.Add("测试项（双击=仅执行这一项）", 420) : _lstTestItems.Columns.Add("最近结果", 100)
        AddHandler _lstTestItems.DoubleClick, AddressOf LstTestItems_DoubleClick
        ' The same docking order applies here: the list goes in first, and lblHint goes in last,
        ' so it sits at the very top above the checkbox row.
        pnlTop.Controls.Add(_lstTestItems) : pnlTop.Controls.Add(pnlChk) : pnlTop.Controls.Add(lblHint)
        frm.Controls.Add(pnlTop)
        ' Items are filled before _frmTest is assigned, so the reference is set only once the
        ' window is complete.
        BizTestFillItems()
        _frmTest = frm
    End Sub
    ' ===== 测试窗体：开始/终止/状态/日志 =====
    Private Sub FrmTest_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs)
        ' Only a user close is intercepted; other reasons, such as application exit, close the
        ' window normally.
        If e.CloseReason <> CloseReason.UserClosing Then Exit Sub
        ' The close is always cancelled. The window is then hidden when idle, so reopening reuses
        ' it; during a run it stays open and shows a warning.
        e.Cancel = True
        If _testRunning Then SetTestState("测试进行中：点【终止】停止后再关闭", True) Else _frmTest.Hide()
    End Sub
    Private Sub TestAppendLog(ByVal msg As String)
        If _txtTestLog Is Nothing OrElse _txtTestLog.IsDisposed Then Exit Sub
        ' Moves the caret to the end and scrolls there; DoEvents lets the log repaint during long
        ' runs on the UI thread. The null/disposed guard makes a call before the window is built,
        ' or after disposal, do nothing.
        _txtTestLog.AppendText(msg & Environment.NewLine) : _txtTestLog.SelectionStart = _txtTestLog.TextLength : _txtTestLog.ScrollToCaret() : Application.DoEvents()
    End Sub
    Private Sub SetTestState(ByVal text As String, Optional ByVal warn As Boolean = False)
        If _lblTestState Is Nothing OrElse _lblTestState.IsDisposed Then Exit Sub
        ' warn switches the label to the red warning colour; otherwise it uses the normal grey.
        _lblTestState.Text = text : _lblTestState.ForeColor = If(warn, Color.FromArgb(&HC8, &H3C, &H32), Color.FromArgb(&H5A, &H64, &H6E)) : Application.DoEvents()
    End Sub
    Private Sub BtnTestStart_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Ignores clicks while a run is already in progress.
        If _testRunning Then Exit Sub
        Dim runA As Boolean = _chkTestA.Checked, runB As Boolean = _chkTestB.Checked, runC As Boolean = _chkTestC.Checked
        If Not runA AndAlso Not runB AndAlso Not runC Then SetTestState("请至少勾选一个测试组", True) : Exit Sub
        Dim allItems As List(Of TestItem) = BizTestBuildItems()
        ' Every item that names a function must be registered; the first missing one aborts the
        ' run before any test executes.
        For Each it As TestItem In allItems
            If it.FuncName <> "" AndAlso Not BizTestHasFunction(it.FuncName) Then TestAppendLog("✘ 清单漂移：" & it.FuncName & " 未在 FormBusiness.RegisterBiz 注册——请先核对登记表") : SetTestState("清单漂移：" & it.FuncName, True) : Exit Sub
        Next
        ' 续跑：本轮涉及的组里有上轮没 PASS 的项→询问是否接着跑（PASS 项续跑时自动跳过）
        Dim resumeRun As Boolean = False
        ' Counts items in the checked groups whose last recorded result is anything other than
        ' PASS; items with no record are not counted.
        If _lastOutcome.Count > 0 Then
            Dim prevFail As Integer = 0
            For Each it As TestItem In allItems
                Dim inGrp As Boolean = (it.Grp = "A" AndAlso runA) OrElse (it.Grp = "B" AndAlso runB) OrElse (it.Grp = "C" AndAlso runC)
                If inGrp Then
                    Dim res As String = "" : If _lastOutcome.TryGetValue(it.No, res) AndAlso res <> "PASS" Then prevFail += 1
                End If
            Next
            If prevFail > 0 Then
                ' Per the inline note, 0 resumes and 2 cancels; any other answer runs everything
                ' without skipping.
                Dim r As Integer = TestResumeAsk(prevFail) ' 0=接着跑失败的/2=取消
                If r = 2 Then Exit Sub
                resumeRun = (r = 0)
            End If
        End If
        _testRunning = True : _testStop = False : _btnTestStart.Enabled = False : _btnTestStop.Enabled = True
        Try
            Dim missList As New List(Of String) : Dim ok As Integer = 0, ng As Integer = 0, sk As Integer = 0
            TestAppendLog("") ' 先空一行再写文头
            If resumeRun Then TestAppendLog("════════ 续跑开始（上轮 PASS 项自动跳过） " & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " ════════") Else TestAppendLog("════════ 测试开始 " & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " ════════")
            ' Groups run in the order A, B, C, and B and C are skipped once stop has been
            ' requested. The same counters and missList go to every group, so the summary covers
            ' all of them.
            If runA Then RunTestGroup("A", allItems, ok, ng, sk, missList, resumeRun)
            If runB AndAlso Not _testStop Then RunTestGroup("B", allItems, ok, ng, sk, missList, resumeRun)
            If runC AndAlso Not _testStop Then RunTestGroup("C", allItems, ok, ng, sk, missList, resumeRun)
            Dim tail As String = String.Format("测试完成：PASS {0} / FAIL {1} / SKIP {2}", ok, ng, sk)
            If sk > 0 Then tail &= "（含人工跳过项，见报告）"
            TestAppendLog("════════ " & tail & " ════════") : SetTestState(tail, ng > 0)
            ' The report is saved only on a normal finish; the exception path logs the error and
            ' skips the report.
            TestSaveReport(missList, ok, ng, sk, runA, runB, runC)
        Catch ex As Exception
            TestAppendLog("✘ 套件异常终止：" & ex.Message) : SetTestState("套件异常：" & ex.Message, True)
        Finally
            ' Restores the flag and the button states even after an exception.
            _testRunning = False : _btnTestStart.Enabled = True : _btnTestStop.Enabled = False
        End Try
    End Sub
    Private Sub BtnTestStop_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Only raises the flag; the run stops at its next check, and B and C are skipped at the
        ' group boundary.
        _testStop = True : SetTestState("已请求终止：当前步骤结束后停止", False)
    End Sub

#End Region

End Class
