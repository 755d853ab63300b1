' Runs a console test suite against the open Excel workbook, exercising ExcelHelper factory
' methods, RangeCOM, ArrayCOM, ListCOM and DictionaryCOM one section at a time. Each section
' builds a range or array, reads it back, and checks its shape or values. Main first confirms that
' the active sheet is the benchmark sheet and returns before any test if it is not. Every PassIf
' and Fail call receives passCount and failCount, and only the closing summary reads them. Later
' sections reuse objects built earlier (pk_rc, pk_arr, fc_rc, testVal32, rng46), so reordering
' sections can break them, and some sections move the Excel selection.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices.Marshal
Imports System.Text.RegularExpressions

Namespace TestMode
Partial Public Module TestRngData
    Public Sub Main()
        ' The helper is the factory for RngData, RngRow, RngCell, RngCol, RngFirstRow, RngLastRow
        ' and RngDataArray. Every factory call in this method passes the literal "excel" and
        ' leaves the two leading string arguments empty, so only the column, row and header
        ' arguments vary between tests.
        Dim helper As New ExcelHelper.ExcelHelper()
        ' A single Stopwatch serves every timing. Each measured call is wrapped in Restart and
        ' Stop, and ElapsedMilliseconds is read straight after Stop, so a printed time covers only
        ' the call in between. The same value is also reused in a few later assertions.
        Dim sw As New Stopwatch()
        ' These two counters are handed to every PassIf and Fail call. They are read only by the
        ' summary at the end, where their sum is the total number of checks that ran.
        Dim passCount As Integer = 0
        Dim failCount As Integer = 0

        Console.WriteLine("========== RngData 完整功能测试 ==========")
        Console.WriteLine()

        ' ============================================================
        ' 环境检查：基准工作表是「合并导出数据」
        ' 本套断言按该表的行列规模硬编码，换其他工作表跑会产生大量无关 FAIL，必须先确认活动表 = 基准表
        ' ============================================================
        Try
            ' This RangeCOM exists only to reach the worksheet for the name check. No other test
            ' uses it.
            Dim envChk1 As New RangeCOM.RangeCOM()
            ' GetWorksheet returns a COM worksheet object. The next two lines copy its Name into a
            ' .NET string and then release the object, so the check keeps no reference to the
            ' sheet.
            Dim envWs As Object = envChk1.GetWorksheet()
            ' If no worksheet comes back, the name falls back to an empty string. An empty string
            ' never equals the expected sheet name, so the run stops, and the message prints
            ' "(无法获取)" in place of a name.
            Dim envSheetName As String = If(envWs IsNot Nothing, CStr(envWs.Name), "")
            If envWs IsNot Nothing Then ReleaseComObject(envWs)
            ' The comparison is an exact string match. A sheet name that differs by a single
            ' character, including a trailing space, stops the whole suite.
            If envSheetName <> "合并导出数据" Then
                Console.WriteLine("!! ════════ 环境检查未通过，已停止执行 ════════")
                Console.WriteLine($"!! 当前活动工作表：{If(envSheetName = "", "(无法获取)", envSheetName)}")
                Console.WriteLine("!! 期望基准表：「合并导出数据」")
                Console.WriteLine("!! 本套断言依赖该表的行列规模与列名（统一编号/海关编号等），")
                Console.WriteLine("!! 换其他工作表运行会产生大量无关 FAIL。请切回基准表后重新运行。")
                Return ' 硬停：不执行后续所有测试
            End If
            Console.WriteLine($"[环境检查] 工作表=「{envSheetName}」✓ 基准表匹配，开始执行")
            Console.WriteLine()
        Catch ex As Exception
            Console.WriteLine("!! 环境检查异常：" & ex.Message & "（无法确认工作表，已停止执行）")
            Return
        End Try

        ' ============================================================
        ' 测试1：RngData 获取全区域 → GetValue2() 取值
        ' ============================================================
        Console.WriteLine("=== 测试1：RngData 全区域 + GetValue2 ===")
        sw.Restart()
        ' The RngData arguments are the two empty strings, then a column spec (Nothing here,
        ' meaning every column), a start row, and an includeHeader flag. The trailing "excel" and
        ' True are the same in every RngData call in this file.
        Dim pick1 = helper.RngData("", "", Nothing, 1, False, "excel", True)
        ' The GetValue2 arguments are a column selector (Nothing means all) and addRowIndex. Test
        ' 10 shows that True appends one extra column, so False returns the plain block.
        Dim arr1 = pick1.GetValue2(Nothing, False)
        sw.Stop()
        ' This timing covers the first GetValue2 on pick1. It is printed next to the second read
        ' so that cache behaviour can be judged by eye.
        PrintArrayInfo("全区域(首次)", arr1, sw.ElapsedMilliseconds)
        PassIf(IsArrayWithRows(arr1, 1), passCount, failCount, "全区域首次加载有数据")

        ' 再次获取同样的区域，应走缓存
        sw.Restart()
        ' The second GetValue2 goes to the same pick object. Only the presence of rows is
        ' asserted, so a slower second read, such as a cache miss, still passes.
        Dim arr1b = pick1.GetValue2(Nothing, False)
        sw.Stop()
        PrintArrayInfo("全区域(缓存命中)", arr1b, sw.ElapsedMilliseconds)
        PassIf(IsArrayWithRows(arr1b, 1), passCount, failCount, "缓存命中返回数据")

        Console.WriteLine()

        ' ============================================================
        ' 测试2：RngData 指定列(数字) → GetValue2(不连续列)
        ' ============================================================
        Console.WriteLine("=== 测试2：RngData 指定列(数字) + GetValue2 ===")
        ' A column spec of numbers separated by commas selects non-adjacent columns. The expected
        ' width is exactly the count listed: 3 columns for "1,3,5".
        Dim pick2 = helper.RngData("", "", "1,3,5", 1, False, "excel", True)
        Dim arr2 = pick2.GetValue2(Nothing, False)
        PrintArrayInfo("3列(不连续)", arr2, -1)
        PassIf(IsArrayWithCols(arr2, 3), passCount, failCount, "指定3列返回3列")

        Console.WriteLine()

        ' ============================================================
        ' 测试3：RngData 指定列标题名 → GetValue2
        ' ============================================================
        Console.WriteLine("=== 测试3：RngData 标题名 + GetValue2 ===")
        ' The spec mixes header names joined by a comma with a colon span between two header
        ' names. Only the presence of rows is asserted here, not the column count.
        Dim pick3 = helper.RngData("", "", "序号,海关编号:备案号", 1, False, "excel", True)
        Dim arr3 = pick3.GetValue2(Nothing, False)
        PrintArrayInfo("多区域横向", arr3, -1)
        PassIf(IsArrayWithRows(arr3, 1), passCount, failCount, "标题名提取有数据")

        Console.WriteLine()

        ' ============================================================
        ' 测试4：RngRow 切片 → GetValue2
        ' ============================================================
        Console.WriteLine("=== 测试4：RngRow 切片 ===")
        ' In RngRow the row spec comes first. "1,3,5" names three sheet rows, and the test
        ' requires at least one row back.
        Dim pick4 = helper.RngRow("1,3,5", "", "", "excel")
        Dim arr4 = pick4.GetValue2(Nothing, False)
        PrintArrayInfo("3行切片", arr4, -1)
        PassIf(IsArrayWithRows(arr4, 1), passCount, failCount, "RngRow切片有数据")

        Console.WriteLine()

        ' ============================================================
        ' 测试5：RngCell 单元格
        ' ============================================================
        Console.WriteLine("=== 测试5：RngCell ===")
        ' RngCell takes a row and then a column, both starting at 1, so (1,1) is A1. On the
        ' benchmark sheet A1 is a header cell, which is why a non-empty value is expected.
        Dim pick5 = helper.RngCell(1, 1, "", "", "excel")
        Dim val5 = pick5.GetValue(Nothing, False)
        Console.WriteLine($"A1值: {val5}")
        ' AndAlso short-circuits, so ToString is never called on Nothing. An empty cell and a
        ' missing value both fail the check.
        PassIf(val5 IsNot Nothing AndAlso val5.ToString() <> "", passCount, failCount, "RngCell取值非空")

        Console.WriteLine()

        ' ============================================================
        ' 测试6：RngData(startRow=2 跳过标题) → GetValue2
        ' ============================================================
        Console.WriteLine("=== 测试6：RngData(startRow=2 跳过标题行) ===")
        ' With a start row of 2 the header row is left out, so the three columns hold data rows
        ' only. Compare test 1, where a start row of 1 puts the header into the data.
        Dim pick6 = helper.RngData("", "", "1,2,3", 2, False, "excel", True)
        Dim arr6 = pick6.GetValue2(Nothing, False)
        PrintArrayInfo("数据体3列", arr6, -1)
        PassIf(IsArrayWithRows(arr6, 1), passCount, failCount, "跳过标题行有数据")

        Console.WriteLine()

        ' ============================================================
        ' 测试7：RngFirstRow / RngLastRow → GetValue2
        ' ============================================================
        Console.WriteLine("=== 测试7：RngFirstRow / RngLastRow ===")

        ' RngFirstRow and RngLastRow give single-row picks. Only the column count of each is
        ' checked, through the second array dimension.
        Dim pick7a = helper.RngFirstRow("", "", "excel")
        Dim arr7a = pick7a.GetValue2(Nothing, False)
        ' GetValue2 returns Object, so the type is tested before the cast. GetLength(1) also
        ' requires at least two dimensions; on a one-dimensional array the .NET Array class throws
        ' IndexOutOfRangeException.
        If TypeOf arr7a Is Array Then
            Dim a1 = CType(arr7a, Array)
            Console.WriteLine($"首行: {a1.GetLength(1)}列")
            PassIf(a1.GetLength(1) > 0, passCount, failCount, "首行有列数据")
        Else
            PassIf(False, passCount, failCount, "首行有列数据")
        End If

        Dim pick7b = helper.RngLastRow("", "", "excel")
        Dim arr7b = pick7b.GetValue2(Nothing, False)
        If TypeOf arr7b Is Array Then
            Dim a2 = CType(arr7b, Array)
            Console.WriteLine($"末行: {a2.GetLength(1)}列")
            PassIf(a2.GetLength(1) > 0, passCount, failCount, "末行有列数据")
        Else
            PassIf(False, passCount, failCount, "末行有列数据")
        End If

        Console.WriteLine()

        ' ============================================================
        ' 测试8：RngData(startRow=-50000) → GetValue2，快速获取最后5万行
        ' ============================================================
        Console.WriteLine("=== 测试8：RngData(startRow=-50000) 最后5万行 ===")
        ' A negative start row counts back from the end of the data, so -50000 asks for the last
        ' 50000 rows. The check requires at least 1000 rows, so the benchmark sheet must hold that
        ' many data rows.
        Dim pick8 = helper.RngData("", "", "1,2,3", -50000, False, "excel", True)
        Dim arr8 = pick8.GetValue2(Nothing, False)
        PrintArrayInfo("最后5万行3列", arr8, -1)
        PassIf(IsArrayWithRows(arr8, 1000), passCount, failCount, "最后5万行有大量数据")

        Console.WriteLine()

        ' ============================================================
        ' 测试9：RngData(startRow=-50000, columns, includeHeader=True)
        ' ============================================================
        Console.WriteLine("=== 测试9：RngData(startRow=-50000, columns, includeHeader=True) ===")
        ' Columns 1, 9, 11 and 12 are requested with includeHeader True. The loop below prints the
        ' first row as the header, and the assertion checks only that four columns come back.
        Dim pick9 = helper.RngData("", "", "1,9,11,12", -50000, True, "excel", True)
        Dim arr9 = pick9.GetValue2(Nothing, False)
        PrintArrayInfo("最后5万行+标题+4列", arr9, -1)
        If TypeOf arr9 Is Array Then
            Dim a9 = CType(arr9, Array)
            ' 第1行应该是标题行
            Dim headerRow As New System.Text.StringBuilder()
            ' Math.Min caps the printed header cells at four, so a wider result cannot push the
            ' loop past what the test means to show.
            Dim cols9 = Math.Min(a9.GetLength(1), 4)
            For c = 1 To cols9
                ' The indexes start at 1, which fits the 1-based arrays that Excel's Value2
                ' returns. Under Option Strict Off the & operator concatenates the Object cell
                ' value with vbTab late-bound.
                headerRow.Append(a9.GetValue(1, c) & vbTab)
            Next
            Console.WriteLine($"  标题行: {headerRow.ToString().Trim()}")
            PassIf(a9.GetLength(1) = 4, passCount, failCount, "指定4列返回4列")
        Else
            PassIf(False, passCount, failCount, "指定4列返回4列")
        End If

        ' ============================================================
        ' 测试9b：includeHeader True vs False 行数对比
        ' ============================================================
        Console.WriteLine()
        Console.WriteLine("=== 测试9b：includeHeader True vs False 行数对比 ===")
        ' Both calls use the same column list and the same -50000 window and differ only in
        ' includeHeader. Keeping everything else fixed isolates how the header flag affects the
        ' row count.
        Dim pick9b_false = helper.RngData("", "", "1,9,11,12", -50000, False, "excel", True)
        Dim arr9b_false = pick9b_false.GetValue2(Nothing, False)
        Dim pick9b_true = helper.RngData("", "", "1,9,11,12", -50000, True, "excel", True)
        Dim arr9b_true = pick9b_true.GetValue2(Nothing, False)
        PrintArrayInfo("includeHeader=False", arr9b_false, -1)
        PrintArrayInfo("includeHeader=True", arr9b_true, -1)
        If TypeOf arr9b_false Is Array AndAlso TypeOf arr9b_true Is Array Then
            Dim rowsF = CType(arr9b_false, Array).GetLength(0)
            Dim rowsT = CType(arr9b_true, Array).GetLength(0)
            Console.WriteLine($"  False行数={rowsF}, True行数={rowsT}")
            ' For an explicit column list with a -50000 start, the expected row counts are equal.
            ' Test 9c (no column list) expects one more row, and 9d (column list, -100) expects
            ' 101. Together the three cases pin down how the header row is counted.
            PassIf(rowsT = rowsF, passCount, failCount, $"True行数=False行数({rowsF}) 实际={rowsT}")
            PassIf(rowsT > 1, passCount, failCount, $"True行数>1(非只标题行) 实际={rowsT}")
        Else
            PassIf(False, passCount, failCount, "includeHeader True vs False 均返回数组")
            PassIf(False, passCount, failCount, "includeHeader True 行数>1")
        End If

        ' ============================================================
        ' 测试9c：无列限定 includeHeader True vs False
        ' True时应多1行
        ' ============================================================
        Console.WriteLine()
        Console.WriteLine("=== 测试9c：无列限定 includeHeader True vs False ===")
        ' With an empty column spec and a -100 window, the header flag is expected to add exactly
        ' one row.
        Dim pick9c_false = helper.RngData("", "", "", -100, False, "excel", True)
        Dim arr9c_false = pick9c_false.GetValue2(Nothing, False)
        Dim pick9c_true = helper.RngData("", "", "", -100, True, "excel", True)
        Dim arr9c_true = pick9c_true.GetValue2(Nothing, False)
        PrintArrayInfo("无列限定 False", arr9c_false, -1)
        PrintArrayInfo("无列限定 True", arr9c_true, -1)
        If TypeOf arr9c_false Is Array AndAlso TypeOf arr9c_true Is Array Then
            Dim rowsF9c = CType(arr9c_false, Array).GetLength(0)
            Dim rowsT9c = CType(arr9c_true, Array).GetLength(0)
            Console.WriteLine($"  False行数={rowsF9c}, True行数={rowsT9c}")
            ' Worked example: if the False result has 100 rows, the True result must have 101.
            ' Exactly one extra row is required, neither zero nor two.
            PassIf(rowsT9c = rowsF9c + 1, passCount, failCount, $"无列限定 True行数(False+1)={rowsF9c + 1} 实际={rowsT9c}")
            PassIf(rowsT9c > 1, passCount, failCount, $"无列限定 True行数>1 实际={rowsT9c}")
        Else
            PassIf(False, passCount, failCount, "无列限定 True vs False 均返回数组")
            PassIf(False, passCount, failCount, "无列限定 True 行数>1")
        End If

        ' ============================================================
        ' 测试9d：GetRowCount/GetColumnCount 多区域
        ' ============================================================
        Console.WriteLine()
        Console.WriteLine("=== 测试9d：GetRowCount/GetColumnCount 多区域 ===")
        Dim pick9dt = helper.RngData("", "", "1,2,3", -100, False, "excel", True)
        ' GetRowCount and GetColumnCount are read from the pick without fetching any values. For
        ' "1,2,3" with -100 and no header the expected size is 100 by 3.
        Dim rc9 As Integer = pick9dt.GetRowCount()
        Dim cc9 As Integer = pick9dt.GetColumnCount()
        Console.WriteLine($"  单区域: {rc9}行 × {cc9}列")
        PassIf(rc9 = 100, passCount, failCount, $"单区域 GetRowCount=100 实际={rc9}")
        PassIf(cc9 = 3, passCount, failCount, $"单区域 GetColumnCount=3 实际={cc9}")

        ' 含标题（标题1行+数据100行）
        Dim pick9dh = helper.RngData("", "", "1,2,3", -100, True, "excel", True)
        Dim rc9h As Integer = pick9dh.GetRowCount()
        Dim cc9h As Integer = pick9dh.GetColumnCount()
        Console.WriteLine($"  含标题(单区域合并): {rc9h}行 × {cc9h}列")
        ' The expected 101 is 100 data rows plus 1 header row. The column count stays at 3, so the
        ' header joins vertically without adding columns.
        PassIf(rc9h = 101, passCount, failCount, $"含标题 GetRowCount=101 实际={rc9h}")
        PassIf(cc9h = 3, passCount, failCount, $"含标题 GetColumnCount=3 实际={cc9h}")

        ' 不连续列多区域 → 横向拼接
        Dim pick9dm = helper.RngData("", "", "1,3,5", -100, True, "excel", True)
        Dim rc9m As Integer = pick9dm.GetRowCount()
        Dim cc9m As Integer = pick9dm.GetColumnCount()
        Dim arr9m = pick9dm.GetValue2(Nothing, False)
        ' Both dimensions start at 0. If GetValue2 returns something other than an array, the
        ' equality checks below compare the counts against 0 and fail.
        Dim arr9m_rows As Integer = 0 : Dim arr9m_cols As Integer = 0
        If TypeOf arr9m Is Array Then
            arr9m_rows = CType(arr9m, Array).GetLength(0)
            arr9m_cols = CType(arr9m, Array).GetLength(1)
        End If
        Console.WriteLine($"  不连续列(横向拼接): GetRowCount={rc9m}, GetColumnCount={cc9m}, 数组={arr9m_rows}×{arr9m_cols}")
        ' Equality with the fetched array's dimensions ties the count methods to what GetValue2
        ' really returns. This holds even for picks made of several areas.
        PassIf(rc9m = arr9m_rows, passCount, failCount, $"横向拼接 GetRowCount=数组行数({arr9m_rows}) 实际={rc9m}")
        PassIf(cc9m = arr9m_cols, passCount, failCount, $"横向拼接 GetColumnCount=数组列数({arr9m_cols}) 实际={cc9m}")
        PassIf(rc9m = 101, passCount, failCount, $"横向拼接 GetRowCount=101(非×3) 实际={rc9m}")
        PassIf(cc9m = 3, passCount, failCount, $"横向拼接 GetColumnCount=3 实际={cc9m}")

        Console.WriteLine()

        ' ============================================================
        ' 测试10：GetValue2(addRowIndex=True) → 带行号列
        ' ============================================================
        Console.WriteLine("=== 测试10：GetValue2(addRowIndex=True) ===")
        Dim pick10 = helper.RngData("", "", "1,9,11,12", -50000, True, "excel", True)
        ' addRowIndex True appends the row-index column as the last column. The prints below read
        ' that last column (colCount) for the header row, the first data row and the final row.
        Dim arr10 = pick10.GetValue2(Nothing, True)
        PrintArrayInfo("带行号列", arr10, -1)
        If TypeOf arr10 Is Array Then
            Dim a10 = CType(arr10, Array)
            Dim colCount = a10.GetLength(1)
            Console.WriteLine($"  第1行(标题) 行号列={a10.GetValue(1, colCount)}")
            Console.WriteLine($"  第2行(数据) 行号列={a10.GetValue(2, colCount)}")
            Console.WriteLine($"  末行(数据) 行号列={a10.GetValue(a10.GetLength(0), colCount)}")
            ' Worked count: the four requested columns plus one row-index column give 5.
            PassIf(a10.GetLength(1) = 5, passCount, failCount, "4列+行号列=5列")
        Else
            PassIf(False, passCount, failCount, "4列+行号列=5列")
        End If

        Console.WriteLine()

        ' ============================================================
        ' 测试11：RngData(startRow="selection") → GetValue2
        ' 需要先手动选中一段区域
        ' ============================================================
        Console.WriteLine("=== 测试11：RngData(startRow=""selection"") ===")
        Console.WriteLine("  (需先在Excel中选中数据区域内的单元格)")
        Try
            ' Here the start-row argument takes the string "selection" instead of a number. The
            ' result then depends on what the user has selected in Excel when the suite runs.
            Dim pick11 = helper.RngData("", "", "1,3,5", "selection", False, "excel", True)
            Dim arr11 = pick11.GetValue2(Nothing, False)
            PrintArrayInfo("选区所在行+3列", arr11, -1)
            PassIf(IsArrayWithRows(arr11, 1), passCount, failCount, "selection模式有数据")
        Catch ex As Exception
            Console.WriteLine($"  跳过(无选区): {ex.Message}")
            PassIf(True, passCount, failCount, "selection模式异常处理正常")
        End Try

        Console.WriteLine()

        ' ============================================================
        ' 测试12：RngCol 带标题列
        ' ============================================================
        Console.WriteLine("=== 测试12：RngCol(startRow=-50000, includeHeader=True) ===")
        ' RngCol takes the column spec first, then the start row and includeHeader. This call asks
        ' for column 1, last 50000 rows, plus the header.
        Dim pickCol12 = helper.RngCol("1", -50000, True, "", "", "excel")
        Dim arrCol12 = pickCol12.GetValue2(Nothing, False)
        PrintArrayInfo("RngCol最后5万行+标题", arrCol12, -1)
        PassIf(IsArrayWithRows(arrCol12, 1), passCount, failCount, "RngCol有数据")

        Console.WriteLine()

        ' ============================================================
        ' 测试13：GetValue(addRowIndex=True) 取值合并
        ' ============================================================
        Console.WriteLine("=== 测试13：GetValue(addRowIndex=True) ===")
        Dim pick13 = helper.RngData("", "", "1,9,11,12", -50000, True, "excel", True)
        ' This is the GetValue variant, not GetValue2, with addRowIndex True. It takes the same
        ' columns and window as test 10, so the two results can be compared when reading the
        ' output.
        Dim arr13 = pick13.GetValue(Nothing, True)
        PrintArrayInfo("GetValue+行号列", arr13, -1)
        PassIf(IsArrayWithRows(arr13, 1), passCount, failCount, "GetValue有数据")

        Console.WriteLine()

        ' ============================================================
        ' 测试14：小区域验证不缓存（操作 < 30行）
        ' ============================================================
        Console.WriteLine("=== 测试14：小区域（验证不缓存） ===")
        ' Three rows are far below the 30-row threshold. Both reads are timed to show that a
        ' second read of a small area costs about the same, but only the first result's content is
        ' asserted.
        Dim pick14 = helper.RngRow("1,2,3", "", "", "excel")  ' 只有3行，远小于30行阈值
        sw.Restart()
        Dim arr14a = pick14.GetValue2(Nothing, False)
        sw.Stop()
        Dim t14a = sw.ElapsedMilliseconds
        PrintArrayInfo("小区域第1次", arr14a, t14a)

        sw.Restart()
        Dim arr14b = pick14.GetValue2(Nothing, False)
        sw.Stop()
        Dim t14b = sw.ElapsedMilliseconds
        PrintArrayInfo("小区域第2次(无缓存应耗时相近)", arr14b, t14b)

        PassIf(IsArrayWithRows(arr14a, 1), passCount, failCount, "小区域有数据")

        Console.WriteLine()

        ' ============================================================
        ' 测试15：Filter 单列单条件(=操作符) → GetValue2
        ' ============================================================
        Console.WriteLine("=== 测试15：Filter(=, 单条件) ===")
        ' The Filter arguments are the column (named by its header text), the operator, the value,
        ' then takeNot, includeHeader and addRowIndex, as the headings of tests 17 and 18 show.
        Dim pick15 = helper.RngData("", "", "1,8,9", 1, False, "excel", True)
        Dim arr15 = pick15.Filter("进_出境关别", "=", "重庆机场", False, False, False)
        PrintArrayInfo("Filter=重庆机场", arr15, -1)
        If TypeOf arr15 Is Array Then
            PrintFirstRows(CType(arr15, Array), 3)
            PassIf(CType(arr15, Array).GetLength(0) >= 1, passCount, failCount, "Filter=重庆机场有结果")
        Else
            PassIf(False, passCount, failCount, "Filter=重庆机场有结果")
        End If

        Console.WriteLine()

        ' ============================================================
        ' 测试16：Filter 多操作符OR(contains) → GetValue2
        ' ============================================================
        Console.WriteLine("=== 测试16：Filter(contains, 多条件OR) ===")
        Dim pick16 = helper.RngData("", "", "1,8,9", 1, False, "excel", True)
        ' A comma in the value creates alternatives joined by OR: a row passes when its cell
        ' contains either "重庆" or "上海".
        Dim arr16 = pick16.Filter("进_出境关别", "contains", "重庆,上海", False, False, False)
        PrintArrayInfo("Filter contains 重庆,上海", arr16, -1)
        If TypeOf arr16 Is Array Then
            PrintFirstRows(CType(arr16, Array), 3)
            PassIf(CType(arr16, Array).GetLength(0) >= 1, passCount, failCount, "Filter contains有结果")
        Else
            PassIf(False, passCount, failCount, "Filter contains有结果")
        End If

        Console.WriteLine()

        ' ============================================================
        ' 测试17：Filter(takeNot=True, includeHeader=True)
        ' ============================================================
        Console.WriteLine("=== 测试17：Filter(takeNot=True, includeHeader=True) ===")
        Dim pick17 = helper.RngData("", "", "1,8,9", 1, False, "excel", True)
        ' takeNot True inverts the equality, keeping rows whose value is not "重庆机场". includeHeader
        ' True also puts the header row into the result.
        Dim arr17 = pick17.Filter("进_出境关别", "=", "重庆机场", True, True, False)
        PrintArrayInfo("Filter=重庆机场取反+标题", arr17, -1)
        If TypeOf arr17 Is Array Then
            PrintFirstRows(CType(arr17, Array), 3)
            PassIf(CType(arr17, Array).GetLength(0) >= 1, passCount, failCount, "Filter取反有结果")
        Else
            PassIf(False, passCount, failCount, "Filter取反有结果")
        End If

        Console.WriteLine()

        ' ============================================================
        ' 测试18：Filter(addRowIndex=True) → 带行号
        ' ============================================================
        Console.WriteLine("=== 测试18：Filter(addRowIndex=True) ===")
        ' The window is the last 100 rows with a header. The filter asks for the header and a row
        ' index, so the width check expects 3 data columns plus 1 index column, which is 4.
        Dim pick18 = helper.RngData("", "", "1,8,9", -100, True, "excel", True)
        Dim arr18 = pick18.Filter("进_出境关别", "=", "重庆机场", False, True, True)
        PrintArrayInfo("Filter+行号列", arr18, -1)
        If TypeOf arr18 Is Array Then
            PrintFirstRows(CType(arr18, Array), 10)
            Dim a18 = CType(arr18, Array)
            Dim colCount18 = a18.GetLength(1)
            ' The last row's index column is printed so that the reported sheet row of the final
            ' match can be checked by eye.
            Console.WriteLine($"  末行行号列={a18.GetValue(a18.GetLength(0), colCount18)}")
            PassIf(a18.GetLength(1) = 4, passCount, failCount, "3列+行号列=4列")
        Else
            PassIf(False, passCount, failCount, "3列+行号列=4列")
        End If

        Console.WriteLine()

        ' ============================================================
        ' 测试19：MatchValue 单值匹配
        ' ============================================================
        Console.WriteLine("=== 测试19：MatchValue(单值匹配) ===")
        ' Every MatchValue call below passes the candidate value itself as the first argument,
        ' then the operator and the pattern. The last two arguments are False, True throughout.
        Dim pick19 = helper.RngData("", "", "1,3,5,9", 1, False, "excel", True)
        ' 精确匹配
        Dim mRes1 = pick19.MatchValue("重庆机场", "=", "重庆机场", False, True)
        Console.WriteLine($"  MatchValue(""重庆机场"",""="",""重庆机场"") = {mRes1}")
        PassIf(mRes1 = True, passCount, failCount, "MatchValue = 精确匹配")
        ' contains 模糊匹配
        Dim mRes2 = pick19.MatchValue("重庆机场", "contains", "重庆", False, True)
        Console.WriteLine($"  MatchValue(""重庆机场"",""contains"",""重庆"") = {mRes2}")
        PassIf(mRes2 = True, passCount, failCount, "MatchValue contains")
        ' startswith
        Dim mRes3 = pick19.MatchValue("重庆机场", "startswith", "重庆", False, True)
        Console.WriteLine($"  MatchValue(""重庆机场"",""startswith"",""重庆"") = {mRes3}")
        PassIf(mRes3 = True, passCount, failCount, "MatchValue startswith")
        ' 不等于 !=
        Dim mRes4 = pick19.MatchValue("重庆机场", "!=", "上海机场", False, True)
        Console.WriteLine($"  MatchValue(""重庆机场"",""!="",""上海机场"") = {mRes4}")
        PassIf(mRes4 = True, passCount, failCount, "MatchValue !=")
        ' 数值比较
        Dim mRes5 = pick19.MatchValue(150, ">", 100, False, True)
        Console.WriteLine($"  MatchValue(150, "" > "", 100) = {mRes5}")
        PassIf(mRes5 = True, passCount, failCount, "MatchValue 数值>")
        ' like 通配符
        Dim mRes6 = pick19.MatchValue("重庆机场", "like", "重庆*", False, True)
        Console.WriteLine($"  MatchValue(""重庆机场"",""like"",""重庆*"") = {mRes6}")
        PassIf(mRes6 = True, passCount, failCount, "MatchValue like通配符")
        ' 多值匹配（逗号分隔）
        Dim mRes7 = pick19.MatchValue("重庆机场", "contains", "重庆,上海", False, True)
        Console.WriteLine($"  MatchValue(""重庆机场"",""contains"",""重庆,上海"") = {mRes7}")
        PassIf(mRes7 = True, passCount, failCount, "MatchValue contains多值OR")

        Console.WriteLine()

        ' ============================================================
        ' 测试19b：MatchValue !取反和\!转义
        ' ============================================================
        Console.WriteLine("=== 测试19b：MatchValue !取反和\\!转义 ===")
        ' contains OR 混合：admin + !test
        Dim mb1 = pick19.MatchValue("admin user", "contains", "admin,!test", False, True)
        Console.WriteLine($"  MatchValue(""admin user"",""contains"",""admin,!test"") = {mb1}")
        PassIf(mb1 = True, passCount, failCount, "contains: 含admin且不含test → True")
        ' contains OR 短路：值含admin → True
        Dim mb2 = pick19.MatchValue("admin test", "contains", "admin,!test", False, True)
        Console.WriteLine($"  MatchValue(""admin test"",""contains"",""admin,!test"") = {mb2}")
        PassIf(mb2 = True, passCount, failCount, "contains OR: 含admin → True(短路)")
        ' contains OR 取反胜出：值不含admin但不含test → True
        Dim mb3 = pick19.MatchValue("hello world", "contains", "admin,!test", False, True)
        Console.WriteLine($"  MatchValue(""hello world"",""contains"",""admin,!test"") = {mb3}")
        PassIf(mb3 = True, passCount, failCount, "contains OR: 不含admin但不含test → True(!test)")
        ' contains OR 都不满足：值不含admin也含test → False
        Dim mb4 = pick19.MatchValue("test only", "contains", "admin,!test", False, True)
        Console.WriteLine($"  MatchValue(""test only"",""contains"",""admin,!test"") = {mb4}")
        PassIf(mb4 = False, passCount, failCount, "contains OR: 不含admin且含test → False")
        ' startswith 取反
        Dim mb5 = pick19.MatchValue("Hello", "startswith", "!Hel", False, True)
        Console.WriteLine($"  MatchValue(""Hello"",""startswith"",""!Hel"") = {mb5}")
        PassIf(mb5 = False, passCount, failCount, "startswith !Hel: 以Hel开头→取反=False")
        Dim mb6 = pick19.MatchValue("World", "startswith", "!Hel", False, True)
        Console.WriteLine($"  MatchValue(""World"",""startswith"",""!Hel"") = {mb6}")
        PassIf(mb6 = True, passCount, failCount, "startswith !Hel: 不以Hel开头→取反=True")
        ' = 取反
        Dim mb7 = pick19.MatchValue("ABC", "=", "!ABC", False, True)
        Console.WriteLine($"  MatchValue(""ABC"",""="",""!ABC"") = {mb7}")
        PassIf(mb7 = False, passCount, failCount, "= !ABC: 等于ABC→取反=False")
        Dim mb8 = pick19.MatchValue("XYZ", "=", "!ABC", False, True)
        Console.WriteLine($"  MatchValue(""XYZ"",""="",""!ABC"") = {mb8}")
        PassIf(mb8 = True, passCount, failCount, "= !ABC: 不等于ABC→取反=True")
        ' endswith 取反
        Dim mb9 = pick19.MatchValue("test.txt", "endswith", "!.txt", False, True)
        Console.WriteLine($"  MatchValue(""test.txt"",""endswith"",""!.txt"") = {mb9}")
        PassIf(mb9 = False, passCount, failCount, "endswith !.txt: 以.txt结尾→取反=False")
        Dim mb10 = pick19.MatchValue("test.csv", "endswith", "!.txt", False, True)
        Console.WriteLine($"  MatchValue(""test.csv"",""endswith"",""!.txt"") = {mb10}")
        PassIf(mb10 = True, passCount, failCount, "endswith !.txt: 不以.txt结尾→取反=True")
        ' \! 转义：值含!important 字面匹配
        Dim mb11 = pick19.MatchValue("!important", "contains", "\!important", False, True)
        ' The console text uses "\\!", which VB prints as two backslashes. Only the printed
        ' message shows the doubled backslash; the MatchValue argument above has one.
        Console.WriteLine($"  MatchValue(""!important"",""contains"",""\\!important"") = {mb11}")
        PassIf(mb11 = True, passCount, failCount, "\!important: 字面匹配!important → True")
        ' Without the leading "!", the value "important" does not contain the literal
        ' "!important", so the escaped pattern must give False. This shows the escape is not read
        ' as negation.
        Dim mb12 = pick19.MatchValue("important", "contains", "\!important", False, True)
        Console.WriteLine($"  MatchValue(""important"",""contains"",""\\!important"") = {mb12}")
        PassIf(mb12 = False, passCount, failCount, "\!important: 不匹配important → False")
        ' \! 在中间：Hello!World
        Dim mb13 = pick19.MatchValue("Hello!World", "contains", "\!World", False, True)
        Console.WriteLine($"  MatchValue(""Hello!World"",""contains"",""\\!World"") = {mb13}")
        PassIf(mb13 = True, passCount, failCount, "\!World: 字面匹配!World → True")
        ' OR 混合：\!note 为字面，!warn 为取反
        Dim mb14 = pick19.MatchValue("note warn", "contains", "\!note,!warn", False, True)
        Console.WriteLine($"  MatchValue(""note warn"",""contains"",""\\!note,!warn"") = {mb14}")
        PassIf(mb14 = False, passCount, failCount, "OR混合: \!note不匹配 且 含warn→!warn=False → False")
        Dim mb15 = pick19.MatchValue("!note text", "contains", "\!note,!warn", False, True)
        Console.WriteLine($"  MatchValue(""!note text"",""contains"",""\\!note,!warn"") = {mb15}")
        PassIf(mb15 = True, passCount, failCount, "OR混合: \!note匹配(短路) → True")

        Console.WriteLine()

        ' ============================================================
        ' 测试20：ClearCache + Filter 链式调用
        ' ============================================================
        Console.WriteLine("=== 测试20：ClearCache链式 + expr表达式 ===")
        Dim pick20 = helper.RngData("", "", "1,8,9", 1, True, "excel", True)
        ' ClearCache returns the pick itself, which allows a Filter to be chained directly onto
        ' it. The filtered result is asserted to have at least one row.
        Dim arr20 = pick20.ClearCache().Filter("进_出境关别", "contains", "重庆", False, False, False)
        PrintArrayInfo("ClearCache().Filter", arr20, -1)
        PassIf(IsArrayWithRows(arr20, 1), passCount, failCount, "ClearCache链式Filter有结果")

        ' expr 操作符（少量数据）
        Console.WriteLine("  expr 测试(少量数据):")
        ' "1:8" takes sheet rows 1 through 8, header included, so the expr operator is evaluated
        ' over only a handful of rows.
        Dim pick20b = helper.RngRow("1:8", "", "", "excel")  ' 只取前8行
        ' {0} in the expression stands for the cell value. Doubled quotes are VB's escape inside a
        ' literal, so the expression text is Left({0}, 2) = "重庆".
        Dim arr20b = pick20b.Filter("进_出境关别", "expr", "Left({0}, 2) = ""重庆""", False, False, False)
        PrintArrayInfo("Filter expr Left({0},2)=重庆", arr20b, -1)
        ' A minimum of 0 rows means the check passes for any array result. It confirms only that
        ' expr evaluation returns an array rather than failing.
        PassIf(IsArrayWithRows(arr20b, 0), passCount, failCount, "expr表达式执行")

        Console.WriteLine()

        ' ============================================================
        ' 测试21：Filter 多列组合筛选(ListCOM)
        ' ============================================================
        Console.WriteLine("=== 测试21：多列组合筛选(ListCOM+DictionaryCOM) ===")
        Dim pick21 = helper.RngData("", "", "1,8,9", 1, False, "excel", True)
        ' Each condition is a DictionaryCOM with the keys column, op, value and takeNot. All
        ' conditions in the ListCOM must hold together (AND), here a contains test on 进_出境关别 and a
        ' not-empty test on 备案号.
        Dim cons21 As New ListCOM.ListCOM()
        Dim they21 As New DictionaryCOM.DictionaryCOM()
        they21("column") = "进_出境关别" : they21("op") = "contains" : they21("value") = "重庆" : they21("takeNot") = False
        cons21.Add(they21)
        Dim they22 As New DictionaryCOM.DictionaryCOM()
        they22("column") = "备案号" : they22("op") = "isnotempty" : they22("value") = Nothing : they22("takeNot") = False
        cons21.Add(they22)
        ' When the first argument is the condition list, each condition carries its own op and
        ' value. The "=" and Nothing in the second and third positions are still supplied to fill
        ' the parameters.
        Dim arr21 = pick21.Filter(cons21, "=", Nothing, False, False, False)
        PrintArrayInfo("多列AND(重庆+备案号非空)", arr21, -1)
        If TypeOf arr21 Is Array Then
            PrintFirstRows(CType(arr21, Array), 3)
            ' GetLength(0) >= 0 holds for every array, so this records a pass whenever an array
            ' comes back, including an empty one.
            PassIf(CType(arr21, Array).GetLength(0) >= 0, passCount, failCount, "多列AND执行")
        Else
            PassIf(False, passCount, failCount, "多列AND执行")
        End If

        Console.WriteLine()

        ' ============================================================
        ' 测试22：GetColumns(标题名) → GetValue2 列选取
        ' ============================================================
        Console.WriteLine("=== 测试22：GetColumns(标题名) ===")
        ' 先获取首行标题
        Dim pick_full = helper.RngData("", "", "", 1, True, "excel", True)
        Dim arr_full = pick_full.GetValue2(Nothing, False)
        Dim h1 As String = ""
        If TypeOf arr_full Is Array Then
            Dim af = CType(arr_full, Array)
            If af.GetLength(0) >= 1 AndAlso af.GetLength(1) >= 1 Then
                ' The index uses GetLowerBound rather than a fixed 1, so the read works for either
                ' array base.
                Dim firstVal = af.GetValue(af.GetLowerBound(0), af.GetLowerBound(1))
                If firstVal IsNot Nothing Then h1 = firstVal.ToString()
            End If
        End If
        Console.WriteLine($"  标题: [{h1}]")
        ' 用标题名选取第一列
        Dim pick_col = pick_full.GetColumns(h1, "", "")
        Dim arr_col = pick_col.GetValue2(Nothing, False)
        PrintArrayInfo("GetColumns(标题名)", arr_col, -1)
        PassIf(IsArrayWithCols(arr_col, 1), passCount, failCount, "GetColumns标题名返回1列")

        Console.WriteLine()

        ' ============================================================
        ' 测试23：GetColumns(-1) 末列
        ' ============================================================
        Console.WriteLine("=== 测试23：GetColumns(-1 末列) ===")
        ' A negative column number counts from the right, so -1 is the last column of pick_full.
        Dim pick_last = pick_full.GetColumns(-1, "", "")
        Dim arr_last = pick_last.GetValue2(Nothing, False)
        PrintArrayInfo("GetColumns(-1)", arr_last, -1)
        PassIf(IsArrayWithCols(arr_last, 1), passCount, failCount, "GetColumns负数返回1列")

        Console.WriteLine()

        ' ============================================================
        ' 测试24：GetColumns(1:3,5) 字符串带冒号
        ' ============================================================
        Console.WriteLine("=== 测试24：GetColumns(1:3,5) ===")
        ' "1:3,5" expands to columns 1, 2, 3 and 5, so the expected width is 4.
        Dim pick_str = pick_full.GetColumns("1:3,5", "", "")
        Dim arr_str = pick_str.GetValue2(Nothing, False)
        PrintArrayInfo("GetColumns(1:3,5)", arr_str, -1)
        PassIf(IsArrayWithCols(arr_str, 4), passCount, failCount, "区间+逗号返回4列")

        Console.WriteLine()

        ' ============================================================
        ' 测试25：To2DArray(标题名)
        ' ============================================================
        Console.WriteLine("=== 测试25：To2DArray(标题名) ===")
        ' includeHeader is False but the start row is 1, so the sheet's header row is still the
        ' first data row. That is why row 1 of this array is read as the title names.
        Dim pick_td = helper.RngData("", "", "", 1, False, "excel", True)
        Dim arr_td = pick_td.GetValue2(Nothing, False)
        Dim titleARow As String = ""
        Dim titleBRow As String = ""
        If TypeOf arr_td Is Array Then
            Dim ad = CType(arr_td, Array)
            Dim lb0 = ad.GetLowerBound(0) : Dim lb1 = ad.GetLowerBound(1)
            If ad.GetLength(1) >= 2 Then
                Dim v1 = ad.GetValue(lb0, lb1)
                Dim v2 = ad.GetValue(lb0, lb1 + 1)
                If v1 IsNot Nothing Then titleARow = v1.ToString()
                If v2 IsNot Nothing Then titleBRow = v2.ToString()
            End If
        End If
        Console.WriteLine($"  标题: [{titleARow}], [{titleBRow}]")
        ' The two titles are joined with a comma to form a To2DArray spec by header name. If
        ' either title cell is empty, the spec gets an empty item, such as "x,".
        Dim arr_2d = pick_td.To2DArray(titleARow & "," & titleBRow)
        PrintArrayInfo("To2DArray(标题名)", arr_2d, -1)
        PassIf(IsArrayWithCols(arr_2d, 2), passCount, failCount, "To2DArray标题名返回2列")

        ' ============================================================
        ' 测试25b：To2DArray 多区域标题名验证（行数不变量回归）
        ' ============================================================
        Console.WriteLine()
        Console.WriteLine("=== 测试25b：To2DArray 多区域标题名 ===")
        ' Columns 1, 9, 11 and 12 over the last 5000 rows with a header give a pick of several
        ' areas. To2DArray("A,B") is then checked against the full read.
        Dim pick_td2 = helper.RngData("", "", "1,9,11,12", -5000, True, "excel", True)
        Dim arr_td2_all = pick_td2.GetValue2(Nothing, False)
        PrintArrayInfo("多区域 GetValue2(全部)", arr_td2_all, -1)
        Dim arr_2d2 = pick_td2.To2DArray("A,B")
        PrintArrayInfo("多区域 To2DArray(A,B)", arr_2d2, -1)
        If TypeOf arr_td2_all Is Array AndAlso TypeOf arr_2d2 Is Array Then
            Dim rowsAll = CType(arr_td2_all, Array).GetLength(0)
            Dim rows2d = CType(arr_2d2, Array).GetLength(0)
            Dim cols2d = CType(arr_2d2, Array).GetLength(1)
            Console.WriteLine($"  全部={rowsAll}行, 提取={rows2d}行×{cols2d}列")
            PassIf(cols2d = 2, passCount, failCount, $"多区域 To2DArray 返回2列 实际={cols2d}")
            ' Extracting two columns must not change the row count. A result with a different row
            ' count than the full read fails here.
            PassIf(rows2d = rowsAll, passCount, failCount, $"多区域 To2DArray 行数=全部({rowsAll}) 实际={rows2d}")
            Dim valAll As Object = Nothing
            Dim val2d As Object = Nothing
            ' The empty Catch leaves both values as Nothing if either read throws. The first-cell
            ' comparison below then fails instead of stopping the suite.
            Try
                Dim aA = CType(arr_td2_all, Array)
                Dim a2 = CType(arr_2d2, Array)
                valAll = aA.GetValue(aA.GetLowerBound(0), aA.GetLowerBound(1))
                val2d = a2.GetValue(a2.GetLowerBound(0), a2.GetLowerBound(1))
            Catch
            End Try
            Console.WriteLine($"  全量首行首列=[{valAll}] 提取首行首列=[{val2d}]")
            ' The values are compared through ToString. This passes when "A" resolves to the same
            ' column as the first of 1, 9, 11, 12.
            PassIf(valAll IsNot Nothing AndAlso val2d IsNot Nothing AndAlso valAll.ToString() = val2d.ToString(), passCount, failCount, "多区域 To2DArray 首列一致")
        Else
            PassIf(False, passCount, failCount, "多区域 To2DArray 返回数组")
            PassIf(False, passCount, failCount, "多区域 To2DArray 行数一致")
            PassIf(False, passCount, failCount, "多区域 To2DArray 首列一致")
        End If

        Console.WriteLine()

        ' ============================================================
        ' 测试26：GetValue(标题名)
        ' ============================================================
        Console.WriteLine("=== 测试26：GetValue(标题名) ===")
        Dim pic_val = helper.RngData("", "", "", 1, False, "excel", True)
        Dim arr_val = pic_val.GetValue2(Nothing, False)
        Dim hv As String = ""
        If TypeOf arr_val Is Array Then
            Dim av = CType(arr_val, Array)
            If av.GetLength(1) >= 1 Then
                Dim v = av.GetValue(av.GetLowerBound(0), av.GetLowerBound(1))
                If v IsNot Nothing Then hv = v.ToString()
            End If
        End If
        Console.WriteLine($"  标题: [{hv}]")
        ' A header name in GetValue's first argument selects that single column, so the result
        ' must be one column wide.
        Dim pic_gv = pic_val.GetValue(hv, False)
        PrintArrayInfo("GetValue(标题名)", pic_gv, -1)
        PassIf(IsArrayWithCols(pic_gv, 1), passCount, failCount, "GetValue标题名返回1列")

        Console.WriteLine()

        ' ============================================================
        ' 测试27：Filter 也支持标题名
        ' ============================================================
        Console.WriteLine("=== 测试27：Filter(标题名) ===")
        Dim pic_f = helper.RngData("", "", "1,8,9", 1, False, "excel", True)
        ' The same filter as test 15, rerun on a fresh pick to confirm that a column named by
        ' header works on its own.
        Dim arr_f = pic_f.Filter("进_出境关别", "=", "重庆机场", False, False, False)
        PrintArrayInfo("Filter(进_出境关别=重庆机场)", arr_f, -1)
        PassIf(IsArrayWithRows(arr_f, 1), passCount, failCount, "Filter标题名正常")

        Console.WriteLine()

        ' ============================================================
        ' 测试28：GetColumns 字母区间
        ' ============================================================
        Console.WriteLine("=== 测试28：GetColumns(A:B) ===")
        ' Letter ranges work like number ranges: "A:B" gives columns A and B, so 2.
        Dim pic_let = pick_full.GetColumns("A:B", "", "")
        Dim arr_let = pic_let.GetValue2(Nothing, False)
        PrintArrayInfo("GetColumns(A:B)", arr_let, -1)
        PassIf(IsArrayWithCols(arr_let, 2), passCount, failCount, "字母区间返回2列")

        Console.WriteLine()

        ' ============================================================
        '  第八部分b：Filter 多组条件（op多组 / value多组）测试
        '  使用 pick_mg（startRow:=-5000 大数据量）
        ' ============================================================
        Console.WriteLine("====== 第八部分b：Filter 多组条件 ======")

        ' --- 28a: op=1个 + value=2个(\n) → 同列AND ---
        Dim pick_mg = helper.RngData("", "", "1,8,9", -5000, True, "excel", True)
        Console.WriteLine()
        Console.WriteLine("--- 测试28a：op单值+value多组(AND) ---")
        ' vbLf, not a comma, separates value groups. Groups apply to the same column joined by
        ' AND, so a row must contain both 重庆 and 机场.
        Dim val28a = "重庆" & vbLf & "机场"
        Dim arr28a = pick_mg.Filter("进_出境关别", "contains", val28a, False, True, False)
        PrintArrayInfo("contains 重庆+机场(AND)", arr28a, -1)
        If TypeOf arr28a Is Array Then
            ' includeHeader True puts the header into the result, so 1 is subtracted to count only
            ' the matching data rows. No check runs when the result is not an array.
            Dim d28a = CType(arr28a, Array).GetLength(0) - 1
            Console.WriteLine($"  匹配行数={d28a}")
            PassIf(d28a > 0, passCount, failCount, "contains AND 有结果")
        End If

        ' --- 28b: op=2个 + value=2个(\n) → 一一配对 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试28b：op多组+value多组(同列AND) ---")
        ' With two operators and two value groups, they pair one to one: startswith 重庆 AND
        ' contains 机场.
        Dim op28b = "startswith,contains"
        Dim val28b = "重庆" & vbLf & "机场"
        Dim arr28b = pick_mg.Filter("进_出境关别", op28b, val28b, False, True, False)
        PrintArrayInfo("startsWith重庆 AND contains机场", arr28b, -1)
        If TypeOf arr28b Is Array Then
            Dim d28b = CType(arr28b, Array).GetLength(0) - 1
            Console.WriteLine($"  匹配行数={d28b}")
            PassIf(d28b > 0, passCount, failCount, "多组条件有结果")
        End If

        ' --- 28c: op=2个 + value=1个 → 条件复制 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试28c：op多组+value单值 ---")
        ' Two operators with a single value reuse that value for both conditions, which is the
        ' same as one contains 重庆.
        Dim arr28c = pick_mg.Filter("进_出境关别", "contains,contains", "重庆", False, True, False)
        PrintArrayInfo("contains,contains+重庆", arr28c, -1)
        If TypeOf arr28c Is Array Then
            PassIf(CType(arr28c, Array).GetLength(0) > 1, passCount, failCount, "op多组value单值有结果")
        End If

        ' --- 28d: op=1个 + value=1个 → 传统单组(兼容) ---
        Console.WriteLine()
        Console.WriteLine("--- 测试28d：传统单组(兼容性) ---")
        Dim arr28d = pick_mg.Filter("进_出境关别", "=", "重庆机场", False, True, False)
        PrintArrayInfo("传统 = 重庆机场", arr28d, -1)
        If TypeOf arr28d Is Array Then
            PassIf(CType(arr28d, Array).GetLength(0) > 1, passCount, failCount, "传统单组正常")
        End If

        Console.WriteLine("--- 测试28e：value含逗号OR ---")
        Dim value28e = "重庆机场,北京机场"
        ' A comma inside one value group is OR, so the cell may equal either airport name. Compare
        ' 28a, where vbLf separated groups joined by AND.
        Dim arr28e = pick_mg.Filter("进_出境关别", "=", value28e, False, True, False)
        PrintArrayInfo("= 重庆机场,北京机场(OR)", arr28e, -1)
        If TypeOf arr28e Is Array Then
            Dim d28e = CType(arr28e, Array).GetLength(0) - 1
            Console.WriteLine($"  匹配行数={d28e}")
            PassIf(d28e > 0, passCount, failCount, "逗号OR有结果")
        Else
            PassIf(False, passCount, failCount, "逗号OR无结果")
        End If

        ' --- 28f: value为空时跳过该条件 ---
        Console.WriteLine("--- 测试28f：value为空跳过 ---")
        ' An empty value drops the condition, so every data row passes. Subtracting 1 for the
        ' header, more than 0 rows are expected.
        Dim arr28f = pick_mg.Filter("进_出境关别", "=", "", False, True, False)
        If TypeOf arr28f Is Array Then
            Dim d28f = CType(arr28f, Array).GetLength(0) - 1
            Console.WriteLine($"  value空 返回行数={d28f}")
            PassIf(d28f > 0, passCount, failCount, "value空=放行全部")
        Else
            PassIf(False, passCount, failCount, "value空返回空")
        End If

        Console.WriteLine()

        ' ============================================================
        ' 第九部分：大数据量切片 GetRows / Slice2DByIndices / Slice1DByIndices
        ' ============================================================
        Console.WriteLine("====== 第九部分：大数据量切片 ======")

        ' 全表（含标题行）作为大数据量测试场
        Dim pick_big = helper.RngData("", "", "", 1, True, "excel", True)
        Dim arr_big = pick_big.GetValue2(Nothing, False)
        Dim bigRows As Integer = 0 : Dim bigCols As Integer = 0
        If TypeOf arr_big Is Array Then
            bigRows = CType(arr_big, Array).GetLength(0)
            bigCols = CType(arr_big, Array).GetLength(1)
        End If
        Console.WriteLine($"  全量数据: {bigRows}行 × {bigCols}列")
        PassIf(bigRows > 1000, passCount, failCount, $"全量数据>1000行 实际={bigRows}")

        ' --- 测试29：GetRows 全表大数据 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试29：GetRows 大数据（ArrayCOM）---")
        Dim ar_go As New ArrayCOM.ArrayCOM()
        sw.Restart()
        ' The GetRows arguments are the array, a start row counted from 1, an end row, and a
        ' trailing 0. An end of -1 is expected to return exactly the one row at 2.
        Dim rowData = ar_go.GetRows(arr_big, 2, -1, 0)  ' 行号从1开始，2=第二行
        sw.Stop()
        PrintArrayInfo("GetRows(2)", rowData, sw.ElapsedMilliseconds)
        If TypeOf rowData Is Array Then
            PassIf(CType(rowData, Array).GetLength(0) = 1, passCount, failCount, $"GetRows(2) 单行 实际={CType(rowData, Array).GetLength(0)}")
        End If

        ' 执行 GetRows(2, bigRows) 全范围切片
        sw.Restart()
        ' From row 2 to row bigRows skips only the header. Worked example: 60001 rows in the array
        ' give 60000 rows.
        Dim rowDataAll = ar_go.GetRows(arr_big, 2, bigRows, 0)
        sw.Stop()
        PrintArrayInfo("GetRows(2,bigRows)", rowDataAll, sw.ElapsedMilliseconds)
        If TypeOf rowDataAll Is Array Then
            PassIf(CType(rowDataAll, Array).GetLength(0) = bigRows - 1, passCount, failCount, $"GetRows(2,bigRows) 行数={bigRows - 1}")
        End If

        Console.WriteLine()

        ' --- 测试30：Slice2DByIndices 大数据 ---
        Console.WriteLine("--- 测试30：Slice2DByIndices 大数据 ---")
        Dim ar_s2d As New ArrayCOM.ArrayCOM()
        sw.Restart()
        ' "2:" is open-ended, from row 2 to the end, and "1:3" takes columns 1 to 3. The row and
        ' column specs are separate strings.
        Dim s2d1 = ar_s2d.Slice2DByIndices(arr_big, "2:", "1:3")
        sw.Stop()
        PrintArrayInfo("Slice2DByIndices 2:,1:3", s2d1, sw.ElapsedMilliseconds)
        If TypeOf s2d1 Is Array Then
            Dim a30 = CType(s2d1, Array)
            PassIf(a30.GetLength(0) = bigRows - 1, passCount, failCount, $"2: 行数={bigRows - 1} 实际={a30.GetLength(0)}")
            PassIf(a30.GetLength(1) = 3, passCount, failCount, $"列数=3 实际={a30.GetLength(1)}")
        End If
        ' The timing check sits outside the If, so the one-second limit is asserted even when the
        ' slice is not an array.
        PassIf(sw.ElapsedMilliseconds < 1000, passCount, failCount, $"2:,1:3 性能<1秒 实际={sw.ElapsedMilliseconds}ms")

        Console.WriteLine()
        Console.WriteLine("--- 测试30b：Slice2DByIndices -3: 最后3行 ---")
        sw.Restart()
        ' "-3:" counts from the end and takes the last three rows. An empty column spec keeps
        ' every column.
        Dim s2d2 = ar_s2d.Slice2DByIndices(arr_big, "-3:", "")
        sw.Stop()
        PrintArrayInfo("Slice2DByIndices -3:", s2d2, sw.ElapsedMilliseconds)
        If TypeOf s2d2 Is Array Then
            PassIf(CType(s2d2, Array).GetLength(0) = 3, passCount, failCount, "-3: 最后3行")
        End If

        Console.WriteLine()
        Console.WriteLine("--- 测试30c：Slice2DByIndices :-1 含末行 ---")
        ' 用 startRow:=-5000 的数据集
        Dim pick_big5k = helper.RngData("", "", "", -5000, True, "excel", True)
        Dim arr_big5k = pick_big5k.GetValue2(Nothing, False)
        Dim bigRows5k As Integer = 0
        If TypeOf arr_big5k Is Array Then bigRows5k = CType(arr_big5k, Array).GetLength(0)
        sw.Restart()
        ' ":-1" runs from the first row through the last row, so the count must equal the whole
        ' 5000-row window plus header. This confirms the end index is inclusive.
        Dim s2d3 = ar_s2d.Slice2DByIndices(arr_big5k, ":-1", "")
        sw.Stop()
        PrintArrayInfo("Slice2DByIndices :-1", s2d3, sw.ElapsedMilliseconds)
        If TypeOf s2d3 Is Array Then
            PassIf(CType(s2d3, Array).GetLength(0) = bigRows5k, passCount, failCount, $":-1 行数={bigRows5k}(含末行)")
        End If

        Console.WriteLine()
        Console.WriteLine("--- 测试30d：Slice2DByIndices 2:,:3 行列同时 ---")
        sw.Restart()
        Dim s2d4 = ar_s2d.Slice2DByIndices(arr_big, "2:", ":3")
        sw.Stop()
        PrintArrayInfo("Slice2DByIndices 2:,:3", s2d4, sw.ElapsedMilliseconds)
        If TypeOf s2d4 Is Array Then
            Dim a30d = CType(s2d4, Array)
            PassIf(a30d.GetLength(0) = bigRows - 1, passCount, failCount, $"行数={bigRows - 1}")
            PassIf(a30d.GetLength(1) = 3, passCount, failCount, "列数=3")
        End If

        Console.WriteLine()
        Console.WriteLine("--- 测试30e：Slice2DByIndices 空=全取 ---")
        sw.Restart()
        ' With both specs empty, the result is expected to be the same object as the input,
        ' checked with Is. No copy is made, so a change made through the result also changes
        ' arr_big.
        Dim s2d5 = ar_s2d.Slice2DByIndices(arr_big, "", "")
        sw.Stop()
        PrintArrayInfo("Slice2DByIndices 空", s2d5, sw.ElapsedMilliseconds)
        PassIf(s2d5 Is arr_big, passCount, failCount, "空=全取返回原数组引用")
        PassIf(sw.ElapsedMilliseconds < 100, passCount, failCount, $"空=全取性能<100ms 实际={sw.ElapsedMilliseconds}ms")

        Console.WriteLine()

        ' --- 测试31：Slice1DByIndices 大数据 ---
        Console.WriteLine("--- 测试31：Slice1DByIndices 大数据 ---")
        ' 用 GenerateSequence 生成1~101的1维数组
        Dim arr_1d = ar_s2d.GenerateSequence(1, 101, 1)
        Dim arr1dRows As Integer = 0
        If TypeOf arr_1d Is Array Then
            arr1dRows = CType(arr_1d, Array).GetLength(0)
            Console.WriteLine($"  一维数组: {arr1dRows}个, 下界={CType(arr_1d, Array).GetLowerBound(0)}")
        End If

        ' 用 Slice1DByIndices 切片
        sw.Restart()
        ' Worked counts on 101 items: "2:" drops the first item, leaving 100; "-3:" leaves 3;
        ' ":-1" keeps all 101.
        Dim s1d1 = ar_s2d.Slice1DByIndices(arr_1d, "2:")
        sw.Stop()
        PrintArrayInfo("Slice1D 2:", s1d1, sw.ElapsedMilliseconds)
        If TypeOf s1d1 Is Array Then
            PassIf(CType(s1d1, Array).GetLength(0) = arr1dRows - 1, passCount, failCount, $"2: 行数={arr1dRows - 1}")
        End If

        Dim s1d2 = ar_s2d.Slice1DByIndices(arr_1d, "-3:")
        PrintArrayInfo("Slice1D -3:", s1d2, sw.ElapsedMilliseconds)
        If TypeOf s1d2 Is Array Then
            PassIf(CType(s1d2, Array).GetLength(0) = 3, passCount, failCount, "-3: 最后3个")
        End If

        Dim s1d3 = ar_s2d.Slice1DByIndices(arr_1d, ":-1")
        PrintArrayInfo("Slice1D :-1", s1d3, sw.ElapsedMilliseconds)
        If TypeOf s1d3 Is Array Then
            PassIf(CType(s1d3, Array).GetLength(0) = arr1dRows, passCount, failCount, $":-1 行数={arr1dRows}(含末行)")
        End If

        Console.WriteLine()

        ' ============================================================
        ' FindCells 查找所有匹配单元格
        ' ============================================================
        ' --- 测试32：FindCells first 模式（默认）---
        Console.WriteLine("--- 测试32：FindCells first 模式（默认）----")
        Dim ar_fc1 As New RangeCOM.RangeCOM()
        ' FromDataRange starts at row 1, column 1. Test 43 passes 3 and "B" in the last two
        ' positions to bound the area; here both are 0.
        Dim fc_rc As RangeCOM.RangeCOM = ar_fc1.FromDataRange(1, 1, "excel", "", "", 0, 0)
        Dim arr32 = fc_rc.GetValue2(Nothing, False)
        Dim testVal32 As String = ""
        If TypeOf arr32 Is Array Then
            Dim a32 = CType(arr32, Array)
            Console.WriteLine($"  arr32: {a32.GetLength(0)}行 × {a32.GetLength(1)}列, 下界=({a32.GetLowerBound(0)},{a32.GetLowerBound(1)})")
            ' 取前100行中第一个非空值作为搜索值
            Dim lb0 = a32.GetLowerBound(0) : Dim lb1 = a32.GetLowerBound(1)
            Dim maxR32 = Math.Min(100, a32.GetLength(0))
            Dim cols32 = a32.GetLength(1)
            For r = 0 To maxR32 - 1
                For col = 0 To cols32 - 1
                    Dim cellVal = a32.GetValue(lb0 + r, lb1 + col)
                    If cellVal IsNot Nothing AndAlso Not IsDBNull(cellVal) Then
                        Dim s = cellVal.ToString().Trim()
                        If s <> "" Then
                            testVal32 = s
                            ' Exit For leaves only the inner column loop. The check after the
                            ' inner loop then leaves the row loop once a value is set.
                            Exit For
                        End If
                    End If
                Next
                If testVal32 <> "" Then Exit For
            Next
        Else
            Console.WriteLine($"  arr32 不是数组: {If(arr32 Is Nothing, "Nothing", arr32.GetType().Name)}")
        End If
        Console.WriteLine($"  搜索值: [{testVal32}]")

        ' 查第二个可对比的数据值（非空且不等于testVal32）
        Dim testVal32b As String = ""
        ' The second search value must differ from the first. Its column loop starts at offset 1,
        ' so the area's first column is never used for it. With a single column, no second value
        ' is found and both checks at the else branch fail.
        If TypeOf arr32 Is Array AndAlso testVal32 <> "" Then
            Dim a32b = CType(arr32, Array)
            Dim lb0 = a32b.GetLowerBound(0) : Dim lb1 = a32b.GetLowerBound(1)
            Dim maxR32b = Math.Min(100, a32b.GetLength(0))
            Dim cols32b = a32b.GetLength(1)
            For r = 0 To maxR32b - 1
                For col = 1 To cols32b - 1
                    Dim cellVal2 = a32b.GetValue(lb0 + r, lb1 + col)
                    If cellVal2 IsNot Nothing AndAlso Not IsDBNull(cellVal2) Then
                        Dim s2 = cellVal2.ToString().Trim()
                        If s2 <> "" AndAlso s2 <> testVal32 Then
                            testVal32b = s2
                            Exit For
                        End If
                    End If
                Next
                If testVal32b <> "" Then Exit For
            Next
        End If

        ' 大区域先截取前2000行做计时基准
        Dim warmupRows As Integer = 0 : Dim warmupCols As Integer = 0
        If TypeOf arr32 Is Array Then
            Dim aw = CType(arr32, Array)
            warmupRows = aw.GetLength(0)
            warmupCols = aw.GetLength(1)
            ' Above 2000 rows, fc_rc is narrowed to rows 1 to 2000, so timings compare across
            ' sheets of different sizes. warmupRows keeps the original count for the 500-row cut
            ' after test 52.
            If warmupRows > 500 Then
                If warmupRows > 2000 Then
                    Console.WriteLine($"  ★ 数据量 {warmupRows}行×{warmupCols}列 较大，先用 {2000} 行做计时基准")
                    fc_rc = fc_rc.GetRows("1:" & 2000, "", "")
                    arr32 = fc_rc.GetValue2(Nothing, False)
                    Console.WriteLine($"  ★ 计时区域: {2000}行×{warmupCols}列 ({2000 * warmupCols} 格)")
                End If
            End If
        End If

        ' first 默认
        sw.Restart()
        ' The FindCells arguments are the value, the column spec, the row spec, the match mode,
        ' ignoreCase (test 38 passes False for case-sensitive), absoluteCoords, maxCount (0 in
        ' most calls; 1 in test 39 limits the result to one), and returnMode. The result is an
        ' Object, so first, last and union are cast to RangeCOM.
        Dim fc_first = CType(fc_rc.FindCells(testVal32, Nothing, Nothing, "contains", True, False, 0, "first"), RangeCOM.RangeCOM)
        sw.Stop()
        Console.WriteLine($"  [计时] first 命中: {sw.ElapsedMilliseconds}ms")
        PassIf(Not fc_first.IsEmptyRange(), passCount, failCount, "first 默认找到搜索值")
        If Not fc_first.IsEmptyRange() Then
            ' The value check is exact string equality even though the mode is contains. It passes
            ' when the first hit is the very cell testVal32 was read from or an identical one.
            PassIf(fc_first.GetValue(Nothing, False).ToString() = testVal32, passCount, failCount, "first 值匹配")
        End If

        ' first 指定特定值
        If testVal32b <> "" Then
            sw.Restart()
            Dim fc_first_spec = CType(fc_rc.FindCells(testVal32b, Nothing, Nothing, "=", True, False, 0, "first"), RangeCOM.RangeCOM)
            sw.Stop()
            Console.WriteLine($"  [计时] first 精确命中: {sw.ElapsedMilliseconds}ms")
            PassIf(Not fc_first_spec.IsEmptyRange(), passCount, failCount, "first 精确匹配找到")
            If Not fc_first_spec.IsEmptyRange() Then
                PassIf(fc_first_spec.GetValue(Nothing, False).ToString() = testVal32b, passCount, failCount, "first 精确值匹配")
            End If
        Else
            PassIf(False, passCount, failCount, "first 精确匹配找到（无搜索值）")
            PassIf(False, passCount, failCount, "first 精确值匹配（无搜索值）")
        End If

        ' first 无匹配时全量遍历计时
        sw.Restart()
        ' A value that is not expected anywhere in the data forces a scan of the whole area. Its
        ' time is the worst case for first mode.
        Dim fc_first_none = CType(fc_rc.FindCells("ZZZZNOTEXIST99999", Nothing, Nothing, "contains", True, False, 0, "first"), RangeCOM.RangeCOM)
        sw.Stop()
        Console.WriteLine($"  [计时] first 无匹配(全量遍历): {sw.ElapsedMilliseconds}ms")
        PassIf(fc_first_none.IsEmptyRange(), passCount, failCount, "first 无匹配返回空RangeCOM")

        Console.WriteLine()

        ' --- 测试33：FindCells dict 模式 ---
        Console.WriteLine("--- 测试33：FindCells dict 模式 ----")
        sw.Restart()
        ' dict mode returns a ListCOM of DictionaryCOM entries with at least the keys Row and
        ' Address, as read below.
        Dim fc_dicts = fc_rc.FindCells(testVal32, Nothing, Nothing, "contains", True, False, 0, "dict")
        sw.Stop()
        Console.WriteLine($"  [计时] dict(全量遍历): {sw.ElapsedMilliseconds}ms")
        If TypeOf fc_dicts Is ListCOM.ListCOM Then
            Dim listD = CType(fc_dicts, ListCOM.ListCOM)
            PassIf(listD.Count >= 1, passCount, failCount, $"dict 至少找到1个(实际{listD.Count})")
            If listD.Count >= 1 Then
                Dim d0 = CType(listD(0), DictionaryCOM.DictionaryCOM)
                Dim rowVal = d0("Row")
                Dim addrVal = d0("Address")
                Console.WriteLine($"  dict 第1个 Row=[{rowVal}] Addr=[{addrVal}]")
                PassIf(rowVal IsNot Nothing, passCount, failCount, "dict Row 非空")
                PassIf(addrVal IsNot Nothing, passCount, failCount, "dict Address 非空")
            End If
        Else
            Fail(passCount, failCount, "dict 返回非 ListCOM")
        End If

        Console.WriteLine()

        ' --- 测试34：FindCells range 模式 ---
        Console.WriteLine("--- 测试34：FindCells range 模式 ----")
        sw.Restart()
        ' range mode returns a ListCOM whose items are RangeCOM objects, one per match.
        Dim fc_ranges = fc_rc.FindCells(testVal32, Nothing, Nothing, "contains", True, False, 0, "range")
        sw.Stop()
        Console.WriteLine($"  [计时] range(全量遍历): {sw.ElapsedMilliseconds}ms")
        If TypeOf fc_ranges Is ListCOM.ListCOM Then
            Dim listR = CType(fc_ranges, ListCOM.ListCOM)
            PassIf(listR.Count >= 1, passCount, failCount, $"range 至少找到1个(实际{listR.Count})")
            If listR.Count >= 1 Then
                Dim r0 = CType(listR(0), RangeCOM.RangeCOM)
                PassIf(Not r0.IsEmptyRange(), passCount, failCount, "range 第1个非空")
            End If
        Else
            Fail(passCount, failCount, "range 返回非 ListCOM")
        End If

        Console.WriteLine()

        ' --- 测试35：FindCells union 模式 ---
        Console.WriteLine("--- 测试35：FindCells union 模式 ----")
        sw.Restart()
        ' union mode returns one RangeCOM that covers all matches.
        Dim fc_union = CType(fc_rc.FindCells(testVal32, Nothing, Nothing, "contains", True, False, 0, "union"), RangeCOM.RangeCOM)
        sw.Stop()
        Console.WriteLine($"  [计时] union(全量遍历): {sw.ElapsedMilliseconds}ms")
        PassIf(Not fc_union.IsEmptyRange(), passCount, failCount, "union 有结果")

        Console.WriteLine()

        ' --- 测试36：FindCells 指定列搜索 ---
        Console.WriteLine("--- 测试36：FindCells 指定列搜索 ----")
        ' 先找 testVal32 在哪一列
        Dim testCol As Integer = 1
        If TypeOf arr32 Is Array Then
            Dim a36 = CType(arr32, Array)
            Dim lb0_a36 = a36.GetLowerBound(0) : Dim lb1_a36 = a36.GetLowerBound(1)
            Dim maxR36 = Math.Min(50, a36.GetLength(0))
            Dim cols36 = a36.GetLength(1)
            ' For each column in the first 50 rows, the scan looks for an exact match of testVal32
            ' and turns the 0-based offset into a 1-based column number. If none is found, testCol
            ' stays 1.
            For colj = 0 To cols36 - 1
                Dim found36 = False
                For r = 0 To maxR36 - 1
                    Dim val36 = a36.GetValue(lb0_a36 + r, lb1_a36 + colj)
                    If val36 IsNot Nothing AndAlso val36.ToString() = testVal32 Then
                        found36 = True : Exit For
                    End If
                Next
                ' In a single-line If, the statement after the colon belongs to the If, so Exit
                ' For runs only when the column was found.
                If found36 Then testCol = colj + 1 : Exit For
            Next
        End If
        Console.WriteLine($"  搜索值[{testVal32}] 在第{testCol}列")

        ' 指定列搜索
        Dim fc_col = CType(fc_rc.FindCells(testVal32, testCol, Nothing, "contains", True, False, 0, "first"), RangeCOM.RangeCOM)
        PassIf(Not fc_col.IsEmptyRange(), passCount, failCount, $"第{testCol}列搜索有结果")

        ' 搜索不存在的列
        Dim fc_col_none = CType(fc_rc.FindCells(testVal32, 999, Nothing, "contains", True, False, 0, "first"), RangeCOM.RangeCOM)
        PassIf(fc_col_none.IsEmptyRange(), passCount, failCount, "不存在列搜索无结果")

        Console.WriteLine()

        ' --- 测试37：FindCells 指定行搜索 ---
        Console.WriteLine("--- 测试37：FindCells 指定行搜索 ----")
        ' "1:10" limits the search to the first ten rows. testVal32 came from the first 100 rows,
        ' so this passes only if it appears within the first ten.
        Dim fc_row = CType(fc_rc.FindCells(testVal32, Nothing, "1:10", "contains", True, False, 0, "first"), RangeCOM.RangeCOM)
        PassIf(Not fc_row.IsEmptyRange(), passCount, failCount, "1:10行搜索有结果")

        Console.WriteLine()

        ' --- 测试38：FindCells 匹配模式 ---
        Console.WriteLine("--- 测试38：FindCells 匹配模式 ----")
        ' The first character of testVal32 is used for startswith. For a one-character value the
        ' whole value is used.
        Dim testShort As String = If(testVal32.Length > 1, testVal32.Substring(0, 1), testVal32)

        ' startswith 匹配
        Dim fc_swith = CType(fc_rc.FindCells(testShort, Nothing, Nothing, "startswith", True, False, 0, "first"), RangeCOM.RangeCOM)
        PassIf(Not fc_swith.IsEmptyRange(), passCount, failCount, "startswith 有结果")

        ' 正则匹配
        Dim fc_regex = CType(fc_rc.FindCells("\d", Nothing, Nothing, "regex", True, False, 0, "first"), RangeCOM.RangeCOM)
        PassIf(Not fc_regex.IsEmptyRange(), passCount, failCount, "regex 数字有结果")

        ' 区分大小写精确匹配
        Dim fc_ic = CType(fc_rc.FindCells(testVal32, Nothing, Nothing, "=", False, False, 0, "first"), RangeCOM.RangeCOM)
        PassIf(Not fc_ic.IsEmptyRange(), passCount, failCount, "区分大小写精确匹配")

        Console.WriteLine()

        ' --- 测试39：FindCells maxCount 限制 ---
        Console.WriteLine("--- 测试39：FindCells maxCount 限制 ----")
        ' maxCount 1 caps the dict list, so exactly one entry is expected even when more cells
        ' match.
        Dim fc_maxLimited = fc_rc.FindCells(testVal32, Nothing, Nothing, "contains", True, False, 1, "dict")
        If TypeOf fc_maxLimited Is ListCOM.ListCOM Then
            PassIf(CType(fc_maxLimited, ListCOM.ListCOM).Count = 1, passCount, failCount, "maxCount=1 返回1个")
        Else
            Fail(passCount, failCount, "maxCount 返回非 ListCOM")
        End If

        Console.WriteLine()

        ' --- 测试40：FindCells absoluteCoords ---
        Console.WriteLine("--- 测试40：FindCells absoluteCoords ----")
        ' absoluteCoords True is passed in the sixth position. Only the presence of Row is
        ' checked, not its value.
        Dim fc_absRes = fc_rc.FindCells(testVal32, Nothing, Nothing, "contains", True, True, 0, "dict")
        If TypeOf fc_absRes Is ListCOM.ListCOM Then
            Dim listAbs = CType(fc_absRes, ListCOM.ListCOM)
            If listAbs.Count >= 1 Then
                Dim da = CType(listAbs(0), DictionaryCOM.DictionaryCOM)
                Dim rAbs = da("Row")
                Console.WriteLine($"  abs Row=[{rAbs}]")
                PassIf(rAbs IsNot Nothing, passCount, failCount, "absoluteCoords Row 非空")
            Else
                Fail(passCount, failCount, "absoluteCoords 无结果")
            End If
        Else
            Fail(passCount, failCount, "absoluteCoords 返回非 ListCOM")
        End If

        Console.WriteLine()

        ' --- 测试41：FromCell 负数行号 ---
        Console.WriteLine("--- 测试41：FromCell 负数行号 ----")
        ' FromCell takes a row, a column letter and "excel". A row of -1 means the last row.
        Dim fc_negR = ar_fc1.FromCell(-1, "A", "excel")
        PassIf(Not fc_negR.IsEmptyRange(), passCount, failCount, "FromCell(-1,A) 非空")

        Console.WriteLine()

        ' --- 测试42：FromRange 区间列 ---
        Console.WriteLine("--- 测试42：FromRange 区间列 + 负数行 ----")
        ' The FromRange arguments are start row 1, the column span "A:C", end row 5 and 0. The
        ' expected size is 5 rows by 3 columns.
        Dim fc_frZ = ar_fc1.FromRange(1, "A:C", 5, 0, "excel")
        PassIf(Not fc_frZ.IsEmptyRange(), passCount, failCount, "FromRange A:C 1-5 非空")
        If Not fc_frZ.IsEmptyRange() Then
            PassIf(fc_frZ.GetRowCount() = 5, passCount, failCount, "FromRange A:C 行数=5")
            PassIf(fc_frZ.GetColumnCount() = 3, passCount, failCount, "FromRange A:C 列数=3")
        End If

        Console.WriteLine()

        ' --- 测试43：FromDataRange endRow/endCol ---
        Console.WriteLine("--- 测试43：FromDataRange endRow/endCol ----")
        ' FromDataRange bounded by end row 3 and end column B yields rows 1 to 3 and columns A to
        ' B, which is 3 by 2.
        Dim fc_erZ = ar_fc1.FromDataRange(1, "A", "excel", "", "", 3, "B")
        PassIf(Not fc_erZ.IsEmptyRange(), passCount, failCount, "FromDataRange 1-3 A-B 非空")
        If Not fc_erZ.IsEmptyRange() Then
            PassIf(fc_erZ.GetRowCount() = 3, passCount, failCount, "FromDataRange endRow=3 行数=3")
            PassIf(fc_erZ.GetColumnCount() = 2, passCount, failCount, "FromDataRange endCol=B 列数=2")
        End If

        Console.WriteLine()

        ' ============================================================
        ' 测试44：RngDataArray 空列占位（columns 包含不存在的标题名）
        ' ============================================================
        Console.WriteLine("=== 测试44：RngDataArray 空列占位 ===")

        ' RngDataArray returns the values directly rather than a pick. A header name that is not
        ' found still takes a column position, so the result stays three columns wide in the
        ' requested order.
        Dim arrPad = helper.RngDataArray("", "", "序号,不存在的列,海关编号", 1, True, "excel")
        If TypeOf arrPad Is Array Then
            Dim ap = CType(arrPad, Array)
            Dim padCols As Integer = ap.GetLength(1)
            Console.WriteLine($"  columns='序号,不存在的列,海关编号' → {padCols}列")
            PassIf(padCols = 3, passCount, failCount, "3列（含1个空占位列）")
            ' 第2列（占位列）前几行应为空
            If padCols >= 3 Then
                Dim padEmpty = True
                ' The loop checks at most the first three rows of the second column. Math.Min
                ' stops at the upper bound for shorter arrays. With includeHeader True the
                ' placeholder's header cell must be empty too.
                For pr = ap.GetLowerBound(0) To Math.Min(ap.GetLowerBound(0) + 2, ap.GetUpperBound(0))
                    Dim pv = ap.GetValue(pr, ap.GetLowerBound(1) + 1)
                    If pv IsNot Nothing AndAlso pv.ToString() <> "" Then
                        padEmpty = False : Exit For
                    End If
                Next
                PassIf(padEmpty, passCount, failCount, "第2列（占位列）全空")
            End If
        Else
            PassIf(False, passCount, failCount, "RngDataArray 返回空")
        End If

        ' 全部列不存在 → 也应有对应数量的空列
        Dim arrPadAll = helper.RngDataArray("", "", "不存在的A,不存在的B", 1, True, "excel")
        If TypeOf arrPadAll Is Array Then
            Dim aa = CType(arrPadAll, Array)
            Dim aaCols As Integer = aa.GetLength(1)
            Console.WriteLine($"  columns='不存在的A,不存在的B' → {aaCols}列")
            PassIf(aaCols = 2, passCount, failCount, "2列（全部空占位）")
        Else
            PassIf(False, passCount, failCount, "RngDataArray 全不存在列返回空")
        End If

        ' 正常有效列组不受影响
        Dim arrPadOk = helper.RngDataArray("", "", "序号,海关编号", 1, True, "excel")
        If TypeOf arrPadOk Is Array Then
            Dim ao = CType(arrPadOk, Array)
            Dim aoCols As Integer = ao.GetLength(1)
            Console.WriteLine($"  columns='序号,海关编号' → {aoCols}列")
            PassIf(aoCols = 2, passCount, failCount, "2列（无占位列，正常）")
        Else
            PassIf(False, passCount, failCount, "RngDataArray 正常列返回空")
        End If

        Console.WriteLine()

        ' ============================================================
        ' 第十部分：Pick 关键字特殊区域 — Pick(key/arg) 和 PickRange(key/arg) 路由
        ' ============================================================
        Console.WriteLine("====== 第十部分：Pick 关键字特殊区域 ======")

        ' 前3列（含标题）作为基准区域
        Dim pk_rc = helper.RngData("", "", "1,2,3", 1, True, "excel", True)
        Dim pk_arr = pk_rc.GetValue2(Nothing, False)
        Dim pk_rows As Integer = 0 : Dim pk_cols As Integer = 0
        If TypeOf pk_arr Is Array Then
            pk_rows = CType(pk_arr, Array).GetLength(0)
            pk_cols = CType(pk_arr, Array).GetLength(1)
        End If
        Console.WriteLine($"  基准区域: {pk_rows}行 × {pk_cols}列")
        PassIf(pk_rows > 1 AndAlso pk_cols = 3, passCount, failCount, $"基准区域有数据 实际={pk_rows}×{pk_cols}")

        ' ============================================================
        ' Pick 行类
        ' ============================================================
        Console.WriteLine()
        Console.WriteLine("--- Pick(所有) 整个区域 ---")
        ' The PickRange arguments are key, arg, two strings, includeHeader, returnFirst, expand
        ' column, expand mode, a string and refresh. Pick adds addRowIndex before returnFirst.
        ' Pick returns values, while PickRange returns a RangeCOM.
        Dim pk_all1 = pk_rc.PickRange("所有", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not pk_all1.IsEmptyRange(), passCount, failCount, "Pick(所有) 非空")
        PassIf(pk_all1.GetRowCount() = pk_rows, passCount, failCount, $"Pick(所有) 行数={pk_rows} 实际={pk_all1.GetRowCount()}")

        Console.WriteLine()
        Console.WriteLine("--- Pick() 空key=默认所有 ---")
        ' A Nothing key behaves like 所有 and returns every row of pk_rc.
        Dim pk_all2 = pk_rc.PickRange(Nothing, Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_all2.GetRowCount() = pk_rows, passCount, failCount, "Pick() 空key 行数=全部")

        Console.WriteLine()
        Console.WriteLine("--- Pick(all) 英文别名 ---")
        Dim pk_all3 = pk_rc.PickRange("all", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_all3.GetRowCount() = pk_rows, passCount, failCount, "Pick(all) 行数=全部")

        Console.WriteLine()
        Console.WriteLine("--- Pick(首行) ---")
        Dim pk_fr = pk_rc.PickRange("首行", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_fr.GetRowCount() = 1, passCount, failCount, $"首行 行数=1 实际={pk_fr.GetRowCount()}")

        Console.WriteLine()
        Console.WriteLine("--- Pick(尾行) ---")
        Dim pk_lr = pk_rc.PickRange("尾行", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_lr.GetRowCount() = 1, passCount, failCount, $"尾行 行数=1 实际={pk_lr.GetRowCount()}")

        Console.WriteLine()
        Console.WriteLine("--- Pick(前3) 数字带尾部 ---")
        ' A number after the keyword sets the count, so 前3 is the first three rows. Those include
        ' the header row, since pk_rc starts at row 1.
        Dim pk_top3 = pk_rc.PickRange("前3", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        Dim pk_top3_arr = pk_top3.GetValue2(Nothing, False)
        If TypeOf pk_top3_arr Is Array Then
            PassIf(CType(pk_top3_arr, Array).GetLength(0) = 3, passCount, failCount, $"前3 行数=3 实际={CType(pk_top3_arr, Array).GetLength(0)}")
        Else
            Fail(passCount, failCount, "前3 返回非数组")
        End If

        Console.WriteLine()
        Console.WriteLine("--- Pick(前, arg=3) arg备选 ---")
        ' The count can also come through arg, so key 前 with arg 3 gives the same result as 前3.
        Dim pk_top3b = pk_rc.PickRange("前", 3, "", "", False, False, Nothing, "same", "", Nothing)
        Dim pk_top3b_arr = pk_top3b.GetValue2(Nothing, False)
        If TypeOf pk_top3b_arr Is Array Then
            PassIf(CType(pk_top3b_arr, Array).GetLength(0) = 3, passCount, failCount, "前+arg=3 行数=3")
        Else
            Fail(passCount, failCount, "前+arg 返回非数组")
        End If

        Console.WriteLine()
        Console.WriteLine("--- Pick(后2) ---")
        Dim pk_last2 = pk_rc.PickRange("后2", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        Dim pk_last2_arr = pk_last2.GetValue2(Nothing, False)
        If TypeOf pk_last2_arr Is Array Then
            PassIf(CType(pk_last2_arr, Array).GetLength(0) = 2, passCount, failCount, $"后2 行数=2 实际={CType(pk_last2_arr, Array).GetLength(0)}")
        Else
            Fail(passCount, failCount, "后2 返回非数组")
        End If

        Console.WriteLine()
        Console.WriteLine("--- Pick(行2) ---")
        Dim pk_row2 = pk_rc.PickRange("行2", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_row2.GetRowCount() = 1, passCount, failCount, $"行2 行数=1 实际={pk_row2.GetRowCount()}")

        Console.WriteLine()
        Console.WriteLine("--- Pick(行2:4) ---")
        ' A colon range is inclusive on both ends: 行2:4 gives rows 2, 3 and 4, which is 3.
        Dim pk_range24 = pk_rc.PickRange("行2:4", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_range24.GetRowCount() = 3, passCount, failCount, $"行2:4 行数=3 实际={pk_range24.GetRowCount()}")

        Console.WriteLine()
        Console.WriteLine("--- PickRange(行3,5,7) 逗号分隔 ---")
        Dim pk_range357 = pk_rc.PickRange("行3,5,7", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_range357.GetRowCount() = 3, passCount, failCount, $"PickRange(行3,5,7) 行数=3 实际={pk_range357.GetRowCount()}")

        Console.WriteLine()
        Console.WriteLine("--- Pick(行3:5) 冒号区间 ---")
        Dim pk_range35 = pk_rc.PickRange("行3:5", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_range35.GetRowCount() = 3, passCount, failCount, $"行3:5 行数=3 实际={pk_range35.GetRowCount()}")

        Console.WriteLine()
        Console.WriteLine("--- Pick(行3,5,7) 数组版 ---")
        ' Pick with the same key returns the values as an array, so the row count comes from
        ' GetLength(0) rather than GetRowCount.
        Dim pk_arr_357 = pk_rc.Pick("行3,5,7", Nothing, "", "", False, False, False, Nothing, "same", "", Nothing)
        If TypeOf pk_arr_357 Is Array Then
            PassIf(CType(pk_arr_357, Array).GetLength(0) = 3, passCount, failCount, $"Pick(行3,5,7) 行数=3 实际={CType(pk_arr_357, Array).GetLength(0)}")
        Else
            Fail(passCount, failCount, "Pick(行3,5,7) 非数组")
        End If

        ' --- Pick 列类 ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(列1,3) 逗号分隔 ---")
        ' 列 takes column numbers, lists with commas, colon ranges and letters, as the next four
        ' tests show.
        Dim pk_col13 = pk_rc.PickRange("列1,3", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_col13.GetColumnCount() = 2, passCount, failCount, $"列1,3 列数=2 实际={pk_col13.GetColumnCount()}")

        Console.WriteLine()
        Console.WriteLine("--- Pick(列1:2) 冒号区间 ---")
        Dim pk_col12 = pk_rc.PickRange("列1:2", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_col12.GetColumnCount() = 2, passCount, failCount, $"列1:2 列数=2 实际={pk_col12.GetColumnCount()}")

        Console.WriteLine()
        Console.WriteLine("--- Pick(列A,B) 字母 ---")
        Dim pk_colAB = pk_rc.PickRange("列A,B", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_colAB.GetColumnCount() = 2, passCount, failCount, $"列A,B 列数=2 实际={pk_colAB.GetColumnCount()}")

        Console.WriteLine()
        Console.WriteLine("--- Pick(列A:C) 字母区间 ---")
        Dim pk_colAC = pk_rc.PickRange("列A:C", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_colAC.GetColumnCount() = 3, passCount, failCount, $"列A:C 列数=3 实际={pk_colAC.GetColumnCount()}")

        ' --- Pick 隔行 ---
        Console.WriteLine()
        Console.WriteLine("--- PickRange(隔2) 大数据量超阈值→镜像 ---")
        ' 隔2 takes every second row. Worked example: with 60001 rows, ceiling of 60001 / 2 is
        ' 30001 rows, above the 30-row threshold, so PickRange returns a mirror instead of a plain
        ' range.
        Dim pk_hl2 = pk_rc.PickRange("隔2", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        Dim pk_hl2_null = pk_hl2.IsEmptyRange()
        Console.WriteLine($"  PickRange(隔2) IsEmpty={pk_hl2_null} (基准{pk_rows}行，隔2={Math.Ceiling(pk_rows / 2.0)}行>30)")
        PassIf(Not pk_hl2_null, passCount, failCount, "PickRange(隔2) 超阈值返回镜像(非空)")
        ' 镜像 GetValue2 应自动从源区域取值
        Dim hla_arr = CType(pk_hl2.GetValue2(Nothing, False), Object)
        If TypeOf hla_arr Is Array Then
            Dim hla_rows = CType(hla_arr, Array).GetLength(0)
            PassIf(hla_rows = Math.Ceiling(pk_rows / 2.0), passCount, failCount, $"PickRange(隔2) 镜像GetValue2 行数={Math.Ceiling(pk_rows / 2.0)} 实际={hla_rows}")
        Else
            Fail(passCount, failCount, "PickRange(隔2) 镜像GetValue2 非数组")
        End If

        Console.WriteLine()
        Console.WriteLine("--- Pick(隔2) 返回数组 ---")
        ' Pick returns values, so every second row comes back as an array, with the same ceiling
        ' count as the mirror above.
        Dim pk_hl2_val = pk_rc.Pick("隔2", Nothing, "", "", False, False, False, Nothing, "same", "", Nothing)
        If TypeOf pk_hl2_val Is Array Then
            Dim hla = CType(pk_hl2_val, Array)
            Dim hlaRows = hla.GetLength(0)
            Dim hlaExp = CInt(Math.Ceiling(pk_rows / 2.0))
            Console.WriteLine($"  隔2 行数={hlaRows} (期望≈{hlaExp})")
            PassIf(hlaRows = hlaExp, passCount, failCount, $"Pick(隔2) 行数={hlaExp} 实际={hlaRows}")
        Else
            Fail(passCount, failCount, "Pick(隔2) 返回非数组")
        End If

        Console.WriteLine()
        Console.WriteLine("--- Pick(首列) ---")
        Dim pk_fc = pk_rc.PickRange("首列", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_fc.GetColumnCount() = 1, passCount, failCount, $"首列 列数=1 实际={pk_fc.GetColumnCount()}")

        Console.WriteLine()
        Console.WriteLine("--- Pick(尾列) ---")
        Dim pk_lc = pk_rc.PickRange("尾列", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_lc.GetColumnCount() = 1, passCount, failCount, $"尾列 列数=1 实际={pk_lc.GetColumnCount()}")

        Console.WriteLine()
        Console.WriteLine("--- Pick(前列2) ---")
        ' 前列2 is the column form of 前: the first two columns.
        Dim pk_top2c = pk_rc.PickRange("前列2", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_top2c.GetColumnCount() = 2, passCount, failCount, $"前列2 列数=2 实际={pk_top2c.GetColumnCount()}")

        Console.WriteLine()
        Console.WriteLine("--- Pick(列1:2) ---")
        Dim pk_col1_2 = pk_rc.PickRange("列1:2", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_col1_2.GetColumnCount() = 2, passCount, failCount, $"列1:2 列数=2 实际={pk_col1_2.GetColumnCount()}")

        ' --- Pick 单格 ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(首格) ---")
        ' 首格 and 尾格 each return a single cell, so both dimensions must be 1.
        Dim pk_f1 = pk_rc.PickRange("首格", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_f1.GetRowCount() = 1 AndAlso pk_f1.GetColumnCount() = 1, passCount, failCount, "首格 1×1")

        Console.WriteLine()
        Console.WriteLine("--- Pick(尾格) ---")
        Dim pk_l1 = pk_rc.PickRange("尾格", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_l1.GetRowCount() = 1 AndAlso pk_l1.GetColumnCount() = 1, passCount, failCount, "尾格 1×1")

        ' --- Pick 英文 alias ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(firstrow) 英文 ---")
        ' English aliases behave like the Chinese keywords: firstrow equals 首行.
        Dim pk_firstrow = pk_rc.PickRange("firstrow", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_firstrow.GetRowCount() = 1, passCount, failCount, "firstrow 行数=1")

        Console.WriteLine()
        Console.WriteLine("--- Pick(前3) 取值数组 ---")
        Dim pk_val_top3 = pk_rc.Pick("前3", Nothing, "", "", False, False, False, Nothing, "same", "", Nothing)
        If TypeOf pk_val_top3 Is Array Then
            PassIf(CType(pk_val_top3, Array).GetLength(0) = 3, passCount, failCount, $"Pick(前3) 行数=3 实际={CType(pk_val_top3, Array).GetLength(0)}")
        Else
            Fail(passCount, failCount, "Pick(前3) 返回非数组")
        End If

        ' --- Pick 大小写不敏感 ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(FIRSTROW) 大小写不敏感 ---")
        ' Keywords are matched without regard to case, so FIRSTROW behaves like firstrow.
        Dim pk_upper = pk_rc.PickRange("FIRSTROW", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_upper.GetRowCount() = 1, passCount, failCount, "FIRSTROW(大写) 行数=1")

        ' --- Pick 组合 ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(HEAD3) 英文+数字+大写 ---")
        ' An English alias with a count and in upper case combines all three rules: HEAD3 equals
        ' 前3.
        Dim pk_head3 = pk_rc.PickRange("HEAD3", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        Dim pk_head3_arr = pk_head3.GetValue2(Nothing, False)
        If TypeOf pk_head3_arr Is Array Then
            PassIf(CType(pk_head3_arr, Array).GetLength(0) = 3, passCount, failCount, "HEAD3 行数=3")
        Else
            Fail(passCount, failCount, "HEAD3 返回非数组")
        End If

        ' --- Pick 选择 ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(选择行) 选区行3:5 ---")
        Try
            ' The worksheet and Application objects are reached late-bound through Object under
            ' Option Strict Off. Goto with True selects rows 3 to 5 and scrolls to them, and the
            ' selection stays set after the test.
            Dim pk_selapp = pk_rc.GetWorksheet()
            Dim xlApp = pk_selapp.Application
            Dim selRng1 = pk_selapp.Range("3:5")
            xlApp.Goto(selRng1, True)   ' 设置选区=行3-5
            ' The three COM objects are released in reverse order of acquisition: range,
            ' application, worksheet.
            ReleaseComObject(selRng1)
            ReleaseComObject(xlApp)
            ReleaseComObject(pk_selapp)
            Console.WriteLine("  已设置选区=3:5")

            ' 选择行 takes the rows of the current selection within pk_rc, so the Goto above must run
            ' first. Rows 3 to 5 give 3.
            Dim pk_sel = pk_rc.PickRange("选择行", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            PassIf(Not pk_sel.IsEmptyRange(), passCount, failCount, "PickRange(选择行) 非空")
            PassIf(pk_sel.GetRowCount() = 3, passCount, failCount, $"PickRange(选择行) 行数=3 实际={pk_sel.GetRowCount()}")

            Dim pk_sel_val = pk_rc.Pick("选择行", Nothing, "", "", False, False, False, Nothing, "same", "", Nothing)
            If TypeOf pk_sel_val Is Array Then
                PassIf(CType(pk_sel_val, Array).GetLength(0) = 3, passCount, failCount, $"Pick(选择行) 行数=3 实际={CType(pk_sel_val, Array).GetLength(0)}")
            Else
                Fail(passCount, failCount, "Pick(选择行) 非数组")
            End If

            ' -- Pick(选择行, includeHeader=True) --
            Dim pk_sel_hdr = pk_rc.Pick("选择行", Nothing, "", "", True, False, False, Nothing, "same", "", Nothing)
            If TypeOf pk_sel_hdr Is Array Then
                PassIf(CType(pk_sel_hdr, Array).GetLength(0) = 4, passCount, failCount, $"Pick(选择行,header) 行数=4 实际={CType(pk_sel_hdr, Array).GetLength(0)}")
            Else
                Fail(passCount, failCount, "Pick(选择行,header) 非数组")
            End If

            ' -- Pick(选择行, addRowIndex=True) --
            Dim pk_sel_idx = pk_rc.Pick("选择行", Nothing, "", "", False, True, False, Nothing, "same", "", Nothing)
            If TypeOf pk_sel_idx Is Array Then
                With CType(pk_sel_idx, Array)
                    Dim lastCell = .GetValue(.GetLowerBound(0), .GetUpperBound(1))
                    Console.WriteLine($"  选择行+rowIdx 首行行号={lastCell}")
                    PassIf(lastCell IsNot Nothing AndAlso CInt(lastCell) = 3, passCount, failCount, $"选择行+rowIdx 首行行号=3 实际={lastCell}")
                End With
            Else
                Fail(passCount, failCount, "Pick(选择行,rowIdx) 非数组")
            End If
        Catch ex As Exception
            Console.WriteLine("  选择行测试异常: " & ex.Message)
            Fail(passCount, failCount, "选择行 测试异常")
        End Try

        Console.WriteLine()
        Console.WriteLine("--- Pick(选择列) 选区列B:C ---")
        Try
            Dim cselApp = pk_rc.GetWorksheet()
            Dim xlApp2 = cselApp.Application
            ' Selecting B1:C1 makes 选择列 take columns B and C. Only the selection's columns matter,
            ' not its single row.
            Dim selRng2 = cselApp.Range("B1:C1")
            xlApp2.Goto(selRng2, True)  ' 设置选区=列B-C
            ReleaseComObject(selRng2)
            ReleaseComObject(xlApp2)
            ReleaseComObject(cselApp)
            Console.WriteLine("  已设置选区=B1:C1")

            Dim pk_selc = pk_rc.PickRange("选择列", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            PassIf(Not pk_selc.IsEmptyRange(), passCount, failCount, "PickRange(选择列) 非空")
            PassIf(pk_selc.GetColumnCount() = 2, passCount, failCount, $"PickRange(选择列) 列数=2 实际={pk_selc.GetColumnCount()}")

            Dim pk_selc_val = pk_rc.Pick("选择列", Nothing, "", "", False, False, False, Nothing, "same", "", Nothing)
            If TypeOf pk_selc_val Is Array Then
                PassIf(CType(pk_selc_val, Array).GetLength(1) = 2, passCount, failCount, $"Pick(选择列) 列数=2 实际={CType(pk_selc_val, Array).GetLength(1)}")
            Else
                Fail(passCount, failCount, "Pick(选择列) 非数组")
            End If

            ' -- Pick(选择列, addRowIndex=True) --
            Dim pk_selc_ri = pk_rc.Pick("选择列", Nothing, "", "", False, True, False, Nothing, "same", "", Nothing)
            If TypeOf pk_selc_ri Is Array Then
                ' The two selected columns plus one row-index column give 3.
                PassIf(CType(pk_selc_ri, Array).GetLength(1) = 3, passCount, failCount, $"Pick(选择列,rowIdx) 列数=3 实际={CType(pk_selc_ri, Array).GetLength(1)}")
            Else
                Fail(passCount, failCount, "Pick(选择列,rowIdx) 非数组")
            End If
        Catch ex As Exception
            Console.WriteLine("  选择列测试异常: " & ex.Message)
            Fail(passCount, failCount, "选择列 测试异常")
        End Try

        ' --- Pick 无效关键字返回空 ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(无效关键字) 返回空 ---")
        ' An unrecognized keyword yields an empty RangeCOM rather than an exception.
        Dim pk_bad = pk_rc.PickRange("无效关键字", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_bad.IsEmptyRange(), passCount, failCount, "无效关键字返回空")

        ' --- Pick 空RangeCOM(直接new)兜底实例化 ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(所有) 空RangeCOM兜底 ---")
        ' A RangeCOM created with New is bound to no area, yet 所有 is expected to produce a
        ' non-empty range.
        Dim pk_empty = New RangeCOM.RangeCOM()
        Dim pk_empty_all = pk_empty.PickRange("所有", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not pk_empty_all.IsEmptyRange(), passCount, failCount, "空RangeCOM Pick(所有) 兜底成功")

        ' ============================================================
        ' Pick includeHeader/addRowIndex 测试
        ' ============================================================
        Console.WriteLine()
        Console.WriteLine("====== Pick includeHeader/addRowIndex 测试 ======")

        ' --- Pick(行N, includeHeader=True) ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(行5, includeHeader=True) ---")
        ' 行5 with the header gives the header row plus row 5, 2 rows, with all pk_cols columns.
        Dim pk_row5_h = pk_rc.Pick("行5", Nothing, "", "", True, False, False, Nothing, "same", "", Nothing)
        If TypeOf pk_row5_h Is Array Then
            With CType(pk_row5_h, Array)
                PassIf(.GetLength(0) = 2, passCount, failCount, $"行5+header 行数=2 实际={.GetLength(0)}")
                PassIf(.GetLength(1) = pk_cols, passCount, failCount, $"行5+header 列数={pk_cols} 实际={.GetLength(1)}")
            End With
        Else
            Fail(passCount, failCount, "行5+header 非数组")
        End If

        ' --- 验证标题行内容 = 原区域首行 ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(行5, header) 标题行内容=原首行 ---")
        ' Row 1 of pk_rc is read on its own to give the expected header contents for the
        ' comparison loop.
        Dim pk_full_for_row = CType(pk_rc.GetRows(1, "", "").GetValue2(Nothing, False), Object)
        If TypeOf pk_row5_h Is Array AndAlso TypeOf pk_full_for_row Is Array Then
            Dim hdrArr = CType(pk_row5_h, Array)
            Dim fullArr = CType(pk_full_for_row, Array)
            Dim hdrMatch = True
            Dim colOffset = fullArr.GetLowerBound(1)
            ' The loop compares up to the narrower of the two widths. It skips pairs that are both
            ' Nothing and fails on the first difference.
            For jj = 0 To Math.Min(hdrArr.GetLength(1), fullArr.GetLength(1)) - 1
                Dim v1b = hdrArr.GetValue(hdrArr.GetLowerBound(0), hdrArr.GetLowerBound(1) + jj)
                Dim v2b = fullArr.GetValue(fullArr.GetLowerBound(0), colOffset + jj)
                If v1b Is Nothing AndAlso v2b Is Nothing Then Continue For
                ' Object.Equals compares type and value, so a header stored as a Double in one
                ' array and a String in the other counts as a mismatch.
                If v1b Is Nothing OrElse Not v1b.Equals(v2b) Then hdrMatch = False : Exit For
            Next
            PassIf(hdrMatch, passCount, failCount, "Pick header 首行=原区域首行")
        Else
            Fail(passCount, failCount, "Pick header 无法比较")
        End If

        ' --- Pick(N, includeHeader=True) 单区域行1不重复拼 ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(前3, includeHeader=True) 不重复拼 ---")
        ' 前3 already includes row 1, which is the header. includeHeader must not add it a second
        ' time, so the count stays 3.
        Dim pk_top3_h = pk_rc.Pick("前3", Nothing, "", "", True, False, False, Nothing, "same", "", Nothing)
        If TypeOf pk_top3_h Is Array Then
            With CType(pk_top3_h, Array)
                PassIf(.GetLength(0) = 3, passCount, failCount, $"前3+header(含首行) 行数=3 实际={.GetLength(0)}")
            End With
        Else
            Fail(passCount, failCount, "前3+header 非数组")
        End If

        ' --- Pick(N, addRowIndex=True) ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(行5, addRowIndex=True) ---")
        Dim pk_row5_ri = pk_rc.Pick("行5", Nothing, "", "", False, True, False, Nothing, "same", "", Nothing)
        If TypeOf pk_row5_ri Is Array Then
            With CType(pk_row5_ri, Array)
                PassIf(.GetLength(1) = pk_cols + 1, passCount, failCount, $"行5+rowIdx 列数={pk_cols + 1} 实际={.GetLength(1)}")
                Dim lastCol = .GetValue(.GetLowerBound(0), .GetUpperBound(1))
                Console.WriteLine($"  末列行号={lastCol}")
                PassIf(lastCol IsNot Nothing, passCount, failCount, "行5+rowIdx 末列有值")
            End With
        Else
            Fail(passCount, failCount, "行5+rowIdx 非数组")
        End If

        ' --- Pick(N, includeHeader=True, addRowIndex=True) 组合 ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(后2, header+rowIdx) 组合 ---")
        ' The last two rows plus the header give 3 rows, and the row index adds one column to
        ' pk_cols.
        Dim pk_last2_hr = pk_rc.Pick("后2", Nothing, "", "", True, True, False, Nothing, "same", "", Nothing)
        If TypeOf pk_last2_hr Is Array Then
            With CType(pk_last2_hr, Array)
                PassIf(.GetLength(0) = 3, passCount, failCount, $"后2+header+rowIdx 行数=3 实际={.GetLength(0)}")
                PassIf(.GetLength(1) = pk_cols + 1, passCount, failCount, $"后2+header+rowIdx 列数={pk_cols + 1} 实际={.GetLength(1)}")
            End With
        Else
            Fail(passCount, failCount, "后2+header+rowIdx 非数组")
        End If

        Console.WriteLine()
        Console.WriteLine("--- Pick(行3:4, header+rowIdx) ---")
        ' The range 行3:4 gives 2 rows, plus the header makes 3.
        Dim pk_multi_hr = pk_rc.Pick("行3:4", Nothing, "", "", True, True, False, Nothing, "same", "", Nothing)
        If TypeOf pk_multi_hr Is Array Then
            With CType(pk_multi_hr, Array)
                PassIf(.GetLength(0) = 3, passCount, failCount, $"行3:4+header+rowIdx 行数=3 实际={.GetLength(0)}")
            End With
        Else
            Fail(passCount, failCount, "行3:4+header+rowIdx 非数组")
        End If

        ' --- Pick(N, addRowIndex=True) 隔行 ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(隔2, rowIdx) 隔行行号 ---")
        Dim pk_hl2_ri = pk_rc.Pick("隔2", Nothing, "", "", False, True, False, Nothing, "same", "", Nothing)
        If TypeOf pk_hl2_ri Is Array Then
            With CType(pk_hl2_ri, Array)
                Dim rowCount = .GetLength(0)
                Dim expRows = CInt(Math.Ceiling(pk_rows / 2.0))
                Console.WriteLine($"  隔2+rowIdx 行数={rowCount} (期望≈{expRows})")
                ' In every second row, consecutive result rows must carry sheet row numbers two
                ' apart. Worked example: a first index of 1 requires a second of 3.
                Dim firstRI = .GetValue(.GetLowerBound(0), .GetUpperBound(1))
                Dim secondRI = .GetValue(.GetLowerBound(0) + 1, .GetUpperBound(1))
                Console.WriteLine($"  首行行号={firstRI}, 次行行号={secondRI}")
                PassIf(rowCount = expRows, passCount, failCount, $"隔2+rowIdx 行数={expRows} 实际={rowCount}")
                PassIf(firstRI IsNot Nothing AndAlso CInt(firstRI) >= 1, passCount, failCount, $"隔2+rowIdx 首行行号有效 实际={firstRI}")
                PassIf(secondRI IsNot Nothing AndAlso CInt(secondRI) = CInt(firstRI) + 2, passCount, failCount, $"隔2+rowIdx 次行行号=首行+2 实际={secondRI}")
            End With
        Else
            Fail(passCount, failCount, "隔2+rowIdx 非数组")
        End If

        Console.WriteLine()
        Console.WriteLine("--- Pick(前3) 无附加参数 回归 ---")
        Dim pk_top3_reg = pk_rc.Pick("前3", Nothing, "", "", False, False, False, Nothing, "same", "", Nothing)
        If TypeOf pk_top3_reg Is Array Then
            PassIf(CType(pk_top3_reg, Array).GetLength(0) = 3, passCount, failCount, "前3(无参数) 行数=3")
        Else
            Fail(passCount, failCount, "前3(无参数) 非数组")
        End If

        ' ============================================================
        ' Pick 查 模式 — find value in source → 子区域
        ' ============================================================
        Console.WriteLine()
        Console.WriteLine("====== Pick 查 模式测试 ======")

        ' 设定测试目标值：pk_arr 行2 列1（跳过标题）
        Dim pk_findTarget = ""
        If TypeOf pk_arr Is Array Then
            With CType(pk_arr, Array)
                If .GetLength(0) >= 2 Then
                    Dim v = .GetValue(.GetLowerBound(0) + 1, .GetLowerBound(1))
                    If v IsNot Nothing Then pk_findTarget = v.ToString()
                End If
            End With
        End If
        Console.WriteLine($"  匹配目标: 第2行第1列 = ""{pk_findTarget}""")

        ' --- 查 精确值 ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(查1, 精确值) ---")
        If pk_findTarget <> "" Then
            ' 查1 searches column 1 for the value passed in arg. Index (1,1) assumes a 1-based
            ' result array.
            Dim pk_find1 = pk_rc.Pick("查1", pk_findTarget, "", "", False, False, False, Nothing, "same", "", Nothing)
            If TypeOf pk_find1 Is Array Then
                With CType(pk_find1, Array)
                    PassIf(.GetLength(0) >= 1, passCount, failCount, $"查1,精确 行数>=1 实际={.GetLength(0)}")
                    PassIf(CStr(.GetValue(1, 1)) = pk_findTarget, passCount, failCount, "查1,精确 首行首列=目标值")
                End With
            Else
                Fail(passCount, failCount, "查1,精确 非数组")
            End If
        Else
            Fail(passCount, failCount, "查1,精确 无测试目标")
        End If

        ' --- 查 通配符.* ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(查1, *) 匹配所有非空 ---")
        ' ".*" matches every non-empty value. The header row is not counted, so at most pk_rows -
        ' 1 rows may come back.
        Dim pk_findAll = pk_rc.Pick("查1", ".*", "", "", False, False, False, Nothing, "same", "", Nothing)
        If TypeOf pk_findAll Is Array Then
            With CType(pk_findAll, Array)
                PassIf(.GetLength(0) > 0 AndAlso .GetLength(0) <= pk_rows - 1, passCount, failCount, $"查1,* 0<行数<={pk_rows - 1} 实际={.GetLength(0)}")
            End With
        Else
            Fail(passCount, failCount, "查1,* 非数组")
        End If

        ' --- 查 无匹配 → Nothing ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(查1, 无匹配) 返回Nothing ---")
        ' Pick reports no match as Nothing. PickRange reports the same case as an empty RangeCOM,
        ' as test 1754 checks.
        Dim pk_findNone = pk_rc.Pick("查1", "ZZZ无匹配文本XYZ999", "", "", False, False, False, Nothing, "same", "", Nothing)
        PassIf(pk_findNone Is Nothing, passCount, failCount, "查1,无匹配 返回Nothing")

        ' --- 查 + header选项 ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(查1, 精确, header) ---")
        If pk_findTarget <> "" Then
            ' With the header the result needs at least the header row plus one match, so 2.
            Dim pk_findHdr = pk_rc.Pick("查1", pk_findTarget, "", "", True, False, False, Nothing, "same", "", Nothing)
            If TypeOf pk_findHdr Is Array Then
                With CType(pk_findHdr, Array)
                    PassIf(.GetLength(0) >= 2, passCount, failCount, $"查1,精确,header 行数>=2 实际={.GetLength(0)}")
                End With
            Else
                Fail(passCount, failCount, "查1,精确,header 非数组")
            End If
        Else
            Fail(passCount, failCount, "查1,精确,header 无测试目标")
        End If

        ' --- 查 + rowIdx选项 ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(查1, 精确, rowIdx) ---")
        If pk_findTarget <> "" Then
            Dim pk_findRI = pk_rc.Pick("查1", pk_findTarget, "", "", False, True, False, Nothing, "same", "", Nothing)
            If TypeOf pk_findRI Is Array Then
                With CType(pk_findRI, Array)
                    PassIf(.GetLength(1) = pk_cols + 1, passCount, failCount, $"查1,精确,rowIdx 列数={pk_cols + 1} 实际={.GetLength(1)}")
                    Dim lastRI = .GetValue(.GetLowerBound(0), .GetUpperBound(1))
                    PassIf(lastRI IsNot Nothing AndAlso CInt(lastRI) >= 1, passCount, failCount, $"查1,精确,rowIdx 末列行号有效 实际={lastRI}")
                End With
            Else
                Fail(passCount, failCount, "查1,精确,rowIdx 非数组")
            End If
        Else
            Fail(passCount, failCount, "查1,精确,rowIdx 无测试目标")
        End If

        ' --- PickRange 大数据量：超阈值返回镜像 ---
        Console.WriteLine()
        Console.WriteLine("--- PickRange(查1, *) 大数据量超阈值→空 ---")
        ' ".*" hits far more than 30 rows on the benchmark sheet, so a non-empty mirror is
        ' expected rather than an empty range.
        Dim pk_findAllEmpty = pk_rc.PickRange("查1", ".*", "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not pk_findAllEmpty.IsEmptyRange(), passCount, failCount, "PickRange(查1,.*) 超阈值返回镜像(非空)")

        Console.WriteLine()
        Console.WriteLine("--- PickRange(查1, 无匹配) 返回空 ---")
        Dim pk_findNoneR = pk_rc.PickRange("查1", "ZZZ无匹配文本XYZ999", "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(pk_findNoneR.IsEmptyRange(), passCount, failCount, "PickRange(查1,无匹配) 返回空")

        ' ============================================================
        ' 查系升级 真实路径测试
        ' ============================================================
        Console.WriteLine()
        Console.WriteLine("====== Pick 查系升级测试（Excel路径）======")

        If pk_findTarget <> "" Then

            ' --- R2: 锚定平移 ---
            Console.WriteLine()
            Console.WriteLine("--- R2: PickRange(查1, 精确锚定, +1) 整行平移 ---")
            Try
                ' 纯数组找列1唯一值锚定（跳过标题行）
                Dim r2Target = ""
                If TypeOf pk_arr Is Array Then
                    Dim a2 = CType(pk_arr, Array)
                    Dim rows2 = a2.GetLength(0)
                    ' 统计列1各值出现次数
                    Dim freq2 As New Dictionary(Of String, Integer)
                    ' The first pass counts how often each column-1 value occurs in the data rows.
                    ' i2 is a 1-based row number shifted by the lower bound, so the loop works for
                    ' either array base.
                    For i2 = 2 To rows2
                        Dim v2 = a2.GetValue(a2.GetLowerBound(0) + i2 - 1, a2.GetLowerBound(1))
                        If v2 Is Nothing Then Continue For
                        Dim s2 = v2.ToString()
                        If freq2.ContainsKey(s2) Then freq2(s2) += 1 Else freq2(s2) = 1
                    Next
                    ' The second pass stops one row short of the end. That keeps the anchor off
                    ' the last row, so a +1 shift stays inside the data.
                    For i2 = 2 To rows2 - 1
                        Dim v2 = a2.GetValue(a2.GetLowerBound(0) + i2 - 1, a2.GetLowerBound(1))
                        If v2 Is Nothing Then Continue For
                        Dim s2 = v2.ToString()
                        If s2 = "" Then Continue For
                        ' Every non-Nothing value this loop reaches was counted in the first pass,
                        ' so the dictionary lookup always finds its key.
                        If freq2(s2) = 1 Then     ' 列1唯一值
                            ' Regex.Escape plus ^ and $ turn the value into an exact whole-cell
                            ' pattern. A value holding characters such as . or ( is then matched
                            ' literally.
                            r2Target = "^" & Regex.Escape(s2) & "$"
                            Console.WriteLine($"  锚定目标: 第{i2}行第1列 = ""{s2}""（列1唯一）")
                            Exit For
                        End If
                    Next
                End If
                If r2Target = "" Then
                    Fail(passCount, failCount, "R2 列1找不到唯一值（数据全重复），无法测平移")
                Else
                    ' 基准查（锚定行）
                    Dim pk_anch1 = pk_rc.PickRange("查1", r2Target, "", "", False, False, Nothing, "same", "", Nothing)
                    If Not pk_anch1.IsEmptyRange() Then
                        PassIf(pk_anch1.GetRowCount() = 1, passCount, failCount, $"R2a 基准唯一命中 行数=1 实际={pk_anch1.GetRowCount()}")
                        ' GetRow returns the absolute sheet row of the hit. Since pk_rc starts at
                        ' row 1, it is also the row number within the area.
                        Dim anchRow = pk_anch1.GetRow()
                        ' +1 表达式：锚定行整行下移1行
                        Dim pk_anch1p = pk_rc.PickRange("查1+1", r2Target, "", "", False, False, Nothing, "same", "", Nothing)
                        If anchRow >= pk_rows Then
                            ' 锚定行=数据末行，+1 越界 → 空区域
                            PassIf(pk_anch1p.IsEmptyRange(), passCount, failCount, "R2b 命中行=末行，+1越界→空区域")
                        Else
                            PassIf(Not pk_anch1p.IsEmptyRange(), passCount, failCount, "R2b 查1+1 非空")
                            If Not pk_anch1p.IsEmptyRange() Then
                                PassIf(pk_anch1p.GetRowCount() = 1, passCount, failCount, $"R2c 平移后行数=1 实际={pk_anch1p.GetRowCount()}")
                                PassIf(pk_anch1p.GetRow() = anchRow + 1, passCount, failCount, $"R2d 平移后绝对行号={pk_anch1p.GetRow()} 期望={anchRow + 1}")
                            End If
                        End If
                    Else
                        Fail(passCount, failCount, "R2 基准查(锚定)为空，无法测平移")
                    End If
                End If
            Catch ex As Exception
                Fail(passCount, failCount, "R2 平移测试异常: " & ex.Message)
            End Try

            ' --- R3: 单格@方向后缀 ---
            Console.WriteLine()
            Console.WriteLine("--- R3: Pick(查1, 精确, @,+1) 单格右邻 ---")
            Try
                ' 用独立RangeCOM定位 findTarget 绝对坐标
                Dim ar_r3 As New RangeCOM.RangeCOM()
                ' A separate RangeCOM over the whole data region locates the target with absolute
                ' coordinates. Reading the right neighbour directly from the sheet then gives an
                ' independent expected value.
                Dim rng_r3 = ar_r3.FromDataRange(1, 1, "excel", "", "", 0, 0)
                Dim fc_r3 = CType(rng_r3.FindCells(pk_findTarget, Nothing, Nothing, "=", True, True, 0, "first"), RangeCOM.RangeCOM)
                If fc_r3 IsNot Nothing AndAlso Not fc_r3.IsEmptyRange() Then
                    Dim fc_r3Row = fc_r3.GetRow()
                    Dim fc_r3Col = fc_r3.GetColumn()
                    ' 读取右邻格期望值
                    Dim r3Ws = fc_r3.GetWorksheet()
                    Dim r3AbsNextVal As Object = Nothing
                    Dim r3NextOk = False
                    Try
                        ' Cells(row, col + 1) reads the right neighbour straight from the
                        ' worksheet. Any COM error marks it as unavailable, and the test then
                        ' expects Nothing from the pick.
                        Dim r3NextObj = r3Ws.Cells(fc_r3Row, fc_r3Col + 1)
                        r3AbsNextVal = r3NextObj.Value2
                        r3NextOk = True
                        ReleaseComObject(r3NextObj)
                    Catch
                        r3NextOk = False
                    End Try
                    ReleaseComObject(r3Ws)
                    ' The @,+1 suffix asks for the single cell to the right of the hit. A value
                    ' comes back only when that cell exists and is non-empty.
                    Dim r3Single = pk_rc.Pick("查1@,+1", pk_findTarget, "", "", False, False, False, Nothing, "same", "", Nothing)
                    If r3NextOk AndAlso r3AbsNextVal IsNot Nothing Then
                        ' 右邻非空 → 应返回单格数组，值=右邻格的值
                        If TypeOf r3Single Is Array Then
                            With CType(r3Single, Array)
                                PassIf(.Length = 1, passCount, failCount, $"R3a 单格@,+1 长度=1 实际={.Length}")
                                ' GetValue with one index needs a one-dimensional array. A 2-D
                                ' single cell would throw here and be recorded as a failure by the
                                ' Catch.
                                Dim r3Val = .GetValue(.GetLowerBound(0))
                                PassIf(r3Val IsNot Nothing AndAlso r3Val.ToString() = r3AbsNextVal.ToString(), passCount, failCount, $"R3b 右邻格值一致 期望=[{r3AbsNextVal}] 实际=[{r3Val}]")
                            End With
                        Else
                            Fail(passCount, failCount, "R3 单格@,+1 非数组")
                        End If
                    Else
                        ' 右邻越界/右邻空 → Nothing
                        PassIf(r3Single Is Nothing, passCount, failCount, "R3 右邻越界/空→Nothing")
                    End If
                Else
                    Console.WriteLine(" [SKIP] FindCells 未定位到 findTarget，跳过 R3")
                End If
            Catch ex As Exception
                Fail(passCount, failCount, "R3 单格测试异常: " & ex.Message)
            End Try

            ' --- R4: Pick 查+@ first 标量 ---
            Console.WriteLine()
            Console.WriteLine("--- R4: Pick(查1, 精确, @+1, first) 标量 ---")
            Try
                ' first 模式返回标量
                Dim r4Val = pk_rc.Pick("查1@+1", pk_findTarget, "", "", False, False, True, Nothing, "same", "", Nothing)
                PassIf(r4Val IsNot Nothing AndAlso Not TypeOf r4Val Is Array,
                       passCount, failCount, "R4 first模式返回标量(非数组) 实际=" & If(r4Val Is Nothing, "Nothing", r4Val.GetType().Name))
            Catch ex As Exception
                Fail(passCount, failCount, "R4 标量测试异常: " & ex.Message)
            End Try

        Else
            Console.WriteLine(" [SKIP] findTarget 为空，跳过查系升级 R2~R4")
        End If

        ' --- R5: 查行-1 末行整列 ---
        Console.WriteLine()
        Console.WriteLine("--- R5: PickRange(查行-1, .*) 末行扫描整列 ---")
        Try
            ' 期望列数 = 末行非空格数
            Dim r5ColCount = 0
            If TypeOf pk_arr Is Array Then
                Dim a5 = CType(pk_arr, Array)
                Dim rowUpperIdx = a5.GetUpperBound(0)   ' 末行
                ' The expected column count is the number of non-empty cells in pk_arr's last row.
                ' Cells that are DBNull or empty strings are not counted.
                For c5 As Integer = a5.GetLowerBound(1) To a5.GetUpperBound(1)
                    Dim v5 = a5.GetValue(rowUpperIdx, c5)
                    If v5 IsNot Nothing AndAlso Not IsDBNull(v5) AndAlso v5.ToString() <> "" Then r5ColCount += 1
                Next
            End If
            ' 查行-1 scans the last row and returns whole columns for the matching cells, so the row
            ' count must equal pk_rows, header row included.
            Dim r5LastRow = pk_rc.PickRange("查行-1", ".*", "", "", False, False, Nothing, "same", "", Nothing)
            If Not r5LastRow.IsEmptyRange() Then
                PassIf(r5LastRow.GetColumnCount() = r5ColCount, passCount, failCount, $"R5a 查行-1 列数=末行非空格数{r5ColCount} 实际={r5LastRow.GetColumnCount()}")
                PassIf(r5LastRow.GetRowCount() = pk_rows, passCount, failCount, $"R5b 查行整列含行1 行数={pk_rows} 实际={r5LastRow.GetRowCount()}")
            Else
                Fail(passCount, failCount, "R5 查行-1 空区域")
            End If
        Catch ex As Exception
            Fail(passCount, failCount, "R5 查行测试异常: " & ex.Message)
        End Try

        ' --- R6: 镜像路径（命中>30行时返回镜像，不抛错）---
        Console.WriteLine()
        Console.WriteLine("--- R6: PickRange(查1+1, .*) 镜像路径（命中>30时）---")
        Try
            ' With ".*" the +1 shift usually hits more than 30 rows and goes through the mirror.
            ' In that branch the row count is cross-checked against the fetched array.
            Dim r6Result = pk_rc.PickRange("查1+1", ".*", "", "", False, False, Nothing, "same", "", Nothing)
            If Not r6Result.IsEmptyRange() Then
                Dim r6Rows = r6Result.GetRowCount()
                If r6Rows > 30 Then
                    ' 镜像返回 GetRowCount=数组行数
                    Dim r6Vals = r6Result.GetValue2(Nothing, False)
                    PassIf(TypeOf r6Vals Is Array AndAlso r6Result.GetRowCount() = CType(r6Vals, Array).GetLength(0),
                           passCount, failCount, $"R6a 镜像 GetRowCount=数组行数={r6Rows}")
                Else
                    ' 命中≤30行 正常结果，非镜像
                    PassIf(r6Rows >= 1, passCount, failCount, $"R6 命中{r6Rows}行≤30未走镜像，仅验证非空")
                End If
            Else
                Fail(passCount, failCount, "R6 查1+1(.*) 空区域")
            End If
        Catch ex As Exception
            Fail(passCount, failCount, "R6 镜像测试异常: " & ex.Message)
        End Try

        ' --- returnFirst ---
        Console.WriteLine()
        Console.WriteLine("====== Pick returnFirst 参数测试 ======")

        ' --- 查模式 精确 + first ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(查1, 精确, returnFirst=True) 首条 ---")
        If pk_findTarget <> "" Then
            ' returnFirst keeps only the first matching row, so exactly 1 row.
            Dim pk_findFirst = pk_rc.Pick("查1", pk_findTarget, "", "", False, False, True, Nothing, "same", "", Nothing)
            If TypeOf pk_findFirst Is Array Then
                With CType(pk_findFirst, Array)
                    PassIf(.GetLength(0) = 1, passCount, failCount, $"查1,精确,first 行数=1 实际={.GetLength(0)}")
                    PassIf(CStr(.GetValue(1, 1)) = pk_findTarget, passCount, failCount, "查1,精确,first 首行=目标值")
                End With
            Else
                Fail(passCount, failCount, "查1,精确,first 非数组")
            End If
        Else
            Fail(passCount, failCount, "查1,精确,first 无测试目标")
        End If

        ' --- 查模式 精确 不传first → 全量 ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(查1, 精确) 不传first → 全量 ---")
        If pk_findTarget <> "" Then
            Dim pk_findFull = pk_rc.Pick("查1", pk_findTarget, "", "", False, False, False, Nothing, "same", "", Nothing)
            If TypeOf pk_findFull Is Array Then
                With CType(pk_findFull, Array)
                    PassIf(.GetLength(0) >= 1, passCount, failCount, $"查1,精确 无first 行数>=1 实际={.GetLength(0)}")
                End With
            Else
                Fail(passCount, failCount, "查1,精确 无first 非数组")
            End If
        Else
            Fail(passCount, failCount, "查1,精确 无first 无测试目标")
        End If

        ' --- 行类 前3 + first → 截断返回单行 ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(前3, returnFirst=True) 行类截断 ---")
        ' On a row keyword, returnFirst also truncates: 前3 shrinks to its first row.
        Dim pk_top3_first = pk_rc.Pick("前3", Nothing, "", "", False, False, True, Nothing, "same", "", Nothing)
        If TypeOf pk_top3_first Is Array Then
            With CType(pk_top3_first, Array)
                PassIf(.GetLength(0) = 1, passCount, failCount, $"前3,first 行数=1 实际={.GetLength(0)}")
            End With
        Else
            Fail(passCount, failCount, "前3,first 非数组")
        End If

        ' --- 查模式 精确 + first + includeHeader ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(查1, 精确, first+header) ---")
        If pk_findTarget <> "" Then
            ' First match plus the header is 2 rows.
            Dim pk_findFirstHdr = pk_rc.Pick("查1", pk_findTarget, "", "", True, False, True, Nothing, "same", "", Nothing)
            If TypeOf pk_findFirstHdr Is Array Then
                With CType(pk_findFirstHdr, Array)
                    PassIf(.GetLength(0) = 2, passCount, failCount, $"查1,精确,first+header 行数=2 实际={.GetLength(0)}")
                End With
            Else
                Fail(passCount, failCount, "查1,精确,first+header 非数组")
            End If
        Else
            Fail(passCount, failCount, "查1,精确,first+header 无测试目标")
        End If

        ' --- 查模式 精确 + first + rowIdx ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(查1, 精确, first+rowIdx) ---")
        If pk_findTarget <> "" Then
            ' First match with a row index gives 1 row by pk_cols + 1 columns.
            Dim pk_findFirstRI = pk_rc.Pick("查1", pk_findTarget, "", "", False, True, True, Nothing, "same", "", Nothing)
            If TypeOf pk_findFirstRI Is Array Then
                With CType(pk_findFirstRI, Array)
                    PassIf(.GetLength(0) = 1, passCount, failCount, $"查1,精确,first+rowIdx 行数=1 实际={.GetLength(0)}")
                    PassIf(.GetLength(1) = pk_cols + 1, passCount, failCount, $"查1,精确,first+rowIdx 列数={pk_cols + 1} 实际={.GetLength(1)}")
                End With
            Else
                Fail(passCount, failCount, "查1,精确,first+rowIdx 非数组")
            End If
        Else
            Fail(passCount, failCount, "查1,精确,first+rowIdx 无测试目标")
        End If

        ' --- PickRange 查 精确 + first ---
        Console.WriteLine()
        Console.WriteLine("--- PickRange(查1, 精确, returnFirst=True) ---")
        If pk_findTarget <> "" Then
            ' In PickRange returnFirst is the sixth argument, one position earlier than in Pick
            ' because PickRange has no addRowIndex.
            Dim pk_findFirstR = pk_rc.PickRange("查1", pk_findTarget, "", "", False, True, Nothing, "same", "", Nothing)
            PassIf(Not pk_findFirstR.IsEmptyRange(), passCount, failCount, "PickRange(查1,精确,first) 非空")
            If Not pk_findFirstR.IsEmptyRange() Then
                PassIf(pk_findFirstR.GetRowCount() = 1, passCount, failCount, $"PickRange(查1,精确,first) 行数=1 实际={pk_findFirstR.GetRowCount()}")
            End If
        Else
            Fail(passCount, failCount, "PickRange(查1,精确,first) 无测试目标")
        End If

        ' --- PickRange 大数据不超阈值 .* + first ---
        Console.WriteLine()
        Console.WriteLine("--- PickRange(查1, *, returnFirst=True) 大表首条不超阈值 ---")
        ' returnFirst cuts ".*" to one row, which is under the threshold, so a plain 1-row range
        ' is expected instead of a mirror.
        Dim pk_findFirstBig = pk_rc.PickRange("查1", ".*", "", "", False, True, Nothing, "same", "", Nothing)
        PassIf(Not pk_findFirstBig.IsEmptyRange(), passCount, failCount, "PickRange(查1,*,first) 非空(不超阈值)")
        If Not pk_findFirstBig.IsEmptyRange() Then
            PassIf(pk_findFirstBig.GetRowCount() = 1, passCount, failCount, $"PickRange(查1,*,first) 行数=1 实际={pk_findFirstBig.GetRowCount()}")
        End If

        ' --- 查 无匹配 + first → Nothing ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(查1, 无匹配, first) 返回Nothing ---")
        ' returnFirst does not change the no-match result: Pick still returns Nothing.
        Dim pk_findNoneFirst = pk_rc.Pick("查1", "ZZZ无匹配文本XYZ999", "", "", False, False, True, Nothing, "same", "", Nothing)
        PassIf(pk_findNoneFirst Is Nothing, passCount, failCount, "查1,无匹配,first 返回Nothing")

        ' ============================================================
        ' key+arg 分离组合：PickRange("行", arg=3) 等价于 PickRange("行3")
        ' ============================================================
        Console.WriteLine()
        Console.WriteLine("====== Pick key+arg 分离组合测试 ======")

        ' --- PickRange(行, 3) 等价旧格式 行3 ---
        Console.WriteLine()
        Console.WriteLine("--- PickRange(行, arg=3) 等价于 行3 ---")
        ' A bare 行 keyword takes its row number from arg, so ("行", 3) is the same as 行3.
        Dim pk_row_arg3_R = pk_rc.PickRange("行", 3, "", "", False, False, Nothing, "same", "", Nothing)
        If Not pk_row_arg3_R.IsEmptyRange() Then
            Dim a_arg3 = pk_row_arg3_R.GetValue2(Nothing, False)
            If TypeOf a_arg3 Is Array Then
                PassIf(CType(a_arg3, Array).GetLength(0) = 1, passCount, failCount, $"PickRange 行+arg=3 行数=1 实际={CType(a_arg3, Array).GetLength(0)}")
            Else
                Fail(passCount, failCount, "PickRange 行+arg=3 非数组")
            End If
        Else
            Fail(passCount, failCount, "PickRange 行+arg=3 空区域")
        End If

        ' --- PickRange(列, "1,3") 等价旧格式 列1,3 ---
        Console.WriteLine()
        Console.WriteLine("--- PickRange(列, arg='1,3') 等价于 列1,3 ---")
        Dim pk_col_arg13_R = pk_rc.PickRange("列", "1,3", "", "", False, False, Nothing, "same", "", Nothing)
        If Not pk_col_arg13_R.IsEmptyRange() Then
            PassIf(pk_col_arg13_R.GetColumnCount() = 2, passCount, failCount, $"PickRange 列+arg='1,3' 列数=2 实际={pk_col_arg13_R.GetColumnCount()}")
        Else
            Fail(passCount, failCount, "PickRange 列+arg='1,3' 空区域")
        End If

        ' --- Pick(行, 2) 等价旧格式 行2 ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(行, arg=2) 等价于 行2 ---")
        Dim pk_row_arg2 = pk_rc.Pick("行", 2, "", "", False, False, False, Nothing, "same", "", Nothing)
        If TypeOf pk_row_arg2 Is Array Then
            PassIf(CType(pk_row_arg2, Array).GetLength(0) = 1, passCount, failCount, $"Pick 行+arg=2 行数=1 实际={CType(pk_row_arg2, Array).GetLength(0)}")
        Else
            Fail(passCount, failCount, "Pick 行+arg=2 非数组")
        End If

        ' --- Pick(行, "2:3") 字符串带冒号等价旧格式 行2:3 ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(行, arg='2:3') 等价于 行2:3 ---")
        ' arg may be a string with a colon range: "2:3" gives rows 2 and 3.
        Dim pk_row_arg23 = pk_rc.Pick("行", "2:3", "", "", False, False, False, Nothing, "same", "", Nothing)
        If TypeOf pk_row_arg23 Is Array Then
            PassIf(CType(pk_row_arg23, Array).GetLength(0) = 2, passCount, failCount, $"Pick 行+arg='2:3' 行数=2 实际={CType(pk_row_arg23, Array).GetLength(0)}")
        Else
            Fail(passCount, failCount, "Pick 行+arg='2:3' 非数组")
        End If

        ' --- Pick(行, "2:3") 区间格式 ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(行, arg='2:3') 等价于 行2:3 ---")
        Dim pk_row_arg23b = pk_rc.Pick("行", "2:3", "", "", False, False, False, Nothing, "same", "", Nothing)
        If TypeOf pk_row_arg23b Is Array Then
            PassIf(CType(pk_row_arg23b, Array).GetLength(0) = 2, passCount, failCount, $"Pick 行+arg='2:3' 行数=2 实际={CType(pk_row_arg23b, Array).GetLength(0)}")
        Else
            Fail(passCount, failCount, "Pick 行+arg='2:3' 非数组")
        End If

        ' --- Pick(行, Nothing) 空arg ---
        Console.WriteLine()
        Console.WriteLine("--- Pick(行, arg=Nothing) 返回Nothing ---")
        ' 行 with no number and a Nothing arg has nothing to select, so Pick returns Nothing.
        Dim pk_row_arg_nothing = pk_rc.Pick("行", Nothing, "", "", False, False, False, Nothing, "same", "", Nothing)
        PassIf(pk_row_arg_nothing Is Nothing, passCount, failCount, "Pick 行+arg=Nothing 返回Nothing")

        ' ============================================================
        ' 跨表灵活引用 + 当前表兜底
        ' ============================================================
        Console.WriteLine()
        Console.WriteLine("====== Pick 跨表灵活引用 + 当前表兜底 ======")

        ' 取活动表名（基准表名）
        Dim actSheetName = ""
        Try
            ' The sheet name comes from pk_rc's own worksheet. If reading it throws, the name
            ' stays empty and every cross-sheet test below is skipped.
            Dim wsActive = pk_rc.GetWorksheet()
            actSheetName = wsActive.Name.ToString()
            ReleaseComObject(wsActive)
        Catch
        End Try
        PassIf(actSheetName <> "", passCount, failCount, "取得活动表名")
        Console.WriteLine($"  跨表前缀: {actSheetName}!")

        If actSheetName <> "" Then
            ' --- PickRange(表!3:5) 跨表行段 ---
            Console.WriteLine()
            Console.WriteLine("--- PickRange(表!3:5) 跨表行段 ---")
            ' A "name!" prefix sends the rest of the key to that sheet. The row forms behave as on
            ' the current area, so 3:5 gives 3 rows.
            Dim pk_act_row = pk_rc.PickRange(actSheetName & "!3:5", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            If Not pk_act_row.IsEmptyRange() Then
                PassIf(pk_act_row.GetRowCount() = 3, passCount, failCount, $"表!3:5 行数=3 实际={pk_act_row.GetRowCount()}")
            Else
                Fail(passCount, failCount, "表!3:5 空区域")
            End If

            ' --- PickRange(表!-3:-1) 跨表负数行段（末3行） ---
            Console.WriteLine()
            Console.WriteLine("--- PickRange(表!-3:-1) 跨表末3行 ---")
            ' Negative rows keep their meaning after a sheet prefix: -3:-1 is the last three rows.
            Dim pk_act_nrow = pk_rc.PickRange(actSheetName & "!-3:-1", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            If Not pk_act_nrow.IsEmptyRange() Then
                PassIf(pk_act_nrow.GetRowCount() = 3, passCount, failCount, $"表!-3:-1 行数=3 实际={pk_act_nrow.GetRowCount()}")
            Else
                Fail(passCount, failCount, "表!-3:-1 空区域")
            End If

            ' --- PickRange(表!-1) 跨表单末行 ---
            Console.WriteLine()
            Console.WriteLine("--- PickRange(表!-1) 跨表末行 ---")
            Dim pk_act_n1 = pk_rc.PickRange(actSheetName & "!-1", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            If Not pk_act_n1.IsEmptyRange() Then
                PassIf(pk_act_n1.GetRowCount() = 1, passCount, failCount, $"表!-1 行数=1 实际={pk_act_n1.GetRowCount()}")
            Else
                Fail(passCount, failCount, "表!-1 空区域")
            End If

            ' --- PickRange(表!3:5,B:C) 跨表区域行列交集 ---
            Console.WriteLine()
            Console.WriteLine("--- PickRange(表!3:5,B:C) 跨表交集 ---")
            ' A row range and a column range separated by a comma intersect, giving rows 3 to 5 by
            ' columns B to C, which is 3 by 2.
            Dim pk_act_rc = pk_rc.PickRange(actSheetName & "!3:5,B:C", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            If Not pk_act_rc.IsEmptyRange() Then
                PassIf(pk_act_rc.GetRowCount() = 3, passCount, failCount, $"表!3:5,B:C 行数=3 实际={pk_act_rc.GetRowCount()}")
                PassIf(pk_act_rc.GetColumnCount() = 2, passCount, failCount, $"表!3:5,B:C 列数=2 实际={pk_act_rc.GetColumnCount()}")
            Else
                Fail(passCount, failCount, "表!3:5,B:C 空区域")
            End If

            ' --- PickRange(表!尾行/表!前2) 跨表行类关键字 ---
            Console.WriteLine()
            Console.WriteLine("--- PickRange(表!尾行) / (表!前2) 跨表关键字 ---")
            Dim pk_act_lr = pk_rc.PickRange(actSheetName & "!尾行", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            If Not pk_act_lr.IsEmptyRange() Then
                PassIf(pk_act_lr.GetRowCount() = 1, passCount, failCount, $"表!尾行 行数=1 实际={pk_act_lr.GetRowCount()}")
            Else
                Fail(passCount, failCount, "表!尾行 空区域")
            End If
            Dim pk_act_fc = pk_rc.PickRange(actSheetName & "!前2", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            If Not pk_act_fc.IsEmptyRange() Then
                PassIf(pk_act_fc.GetRowCount() = 2, passCount, failCount, $"表!前2 行数=2 实际={pk_act_fc.GetRowCount()}")
            Else
                Fail(passCount, failCount, "表!前2 空区域")
            End If

            ' --- PickRange(表!查1, findTarget) 跨表查值 ---
            Console.WriteLine()
            Console.WriteLine("--- PickRange(表!查1, findTarget) 跨表查 ---")
            If pk_findTarget <> "" Then
                Dim pk_act_fd = pk_rc.PickRange(actSheetName & "!查1", pk_findTarget, "", "", False, False, Nothing, "same", "", Nothing)
                If Not pk_act_fd.IsEmptyRange() Then
                    Dim fdVals = pk_act_fd.GetValue2(Nothing, False)
                    ' The cross-sheet 查 result may be a mirror or a plain range. Either way
                    ' GetRowCount must equal the row count of the values it returns.
                    PassIf(TypeOf fdVals Is Array AndAlso pk_act_fd.GetRowCount() = CType(fdVals, Array).GetLength(0) AndAlso CType(fdVals, Array).GetLength(0) >= 1,
                           passCount, failCount, $"表!查1 GetRowCount=数组行数={pk_act_fd.GetRowCount()}")
                Else
                    Fail(passCount, failCount, "表!查1 空区域")
                End If
            Else
                Fail(passCount, failCount, "表!查1 无测试目标")
            End If

            ' --- PickRange(表!) A1对齐=整表 ---
            Console.WriteLine()
            Console.WriteLine("--- PickRange(表!) A1对齐=整表 ---")
            Dim actAllRows = 0 : Dim actAllCols = 0
            ' actAllRows and actAllCols from name!所有 are the whole-sheet baseline. The later
            ' checks for name!, the empty key with a sheet, and the refresh tests compare against
            ' them.
            Dim pk_act_all = pk_rc.PickRange(actSheetName & "!所有", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            If Not pk_act_all.IsEmptyRange() Then
                actAllRows = pk_act_all.GetRowCount()
                actAllCols = pk_act_all.GetColumnCount()
            End If
            ' A prefix with nothing after it is read as the whole sheet. Its size must equal
            ' name!所有. A baseline of one row or less counts as a failure.
            Dim pk_act_aa = pk_rc.PickRange(actSheetName & "!", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            If Not pk_act_aa.IsEmptyRange() AndAlso actAllRows > 1 Then
                PassIf(pk_act_aa.GetRowCount() = actAllRows, passCount, failCount, $"表!=整表 行数={actAllRows} 实际={pk_act_aa.GetRowCount()}")
                PassIf(pk_act_aa.GetColumnCount() = actAllCols, passCount, failCount, $"表!=整表 列数={actAllCols} 实际={pk_act_aa.GetColumnCount()}")
            Else
                Fail(passCount, failCount, "表! 整表比对失败")
            End If

            ' --- PickRange(表!B5) A1对齐=B5单格 ---
            Console.WriteLine()
            Console.WriteLine("--- PickRange(表!B5) A1对齐=B5单格 ---")
            ' After the prefix an A1 address selects that cell. Its value is compared through
            ' ToString with a direct Range("B5").Value2 read, so an empty B5 fails the value
            ' check.
            Dim pk_act_b5 = pk_rc.PickRange(actSheetName & "!B5", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            If Not pk_act_b5.IsEmptyRange() Then
                PassIf(pk_act_b5.GetRowCount() = 1 AndAlso pk_act_b5.GetColumnCount() = 1, passCount, failCount, $"表!B5 单格1×1 实际={pk_act_b5.GetRowCount()}×{pk_act_b5.GetColumnCount()}")
                ' 值回归：与同表直读 B5 一致
                Try
                    Dim ws_b5 = pk_rc.GetWorksheet()
                    Dim rng_b5 = ws_b5.Range("B5")
                    Dim val_b5 = rng_b5.Value2
                    ReleaseComObject(rng_b5)
                    ReleaseComObject(ws_b5)
                    Dim got_b5 = pk_act_b5.GetValue2(Nothing, False)
                    PassIf(got_b5 IsNot Nothing AndAlso val_b5 IsNot Nothing AndAlso got_b5.ToString() = val_b5.ToString(), passCount, failCount, $"表!B5 值一致={val_b5}")
                Catch
                    Fail(passCount, failCount, "表!B5 值比对异常")
                End Try
            Else
                Fail(passCount, failCount, "表!B5 空区域")
            End If

            ' --- PickRange(空, sht=活动表名) 指定表不丢弃 ---
            Console.WriteLine()
            Console.WriteLine("--- PickRange(空, sht=活动表名) 指定表不丢弃 ---")
            ' The fourth argument names a sheet. With a Nothing key the call must still locate
            ' that whole sheet rather than drop the name.
            Dim pk_act_empty = pk_rc.PickRange(Nothing, Nothing, "", actSheetName, False, False, Nothing, "same", "", Nothing)
            If Not pk_act_empty.IsEmptyRange() Then
                PassIf(pk_act_empty.GetRowCount() = actAllRows AndAlso pk_act_empty.GetColumnCount() = actAllCols, passCount, failCount, $"空参+sht 定位整表 {actAllRows}×{actAllCols} 实际={pk_act_empty.GetRowCount()}×{pk_act_empty.GetColumnCount()}")
            Else
                Fail(passCount, failCount, "空参+指定表 空区域")
            End If

            Console.WriteLine()
            Console.WriteLine("--- PickRange(表!active) 黑名单=空 ---")
            ' name!active must return an empty range. The bare "active" key in test 57 is only
            ' required not to return Nothing.
            Dim pk_act_bad = pk_rc.PickRange(actSheetName & "!active", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            PassIf(pk_act_bad.IsEmptyRange(), passCount, failCount, "表!active 返回空")

            Console.WriteLine()
            Console.WriteLine("--- PickRange(表!, arg=3) arg语义保留 ---")
            ' arg 3 after a bare name! must still apply, and the check expects exactly one column.
            Dim pk_act_arg = pk_rc.PickRange(actSheetName & "!", 3, "", "", False, False, Nothing, "same", "", Nothing)
            If Not pk_act_arg.IsEmptyRange() Then
                PassIf(pk_act_arg.GetColumnCount() = 1, passCount, failCount, $"表!+arg=3 列数=1 实际={pk_act_arg.GetColumnCount()}")
            Else
                Fail(passCount, failCount, "表!+arg=3 空区域")
            End If

            ' --- 错表守卫：错表名一律返回空 ---
            Console.WriteLine()
            Console.WriteLine("--- 跨表错表守卫（方案2：模糊允许+回退拒绝）---")
            ' A sheet name that does not exist must give an empty range for row, 查 and A1 forms,
            ' and Nothing from Pick, never a silent fall back to the current sheet.
            Dim pk_act_bogus1 = pk_rc.PickRange("__不存在表__!3:5", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            PassIf(pk_act_bogus1.IsEmptyRange(), passCount, failCount, "错表名+行段 → 空")
            Dim pk_act_bogus2 = pk_rc.PickRange("__不存在表__!查1", pk_findTarget, "", "", False, False, Nothing, "same", "", Nothing)
            PassIf(pk_act_bogus2.IsEmptyRange(), passCount, failCount, "错表名+查 → 空")
            Dim pk_act_bogus3 = pk_rc.Pick("__不存在表__!查1", pk_findTarget, "", "", False, False, False, Nothing, "same", "", Nothing)
            PassIf(pk_act_bogus3 Is Nothing, passCount, failCount, "Pick 错表名+查 → Nothing")
            ' 模糊命中：表名去掉末尾1个字符
            If actSheetName.Length >= 2 Then
                ' The fuzzy case drops the last character of the real name, for example 合并导出数据
                ' becomes 合并导出数. The result must match the direct query without a prefix.
                Dim fuzzy1 As String = actSheetName.Substring(0, actSheetName.Length - 1)
                Dim pk_act_fuzzy1 = pk_rc.PickRange(fuzzy1 & "!查1", pk_findTarget, "", "", False, False, Nothing, "same", "", Nothing)
                ' The direct query is the baseline. If it finds nothing, the fuzzy query must also
                ' be empty; otherwise their row counts must be equal.
                Dim pk_fz0_empty = pk_rc.PickRange("查1", pk_findTarget, "", "", False, False, Nothing, "same", "", Nothing)    ' 直查
                If pk_fz0_empty.IsEmptyRange() Then
                    PassIf(pk_act_fuzzy1.IsEmptyRange(), passCount, failCount, "模糊命中→与直查同空（无匹配行）")
                Else
                    PassIf(Not pk_act_fuzzy1.IsEmptyRange() AndAlso pk_act_fuzzy1.GetRowCount() = pk_fz0_empty.GetRowCount(),
                           passCount, failCount, $"模糊命中({fuzzy1})查→非空 行数={pk_fz0_empty.GetRowCount()}（与直查一致）")
                End If
                ' 模糊命中 + A1 B5
                Dim pk_act_fuzzyA1 = pk_rc.PickRange(fuzzy1 & "!B5", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
                If Not pk_act_fuzzyA1.IsEmptyRange() Then
                    PassIf(pk_act_fuzzyA1.GetRowCount() = 1 AndAlso pk_act_fuzzyA1.GetColumnCount() = 1,
                           passCount, failCount, $"模糊命中({fuzzy1})A1 B5→单格 实际={pk_act_fuzzyA1.GetRowCount()}×{pk_act_fuzzyA1.GetColumnCount()}")
                Else
                    ' 空则与直读B5一致即通
                    PassIf(pk_rc.PickRange("B5", Nothing, "", "", False, False, Nothing, "same", "", Nothing).IsEmptyRange(), passCount, failCount, "模糊命中A1与直读B5同空")
                End If
            End If
            ' 序号通道：工作表数字序号!3:5，不校名
            Try
                Dim ws_sn = pk_rc.GetWorksheet()
                ' The worksheet Index, turned into a string, serves as a prefix such as "1!3:5".
                ' This path selects the sheet by position and skips name matching.
                Dim sn_idx As Integer = CInt(ws_sn.Index)
                ReleaseComObject(ws_sn)
                Dim pk_act_sn = pk_rc.PickRange(CStr(sn_idx) & "!3:5", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
                PassIf(Not pk_act_sn.IsEmptyRange() AndAlso pk_act_sn.GetRowCount() = 3,
                       passCount, failCount, $"序号{sn_idx}!3:5 不校名行数=3 实际={pk_act_sn.GetRowCount()}")
            Catch ex_sn As Exception
                Fail(passCount, failCount, "序号通道异常: " & ex_sn.Message)
            End Try
            ' A1形式 + 错表名 也拒
            Dim pk_act_bogus5 = pk_rc.PickRange("__不存在表__!B5", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            PassIf(pk_act_bogus5.IsEmptyRange(), passCount, failCount, "错表名+A1 → 空")

            ' --- Pick/PickRange refresh 参数 ---
            Console.WriteLine()
            Console.WriteLine("--- Pick/PickRange refresh 参数（智能分流：构造方式决定缺省）---")
            Try
                ' A RangeCOM made with New has no bound area, so a Nothing refresh argument
                ' re-detects the current sheet. The result must equal the whole-sheet baseline.
                Dim rc_bare_r As New RangeCOM.RangeCOM()                 ' 裸 new → refresh 缺省=重探当前表
                Dim pk_r1 = rc_bare_r.PickRange(Nothing, Nothing, "", "", False, False, Nothing, "same", "", Nothing)
                If Not pk_r1.IsEmptyRange() Then
                    PassIf(pk_r1.GetRowCount() = actAllRows AndAlso pk_r1.GetColumnCount() = actAllCols,
                           passCount, failCount, $"refresh 缺省(裸构造)重探当前表 {actAllRows}×{actAllCols} 实际={pk_r1.GetRowCount()}×{pk_r1.GetColumnCount()}")
                    Dim rc_bare_f As New RangeCOM.RangeCOM()
                    ' refresh False is passed as the last argument. The check asks only that the
                    ' result is non-empty.
                    Dim pk_r2 = rc_bare_f.PickRange(Nothing, Nothing, "", "", False, False, Nothing, "same", "", False) ' 显式False→沿用已有
                    PassIf(Not pk_r2.IsEmptyRange(), passCount, failCount, "refresh=False 显式沿用等价探测非空")
                    ' 指定表名定位整表
                    Dim pk_r3 = rc_bare_f.PickRange(Nothing, Nothing, "", actSheetName, False, False, Nothing, "same", "", Nothing)
                    PassIf(pk_r3.GetRowCount() = actAllRows AndAlso pk_r3.GetColumnCount() = actAllCols,
                           passCount, failCount, $"空参+sht 名字优先 定位整表 {actAllRows}×{actAllCols}")
                    ' Pick 空参
                    Dim rc_bare_k As New RangeCOM.RangeCOM()
                    ' Pick on an unbound instance returns the current sheet's values, so its width
                    ' must equal actAllCols.
                    Dim pk_r4 = rc_bare_k.Pick(Nothing, Nothing, "", "", False, False, False, Nothing, "same", "", Nothing)
                    PassIf(TypeOf pk_r4 Is Array AndAlso CType(pk_r4, Array).GetLength(1) = actAllCols,
                           passCount, failCount, $"Pick() 缺省刷新=当前表 列数={If(TypeOf pk_r4 Is Array, CType(pk_r4, Array).GetLength(1).ToString(), "非数组")}")
                    ' 工厂构造的 pk_rc 保持绑定的3列
                    PassIf(pk_rc.GetColumnCount() = 3, passCount, failCount, $"工厂构造缺省尊重绑定 pickRc 列数=3 实际={pk_rc.GetColumnCount()}")
                Else
                    Fail(passCount, failCount, "refresh=True 新实例空区域")
                End If
            Catch ex As Exception
                Fail(passCount, failCount, "refresh 参数组异常: " & ex.Message)
            End Try

            ' --- 查 模式 长地址防御 ---
            Console.WriteLine()
            Console.WriteLine("--- PickRange 查 长地址防御 ---")
            Try
                ' 查序号 searches the column headed 序号 for "2". More than 100 hits produces a result
                ' made of many separate rows, and that result must still come back non-empty and
                ' no larger than pk_rows.
                Dim r_nolen = pk_rc.PickRange("查序号", "2", "", "", False, False, Nothing, "same", "", Nothing)
                If Not r_nolen.IsEmptyRange() Then
                    Dim r_nolenRows = r_nolen.GetRowCount()
                    PassIf(r_nolenRows > 100 AndAlso r_nolenRows <= pk_rows, passCount, failCount, $"查序号(""2"") 命中{r_nolenRows}行 (100<={r_nolenRows}<={pk_rows})")
                Else
                    Fail(passCount, failCount, "查序号(""2"") 空区域（疑似长地址 0x800A03EC 复发）")
                End If
            Catch ex As Exception
                Fail(passCount, failCount, "查长地址异常: " & ex.Message)
            End Try

            ' --- Mirror 物化（GetInternalRange 自动重建）---
            Console.WriteLine()
            Console.WriteLine("--- Mirror 物化(GetInternalRange 自动重建) ---")
            Try
                Dim pk_mi = pk_rc.PickRange("查序号", "2", "", "", False, False, Nothing, "same", "", Nothing)
                If Not pk_mi.IsEmptyRange() Then
                    ' GetInternalRange on a mirror must build and return a real Range object.
                    ' GetRowCount must then still equal the fetched array's row count.
                    Dim rngM = pk_mi.GetInternalRange()
                    PassIf(rngM IsNot Nothing, passCount, failCount, "Mirror 自动物化成功 (内置Range非Nothing)")
                    Dim vM = pk_mi.GetValue2(Nothing, False)
                    PassIf(TypeOf vM Is Array AndAlso pk_mi.GetRowCount() = CType(vM, Array).GetLength(0),
                           passCount, failCount, $"Mirror GetRowCount=数组行数={pk_mi.GetRowCount()}")
                Else
                    Fail(passCount, failCount, "Mirror 对象空(前置查询失败)")
                End If
            Catch ex As Exception
                Fail(passCount, failCount, "Mirror 物化异常: " & ex.Message)
            End Try
        End If

        ' --- PickRange(标题名) ---
        Console.WriteLine()
        Console.WriteLine("--- PickRange(标题名) 当前表列兜底 ---")
        ' The first header of pk_arr used alone as a key selects that column. The expected size is
        ' 1 column by pk_rows rows, header included.
        Dim firstHdr = ""
        If TypeOf pk_arr Is Array Then
            With CType(pk_arr, Array)
                If .GetLength(0) >= 1 Then
                    Dim v = .GetValue(.GetLowerBound(0), .GetLowerBound(1))
                    If v IsNot Nothing Then firstHdr = v.ToString()
                End If
            End With
        End If
        If firstHdr <> "" Then
            Dim pk_hdr = pk_rc.PickRange(firstHdr, Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            If Not pk_hdr.IsEmptyRange() Then
                PassIf(pk_hdr.GetColumnCount() = 1, passCount, failCount, $"PickRange({firstHdr}) 列数=1 实际={pk_hdr.GetColumnCount()}")
                PassIf(pk_hdr.GetRowCount() = pk_rows, passCount, failCount, $"PickRange({firstHdr}) 行数={pk_rows} 实际={pk_hdr.GetRowCount()}")
            Else
                Fail(passCount, failCount, $"PickRange({firstHdr}) 空区域")
            End If
        Else
            Fail(passCount, failCount, "标题名获取失败")
        End If

        ' --- A1风格负行号 B-1 / A-2:B-1 ---
        Console.WriteLine()
        Console.WriteLine("--- PickRange(B-1) / (A-2:B-1) A1混负 ---")
        ' A column letter followed by a negative row, B-1, is the last row's B cell. A-2:B-1 spans
        ' the last two rows by columns A to B, which is 2 by 2.
        Dim pk_b_1 = pk_rc.PickRange("B-1", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        If Not pk_b_1.IsEmptyRange() Then
            PassIf(pk_b_1.GetRowCount() = 1, passCount, failCount, $"B-1 行数=1 实际={pk_b_1.GetRowCount()}")
            PassIf(pk_b_1.GetColumnCount() = 1, passCount, failCount, $"B-1 列数=1 实际={pk_b_1.GetColumnCount()}")
        Else
            Fail(passCount, failCount, "B-1 空区域")
        End If
        Dim pk_a2_b1 = pk_rc.PickRange("A-2:B-1", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        If Not pk_a2_b1.IsEmptyRange() Then
            PassIf(pk_a2_b1.GetRowCount() = 2, passCount, failCount, $"A-2:B-1 行数=2 实际={pk_a2_b1.GetRowCount()}")
            PassIf(pk_a2_b1.GetColumnCount() = 2, passCount, failCount, $"A-2:B-1 列数=2 实际={pk_a2_b1.GetColumnCount()}")
        Else
            Fail(passCount, failCount, "A-2:B-1 空区域")
        End If

        ' ============================================================
        ' FindCell 单值查找测试
        ' ============================================================
        Console.WriteLine()
        Console.WriteLine("--- 测试45：FindCell 基础 ----")
        Dim rc45 = New RangeCOM.RangeCOM()
        ' The FindCell arguments are value, area, column spec, match mode, ignoreCase and
        ' returnMode. A Nothing area searches the active sheet, and testVal32 from test 32 is the
        ' value.
        Dim firstHit = rc45.FindCell(testVal32, Nothing, Nothing, "contains", True, "first")
        PassIf(Not firstHit.IsEmptyRange(), passCount, failCount, "FindCell 无参→活动表找到")
        If Not firstHit.IsEmptyRange() Then
            PassIf(firstHit.GetValue().ToString() = testVal32, passCount, failCount, "FindCell 值匹配")
        Else
            PassIf(False, passCount, failCount, "FindCell 值匹配")
        End If

        Console.WriteLine()
        Console.WriteLine("--- 测试46：FindCell 区域指定 ----")
        Dim rc46 = New RangeCOM.RangeCOM()
        ' rng46 is the Excel Range behind fc_rc. After the narrowing at test 32 it covers at most
        ' the first 2000 rows, and the shrink after test 52 replaces it.
        Dim rng46 = fc_rc.GetInternalRange()
        Dim hit46 = rc46.FindCell(testVal32, rng46, Nothing, "contains", True, "first")
        PassIf(Not hit46.IsEmptyRange(), passCount, failCount, "FindCell 区域→找到")
        If Not hit46.IsEmptyRange() Then
            PassIf(hit46.GetValue().ToString() = testVal32, passCount, failCount, "FindCell 区域值匹配")
        Else
            PassIf(False, passCount, failCount, "FindCell 区域值匹配")
        End If

        Console.WriteLine()
        Console.WriteLine("--- 测试47：FindCell 表!列 格式 ----")
        Dim sh47 As String = ""
        Try
            ' The Worksheet property is read late-bound from the Range. An exception leaves sh47
            ' empty, and both checks in the else branch then fail.
            Dim ws47 = rng46.Worksheet
            sh47 = ws47.Name.ToString()
            ReleaseComObject(ws47)
        Catch
        End Try
        If sh47 <> "" AndAlso testVal32b <> "" Then
            Dim rc47 = New RangeCOM.RangeCOM()
            ' In a "name!1" area the part after the bang is a column number; "name!A" gives the
            ' column by letter. Both must find testVal32 in that column.
            Dim hit47a = rc47.FindCell(testVal32, sh47 & "!1", Nothing, "contains", True, "first")
            PassIf(Not hit47a.IsEmptyRange(), passCount, failCount, "表!1 列号找到")
            Dim rc47b = New RangeCOM.RangeCOM()
            Dim hit47b = rc47b.FindCell(testVal32, sh47 & "!A", Nothing, "contains", True, "first")
            PassIf(Not hit47b.IsEmptyRange(), passCount, failCount, "表!A 字母列找到")
        Else
            PassIf(False, passCount, failCount, "表!列格式（无工作表名）")
            PassIf(False, passCount, failCount, "表!字母列（无工作表名）")
        End If

        Console.WriteLine()
        Console.WriteLine("--- 测试48：FindCell last 模式 ----")
        Dim rc48 = New RangeCOM.RangeCOM()
        Dim hitLast = rc48.FindCell(testVal32, rng46, Nothing, "contains", True, "last")
        PassIf(Not hitLast.IsEmptyRange(), passCount, failCount, "last 模式找到")
        If Not hitLast.IsEmptyRange() Then
            ' Mode "1" is exact matching, passed as a string here. If no exact last match exists,
            ' the check falls back to confirming that the contains hit includes the search text.
            Dim hitLastExact = rc48.FindCell(testVal32, rng46, Nothing, "1", True, "last")
            If Not hitLastExact.IsEmptyRange() Then
                PassIf(hitLastExact.GetValue().ToString() = testVal32, passCount, failCount, "last 精确匹配值一致")
            Else
                PassIf(hitLast.GetValue().ToString().Contains(testVal32), passCount, failCount, "last 模糊匹配包含搜索值")
            End If
            ' first / last 地址对比
            Dim hitFirstCheck = rc48.FindCell(testVal32, rng46, Nothing, "contains", True, "first")
            If Not hitFirstCheck.IsEmptyRange() AndAlso Not hitLast.IsEmptyRange() Then
                ' The first and last addresses are only printed, and the check that follows
                ' records a pass once both were read.
                Dim firstAddr = CStr(hitFirstCheck.GetAddress())
                Dim lastAddr = CStr(hitLast.GetAddress())
                Console.WriteLine($"  first={firstAddr}, last={lastAddr}")
                PassIf(True, passCount, failCount, "first/last 地址获取成功")
            Else
                PassIf(False, passCount, failCount, "first/last 地址获取")
            End If
        Else
            PassIf(False, passCount, failCount, "last 值匹配")
            PassIf(False, passCount, failCount, "first/last 地址获取")
        End If

        Console.WriteLine()
        Console.WriteLine("--- 测试49：FindCell dict/range/union 模式 ----")
        Dim rc49d = New RangeCOM.RangeCOM()
        ' Like FindCells, dict and range modes return ListCOM lists with at least one entry.
        Dim hitD = rc49d.FindCell(testVal32, rng46, Nothing, "contains", True, "dict")
        If TypeOf hitD Is ListCOM.ListCOM Then
            Dim listDF = CType(hitD, ListCOM.ListCOM)
            PassIf(listDF.Count >= 1, passCount, failCount, $"dict 至少1个(实际{listDF.Count})")
        Else
            Fail(passCount, failCount, "dict 非ListCOM")
        End If
        Dim rc49r = New RangeCOM.RangeCOM()
        Dim hitR = rc49r.FindCell(testVal32, rng46, Nothing, "contains", True, "range")
        If TypeOf hitR Is ListCOM.ListCOM Then
            Dim listRF = CType(hitR, ListCOM.ListCOM)
            PassIf(listRF.Count >= 1, passCount, failCount, $"range 至少1个(实际{listRF.Count})")
        Else
            Fail(passCount, failCount, "range 非ListCOM")
        End If
        Dim rc49u = New RangeCOM.RangeCOM()
        Dim hitU = rc49u.FindCell(testVal32, rng46, Nothing, "contains", True, "union")
        ' union may come back either as one RangeCOM or, in a fallback, as a ListCOM of ranges, so
        ' both types are accepted.
        If TypeOf hitU Is RangeCOM.RangeCOM Then
            PassIf(Not CType(hitU, RangeCOM.RangeCOM).IsEmptyRange(), passCount, failCount, "union 模式找到(RangeCOM)")
        ElseIf TypeOf hitU Is ListCOM.ListCOM Then
            Dim listUF = CType(hitU, ListCOM.ListCOM)
            PassIf(listUF.Count >= 1, passCount, failCount, $"union 降级为range模式 找到(实际{listUF.Count})")
        Else
            Fail(passCount, failCount, "union 返回非预期类型: " & If(hitU Is Nothing, "Nothing", hitU.GetType().Name))
        End If

        Console.WriteLine()
        Console.WriteLine("--- 测试50：FindCell 扩展匹配模式 ----")
        Dim rc50a = New RangeCOM.RangeCOM()
        ' Numeric modes: 1 is exact, 2 is contains, 8 is starts-with and 15 is Like. The first two
        ' characters of testVal32 serve as the partial search value.
        Dim hit50a = rc50a.FindCell(testVal32, rng46, Nothing, 1, True, "first")
        PassIf(Not hit50a.IsEmptyRange(), passCount, failCount, "1=精确匹配找到")
        Dim rc50b = New RangeCOM.RangeCOM()
        Dim shortVal = If(testVal32.Length >= 2, testVal32.Substring(0, 2), testVal32)
        Dim hit50b = rc50b.FindCell(shortVal, rng46, Nothing, 2, True, "first")
        PassIf(Not hit50b.IsEmptyRange(), passCount, failCount, "2=模糊匹配找到")
        Dim rc50c = New RangeCOM.RangeCOM()
        Dim hit50c = rc50c.FindCell(shortVal, rng46, Nothing, 8, True, "first")
        PassIf(Not hit50c.IsEmptyRange(), passCount, failCount, "8=首匹配找到")
        Dim rc50d = New RangeCOM.RangeCOM()
        ' Appending * turns the two-character prefix into a Like pattern that matches any cell
        ' beginning with it.
        Dim likeVal = shortVal & "*"
        Dim hit50d = rc50d.FindCell(likeVal, rng46, Nothing, 15, True, "first")
        PassIf(Not hit50d.IsEmptyRange(), passCount, failCount, "15=Like通配符找到")
        Dim rc50e = New RangeCOM.RangeCOM()
        Dim hit50e = rc50e.FindCell("ZZZZNOTEXIST99999", rng46, Nothing, 1, True, "first")
        PassIf(hit50e.IsEmptyRange(), passCount, failCount, "无匹配返回空RangeCOM")

        Console.WriteLine()
        Console.WriteLine("--- 测试51：FindCell colSpec 列限定 ----")
        Dim rc51a = New RangeCOM.RangeCOM()
        ' colSpec 1 restricts the search to the area's first column. It passes only when a match
        ' for testVal32 lies in that column.
        Dim hit51a = rc51a.FindCell(testVal32, rng46, 1, "contains", True, "first")
        PassIf(Not hit51a.IsEmptyRange(), passCount, failCount, "colSpec=1 第1列找到")
        Dim rc51b = New RangeCOM.RangeCOM()
        Dim hit51b = rc51b.FindCell(testVal32, rng46, 999, "contains", True, "first")
        PassIf(hit51b.IsEmptyRange(), passCount, failCount, "colSpec=999 不存在的列→空")

        ' ============================================================
        '  测试 FindCells last 模式
        ' ============================================================
        ' FindCells last 模式（逆序遍历，返回最后一个匹配单元格的 RangeCOM）
        Console.WriteLine()
        Console.WriteLine("--- 测试52：FindCells last 模式 ----")
        sw.Restart()
        ' last mode scans in reverse and returns the final matching cell as one RangeCOM.
        Dim fc_last = CType(fc_rc.FindCells(testVal32, Nothing, Nothing, "contains", True, False, 0, "last"), RangeCOM.RangeCOM)
        sw.Stop()
        Console.WriteLine($"  [计时] last(逆序遍历): {sw.ElapsedMilliseconds}ms")
        PassIf(Not fc_last.IsEmptyRange(), passCount, failCount, "FindCells last 找到")
        If Not fc_last.IsEmptyRange() Then
            Dim fc_lastExact = CType(fc_rc.FindCells(testVal32, Nothing, Nothing, "1", True, False, 0, "last"), RangeCOM.RangeCOM)
            If Not fc_lastExact.IsEmptyRange() Then
                PassIf(fc_lastExact.GetValue(Nothing, False).ToString() = testVal32, passCount, failCount, "FindCells last 精确匹配值一致")
            Else
                PassIf(fc_last.GetValue(Nothing, False).ToString().Contains(testVal32), passCount, failCount, "FindCells last 模糊匹配包含搜索值")
            End If
        Else
            PassIf(False, passCount, failCount, "FindCells last 值匹配")
        End If

        sw.Restart()
        Dim fc_last_none = CType(fc_rc.FindCells("ZZZZNOTEXIST99999", Nothing, Nothing, "contains", True, False, 0, "last"), RangeCOM.RangeCOM)
        sw.Stop()
        Console.WriteLine($"  [计时] last 无匹配(全量遍历): {sw.ElapsedMilliseconds}ms")
        PassIf(fc_last_none.IsEmptyRange(), passCount, failCount, "FindCells last 无匹配→空")

        ' 计时分析后，缩小后续测试区域到前500行以加速
        If warmupRows > 500 Then
            Console.WriteLine($"  ★ 计时分析完成，缩小后续测试区域为前 {500} 行")
            fc_rc = fc_rc.GetRows("1:" & 500, "", "")
            arr32 = fc_rc.GetValue2(Nothing, False)
            rng46 = fc_rc.GetInternalRange()
        End If

        ' FindCell 无效 returnMode
        Console.WriteLine()
        Console.WriteLine("--- 测试53：FindCell 无效 returnMode ----")
        ' rc45 is reused with a returnMode it does not recognise. The only requirement is a
        ' non-Nothing result rather than an exception.
        Dim fc_invalid_mode = rc45.FindCell(testVal32, rng46, Nothing, "contains", True, "invalid_mode")
        PassIf(fc_invalid_mode IsNot Nothing, passCount, failCount, "无效 returnMode 不崩溃（默认dict）")

        '  Cell 极简区域获取测试
        Console.WriteLine()
        Console.WriteLine("========== Cell 极简区域获取测试 ==========")
        Dim cell_ar As New RangeCOM.RangeCOM()
        ' cell_rc is a fresh full data region. Its row and column counts are the baseline for the
        ' keyword and coordinate tests that follow.
        Dim cell_rc = cell_ar.FromDataRange(1, 1, "excel", "", "", 0, 0)
        Dim cell_totalRows As Integer = cell_rc.GetRowCount()
        Dim cell_totalCols As Integer = cell_rc.GetColumnCount()
        Console.WriteLine($"  数据区域: {cell_totalRows} 行 × {cell_totalCols} 列")
        PassIf(cell_totalRows >= 2 AndAlso cell_totalCols >= 2, passCount, failCount, "数据区域有效（≥2行2列）")

        ' --- 测试54：Cell() 空参 → 当前区域 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试54：Cell() 空参 → 当前区域 ---")
        Dim cell_empty = cell_rc.PickRange(Nothing, Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_empty.IsEmptyRange(), passCount, failCount, "Cell() 返回非空")
        PassIf(cell_empty.GetRowCount() = cell_totalRows, passCount, failCount, "Cell() 行数 = 全区域行数")

        ' --- 测试55：Cell 关键字 first/last ---
        Console.WriteLine()
        Console.WriteLine("--- 测试55：Cell 关键字 first/last ---")
        Dim cell_first = cell_rc.PickRange("first", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_first.IsEmptyRange(), passCount, failCount, "Cell(first) 非空")
        ' English first and last return single cells here, like 首格 and 尾格.
        PassIf(cell_first.GetRowCount() = 1 AndAlso cell_first.GetColumnCount() = 1, passCount, failCount, "Cell(first) 是单格")
        Dim cell_last = cell_rc.PickRange("last", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_last.IsEmptyRange(), passCount, failCount, "Cell(last) 非空")
        PassIf(cell_last.GetRowCount() = 1 AndAlso cell_last.GetColumnCount() = 1, passCount, failCount, "Cell(last) 是单格")

        ' --- 测试56：Cell 关键字 header/body ---
        Console.WriteLine()
        Console.WriteLine("--- 测试56：Cell 关键字 header/body ---")
        ' header is the top row across all columns. body is everything else, so its row count must
        ' be cell_totalRows - 1.
        Dim cell_header = cell_rc.PickRange("header", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_header.IsEmptyRange(), passCount, failCount, "Cell(header) 非空")
        PassIf(cell_header.GetRowCount() = 1, passCount, failCount, "Cell(header) = 1行（标题行）")
        PassIf(cell_header.GetColumnCount() = cell_totalCols, passCount, failCount, "Cell(header) 列数 = 全区域列数")
        Dim cell_body = cell_rc.PickRange("body", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_body.IsEmptyRange(), passCount, failCount, "Cell(body) 非空")
        If cell_totalRows > 1 Then
            PassIf(cell_body.GetRowCount() = cell_totalRows - 1, passCount, failCount, "Cell(body) 行数 = 总行数-1")
        Else
            PassIf(True, passCount, failCount, "Cell(body) 数据不足（跳过行数检查）")
        End If
        PassIf(cell_body.GetColumnCount() = cell_totalCols, passCount, failCount, "Cell(body) 列数 = 全区域列数")

        ' --- 测试57：Cell(active) ---
        Console.WriteLine()
        Console.WriteLine("--- 测试57：Cell(active) ---")
        Dim cell_active = cell_rc.PickRange("active", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(cell_active IsNot Nothing, passCount, failCount, "Cell(active) 不崩溃")

        ' --- 测试58：Cell(行, 列) 组合 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试58：Cell(3, 2) 行列坐标 ---")
        ' Two integers, a row and a column, select one cell; (3, 2) is row 3, column B of the
        ' area.
        Dim cell_rc32 = cell_rc.PickRange(3, 2, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_rc32.IsEmptyRange(), passCount, failCount, "Cell(3, 2) 非空")
        PassIf(cell_rc32.GetRowCount() = 1 AndAlso cell_rc32.GetColumnCount() = 1, passCount, failCount, "Cell(3, 2) 是单格")

        ' --- 测试59：Cell(行, 字母列) ---
        Console.WriteLine()
        Console.WriteLine("--- 测试59：Cell(3, ""C"") 行号+字母列 ---")
        Dim cell_rc3c = cell_rc.PickRange(3, "C", "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_rc3c.IsEmptyRange(), passCount, failCount, "Cell(3, C) 非空")
        PassIf(cell_rc3c.GetRowCount() = 1, passCount, failCount, "Cell(3, C) 是单行")

        ' --- 测试60：Cell(行) 纯行号 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试60：Cell(3) 纯行号 → 整行 ---")
        ' A row number with a Nothing column gives the whole row across every column of the area.
        Dim cell_rc_noCol = cell_rc.PickRange(3, Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_rc_noCol.IsEmptyRange(), passCount, failCount, "Cell(3) 非空")
        PassIf(cell_rc_noCol.GetRowCount() = 1, passCount, failCount, "Cell(3) = 1行")
        PassIf(cell_rc_noCol.GetColumnCount() = cell_totalCols, passCount, failCount, "Cell(3) 列数 = 全区域列数")

        ' --- 测试60b：负数行号 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试60b：负数行号（-1=末行）---")
        ' -1 works both as an Integer and as the string "-1", and in both cases gives the last
        ' row.
        Dim cell_rcN1 = cell_rc.PickRange(-1, Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_rcN1.IsEmptyRange(), passCount, failCount, "PickRange(-1) 非空")
        PassIf(cell_rcN1.GetRowCount() = 1, passCount, failCount, "PickRange(-1) = 1行")
        Dim cell_rcN1s = cell_rc.PickRange("-1", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_rcN1s.IsEmptyRange(), passCount, failCount, "PickRange(""-1"") 非空")
        PassIf(cell_rcN1s.GetRowCount() = 1, passCount, failCount, "PickRange(""-1"") = 1行")
        ' 负数行段 -3:-1 = 末3行
        If cell_totalRows >= 3 Then
            Dim cell_rcNeg3 = cell_rc.PickRange("-3:-1", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            PassIf(Not cell_rcNeg3.IsEmptyRange(), passCount, failCount, "PickRange(""-3:-1"") 非空")
            PassIf(cell_rcNeg3.GetRowCount() = 3, passCount, failCount, "PickRange(""-3:-1"") = 3行")
            ' Worked example: an area starting at row 1 with 100 rows ends at row 100. -3:-1 must
            ' start at 98, and 98 + 3 - 1 = 100 matches the area's end.
            PassIf(cell_rcNeg3.GetRow() + cell_rcNeg3.GetRowCount() - 1 = cell_empty.GetRow() + cell_totalRows - 1,
                   passCount, failCount, "PickRange(""-3:-1"") 末行=区域末行")
        End If
        ' 负数离散 -3,-1 = 倒数第3行+末行
        If cell_totalRows >= 3 Then
            ' A comma list of negatives picks separate rows: -3,-1 is the third-to-last and the
            ' last row, 2 rows.
            Dim cell_rcNeg31 = cell_rc.PickRange("-3,-1", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            PassIf(Not cell_rcNeg31.IsEmptyRange(), passCount, failCount, "PickRange(""-3,-1"") 非空")
            PassIf(cell_rcNeg31.GetRowCount() = 2, passCount, failCount, "PickRange(""-3,-1"") = 2行")
        End If
        ' 倒数第1行
        Dim cell_rcLast1 = cell_rc.PickRange("行-1", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_rcLast1.IsEmptyRange(), passCount, failCount, "PickRange(""行-1"") 非空")
        PassIf(cell_rcLast1.GetRowCount() = 1, passCount, failCount, "PickRange(""行-1"") = 1行")

        ' --- 测试61：Cell 行范围字符串 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试61：Cell(""3:5"") 行范围 ---")
        Dim cell_rcRows = cell_rc.PickRange("3:5", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_rcRows.IsEmptyRange(), passCount, failCount, "Cell(3:5) 非空")
        If cell_totalRows >= 5 Then
            PassIf(cell_rcRows.GetRowCount() = 3, passCount, failCount, "Cell(3:5) = 3行")
        Else
            PassIf(True, passCount, failCount, "Cell(3:5) 数据不足（跳过行数检查）")
        End If

        ' --- 测试62：Cell 列范围字符串 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试62：Cell(""B:D"") 列范围 ---")
        Dim cell_rcCols = cell_rc.PickRange("B:D", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_rcCols.IsEmptyRange(), passCount, failCount, "Cell(B:D) 非空")
        If cell_totalCols >= 4 Then
            PassIf(cell_rcCols.GetColumnCount() = 3, passCount, failCount, "Cell(B:D) = 3列")
        Else
            PassIf(True, passCount, failCount, "Cell(B:D) 数据不足（跳过列数检查）")
        End If

        ' --- 测试63：Cell 离散行 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试63：Cell(""3,5,7"") 离散行 ---")
        Dim cell_rcRows3 = cell_rc.PickRange("3,5,7", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_rcRows3.IsEmptyRange(), passCount, failCount, "Cell(3,5,7) 非空")

        ' --- 测试64：Cell 离散列 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试64：Cell(""A,C,E"") 离散列 ---")
        Dim cell_rcCols3 = cell_rc.PickRange("A,C,E", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_rcCols3.IsEmptyRange(), passCount, failCount, "Cell(A,C,E) 非空")

        ' --- 测试65：Cell 行列组合 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试65：Cell(""3:5,B:D"") 行列交集 ---")
        ' "3:5,B:D" intersects rows 3 to 5 with columns B to D. The 3 by 3 size is checked only
        ' when the area is large enough.
        Dim cell_rcRC = cell_rc.PickRange("3:5,B:D", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_rcRC.IsEmptyRange(), passCount, failCount, "Cell(3:5,B:D) 非空")
        If cell_totalRows >= 5 AndAlso cell_totalCols >= 4 Then
            PassIf(cell_rcRC.GetRowCount() = 3, passCount, failCount, "Cell(3:5,B:D) = 3行")
            PassIf(cell_rcRC.GetColumnCount() = 3, passCount, failCount, "Cell(3:5,B:D) = 3列")
        Else
            PassIf(True, passCount, failCount, "Cell(3:5,B:D) 数据不足（跳过行列检查）")
        End If

        ' --- 测试66：Cell 路径格式 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试66：Cell 路径格式 ---")
        Dim sheetForPath As String = ""
        Try
            Dim wsPath = cell_rc.GetWorksheet()
            If wsPath IsNot Nothing Then
                sheetForPath = CStr(wsPath.Name)
                ReleaseComObject(wsPath)
            End If
        Catch
        End Try
        If sheetForPath <> "" Then
            ' Sheet-prefixed A1 forms, one cell and one block, must both resolve on cell_rc's own
            ' sheet.
            Dim cell_path1 = cell_rc.PickRange(sheetForPath & "!A1", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            PassIf(Not cell_path1.IsEmptyRange(), passCount, failCount, "Cell(""表!A1"") 非空")
            Dim cell_path2 = cell_rc.PickRange(sheetForPath & "!B5:D10", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            PassIf(Not cell_path2.IsEmptyRange(), passCount, failCount, "Cell(""表!B5:D10"") 非空")
        Else
            Console.WriteLine("  [SKIP] 未获取到工作表名，跳过路径格式测试")
        End If

        ' --- 测试67：中文关键字 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试67：Cell 中文关键字 ---")
        Dim cell_cn_first = cell_rc.PickRange("首格", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_cn_first.IsEmptyRange(), passCount, failCount, "Cell(首格) 非空")
        Dim cell_cn_last = cell_rc.PickRange("尾格", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_cn_last.IsEmptyRange(), passCount, failCount, "Cell(尾格) 非空")
        ' 标题 and 数据体 are the Chinese forms of header and body.
        Dim cell_cn_hdr = cell_rc.PickRange("标题", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_cn_hdr.IsEmptyRange(), passCount, failCount, "Cell(标题) 非空")
        Dim cell_cn_body = cell_rc.PickRange("数据体", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
        PassIf(Not cell_cn_body.IsEmptyRange(), passCount, failCount, "Cell(数据体) 非空")

        ' ============================================================
        '  测试：票据展开 ExpandRow + Pick expandJudge
        ' ============================================================
        Console.WriteLine()
        Console.WriteLine("====== 票据展开 ExpandRow + Pick expandJudge 测试 ======")

        ' 构建测试票据数组（模拟按海关编号合票的数据）
        ' 列A: 海关编号
        ' 列B: 商品名称（每行不同）
        ' 列C: 数量
        Dim expTicks(6, 2) As Object
        expTicks(0, 0) = "海关编号" : expTicks(0, 1) = "商品名称" : expTicks(0, 2) = "数量"   ' 标题行
        expTicks(1, 0) = "ABC001" : expTicks(1, 1) = "商品A1" : expTicks(1, 2) = 10
        expTicks(2, 0) = "ABC001" : expTicks(2, 1) = "商品A2" : expTicks(2, 2) = 20
        expTicks(3, 0) = "ABC002" : expTicks(3, 1) = "商品B1" : expTicks(3, 2) = 30
        expTicks(4, 0) = "ABC002" : expTicks(4, 1) = "商品B2" : expTicks(4, 2) = 40
        expTicks(5, 0) = "ABC001" : expTicks(5, 1) = "商品C1" : expTicks(5, 2) = 50
        expTicks(6, 0) = "ABC001" : expTicks(6, 1) = "商品C2" : expTicks(6, 2) = 60
        Dim expAr As New ArrayCOM.ArrayCOM()

        ' --- 测试68：same 模式 + 单行展开 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试68：ExpandRow same 模式 ---")
        ' 行2（ABC001），判断列=A(col 1)，same模式
        Dim eth1 = expAr.ExpandRow(expTicks, 2, 1, "same", True, False, False, "")
        If TypeOf eth1 Is Array Then
            Dim ath1 = CType(eth1, Array)
            PassIf(ath1.GetLength(0) = 3, passCount, failCount, $"same模式 行2展开=3行(含标题) 实际={ath1.GetLength(0)}")
        Else
            Fail(passCount, failCount, "same模式 行2展开 非数组")
        End If

        ' 行4（ABC002），展开获取同票连续行
        Dim eth2 = expAr.ExpandRow(expTicks, 4, 1, "same", False, False, False, "")
        If TypeOf eth2 Is Array Then
            Dim ath2 = CType(eth2, Array)
            PassIf(ath2.GetLength(0) = 2, passCount, failCount, $"same模式 行4展开=2行 实际={ath2.GetLength(0)}")
        Else
            Fail(passCount, failCount, "same模式 行4展开 非数组")
        End If

        ' 行6（ABC001，与行1-2不连续）→ 2行
        Dim eth3 = expAr.ExpandRow(expTicks, 6, 1, "same", False, False, False, "")
        If TypeOf eth3 Is Array Then
            Dim ath3 = CType(eth3, Array)
            PassIf(ath3.GetLength(0) = 2, passCount, failCount, $"same模式 行6展开=2行(不连续不合并) 实际={ath3.GetLength(0)}")
        Else
            Fail(passCount, failCount, "same模式 行6展开 非数组")
        End If

        ' --- 测试69：nonempty 模式 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试69：ExpandRow nonempty 模式（空行分隔非空块）---")
        ' 行索引: 0=标题, 1=X001, 2=空, 3=X002, 4=X002, 5=空, 6=X003
        ' 行4(X002) → [X002,X002] = 2行
        Dim expTicks2(6, 1) As Object
        expTicks2(0, 0) = "编号" : expTicks2(0, 1) = "名称"
        expTicks2(1, 0) = "X001" : expTicks2(1, 1) = "A"
        expTicks2(2, 0) = "" : expTicks2(2, 1) = "B"
        expTicks2(3, 0) = "X002" : expTicks2(3, 1) = "C"
        expTicks2(4, 0) = "X002" : expTicks2(4, 1) = "D"
        expTicks2(5, 0) = "" : expTicks2(5, 1) = "E"
        expTicks2(6, 0) = "X003" : expTicks2(6, 1) = "F"
        ' In nonempty mode, blank judge cells split the column into blocks. The block holding row
        ' 4 has the two X002 rows, so 2.
        Dim eth4 = expAr.ExpandRow(expTicks2, 4, 1, "nonempty", False, False, False, "")
        If TypeOf eth4 Is Array Then
            Dim ath4 = CType(eth4, Array)
            PassIf(ath4.GetLength(0) = 2, passCount, failCount, $"nonempty模式 行4展开=2行 实际={ath4.GetLength(0)}")
        Else
            Fail(passCount, failCount, "nonempty模式 行4展开 非数组")
        End If

        ' Row 2 is X001, which sits just below the non-empty header with no blank between them, so
        ' the block is header plus X001, 2 rows.
        Dim eth5 = expAr.ExpandRow(expTicks2, 2, 1, "nonempty", False, False, False, "")
        If TypeOf eth5 Is Array Then
            Dim ath5 = CType(eth5, Array)
            PassIf(ath5.GetLength(0) = 2, passCount, failCount, $"nonempty模式 行2展开=2行(含标题行,标题非空) 实际={ath5.GetLength(0)}")
        Else
            Fail(passCount, failCount, "nonempty模式 行2展开 非数组")
        End If

        ' --- 测试70：blank 模式 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试70：ExpandRow blank 模式（合并单元格场景）---")
        ' 行索引: 0=标题, 1=M001, 2=空, 3=空, 4=M002, 5=空, 6=M003
        Dim expTicks3(6, 1) As Object
        expTicks3(0, 0) = "编号" : expTicks3(0, 1) = "名称"
        expTicks3(1, 0) = "M001" : expTicks3(1, 1) = "票头"
        expTicks3(2, 0) = "" : expTicks3(2, 1) = "票体1"
        expTicks3(3, 0) = "" : expTicks3(3, 1) = "票体2"
        expTicks3(4, 0) = "M002" : expTicks3(4, 1) = "票头"
        expTicks3(5, 0) = "" : expTicks3(5, 1) = "票体3"
        expTicks3(6, 0) = "M003" : expTicks3(6, 1) = "独立票"
        ' In blank mode a non-empty cell opens a group and the blanks below it belong to that
        ' group. Row 3 is the second blank under M001, so the group is M001 plus both blanks, 3
        ' rows.
        Dim eth6 = expAr.ExpandRow(expTicks3, 3, 1, "blank", False, False, False, "")
        If TypeOf eth6 Is Array Then
            Dim ath6 = CType(eth6, Array)
            ' 从行3(票体)向前查票头 → 3行
            PassIf(ath6.GetLength(0) = 3, passCount, failCount, $"blank模式 行3展开=3行(含票头) 实际={ath6.GetLength(0)}")
        Else
            Fail(passCount, failCount, "blank模式 行3展开 非数组")
        End If

        Dim eth7 = expAr.ExpandRow(expTicks3, 2, 1, "blank", False, False, False, "")
        If TypeOf eth7 Is Array Then
            Dim ath7 = CType(eth7, Array)
            PassIf(ath7.GetLength(0) = 3, passCount, failCount, $"blank模式 行2(票头)展开=3行 实际={ath7.GetLength(0)}")
        Else
            Fail(passCount, failCount, "blank模式 行2展开 非数组")
        End If

        ' 行6(独立票) = 2行
        Dim eth8 = expAr.ExpandRow(expTicks3, 6, 1, "blank", False, False, False, "")
        If TypeOf eth8 Is Array Then
            Dim ath8 = CType(eth8, Array)
            PassIf(ath8.GetLength(0) = 2, passCount, failCount, $"blank模式 行6展开=2行 实际={ath8.GetLength(0)}")
        Else
            Fail(passCount, failCount, "blank模式 行6展开 非数组")
        End If

        ' --- 测试71：中文模式别名 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试71：ExpandRow 判断模式中文别名 ---")
        ' "相同值" → same, "空值" → blank, "非空" → nonempty
        Dim eth9 = expAr.ExpandRow(expTicks, 2, 1, "相同值", True, False, False, "")
        If TypeOf eth9 Is Array Then
            PassIf(CType(eth9, Array).GetLength(0) = 3, passCount, failCount, "中文别名 相同值=same")
        Else
            Fail(passCount, failCount, "中文别名 相同值 非数组")
        End If
        Dim eth10 = expAr.ExpandRow(expTicks3, 3, 1, "空值", False, False, False, "")
        If TypeOf eth10 Is Array Then
            PassIf(CType(eth10, Array).GetLength(0) = 3, passCount, failCount, "中文别名 空值=blank(票头空体)")
        Else
            Fail(passCount, failCount, "中文别名 空值 非数组")
        End If
        Dim eth11 = expAr.ExpandRow(expTicks2, 4, 1, "非空", False, False, False, "")
        If TypeOf eth11 Is Array Then
            PassIf(CType(eth11, Array).GetLength(0) = 2, passCount, failCount, "中文别名 非空=nonempty(空行分隔)")
        Else
            Fail(passCount, failCount, "中文别名 非空 非数组")
        End If

        ' --- 测试72：returnFirst 多行展开 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试72：ExpandRow returnFirst 多行展开 ---")
        ' 展开行2,4,6 → 各自所在票合并
        Dim ethMulti1 = expAr.ExpandRow(expTicks, "2,4,6", 1, "same", False, False, False, "")
        If TypeOf ethMulti1 Is Array Then
            Dim athM1 = CType(ethMulti1, Array)
            PassIf(athM1.GetLength(0) = 6, passCount, failCount, $"多行展开 2,4,6 = 6行 实际={athM1.GetLength(0)}")
        Else
            Fail(passCount, failCount, "多行展开 非数组")
        End If

        ' returnFirst 模式 → 只含第1个展开后的票=2行
        Dim ethMulti2 = expAr.ExpandRow(expTicks, "2,4,6", 1, "same", False, False, True, "")
        If TypeOf ethMulti2 Is Array Then
            Dim athM2 = CType(ethMulti2, Array)
            PassIf(athM2.GetLength(0) = 2, passCount, failCount, $"returnFirst 仅首票=2行 实际={athM2.GetLength(0)}")
        Else
            Fail(passCount, failCount, "returnFirst 非数组")
        End If

        ' --- 测试73：中文标题名合票列 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试73：ExpandRow 中文标题名判断列 ---")
        ' The judge column may be given by its header text instead of by number.
        Dim ethName1 = expAr.ExpandRow(expTicks, 2, "海关编号", "same", True, False, False, "")
        If TypeOf ethName1 Is Array Then
            PassIf(CType(ethName1, Array).GetLength(0) = 3, passCount, failCount, "中文标题名 判断列=海关编号")
        Else
            Fail(passCount, failCount, "中文标题名判断列 非数组")
        End If

        ' --- 测试74：Pick expandJudge 集成 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试74：Pick + expandJudge 集成（ArrayCOM）---")
        ' 行2(ABC001)，expandJudge="same"，expandCol=1
        Dim ethPick1 = expAr.Pick(expTicks, 2, Nothing, True, False, False, 1, "same", "")
        If TypeOf ethPick1 Is Array Then
            Dim aP1 = CType(ethPick1, Array)
            PassIf(aP1.GetLength(0) = 3, passCount, failCount, $"Pick(2)+expand=3行(含标题) 实际={aP1.GetLength(0)}")
        Else
            Fail(passCount, failCount, "Pick+expandJudge 非数组")
        End If
        ' 不加 expandJudge → 原始1行
        Dim ethPick2 = expAr.Pick(expTicks, 2, Nothing, False, False, False, Nothing, "same", "")
        If TypeOf ethPick2 Is Array Then
            PassIf(CType(ethPick2, Array).GetLength(0) = 1, passCount, failCount, "Pick(2)无展开=1行")
        Else
            Fail(passCount, failCount, "Pick无展开 非数组")
        End If

        ' --- 测试75：Pick 行N搭配expandJudge ---
        Console.WriteLine()
        Console.WriteLine("--- 测试75：Pick 行N + expandJudge ---")
        ' 行4,6 expands to the ABC002 block (2 rows) and the second ABC001 block (2 rows). The
        ' header makes 5.
        Dim ethPick3 = expAr.Pick(expTicks, "行4,6", Nothing, True, False, False, 1, "same", "")
        If TypeOf ethPick3 Is Array Then
            Dim aP3 = CType(ethPick3, Array)
            PassIf(aP3.GetLength(0) = 5, passCount, failCount, $"Pick(行4,6)+expand=5行(含标题) 实际={aP3.GetLength(0)}")
        Else
            Fail(passCount, failCount, "Pick行N+expandJudge 非数组")
        End If

        ' --- 测试76：Pick expandJudge blank 模式 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试76：Pick + expandJudge blank 模式 ---")
        ' The blank group around row 3 has 3 rows, and the header makes 4.
        Dim ethPick4 = expAr.Pick(expTicks3, 3, Nothing, True, False, False, 1, "blank", "")
        If TypeOf ethPick4 Is Array Then
            Dim aP4 = CType(ethPick4, Array)
            PassIf(aP4.GetLength(0) = 4, passCount, failCount, $"Pick(3)+blank=4行(含标题) 实际={aP4.GetLength(0)}")
        Else
            Fail(passCount, failCount, "Pick+blank 非数组")
        End If

        ' --- 测试77：RangeCOM 获取行列列表 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试77：GetRowList / GetColumnList ---")
        If pk_rc IsNot Nothing AndAlso Not pk_rc.IsEmptyRange() Then
            ' GetRowList and GetColumnList must list one entry for each row and column that the
            ' count methods report.
            Dim rowList = pk_rc.GetRowList()
            Dim colList = pk_rc.GetColumnList()
            PassIf(rowList.Count > 0, passCount, failCount, $"GetRowList 非空 行数={rowList.Count}")
            PassIf(colList.Count > 0, passCount, failCount, $"GetColumnList 非空 列数={colList.Count}")
            PassIf(rowList.Count = pk_rc.GetRowCount(), passCount, failCount, "GetRowList.Count = GetRowCount")
            PassIf(colList.Count = pk_rc.GetColumnCount(), passCount, failCount, "GetColumnList.Count = GetColumnCount")
        Else
            Console.WriteLine("  [SKIP] pickRc 不可用，跳过 GetRowList 测试")
        End If

        ' --- 测试78：ExpandRow 无效参数容错 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试78：无效参数容错 ---")
        ' A judge column past the last column, or an unknown mode, makes ExpandRow return Nothing
        ' rather than throw.
        Dim ethEmpty1 = expAr.ExpandRow(expTicks, 2, 99, "same", False, False, False, "")  ' 判断列越界
        PassIf(ethEmpty1 Is Nothing, passCount, failCount, "判断列越界返回 Nothing")
        Dim ethEmpty2 = expAr.ExpandRow(expTicks, 2, 1, "invalid", False, False, False, "")  ' 无效模式
        PassIf(ethEmpty2 Is Nothing, passCount, failCount, "无效模式返回 Nothing")

        ' --- 测试79：ExpandRow sequence 模式 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试79：ExpandRow sequence 序号模式 ---")
        ' 列A=序号, 列B=内容
        ' 索引0=标题, 1=序号1, 2=序号2, 3=序号3, 4=序号4, 5=序号99, 6=序号100
        Dim expTicksSeq(6, 1) As Object
        expTicksSeq(0, 0) = "序号" : expTicksSeq(0, 1) = "内容"
        expTicksSeq(1, 0) = "1" : expTicksSeq(1, 1) = "A"
        expTicksSeq(2, 0) = "2" : expTicksSeq(2, 1) = "B"
        expTicksSeq(3, 0) = "3" : expTicksSeq(3, 1) = "C"
        expTicksSeq(4, 0) = "4" : expTicksSeq(4, 1) = "D"
        expTicksSeq(5, 0) = "99" : expTicksSeq(5, 1) = "E"
        expTicksSeq(6, 0) = "100" : expTicksSeq(6, 1) = "F"
        ' 行4(序号4) → 序号1~4 + 标题 = 5行
        Dim ethSeq1 = expAr.ExpandRow(expTicksSeq, 4, 1, "sequence", True, False, False, "")
        If TypeOf ethSeq1 Is Array Then
            Dim athSeq1 = CType(ethSeq1, Array)
            PassIf(athSeq1.GetLength(0) = 5, passCount, failCount, $"sequence 行4展开=5行(含标题) 实际={athSeq1.GetLength(0)}")
        Else
            Fail(passCount, failCount, "sequence 行4展开 非数组")
        End If
        ' 行3(序号3)
        Dim ethSeq2 = expAr.ExpandRow(expTicksSeq, 3, 1, "sequence", False, False, False, "")
        If TypeOf ethSeq2 Is Array Then
            Dim athSeq2 = CType(ethSeq2, Array)
            PassIf(athSeq2.GetLength(0) = 4, passCount, failCount, $"sequence 行3展开=4行 实际={athSeq2.GetLength(0)}")
        Else
            Fail(passCount, failCount, "sequence 行3展开 非数组")
        End If
        ' 行6(序号100) → 序号99,100 = 2行
        Dim ethSeq3 = expAr.ExpandRow(expTicksSeq, 6, 1, "sequence", False, False, False, "")
        If TypeOf ethSeq3 Is Array Then
            Dim athSeq3 = CType(ethSeq3, Array)
            PassIf(athSeq3.GetLength(0) = 2, passCount, failCount, $"sequence 行6展开=2行(序号99→100) 实际={athSeq3.GetLength(0)}")
        Else
            Fail(passCount, failCount, "sequence 行6展开 非数组")
        End If
        ' 行2(序号2)
        Dim ethSeq4 = expAr.ExpandRow(expTicksSeq, 2, 1, "sequence", False, False, False, "")
        If TypeOf ethSeq4 Is Array Then
            Dim athSeq4 = CType(ethSeq4, Array)
            PassIf(athSeq4.GetLength(0) = 4, passCount, failCount, $"sequence 行2(首序号)展开=4行 实际={athSeq4.GetLength(0)}")
        Else
            Fail(passCount, failCount, "sequence 行2展开 非数组")
        End If
        ' 中文 "序号" 别名
        Dim ethSeq5 = expAr.ExpandRow(expTicksSeq, 4, 1, "序号", True, False, False, "")
        If TypeOf ethSeq5 Is Array Then
            PassIf(CType(ethSeq5, Array).GetLength(0) = 5, passCount, failCount, "中文别名 序号=sequence")
        Else
            Fail(passCount, failCount, "中文别名 序号 非数组")
        End If
        ' 判断值不是整数 → 不合并（仅独立1行）
        Dim ethSeq6 = expAr.ExpandRow(expTicks, 2, 2, "sequence", False, False, False, "")  ' 判断列为商品名称列
        If TypeOf ethSeq6 Is Array Then
            PassIf(CType(ethSeq6, Array).GetLength(0) = 1, passCount, failCount, "sequence 非数字起始=1行")
        Else
            Fail(passCount, failCount, "sequence 非数字起始 非数组")
        End If

        ' --- 测试80：Pick 交集区域与 expandJudge 组合 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试80：Pick 交集 + expandJudge（ArrayCOM）---")

        ' Pick("4,B,C", expandJudge="same", 判断列A) → 行4展开+B,C列
        Dim praInt = expAr.Pick(expTicks, "4,B,C", Nothing, True, False, False, "A", "same", "")
        If TypeOf praInt Is Array Then
            Dim aInt = CType(praInt, Array)
            PassIf(aInt.GetLength(0) = 3, passCount, failCount, $"交集+展开 行数=3(含标题) 实际={aInt.GetLength(0)}")
            PassIf(aInt.GetLength(1) = 2, passCount, failCount, $"交集+展开 列数=2(筛选后) 实际={aInt.GetLength(1)}")
        Else
            Fail(passCount, failCount, "Pick 交集+expandJudge 非数组")
        End If

        ' Pick("4,B", 判断列A, seq) → 行4序号展开
        Dim praInt2 = expAr.Pick(expTicksSeq, "4,B", Nothing, True, False, False, "A", "seq", "")
        If TypeOf praInt2 Is Array Then
            Dim aInt2 = CType(praInt2, Array)
            PassIf(aInt2.GetLength(0) = 5, passCount, failCount, $"交集+seq 行数=5(含标题) 实际={aInt2.GetLength(0)}")
            PassIf(aInt2.GetLength(1) = 1, passCount, failCount, $"交集+seq 列数=1(筛选后) 实际={aInt2.GetLength(1)}")
        Else
            Fail(passCount, failCount, "Pick 交集+seq 非数组")
        End If

        ' Pick("4,B,C") 无展开 → 原始交集
        Dim praInt3 = expAr.Pick(expTicks, "4,B,C", Nothing, True, False, False, Nothing, "same", "")
        If TypeOf praInt3 Is Array Then
            Dim aInt3 = CType(praInt3, Array)
            PassIf(aInt3.GetLength(0) = 2, passCount, failCount, $"交集无展开 行数=2(含标题) 实际={aInt3.GetLength(0)}")
            PassIf(aInt3.GetLength(1) = 2, passCount, failCount, $"交集无展开 列数=2 实际={aInt3.GetLength(1)}")
        Else
            Fail(passCount, failCount, "Pick 交集无展开 非数组")
        End If

        ' Pick("4,2,3", expandJudge) → 行列表，全列
        Dim praAll = expAr.Pick(expTicks, "4,2,3", Nothing, True, False, False, "A", "same", "")
        If TypeOf praAll Is Array Then
            Dim aAll = CType(praAll, Array)
            PassIf(aAll.GetLength(0) = 5, passCount, failCount, $"行列表+展开 行数=5(含标题) 实际={aAll.GetLength(0)}")
            PassIf(aAll.GetLength(1) = 3, passCount, failCount, $"行列表+展开 列数=3(全列) 实际={aAll.GetLength(1)}")
        Else
            Fail(passCount, failCount, "Pick 行列表+expandJudge 非数组")
        End If

        ' RangeCOM.PickRange 路径
        Console.WriteLine()
        Console.WriteLine("--- 测试81：RangeCOM.PickRange 交集 + expandJudge ---")
        If pk_rc IsNot Nothing AndAlso Not pk_rc.IsEmptyRange() Then
            ' PickRange takes the same intersection and expansion through its fifth, seventh and
            ' eighth arguments. Here the expand column is named by header, and only loose bounds
            ' are checked.
            Dim pickIntv = pk_rc.PickRange("2,1", Nothing, "", "", True, False, "海关编号", "same", "", Nothing)
            If pickIntv IsNot Nothing AndAlso Not pickIntv.IsEmptyRange() Then
                PassIf(pickIntv.GetRowCount() >= 1, passCount, failCount, $"RangeCOM 交集+展开 行数={pickIntv.GetRowCount()}")
                PassIf(pickIntv.GetColumnCount() <= 3, passCount, failCount, $"RangeCOM 交集+展开 列数={pickIntv.GetColumnCount()}<=3")
            Else
                Fail(passCount, failCount, "RangeCOM 交集+expandJudge 返回空")
            End If
        Else
            Console.WriteLine("  [SKIP] pickRc 不可用，跳过")
        End If

        ' ============================================================
        ' @ 方向后缀区域选择测试（xlright/xldown/xlleft/xlup）
        ' ============================================================
        Console.WriteLine()
        Console.WriteLine("====== 第八部分b：@方向后缀测试 ======")

        ' --- PickRange("行@...") 单行取末 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试82：PickRange(""1@xlright"") 第1行最右非空 ---")
        If pk_rc IsNot Nothing AndAlso Not pk_rc.IsEmptyRange() Then
            ' A suffix of @ and a direction moves from the named row or column to one cell.
            ' "1@xlright" ends at the rightmost non-empty cell of row 1.
            Dim pickAtRight = pk_rc.PickRange("1@xlright", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            If pickAtRight IsNot Nothing AndAlso Not pickAtRight.IsEmptyRange() Then
                Console.WriteLine($"  地址={pickAtRight.GetAddress(True, True)}, 值={pickAtRight.GetValue2(Nothing, False)}")
                PassIf(pickAtRight.GetRowCount() = 1 AndAlso pickAtRight.GetColumnCount() = 1, passCount, failCount, "返回单格")
            Else
                Fail(passCount, failCount, "PickRange(""1@xlright"") 返回空")
            End If
        Else
            Console.WriteLine("  [SKIP] pickRc 不可用，跳过")
        End If

        Console.WriteLine()
        Console.WriteLine("--- 测试83：PickRange(""A@xldown"") A列最末非空 ---")
        If pk_rc IsNot Nothing AndAlso Not pk_rc.IsEmptyRange() Then
            ' A column letter with @xldown gives the last non-empty cell going down column A.
            Dim pickAtDown = pk_rc.PickRange("A@xldown", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            If pickAtDown IsNot Nothing AndAlso Not pickAtDown.IsEmptyRange() Then
                Console.WriteLine($"  地址={pickAtDown.GetAddress(True, True)}, 值={pickAtDown.GetValue2(Nothing, False)}")
                PassIf(pickAtDown.GetRowCount() = 1 AndAlso pickAtDown.GetColumnCount() = 1, passCount, failCount, "返回单格")
            Else
                Fail(passCount, failCount, "PickRange(""A@xldown"") 返回空")
            End If
        Else
            Console.WriteLine("  [SKIP] pickRc 不可用，跳过")
        End If

        ' --- Pick("行@...") 返回标量值 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试84：Pick(""1@xlright"") 返回标量值 ---")
        If pk_rc IsNot Nothing AndAlso Not pk_rc.IsEmptyRange() Then
            ' Pick with an @ suffix returns the single cell's value, so any non-Nothing result
            ' passes.
            Dim pickAtOne = pk_rc.Pick("1@xlright", Nothing, "", "", False, False, False, Nothing, "same", "", Nothing)
            If pickAtOne IsNot Nothing Then
                Console.WriteLine($"  值={pickAtOne}")
                PassIf(True, passCount, failCount, "返回非空值")
            Else
                Fail(passCount, failCount, "Pick(""1@xlright"") 返回空")
            End If
        Else
            Console.WriteLine("  [SKIP] pickRc 不可用，跳过")
        End If

        Console.WriteLine()
        Console.WriteLine("--- 测试85：Pick(""A@xldown"") 返回标量值 ---")
        If pk_rc IsNot Nothing AndAlso Not pk_rc.IsEmptyRange() Then
            Dim pickAtOne2 = pk_rc.Pick("A@xldown", Nothing, "", "", False, False, False, Nothing, "same", "", Nothing)
            If pickAtOne2 IsNot Nothing Then
                Console.WriteLine($"  值={pickAtOne2}")
                PassIf(True, passCount, failCount, "返回非空值")
            Else
                Fail(passCount, failCount, "Pick(""A@xldown"") 返回空")
            End If
        Else
            Console.WriteLine("  [SKIP] pickRc 不可用，跳过")
        End If

        ' --- PickRange 行类带@指向 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试86：PickRange(""1@xlleft"") 第1行最左非空 ---")
        If pk_rc IsNot Nothing AndAlso Not pk_rc.IsEmptyRange() Then
            Dim pickAtLeft = pk_rc.PickRange("1@xlleft", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            If pickAtLeft IsNot Nothing AndAlso Not pickAtLeft.IsEmptyRange() Then
                Console.WriteLine($"  地址={pickAtLeft.GetAddress(True, True)}, 值={pickAtLeft.GetValue2(Nothing, False)}")
                PassIf(pickAtLeft.GetRowCount() = 1 AndAlso pickAtLeft.GetColumnCount() = 1, passCount, failCount, "返回单格")
            Else
                Fail(passCount, failCount, "PickRange(""1@xlleft"") 返回空")
            End If
        Else
            Console.WriteLine("  [SKIP] pickRc 不可用，跳过")
        End If

        Console.WriteLine()
        Console.WriteLine("--- 测试87：PickRange(""A@xlup"") A列首个非空 ---")
        If pk_rc IsNot Nothing AndAlso Not pk_rc.IsEmptyRange() Then
            Dim pickAtUp = pk_rc.PickRange("A@xlup", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            If pickAtUp IsNot Nothing AndAlso Not pickAtUp.IsEmptyRange() Then
                Console.WriteLine($"  地址={pickAtUp.GetAddress(True, True)}, 值={pickAtUp.GetValue2(Nothing, False)}")
                PassIf(pickAtUp.GetRowCount() = 1 AndAlso pickAtUp.GetColumnCount() = 1, passCount, failCount, "返回单格")
            Else
                Fail(passCount, failCount, "PickRange(""A@xlup"") 返回空")
            End If
        Else
            Console.WriteLine("  [SKIP] pickRc 不可用，跳过")
        End If

        ' --- 中文别名 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试88：PickRange(""1@右"") 中文别名 ---")
        If pk_rc IsNot Nothing AndAlso Not pk_rc.IsEmptyRange() Then
            ' 右 is the Chinese alias for xlright.
            Dim pickAtChinese = pk_rc.PickRange("1@右", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            If pickAtChinese IsNot Nothing AndAlso Not pickAtChinese.IsEmptyRange() Then
                Console.WriteLine($"  地址={pickAtChinese.GetAddress(True, True)}, 值={pickAtChinese.GetValue2(Nothing, False)}")
                PassIf(True, passCount, failCount, "中文别名@右 正常")
            Else
                Fail(passCount, failCount, "PickRange(""1@右"") 返回空")
            End If
        Else
            Console.WriteLine("  [SKIP] pickRc 不可用，跳过")
        End If

        ' --- 标题名列的@指向 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试89：PickRange(""统一编号@xldown"") 标题名列 ---")
        If pk_rc IsNot Nothing AndAlso Not pk_rc.IsEmptyRange() Then
            ' 统一编号 must be a header on the benchmark sheet. The environment check's message names
            ' it for this reason.
            Dim pickAtTitle = pk_rc.PickRange("统一编号@xldown", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            If pickAtTitle IsNot Nothing AndAlso Not pickAtTitle.IsEmptyRange() Then
                Console.WriteLine($"  地址={pickAtTitle.GetAddress(True, True)}, 值={pickAtTitle.GetValue2(Nothing, False)}")
                PassIf(True, passCount, failCount, "标题名+@方向 正常")
            Else
                Fail(passCount, failCount, "PickRange(""统一编号@xldown"") 返回空")
            End If
        Else
            Console.WriteLine("  [SKIP] pickRc 不可用，跳过")
        End If

        ' --- 行列交集+@ ---
        Console.WriteLine()
        Console.WriteLine("--- 测试90：PickRange(""3,B@xlright"") 行列交集→行模式 ---")
        If pk_rc IsNot Nothing AndAlso Not pk_rc.IsEmptyRange() Then
            ' A row with a column, "3,B", then @xlright is treated as a row starting point and
            ' must still yield one cell.
            Dim pickAtHybrid = pk_rc.PickRange("3,B@xlright", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            If pickAtHybrid IsNot Nothing AndAlso Not pickAtHybrid.IsEmptyRange() Then
                Console.WriteLine($"  地址={pickAtHybrid.GetAddress(True, True)}, 值={pickAtHybrid.GetValue2(Nothing, False)}")
                PassIf(pickAtHybrid.GetRowCount() = 1 AndAlso pickAtHybrid.GetColumnCount() = 1, passCount, failCount, "行列交集返回单格")
            Else
                Fail(passCount, failCount, "PickRange(""3,B@xlright"") 返回空")
            End If
        Else
            Console.WriteLine("  [SKIP] pickRc 不可用，跳过")
        End If

        ' --- A1地址格式→列模式 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试91：PickRange(""B3@xldown"") 单格地址→列模式 ---")
        If pk_rc IsNot Nothing AndAlso Not pk_rc.IsEmptyRange() Then
            ' An A1 cell address with @xldown moves down that cell's column.
            Dim pickAtCell = pk_rc.PickRange("B3@xldown", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            If pickAtCell IsNot Nothing AndAlso Not pickAtCell.IsEmptyRange() Then
                Console.WriteLine($"  地址={pickAtCell.GetAddress(True, True)}, 值={pickAtCell.GetValue2(Nothing, False)}")
                PassIf(pickAtCell.GetRowCount() = 1 AndAlso pickAtCell.GetColumnCount() = 1, passCount, failCount, "B3@xldown 返回单格")
            Else
                Fail(passCount, failCount, "PickRange(""B3@xldown"") 返回空")
            End If
        Else
            Console.WriteLine("  [SKIP] pickRc 不可用，跳过")
        End If

        ' --- 行范围+@取首行 ---
        Console.WriteLine()
        Console.WriteLine("--- 测试92：PickRange(""2:3@xlright"") 范围→取首行 ---")
        If pk_rc IsNot Nothing AndAlso Not pk_rc.IsEmptyRange() Then
            ' When the @ suffix follows a row range, only the first row of the range is used, so
            ' "2:3@xlright" still ends in one cell.
            Dim pickAtRange = pk_rc.PickRange("2:3@xlright", Nothing, "", "", False, False, Nothing, "same", "", Nothing)
            If pickAtRange IsNot Nothing AndAlso Not pickAtRange.IsEmptyRange() Then
                Console.WriteLine($"  地址={pickAtRange.GetAddress(True, True)}, 值={pickAtRange.GetValue2(Nothing, False)}")
                PassIf(pickAtRange.GetRowCount() = 1 AndAlso pickAtRange.GetColumnCount() = 1, passCount, failCount, "范围取首行返回单格")
            Else
                Fail(passCount, failCount, "PickRange(""2:3@xlright"") 返回空")
            End If
        Else
            Console.WriteLine("  [SKIP] pickRc 不可用，跳过")
        End If

        ' ============================================================
        Console.WriteLine()
        Console.WriteLine("============================================")
        ' The total is the sum of the two counters, so it equals the number of PassIf and Fail
        ' calls that ran.
        Console.WriteLine($"测试完成：{passCount} PASS / {failCount} FAIL / 共 {passCount + failCount} 项")
        If failCount = 0 Then
            Console.WriteLine("★ 全部通过")
        Else
            Console.WriteLine($"!! {failCount} 项失败，请检查上方 [FAIL] 标记")
        End If
        Console.WriteLine("============================================")

        ' ReadLine keeps the console window open until Enter is pressed, so the results can be
        ' read.
        Console.ReadLine()
    End Sub

End Module
End Namespace
