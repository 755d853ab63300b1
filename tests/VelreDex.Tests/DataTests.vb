''' <summary>Data part: arrays, chain, aggregator, expressions, data frames, field mapping, declarations,
''' customs XML messages and URL mapping, through the library's own classes.</summary>
Public Class DataTests

    ''' <summary>
    ''' The shared sales table has a title row and four data rows, and several tests check sums from
    ''' it: quantities total 3+5+4+1=13, region 东 sums to 3+4=7, 西 to 5+1=6, and product A occurs on
    ''' two rows.
    ''' </summary>
    Private Shared ReadOnly Sales As Object(,) = T2({
        New Object() {"区域", "产品", "数量"},
        New Object() {"东", "A", 3},
        New Object() {"西", "B", 5},
        New Object() {"东", "B", 4},
        New Object() {"西", "A", 1}})

    ' ---------- ArrayCOM ----------

    <Fact>
    Public Sub Array_Conversion_JaggedAnd2D_RoundTrip()
        Dim ac As New Global.VelreDex.ArrayCOM.ArrayCOM()
        Dim src As Object = T2({New Object() {1, 2, 3}, New Object() {4, 5, 6}})
        ' With False the table is split by columns, so the first inner array holds column 1 of
        ' both rows, 1 and 4.
        Dim byCols As Object = ac.Flatten2DToArrayOfArrays(src, False)
        Assert.Equal("1,4", Flat(CType(byCols, Object())(0)))
        ' Converting the column arrays back gives a table that starts at index 1 on the row
        ' dimension, and its cells read 1 to 6 in row order again.
        Dim back As Array = CType(ac.ConvertJaggedArrayTo2D(byCols, False), Array)
        Assert.Equal(1, back.GetLowerBound(0))
        Assert.Equal("1,2,3,4,5,6", Flat(back))
        ' After the bounds are reset to 0, cell (1,2) is the second row and third column, which
        ' holds 6.
        Dim zero As Array = CType(ac.ResetArrayBounds(back, 0), Array)
        Assert.Equal(6, zero.GetValue(1, 2))
    End Sub

    <Fact>
    Public Sub Array_PickTailAndChainInsertFromEnd()
        ' Asking for more rows or columns than the table has numbers the rows 1 to 5.
        Dim ac As New Global.VelreDex.ArrayCOM.ArrayCOM()
        Dim tail As Array = CType(ac.Pick(Sales, "后", 10, False, True), Array)
        ' The asserted cell is on the fifth and last row and in column 4, one past the three
        ' columns of Sales, and it holds 5.
        Assert.Equal(5, tail.GetValue(5, 4))
        ' Asking for the last 10 columns of a three-column table returns the whole table
        ' unchanged.
        Assert.Equal(Flat(Sales), Flat(ac.Pick(Sales, "后列", 10)))
        ' Index -2 inserts before the last row; a Double table is exported, not an error.
        Dim ch = New Global.VelreDex.ArrayCOM.ArrayChain().From(Sales).AddRow(New Object() {"南", "C", 2}, -2)
        ' Sales has five rows, so index -2 puts the new row at position 5, and the old last row
        ' 西,A,1 ends up after it.
        Assert.EndsWith("南,C,2,西,A,1", Flat(ch.Value))
        Assert.Equal("1.5,2", Flat(New Global.VelreDex.ArrayCOM.ArrayChain().From(New Double(,) {{1.5, 2}}).To2D()))
    End Sub

    <Fact>
    Public Sub GroupAndPivot_KeepValuesHoldingTheSeparatorApart()
        ' Joined with the separator "|", both key pairs would read "a|b|c", so two groups are only
        ' possible if the values stay apart.
        Dim data As Object(,) = T2({New Object() {"r", "c", "v"}, New Object() {"a|b", "c", 1}, New Object() {"a", "b|c", 2}})
        Assert.Equal(2, New Global.VelreDex.ArrayAggregator.ArrayAggregator().GroupByAdvanced(data, {0, 1}, {2}, {0}, False).GroupCount)
        Dim p = New Global.VelreDex.DataFrameCOM.DataFrameCOM().LoadFromArray(data, Nothing, True).Pivot("r", "c", "v", "sum")
        ' In the pivot, column c holds 1 for row "a|b" and is blank for row "a", whose value went
        ' to column "b|c" instead.
        Assert.Equal("1,", Flat(p.Col("c").ToArray()))
    End Sub

    <Fact>
    Public Sub DataFrame_WildcardMatchesBracketsLiterally()
        Dim data As Object(,) = T2({New Object() {"品名", "单价(元)", "总价(元)"}, New Object() {"螺丝", 2, 20}})
        ' The wildcard keeps 单价(元) and 总价(元) and drops 品名, so the parentheses are matched as plain
        ' characters.
        Dim df = New Global.VelreDex.DataFrameCOM.DataFrameCOM().LoadFromArray(data, "*(元)", True)
        Assert.Equal(2, df.ColumnCount)
        ' The pattern "单价(*" picks out only the unit-price column, whose first value is 2.
        Assert.Equal(2, df.Cols("单价(*").Col("单价(元)")(0))
    End Sub

    <Fact>
    Public Sub Array_Slicing_RowsColumnsByNumberLetterAndTitle()
        Dim ac As New Global.VelreDex.ArrayCOM.ArrayCOM()
        Dim data As Object = Sales
        ' A column can be picked by letter ("A" is the first) or by its title, and the title row
        ' comes back with the values.
        Assert.Equal("区域,东,西,东,西", Flat(ac.GetColumn(data, "A")))
        Assert.Equal("数量,3,5,4,1", Flat(ac.GetColumn(data, "数量")))
        ' Row 2 is the first data row, because row 1 holds the titles.
        Assert.Equal("东,A,3", Flat(ac.GetRow(data, 2)))
        Dim rows As Array = CType(ac.GetRows(data, 2, 3, 1), Array)
        Assert.Equal(1, rows.GetLowerBound(0))
        Assert.Equal("东,A,3,西,B,5", Flat(rows))
        ' Given only a start row, GetRows returns that single row.
        Assert.Equal(1, CType(ac.GetRows(data, 2), Array).GetLength(0))
        Assert.Equal("产品,数量,A,3,B,5,B,4,A,1", Flat(ac.GetColumns(data, 2, 3)))
        ' With False the column comes back as a two-dimensional array of one column, not a flat
        ' list.
        Assert.Equal(2, CType(ac.GetColumn(data, 2, False), Array).Rank)
        ' Row 0 and column 9 are outside the table, which has rows from 1 and three columns, so
        ' both calls throw.
        Assert.ThrowsAny(Of Exception)(Function() ac.GetRows(data, 0, 2))
        Assert.ThrowsAny(Of Exception)(Function() ac.GetColumn(data, 9))
        ' A negative column number in Cast counts from the last column.
        Assert.Equal("数量,3,5,4,1", Flat(ac.Cast(data, "1d", "c-1")))
    End Sub

    <Fact>
    Public Sub Array_Sorting_TextAndNumericModes()
        Dim ac As New Global.VelreDex.ArrayCOM.ArrayCOM()
        ' The second column holds numbers written as text, so text order and numeric order differ.
        Dim data As Object = T2({New Object() {"x", "12"}, New Object() {"y", "2"}, New Object() {"z", "1"}})
        ' In text order, "1" < "12" < "2", which gives z, x, y.
        Assert.Equal("z,1,x,12,y,2", Flat(ac.Sort2D(data, "2", "ta")))
        ' In numeric order the values run 1 < 2 < 12, which gives z, y, x; "nd" reverses that to
        ' 12, 2, 1.
        Assert.Equal("z,1,y,2,x,12", Flat(ac.Sort2D(data, "2", "na")))
        Assert.Equal("x,12,y,2,z,1", Flat(ac.Sort2D(data, "2", "nd")))
    End Sub

    <Fact>
    Public Sub Array_Filtering_LikePatternOnColumn()
        Dim ac As New Global.VelreDex.ArrayCOM.ArrayCOM()
        Dim data As Object = Sales
        ' Rows 2 and 4 have 东 in column 1, and the title row is not part of the result.
        Assert.Equal("东,A,3,东,B,4", Flat(ac.Filter2D(data, 1, "东")))
        Assert.Equal("apple,apricot", Flat(ac.Filter1D(New Object() {"apple", "banana", "apricot"}, "ap*")))
    End Sub

    <Fact>
    Public Sub Array_SetOperations()
        Dim ac As New Global.VelreDex.ArrayCOM.ArrayCOM()
        Dim a As Object = New Object() {"a", "b", "c"}
        Dim b As Object = New Object() {"B", "c", "d"}
        ' Matching is case-sensitive by default, so "b" and "B" differ and only "c" is common;
        ' passing True ignores case and gives b,c.
        Assert.Equal("c", Flat(ac.Intersect1D(a, b)))
        Assert.Equal("b,c", Flat(ac.Intersect1D(a, b, True)))
        ' "b" survives the difference because "B" does not match it when case counts.
        Assert.Equal("a,b", Flat(ac.Except1D(a, b)))
        ' The union keeps the first array in order and then appends the items of the second array
        ' that are new: B and d.
        Assert.Equal("a,b,c,B,d", Flat(ac.Union1D(a, b)))
    End Sub

    <Fact>
    Public Sub Array_Statistics()
        Dim ac As New Global.VelreDex.ArrayCOM.ArrayCOM()
        Dim v As Object = New Object() {3, "5", 1, 7}
        ' The text "5" counts as a number: 3+5+1+7 = 16, and 16 divided by 4 items gives an
        ' average of 4.
        Assert.Equal(16.0, ac.Sum1D(v))
        Assert.Equal(4.0, ac.Average1D(v))
        ' The results are compared as text because the test does not fix the return type of Max1D
        ' and Min1D.
        Assert.Equal("7", ac.Max1D(v).ToString())
        Assert.Equal("1", ac.Min1D(v).ToString())
    End Sub

    <Fact>
    Public Sub Array_GroupBySimple_SumsPerGroup()
        Dim ac As New Global.VelreDex.ArrayCOM.ArrayCOM()
        ' Grouping by region and summing quantity gives 东 = 3+4 = 7 and 西 = 5+1 = 6.
        Dim res As Array = CType(ac.GroupBySimple(Sales, 1, 3, 0), Array)
        Dim text As String = Flat(res)
        Assert.Contains("东,7", text)
        Assert.Contains("西,6", text)
    End Sub

    <Fact>
    Public Sub Array_Json_KeyMappingAndVerbatimTitles()
        Dim ac As New Global.VelreDex.ArrayCOM.ArrayCOM()
        Dim data As Object = T2({New Object() {"*名称", "数量"}, New Object() {"钢", 2}})
        Dim km As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
        km.Add("名称", "gName", False)
        ' The key map renames 名称 to gName, while the unmapped title 数量 is kept as it is, and the
        ' number 2 is written as the JSON string "2".
        Assert.Equal("[{""gName"":""钢"",""数量"":""2""}]", ac.Convert2DToJson(data, keyMapping:=km))
        ' No section and no mapping: titles are the keys as written.
        Assert.Equal("[{""名称"":""钢"",""数量"":""2""}]", ac.Convert2DToJson(data, extend:=False))
        ' Input that is not an array gives an empty JSON array instead of an error.
        Assert.Equal("[]", ac.Convert2DToJson("not an array"))
    End Sub

    <Fact>
    Public Sub Array_ExportToExcel_WritesAtAnchorTransposed()
        Dim ac As New Global.VelreDex.ArrayCOM.ArrayCOM()
        Dim app As Object = New Global.HostStubs.Excel.Application()
        Dim sheet As Object = app.Workbooks.Add().Worksheets(1)
        Dim data As Object = T2({New Object() {"a", "b", "c"}, New Object() {1, 2, 3}})
        ' Transposed at B2, the title row a,b,c runs down column B (B2 to B4), and the values
        ' 1,2,3 run down column C.
        Assert.True(ac.ExportArrayToExcel(data, sheet.Range("B2"), False, True))
        Assert.Equal("a", CStr(sheet.Range("B2").Value))
        Assert.Equal("1", CStr(sheet.Range("C2").Value))
        Assert.Equal("c", CStr(sheet.Range("B4").Value))
        ' A one-dimensional array is refused and the call returns False.
        Assert.False(ac.ExportArrayToExcel(New Object() {1, 2}, sheet.Range("A1")))
        ' A plain address goes to the active sheet of the running Excel.
        Assert.True(ac.ExportArrayToExcel(data, "H8"))
    End Sub

    ' ---------- ArrayChain ----------

    <Fact>
    Public Sub Chain_FilterSortColumn()
        Dim ch As New Global.VelreDex.ArrayCOM.ArrayChain()
        Dim body As Object = T2({New Object() {"东", "A", 3}, New Object() {"西", "B", 5}, New Object() {"东", "B", 4}})
        ' The filter keeps the two 东 rows, the sort puts them in descending numeric order by
        ' column 3, and the column then reads 4,3.
        Dim r = ch.From(body).Filter(1, "东").Sort("3", "nd").GetColumn(3)
        Assert.False(r.HasError, r.LastError)
        Assert.Equal("4,3", Flat(r.Value))
        ' From starts the chain over on the full body, so the sum covers all three rows: 3+5+4 =
        ' 12.
        Assert.Equal(12.0, ch.From(body).Sum(3))
        ' A bad column does not throw inside the chain; it sets HasError on the result.
        Dim bad = ch.From(body).GetColumn(9)
        Assert.True(bad.HasError)
    End Sub

    <Fact>
    Public Sub Chain_WhereKeepsRowsMatchingACondition()
        Dim ledger As Object = T2({New Object() {"科目", "金额"}, New Object() {"房租", 1200}, New Object() {"水费", 80},
                                   New Object() {"货款", 650}, New Object() {"电费", 500}, New Object() {"运费", 900}})
        ' Only 1200, 650 and 900 are above 500, the value 500 itself is dropped, and the title row
        ' is kept in the result.
        Dim r = New Global.VelreDex.ArrayCOM.ArrayChain().From(ledger).Where("金额", ">", 500, False, True)
        Assert.Equal("科目,金额,房租,1200,货款,650,运费,900", Flat(r.Value))
    End Sub

    ' ---------- ArrayAggregator ----------

    <Fact>
    Public Sub Aggregator_GroupByWithSubtotalsAndGrandTotal()
        Dim ag As New Global.VelreDex.ArrayAggregator.ArrayAggregator()
        ' Group and value columns are zero-based here. Grouping by region gives two groups over
        ' four detail rows, the grand total is 13 and the 东 subtotal is 7.
        Dim res = ag.GroupByAdvanced(Sales, {0}, {2}, {0}, True)
        Assert.Equal(2, res.GroupCount)
        Assert.Equal(4, res.TotalDetailRows)
        Assert.Contains("13", Flat(res.GrandTotal))
        Assert.Contains("7", Flat(res.GroupSummaries))
        ' Product A appears on two data rows, so its entry reads A,2.
        Dim counts = ag.SimpleGroupBy(Sales, 1, 2, 1)
        Assert.Contains("A,2", Flat(counts))
        ' An empty list of group columns is rejected with ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() ag.GroupByAdvanced(Sales, New Integer() {}, {2}, {0}))
    End Sub

    ' ---------- MethodCOM ----------

    <Fact>
    Public Sub MyEvaluate_ComparisonsParamsFunctions()
        Dim m As New Global.VelreDex.MethodCOM.MethodCOM()
        ' "@@" is replaced by the second argument, so 10 > 5 is true and 3 > 5 is false.
        Assert.Equal("true", m.MyEvaluate("@@>5", "10", ""))
        Assert.Equal("false", m.MyEvaluate("@@>5", "3", ""))
        ' LEN("abcdef") is 6, which is greater than 5.
        Assert.Equal("true", m.MyEvaluate("LEN(@@)>5", "abcdef", ""))
        Assert.Equal("true", m.MyEvaluate("3*4=12", "", ""))
        ' An unknown function gives back error text that starts with the error marker instead of
        ' throwing.
        Assert.StartsWith("[ERR:未知函数", m.MyEvaluate("NOSUCH(1)", "", ""))
        ' A list filter with the expression operator runs each cell through MyEvaluate.
        Assert.Equal(2, People().Filter("年龄", "expr", "{0}>28").RowCount)
    End Sub

    ' ---------- DataFrameCOM ----------

    Private Shared Function People() As Global.VelreDex.DataFrameCOM.DataFrameCOM
        ' The shared people table has three rows with ages 30, 25 and 35; two of the people live
        ' in 重庆.
        Dim df As New Global.VelreDex.DataFrameCOM.DataFrameCOM()
        Return df.LoadFromArray(T2({
            New Object() {"名称", "年龄", "城市"},
            New Object() {"张三", 30, "重庆"},
            New Object() {"李四", 25, "上海"},
            New Object() {"王五", 35, "重庆"}}), Nothing, True)
    End Function

    <Fact>
    Public Sub DataFrame_LoadSelectFilterSortExport()
        Dim df = People()
        Assert.Equal(3, df.RowCount)
        Assert.Equal(3, df.ColumnCount)
        Dim sel = df.Cols(New Object() {"名称", "年龄"})
        Assert.Equal(2, sel.ColumnCount)
        ' Ages 30 and 35 are above 28, so two rows remain.
        Dim older = df.Filter("年龄", ">", 28)
        Assert.Equal(2, older.RowCount)
        ' In descending order 王五, aged 35, comes first.
        Dim sorted = df.Sort("年龄", False)
        Assert.Equal("王五", sorted.Col("名称")(0).ToString())
        ' Passing True includes the title row, so the array has 3 + 1 = 4 rows.
        Dim arr As Array = CType(df.ToArrayCOM(True), Array)
        Assert.Equal(4, arr.GetLength(0))
        Assert.Contains("李四", df.ToJson())
    End Sub

    <Fact>
    Public Sub DataFrame_JoinGroupPivot()
        ' Both frames are indexed on 名称, so the join matches rows by name; only 张三 appears in
        ' both.
        Dim df = People().SetIndex("名称")
        Dim other As New Global.VelreDex.DataFrameCOM.DataFrameCOM()
        other = other.LoadFromArray(T2({New Object() {"名称", "部门"}, New Object() {"张三", "销售"}}), Nothing, True).SetIndex("名称")
        Dim inner = df.Join(other, "inner")
        Assert.Equal(1, inner.RowCount)
        Assert.True(inner.HasColumn("部门"))
        ' The left join keeps all three people, and "outer" is not accepted, so that call throws.
        Assert.Equal(3, df.Join(other, "left").RowCount)
        Assert.ThrowsAny(Of Exception)(Function() df.Join(other, "outer"))

        ' The cities 重庆 and 上海 give two groups; the pivot also gives one row for each of the two
        ' cities.
        Dim g = People().GroupBy("城市", "sum", "年龄")
        Assert.Equal(2, g.RowCount)
        Dim p = People().Pivot("城市", "名称", "年龄")
        Assert.Equal(2, p.RowCount)
    End Sub

    ' ---------- FieldMapping ----------

    <Fact>
    Public Sub FieldMapping_NameToIdAndBack()
        Dim fm As New Global.VelreDex.FieldMapping()
        ' A name maps to its ID within a section, and the same call maps an ID back to its name.
        Assert.Equal("entryId", fm.Convert("海关编号", "表头", "进口"))
        Assert.Equal("海关编号", fm.Convert("entryId", "表头"))
        ' By default a name that is not known gives an empty string, but with the extra argument 2
        ' the input comes back unchanged.
        Assert.Equal("", fm.Convert("没有这个字段", "表头"))
        Assert.Equal("没有这个字段", fm.Convert("没有这个字段", "表头", "进口", 2))
    End Sub

    <Fact>
    Public Sub FieldMapping_ResolveSectionRules()
        Dim fm As New Global.VelreDex.FieldMapping()
        ' A section can be given as a number or as numeric text; 99 and Nothing both fall back to
        ' Head.
        Assert.Equal(Global.VelreDex.FieldMapping.DataSection.Goods, fm.ResolveSection(2))
        Assert.Equal(Global.VelreDex.FieldMapping.DataSection.Goods, fm.ResolveSection("2"))
        Assert.Equal(Global.VelreDex.FieldMapping.DataSection.Head, fm.ResolveSection(99))
        Assert.Equal(Global.VelreDex.FieldMapping.DataSection.Head, fm.ResolveSection(Nothing))
        ' The zero section has no table: nothing maps.
        Assert.Equal(0, fm.GetFieldMap(Global.VelreDex.FieldMapping.DataSection.All).Count)
    End Sub

    ' ---------- Declarations ----------

    <Fact>
    Public Sub Declaration_HeadGoodsAndJson()
        ' AddGoodsRow returns the new row's 1-based number. Row 2 does not exist, so its value
        ' comes back as an empty string, and index 0 gives Nothing.
        Dim d = New Global.VelreDex.DeclarationExtractor().CreateData()
        Dim row = d.AddGoodsRow()
        Assert.Equal(1, row)
        Assert.Equal(1, d.GetGoodsCount())
        Assert.Equal("", d.GetGoodsValue(2, "x"))
        Assert.Null(d.GetGoodsObject(0))
        Assert.Equal(0, d.GetErrors().Count)
        ' The JSON text carries an ErrorsCount entry even when there are no errors.
        Assert.Contains("ErrorsCount", d.ToJsonString())
    End Sub

    ' ---------- DecMessageCOM ----------

    <Fact>
    Public Sub DecMessage_BuildSaveAndParse()
        Dim m As New Global.VelreDex.DecMessageCOM()
        ' Head fields set by the snake-case key entry_id show up in the XML as the EntryId
        ' element.
        m.SetHeadField("entry_id", "123456789012345678")
        m.SetHeadField("TRADE_NAME", "某公司")
        m.AddContainer("CONT1234567", "L")
        m.AddLicenseDocu("a", "b")
        Dim xml = m.GenerateImportXml()
        Dim doc = System.Xml.Linq.XDocument.Parse(xml)
        Dim ns As System.Xml.Linq.XNamespace = "http://www.chinaport.gov.cn/dec"
        Assert.Equal("123456789012345678", doc.Root.Element(ns + "DecHead").Element(ns + "EntryId").Value)
        Assert.NotNull(doc.Root.Element(ns + "DecContainers"))
        ' A container was added but no goods, so DecContainers is present and DecLists is left
        ' out.
        Assert.Null(doc.Root.Element(ns + "DecLists"))
        Assert.Equal("4.9.9.7", doc.Root.Attribute("Version").Value)

        ' A unique file name in the temp folder keeps runs apart, and Finally deletes the file
        ' even when an assertion fails.
        Dim path = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "dec_" & Guid.NewGuid().ToString("N") & ".xml")
        Try
            Assert.True(m.SaveToFile(path))
            Assert.Contains("CONT1234567", System.IO.File.ReadAllText(path))
        Finally
            System.IO.File.Delete(path)
        End Try

        ' The response elements come back as a dictionary keyed by element name.
        Dim resp = CType(m.ParseImportResponse("<DecImportResponse><ResponseCode>0</ResponseCode><ErrorMessage>ok</ErrorMessage><ClientSeqNo>C1</ClientSeqNo><SeqNo>S1</SeqNo></DecImportResponse>"), Dictionary(Of String, String))
        Assert.Equal("0", resp("ResponseCode"))
        Assert.Equal("S1", resp("SeqNo"))
        ' A document with a different root gives Nothing, and the reason is left in LastError.
        Assert.Null(m.ParseImportResponse("<Other/>"))
        Assert.StartsWith("解析回执失败", m.LastError)
    End Sub

    <Fact>
    Public Sub DecMessage_GoodsTableValidationAndSignerRefusal()
        Dim m As New Global.VelreDex.DecMessageCOM()
        ' An empty message fails validation before any signing, and LastError gathers every
        ' problem found, here both the missing flag and the empty goods table.
        Assert.Equal("", m.GenerateAndSign(New Global.VelreDex.DecUKeySigner(), "8888"))
        Assert.Contains("缺少进出口标志[IEFlag]", m.LastError)
        Assert.Contains("表体商品不能为空", m.LastError)

        ' These four head fields are set so that only the goods problems remain.
        For Each kv In {"I_E_FLAG=I", "AGENT_CODE=A1", "TRADE_MODE=0110", "TRADE_CO=T1"}
            m.SetHeadField(kv.Split("="c)(0), kv.Split("="c)(1))
        Next
        ' The second goods row has an empty code_ts; the titles are lowercase here and uppercase
        ' in the AddListItem call below.
        Dim goods As Object = T2({New Object() {"g_no", "code_ts", "g_name"}, New Object() {"1", "8471300000", "电脑"}, New Object() {"2", "", "鼠标"}})
        Assert.Equal(2, m.AddListsFromArray(goods))
        Assert.False(m.ValidateBeforeSign())
        ' LastError names only item 2, so the head fields and item 1 passed.
        Assert.Equal("商品[2]缺少商品编号[CodeTS]", m.LastError)

        ' Clear also resets the head, so the four fields have to be set again.
        m.Clear()
        For Each kv In {"I_E_FLAG=I", "AGENT_CODE=A1", "TRADE_MODE=0110", "TRADE_CO=T1"}
            m.SetHeadField(kv.Split("="c)(0), kv.Split("="c)(1))
        Next
        Assert.True(m.AddListItem(New Object() {"G_NO", "CODE_TS", "G_NAME"}, New Object() {"1", "8471300000", "电脑"}))
        ' With every field present the call reaches the signer, which refuses without a key.
        Assert.Equal("", m.GenerateAndSign(New Global.VelreDex.DecUKeySigner(), "8888"))
        Assert.StartsWith("UKey验证失败", m.LastError)
    End Sub

    ' ---------- SwUrlMapping ----------

    <Fact>
    Public Sub SwUrlMapping_LookupAndReverse()
        Dim op As New Global.VelreDex.SwUrlMapping()
        ' A known term gives a URL on the single-window site, and an unknown term gives an empty
        ' string.
        Dim url = CStr(op.SwUrlOp("报关单", Nothing, Nothing))
        Assert.StartsWith("https://swapp.singlewindow.cn/", url)
        Assert.Equal("", op.SwUrlOp("不存在的词xyz", Nothing, Nothing))
        ' A URL with extra text after the known address still resolves to its category.
        Assert.Equal(Global.VelreDex.UrlCategory.ImportDec, op.GetCategoryByUrl(url & "1"))
    End Sub

    ' ---------- TestMode self-checks (host-free) ----------

    <Fact>
    Public Sub SelfCheck_TestDfData()
        ' Each self-check runs a TestMode entry point and fails this test if its output reports a
        ' failure.
        SelfCheck.AssertNoFail(SelfCheck.RunMain(AddressOf Global.VelreDex.TestMode.TestDfData.Main))
    End Sub

    <Fact>
    Public Sub SelfCheck_TestFieldMappingData()
        SelfCheck.AssertNoFail(SelfCheck.RunMain(AddressOf Global.VelreDex.TestMode.TestFieldMappingData.Main))
    End Sub

    <Fact>
    Public Sub SelfCheck_TestCompareOp()
        SelfCheck.AssertNoFail(SelfCheck.RunMain(AddressOf Global.VelreDex.TestMode.TestCompareOp.Main))
    End Sub

    <Fact>
    Public Sub SelfCheck_TestSwUrlOp()
        Dim output = SelfCheck.RunMain(AddressOf Global.VelreDex.TestMode.TestSwUrlOp.Main)
        SelfCheck.AssertNoFail(output)
        ' Besides having no failure, the output must also end its summary with a zero failure
        ' count.
        Assert.Contains("/ FAIL 0 =====", output)
    End Sub

    ' ---------- ArrayCOM: sheet ranges (1-based), list rows, blank cells ----------

    <Fact>
    Public Sub Array_JoinsOneBasedRangesAndListRows()
        Dim ac As New Global.VelreDex.ArrayCOM.ArrayCOM()
        ' Both blocks are 1-based tables. Vertical joining stacks them row after row, horizontal
        ' joining puts them side by side, and the list versions give the same results.
        Dim a As Object(,) = ac.ToVBA2DArray(T2({New Object() {"a", "b"}, New Object() {"c", "d"}}))
        Assert.Equal("a,b,c,d,a,b,c,d", Flat(ac.Concat2DArrayVertical(a, a)))
        Assert.Equal("a,b,a,b,c,d,c,d", Flat(ac.Concat2DArrayHorizontal(a, a)))
        Dim blocks As New Global.VelreDex.ListCOM.ListCOM()
        blocks.Add(a).Add(a)
        Assert.Equal("a,b,a,b,c,d,c,d", Flat(ac.ConcatList2DArrayHorizontal(blocks)))
        Assert.Equal("a,b,c,d,a,b,c,d", Flat(ac.ConcatList2DArrayVertical(blocks)))
        Dim rows As New Global.VelreDex.ListCOM.ListCOM()
        ' A list of row lists converts to a table in the same way as a jagged array.
        rows.Add(New Global.VelreDex.ListCOM.ListCOM().Add(1).Add(2)).Add(New Global.VelreDex.ListCOM.ListCOM().Add(3).Add(4))
        Assert.Equal("1,2,3,4", Flat(ac.ConvertJaggedArrayTo2D(rows, True)))
    End Sub

    <Fact>
    Public Sub Array_OneDimensionalColumnOpsAndBlankCells()
        Dim ac As New Global.VelreDex.ArrayCOM.ArrayCOM()
        ' Under the operation code given, each element gets "x" in front of it: "a" becomes "xa".
        Assert.Equal("xa,xb", Flat(ac.ArrayColumnOperation(New Object() {"a", "b"}, 1, "x", 71)))
        ' A Nothing element is treated as empty text, so appending gives just "x".
        Assert.Equal("ax,x", Flat(ac.Map(New Object() {"a", Nothing}, 3, "x")))
        ' Titles and values sit side by side in one row, so 名称→钢 and 数量→2 make two entries.
        Dim d = ac.ToDictFromAdjacent(T2({New Object() {"名称", "钢", "数量", 2}}))
        Assert.Equal(2, d.Count)
    End Sub

    <Fact>
    Public Sub Array_SetOpUnionValuesTakeWithKeys()
        Dim ac As New Global.VelreDex.ArrayCOM.ArrayCOM()
        Dim data As Object = T2({New Object() {"a", 1}, New Object() {"b", 2}})
        ' The union takes column 1 of the table (a, b) and adds the new item c.
        Assert.Equal("a,b,c", Flat(ac.SetOp(data, "union", New Object() {"b", "c"}, 1, "values")))
        ' With "1|2", the second table adds its column 2 value z, not 9.
        Assert.Equal("a,b,z", Flat(ac.SetOp(data, "union", T2({New Object() {9, "z"}}), "1|2", "values")))
    End Sub

    <Fact>
    Public Sub Array_GroupByNumericGridAndRangeOfAggTypes()
        Dim ac As New Global.VelreDex.ArrayCOM.ArrayCOM()
        Dim nums As Double(,) = {{0, 0}, {1, 10}, {2, 5}, {1, 7}}
        ' Key 1 appears twice with values 10 and 7, so its group sum is 17.
        Assert.Contains("1,17", Flat(ac.GroupBySimple(nums, 1, 2, 0)))
        Dim types As Object(,) = ac.ToVBA2DArray(T2({New Object() {"sum", "max"}}))
        ' Asking for two aggregates at once still gives the two region groups, reported under the
        ' 分组数 key.
        Assert.Equal(2, CInt(ac.GroupByAdvanced(Sales, 1, 3, types)("分组数")))
    End Sub

    ' ---------- MethodCOM, SwUrlMapping: rules and error paths ----------

    <Fact>
    Public Sub MatchTexts_RegexInvertCaseSensitiveLikeAndOneBasedTexts()
        Dim m As New Global.VelreDex.MethodCOM.MethodCOM()
        ' Both calls expect False even though the pattern occurs in the text, so the option
        ' arguments decide the outcome.
        Assert.False(CBool(m.MatchTexts("abc", "b", 2, Nothing, Nothing, 1, 2, ",", True)))
        Assert.False(CBool(m.MatchTexts("ABC", "a*", 15, Nothing, 1, 1)))
        ' The array is built with a lower bound of 1, and the results follow element order: "x1"
        ' contains "x", "y" does not.
        Dim texts = Array.CreateInstance(GetType(Object), New Integer() {2}, New Integer() {1})
        texts.SetValue("x1", 1)
        texts.SetValue("y", 2)
        Assert.Equal("True,False", Flat(m.MatchTexts(texts, "x", 2)))
    End Sub

    <Fact>
    Public Sub ExtractString_EscapedCommaMarkerAndWholeMatchModes()
        Dim m As New Global.VelreDex.MethodCOM.MethodCOM()
        ' "\," makes the comma a literal marker, and part 2 of "a,b" is "b".
        Assert.Equal("b", m.ExtractString("a,b", "\,", "1", "2"))
        ' Mode 82 returns the left part with the marker kept ("k="), and mode 84 returns the right
        ' part with the marker in front ("=v").
        Assert.Equal("k=", m.ExtractString("k=v", "=", "1", "82"))
        Assert.Equal("=v", m.ExtractString("k=v", "=", "1", "84"))
    End Sub

    <Fact>
    Public Sub MyEvaluate_NowIsNotFrozenByTheCache()
        Dim m As New Global.VelreDex.MethodCOM.MethodCOM()
        ' The two calls are more than a second apart, so they differ only if now() is evaluated
        ' again and not reused.
        Dim first = m.MyEvaluate("now()", "", "")
        Threading.Thread.Sleep(1100)
        Assert.NotEqual(first, m.MyEvaluate("now()", "", ""))
    End Sub

    <Fact>
    Public Sub SwUrlMapping_ReverseOfATemplateEndingInASlash()
        Dim op As New Global.VelreDex.SwUrlMapping()
        ' A URL produced by GetUrl must map back to the category it came from.
        Assert.Equal(Global.VelreDex.UrlCategory.ImportDec, op.GetCategoryByUrl(op.GetUrl(Global.VelreDex.UrlCategory.ImportDec)))
    End Sub

End Class

''' <summary>TestMethodData times its evaluator (10000 calls within a limit): run alone, not beside other tests.</summary>
<Collection("Run alone")>
Public Class TimedDataTests
    <Fact>
    Public Sub SelfCheck_TestMethodData()
        ' This check times 10000 evaluator calls, so other tests running at the same time could
        ' push it past its limit.
        SelfCheck.AssertNoFail(SelfCheck.RunMain(AddressOf Global.VelreDex.TestMode.TestMethodData.Main))
    End Sub
End Class

' Tests in this collection run after the parallel ones, one at a time.
<CollectionDefinition("Run alone", DisableParallelization:=True)>
Public Class RunAloneCollection
End Class
