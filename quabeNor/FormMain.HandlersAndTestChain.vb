Partial Public Class FormMain
    Inherits Form

#Region "线程封送 · 日志 · 输出区文本行"

    ''' <summary>建窗体的线程（界面线程）。Mono 在 Load 期间尚未登记句柄的创建线程，InvokeRequired 恒为 False，故另按线程判断。</summary>
    Private ReadOnly _uiThread As Threading.Thread = Threading.Thread.CurrentThread

    ''' <summary>在界面线程执行（工作线程经 Invoke 同步等待；窗体已关闭则丢弃）</summary>
    Private Sub SafeInvoke(act As Action)
        If act Is Nothing OrElse Me.IsDisposed Then Return
        ' Either test is enough to marshal. The recorded thread covers calls from a worker made
        ' while InvokeRequired still reports False.
        If Me.InvokeRequired OrElse Threading.Thread.CurrentThread IsNot _uiThread Then
            Try
                ' EndInvoke blocks the worker until the UI thread has run the action, so the
                ' caller sees its effects once SafeInvoke returns. Any exception raised by
                ' BeginInvoke or EndInvoke is dropped by the empty Catch, and the worker carries
                ' on.
                Me.EndInvoke(Me.BeginInvoke(act))   ' Mono 的 Invoke 在 InvokeRequired=False 时就地执行，BeginInvoke 总是投递
            Catch
                ' 窗口已关闭
            End Try
        Else
            ' On the UI thread the action runs directly and synchronously, with no message posted.
            act.Invoke()
        End If
    End Sub

    ''' <summary>任意线程写主日志（内嵌浏览器/后台任务的日志回调）</summary>
    Private Sub LogUi(msg As String)
        ' Log is only ever called on the UI thread. From any other thread the call goes through
        ' SafeInvoke, which waits until the line has been written.
        If Threading.Thread.CurrentThread IsNot _uiThread Then
            SafeInvoke(Sub() Log(msg, True))
        Else
            Log(msg, True)
        End If
    End Sub

    ''' <summary>数据输出区追加一行文本（单列；表格已有列时写在首列）</summary>
    Private Sub BizOut(line As String)
        ' The row store and the column check are both handled inside SafeInvoke, so _outRows and
        ' the list view only change on the UI thread, whichever thread called BizOut.
        SafeInvoke(Sub()
                       ' A Nothing line is stored as an empty string, so every added row has
                       ' exactly one non-null cell.
                       _outRows.Add(New String() {If(line, "")})
                       ' The single output column is created only when the view has no columns at
                       ' all. A table that already has columns keeps them, and the text lands in
                       ' the first one.
                       If lvBizOut.Columns.Count = 0 Then OutEnsureColumns(1, "输出")
                       OutSyncCount()
                   End Sub)
    End Sub

    ''' <summary>明细弹窗的编辑框（「保存回该行」从这里取回编辑后的各列）</summary>
    Private _bizDetailBox As TextBox

    ''' <summary>明细弹窗当前文本按「 | 」拆回各列，配上列标题，形如「列标题 = 值」</summary>
    Private ReadOnly Property OutColumns As String()
        Get
            ' A missing or closed detail box reads as empty text. Splitting that gives one empty
            ' value, so the first entry becomes "title = " and the rest are bare titles.
            Dim text As String = If(_bizDetailBox Is Nothing OrElse _bizDetailBox.IsDisposed, "", _bizDetailBox.Text)
            ' Line breaks are flattened to spaces first, so text edited across lines stays in one
            ' column. Only the exact separator " | " splits. Example: "A | B|C" gives two values,
            ' "A" and "B|C".
            Dim vals As String() = text.Replace(vbCrLf, " ").Replace(vbLf, " ").Split({" | "}, StringSplitOptions.None)
            ' The array is as long as the larger of the edited value count and OutMaxCols().
            ' Example: 3 values with OutMaxCols() = 5 gives 5 entries, the last two with a title
            ' only. It is never empty, because the split yields at least one value.
            Dim n As Integer = Math.Max(vals.Length, OutMaxCols())
            Dim kps(n - 1) As String
            For i As Integer = 0 To n - 1
                ' Positions past the list view's headers get a generated title 列N, numbered from
                ' 1. Example: the sixth entry with five headers is 列6.
                Dim head As String = If(i < lvBizOut.Columns.Count, lvBizOut.Columns(i).Text, "列" & (i + 1).ToString())
                ' Entries with an edited value read "title = value". Entries beyond the edited
                ' values carry the bare title with no " = ".
                kps(i) = If(i < vals.Length, head & " = " & vals(i), head)
            Next
            Return kps
        End Get
    End Property

    ''' <summary>输出区当前页重绘（行数据改动后刷新显示）</summary>
    Private Sub UpdateOutPage()
        OutSyncCount(True)
    End Sub

#End Region

#Region "业务功能区 · 界面事件"

    ''' <summary>
    ''' Wired as an event handler. It does nothing while the business panel is absent or hidden, so
    ''' no layout is computed for a view that is not shown.
    ''' </summary>
    Private Sub BizInAutoHeight(sender As Object, e As EventArgs)
        ' 行数变化时重排：参数框按行数在 6 至 12 行之间撑高
        If pnlBiz IsNot Nothing AndAlso pnlBiz.Visible Then LayoutBusiness()
    End Sub

    Private Sub LayoutBusinessView(sender As Object, e As EventArgs)
        ' Same guard as BizInAutoHeight, for the events that relayout the whole business view.
        If pnlBiz IsNot Nothing AndAlso pnlBiz.Visible Then LayoutBusiness()
    End Sub

    Private Sub BtnSwWin_Click(sender As Object, e As EventArgs)
        ' The button stays disabled while the toggle runs, so a second click cannot start another
        ' toggle before this one returns.
        btnSwWin.Enabled = False
        Try
            Dim msg As String = BusinessRunner.SwToggleWindow()
            Log("[SW] " & msg, True)
            ' The status is flagged as a warning only when the returned message begins with the
            ' embedded-browser-unavailable text. Any other message shows as normal.
            SetBizStatus(msg, msg.StartsWith("内嵌浏览器不可用"))
        Catch ex As Exception
            Dim inner As Exception = BusinessRunner.GetInner(ex)
            Log("[SW] 内嵌浏览器开关异常：" & inner.Message, True)
            SetBizStatus("内嵌浏览器打开失败：" & inner.Message, True)
        Finally
            ' Finally re-enables the button and refreshes its highlight whether the toggle
            ' succeeded or threw, so the button never stays greyed out.
            btnSwWin.Enabled = True
            RefreshSwWinState()
        End Try
    End Sub

    ''' <summary>内嵌窗体显示/收起时（任意线程）刷新按钮高亮</summary>
    Private Sub EmbedWinVisibilityHandler()
        ' The visibility notice can arrive on any thread, and RefreshSwWinState touches controls,
        ' so the refresh is marshalled to the UI thread.
        SafeInvoke(AddressOf RefreshSwWinState)
    End Sub

    ''' <summary>双击状态框：弹窗显示完整状态信息，并同步复制到剪贴板</summary>
    Private Sub ShowBizStatusDialog(sender As Object, e As EventArgs)
        Dim text As String = txtBizStatus.Text
        Try
            ' Clipboard.SetText rejects empty text, hence the check. Any other clipboard failure
            ' is ignored, so the dialog still appears.
            If text <> "" Then Clipboard.SetText(text)
        Catch
        End Try
        MessageBox.Show(Me, text, "状态信息（已复制到剪贴板）", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

#End Region

#Region "内嵌浏览器通道"

    Private Sub BizEmbedEnsureLogin(portal As String, token As String)
        ' The empty portal is shown with the default label for display only. The empty value
        ' itself is still what goes to SwLoginEmbed.
        Dim pShow As String = If(portal = "", "1（货物申报·默认）", portal)
        Dim ok As Boolean = False
        Try
            ' An exception leaves ok False, so the failure branch below reports it together with
            ' the stored reason.
            ok = BusinessRunner.SwLoginEmbed(portal, token)
        Catch ex As Exception
            Log("[业务] 内嵌浏览器登录异常：" & BusinessRunner.GetInner(ex).Message, True)
        End Try
        ' The button highlight is refreshed after every attempt, successful or not.
        RunOnUi(AddressOf RefreshSwWinState)
        If ok Then
            Log("[业务] 内嵌浏览器登录单一窗口成功（" & pShow & "）", True)
            SetBizStatus("内嵌浏览器登录单一窗口成功（" & pShow & "），通道行选 内嵌浏览器 即可执行查询/列表/导出等功能", False)
        Else
            ' The login's own fail reason takes precedence. Only when it is empty is
            ' EmbedCdpLastError used, and when both are empty the status falls back to a list of
            ' common causes.
            Dim reason As String = If(BusinessRunner.SwLoginLastFailReason <> "", BusinessRunner.SwLoginLastFailReason, BusinessRunner.EmbedCdpLastError)
            Log("[业务] 内嵌浏览器登录单一窗口失败（" & pShow & "）" & If(reason <> "", "｜真因：" & reason, ""), True)
            SetBizStatus("内嵌浏览器登录单一窗口失败（" & pShow & "）" & If(reason <> "", "——" & reason, "——常见原因：WebView2 Runtime 缺失、卡口令不对、网络不通（详见日志）"), True)
        End If
    End Sub

    Private Sub BizEmbedGetQueryList(all As Boolean)
        ' The fetch runs on the calling thread. Only the check and fill are handed to RunOnUi, and
        ' the output is filled only when CheckCdpDicStatus accepts the dictionary.
        Dim dic = BusinessRunner.SwGetQueryList(True, all)
        RunOnUi(Sub()
                    If CheckCdpDicStatus(dic, "报关查询列表", True) Then OutQueryListFill(dic)
                End Sub)
    End Sub

    Private Function BizEmbedFetchSwDec(no As String, pre0 As Integer, mCur As Integer, dataKey As String, titles As String(), what As String, quiet As Boolean) As String
        ' Fetch and fill share the same quiet flag. The string returned comes straight from
        ' DecCheckAndFill for the fetched dictionary.
        Dim fetched As VelreDex.DictionaryCOM.DictionaryCOM = BusinessRunner.SwExportSingleDeclarationRenumbered(no, pre0, mCur, True, quiet)
        Return DecCheckAndFill(fetched, dataKey, titles, what, quiet, True)
    End Function

    Private Sub DecQueryEmbedRun(declType As String, ieFlag As String, closedFlag As String, etpsCategory As String, dateStart As String, dateEnd As String, dateWord As String, dateNav As String)
        ' Without dateNav, dateStart and dateEnd are used as given. With dateNav, the range is
        ' resolved first and both texts are replaced.
        Dim startText As String = dateStart, endText As String = dateEnd, navNote As String = ""
        If dateNav <> "" Then
            Dim navStart, navEnd As Date
            Dim navLabel As String = ""
            Dim navResult As String = DecQueryResolveNav(True, dateWord, dateNav, navStart, navEnd, navLabel)
            ' A result not starting with "ok" is treated as the message to show. It goes to the
            ' result area, and no query is sent.
            If Not navResult.StartsWith("ok") Then
                RunOnUi(Sub() DecQueryResultFill(navResult, dateNav & " 滚动"))
                Return
            End If
            ' Resolved dates are written as eight digits, year then month then day, which is the
            ' same shape as the texts used when no navigation is given.
            startText = navStart.ToString("yyyyMMdd")
            endText = navEnd.ToString("yyyyMMdd")
            ' The resolved range and its label are written back to the form through RunOnUi before
            ' the query is executed.
            RunOnUi(Sub() DecQueryApplyNav(dateWord, dateNav, navLabel, navStart, navEnd))
            navNote = dateNav & " → " & startText & "-" & endText & "；"
        End If
        ' The range text is the optional nav note, then the optional date word, then start-end.
        ' With no nav and no word it is just start-end. The same text labels both the status and
        ' the result.
        Dim rangeText As String = navNote & If(dateWord <> "", dateWord & " ", "") & startText & "-" & endText
        SetBizStatus("内嵌浏览器正在填写查询条件并执行查询（" & rangeText & "）…", False)
        ' The query result string goes to DecQueryResultFill on the UI thread together with the
        ' range text built above.
        Dim result As String = BusinessRunner.SwDecQueryExecute(declType, ieFlag, closedFlag, etpsCategory, startText, endText, True, False)
        RunOnUi(Sub() DecQueryResultFill(result, rangeText))
    End Sub

    ''' <summary>逻辑检查结果：弹窗显示（fillOut=True 时同时填入数据输出区）</summary>
    Private Sub BizReportLogicCheck(lg As Object, source As String, fillOut As Boolean)
        ' A Nothing result is reported in three places (log, warning status, popup) and the method
        ' stops before any indexing.
        If lg Is Nothing Then
            Log("[业务] 逻辑检查失败：未取得" & source & "的数据", True)
            SetBizStatus("逻辑检查失败：未取得" & source & "的数据（请确认已打开报关单详情页）", True)
            ShowLogicCheckPopup("逻辑检查失败：未取得" & source & "的数据（请确认已打开报关单详情页）")
            Return
        End If
        Dim brief As String = ""
        ' Slots 7 and 3 are read defensively. A missing slot or a value that cannot convert leaves
        ' the text empty instead of throwing.
        Try : brief = CStr(lg(7)) : Catch : End Try
        Dim logic As String = ""
        Try : logic = CStr(lg(3)) : Catch : End Try
        ' The output area is filled before the failure test, so when fillOut is True even a failed
        ' check reaches LogicCheckResultFill.
        If fillOut Then LogicCheckResultFill(lg, "")
        ' Failure means slot 7 starts with the fetch-failure marker, or both slots are empty.
        Dim failed As Boolean = brief.StartsWith("* 逻辑校验取数失败") OrElse (brief = "" AndAlso logic = "")
        ' On failure the body is slot 7, or a fixed no-return text when slot 7 is empty. Otherwise
        ' both slots are joined with a line break only when both are present and slot 3 does not
        ' start with the 统一编号 marker. Failing that, slot 3 is used if non-empty, else slot 7.
        ' Example: brief "B" with logic "* 统一编号：…" shows only the logic text.
        Dim body As String = If(failed, If(brief = "", "逻辑校验无返回", brief), If(brief <> "" AndAlso logic <> "" AndAlso Not logic.StartsWith("* 统一编号："), brief & vbLf & logic, If(logic <> "", logic, brief)))
        ShowLogicCheckPopup(body)
        ' Line breaks become " / " so the log entry stays on one line.
        Log("[业务] 报关单逻辑检查（" & source & "）：" & body.Replace(vbLf, " / "), True)
        ' Success reads 逻辑检查完成（source，结果见弹窗）. Failure reads 逻辑检查失败：source and is flagged as a
        ' warning.
        SetBizStatus(If(failed, "逻辑检查失败：", "逻辑检查完成（") & source & If(failed, "", "，结果见弹窗）"), failed)
    End Sub

#End Region

#Region "安装 / 卸载（提权重开后自动继续）"

    Private Sub InstallAfterElevated(sender As Object, e As EventArgs)
        ' The handler detaches itself before doing anything, so the install continues only once
        ' even if Shown is raised again.
        RemoveHandler Me.Shown, AddressOf InstallAfterElevated
        Log("[提权] 已以管理员身份重开，继续安装", True)
        OnInstall(sender, e)
    End Sub

    Private Sub UninstallAfterElevated(sender As Object, e As EventArgs)
        ' Detaches itself first for the same reason, so the uninstall resumes only once.
        RemoveHandler Me.Shown, AddressOf UninstallAfterElevated
        Log("[提权] 已以管理员身份重开，继续卸载", True)
        OnUninstall(sender, e)
    End Sub

#End Region

#Region "环境配置维护视图"

    ''' <summary>维护状态栏（任意线程）</summary>
    Private Sub SetMaintStatus(text As String, isWarn As Boolean)
        SafeInvoke(Sub()
                       ' Returns quietly if the status box has not been created yet. Null or empty
                       ' text restores MaintDefaultStatus.
                       If txtMaintStatus Is Nothing Then Return
                       txtMaintStatus.Text = If(String.IsNullOrEmpty(text), MaintDefaultStatus, text)
                       ' Warnings use a red tone, and normal messages a grey-blue one.
                       txtMaintStatus.ForeColor = If(isWarn, Color.FromArgb(200, 60, 50), Color.FromArgb(90, 100, 110))
                   End Sub)
    End Sub

    ''' <summary>维护操作执行中锁定按钮；btn 给出时其文字改为「执行中…」，结束后恢复</summary>
    Private Sub SetMaintBusy(busy As Boolean, btn As Button)
        SafeInvoke(Sub()
                       ' The same six maintenance buttons are toggled together. Any that are not
                       ' created yet are skipped.
                       For Each b As Button In New Button() {btnExecute, btnDownload, btnSelAll, btnSelNone, btnInstall, btnUninstall}
                           If b IsNot Nothing Then b.Enabled = Not busy
                       Next
                       If btn IsNot Nothing Then
                           If busy Then
                               ' The original caption is saved only once, so a repeated busy call
                               ' on the same button cannot overwrite it with 执行中….
                               If Not _busyBtnTexts.ContainsKey(btn) Then _busyBtnTexts(btn) = btn.Text
                               btn.Text = "执行中…"
                           ElseIf _busyBtnTexts.ContainsKey(btn) Then
                               btn.Text = _busyBtnTexts(btn)
                               _busyBtnTexts.Remove(btn)
                           End If
                       End If
                       Me.UseWaitCursor = busy
                   End Sub)
    End Sub

    ''' <summary>服务器清单中文件名含 key 的最新一项；无则 Nothing</summary>
    Private Function FindObsItem(all As List(Of ObsClient.ObsItem), key As String) As ObsClient.ObsItem
        If all Is Nothing Then Return Nothing
        ' Matching is a case-insensitive substring test on the file name, and the newest
        ' LastModified among matches wins. A null list or no match gives Nothing.
        Return all.Where(Function(x) x.FileName.IndexOf(key, StringComparison.OrdinalIgnoreCase) >= 0).OrderByDescending(Function(x) x.LastModified).FirstOrDefault()
    End Function

    ''' <summary>保存目录下与服务器文件同底名（去掉8位日期后文件名相同）的本地文件，取日期最新者；无则 Nothing</summary>
    Private Function FindLocalFileByBase(saveDir As String, fileName As String) As String
        If Not IO.Directory.Exists(saveDir) Then Return Nothing
        ' Every run of eight digits is removed and the rest lowercased, so names differing only in
        ' those digits compare equal. Example: Tool12345678.exe and tool87654321.EXE both reduce
        ' to tool.exe.
        Dim baseName As String = System.Text.RegularExpressions.Regex.Replace(fileName, "\d{8}", "").ToLower()
        Dim best As String = Nothing
        Dim bestVer As Long = -1
        For Each f In IO.Directory.GetFiles(saveDir)
            Dim n As String = IO.Path.GetFileName(f)
            If System.Text.RegularExpressions.Regex.Replace(n, "\d{8}", "").ToLower() <> baseName Then Continue For
            Dim ver As Long = 0
            ' Only the first eight-digit run counts as the version. A name without one parses to
            ' 0, which still beats the starting -1, so such a file is returned when nothing with
            ' digits matches.
            Long.TryParse(System.Text.RegularExpressions.Regex.Match(n, "\d{8}").Value, ver)
            ' Strict greater-than means that on equal versions the first file listed by GetFiles
            ' is kept.
            If ver > bestVer Then bestVer = ver : best = f
        Next
        Return best
    End Function

    ''' <summary>服务器清单：预取已完成则用预取结果，否则当场拉取（失败记日志返回 Nothing）</summary>
    Private Function ServerListOrFetch() As List(Of ObsClient.ObsItem)
        Try
            ' The prefetched list is used only when serverListTask finished successfully with a
            ' non-null result. A faulted, cancelled or still-running task falls through to a fresh
            ' GetObsBucketList call, without waiting.
            If serverListTask IsNot Nothing AndAlso serverListTask.Status = TaskStatus.RanToCompletion AndAlso serverListTask.Result IsNot Nothing Then Return serverListTask.Result
            Return GetObsBucketList()
        Catch ex As Exception
            ' Logged through LogUi because this runs on background threads. Nothing tells callers
            ' there is no list.
            LogUi("[清单] ✘ 获取失败：" & BusinessRunner.GetInner(ex).Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>首次完整配置（后台线程）：组件安装注册 → 主目录 → cqxx 文件夹/工作簿归位 → WPS 宏插件 → Chrome 配置</summary>
    Private Sub RunFirstSetup()
        ' Steps are ordered name-action pairs run in list order. The steps that work through the
        ' form are wrapped in SafeInvoke so this background method can drive them.
        Dim steps As New List(Of KeyValuePair(Of String, Action)) From {
            New KeyValuePair(Of String, Action)("VelreDex 组件安装注册", Sub() SafeInvoke(Sub() DoInstall(True, False))),
            New KeyValuePair(Of String, Action)("建立昕熙软件主目录", Sub()
                                                                  ' A False from EnsureXxMainDir is turned into an
                                                                  ' exception so the loop records this step as failed.
                                                                  If Not XxMaintain.EnsureXxMainDir(ServerListOrFetch()) Then Throw New Exception("主目录未建立完善（详见日志）")
                                                              End Sub),
            New KeyValuePair(Of String, Action)("cqxx 文件夹更新 / 程序工作簿归位", Sub()
                                                                             XxMaintain.UpdateTorvevelFolder()
                                                                             XxMaintain.DeployWorkbooks()
                                                                         End Sub),
            New KeyValuePair(Of String, Action)("WPS 宏插件智能检测安装", Sub() SafeInvoke(Sub() EnsureWpsVbaIfNeeded(True))),
            New KeyValuePair(Of String, Action)("Chrome 批量配置", Sub() SafeInvoke(Sub() _chromeConfigAction.Invoke(True)))}
        Dim failed As New List(Of String)
        LogUi("[首次配置] 开始首次完整配置（共 " & steps.Count & " 步）")
        ' Each step has its own Try, so a failing step is recorded and the remaining steps still
        ' run.
        For i As Integer = 0 To steps.Count - 1
            SetMaintStatus("首次完整配置 " & (i + 1) & "/" & steps.Count & "：" & steps(i).Key & "…", False)
            LogUi("[首次配置] " & (i + 1) & "/" & steps.Count & " " & steps(i).Key)
            Try
                steps(i).Value.Invoke()
            Catch ex As Exception
                failed.Add(steps(i).Key)
                LogUi("[首次配置] ✘ " & steps(i).Key & "：" & BusinessRunner.GetInner(ex).Message)
            End Try
        Next
        ' Example: with the second and fourth steps failing, the summary ends 未完成：second、fourth
        ' and the status is flagged as a warning.
        Dim summary As String = If(failed.Count = 0, "首次完整配置完成", "首次完整配置结束，未完成：" & String.Join("、", failed))
        LogUi("[首次配置] " & summary)
        SetMaintStatus(summary, failed.Count > 0)
    End Sub

    Private Sub BtnExecute_Click(sender As Object, e As EventArgs)
        ' _maintBusy is set here and cleared on the UI thread in the worker's Finally, so a click
        ' during a batch is ignored and only one batch runs at a time.
        If _maintBusy Then Return
        ' The checked names are copied before the task starts, so the worker never reads the list
        ' box.
        Dim items As New List(Of String)
        For Each it In clbMaint.CheckedItems
            items.Add(it.ToString())
        Next
        If items.Count = 0 Then SetMaintStatus("请先勾选左侧【配置项目】再点【执行操作】", True) : Return
        _maintBusy = True
        SetMaintBusy(True, btnExecute)
        ' Items run in the order they were checked, on a pool thread. Each has its own Try, and
        ' both a False return and an exception add to the unfinished count.
        Task.Run(Sub()
                     Dim failN As Integer = 0
                     Try
                         For i As Integer = 0 To items.Count - 1
                             Dim name As String = items(i)
                             SetMaintStatus("正在执行（" & (i + 1) & "/" & items.Count & "）：" & name, False)
                             LogUi("[维护] ▶ " & name)
                             Try
                                 If Not RunMaintItem(name) Then failN += 1 : LogUi("[维护] ✘ " & name & " 未完成（详见日志）")
                             Catch ex As Exception
                                 failN += 1
                                 LogUi("[维护] ✘ " & name & "：" & BusinessRunner.GetInner(ex).Message)
                             End Try
                         Next
                         ' Example: 4 items with 1 unfinished reports 执行结束：4 项，未完成 1 项 as a
                         ' warning. With none unfinished it reports 全部完成.
                         SetMaintStatus("执行结束：" & items.Count & " 项" & If(failN > 0, "，未完成 " & failN & " 项（详见日志）", "，全部完成"), failN > 0)
                     Finally
                         ' Runs even if the loop or status update throws, so the busy flag,
                         ' buttons, captions and cursor are always released.
                         SafeInvoke(Sub()
                                        _maintBusy = False
                                        SetMaintBusy(False, btnExecute)
                                    End Sub)
                     End Try
                 End Sub)
    End Sub

    ''' <summary>执行一个配置项目（后台线程）；返回是否完成</summary>
    Private Function RunMaintItem(name As String) As Boolean
        ' Cases with no explicit Return fall through to Return True and count as completed unless
        ' they throw. Only the WPS macro install, the embedded-browser kill and an unknown name
        ' can report False.
        Select Case name
            Case "完整安装运行环境"
                ' Target processes are ended before the full setup. RunFirstSetup records its own
                ' step failures, so this item still reports completed when some steps fail.
                XxMaintain.KillTargetProcesses(False)
                RunFirstSetup()
            Case "安装wps宏插件"
                Return XxMaintain.InstallWpsVba(ServerListOrFetch())
            Case "cqxx文件夹更新"
                XxMaintain.UpdateTorvevelFolder()
            Case "安装wps15374版"
                InstallWps15374ViaDownload(ServerListOrFetch())
            Case "取消wps沙箱保护"
                XxMaintain.OpenWpsSandboxHelp()
            Case "限制wps自动升级"
                XxMaintain.RestrictWpsUpgrade()
            Case "结束chrome进程"
                Dim n As Integer = 0
                ' Each chrome and chromedriver process is killed and given up to three seconds to
                ' exit. It is counted once Kill and the wait return without throwing, and a
                ' process that throws is skipped.
                For Each p In Process.GetProcessesByName("chrome").Concat(Process.GetProcessesByName("chromedriver"))
                    Try
                        p.Kill() : p.WaitForExit(3000) : n += 1
                    Catch
                    End Try
                Next
                LogUi("[维护] 已结束 chrome/chromedriver 进程 " & n & " 个")
            Case "结束内嵌浏览器"
                Return XxMaintain.KillEmbedBrowserProcesses()
            Case "检查工作簿宏环境"
                ' The dialog builder creates and shows forms, so it is marshalled to the UI
                ' thread.
                SafeInvoke(AddressOf ShowMacroEnvCheck)
            Case "验证检测"
                XxMaintain.VerificationTest()
            Case "通关业务全链测试"
                BizTestOpenWindow()
            Case Else
                LogUi("[维护] 未知配置项目：" & name)
                Return False
        End Select
        Return True
    End Function

    ''' <summary>检查工作簿宏环境：列出 Excel/WPS 打开的工作簿，单击一项即检查（只读）</summary>
    Private Sub ShowMacroEnvCheck()
        Dim books As List(Of String) = BusinessRunner.ListWorkbooks()
        If books Is Nothing OrElse books.Count = 0 Then
            Log("[宏环境] 未检测到打开的工作簿（Excel/WPS 未打开，或本程序以管理员运行无法附着）", True)
            SetMaintStatus("未检测到打开的工作簿：请先打开要检查的工作簿", True)
            Return
        End If
        ' The dialog is modeless and owned by this form, so the main window stays usable while
        ' workbooks are checked one by one.
        Dim dlg As New Form() With {.Text = "检查工作簿宏环境（单击一项开始检查）", .Size = New Size(480, 360), .StartPosition = FormStartPosition.CenterParent, .ShowInTaskbar = False, .MinimizeBox = False}
        Dim lst As New ListBox() With {.Dock = DockStyle.Fill, .Font = New Font("微软雅黑", 10.5F), .IntegralHeight = False}
        lst.Items.AddRange(books.Cast(Of Object)().ToArray())
        ' Each click re-runs the check for the selected workbook. With nothing selected it does
        ' nothing.
        AddHandler lst.Click, Sub()
                                  If lst.SelectedIndex < 0 Then Return
                                  Dim wbName As String = lst.SelectedItem.ToString()
                                  Dim summary As String = ""
                                  Try
                                      Dim r = BusinessRunner.NewExcelHelper().CheckMacroEnv("excel", wbName)
                                      ' The result's summary entry is what gets logged and shown.
                                      ' Any exception becomes the shown text instead.
                                      summary = CStr(r("summary"))
                                  Catch ex As Exception
                                      summary = "检查失败：" & BusinessRunner.GetInner(ex).Message
                                  End Try
                                  Log("[宏环境] " & wbName & "：" & summary.Replace(vbCrLf, " / "), True)
                                  MessageBox.Show(dlg, summary, "宏环境 · " & wbName, MessageBoxButtons.OK, MessageBoxIcon.Information)
                              End Sub
        dlg.Controls.Add(lst)
        dlg.Show(Me)
    End Sub

    Private Sub ClbMaint_MouseMove(sender As Object, e As MouseEventArgs)
        Dim idx As Integer = clbMaint.IndexFromPoint(e.Location)
        ' The tooltip is reset only when the hovered index changes, not on every move. An index of
        ' -1 means no item under the pointer and shows MaintDefaultTip.
        If idx = _lastHoverIdxMaint Then Return
        _lastHoverIdxMaint = idx
        tipMaint.SetToolTip(clbMaint, If(idx >= 0, XxConstants.GetMaintTip(clbMaint.Items(idx).ToString()), MaintDefaultTip))
    End Sub

    Private Sub ClbMaint_MouseLeave(sender As Object, e As EventArgs)
        ' -2 matches no index IndexFromPoint can return, so the next move into the list always
        ' refreshes the tooltip.
        _lastHoverIdxMaint = -2
    End Sub

    Private Sub ClbMaint_ItemCheck(sender As Object, e As ItemCheckEventArgs)
        ' Reacts only to an item being checked, and stays silent during a batch so the progress
        ' status is not overwritten.
        If e.NewValue <> CheckState.Checked OrElse _maintBusy Then Return
        Dim tip As String = XxConstants.GetMaintTip(clbMaint.Items(e.Index).ToString())
        If tip <> "" Then SetMaintStatus("【" & clbMaint.Items(e.Index).ToString() & "】" & vbCrLf & tip, False)
    End Sub

    Private Sub ClbMaint_SelectedIndexChanged(sender As Object, e As EventArgs)
        ' While a batch runs, selection changes leave the status alone. An item without a tip
        ' shows the default tip.
        If clbMaint.SelectedIndex < 0 OrElse _maintBusy Then Return
        Dim tip As String = XxConstants.GetMaintTip(clbMaint.SelectedItem.ToString())
        SetMaintStatus(If(tip = "", MaintDefaultTip, "【" & clbMaint.SelectedItem.ToString() & "】" & vbCrLf & tip), False)
    End Sub

    Private Sub ClbDownloads_MouseMove(sender As Object, e As MouseEventArgs)
        Dim idx As Integer = clbDownloads.IndexFromPoint(e.Location)
        If idx = _lastHoverIdxDl Then Return
        _lastHoverIdxDl = idx
        ' Separator entries and empty space get an empty tooltip.
        Dim tip As String = If(idx >= 0 AndAlso Not IsSeparatorItem(clbDownloads.Items(idx).ToString()), XxConstants.GetTip(clbDownloads.Items(idx).ToString()), "")
        tipMaint.SetToolTip(clbDownloads, tip)
    End Sub

    Private Sub ClbDownloads_MouseLeave(sender As Object, e As EventArgs)
        _lastHoverIdxDl = -2
    End Sub

    Private Sub ClbDownloads_SelectedIndexChanged(sender As Object, e As EventArgs)
        If clbDownloads.SelectedIndex < 0 OrElse _maintBusy Then Return
        Dim name As String = clbDownloads.SelectedItem.ToString()
        ' Separator entries never change the status.
        If IsSeparatorItem(name) Then Return
        Dim tip As String = XxConstants.GetTip(name)
        SetMaintStatus(name & If(tip <> "", vbCrLf & tip, ""), False)
    End Sub

    Private Sub LstPlaces_MouseMove(sender As Object, e As MouseEventArgs)
        Dim idx As Integer = lstPlaces.IndexFromPoint(e.Location)
        If idx = _lastHoverIdxPlace Then Return
        _lastHoverIdxPlace = idx
        ' Empty space under the items clears the tooltip.
        tipMaint.SetToolTip(lstPlaces, If(idx >= 0, "双击或点【打开】：" & lstPlaces.Items(idx).ToString(), ""))
    End Sub

    Private Sub LstPlaces_MouseLeave(sender As Object, e As EventArgs)
        _lastHoverIdxPlace = -2
    End Sub

    Private Sub LstPlaces_SelectedIndexChanged(sender As Object, e As EventArgs)
        If lstPlaces.SelectedIndex < 0 OrElse _maintBusy Then Return
        SetMaintStatus("常用位置：" & lstPlaces.SelectedItem.ToString() & "（双击或点【打开】）", False)
    End Sub

    Private Sub LstPlaces_DoubleClick(sender As Object, e As EventArgs)
        ' Double-click reuses the button handler, so both share the same no-selection warning.
        BtnOpenPlace_Click(sender, e)
    End Sub

    Private Sub BtnOpenPlace_Click(sender As Object, e As EventArgs)
        ' Without a selection the user is warned in the status bar and nothing is opened.
        If lstPlaces.SelectedIndex < 0 Then SetMaintStatus("请先在【常用位置】列表选中一项", True) : Return
        Dim name As String = lstPlaces.SelectedItem.ToString()
        Log("[位置] 打开 " & name, True)
        XxMaintain.OpenCommonPlace(name)
    End Sub

#End Region

#Region "通关业务全链测试：测试项、分组执行、人工门、续跑"

    ''' <summary>测试项清单：组A Chrome 全链 / 组B 内嵌全链 / 组C 核注清单（Chrome）</summary>
    Private Function BizTestBuildItems() As List(Of TestItem)
        Dim items As New List(Of TestItem)
        Dim add = Sub(no As String, name As String, func As String, kind As String, hint As String, minRows As Integer, limitRows As Integer, fillAssert As Boolean, slotReplace As Boolean)
                      ' The group is the first character of the number, and the category follows
                      ' from it: A is Chrome, B the embedded browser, anything else 核注清单.
                      items.Add(New TestItem With {.No = no, .Grp = no.Substring(0, 1), .Name = name, .FuncName = func, .Kind = kind,
                            .Cat = If(no.StartsWith("A"), "Chrome", If(no.StartsWith("B"), "内嵌浏览器", "核注清单")), .Hint = hint,
                            .MinRows = minRows, .LimitRows = limitRows, .FillAssert = fillAssert, .SlotReplace = slotReplace})
                  End Sub
        ' Manual gates have kind 人工 and an empty function name. Every gate uses MinRows -1,
        ' LimitRows 0 and both flags off; only the hint differs.
        add("A1", "人工门：打开 Chrome（9222 调试快捷方式）", "", "人工", "用桌面【Chrome 9222】快捷方式打开 Chrome，完成后点继续", -1, 0, False, False)
        add("A2", "登录单一窗口", "登录单一窗口", "自动", "", -1, 0, False, False)
        add("A3", "人工门：确认已进入报关数据查询页", "", "人工", "在 Chrome 打开【报关数据查询】页面，完成后点继续", -1, 0, False, False)
        add("A4", "报关数据查询", "报关数据查询", "自动", "", -1, 0, False, False)
        ' Among automatic items, MinRows is 1 or -1, LimitRows 0, 1 or 2, and FillAssert and
        ' SlotReplace are each set on some items. These values travel with the item to TestRunOne.
        add("A5", "获取报关查询列表", "获取报关查询列表", "自动", "", 1, 0, False, True)
        add("A6", "下载报关单（前2票）", "下载报关单", "自动", "", -1, 2, False, False)
        add("A7", "批量导出报关单（批量填表）", "批量导出报关单", "自动", "", -1, 2, True, False)
        add("A8", "批量导出报关单（输出区合并）", "批量导出报关单", "自动", "", 1, 2, False, True)
        add("A9", "人工门：打开报关单录入页", "", "人工", "在 Chrome 打开一票空白报关单录入页，完成后点继续", -1, 0, False, False)
        add("A10", "导入报关单数据", "导入报关单数据", "自动", "", -1, 1, False, False)
        add("A11", "人工门：打开报关单详情页", "", "人工", "在 Chrome 打开一票报关单详情页，完成后点继续", -1, 0, False, False)
        add("A12", "报关单逻辑检查", "报关单逻辑检查", "自动", "", 1, 0, False, False)
        add("B1", "人工门：打开内嵌浏览器", "", "人工", "点顶栏【内嵌浏览器】按钮打开窗口，完成后点继续", -1, 0, False, False)
        add("B2", "人工门：内嵌浏览器登录单一窗口", "", "人工", "在内嵌窗口登录单一窗口并进入报关数据查询页，完成后点继续", -1, 0, False, False)
        add("B3", "报关数据查询（内嵌）", "报关数据查询", "自动", "", -1, 0, False, False)
        add("B4", "获取报关查询列表（内嵌）", "获取报关查询列表", "自动", "", 1, 0, False, True)
        add("B5", "下载报关单（内嵌，前2票）", "下载报关单", "自动", "", -1, 2, False, False)
        add("B6", "批量导出报关单（内嵌，输出区合并）", "批量导出报关单", "自动", "", 1, 2, False, True)
        add("B7", "批量导出报关单（内嵌，批量填表）", "批量导出报关单", "自动", "", -1, 2, True, False)
        add("B8", "人工门：内嵌浏览器打开报关单录入页", "", "人工", "在内嵌窗口打开一票空白报关单录入页，完成后点继续", -1, 0, False, False)
        add("B9", "导入报关单数据（内嵌）", "导入报关单数据", "自动", "", -1, 1, False, False)
        add("B10", "人工门：内嵌浏览器打开报关单详情页", "", "人工", "在内嵌窗口打开一票报关单详情页，完成后点继续", -1, 0, False, False)
        add("B11", "报关单逻辑检查（内嵌）", "报关单逻辑检查", "自动", "", 1, 0, False, False)
        add("C1", "人工门：打开核注清单查询页", "", "人工", "在 Chrome 打开加工贸易【核注清单查询】页面，完成后点继续", -1, 0, False, False)
        add("C2", "核注数据查询", "核注数据查询", "自动", "", -1, 0, False, False)
        add("C3", "获取核注清单查询列表", "获取核注清单查询列表", "自动", "", 1, 0, False, True)
        add("C4", "批量导出核注清单（输出区表体）", "批量导出核注清单", "自动", "", 1, 2, False, True)
        add("C5", "批量导出核注清单（批量填表）", "批量导出核注清单", "自动", "", -1, 2, True, False)
        add("C6", "导入核注清单数据", "导入核注清单数据", "自动", "先在 Chrome 打开一票核注清单录入页", -1, 1, False, False)
        Return items
    End Function

    ''' <summary>测试项清单填入测试窗体列表（附上轮结果）</summary>
    Private Sub BizTestFillItems()
        ' The list is cached so a row index in the list view maps straight to _itemsCache, which
        ' the double-click handler relies on.
        _itemsCache = BizTestBuildItems()
        _lstTestItems.BeginUpdate()
        _lstTestItems.Items.Clear()
        For Each it As TestItem In _itemsCache
            Dim res As String = ""
            ' Items with no recorded result show an empty third column.
            _lastOutcome.TryGetValue(it.No, res)
            _lstTestItems.Items.Add(New ListViewItem(New String() {it.No, it.Name, res}))
        Next
        _lstTestItems.EndUpdate()
    End Sub

    Private Sub BizTestMarkItem(no As String, outcome As String)
        ' The outcome is recorded even when the test window is gone, so the next fill and a
        ' resumed run still see it.
        _lastOutcome(no) = outcome
        If _lstTestItems Is Nothing OrElse _lstTestItems.IsDisposed Then Return
        For Each lvi As ListViewItem In _lstTestItems.Items
            ' Rows are matched by the number in the first column, and the result goes in the
            ' third.
            If lvi.Text = no Then lvi.SubItems(2).Text = outcome
        Next
    End Sub

    ''' <summary>跑一组测试项；resumeRun 时上轮已 PASS 的项跳过（计入 PASS）</summary>
    Private Sub RunTestGroup(grp As String, allItems As List(Of TestItem), ByRef ok As Integer, ByRef ng As Integer, ByRef sk As Integer, report As List(Of String), resumeRun As Boolean)
        ' Filtering keeps the order from BizTestBuildItems, so a group runs in list order.
        Dim items As List(Of TestItem) = allItems.Where(Function(x) x.Grp = grp).ToList()
        TestAppendLog("──── 组" & grp & " 开始（" & items.Count & " 项）────")
        For i As Integer = 0 To items.Count - 1
            Dim it As TestItem = items(i)
            ' The stop flag is checked before each item. The count of items not run includes the
            ' current one.
            If _testStop Then TestAppendLog("■ 已终止：组" & grp & " 余下 " & (items.Count - i) & " 项未执行") : Exit For
            Dim prev As String = ""
            ' On a resumed run only a recorded PASS is skipped and counted as ok. FAIL, SKIP or no
            ' record reruns the item.
            If resumeRun AndAlso _lastOutcome.TryGetValue(it.No, prev) AndAlso prev = "PASS" Then
                ok += 1
                report.Add(it.No & " PASS（续跑：沿用上轮结果）")
                TestAppendLog("↷ " & it.No & " " & it.Name & " 上轮已 PASS，跳过")
                Continue For
            End If
            If it.Kind = "人工" Then
                ' A continued gate adds to ok and a skipped or stopped gate to sk. An automatic
                ' item adds to ok when TestRunOne returns an empty string, and to ng otherwise.
                ' Example: three items with one gate skipped and one failure give ok 1, ng 1, sk
                ' 1.
                If TestGateAsk(it, i + 1, items.Count) = 1 Then
                    ok += 1 : report.Add(it.No & " PASS 人工确认") : BizTestMarkItem(it.No, "PASS")
                Else
                    sk += 1 : report.Add(it.No & " SKIP 人工跳过") : BizTestMarkItem(it.No, "SKIP")
                End If
            Else
                If TestRunOne(it, report) = "" Then
                    ok += 1 : BizTestMarkItem(it.No, "PASS")
                Else
                    ng += 1 : BizTestMarkItem(it.No, "FAIL")
                End If
            End If
        Next
    End Sub

    ''' <summary>人工门：弹出提示等人工完成；返回 1=继续，0=跳过/终止</summary>
    Private Function TestGateAsk(it As TestItem, pos As Integer, total As Integer) As Integer
        ' The gate window and its labels are built once and reused. They are rebuilt only after
        ' the window has been disposed.
        If _frmGate Is Nothing OrElse _frmGate.IsDisposed Then
            _frmGate = New Form() With {.Text = "人工门", .Size = New Size(460, 240), .StartPosition = FormStartPosition.CenterScreen, .TopMost = True, .FormBorderStyle = FormBorderStyle.FixedDialog, .MinimizeBox = False, .MaximizeBox = False, .ShowInTaskbar = False, .BackColor = Color.White}
            _lblGateCat = New Label() With {.Location = New Point(16, 12), .AutoSize = True, .Font = New Font("微软雅黑", 10.0F, FontStyle.Bold)}
            _lblGatePos = New Label() With {.Location = New Point(300, 14), .AutoSize = True, .ForeColor = Color.Gray}
            _lblGateText = New Label() With {.Location = New Point(16, 44), .Size = New Size(420, 96), .Font = New Font("微软雅黑", 10.0F)}
            Dim btnGo As New Button() With {.Text = "继续", .Location = New Point(232, 150), .Size = New Size(96, 32)}
            Dim btnSkip As New Button() With {.Text = "跳过", .Location = New Point(338, 150), .Size = New Size(96, 32)}
            AddHandler btnGo.Click, Sub() _gateResult = 1
            AddHandler btnSkip.Click, Sub() _gateResult = 0
            ' Closing the window while waiting counts as skip, and a choice already made is kept.
            AddHandler _frmGate.FormClosing, Sub(o, ev)
                                                 If _gateResult = -1 Then _gateResult = 0
                                             End Sub
            _frmGate.Controls.AddRange(New Control() {_lblGateCat, _lblGatePos, _lblGateText, btnGo, btnSkip})
        End If
        _lblGateCat.Text = it.No & " · " & it.Cat
        _lblGatePos.Text = "第 " & pos & "/" & total & " 项"
        _lblGateText.Text = it.Name & vbCrLf & it.Hint
        ' -1 marks waiting. It is reset before Show so a value left from the previous gate cannot
        ' end this wait at once.
        _gateResult = -1
        TestAppendLog("⏸ " & it.No & " 等待人工：" & it.Hint)
        SetTestState("等待人工：" & it.No & " " & it.Name, False)
        _frmGate.Show()
        ' Pumps messages with DoEvents and sleeps 50 ms per round, so the gate buttons and the
        ' stop control stay responsive while the caller waits here. The wait ends on a button, on
        ' closing, or on _testStop.
        Do While _gateResult = -1 AndAlso Not _testStop
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        If _frmGate IsNot Nothing AndAlso Not _frmGate.IsDisposed Then _frmGate.Hide()
        ' A stop overrides a continue, so a stopped gate always returns 0.
        Dim r As Integer = If(_gateResult = 1 AndAlso Not _testStop, 1, 0)
        TestAppendLog(If(r = 1, "▶ " & it.No & " 人工已完成，继续", "↷ " & it.No & " 人工跳过"))
        Return r
    End Function

    ''' <summary>续跑询问：0=接着跑（上轮 PASS 项跳过），1=全部重跑，2=取消</summary>
    Private Function TestResumeAsk(prevFail As Integer) As Integer
        ' The message box is owned by the test window when it exists, otherwise by this form.
        Dim dr As DialogResult = MessageBox.Show(If(_frmTest, CType(Me, IWin32Window)),
            "上轮有 " & prevFail & " 项未通过。" & vbCrLf & vbCrLf & "是 = 接着跑（上轮 PASS 项自动跳过）" & vbCrLf & "否 = 全部重跑" & vbCrLf & "取消 = 不开始",
            "续跑", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        If dr = DialogResult.Yes Then Return 0
        If dr = DialogResult.No Then Return 1
        ' Cancel, and closing the box (which reports Cancel), both return 2.
        Return 2
    End Function

    ''' <summary>双击测试状态行：弹窗显示完整信息，并复制到剪贴板</summary>
    Private Sub ShowDoubleClickBiz()
        ' A test window not yet built gives empty text, and then the dialog shows empty and
        ' nothing is copied.
        Dim text As String = If(_lblTestState Is Nothing, "", _lblTestState.Text)
        Try
            If text <> "" Then Clipboard.SetText(text)
        Catch
        End Try
        MessageBox.Show(If(_frmTest, CType(Me, IWin32Window)), text, "测试状态（已复制到剪贴板）", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>双击测试项：只执行这一项</summary>
    Private Sub LstTestItems_DoubleClick(sender As Object, e As EventArgs)
        ' Ignored while any run is active, with nothing selected, or before the items were built.
        If _testRunning OrElse _lstTestItems.SelectedIndices.Count = 0 OrElse _itemsCache Is Nothing Then Return
        ' The selected row index goes directly into _itemsCache, which holds because
        ' BizTestFillItems filled the rows from that same list in order.
        Dim it As TestItem = _itemsCache(_lstTestItems.SelectedIndices(0))
        ' The same running and stop flags as a group run are set, so the stop button works for
        ' this single item too.
        _testRunning = True : _testStop = False : _btnTestStart.Enabled = False : _btnTestStop.Enabled = True
        Try
            TestAppendLog("")
            TestAppendLog("════════ 单项执行 " & it.No & " " & Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " ════════")
            If it.Kind = "人工" Then
                BizTestMarkItem(it.No, If(TestGateAsk(it, 1, 1) = 1, "PASS", "SKIP"))
            Else
                ' A throwaway report list is passed, so a single run adds nothing to any group
                ' report. The PASS or FAIL is still recorded for later resumed runs.
                BizTestMarkItem(it.No, If(TestRunOne(it, New List(Of String)) = "", "PASS", "FAIL"))
            End If
        Catch ex As Exception
            TestAppendLog("✘ 单项异常：" & ex.Message) : SetTestState("单项异常：" & ex.Message, True)
        Finally
            ' Flags and buttons are restored even if the item throws.
            _testRunning = False : _btnTestStart.Enabled = True : _btnTestStop.Enabled = False
        End Try
    End Sub

#End Region

#Region "后台回调的闭包状态（BizOutDiag / OutDecAfterFetch）"

    ''' <summary>BizOutDiag 的闭包：在界面线程把诊断文本写入数据输出区</summary>
    Private NotInheritable Class BizOutDiagClosure
        ''' <summary>
        ''' Carries the form and text, so Run can be handed over as a parameterless callback that
        ''' writes the line through BizOut.
        ''' </summary>
        Public owner As FormMain
        Public msg As String
        Public Sub Run()
            owner.BizOut(msg)
        End Sub
    End Class

    ''' <summary>OutDecAfterFetch 的闭包：在界面线程把取回的报关单数据写入数据输出区</summary>
    Private NotInheritable Class OutDecAfterFetchClosure
        Public owner As FormMain
        Public dic As VelreDex.DictionaryCOM.DictionaryCOM
        Public dataKey As String
        Public titles As String()
        Public what As String
        ''' <summary>
        ''' Run forwards all four captured values unchanged to OutDecSheet on the captured form.
        ''' </summary>
        Public Sub Run()
            owner.OutDecSheet(dic, dataKey, titles, what)
        End Sub
    End Class

#End Region

End Class
