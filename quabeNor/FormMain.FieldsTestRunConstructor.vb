' Holds the state shared across the main form's partial class: busy flags, output-area rows and
' sort state, column title arrays and test-run gates. It also holds the test runner, the
' constructor and window-bounds persistence. Each test item passes through TestRunOne, which
' rewrites parameter lines in txtBizIn via TestPrefillParam, runs the function and, for downloads,
' polls the status text. It then compares before and after snapshots to build a pass or fail
' message, which goes to the log and a report list that TestSaveReport writes to a timestamped
' file. The constructor sets the theme and icon and hooks FormClosing, whose handler stores window
' bounds read back by ApplySavedWindowBounds.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class FormMain
    Inherits Form

    ' ========== 业务测试窗口 ==========
    Private _swWinBusy As Boolean = False
    Private _swWinOn As Boolean = False

    Private _cboChannelBusy As Boolean = False

    Private _bizFunctions As New Dictionary(Of String, Action)

    ' ==================== 维持组-清单查询 ====================
    Private _dlBusy As Boolean = False
    Private ReadOnly _queryListHeaders As String() = {"序号", "统一编号", "海关编号", "境内收发货人", "收发货人编码", "提运单号", "进出口日期", "监管方式", "合同协议号", "件数", "运输工具名称", "状态", "申报单位", "进出口标志", "申报地海关", "入离境口岸", "贸易国别", "集装箱数", "加密字符串", "报关单类型", "入库时间", "查验标志", "备注"}
    ''' <summary>
    ''' Entries at index 2 and 3 are empty strings, and the last two entries are raw field names
    ''' rather than display titles; the array length still counts all of them.
    ''' </summary>
    Private ReadOnly _invtQueryListHeaders As String() = {"序号", "功能模块", "", "", "预录入统一编号", "清单编号", "清单类型", "手(账)册编号", "数据状态", "申报类型", "核扣标志", "企业内部编号", "经营单位名称", "加工单位名称", "进出口口岸", "监管方式", "报关标志", "报关类型", "申报日期", "报关单统一编号", "对应报关单编号", "关联报关单编号", "impExpMarkCd", "listStat"}
    Private ReadOnly _decHeaderTitles As String() = {"序号", "统一编号", "预录入编号", "海关编号", "申报日期", "进出口标识", "申报地海关", "进_出境关别", "备案号", "合同协议号", "进_出口日期", "境内收发货人代码", "境内收发货人海关代码", "境内收发货人名称", "境内收发货人名称（外文）", "境内收发货人检验检疫编码", "境外收发货人代码", "境外收发货人名称（外文）", "境外收发货人地址", "境外收发货人名称（中文）", "消费使用_生产销售单位代码", "消费使用_生产销售单位海关代码", "消费使用_生产销售单位名称", "消费使用_生产销售单位检验检疫代码", "申报单位代码", "申报单位海关代码", "申报单位名称", "申报单位检验检疫代码", "运输方式", "运输工具名称", "航次号", "提运单号", "监管方式", "征免性质", "许可证号", "启运国_运抵国(地区)", "经停港_指运港", "成交方式", "运费标识", "运费数值", "运费币制代码", "保费标识", "保费数值", "保费币制代码", "杂费标识", "杂费数值", "杂费币制代码", "件数", "包装种类", "毛重（KG）", "净重（KG）", "贸易国别(地区)", "集装箱数", "随附单证", "入境_离境口岸", "存放地点", "启运港", "启运日期", "报关单类型", "标记唛码", "备注", "商品名称（总）", "商品项数", "商品总价", "商品币制", "集装箱号", "清单类型", "检验检疫受理机关", "领证机关", "口岸检验检疫机关", "B_L号", "目的地海关", "关联号码", "关联理由", "原箱运输", "所需单证", "境内收发货人名称(外文)", "境外收发货人名称(中文)", "境外发货人地址", "卸毕日期", "商品英文名称", "使用人", "特殊通过模式-转关", "特殊关系确认", "价格影响确认", "与货物有关的特许权使用费支付确认", "关联报关单号", "公式定价确认", "暂定价格确认", "货场代码", "税单无纸化", "自主报税", "水运中转", "自报自缴", "担保验放", "跨境电商海外仓", "已实施预防性消毒"}
    Private ReadOnly _decBodyTitles As String() = {"序号", "统一编号", "海关编号", "提运单号", "收发货人中文名称", "项号", "商品标志号（型号等）", "备案序号", "商品编号", "检验检疫名称", "商品名称", "规格型号", "成交数量", "成交计量单位", "单价", "总价", "币制", "法定第一数量", "法定第一计量单位", "加工成品单耗版本号", "货号", "最终目的国（地区）", "法定第二数量", "法定第二计量单位", "原产国（地区）", "原产地区代码", "境内目的地_境内货源地", "目的地代码_产地代码", "征免方式", "货物属性代码", "检验检疫货物规格", "用途代码", "非危险货物", "UN编号", "危险类别", "包装类别", "包装UN标记", "产品资质", "许可证VIN信息", "保质期", "境外生产企业", "货物规格", "货物型号", "货物品牌", "生产日期", "生产批次", "优惠贸易协定享惠", "监管要求", "检疫要求", "合计税额", "商品项税额"}
    ''' <summary>
    ''' VB runs field initializers in declaration order, so the header and body arrays must stay
    ''' declared above this line or BuildDecMergeTitles would receive Nothing.
    ''' </summary>
    Private ReadOnly _decMergeTitles As String() = BuildDecMergeTitles(_decHeaderTitles, _decBodyTitles)
    Private _outBizType As String = "" ' 输出区当前类型戳
    Private _decFetchBusy As Boolean = False
    Private _outRows As New List(Of String())
    Private _lastRightCol As Integer = 0
    ''' <summary>
    ''' Starts at -1, a value no column index can take.
    ''' </summary>
    Private _sortColumn As Integer = -1
    Private _sortAsc As Boolean = True
    Private _clipRetryLeft As Integer = 0
    Private _clipRetryDesc As String = ""

    Private _curBizName As String = ""

    ' ==================== 业务测试窗口 ====================
    Private _traverseRunning As Boolean = False
    Private _traverseStop As Boolean = False
    Private _testStop As Boolean = False
    Private _testRunning As Boolean = False

    Private _gateResult As Integer = -1 ' -1 等待 0 取消 1 继续
    Private _lastOutcome As New Dictionary(Of String, String)
    Private _resumeResult As Integer = -1 ' -1 等待 0 取消 1 接着跑完
    ''' <summary>
    ''' Keys have the form of manifest resource names (the "quabeNor." prefix plus a file name);
    ''' values are the bare file names. The set includes one XML file alongside the DLLs.
    ''' </summary>
    Private ReadOnly FileMap As New Dictionary(Of String, String) From {
        {"quabeNor.VelreDex.dll", "VelreDex.dll"},
        {"quabeNor.Newtonsoft.Json.dll", "Newtonsoft.Json.dll"},
        {"quabeNor.WebSocket4Net.dll", "WebSocket4Net.dll"},
        {"quabeNor.MySql.Data.dll", "MySql.Data.dll"},
        {"quabeNor.SuperSocket.ClientEngine.dll", "SuperSocket.ClientEngine.dll"},
        {"quabeNor.iTextSharp.dll", "iTextSharp.dll"},
        {"quabeNor.BouncyCastle.Cryptography.dll", "BouncyCastle.Cryptography.dll"},
        {"quabeNor.VelreDex.xml", "VelreDex.xml"}
    }
    Private ReadOnly VB6DllFiles As New List(Of String) From {
        "Dll_1.dll"
    }
    Private _lastChromeState As String = "未执行"
    Private _elevHandoff As Boolean = False
    Private _maintBusy As Boolean = False
    Private _listLoaded As Boolean = False
    Private _busyBtnTexts As New Dictionary(Of Button, String)
    ''' <summary>
    ''' These start at -2, which differs from every list index and from -1.
    ''' </summary>
    Private _lastHoverIdxMaint As Integer = -2
    Private _lastHoverIdxPlace As Integer = -2
    Private _lastHoverIdxDl As Integer = -2

    ''' <summary>测试模式跑批期间预置一笔测试入参（就地覆写参数框的「键：值」行）。
    ''' 纯测试期内存操作，不落盘。</summary>
    Private Sub TestPrefillParam(keyPart As String, value As String, ring As String)
        ' Returns silently when the parameter box is missing or disposed, so a test run can
        ' continue without it.
        If txtBizIn Is Nothing OrElse txtBizIn.IsDisposed Then Return
        Try
            ' Lines yields an array, so editing its elements changes nothing on screen until the
            ' array is assigned back to Lines.
            Dim lines = txtBizIn.Lines
            For i = 0 To lines.Length - 1
                Dim ln = lines(i).Trim()
                ' The separator is the full-width colon, and idx > 0 requires a non-empty key. The
                ' first line whose key contains keyPart wins, e.g. keyPart "通道" with value
                ' "Chrome" and ring "Chrome|内嵌浏览器" gives "通道：Chrome （Chrome|内嵌浏览器）". The line is
                ' trimmed first, so leading spaces are lost.
                Dim idx = ln.IndexOf("："c)
                If idx > 0 AndAlso ln.Substring(0, idx).Contains(keyPart) Then
                    Dim k = ln.Substring(0, idx)
                    lines(i) = k & "：" & value & If(ring <> "", " （" & ring & "）", "")
                    txtBizIn.Lines = lines
                    TestAppendLog("参数预置：" & k & " → " & If(value = "", "（清空）", value))
                    Return
                End If
            Next
            ' Reached only when no line matched; the run continues with the box unchanged.
            TestAppendLog("⚠ 参数预置未命中：" & keyPart & "（参数框无此行——功能参数族未载入？）")
        Catch ex As Exception
            TestAppendLog("⚠ 参数预置异常：" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" on pass or the failure text otherwise, and in both cases adds exactly one line to
    ''' report and updates the test state.
    ''' </summary>
    Private Function TestRunOne(it As TestItem, report As List(Of String)) As String
        TestAppendLog("▶ " & it.No & " " & it.Name & " —— 开始")
        BizTestSelectTop(it.LimitRows)
        ' The snapshot taken before the run is used only for the row-count difference of
        ' non-SlotReplace items.
        Dim before As String() = BizTestSnapshot()
        Dim runErr As String = ""
        If it.FuncName <> "" Then BizTestHighlight(it.FuncName)

        ' The three Select blocks are independent, so one item can get several prefills before the
        ' run; e.g. A7 gets 通道=Chrome, then an emptied 编号清单, then 填表模式=批量填表.
        Select Case it.No
            Case "A2", "A4", "A5", "A6", "A7", "A8", "A10", "A12"
                TestPrefillParam("通道", "Chrome", "Chrome|内嵌浏览器")
            Case "B3", "B4", "B5", "B6", "B7", "B9", "B11"
                TestPrefillParam("通道", "内嵌浏览器", "Chrome|内嵌浏览器")
        End Select

        Select Case it.No
            Case "A7", "A8", "B6", "B7", "C4", "C5"
                TestPrefillParam("编号清单", "", "")
        End Select

        Select Case it.No
            Case "A7", "B7", "C5"
                TestPrefillParam("填表模式", "批量填表", "批量填表|缓存填表|逐票填表|输出区表头|输出区表体|输出区合并")
            Case "A8", "B6"
                TestPrefillParam("填表模式", "输出区合并", "批量填表|缓存填表|逐票填表|输出区表头|输出区表体|输出区合并")
            Case "C4"
                TestPrefillParam("填表模式", "输出区表体", "批量填表|缓存填表|逐票填表|输出区表头|输出区表体|输出区合并")
            Case "C6"
                TestPrefillParam("导入模式", "核注清单合并", "报关单合并|核注清单合并")
        End Select

        BizTestRun(it.FuncName, runErr)

        ' Polls for up to 90 s while pumping UI events so status updates can land. It stops on the
        ' completion or failure text, or once the status text stays the same for 25 consecutive
        ' polls (about 5 s at 200 ms each). A read error leaves cur empty.
        If it.FuncName IsNot Nothing AndAlso it.FuncName.Contains("下载报关单") Then
            Dim sw = Stopwatch.StartNew()
            Dim lastStatus As String = ""
            Dim sameCount As Integer = 0
            Do While sw.ElapsedMilliseconds < 90000L
                Application.DoEvents()
                Dim cur As String = ""
                Try
                    cur = txtBizStatus.Text
                Catch
                End Try
                If cur.Contains("单据下载完成") OrElse cur.Contains("单据下载失败") Then
                    Exit Do
                End If
                If cur = lastStatus Then
                    sameCount += 1
                Else
                    sameCount = 0
                End If
                lastStatus = cur
                If sameCount >= 25 Then
                    Exit Do
                End If
                Threading.Thread.Sleep(200)
            Loop
        End If

        ' One more event pump lets pending UI updates settle before the after-snapshot.
        Application.DoEvents()
        Dim after As String() = BizTestSnapshot()
        Dim expectType As String = ""
        ' Only the listed SlotReplace items get an expected type stamp; all other items skip the
        ' type check.
        If it.SlotReplace Then
            Select Case it.No
                Case "A5", "B4"
                    expectType = "查询列表"
                Case "C3"
                    expectType = "核注查询列表"
                Case "A8", "B6"
                    expectType = "报关单合并"
                Case "C4"
                    expectType = "核注表体"
            End Select
        End If

        ' The checks run in priority order: run error, status warning flag, type stamp mismatch,
        ' then row count. Only the first that applies is reported.
        Dim fail As String = ""
        If runErr <> "" Then
            fail = "执行异常：" & runErr
        ElseIf after(1) = "1" Then
            fail = "状态栏警告：" & after(0)
        ElseIf expectType <> "" AndAlso after(4) <> expectType Then
            fail = "输出区类型戳不符：期望 " & expectType & "，实际 " & If(after(4) = "", "（空）", after(4)) & "｜状态栏：" & after(0)
        ElseIf it.MinRows >= 0 Then
            Dim rowsBefore As Integer = 0
            Dim rowsAfter As Integer = 0
            Integer.TryParse(before(2), rowsBefore)
            Integer.TryParse(after(2), rowsAfter)
            Dim got As Integer = If(it.SlotReplace, rowsAfter, rowsAfter - rowsBefore)
            If got < it.MinRows Then
                fail = "输出区" & If(it.SlotReplace, "提取后累计", "新增") & "行数不足：期望≥" & CStr(it.MinRows) & "，实际 " & CStr(got) & "｜状态栏：" & after(0)
            End If
        End If

        ' Applied only when nothing failed yet. The status text must contain "写入存档 N 票" with N ≥
        ' 1, so "写入存档 3 票" passes while "写入存档 0 票" or no match fails.
        If it.FillAssert AndAlso fail = "" Then
            Dim m As Match = Regex.Match(after(0), "写入存档 (\d+) 票")
            Dim n As Integer = 0
            If m.Success Then Integer.TryParse(m.Groups(1).Value, n)
            If Not m.Success OrElse n < 1 Then
                fail = "填表断言不足：状态栏未报【写入存档 N 票（N≥1）】——" & after(0)
            End If
        End If

        If fail = "" Then
            TestAppendLog("✔ " & it.No & " PASS " & after(0))
            report.Add(it.No & " PASS " & after(0))
            SetTestState("PASS：" & it.No & " " & it.Name, False)
        Else
            TestAppendLog("✘ " & it.No & " FAIL —— " & fail)
            report.Add(it.No & " FAIL " & fail)
            SetTestState("FAIL：" & it.No & " " & it.Name, True)
        End If
        Return fail
    End Function

    ''' <summary>
    ''' The file goes next to the executable with a second-resolution timestamp in its name. Errors
    ''' are logged, not thrown, so a failed save never interrupts the caller.
    ''' </summary>
    Private Sub TestSaveReport(report As List(Of String), passN As Integer, failN As Integer, skipN As Integer, runA As Boolean, runB As Boolean, runC As Boolean)
        Try
            Dim path = System.IO.Path.Combine(Application.StartupPath, "测试报告_" & DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".txt")
            Dim sb As New StringBuilder()
            sb.AppendLine("通关业务全链测试报告 " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
            sb.AppendLine("范围：组A=" & If(runA, "测", "未选") & " 组B=" & If(runB, "测", "未选") & " 组C=" & If(runC, "测", "未选"))
            sb.AppendLine("汇总：PASS " & CStr(passN) & " / FAIL " & CStr(failN) & " / SKIP " & CStr(skipN))
            sb.AppendLine(New String("-"c, 60))
            For Each line In report
                sb.AppendLine(line)
            Next
            ' Encoding.UTF8 writes a byte-order mark, so editors detect the Chinese text as UTF-8.
            File.WriteAllText(path, sb.ToString(), Encoding.UTF8)
            TestAppendLog("报告已保存：" & path)
        Catch ex As Exception
            TestAppendLog("⚠ 报告保存失败：" & ex.Message)
        End Try
    End Sub

    Public Sub New()
        ' Because uiTheme is a constant, only its matching branch runs; editing the constant
        ' selects another palette.
        Const uiTheme As Integer = 2
        Select Case uiTheme
            Case 1
                UI_自定义主体配色(1, "")
            Case 2
                UI_自定义主体配色(2, "")
            Case 7
                UI_现代深蓝()
            Case 8
                UI_琥珀活力()
            Case 9
                UI_最初灰白界面()
        End Select

        Try
            Dim ico As Icon = Nothing
            Dim asm As Assembly = Assembly.GetExecutingAssembly()
            ' The first resource ending in .ico (case-insensitive) is taken and the loop stops
            ' there, even if its stream is Nothing. Failing that, the icon associated with the
            ' executable is used. Any exception keeps the default icon.
            For Each resName In asm.GetManifestResourceNames()
                If resName.ToLower().EndsWith(".ico") Then
                    Using s As Stream = asm.GetManifestResourceStream(resName)
                        If s IsNot Nothing Then ico = New Icon(s)
                    End Using
                    Exit For
                End If
            Next
            If ico Is Nothing Then ico = Icon.ExtractAssociatedIcon(asm.Location)
            If ico IsNot Nothing Then Me.Icon = ico
        Catch
        End Try

        ' Enforces a 940×660 minimum size regardless of what saved bounds are applied later.
        MinimumSize = New Size(940, 660)
        MaximizeBox = True
        AddHandler FormClosing, AddressOf OnMainFormClosing
    End Sub

    ''' <summary>
    ''' Saving happens in its own Try, so a save failure cannot skip closing the embedded browser.
    ''' When _elevHandoff is set, the browser is left open.
    ''' </summary>
    Private Sub OnMainFormClosing(sender As Object, e As FormClosingEventArgs)
        Try
            SaveWindowBounds()
            SaveBizParamBox()
        Catch
        End Try
        If _elevHandoff Then Return
        Try
            BusinessRunner.CloseEmbedBrowser()
        Catch
        End Try
    End Sub

    Private Sub ApplySavedWindowBounds()
        Try
            Dim x = ConfigStore.GetInt("窗口", "x", Integer.MinValue)
            Dim y = ConfigStore.GetInt("窗口", "y", Integer.MinValue)
            Dim w = ConfigStore.GetInt("窗口", "宽", 0)
            Dim h = ConfigStore.GetInt("窗口", "高", 0)
            ' Integer.MinValue is the default that marks a missing x or y. A missing or
            ' non-positive size, or one below 400×300, leaves the default placement.
            If x = Integer.MinValue OrElse y = Integer.MinValue OrElse w <= 0 OrElse h <= 0 Then Return
            If w < 400 OrElse h < 300 Then Return
            Dim rect As New Rectangle(x, y, w, h)
            Dim onScreen As Boolean = False
            ' The rectangle must intersect at least one current screen; e.g. bounds saved at
            ' x=3000 with only a 1920-wide screen attached are ignored, so the window cannot open
            ' off-screen.
            For Each scr In Screen.AllScreens
                If rect.IntersectsWith(scr.Bounds) Then
                    onScreen = True
                    Exit For
                End If
            Next
            If Not onScreen Then Return
            ' StartPosition must be Manual for the assigned Bounds to be honoured. The maximized
            ' flag is applied afterwards, so restoring returns to these bounds.
            StartPosition = FormStartPosition.Manual
            Me.Bounds = rect
            If ConfigStore.GetInt("窗口", "最大化", 0) = 1 Then WindowState = FormWindowState.Maximized
        Catch
        End Try
    End Sub

    Private Sub SaveWindowBounds()
        Try
            If WindowState = FormWindowState.Normal Then
                ConfigStore.SetInt("窗口", "x", Me.Left)
                ConfigStore.SetInt("窗口", "y", Me.Top)
                ConfigStore.SetInt("窗口", "宽", Me.Width)
                ConfigStore.SetInt("窗口", "高", Me.Height)
                ConfigStore.SetInt("窗口", "最大化", 0)
            Else
                ' For a maximized or minimized window, RestoreBounds gives the normal rectangle,
                ' so the next start gets usable bounds. A minimized window stores 最大化 = 0.
                Dim rb As Rectangle = RestoreBounds
                ConfigStore.SetInt("窗口", "x", rb.X)
                ConfigStore.SetInt("窗口", "y", rb.Y)
                ConfigStore.SetInt("窗口", "宽", rb.Width)
                ConfigStore.SetInt("窗口", "高", rb.Height)
                ConfigStore.SetInt("窗口", "最大化", If(WindowState = FormWindowState.Maximized, 1, 0))
            End If
        Catch
        End Try
    End Sub

End Class
