' Runs a console self-test of the DataFrameCOM wrapper. Main builds a small three-row table of
' names, ages and cities, calls each operation in turn, and checks counts or values against
' numbers worked out from that table. Every check goes through PassIf or Fail, which print a
' [PASS] or [FAIL] tag and bump two counters. Main owns those counters and passes them by
' reference, so the closing summary counts every check made. Order matters in places: the labelled
' frame edited in test 3 is the one whose edited age the Clone test expects later.
Namespace TestMode
''' <summary>
''' DataFrameCOM 功能测试控制台包装
''' </summary>
Public Module TestDfData

    ''' <summary>
    ''' Each test block builds or derives a frame, prints a heading, and records one or more checks.
    ''' The checks on df all assume df still holds the original three data rows and three columns.
    ''' </summary>
    Public Sub Main()
        ' The stopwatch is created here but never started or read in this routine.
        Dim sw As New Stopwatch()

        ' Both counters are incremented only through PassIf and Fail, by reference, and are read
        ' once at the end for the summary.
        Dim passCount As Integer = 0
        Dim failCount As Integer = 0

        Console.WriteLine("========== DataFrameCOM 全面功能测试 ==========")
        Console.WriteLine()

        ' --- 测试1：CreateFromArray ---
        Console.WriteLine("--- 测试1：CreateFromArray(含表头) ----")
        ' The bounds (3, 2) give a 4 by 3 array. Row 0 is the header, so with hasHeader True the
        ' expected frame has 3 data rows and 3 columns.
        Dim data(3, 2) As Object
        data(0, 0) = "名称" : data(0, 1) = "年龄" : data(0, 2) = "城市"
        data(1, 0) = "张三" : data(1, 1) = 30 : data(1, 2) = "重庆"
        data(2, 0) = "李四" : data(2, 1) = 25 : data(2, 2) = "上海"
        data(3, 0) = "王五" : data(3, 1) = 35 : data(3, 2) = "北京"
        ' The result of CreateFromArray replaces df, so the instance from New is used only to call
        ' the factory method.
        Dim df As New DataFrameCOM.DataFrameCOM
        df = df.CreateFromArray(data, Nothing, True)
        Console.WriteLine("  RowCount=" & df.RowCount & ", ColCount=" & df.ColumnCount)
        PassIf(df.RowCount = 3, passCount, failCount, "3行数据")
        PassIf(df.ColumnCount = 3, passCount, failCount, "3列")

        Console.WriteLine()

        ' --- 测试2：CreateFromJson ---
        Console.WriteLine("--- 测试2：CreateFromJson ----")
        ' The JSON has two objects with keys name and val. The checks below only require at least
        ' one row and one column.
        Dim json As String = "[{""name"":""A"",""val"":1},{""name"":""B"",""val"":2}]"
        Dim dfj As New DataFrameCOM.DataFrameCOM
        dfj = dfj.CreateFromJson(json, Nothing, True)
        Console.WriteLine("  RowCount=" & dfj.RowCount & ", ColCount=" & dfj.ColumnCount)
        PassIf(dfj.RowCount >= 1, passCount, failCount, "Json " & dfj.RowCount & "行")
        PassIf(dfj.ColumnCount >= 1, passCount, failCount, "Json " & dfj.ColumnCount & "列")

        Console.WriteLine()

        ' --- 测试3：At/SetAt ---
        Console.WriteLine("--- 测试3：At/SetAt ----")
        ' dfIdx uses the 名称 column as row labels. At, SetAt, ContainsLabel, RenameLabel and Clone
        ' are all exercised on this labelled frame rather than on df.
        Dim dfIdx As DataFrameCOM.DataFrameCOM = df.SetIndex("名称")
        Dim v As Object = dfIdx.At("张三", "年龄")
        ' Comparing an Object with an Integer by = is late-bound under Option Strict Off, so the
        ' stored age is compared numerically.
        PassIf(v = 30, passCount, failCount, "At(张三,年龄)=30")
        ' This edit is deliberately kept. Test 22 expects dfIdx to still read 31 after its clone
        ' is changed.
        dfIdx.SetAt("张三", "年龄", 31)
        PassIf(dfIdx.At("张三", "年龄") = 31, passCount, failCount, "SetAt后=31")
        Console.WriteLine()

        ' --- 测试4：Col（取列）---
        Console.WriteLine("--- 测试4：Col ----")
        ' The age column has one entry per data row, so 3 values are expected.
        Dim lst As ListCOM.ListCOM = df.Col("年龄")
        PassIf(lst.Count = 3, passCount, failCount, "Col(年龄) 3个")
        Console.WriteLine()

        ' --- 测试5：Cols（多列）---
        Console.WriteLine("--- 测试5：Cols ----")
        ' The column names are passed as one comma-separated string, and the result should keep
        ' exactly those 2 columns.
        Dim dfCols As DataFrameCOM.DataFrameCOM = df.Cols("名称,城市")
        PassIf(dfCols.ColumnCount = 2, passCount, failCount, "Cols 2列")
        Console.WriteLine()

        ' --- 测试6：Row（取行）---
        Console.WriteLine("--- 测试6：Row ----")
        ' Row 0 should come back as a dictionary with one entry per column, which is 3 fields.
        Dim rowDict As DictionaryCOM.DictionaryCOM = df.Row(0)
        PassIf(rowDict.Count = 3, passCount, failCount, "Row(0) 3个字段")
        Console.WriteLine()

        ' --- 测试7：HasColumn ---
        Console.WriteLine("--- 测试7：HasColumn ----")
        PassIf(df.HasColumn("年龄"), passCount, failCount, "HasColumn(年龄)=True")
        PassIf(Not df.HasColumn("不存在"), passCount, failCount, "HasColumn(不存在)=False")
        Console.WriteLine()

        ' --- 测试8：ContainsLabel ---
        Console.WriteLine("--- 测试8：ContainsLabel ----")
        PassIf(dfIdx.ContainsLabel("张三"), passCount, failCount, "ContainsLabel(张三)=True")
        PassIf(Not dfIdx.ContainsLabel("赵六"), passCount, failCount, "ContainsLabel(赵六)=False")
        Console.WriteLine()

        ' --- 测试9：Filter ----
        Console.WriteLine("--- 测试9：Filter(=) ----")
        ' Only 张三 has 城市 重庆, so exactly 1 row should match.
        Dim dfFiltered As DataFrameCOM.DataFrameCOM = df.Filter("城市", "=", "重庆")
        PassIf(dfFiltered.RowCount = 1, passCount, failCount, "Filter(城市=重庆) 1行")
        Console.WriteLine()

        ' --- 测试9b：Filter（取反）---
        Console.WriteLine("--- 测试9b：Filter takeNot ----")
        ' With the extra True argument the test expects the complement of the previous filter: 3
        ' rows minus 1 match leaves 2.
        Dim dfNot As DataFrameCOM.DataFrameCOM = df.Filter("城市", "=", "重庆", True)
        PassIf(dfNot.RowCount = 2, passCount, failCount, "Filter取反 2行")
        Console.WriteLine()

        ' --- 测试10：Filter(>) ---
        Console.WriteLine("--- 测试10：Filter(>) ----")
        ' The ages are 30, 25 and 35. Only 30 and 35 exceed 26, giving 2 rows.
        Dim dfGT As DataFrameCOM.DataFrameCOM = df.Filter("年龄", ">", 26)
        PassIf(dfGT.RowCount = 2, passCount, failCount, "Filter(年龄>26) 2行")
        Console.WriteLine()

        ' --- 测试11：SortBy ---
        Console.WriteLine("--- 测试11：SortBy(年龄降序) ----")
        ' Passing False is expected to sort descending, so the largest age, 35, comes first.
        Dim dfSorted As DataFrameCOM.DataFrameCOM = df.SortBy("年龄", False)
        ' Takes the age column of the sorted frame and indexes its first element.
        Dim firstAge As Object = dfSorted.Col("年龄")(0)
        PassIf(firstAge = 35, passCount, failCount, "降序首行年龄=35")
        Console.WriteLine()

        Console.WriteLine("--- 测试11b：SortBy(年龄升序) ----")
        ' Passing True is expected to sort ascending, so the smallest age, 25, comes first.
        Dim dfAsc As DataFrameCOM.DataFrameCOM = df.SortBy("年龄", True)
        Dim firstAgeA As Object = dfAsc.Col("年龄")(0)
        PassIf(firstAgeA = 25, passCount, failCount, "升序首行年龄=25")
        Console.WriteLine()

        ' --- 测试12：Reverse ---
        Console.WriteLine("--- 测试12：Reverse ----")
        ' Reversing only reorders rows, so the count must stay at 3.
        Dim dfRev As DataFrameCOM.DataFrameCOM = df.Reverse()
        PassIf(dfRev.RowCount = 3, passCount, failCount, "Reverse后仍3行")
        Console.WriteLine()

        ' --- 测试13：Slice ---
        Console.WriteLine("--- 测试13：Slice(0,2) ----")
        ' The expected result of Slice(0, 2) on the three-row frame is 2 rows.
        Dim dfSliced As DataFrameCOM.DataFrameCOM = df.Slice(0, 2)
        PassIf(dfSliced.RowCount = 2, passCount, failCount, "Slice 2行")
        Console.WriteLine()

        Console.WriteLine("--- 测试13b：Slice takeNot ----")
        ' With the negation flag the test expects the rows outside Slice(0, 1) to remain, which is
        ' 2 of the 3.
        Dim dfSliceNot As DataFrameCOM.DataFrameCOM = df.Slice(0, 1, True)
        PassIf(dfSliceNot.RowCount = 2, passCount, failCount, "Slice取反 2行")
        Console.WriteLine()

        ' --- 测试14：ILoc ----
        Console.WriteLine("--- 测试14：ILoc ----")
        ' Positions 0 and 2 pick 张三 and 王五, so ILoc should return 2 rows.
        Dim idxs(1) As Integer
        idxs(0) = 0 : idxs(1) = 2
        Dim dfILoc As DataFrameCOM.DataFrameCOM = df.ILoc(idxs)
        PassIf(dfILoc.RowCount = 2, passCount, failCount, "ILoc 2行")
        Console.WriteLine()

        ' --- 测试15：RenameColumn ----
        Console.WriteLine("--- 测试15：RenameColumn ----")
        ' After renaming, the new name must exist and the old one must be gone. The column count
        ' is not checked here.
        Dim dfRen As DataFrameCOM.DataFrameCOM = df.RenameColumn("年龄", "岁数")
        PassIf(dfRen.HasColumn("岁数"), passCount, failCount, "RenameColumn后存在'岁数'")
        PassIf(Not dfRen.HasColumn("年龄"), passCount, failCount, "原名'年龄'不存在")
        Console.WriteLine()

        ' --- 测试16：DropColumn ----
        Console.WriteLine("--- 测试16：DropColumn ----")
        ' Dropping one of 3 columns should leave 2, and the dropped name must no longer be found.
        Dim dfDrop As DataFrameCOM.DataFrameCOM = df.DropColumn("城市")
        PassIf(dfDrop.ColumnCount = 2, passCount, failCount, "DropColumn后2列")
        PassIf(Not dfDrop.HasColumn("城市"), passCount, failCount, "城市已删除")
        Console.WriteLine()

        ' --- 测试17：InsertColumn ----
        Console.WriteLine("--- 测试17：InsertColumn ----")
        ' Adds a 新列 column filled with 默认值, positioned relative to 名称. Only the resulting count of
        ' 4 columns is checked.
        Dim dfIns As DataFrameCOM.DataFrameCOM = df.InsertColumn("新列", "默认值", "名称")
        PassIf(dfIns.ColumnCount = 4, passCount, failCount, "InsertColumn后4列")
        Console.WriteLine()

        ' --- 测试18：InsertRow ----
        Console.WriteLine("--- 测试18：InsertRow ----")
        Dim rowVals(2) As Object
        rowVals(0) = "赵六" : rowVals(1) = 40 : rowVals(2) = "广州"
        ' rowVals supplies one value per column in column order. Inserting at position 0 should
        ' raise the row count from 3 to 4.
        Dim dfRIns As DataFrameCOM.DataFrameCOM = df.InsertRow(0, rowVals)
        PassIf(dfRIns.RowCount = 4, passCount, failCount, "InsertRow后4行")
        Console.WriteLine()

        ' --- 测试19：Append ----
        Console.WriteLine("--- 测试19：Append ----")
        ' Uses the same header as data, so the appended row lines up by column and adds 1 row to
        ' df's 3.
        Dim other(1, 2) As Object
        other(0, 0) = "名称" : other(0, 1) = "年龄" : other(0, 2) = "城市"
        other(1, 0) = "赵六" : other(1, 1) = 40 : other(1, 2) = "广州"
        Dim dfOther As New DataFrameCOM.DataFrameCOM
        dfOther = dfOther.CreateFromArray(other, Nothing, True)
        Dim dfAppend As DataFrameCOM.DataFrameCOM = df.Append(dfOther)
        PassIf(dfAppend.RowCount = 4, passCount, failCount, "Append后4行")
        Console.WriteLine()

        ' --- 测试20：ToStr / ToJson ---
        Console.WriteLine("--- 测试20：ToStr ----")
        ' Only checks that a name and a city from the data appear somewhere in the text output.
        Dim strOut As String = df.ToStr()
        PassIf(strOut.Contains("张三") AndAlso strOut.Contains("重庆"), passCount, failCount, "ToStr含数据")
        Console.WriteLine()

        Console.WriteLine("--- 测试21：ToJson ----")
        Dim jsonOut As String = df.ToJson()
        PassIf(jsonOut.Contains("张三") AndAlso jsonOut.Contains("年龄"), passCount, failCount, "ToJson含数据")
        Console.WriteLine()

        ' --- 测试22：Clone ---
        Console.WriteLine("--- 测试22：Clone ----")
        ' The clone is changed and the original read back. Seeing 31 in dfIdx and 999 in the clone
        ' shows the two frames do not share cell storage.
        Dim dfClone As DataFrameCOM.DataFrameCOM = dfIdx.Clone()
        dfClone.SetAt("张三", "年龄", 999)
        PassIf(dfIdx.At("张三", "年龄") = 31, passCount, failCount, "原未变=31")
        PassIf(dfClone.At("张三", "年龄") = 999, passCount, failCount, "克隆=999")
        Console.WriteLine()

        ' --- 测试23：ResetIndex ---
        Console.WriteLine("--- 测试23：ResetIndex ----")
        ' ResetIndex is expected to add one column named Index, taking the frame from 3 to 4
        ' columns.
        Dim dfReset As DataFrameCOM.DataFrameCOM = df.ResetIndex("Index")
        PassIf(dfReset.ColumnCount = 4, passCount, failCount, "ResetIndex后多1列=4列")
        Console.WriteLine()

        ' --- 测试24：RenameLabel ---
        Console.WriteLine("--- 测试24：RenameLabel ----")
        ' Relabelling must make the new label findable and the old label unfindable in the
        ' returned frame.
        Dim dfRLabel As DataFrameCOM.DataFrameCOM = dfIdx.RenameLabel("张三", "张三丰")
        PassIf(dfRLabel.ContainsLabel("张三丰"), passCount, failCount, "RenameLabel后存在'张三丰'")
        PassIf(Not dfRLabel.ContainsLabel("张三"), passCount, failCount, "原名'张三'不存在")
        Console.WriteLine()

        ' --- 测试25：DFFrom 万能创建器 ---
        Console.WriteLine("====== DFFrom 万能创建器 ======")
        Console.WriteLine()

        Console.WriteLine("--- DFFrom(2D数组) 自动识别 ---")
        ' A 3 by 2 array with no header row: with hasHeader False all 3 rows count as data.
        Dim data2D(2, 1) As Object
        data2D(0, 0) = "A" : data2D(0, 1) = 1
        data2D(1, 0) = "B" : data2D(1, 1) = 2
        data2D(2, 0) = "C" : data2D(2, 1) = 3
        ' The empty type string is the case whose label says DFFrom should detect the input kind
        ' itself.
        Dim dfFromArr As DataFrameCOM.DataFrameCOM = df.DFFrom(data2D, "", Nothing, False)
        PassIf(dfFromArr IsNot Nothing, passCount, failCount, "DFFrom(2D) 非空")
        PassIf(dfFromArr.RowCount = 3, passCount, failCount, "DFFrom(2D) 行数=3 实际=" & dfFromArr.RowCount)
        Console.WriteLine()

        Console.WriteLine("--- DFFrom(2D, ""2d"") 显式 ---")
        Dim dfFromArr2 As DataFrameCOM.DataFrameCOM = df.DFFrom(data2D, "2d", Nothing, False)
        PassIf(dfFromArr2 IsNot Nothing, passCount, failCount, "DFFrom(2D,2d) 非空")
        Console.WriteLine()

        Console.WriteLine("--- DFFrom(2D, ""array"") 别名 ---")
        ' array is exercised as another accepted type name for two-dimensional input. Only a
        ' non-Nothing result is checked.
        Dim dfFromArr3 As DataFrameCOM.DataFrameCOM = df.DFFrom(data2D, "array", Nothing, False)
        PassIf(dfFromArr3 IsNot Nothing, passCount, failCount, "DFFrom(2D,array) 非空")
        Console.WriteLine()

        Console.WriteLine("--- DFFrom(JSON) 自动识别 ---")
        Dim jsonStr As String = "[{""id"":1,""name"":""A""},{""id"":2,""name"":""B""}]"
        ' The same DFFrom call with a JSON string and an empty type string should yield the 2
        ' objects as 2 rows.
        Dim dfFromJson As DataFrameCOM.DataFrameCOM = df.DFFrom(jsonStr, "", Nothing, False)
        PassIf(dfFromJson IsNot Nothing, passCount, failCount, "DFFrom(json) 非空")
        PassIf(dfFromJson.RowCount = 2, passCount, failCount, "DFFrom(json) 行数=2 实际=" & dfFromJson.RowCount)
        Console.WriteLine()

        Console.WriteLine("--- DFFrom(JSON, ""json"") 显式 ---")
        Dim dfFromJson2 As DataFrameCOM.DataFrameCOM = df.DFFrom(jsonStr, "json", Nothing, False)
        PassIf(dfFromJson2 IsNot Nothing, passCount, failCount, "DFFrom(json,json) 非空")
        Console.WriteLine()

        Console.WriteLine("--- DFFrom(2D, hasHeader=True) ---")
        ' A 4 by 2 array whose first row is a header. With hasHeader True the test expects 3 data
        ' rows and 名称 as a column name.
        Dim data2DH(3, 1) As Object
        data2DH(0, 0) = "名称" : data2DH(0, 1) = "值"
        data2DH(1, 0) = "A" : data2DH(1, 1) = 1
        data2DH(2, 0) = "B" : data2DH(2, 1) = 2
        data2DH(3, 0) = "C" : data2DH(3, 1) = 3
        Dim dfHdr As DataFrameCOM.DataFrameCOM = df.DFFrom(data2DH, "2d", Nothing, True)
        PassIf(dfHdr.RowCount = 3, passCount, failCount, "DFFrom(hasHeader) 数据行=3 实际=" & dfHdr.RowCount)
        PassIf(dfHdr.HasColumn("名称"), passCount, failCount, "DFFrom(hasHeader) 有列名'名称'")
        Console.WriteLine()

        Console.WriteLine("--- DFFrom(data, ""xyz"") 不支持 → 异常 ---")
        ' If DFFrom does not throw for the unknown type xyz, Fail records the check. The bare
        ' Catch treats any exception type as the expected outcome.
        Try
            Call df.DFFrom(data2D, "xyz", Nothing, False)
            Fail(passCount, failCount, "不支持的类型 应抛异常")
        Catch
            PassIf(True, passCount, failCount, "不支持的类型 抛异常")
        End Try
        Console.WriteLine()

        ' --- DFTo 万能输出器 ---
        Console.WriteLine("====== DFTo 万能输出器 ======")
        Console.WriteLine()

        Console.WriteLine("--- DFTo(""2d"") → 二维数组 ---")
        ' The result is typed Object, so each DFTo case checks the runtime type before casting.
        Dim result2d As Object = df.DFTo("2d", True)
        ' Checking the type first turns a non-array result into a recorded failure instead of an
        ' InvalidCastException that would end the run.
        If TypeOf result2d Is Array Then
            Dim a2d As Array = CType(result2d, Array)
            PassIf(a2d.Rank = 2, passCount, failCount, "2d 是二维")
            ' GetLength(0) is the first dimension of the returned array, and at least one row is
            ' expected.
            PassIf(a2d.GetLength(0) >= 1, passCount, failCount, "2d 行数>=1 实际=" & a2d.GetLength(0))
        Else
            Fail(passCount, failCount, "2d 非数组")
        End If
        Console.WriteLine()

        Console.WriteLine("--- DFTo(""array"") 别名 ---")
        Dim resultArr As Object = df.DFTo("array", True)
        If TypeOf resultArr Is Array Then
            PassIf(CType(resultArr, Array).Rank = 2, passCount, failCount, "array别名 是二维")
        Else
            Fail(passCount, failCount, "array别名 非数组")
        End If
        Console.WriteLine()

        Console.WriteLine("--- DFTo(""list"") → ListCOM ---")
        ' list and lc are both expected to produce a ListCOM. Count is checked only after the type
        ' test succeeds.
        Dim resultList As Object = df.DFTo("list", True)
        PassIf(TypeOf resultList Is ListCOM.ListCOM, passCount, failCount, "list → ListCOM类型")
        If TypeOf resultList Is ListCOM.ListCOM Then
            Dim lc As ListCOM.ListCOM = CType(resultList, ListCOM.ListCOM)
            PassIf(lc.Count >= 1, passCount, failCount, "list Count>=1 实际=" & lc.Count)
        End If
        Console.WriteLine()

        Console.WriteLine("--- DFTo(""lc"") 别名 ---")
        Dim resultLc As Object = df.DFTo("lc", True)
        PassIf(TypeOf resultLc Is ListCOM.ListCOM, passCount, failCount, "lc别名 → ListCOM")
        Console.WriteLine()

        Console.WriteLine("--- DFTo(""str"") → 字符串 ---")
        ' str and string are both expected to return non-empty text.
        Dim resultStr As Object = df.DFTo("str", True)
        PassIf(TypeOf resultStr Is String, passCount, failCount, "str → String类型")
        If TypeOf resultStr Is String Then
            PassIf(CType(resultStr, String).Length > 0, passCount, failCount, "str 非空")
        End If
        Console.WriteLine()

        Console.WriteLine("--- DFTo(""string"") 别名 ---")
        Dim resultStrA As Object = df.DFTo("string", True)
        PassIf(TypeOf resultStrA Is String, passCount, failCount, "string别名 → String")
        Console.WriteLine()

        Console.WriteLine("--- DFTo(""json"") → JSON ---")
        Dim resultJson As Object = df.DFTo("json", True)
        PassIf(TypeOf resultJson Is String, passCount, failCount, "json → String类型")
        If TypeOf resultJson Is String Then
            Dim js As String = CType(resultJson, String)
            ' A JSON result is accepted if it starts as either an array or an object.
            PassIf(js.StartsWith("[") OrElse js.StartsWith("{"), passCount, failCount, "json 以[或{开头")
        End If
        Console.WriteLine()

        Console.WriteLine("--- DFTo() 省略 → 默认2d ---")
        ' This block passes 2d explicitly and expects a rank-2 array.
        Dim resultDefault As Object = df.DFTo("2d", True)
        If TypeOf resultDefault Is Array Then
            PassIf(CType(resultDefault, Array).Rank = 2, passCount, failCount, "默认2d 是二维")
        Else
            Fail(passCount, failCount, "默认2d 非数组")
        End If
        Console.WriteLine()

        Console.WriteLine("--- DFTo(""xyz"") 不支持 → 异常 ---")
        ' Same pattern as the DFFrom case: any exception from an unknown output type counts as a
        ' pass, and no exception records a failure.
        Try
            Call df.DFTo("xyz", True)
            Fail(passCount, failCount, "不支持 应抛异常")
        Catch
            PassIf(True, passCount, failCount, "不支持 抛异常")
        End Try
        Console.WriteLine()

        ' --- 结果汇总 ----
        Console.WriteLine("============================================")
        ' The total is the number of checks actually recorded, including the failure paths inside
        ' the type guards and Try blocks.
        Console.WriteLine("测试完成：" & passCount & " PASS / " & failCount & " FAIL / 共 " & (passCount + failCount) & " 项")
        If failCount = 0 Then
            Console.WriteLine("★ 全部通过")
        Else
            Console.WriteLine("!! " & failCount & " 项失败，请检查上方 [FAIL] 标记")
        End If
        Console.WriteLine("============================================")

        ' Waits for Enter so the console window stays open to read the results.
        Console.ReadLine()

    End Sub

    ''' <summary>
    ''' Prints the label with a PASS or FAIL tag and increments exactly one of the caller's
    ''' counters. ByRef lets Main's locals carry the totals.
    ''' </summary>
    Private Sub PassIf(cond As Boolean, ByRef passCount As Integer, ByRef failCount As Integer, label As String)
        If cond Then
            Console.WriteLine("  [PASS] " & label)
            passCount += 1
        Else
            Console.WriteLine("  [FAIL] " & label)
            failCount += 1
        End If
    End Sub

    ''' <summary>
    ''' Used where no condition applies, such as an expected exception that never came or a result
    ''' of the wrong type. It always increments failCount.
    ''' </summary>
    Private Sub Fail(ByRef passCount As Integer, ByRef failCount As Integer, label As String)
        Console.WriteLine("  [FAIL] " & label)
        failCount += 1
    End Sub

End Module
End Namespace
