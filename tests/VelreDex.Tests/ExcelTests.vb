''' <summary>Excel part: ExcelHelper, RangeCOM, BgdDataCOM and the two data forms, run against the Excel stand-in
''' (stubs/HostStubs/Excel), which the library reaches as the running Excel. Each test lays out its own workbook.
''' The one running Excel is process-wide, so these tests run apart from the parallel ones and start with it empty.</summary>
<Collection("Excel host")>
Public Class ExcelTests
    Implements IDisposable

    ''' <summary>
    ''' Late bound, so every member used on it and on its workbooks and sheets is resolved at run
    ''' time, which needs Option Strict Off.
    ''' </summary>
    Private ReadOnly App As Object = CreateObject("Excel.Application")
    ''' <summary>
    ''' Shared, so it is created once; the GUID gives concurrent runs separate folders, and Book
    ''' saves every workbook into it.
    ''' </summary>
    Private Shared ReadOnly Dir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "velredex-excel-" & Guid.NewGuid().ToString("N"))).FullName

    ''' <summary>
    ''' Clears state at the start too, so a test is not affected by whatever ran before it in the
    ''' same process.
    ''' </summary>
    Public Sub New()
        Dispose()
    End Sub

    ''' <summary>Closes every open workbook and drops the anchor and the BgdDataCOM sheet cache (all process-wide),
    ''' so no test sees another's state.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Call New invokes the method on a throwaway instance; since the anchor and cache are
        ' process-wide, a fresh instance still clears them.
        Call New Global.VelreDex.ExcelHelper.ExcelHelper().AppContextClear()
        Call New Global.VelreDex.BgdDataCOM.BgdDataCOM().ClearCache()
        ' Always closes item 1 without saving; closing shifts the remaining workbooks down, and
        ' the loop ends when the count reaches 0.
        Do While App.Workbooks.Count > 0
            App.Workbooks.Item(1).Close(False)
        Loop
    End Sub

    ''' <summary>A workbook named fileName whose sheets are (name, rows) pairs written from A1 (text kept as text,
    ''' as in the declaration workbooks); the first sheet is active.</summary>
    Private Function Book(fileName As String, ParamArray sheets As Object()) As Object
        Dim wb = App.Workbooks.Add()
        ' Saving at once gives the workbook its file name, which tests and the library then use to
        ' find it by name.
        wb.SaveAs(IO.Path.Combine(Dir, fileName))
        ' sheets alternates a name and its rows, hence Step 2. The first pair renames the
        ' workbook's first sheet, and each later pair adds a sheet after the current last one, so
        ' sheet order follows the arguments: Book("乙.xlsx", "表一", People, "表二", People) yields 表一,
        ' then 表二.
        For i = 0 To sheets.Length - 1 Step 2
            Dim ws = If(i = 0, wb.Worksheets(1), wb.Worksheets.Add(Nothing, wb.Worksheets(wb.Worksheets.Count)))
            ws.Name = CStr(sheets(i))
            ' Text format is set before writing, so digit strings such as the 18-character customs
            ' numbers stay text instead of becoming numbers.
            ws.Cells.NumberFormat = "@"
            Dim rows = CType(sheets(i + 1), Object(,))
            ' The target range spans from A1 to the array's row and column counts, so one Value2
            ' assignment writes every cell; People fills A1:C4.
            ws.Range(ws.Cells(1, 1), ws.Cells(rows.GetLength(0), rows.GetLength(1))).Value2 = rows
        Next
        ' The workbook just added is the active one, and sheet 1 is activated, so calls that pass
        ' empty workbook and sheet names act on it.
        wb.Worksheets(1).Activate()
        Return wb
    End Function

    ''' <summary>RangeCOM.FromAddress, as the program reaches a range by address.</summary>
    Private Shared Function Rc(address As String, anchor As Object, wb As String, sht As String) As Global.VelreDex.RangeCOM.RangeCOM
        Return New Global.VelreDex.RangeCOM.RangeCOM().FromAddress(address, anchor, wb, sht)
    End Function

    ''' <summary>
    ''' Converts a ListCOM to strings by index so Assert.Contains and Assert.Equal can compare plain
    ''' lists.
    ''' </summary>
    Private Shared Function Items(lc As Global.VelreDex.ListCOM.ListCOM) As List(Of String)
        Dim l As New List(Of String)
        For i = 0 To lc.Count - 1
            l.Add(CStr(lc(i)))
        Next
        Return l
    End Function

    ''' <summary>
    ''' Header row plus three data rows, filling A1:C4. Row 3 holds 北京 in column B, and the
    ''' quantities in column C are 3, 5 and 1.
    ''' </summary>
    Private Shared ReadOnly People As Object(,) = T2({
        New Object() {"姓名", "城市", "数量"},
        New Object() {"张三", "上海", 3},
        New Object() {"李四", "北京", 5},
        New Object() {"王五", "广州", 1}})

    ' ---------- jobs ----------

    <Fact>
    Public Sub Listing_WorkbooksAndSheets_AllNamed()
        Book("甲.xlsx", "数据", People)
        Book("乙.xlsx", "表一", People, "表二", People)
        Dim eh As New Global.VelreDex.ExcelHelper.ExcelHelper()
        Dim books = Items(eh.GetWorkbookNames("excel", ""))
        Assert.Contains("甲.xlsx", books)
        Assert.Contains("乙.xlsx", books)
        ' Worksheet names come back in sheet order for the named workbook.
        Assert.Equal({"表一", "表二"}, Items(eh.GetWorksheetNames("excel", "乙.xlsx", "")).ToArray())
    End Sub

    <Fact>
    Public Sub Selection_Read_GivesSelectedCells()
        Dim wb = Book("选区.xlsx", "数据", People)
        ' The selection reads row by row: A2, B2, then A3, B3.
        wb.Worksheets(1).Range("A2:B3").Select()
        Dim eh As New Global.VelreDex.ExcelHelper.ExcelHelper()
        Assert.Equal("张三,上海,李四,北京", Flat(eh.GetSelection2DArray("excel", Nothing)))
    End Sub

    <Fact>
    Public Sub Selection_MultiArea_ReadAsStackedRows()
        Dim wb = Book("多区.xlsx", "数据", People)
        Dim ws = wb.Worksheets(1)
        ' Rows 2 and 4 are not adjacent, so the union has two areas; FromSelection stacks them as
        ' rows of one array, row 2 first.
        App.Union(ws.Range("A2:C2"), ws.Range("A4:C4")).Select()
        Dim eh As New Global.VelreDex.ExcelHelper.ExcelHelper()
        Assert.Equal(2, eh.GetSelectionAreaCount("excel"))
        Assert.Equal(2, eh.GetSelectionAreas("excel").Count)
        Assert.Equal("张三,上海,3,王五,广州,1", Flat(New Global.VelreDex.RangeCOM.RangeCOM().FromSelection("excel").GetValue2(Nothing, False)))
    End Sub

    <Fact>
    Public Sub Range_WriteThenRead_RoundTrip()
        Book("读写.xlsx", "数据", People)
        Dim eh As New Global.VelreDex.ExcelHelper.ExcelHelper()
        ' With no sheet given, the block lands at E2:F3 of the active sheet, where the next read
        ' finds it; GetCell then reads row 3 of column A.
        Assert.True(eh.WriteDataToCell(T2({New Object() {"x", 1}, New Object() {"y", 2}}), "E2"))
        Assert.Equal("x,1,y,2", Flat(Rc("E2:F3", "excel", "", "").GetValue2(Nothing, False)))
        Assert.Equal("李四", CStr(eh.GetCell("excel", 3, "A", "", "", "").GetValue(Nothing, False)))
    End Sub

    <Fact>
    Public Sub Find_CellAndLastRow()
        Book("查找.xlsx", "数据", People)
        ' 北京 sits in B3, so the result is row 3 and column 2, both 1-based sheet positions.
        Dim found = Rc("A1:C4", "excel", "", "").Find("北京")
        Assert.Equal(3, found.GetRow())
        Assert.Equal(2, found.GetColumn())
        Dim eh As New Global.VelreDex.ExcelHelper.ExcelHelper()
        ' Column A's last filled cell is in row 4.
        Assert.Equal(4, eh.GetLastRowCell("excel", "A", "", "", "").GetRow())
        ' A miss gives an empty range, checked with IsEmptyRange, not Nothing.
        Assert.True(Rc("A1:C4", "excel", "", "").Find("深圳").IsEmptyRange())
        Dim block = Rc("A1:C4", "excel", "", "")
        ' Searching A1:C4 with a second range A2:B3 still finds 北京 in row 3.
        Assert.Equal(3, block.FindCell("北京", Rc("A2:B3", "excel", "", "")).GetRow())
        Assert.Equal("$A$1:$C$4", block.GetAddress())
    End Sub

    <Fact>
    Public Sub Sort_RowsByFirstKeyDescending()
        Book("排序.xlsx", "数据", People)
        Dim block = Rc("A2:C4", "excel", "", "")
        ' Sorted by the quantity column with order 2, descending: quantities 3, 5, 1 become 5, 3,
        ' 1, so column A ends with the row holding 5 first and the row holding 1 last.
        block.Sort(Rc("C2", "excel", "", ""), 2)
        Assert.Equal("李四,张三,王五", Flat(Rc("A2:A4", "excel", "", "").GetValue2(Nothing, False)))
    End Sub

    ''' <summary>
    ''' Three tickets, I100, I200 and I300, sit in column B, the unified-number column the sort
    ''' matches on.
    ''' </summary>
    Private Shared ReadOnly Header As Object(,) = T2({
        New Object() {"序号", "统一编号", "海关编号", "商品项数"},
        New Object() {1, "I100", "222220000000000001", 1},
        New Object() {2, "I200", "222220000000000002", 2},
        New Object() {3, "I300", "222220000000000003", 1}})

    ''' <summary>
    ''' Item rows per ticket: I200 has two (项号 1 and 2), and the others have one each.
    ''' </summary>
    Private Shared ReadOnly Body As Object(,) = T2({
        New Object() {"序号", "统一编号", "项号", "商品名称"},
        New Object() {1, "I100", 1, "螺丝"},
        New Object() {2, "I200", 1, "螺母"},
        New Object() {3, "I200", 2, "垫圈"},
        New Object() {4, "I300", 1, "弹簧"}})

    <Fact>
    Public Sub DeclarationSheets_SortByIdList_ReordersAllThree()
        Book("报关自动化助手.xlsx", "表头数据", Header, "表体数据", Body, "合并导出数据", Body)
        Dim eh As New Global.VelreDex.ExcelHelper.ExcelHelper()
        ' The list reorders the tickets to I300, I100, I200; each ticket's item rows keep their
        ' own order, so I200's item 1 stays above item 2.
        Dim res = eh.SortDeclarationSheets(New String() {"I300", "I100", "I200"}, "报关自动化助手", "表头数据", "表体数据", "合并导出数据", "excel", False, Nothing, False, False)
        ' Passes unless a 警告 entry containing ★ is present; the failure message shows the warning
        ' text.
        Assert.False(res.ContainsKey("警告") AndAlso CStr(res("警告")).Contains("★"), CStr(If(res.ContainsKey("警告"), res("警告"), "")))
        ' All three listed numbers were found.
        Assert.Equal(3, CInt(res("匹配票数")))
        Dim h = Rc("B2:B4", "excel", "报关自动化助手", "表头数据").GetValue2(Nothing, False)
        Assert.Equal("I300,I100,I200", Flat(h))
        Dim b = Rc("B2:D5", "excel", "报关自动化助手", "表体数据").GetValue2(Nothing, False)
        Assert.Equal("I300,1,弹簧,I100,1,螺丝,I200,1,螺母,I200,2,垫圈", Flat(b))
    End Sub

    <Fact>
    Public Sub DeclarationSheets_Dedup_RemovesRepeatedTicket()
        ' I100 appears twice, in rows 2 and 4, with a matching repeated item row in the body.
        Dim dupHeader = T2({
            New Object() {"序号", "统一编号", "海关编号"},
            New Object() {1, "I100", "A"},
            New Object() {2, "I200", "B"},
            New Object() {3, "I100", "A"}})
        Dim dupBody = T2({
            New Object() {"序号", "统一编号", "项号", "商品名称"},
            New Object() {1, "I100", 1, "螺丝"},
            New Object() {2, "I200", 1, "螺母"},
            New Object() {3, "I100", 1, "螺丝"}})
        Book("报关自动化助手.xlsx", "表头数据", dupHeader, "表体数据", dupBody, "合并导出数据", dupBody)
        ' With "first", the earlier I100 row is kept; one repeated ticket is reported, and the
        ' later rows are removed from both sheets.
        Dim res = New Global.VelreDex.ExcelHelper.ExcelHelper().DeduplicateDeclarationSheets("first", True, False, Nothing, "报关自动化助手", "表头数据", "表体数据", "合并导出数据", "excel", Nothing, False)
        Assert.Equal(1, CInt(res("检出重复票数")))
        Dim h = Rc("B2:B4", "excel", "报关自动化助手", "表头数据").GetValue2(Nothing, False)
        ' B4 is blank after the removal, so the read ends with an empty value.
        Assert.Equal("I100,I200,", Flat(h))
        Dim b = Rc("B2:B4", "excel", "报关自动化助手", "表体数据").GetValue2(Nothing, False)
        Assert.Equal("I100,I200,", Flat(b))
    End Sub

    <Fact>
    Public Sub DeclarationWorkbook_CreatedWithItsSheetsThenReused()
        Dim eh As New Global.VelreDex.ExcelHelper.ExcelHelper()
        ' With no workbook open, this creates one whose four sheets come in the order asserted
        ' below, with 统一编号 as the header in B1 of 表头数据.
        Dim wb = eh.EnsureDeclarationWorkbook("excel", "报关单", False)
        Dim names As New List(Of String)
        For Each ws In wb.Worksheets
            names.Add(CStr(ws.Name))
        Next
        Assert.Equal({"表头数据", "表体数据", "合并导出数据", "快速登记本"}, names.ToArray())
        Assert.Equal("统一编号", CStr(wb.Worksheets("表头数据").Range("B1").Value2))
        ' A second call with the same name returns the same object instead of creating another
        ' workbook.
        Assert.Same(wb, eh.EnsureDeclarationWorkbook("excel", "报关单", True))
    End Sub

    <Fact>
    Public Sub BgdData_LookupByCustomsNumber()
        ' Two rows share the second customs number, in sheet order 螺母, then 垫圈.
        Book("报关自动化助手.xlsx", "合并导出数据", T2({
            New Object() {"序号", "海关编号", "统一编号", "商品名称"},
            New Object() {1, "222220000000000001", "I100", "螺丝"},
            New Object() {2, "222220000000000002", "I200", "螺母"},
            New Object() {3, "222220000000000002", "I200", "垫圈"}}))
        Dim bgd As New Global.VelreDex.BgdDataCOM.BgdDataCOM()
        ' With these arguments, r(0) holds the 商品名称 values of every row whose 海关编号 matches, in
        ' sheet order.
        Dim r = bgd.GetBgdData("[报关自动化助手]合并导出数据", "商品名称", "海关编号", "222220000000000002", 1, "1", False, 2, "tab", 0, False, False, 0)
        Assert.Equal("螺母,垫圈", Flat(r(0)))
    End Sub

    <Fact>
    Public Sub AppContext_AnchorsTheHostAndCountsHits()
        Book("锚定.xlsx", "数据", People)
        Dim eh As New Global.VelreDex.ExcelHelper.ExcelHelper()
        ' Anchoring on a range returns the host name "excel"; the following Rc call on the same
        ' host is the lookup the hit count can record.
        Assert.Equal("excel", eh.AppContextSet(Rc("A1", "excel", "", "")))
        Call Rc("B2", "excel", "", "")
        Dim ctx = eh.AppContextGet()
        Assert.True(CBool(ctx("已锚定")))
        Assert.Equal("锚定.xlsx", CStr(ctx("当前工作簿名")))
        Assert.True(CLng(ctx("命中次数")) >= 1)
        Assert.Equal("excel", Global.VelreDex.ExcelHelper.ExcelHelper.DetectAppHost(eh.GetApplication("excel"), ""))
        ' The first clear has an anchor to drop and returns True; the second finds none and
        ' returns False.
        Assert.True(eh.AppContextClear())
        Assert.False(eh.AppContextClear())
    End Sub

    <Fact>
    Public Sub DataEditorForm_ShowsDataAndReturnsIt()
        Dim lc As New Global.VelreDex.ListCOM.ListCOM()
        ' Two list items and one key pair; the form is shown modeless, so the test keeps running
        ' while it is open.
        lc.Add("甲") : lc.Add("乙")
        Dim d As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
        d.Add("城市", "上海", False)
        Using f As New DataEditorForm()
            f.LoadListCOM(lc)
            f.ShowModeless()
            Assert.True(f.Visible)
            ' The items come back in the order they were loaded.
            Assert.Equal({"甲", "乙"}, Items(CType(f.GetResultListCOM(), Global.VelreDex.ListCOM.ListCOM)).ToArray())
            ' The dictionary is loaded into the same form and read back by its key.
            f.LoadDictionaryCOM(d)
            Assert.Equal("上海", CStr(CType(f.GetResultDictionaryCOM(), Global.VelreDex.DictionaryCOM.DictionaryCOM)("城市")))
            Assert.False(f.Controls.OfType(Of Windows.Forms.TextBox)().First().ReadOnly)   ' the user can type a new key
            f.CloseForm()
            ' After CloseForm the form reports IsClosed; disposal still happens through the Using
            ' block.
            Assert.True(f.IsClosed)
        End Using
    End Sub

    <Fact>
    Public Sub CustomsFilterForm_ShowsFiltersAndExports()
        Using f As New Global.VelreDex.Forms.Customs.CustomsFilterForm()
            ' The first row becomes the column headers 姓名, 城市 and 数量.
            f.LoadFromArray(People)
            f.ShowModeless()
            Assert.True(f.Visible)
            ' Column 2 (1-based) is 城市; only the 北京 row matches, and exporting without headers
            ' yields that one row.
            f.SetFilterCriteria(2, "北京")
            f.ApplyFilter()
            Dim rows = CType(f.ExportToArray(False), Array)
            Assert.Equal(1, rows.GetLength(0))
            Assert.Equal("李四,北京,5", Flat(rows))
            ' An empty criterion clears the filter before the statistics are built.
            f.SetFilterCriteria(2, "") : f.ApplyFilter()
            f.ApplyStatistics("2", "3", "|", False, False)   ' one row per city
            Dim lv = f.Controls.OfType(Of Windows.Forms.ListView)().Single()
            lv.SelectedIndices.Add(1) : f.ToggleDetail()    ' 北京's rows, then back to the statistics
            f.ToggleDetail()
            ' Each statistics row is city, row count and quantity total; for example, 北京 has one
            ' row with quantity 5.
            Assert.Equal("上海,1,3,北京,1,5,广州,1,1", Flat(f.ExportToArray(False)))
            lv.SelectedIndices.Add(1) : f.ToggleDetail()    ' a second drill-down still works
            Assert.Equal("李四,北京,5", Flat(f.ExportToArray(False)))
            f.ToggleDetail() : f.ApplyFilter()                 ' filtering again shows the loaded rows under their own headers
            Assert.Equal("姓名,城市,数量,张三,上海,3,李四,北京,5,王五,广州,1", Flat(f.ExportToArray(True)))
            ' Column 4 does not exist in the three-column data, so only column 1 is exported.
            f.SetDefaultColumns("1,4")                         ' saved columns wider than the loaded data
            ' The export is taken before ResetColumns, so the reset does not affect the checked
            ' value.
            Dim wide = Flat(f.ExportToArray(True)) : f.ResetColumns()
            Assert.Equal("姓名,张三,李四,王五", wide)
            f.CloseForm()
            Assert.True(f.IsClosed)
            f.ShowModeless()                                   ' shown again after closing, with its rows
            Assert.True(f.Visible AndAlso Not f.IsClosed)
            ' The rows survive CloseForm and come back unfiltered.
            Assert.Equal("张三,上海,3,李四,北京,5,王五,广州,1", Flat(f.ExportToArray(False)))
        End Using
    End Sub

    <Fact>
    Public Sub TransitTemplate_OpenedFromItsFileFilledAndSavedAs()
        ' The header sheet's A3 label is *进出口标识, with B3 empty for the value; the other four
        ' sheets only need to exist under their names.
        Dim wb = Book("转关模板.xlsx", "转关单表头信息", T2({New Object() {"转关单", ""}, New Object() {"", ""}, New Object() {"*进出口标识", ""}}),
                      "提运单信息", T2({New Object() {"提运单"}}), "集装箱信息", T2({New Object() {"集装箱"}}), "商品信息", T2({New Object() {"商品"}}), "集装箱商品关联信息", T2({New Object() {"关联"}}))
        ' Saved and closed, so SwTransitWriteTemplate has to open the template from its path.
        wb.Save()
        wb.Close(False)
        Dim head As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
        ' The key has no leading asterisk, yet its value is expected in B3 beside the *进出口标识
        ' label.
        head("进出口标识") = "I"
        Dim goods(,) As Object = {{"1", "6110300090", "035"}}
        Dim outPath = IO.Path.Combine(Dir, "out", "转关导入.xlsx")
        ' The result is a DictionaryCOM whose status reads ok on success.
        Dim env = CType(New Global.VelreDex.CDPWebSocket.CDPWebSocket().SwTransitWriteTemplate(head, Nothing, Nothing, goods, Nothing, IO.Path.Combine(Dir, "转关模板.xlsx"), outPath), Global.VelreDex.DictionaryCOM.DictionaryCOM)
        Assert.Equal("ok", CStr(env("status")))
        ' The first open workbook is closed, then outPath is opened, so the checks read what was
        ' saved to disk.
        App.Workbooks.Item(1).Close(False)
        Dim saved = App.Workbooks.Open(outPath)
        Assert.Equal("I", CStr(saved.Worksheets("转关单表头信息").Range("B3").Value))
        ' The goods row's second and third values land in B3:C3 of 商品信息.
        Assert.Equal("6110300090,035", Flat(saved.Worksheets("商品信息").Range("B3:C3").Value2))
    End Sub

    <Fact>
    Public Sub CustomsFilterForm_SelectedRawRowBeforeStatistics()
        Using f As New Global.VelreDex.Forms.Customs.CustomsFilterForm()
            f.LoadFromArray(People)
            f.ShowModeless()
            ' ListView index 1 is the second data row, because headers are not list items.
            f.Controls.OfType(Of Windows.Forms.ListView)().Single().SelectedIndices.Add(1)   ' the user picks 李四's row
            ' The raw row is keyed by the header names, so 城市 gives that row's city.
            Dim row = CType(f.GetSelectedRawRow(), Global.VelreDex.DictionaryCOM.DictionaryCOM)
            Assert.Equal("北京", CStr(row("城市")))
            f.CloseForm()
        End Using
    End Sub

    ' ---------- rules and error paths ----------

    <Fact>
    Public Sub ErrorPaths_NoWorkbookBadAddressMissingSheetAndAnchor()
        Dim eh As New Global.VelreDex.ExcelHelper.ExcelHelper()
        ' The constructor closed every workbook, so there are no names and no selection array.
        Assert.Equal(0, eh.GetWorkbookNames("excel", "").Count)
        Assert.Null(eh.GetSelection2DArray("excel", Nothing))
        Book("在.xlsx", "数据", People)
        ' An unknown workbook name gives an empty list, not an error.
        Assert.Equal(0, eh.GetWorksheetNames("excel", "不存在的簿", "").Count)
        ' Row 0 does not exist, so the address yields an empty range.
        Assert.True(Rc("ZZZ0", "excel", "", "").IsEmptyRange())
        Assert.False(eh.WriteDataToCell(Nothing, "A1"))
        ' Column Z has no data, so there is no last-row cell.
        Assert.True(eh.GetLastRowCell("excel", "Z", "", "", "").IsEmptyRange())
        ' A string that is not a range cannot anchor; the result is empty and the context stays
        ' unanchored.
        Assert.Equal("", eh.AppContextSet("无效字符串"))
        Assert.False(CBool(eh.AppContextGet()("已锚定")))
    End Sub

    <Fact>
    Public Sub DeclarationSheets_Rules_BadInputsAbortBeforeAnyChange()
        Book("报关自动化助手.xlsx", "表头数据", Header, "表体数据", Body, "合并导出数据", Body)
        Dim eh As New Global.VelreDex.ExcelHelper.ExcelHelper()
        ' Unified and customs numbers mixed in one list: rejected before any sheet is touched.
        Dim res = eh.SortDeclarationSheets(New String() {"I300", "222220000000000001"}, "报关自动化助手", "表头数据", "表体数据", "合并导出数据", "excel", False, Nothing, False, False)
        ' The warning names the unrecognised list type.
        Assert.Contains("编号清单类型无法识别", CStr(res("警告")))
        ' The header column still reads as in Header, so nothing was reordered.
        Assert.Equal("I100,I200,I300", Flat(Rc("B2:B4", "excel", "报关自动化助手", "表头数据").GetValue2(Nothing, False)))
        ' "middle" is not an accepted keepDup value, so the run stops with a warning.
        Dim dd = eh.DeduplicateDeclarationSheets("middle", False, False, Nothing, "报关自动化助手", "表头数据", "表体数据", "合并导出数据", "excel", Nothing, False)
        Assert.Contains("keepDup 参数仅支持", CStr(dd("警告")))
        ' A header sheet without its 统一编号 column stops the sort.
        Book("在.xlsx", "数据", People)
        ' Workbook 在 has only the sheet 数据, so the run reports that no 统一编号 title column was
        ' found.
        res = eh.SortDeclarationSheets(Nothing, "在", "表头数据", "表体数据", "合并导出数据", "excel", False, Nothing, False, False)
        Assert.Contains("未找到[统一编号]标题列", CStr(res("警告")))
    End Sub

    ' ---------- TestMode ----------

    <Fact>
    Public Sub TestMode_TestExcelData()
        ' Six columns and two tickets; both workbooks are open when TestExcelData.Main runs, and
        ' the test passes only if SelfCheck.AssertNoFail accepts what RunMain returns.
        Dim wide = T2({
            New Object() {"序号", "海关编号", "统一编号", "商品名称", "数量", "单价"},
            New Object() {1, "222220000000000001", "I100", "螺丝", 10, 1.5},
            New Object() {2, "222220000000000002", "I200", "螺母", 20, 0.5}})
        Book("自动化助手.xlsx", "合并导出数据", wide)
        Book("测试.xlsx", "数据", wide, "备用", wide)
        SelfCheck.AssertNoFail(SelfCheck.RunMain(AddressOf Global.VelreDex.TestMode.TestExcelData.Main))
    End Sub

    ''' <summary>An export sheet in the shape of 合并导出数据: tickets of one to three item rows.</summary>
    Private Shared Function ExportRows(tickets As Integer) As Object(,)
        ' Twelve columns, A to L. 序号 takes rows.Count at the time each row is added, so numbering
        ' starts at 1 below the header.
        Dim rows As New List(Of Object()) From {New Object() {"序号", "海关编号", "统一编号", "项号", "商品编号", "商品名称", "规格型号", "申报地海关", "件数", "申报日期", "进_出境关别", "成交数量"}}
        Dim ports = {"重庆机场海关", "重庆海关", "上海海关"}
        Dim gates = {"重庆机场", "重庆港", "上海浦东"}
        For t = 1 To tickets
            ' Ticket t has (t Mod 3) + 1 item rows, cycling 2, 3, 1. For 40 tickets, 13 full
            ' cycles give 78 rows and ticket 40 adds 2, so 80 rows plus the header fill A1:L81.
            For item = 1 To (t Mod 3) + 1
                rows.Add(New Object() {rows.Count, If(t Mod 2 = 0, "5000", "5100") & (20240000000000 + t).ToString(), "I" & (2024000000000000 + t).ToString(), item,
                                       (8500000000 + t * 10 + item).ToString(), "商品" & t & "-" & item, "型号" & item, ports(t Mod 3), t Mod 7,
                                       New Date(2021, 1, 1).AddDays(t).ToString("yyyy-MM-dd"), gates(t Mod 3), t * item})
            Next
        Next
        Return T2(rows.ToArray())
    End Function

    <Fact>
    Public Sub TestMode_TestBgdData()
        ' 6000 tickets give 12000 item rows in the main sheet, alongside a 40-ticket second sheet.
        Book("报关自动化助手.xlsx", "合并导出数据", ExportRows(6000), "报关单数据", ExportRows(40))
        SelfCheck.AssertNoFail(SelfCheck.RunMain(AddressOf Global.VelreDex.TestMode.TestBgdData.Main))
    End Sub

    <Fact>
    Public Sub TestMode_TestRngData()
        ' 3000 tickets give 6000 item rows.
        Book("报关自动化助手.xlsx", "合并导出数据", ExportRows(3000), "表头数据", ExportRows(40))
        SelfCheck.AssertNoFail(SelfCheck.RunMain(AddressOf Global.VelreDex.TestMode.TestRngData.Main))
    End Sub

    ' ---------- BgdDataCOM, ExcelHelper: rows, sheets and anchors ----------

    Private Shared ReadOnly Goods As Object(,) = T2({
        New Object() {"序号", "海关编号", "商品名称", "数量"},
        New Object() {1, "A1", "螺丝", 3},
        New Object() {2, "A2", "螺母", 5},
        New Object() {3, "A3", "垫圈", 1}})

    <Fact>
    Public Sub BgdData_RowOrderSecondSheetAndLastRow()
        Book("报关自动化助手.xlsx", "合并导出数据", Goods, "报关单数据", T2({New Object() {"序号", "海关编号", "商品名称"}, New Object() {1, "B1", "弹簧"}}))
        Dim bgd As New Global.VelreDex.BgdDataCOM.BgdDataCOM()
        ' The rows come back in the order the keys are listed, 3 then 1.
        Assert.Equal("垫圈,螺丝", Flat(bgd.GetBgdData("[报关自动化助手]合并导出数据", "商品名称", "海关编号", "3,1", 0, "1", False, 2, "tab", 0, False, False, 0)(0)))
        Assert.Equal({"1", "3"}, Items(CType(bgd.GetBgdData("[报关自动化助手]合并导出数据", "商品名称", "海关编号", "1,3", 0, "2", False, 2, "tab", 0, False, False, 0)(0), Global.VelreDex.ListCOM.ListCOM)).ToArray())
        ' The second sheet is reached by its own name in brackets.
        Assert.Equal("弹簧", Flat(bgd.GetBgdData("[报关自动化助手]报关单数据", "商品名称", "海关编号", "B1", 1, "1", False, 2, "tab", 0, False, False, 0)(0)))
        ' The row range 3:4 yields only 垫圈 from this three-item sheet.
        Assert.Equal("垫圈", Flat(bgd.GetBgdDataByRows("3:4", "商品名称", "[报关自动化助手]合并导出数据")(0)))
    End Sub

    <Fact>
    Public Sub BgdData_NegatedKeyRegexTermsAndTopNWithOr()
        Book("报关自动化助手.xlsx", "合并导出数据", Goods)
        Dim bgd As New Global.VelreDex.BgdDataCOM.BgdDataCOM()
        Const S = "[报关自动化助手]合并导出数据"
        ' The leading ! negates the key, giving every row except A1.
        Assert.Equal("螺母,垫圈", Flat(bgd.GetBgdData(S, "商品名称", "海关编号", "!A1", 1, "1", False, 2, "tab", 0, False, False, 0)(0)))
        ' The terms are comma-separated and each is an anchored regular expression, so only A1 and
        ' A3 match.
        Assert.Equal("螺丝,垫圈", Flat(bgd.GetBgdDataByKey("^A1$,^A3$", "海关编号", 3, "商品名称", S)(0)))
        Assert.Equal("螺母", Flat(bgd.GetBgdDataMulti(S, "商品名称", "数量", "1", 13, False, "OR")(0)))
    End Sub

    <Fact>
    Public Sub RngDataArray_TopRowOutsideFirstColumnAndHeaderOverOneRow()
        Dim ws = Book("边界.xlsx", "数据", People).Worksheets(1)
        Dim eh As New Global.VelreDex.ExcelHelper.ExcelHelper()
        ' With -1 and True, two rows come back from the four-row block.
        Dim hdr = CType(eh.RngDataArray("", "", Nothing, -1, True), Array)
        Assert.Equal(2, hdr.GetLength(0))
        ' Clearing the top of column A leaves row 1 filled in B and C, so the next call still
        ' finds all four rows.
        ws.Range("A1:A2").ClearContents()
        Assert.Equal(4, CType(eh.RngDataArray("", "", Nothing, 1, False), Array).GetLength(0))
    End Sub

    <Fact>
    Public Sub PathAnchor_NamedWorkbookNotTheActiveOne()
        Book("甲.xlsx", "数据", People)
        Book("乙.xlsx", "数据", Goods)
        Dim eh As New Global.VelreDex.ExcelHelper.ExcelHelper()
        ' 乙 was added last and is active, yet the bracketed name directs the read to 甲.
        Assert.Equal("张三", CStr(eh.GetValue("[甲]数据!A2")))
    End Sub

    ' ---------- RangeCOM: ends, filters and picks ----------

    <Fact>
    Public Sub EndDataUpAndLeft_FromInsideData_ReachTopRowAndFirstColumn()
        Dim ws = Book("边缘.xlsx", "数据", People).Worksheets(1)
        ' B3 moves up through contiguous data to B1, and C3 moves left to A3.
        Assert.Equal("$B$1", Rc("B3", "excel", "", "").EndDataUp().GetAddress())
        Assert.Equal("$A$3", Rc("C3", "excel", "", "").EndDataLeft().GetAddress())
        ' Column A's top is cleared but column B is untouched, so the upward end is still B1.
        ws.Range("A1:A2").ClearContents()
        Assert.Equal("$B$1", Rc("B3", "excel", "", "").EndDataUp().GetAddress())
    End Sub

    <Fact>
    Public Sub Filter_IsEmptyAndIsNotEmptyWithoutValue_KeepOnlyThoseRows()
        Book("空值.xlsx", "数据", T2({New Object() {"姓名", "城市"}, New Object() {"张三", "上海"}, New Object() {"李四", Nothing}, New Object() {"王五", "广州"}}))
        Dim r = Rc("A1:B4", "excel", "", "")
        ' IsEmpty needs no comparison value; it returns the one matching row without headers, with
        ' its empty city as a blank field.
        Assert.Equal("李四,", Flat(r.Filter("城市", "IsEmpty")))
        Dim cond As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
        cond("column") = "城市" : cond("op") = "IsNotEmpty"
        Dim conds As New Global.VelreDex.ListCOM.ListCOM()
        conds.Add(cond)
        ' The condition-list form with IsNotEmpty keeps the header row and the two rows that have
        ' a city.
        Assert.Equal("姓名,城市,张三,上海,王五,广州", Flat(r.Filter(conds, "=", Nothing, False, True)))
    End Sub

    <Fact>
    Public Sub PickRange_TailBeyondRowsOrColumns_GivesAll()
        Book("尾部.xlsx", "数据", People)
        ' Asking for a tail longer than the range has yields the whole range, by rows or by
        ' columns.
        Assert.Equal("$A$1:$C$3", Rc("A1:C3", "excel", "", "").PickRange("后").GetAddress())
        Assert.Equal("$A$1:$C$4", Rc("A1:C4", "excel", "", "").PickRange("后列").GetAddress())
    End Sub

    <Fact>
    Public Sub PickRange_DeferredRows_RowNumberColumnOnlyWhenAsked()
        Book("报关自动化助手.xlsx", "合并导出数据", ExportRows(40))
        ' The 81-row export block built by ExportRows(40).
        Dim d = Rc("A1:L81", "excel", "", "").PickRange("隔1")
        ' Passing True adds a row-number column, giving 13 columns instead of 12; the reads
        ' alternate to show that the flag applies per call and that GetValue in between does not
        ' change it.
        Assert.Equal(13, CType(d.GetValue2(Nothing, True), Array).GetLength(1))
        Assert.Equal(12, CType(d.GetValue(Nothing, False), Array).GetLength(1))
        Assert.Equal(13, CType(d.GetValue2(Nothing, True), Array).GetLength(1))
        Assert.Equal(12, CType(d.GetValue2(Nothing, False), Array).GetLength(1))
    End Sub

    <Fact>
    Public Sub FromCell_WorksheetAnchor_GivesCellOnThatSheet()
        Dim wb = Book("锚表.xlsx", "甲", People, "乙", Goods)
        ' Row 2, column 3 of sheet 乙 is the 商品名称 of the first Goods row, even though sheet 甲 is
        ' active.
        Dim cell = New Global.VelreDex.RangeCOM.RangeCOM().FromCell(2, 3, wb.Worksheets("乙"))
        Assert.Equal("螺丝", CStr(cell.GetValue2(Nothing, False)))
    End Sub

    <Fact>
    Public Sub PickRange_SelectedColumnsBridgedOutOfOrder_EachColumnOnce()
        Dim ws = Book("选列.xlsx", "数据", T2({New Object() {"a", "b", "c", "d", "e"}, New Object() {1, 2, 3, 4, 5}})).Worksheets(1)
        ' Three overlapping areas, given out of order, cover columns A to E; each column is taken
        ' once.
        App.Union(ws.Range("D1:E2"), ws.Range("A1:B2"), ws.Range("B1:D2")).Select()
        Assert.Equal("$A$1:$E$2", Rc("A1:E2", "excel", "", "").PickRange("选择列").GetAddress())
    End Sub

    <Fact>
    Public Sub Pick_SelectedRowsSharedByAreas_EachRowOnceWithItsNumber()
        Dim ws = Book("选行.xlsx", "数据", People).Worksheets(1)
        App.Union(ws.Range("A4"), ws.Range("A2:B2"), ws.Range("C2")).Select()
        ' Rows 2 and 4 are selected, with row 2 reached through two areas; each row appears once,
        ' followed by its sheet row number.
        Assert.Equal("张三,上海,3,2,王五,广州,1,4", Flat(Rc("A1:C4", "excel", "", "").Pick("选择行", Nothing, "", "", False, True)))
    End Sub

    <Fact>
    Public Sub ToJson_NumberHeader_GivesStringKeys()
        Book("年份.xlsx", "数据", T2({New Object() {"姓名", 2024}, New Object() {1, 3}}))
        ' A numeric header becomes a string key, while values keep their numeric type.
        Assert.Equal("[{""姓名"":1,""2024"":3}]", Rc("A1:B2", "excel", "", "").ToJson(True))
        ' With "column", the first column supplies the keys instead: 姓名 maps to 2024, and 1 maps
        ' to 3.
        Assert.Equal("[{""姓名"":2024,""1"":3}]", Rc("A1:B2", "excel", "", "").ToJson(True, "column"))
    End Sub

    <Fact>
    Public Sub AutoFilter_FieldAndCriteria_HidesOtherRows()
        Dim ws = Book("筛选.xlsx", "数据", People).Worksheets(1)
        ' Field 2 with 北京 hides rows 2 and 4.
        Rc("A1:C4", "excel", "", "").AutoFilter(2, "北京")
        Assert.Equal({True, False, True}, {CBool(ws.Rows(2).Hidden), CBool(ws.Rows(3).Hidden), CBool(ws.Rows(4).Hidden)})
        ' The second call replaces the city filter rather than adding to it: only row 2, with
        ' quantity 3, stays visible, though its city is not 北京.
        Rc("A1:C4", "excel", "", "").AutoFilter(3, 3)
        Assert.Equal({False, True, True}, {CBool(ws.Rows(2).Hidden), CBool(ws.Rows(3).Hidden), CBool(ws.Rows(4).Hidden)})
    End Sub
End Class

''' <summary>
''' The name must match the string in ExcelTests' Collection attribute exactly.
''' </summary>
<CollectionDefinition("Excel host", DisableParallelization:=True)>
Public Class ExcelHostCollection
End Class
