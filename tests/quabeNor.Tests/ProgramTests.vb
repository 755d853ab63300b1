''' <summary>
''' The program's main window run on its own UI thread (under Xvfb), with its settings in a temporary file and the
''' download bucket pointed at the local FileServer stand-in over a temporary folder.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets its own folder under the temp directory, named with a fresh GUID in "N"
    ''' format (32 hex digits, no dashes). The config file, the bucket files, downloads and saved
    ''' workbooks of one run therefore never mix with another run's.
    ''' </summary>
    Public ReadOnly Dir As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "quabeNorTests_" & Guid.NewGuid().ToString("N"))
    Public ReadOnly BucketDir As String
    ''' <summary>
    ''' Assigned on the UI thread inside the thread body below. The test thread only reads it after
    ''' the constructor's wait on _shown has succeeded.
    ''' </summary>
    Public Form As quabeNor.FormMain
    ''' <summary>The customs site stand-in of the embedded-channel tests (EmbeddedChannelTests.vb).</summary>
    Public ReadOnly Site As CustomsSiteFixture = ProgramTests.StartSite()
    ''' <summary>
    ''' The main window's Shown handler sets this. The constructor blocks on it so that no test
    ''' touches Form before the window exists and its message loop is running.
    ''' </summary>
    Private ReadOnly _shown As New Threading.ManualResetEventSlim(False)

    Public Sub New()
        System.IO.Directory.CreateDirectory(Dir)
        ' The path is set before FormMain is constructed on the UI thread, so whatever the window
        ' loads or saves at start-up goes to this run's config.json.
        quabeNor.ConfigStore.FilePath = System.IO.Path.Combine(Dir, "config.json")
        BucketDir = System.IO.Path.Combine(Dir, "bucket")
        System.IO.Directory.CreateDirectory(BucketDir)
        ' MaintenanceTab_TenItemsAndDownloadListFromTheBucket expects the download list to show
        ' the installer, a separator and the .xlsx, so the .xlsm is absent from the list. The
        ' installer's text "installer" is what that test reads back after downloading.
        System.IO.File.WriteAllText(System.IO.Path.Combine(BucketDir, "海关法规查询软件20250301.xlsx"), "workbook")
        System.IO.File.WriteAllText(System.IO.Path.Combine(BucketDir, "wps2019vba.exe"), "installer")
        System.IO.File.WriteAllText(System.IO.Path.Combine(BucketDir, "报关单综合处理软件20250301.xlsm"), "hidden by the filter words")
        ' Binding to port 0 lets the OS choose a free loopback port. The listener is stopped right
        ' after reading the port so that the file server can bind it.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        ' A background thread does not keep the test process alive once the tests end. The server
        ' gets the folder to serve and the port as text.
        Dim srv As New Threading.Thread(Sub() FileServer.FileServer.Main({BucketDir, port.ToString()})) With {.IsBackground = True}
        srv.Start()
        ' Points the program's bucket address at the local server, so GetObsBucketList and
        ' DownloadObsFile read the three files written above.
        quabeNor.ObsClient.BucketUrl = "http://127.0.0.1:" & port & "/"
        ' The form is created on the same thread that runs its message loop, because a WinForms
        ' control belongs to its creating thread. Every Invoke from the tests is marshalled to
        ' this thread.
        Dim ui As New Threading.Thread(Sub()
                                           Form = New quabeNor.FormMain()
                                           ' The handler is added before Application.Run, so Shown
                                           ' cannot fire before it is hooked up.
                                           AddHandler Form.Shown, Sub() _shown.Set()
                                           System.Windows.Forms.Application.Run(Form)
                                       End Sub) With {.IsBackground = True}
        ' WinForms needs a single-threaded apartment for things such as the clipboard, which the
        ' status dialog copies to according to its caption.
        ui.SetApartmentState(Threading.ApartmentState.STA)
        ui.Start()
        ' Waits up to 60000 ms. On timeout the fixture fails, and with it every test that uses it.
        Assert.True(_shown.Wait(60000), "main window did not show")
    End Sub

    ''' <summary>Runs f on the UI thread and returns its result.</summary>
    Public Function Ui(f As Func(Of Object)) As Object
        ' Control.Invoke runs f synchronously on the UI thread and blocks the caller until f
        ' returns. Exceptions thrown in f surface on the calling thread.
        Return Form.Invoke(f)
    End Function

    ''' <summary>Private field of the main window.</summary>
    Public Function Field(name As String) As Object
        ' Only non-public instance fields are found. With a wrong name GetField returns Nothing
        ' and the GetValue call throws NullReferenceException. The read happens on the calling
        ' thread; tests touch the returned control's properties through Ui.
        Return GetType(quabeNor.FormMain).GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Form)
    End Function

    ''' <summary>Private method of the main window (on the calling thread).</summary>
    Public Function CallPriv(name As String, ParamArray args As Object()) As Object
        ' An overload is chosen by name and argument count only, taking the first match with no
        ' type check. If nothing matches, First throws InvalidOperationException.
        Dim m = GetType(quabeNor.FormMain).GetMethods(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance) _
                .First(Function(x) x.Name = name AndAlso x.GetParameters().Length = args.Length)
        ' MethodInfo.Invoke wraps any exception from the method in a TargetInvocationException.
        Return m.Invoke(Form, args)
    End Function

    ''' <summary>
    ''' The window is closed through Invoke because it belongs to the UI thread. Any failure, such
    ''' as the window already being gone, is swallowed so that the site fixture is still disposed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Form.Invoke(New Action(Sub() Form.Close()))
        Catch
        End Try
        Site.Dispose()
    End Sub
End Class

''' <summary>
''' xUnit builds one ProgramFixture for the whole class and a new ProgramTests instance for every
''' test. All tests therefore share one main window, one config file and one _outRows list.
''' </summary>
Public Class ProgramTests
    Implements IClassFixture(Of ProgramFixture)

    Private ReadOnly F As ProgramFixture

    Public Sub New(fixture As ProgramFixture)
        F = fixture
    End Sub

    Private Sub UiDo(a As Action)
        F.Form.Invoke(a)
    End Sub

    ''' <summary>
    ''' Both the method lookup and the call run on the UI thread, so handlers that touch controls
    ''' run where those controls live. The ParamArray is passed on as a single array.
    ''' </summary>
    Private Function UiCall(name As String, ParamArray args As Object()) As Object
        Return F.Ui(Function() F.CallPriv(name, args))
    End Function

    Private Function Status() As String
        ' The status box text serves as the program's result message in most tests here.
        Return CStr(F.Ui(Function() CType(F.Field("txtBizStatus"), System.Windows.Forms.TextBox).Text))
    End Function

    ' ---- jobs through FormMain / BusinessRunner ----

    <Fact>
    Public Sub MainWindow_TabsSwitchViews()
        For Each nm As String In {"tabInstall", "tabMaint", "tabBiz"}
            Assert.NotNull(F.Field(nm))
        Next
        ' ShowView(1) shows the maintenance panel. ShowView(2) shows the business panel and hides
        ' the maintenance one, so the views are exclusive.
        UiCall("ShowView", 1)
        Assert.True(CBool(F.Ui(Function() CType(F.Field("pnlMaint"), System.Windows.Forms.Panel).Visible)))
        UiCall("ShowView", 2)
        Assert.True(CBool(F.Ui(Function() CType(F.Field("pnlBiz"), System.Windows.Forms.Panel).Visible)))
        Assert.False(CBool(F.Ui(Function() CType(F.Field("pnlMaint"), System.Windows.Forms.Panel).Visible)))
    End Sub

    <Fact>
    Public Sub BusinessList_SelectionLoadsParamsAndHelpAndIsSaved()
        Dim lb = CType(F.Field("lbBiz"), System.Windows.Forms.ListBox)
        ' The business list must hold exactly 13 entries. Adding or removing a function changes
        ' this number.
        Assert.Equal(13, CInt(F.Ui(Function() lb.Items.Count)))
        UiDo(Sub()
                 ' Setting SelectedIndex to the index already selected raises no change event.
                 ' Clearing first makes the selection load its parameters even when an earlier
                 ' test on the shared window left this item selected.
                 lb.ClearSelected()
                 lb.SelectedIndex = lb.Items.IndexOf("下载报关单")
             End Sub)
        Dim box = CStr(F.Ui(Function() CType(F.Field("txtBizIn"), System.Windows.Forms.TextBox).Text))
        Assert.Contains("单据类型：", box)
        ' Selecting the item must replace the initial ready text with the function's help.
        Assert.NotEqual("就绪。选择功能后此显示状态提示。", Status())
        ' The choice is written to config immediately, under section 界面 and key 选中功能.
        Assert.Equal("下载报关单", quabeNor.ConfigStore.GetString("界面", "选中功能", ""))
    End Sub

    <Fact>
    Public Sub ChannelCombo_SetsChannelRowAndResets()
        Dim lb = CType(F.Field("lbBiz"), System.Windows.Forms.ListBox)
        UiDo(Sub()
                 lb.ClearSelected()
                 lb.SelectedIndex = lb.Items.IndexOf("报关数据查询")
             End Sub)
        Dim cbo = CType(F.Field("cboBizChannel"), System.Windows.Forms.ComboBox)
        ' Picking index 2 acts once: the combo returns to index 0 at once, while the parameter box
        ' now selects the embedded channel and the status mentions 内嵌浏览器. Picking index 1 turns
        ' that choice off again.
        UiDo(Sub() cbo.SelectedIndex = 2)
        Assert.Equal(0, CInt(F.Ui(Function() cbo.SelectedIndex)))
        Assert.True(CBool(UiCall("BizUseEmbedChannel")))
        Assert.Contains("内嵌浏览器", Status())
        UiDo(Sub() cbo.SelectedIndex = 1)
        Assert.False(CBool(UiCall("BizUseEmbedChannel")))
    End Sub

    <Fact>
    Public Sub StatusBox_ShowsTextAndWarnColour()
        UiCall("SetBizStatus", "测试警告", True)
        Assert.Equal("测试警告", Status())
        Assert.Equal("状态（双击下框可弹窗查看）", CStr(F.Ui(Function() CType(F.Field("lblBizStatusTitle"), System.Windows.Forms.Label).Text)))
        Dim c = CType(F.Ui(Function() CType(F.Field("txtBizStatus"), System.Windows.Forms.TextBox).ForeColor), System.Drawing.Color)
        ' The colours are compared through ToArgb because Color equality also compares names. The
        ' warning colour must be RGB 200,60,50.
        Assert.Equal(System.Drawing.Color.FromArgb(200, 60, 50).ToArgb(), c.ToArgb())
    End Sub

    <Fact>
    Public Sub StatusPopup_OpensOnDoubleClickOfTheStatusBox()
        UiCall("SetBizStatus", "弹窗测试", False)
        Dim caption As String = Nothing
        F.Ui(Function()
                 ' Timer ticks are handled by whichever message loop runs on the UI thread, a
                 ' dialog's own loop included. Starting the timer before the call lets it find the
                 ' dialog, stop itself and close it, polling every 300 ms.
                 Dim t As New System.Windows.Forms.Timer With {.Interval = 300}
                 AddHandler t.Tick, Sub()
                                        Dim dlg = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().FirstOrDefault(Function(x) x.Text.StartsWith("状态信息"))
                                        If dlg Is Nothing Then Return
                                        t.Stop()
                                        ' caption is a local of the test; it is written inside the
                                        ' tick handler and read only after F.Ui has returned.
                                        caption = dlg.Text
                                        dlg.Close()
                                    End Sub
                 t.Start()
                 F.CallPriv("ShowBizStatusDialog", F.Field("txtBizStatus"), EventArgs.Empty)
                 Return Nothing
             End Function)
        Assert.Equal("状态信息（已复制到剪贴板）", caption)
    End Sub

    <Fact>
    Public Sub RowDetailEditor_SavesEditedValuesBackToTheRow()
        ' The list is taken by reference, so changes made on the UI thread below are visible to
        ' the final assert.
        Dim rows = CType(F.Field("_outRows"), List(Of String()))
        F.Ui(Function()
                 rows.Clear()
                 rows.Add(New String() {"I20250000000000001", "旧值"})
                 ' The grid is told about its two columns and the new row count before the detail
                 ' editor opens on row 0.
                 F.CallPriv("OutSetColumns", New String() {"统一编号", "备注"}, Nothing)
                 F.CallPriv("OutSyncCount", True)
                 Dim t As New System.Windows.Forms.Timer With {.Interval = 300}
                 AddHandler t.Tick, Sub()
                                        Dim dlg = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().FirstOrDefault(Function(x) x.Text.StartsWith("数据明细"))
                                        If dlg Is Nothing Then Return
                                        t.Stop()
                                        Dim tb = dlg.Controls.OfType(Of System.Windows.Forms.TextBox)().First()
                                        ' The editor joins cells with " | ". The edited text is
                                        ' split back into cells, so cell 1 of the row becomes 新值.
                                        tb.Text = "I20250000000000001 | 新值"
                                        Dim save = dlg.Controls.OfType(Of System.Windows.Forms.Panel)().First().Controls.OfType(Of System.Windows.Forms.Button)().First(Function(b) b.Text = "保存回该行")
                                        save.PerformClick()
                                        dlg.Close()
                                    End Sub
                 t.Start()
                 F.CallPriv("ShowBizDetail", "I20250000000000001 | 旧值", 0)
                 Return Nothing
             End Function)
        Assert.Equal("新值", rows(0)(1))
    End Sub

    <Fact>
    Public Sub OutputMenu_ClearAndRunSelected()
        Dim rows = CType(F.Field("_outRows"), List(Of String()))
        Dim lb = CType(F.Field("lbBiz"), System.Windows.Forms.ListBox)
        F.Ui(Function()
                 ' A leftover row gives clear_out something to clear. With nothing selected in the
                 ' list, run_selected reports 未选中任何功能.
                 rows.Add(New String() {"x"})
                 lb.ClearSelected()
                 Return Nothing
             End Function)
        Assert.Equal("未选中任何功能", CStr(UiCall("LbBiz_BizHandler", "run_selected", lb)))
        Assert.Equal("输出区已清空", CStr(UiCall("LbBiz_BizHandler", "clear_out", lb)))
        Assert.Empty(rows)
    End Sub

    ''' <summary>The user's workbook file, saved with values at A1 and sel selected, opened as Excel opens it (Workbooks.Open).</summary>
    Private Function OpenBook(values As Object(,), sel As String) As Object
        Dim app As Object = New HostStubs.Excel.Application()
        Dim wb = app.Workbooks.Add()
        ' Writes values as one block starting at A1, sized to the array. For example, a 2×2 array
        ' fills A1:B2.
        wb.Worksheets(1).Range("A1").Resize(values.GetLength(0), values.GetLength(1)).Value2 = values
        wb.Worksheets(1).Range(sel).Select()
        Dim file = System.IO.Path.Combine(F.Dir, Guid.NewGuid().ToString("N") & ".xlsx")
        wb.SaveAs(file)
        wb.Close(False)
        ' The workbook is reopened from disk so the program sees an opened file with its saved
        ' selection. The caller must close it, which every test here does in Finally.
        Return app.Workbooks.Open(file)
    End Function

    <Fact>
    Public Sub OutputMenu_ReadColumnAndCompareWithTheExcelSelection()
        Dim wb = OpenBook(New Object(,) {{"I1", "I3"}, {"I2", "x"}}, "A1:B2")
        Try
            Dim ws = wb.Worksheets(1)
            ' With A1:B2 selected, import_col reads the selection column by column: A1, A2, B1, B2
            ' give I1, I2, I3, x.
            Assert.Equal("读入一列完成（详见状态栏）", CStr(UiCall("LvBizOut_BizHandler", "import_col", Nothing)))
            Dim rows = CType(F.Field("_outRows"), List(Of String()))
            Assert.Equal("I1,I2,I3,x", String.Join(",", rows.Select(Function(r) r(0))))
            ws.Range("A2:B2").Select()
            ' With A2:B2 selected, the grid selects the rows whose value is among I2 and x, which
            ' are rows 1 and 3.
            UiCall("LvBizOut_BizHandler", "cmp_both", Nothing)
            Dim sel = CType(F.Ui(Function() CType(F.Field("lvBizOut"), System.Windows.Forms.ListView).SelectedIndices.Cast(Of Integer)().ToList()), List(Of Integer))
            Assert.Equal({1, 3}, sel)
            ws.Range("A1:B2").Select()
            ' The Excel selection narrows to the cells matching the grid's selected rows (I2 and
            ' x), which are $A$2 and $B$2.
            UiCall("LvBizOut_BizHandler", "cmp_sel_both", Nothing)
            Assert.Equal("$A$2,$B$2", CStr(wb.Application.Selection.Address))
        Finally
            wb.Close(False)
        End Try
    End Sub

    ''' <summary>A grid menu item (导入 answered No to its 标题行 question); the grid's rows after it, cells joined by "," and rows by "|".</summary>
    Private Function OutItem(tag As String) As String
        Dim rows = CType(F.Field("_outRows"), List(Of String()))
        Return CStr(F.Ui(Function()
                             Dim t As New System.Windows.Forms.Timer With {.Interval = 300}
                             AddHandler t.Tick, Sub()
                                                    Dim dlg = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().FirstOrDefault(Function(x) x.Text = "【导入】标题行")
                                                    ' Setting DialogResult closes a modal form with that
                                                    ' result. The timer runs until the handler returns,
                                                    ' so a repeated question is also answered No.
                                                    If dlg IsNot Nothing Then dlg.DialogResult = System.Windows.Forms.DialogResult.No
                                                End Sub
                             t.Start()
                             F.CallPriv("LvBizOut_BizHandler", tag, Nothing)
                             ' Stopped here because the timer keeps polling on every tick until
                             ' stopped.
                             t.Stop()
                             Return String.Join("|", rows.Select(Function(r) String.Join(",", r)))
                         End Function))
    End Function

    <Fact>
    Public Sub OutputMenu_OneCellSelectionsAndAreasAreRead()
        Dim wb = OpenBook(New Object(,) {{"a1", "b1", "c1"}, {"a2", "b2", "b1"}}, "B1")
        Try
            ' A one-cell selection (B1) yields a single row for both import items.
            Assert.Equal("b1", OutItem("import_col"))
            Assert.Equal("b1", OutItem("import_cells"))
            wb.Worksheets(1).Range("A1:C2").Select()
            UiCall("LvBizOut_BizHandler", "cmp_sel_both", Nothing)
            ' B1 and C2 both hold b1, the only grid value, so both cells become selected.
            Assert.Equal("$B$1,$C$2", CStr(wb.Application.Selection.Address))
            ' With the two b1 cells selected, each import now gives two rows.
            Assert.Equal("b1|b1", OutItem("import_col"))
            Assert.Equal("b1|b1", OutItem("import_cells"))
            wb.Worksheets(1).Range("A1:B2,C1").Select()
            ' Two areas, A1:B2 and C1, are read row by row. The single-cell row c1 gets an empty
            ' second cell, so every row is two cells wide.
            Assert.Equal("a1,b1|a2,b2|c1,", OutItem("import_cells"))
        Finally
            wb.Close(False)
        End Try
    End Sub

    <Fact>
    Public Sub OutputMenu_ExportToTheActiveCell()
        Dim rows = CType(F.Field("_outRows"), List(Of String()))
        Dim wb = OpenBook(New Object(,) {{"表"}}, "C2")
        Try
            F.Ui(Function()
                     rows.Clear()
                     rows.Add(New String() {"I1", "a"})
                     rows.Add(New String() {"I2", ""})
                     Dim t As New System.Windows.Forms.Timer With {.Interval = 300}
                     AddHandler t.Tick, Sub()
                                            Dim dlg = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().FirstOrDefault(Function(x) x.Text = "【导出】标题行")
                                            If dlg Is Nothing Then Return
                                            t.Stop()
                                            ' Answering No writes no header row, so the data
                                            ' starts at the active cell C2 itself.
                                            dlg.DialogResult = System.Windows.Forms.DialogResult.No
                                        End Sub
                     t.Start()
                     F.CallPriv("LvBizOut_BizHandler", "export_cells", Nothing)
                     Return Nothing
                 End Function)
            Assert.Contains("已导出 2 行", Status())
            ' Two rows of two cells land in C2:D3. A 2D array enumerates row by row, giving I1, a,
            ' I2 and the empty cell written from "".
            Assert.Equal("I1,a,I2,", String.Join(",", CType(wb.Worksheets(1).Range("C2:D3").Value2, Object(,)).Cast(Of Object)()))
        Finally
            wb.Close(False)
        End Try
    End Sub

    <Fact>
    Public Sub ReadDataRange_RunsOnTheFirstLineAlone()
        Dim wb = OpenBook(New Object(,) {{"号", "名"}, {"I1", "a"}, {"I2", "b"}}, "A1")
        Try
            ' The parameter box holds one line made of workbook name, sheet name and column
            ' header, separated by "|". 名 is the header in B1.
            UiDo(Sub() CType(F.Field("txtBizIn"), System.Windows.Forms.TextBox).Text = CStr(wb.Name) & "|" & CStr(wb.Worksheets(1).Name) & "|名")
            UiCall("Biz_ReadDataRange")
            Assert.StartsWith("已读取", Status())
        Finally
            wb.Close(False)
        End Try
    End Sub

    <Fact>
    Public Sub MaintenanceTab_TenItemsAndDownloadListFromTheBucket()
        Dim clb = CType(F.Field("clbMaint"), System.Windows.Forms.CheckedListBox)
        Assert.Equal(10, CInt(F.Ui(Function() clb.Items.Count)))   ' the test item stays behind IsDevTestMachine
        Dim all = quabeNor.ObsClient.GetObsBucketList()
        F.Ui(Function() F.CallPriv("ApplyServerList", all))
        Dim items = CType(F.Ui(Function() CType(F.Field("clbDownloads"), System.Windows.Forms.CheckedListBox).Items.Cast(Of Object)().Select(Function(o) o.ToString()).ToList()), List(Of String))
        Assert.Equal("wps2019vba.exe", items(0))
        Assert.StartsWith("---", items(1))
        Assert.Equal("海关法规查询软件20250301.xlsx", items(2))
        Assert.Equal(3, items.Count)
        Dim target = System.IO.Path.Combine(F.Dir, "dl", "wps2019vba.exe")
        ' The target folder "dl" does not exist beforehand. The downloaded content must equal the
        ' text the fixture wrote.
        Assert.True(quabeNor.ObsClient.DownloadObsFile(all.First(Function(x) x.FileName = "wps2019vba.exe"), target, 1))
        Assert.Equal("installer", System.IO.File.ReadAllText(target))
    End Sub

    <Fact>
    Public Sub TestForm_OpensWithItsItemsWhenCalledBehindTheGate()
        ' The gate is closed on this machine, so the window is opened by calling BizTestOpenWindow
        ' directly.
        Assert.False(quabeNor.XxMaintain.IsDevTestMachine())
        UiCall("BizTestOpenWindow")
        Dim lst = CType(F.Field("_lstTestItems"), System.Windows.Forms.ListView)
        Assert.Equal(29, CInt(F.Ui(Function() lst.Items.Count)))
        Assert.True(CBool(F.Ui(Function() CType(F.Field("_frmTest"), System.Windows.Forms.Form).Visible)))
        F.Ui(Function()
                 ' The form is hidden rather than closed, so the _frmTest field keeps holding it.
                 CType(F.Field("_frmTest"), System.Windows.Forms.Form).Hide()
                 Return Nothing
             End Function)
    End Sub

    ' ---- rules the jobs rest on ----

    <Fact>
    Public Sub ConfigStore_RoundTripThroughTheFile()
        quabeNor.ConfigStore.SetValue("参数框", "测试族", "通道：Chrome" & vbCrLf & "编号清单：A,B")
        quabeNor.ConfigStore.SetInt("窗口", "宽", 1024)
        Dim path = quabeNor.ConfigStore.FilePath
        quabeNor.ConfigStore.FilePath = path & ".other"      ' forces a reload from disk on the way back
        ' Under the other path the key is absent and the default "" comes back.
        Assert.Equal("", quabeNor.ConfigStore.GetString("参数框", "测试族", ""))
        quabeNor.ConfigStore.FilePath = path
        Assert.Equal("通道：Chrome" & vbCrLf & "编号清单：A,B", quabeNor.ConfigStore.GetString("参数框", "测试族", ""))
        Assert.Equal(1024, quabeNor.ConfigStore.GetInt("窗口", "宽", 0))
        ' A missing key returns the caller's default, here -7.
        Assert.Equal(-7, quabeNor.ConfigStore.GetInt("窗口", "无此键", -7))
    End Sub

    <Fact>
    Public Sub ParameterParsing_KeysTailsBareValueAndFragmentLookup()
        ' The key is split off at the first colon, full-width or ASCII, so 12:30 and D:\x keep
        ' their inner colons. A tail in full-width parentheses is dropped. A line without a key is
        ' stored under 裸值.
        Dim d = CType(UiCall("BizParamDict", "通道：内嵌浏览器 （Chrome|内嵌浏览器）" & vbCrLf & "时间：12:30" & vbCrLf & "裸文本" & vbCrLf & vbCrLf & "保存目录:D:\x"), Dictionary(Of String, String))
        Assert.Equal("内嵌浏览器", d("通道"))
        Assert.Equal("12:30", d("时间"))
        Assert.Equal("裸文本", d("裸值"))
        ' A lookup by a fragment of a key finds 保存目录 through 目录.
        Assert.Equal("D:\x", CStr(UiCall("BizParamGet", d, "目录", "")))
        Assert.Equal("默认", CStr(UiCall("BizParamGet", d, "无此键", "默认")))
    End Sub

    <Fact>
    Public Sub ChannelRewrite_KeepsTheTailAndInsertsWhenMissing()
        ' An existing 通道 line gets its value replaced and keeps its bracketed tail.
        Dim r1 = CStr(UiCall("BizSetChannelLine", "编号清单：" & vbCrLf & "通道：Chrome （Chrome|内嵌浏览器）", "内嵌浏览器", False))
        Assert.Contains("通道：内嵌浏览器", r1)
        Assert.Contains("（Chrome|内嵌浏览器）", r1)
        Assert.DoesNotContain("通道：Chrome", r1)
        ' With the last argument True, a missing channel line is inserted at the top. With False
        ' the text comes back unchanged.
        Dim r2 = CStr(UiCall("BizSetChannelLine", "编号清单：A", "内嵌浏览器", True))
        Assert.StartsWith("通道：内嵌浏览器", r2)
        Assert.Equal("编号清单：A", CStr(UiCall("BizSetChannelLine", "编号清单：A", "内嵌浏览器", False)))
    End Sub

    <Fact>
    Public Sub OutputMenu_MoveToTopAndBottomTakeSelectedRowsFromBothEnds()
        Dim order = Function() String.Join(",", CType(F.Field("_outRows"), List(Of String())).Select(Function(r) r(0)))
        ' Clears the grid selection, then selects the given indices. It touches the grid, so it is
        ' only called inside F.Ui.
        Dim pick = Sub(idx As Integer())
                       F.CallPriv("OutClearSelection")
                       For Each i In idx : F.CallPriv("OutSetRowSelected", i, True) : Next
                   End Sub
        F.Ui(Function()
                 Dim rows = CType(F.Field("_outRows"), List(Of String()))
                 rows.Clear()
                 rows.AddRange({New String() {"a"}, New String() {"b"}, New String() {"c"}, New String() {"d"}})
                 F.CallPriv("OutSetColumns", New String() {"列"}, Nothing)
                 F.CallPriv("OutSyncCount", True)
                 pick({0, 2})
                 ' From a,b,c,d with rows 0 and 2 selected, ToTop moves a and c to the front in
                 ' their order: a,c,b,d.
                 F.CallPriv("OutMenu_ToTop", Nothing, EventArgs.Empty)
                 Return Nothing
             End Function)
        Assert.Equal("a,c,b,d", CStr(F.Ui(Function() order())))
        F.Ui(Function()
                 pick({0, 3})
                 ' From a,c,b,d with a (0) and d (3) selected, ToBottom moves both to the end in
                 ' order: c,b,a,d.
                 F.CallPriv("OutMenu_ToBottom", Nothing, EventArgs.Empty)
                 Return Nothing
             End Function)
        Assert.Equal("c,b,a,d", CStr(F.Ui(Function() order())))
    End Sub

    <Fact>
    Public Sub QueryListFilter_ARangeOfLongNumbersKeepsTheRowsInIt()
        ' The filter text is a low-high range of 18-digit numbers. Numbers ending 001 and 002 fall
        ' inside and 009 falls outside, so rows I1 and I3 stay.
        UiDo(Sub() CType(F.Field("txtBizIn"), System.Windows.Forms.TextBox).Text = "筛选方式：保留" & vbCrLf & "筛选栏目：海关编号" & vbCrLf & "筛选文本：500020261000000001-500020261000000002")
        Dim dic As New VelreDex.DictionaryCOM.DictionaryCOM()
        dic("rows") = New Object(,) {{"1", "I1", "500020261000000001"}, {"2", "I2", "500020261000000009"}, {"3", "I3", "500020261000000002"}}
        UiCall("OutQueryListFill", dic)
        ' Column 1 of each output row holds the second cell of its source row.
        Assert.Equal("I1,I3", String.Join(",", CType(F.Field("_outRows"), List(Of String())).Select(Function(r) r(1))))
    End Sub

    ' ---- install tab: type library cleanup and the log ----

    <Fact>
    Public Sub TypeLibCleanup_KeepsTheHighestVersionAcrossADigitBoundary()
        Const key As String = "TypeLib\{E1A2B3C4-D5E6-7F80-9A1B-2C3D4E5F6071}"   ' one of the program's own type libraries
        Dim hkcr = Microsoft.Win32.Registry.ClassesRoot
        Try
            ' Two versions, 9.0 and 10.0. As text "9.0" sorts above "10.0", so keeping 10.0 and
            ' removing exactly one key shows that versions are compared as numbers.
            hkcr.CreateSubKey(key & "\9.0").Close()
            hkcr.CreateSubKey(key & "\10.0").Close()
            Assert.Equal(1, CInt(UiCall("CleanupTypeLibCache")))
            Using k = hkcr.OpenSubKey(key)
                Assert.Equal({"10.0"}, k.GetSubKeyNames())
            End Using
        Finally
            ' With False, DeleteSubKeyTree does not throw when the key is already missing.
            hkcr.DeleteSubKeyTree(key, False)
        End Try
    End Sub

    <Fact>
    Public Sub Log_DoesNotRunPendingMessagesInsideTheCall()
        ' Starts True so the assert fails unless the UI-thread lambda actually assigned it.
        Dim ranInside As Boolean = True
        UiDo(Sub()
                 Dim ran As Boolean = False
                 ' BeginInvoke from the UI thread only queues the action; it runs when the message
                 ' loop next pumps. If Log pumped pending messages, ran would already be True when
                 ' it is read.
                 F.Form.BeginInvoke(New Action(Sub() ran = True))
                 F.CallPriv("Log", "重入测试", True)
                 ranInside = ran
             End Sub)
        Assert.False(ranInside)
    End Sub
End Class
