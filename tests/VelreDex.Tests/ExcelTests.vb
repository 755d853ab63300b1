Imports ExcelHelperT = VelreDex.ExcelHelper.ExcelHelper
Imports RangeCOMT = VelreDex.RangeCOM.RangeCOM

''' <summary>Excel part: ExcelHelper, RangeCOM, BgdDataCOM and the two data forms, run against the Excel stand-in
''' (stubs/HostStubs/Excel), which the library reaches as the running Excel. Each test lays out its own workbook.</summary>
Public Class ExcelTests
    Implements IDisposable

    Private ReadOnly App As Object = CreateObject("Excel.Application")

    ''' <summary>Closes every workbook a test left open, so each test starts with Excel empty.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Call New ExcelHelperT().AppContextClear()
        Do While App.Workbooks.Count > 0
            App.Workbooks.Item(1).Close(False)
        Loop
    End Sub

    Private Shared Function T2(rows As Object()()) As Object(,)
        Dim a(rows.Length - 1, rows(0).Length - 1) As Object
        For r = 0 To rows.Length - 1
            For c = 0 To rows(0).Length - 1
                a(r, c) = rows(r)(c)
            Next
        Next
        Return a
    End Function

    ''' <summary>A workbook named fileName whose sheets are (name, rows) pairs written from A1 (text kept as text,
    ''' as in the declaration workbooks); the first sheet is active.</summary>
    Private Function Book(fileName As String, ParamArray sheets As Object()) As Object
        Dim wb = App.Workbooks.Add()
        wb.SaveAs(fileName)
        For i = 0 To sheets.Length - 1 Step 2
            Dim ws = If(i = 0, wb.Worksheets(1), wb.Worksheets.Add(After:=wb.Worksheets(wb.Worksheets.Count)))
            ws.Name = CStr(sheets(i))
            ws.Cells.NumberFormat = "@"
            Dim rows = CType(sheets(i + 1), Object(,))
            ws.Range(ws.Cells(1, 1), ws.Cells(rows.GetLength(0), rows.GetLength(1))).Value2 = rows
        Next
        wb.Worksheets(1).Activate()
        Return wb
    End Function

    Private Shared Function Flat(a As Object) As String
        If Not TypeOf a Is Array Then Return If(a Is Nothing, "", a.ToString())
        Dim parts As New List(Of String)
        For Each v In CType(a, Array)
            parts.Add(If(v Is Nothing, "", v.ToString()))
        Next
        Return String.Join(",", parts)
    End Function

    Private Shared Function Items(lc As Global.VelreDex.ListCOM.ListCOM) As List(Of String)
        Dim l As New List(Of String)
        For i = 0 To lc.Count - 1
            l.Add(CStr(lc(i)))
        Next
        Return l
    End Function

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
        Dim eh As New ExcelHelperT()
        Dim books = Items(eh.GetWorkbookNames("excel", ""))
        Assert.Contains("甲.xlsx", books)
        Assert.Contains("乙.xlsx", books)
        Assert.Equal({"表一", "表二"}, Items(eh.GetWorksheetNames("excel", "乙.xlsx", "")).ToArray())
    End Sub

    <Fact>
    Public Sub Selection_Read_GivesSelectedCells()
        Dim wb = Book("选区.xlsx", "数据", People)
        wb.Worksheets(1).Range("A2:B3").Select()
        Dim eh As New ExcelHelperT()
        Assert.Equal("张三,上海,李四,北京", Flat(eh.GetSelection2DArray("excel", Nothing)))
    End Sub

    <Fact>
    Public Sub Selection_MultiArea_ReadAsStackedRows()
        Dim wb = Book("多区.xlsx", "数据", People)
        Dim ws = wb.Worksheets(1)
        App.Union(ws.Range("A2:C2"), ws.Range("A4:C4")).Select()
        Dim eh As New ExcelHelperT()
        Assert.Equal(2, eh.GetSelectionAreaCount("excel"))
        Assert.Equal(2, eh.GetSelectionAreas("excel").Count)
        Assert.Equal("张三,上海,3,王五,广州,1", Flat(New RangeCOMT().FromSelection("excel").GetValue2(Nothing, False)))
    End Sub

    <Fact>
    Public Sub Range_WriteThenRead_RoundTrip()
        Book("读写.xlsx", "数据", People)
        Dim eh As New ExcelHelperT()
        Assert.True(eh.WriteDataToCell(T2({New Object() {"x", 1}, New Object() {"y", 2}}), "E2"))
        Assert.Equal("x,1,y,2", Flat(New RangeCOMT().FromAddress("E2:F3", "excel", "", "").GetValue2(Nothing, False)))
        Assert.Equal("李四", CStr(eh.GetCell("excel", 3, "A", "", "", "").GetValue(Nothing, False)))
    End Sub

    <Fact>
    Public Sub Find_CellAndLastRow()
        Book("查找.xlsx", "数据", People)
        Dim found = New RangeCOMT().FromAddress("A1:C4", "excel", "", "").Find("北京")
        Assert.Equal(3, found.GetRow())
        Assert.Equal(2, found.GetColumn())
        Dim eh As New ExcelHelperT()
        Assert.Equal(4, eh.GetLastRowCell("excel", "A", "", "", "").GetRow())
        Assert.True(New RangeCOMT().FromAddress("A1:C4", "excel", "", "").Find("深圳").IsEmptyRange())
    End Sub

    <Fact>
    Public Sub Sort_RowsByFirstKeyDescending()
        Book("排序.xlsx", "数据", People)
        Dim rc = New RangeCOMT().FromAddress("A2:C4", "excel", "", "")
        rc.Sort(New RangeCOMT().FromAddress("C2", "excel", "", ""), 2)
        Assert.Equal("李四,张三,王五", Flat(New RangeCOMT().FromAddress("A2:A4", "excel", "", "").GetValue2(Nothing, False)))
    End Sub

    Private Shared ReadOnly Header As Object(,) = T2({
        New Object() {"序号", "统一编号", "海关编号", "商品项数"},
        New Object() {1, "I100", "222220000000000001", 1},
        New Object() {2, "I200", "222220000000000002", 2},
        New Object() {3, "I300", "222220000000000003", 1}})

    Private Shared ReadOnly Body As Object(,) = T2({
        New Object() {"序号", "统一编号", "项号", "商品名称"},
        New Object() {1, "I100", 1, "螺丝"},
        New Object() {2, "I200", 1, "螺母"},
        New Object() {3, "I200", 2, "垫圈"},
        New Object() {4, "I300", 1, "弹簧"}})

    <Fact>
    Public Sub DeclarationSheets_SortByIdList_ReordersAllThree()
        Book("报关自动化助手.xlsx", "表头数据", Header, "表体数据", Body, "合并导出数据", Body)
        Dim eh As New ExcelHelperT()
        Dim res = eh.SortDeclarationSheets(New String() {"I300", "I100", "I200"}, "报关自动化助手", "表头数据", "表体数据", "合并导出数据", "excel", False, Nothing, False, False)
        Assert.False(res.ContainsKey("警告") AndAlso CStr(res("警告")).Contains("★"), CStr(If(res.ContainsKey("警告"), res("警告"), "")))
        Assert.Equal(3, CInt(res("匹配票数")))
        Dim h = New RangeCOMT().FromAddress("B2:B4", "excel", "报关自动化助手", "表头数据").GetValue2(Nothing, False)
        Assert.Equal("I300,I100,I200", Flat(h))
        Dim b = New RangeCOMT().FromAddress("B2:D5", "excel", "报关自动化助手", "表体数据").GetValue2(Nothing, False)
        Assert.Equal("I300,1,弹簧,I100,1,螺丝,I200,1,螺母,I200,2,垫圈", Flat(b))
    End Sub

    <Fact>
    Public Sub DeclarationSheets_Dedup_RemovesRepeatedTicket()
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
        Dim res = New ExcelHelperT().DeduplicateDeclarationSheets("first", True, False, Nothing, "报关自动化助手", "表头数据", "表体数据", "合并导出数据", "excel", Nothing, False)
        Assert.Equal(1, CInt(res("检出重复票数")))
        Dim h = New RangeCOMT().FromAddress("B2:B4", "excel", "报关自动化助手", "表头数据").GetValue2(Nothing, False)
        Assert.Equal("I100,I200,", Flat(h))
        Dim b = New RangeCOMT().FromAddress("B2:B4", "excel", "报关自动化助手", "表体数据").GetValue2(Nothing, False)
        Assert.Equal("I100,I200,", Flat(b))
    End Sub

    <Fact>
    Public Sub BgdData_LookupByCustomsNumber()
        Book("报关自动化助手.xlsx", "合并导出数据", T2({
            New Object() {"序号", "海关编号", "统一编号", "商品名称"},
            New Object() {1, "222220000000000001", "I100", "螺丝"},
            New Object() {2, "222220000000000002", "I200", "螺母"},
            New Object() {3, "222220000000000002", "I200", "垫圈"}}))
        Dim bgd As New Global.VelreDex.BgdDataCOM.BgdDataCOM()
        Dim r = bgd.GetBgdData("[报关自动化助手]合并导出数据", "商品名称", "海关编号", "222220000000000002", 1, "1", False, 2, "tab", 0, False, False, 0)
        Assert.Equal("螺母,垫圈", Flat(r(0)))
    End Sub

    <Fact>
    Public Sub AppContext_AnchorsTheHostAndCountsHits()
        Book("锚定.xlsx", "数据", People)
        Dim eh As New ExcelHelperT()
        Assert.Equal("excel", eh.AppContextSet(New RangeCOMT().FromAddress("A1", "excel", "", "")))
        Call New RangeCOMT().FromAddress("B2", "excel", "", "")
        Dim ctx = eh.AppContextGet()
        Assert.True(CBool(ctx("已锚定")))
        Assert.Equal("锚定.xlsx", CStr(ctx("当前工作簿名")))
        Assert.True(CLng(ctx("命中次数")) >= 1)
        Assert.Equal("excel", ExcelHelperT.DetectAppHost(eh.GetApplication("excel"), ""))
        Assert.True(eh.AppContextClear())
        Assert.False(eh.AppContextClear())
    End Sub

    <Fact>
    Public Sub DataEditorForm_LoadsAndReturnsList()
        Dim lc As New Global.VelreDex.ListCOM.ListCOM()
        lc.Add("甲") : lc.Add("乙")
        Using f As New DataEditorForm()
            f.LoadListCOM(lc)
            Assert.Equal({"甲", "乙"}, Items(CType(f.GetResultListCOM(), Global.VelreDex.ListCOM.ListCOM)).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub CustomsFilterForm_FiltersAndExports()
        Using f As New Global.VelreDex.Forms.Customs.CustomsFilterForm()
            f.LoadFromArray(People)
            f.SetFilterCriteria(2, "北京")
            f.ApplyFilter()
            Dim rows = CType(f.ExportToArray(False), Array)
            Assert.Equal(1, rows.GetLength(0))
            Assert.Equal("李四,北京,5", Flat(rows))
        End Using
    End Sub

    ' ---------- rules and error paths ----------

    <Fact>
    Public Sub ErrorPaths_MissingWorkbookSheetAndAnchor()
        Book("在.xlsx", "数据", People)
        Dim eh As New ExcelHelperT()
        Assert.Equal(0, eh.GetWorksheetNames("excel", "不存在的簿", "").Count)
        Dim res = eh.SortDeclarationSheets(Nothing, "在", "表头数据", "表体数据", "合并导出数据", "excel", False, Nothing, False, False)
        Assert.Contains("★ 错误中止", CStr(res("警告")))
        Assert.Contains("未找到[统一编号]标题列", CStr(res("警告")))
        Assert.Equal("", eh.AppContextSet("无效字符串"))
        Assert.False(CBool(eh.AppContextGet()("已锚定")))
        Assert.True(eh.GetLastRowCell("excel", "Z", "", "", "").IsEmptyRange())
    End Sub

    ' ---------- TestMode ----------

    <Fact>
    Public Sub TestMode_TestExcelData()
        Dim wide = T2({
            New Object() {"序号", "海关编号", "统一编号", "商品名称", "数量", "单价"},
            New Object() {1, "222220000000000001", "I100", "螺丝", 10, 1.5},
            New Object() {2, "222220000000000002", "I200", "螺母", 20, 0.5}})
        Book("自动化助手.xlsx", "合并导出数据", wide)
        Book("测试.xlsx", "数据", wide, "备用", wide)
        SelfCheck.AssertNoFail(SelfCheck.RunMain(AddressOf Global.VelreDex.TestMode.TestExcelData.Main))
    End Sub
End Class
