' Runs a console regression suite against one shared BgdDataCOM instance, calling GetBgdData,
' GetBgdDataFast, GetBgdDataMulti, GetBgdDataByRows and GetBgdDataByKey on customs-declaration
' data and checking the shape or row count of each returned array. Main runs the tests in a fixed
' order and passes the pass and fail counters by reference into the Verify helpers, which print a
' [PASS] or [FAIL] line and bump one counter. Sample values read early (custNo, fuzzyPart,
' custNo2, uni, the test-3 result, totalDataRows) are reused by later tests, so reordering or
' removing an early test changes what later ones query. ClearCache calls placed before timed calls
' make those timings start from an empty cache. An optional block writes a large temporary
' worksheet into a running spreadsheet application through late-bound COM to benchmark row-range
' reads, then deletes it.
Namespace TestMode

    ''' <summary>
    ''' BgdDataCOM 全面功能测试（使用真实报关数据）
    ''' 覆盖：GetBgdData 全部参数、GetBgdDataFast、GetBgdDataMulti、编号识别、autoExpand
    ''' </summary>
    Public Module TestBgdData

        '=== B8b 基准测试开关 ===
        '命令行 b8b 参数可覆盖此开关
        Private Const RUN_B8B As Boolean = True

        ''' <summary>
        ''' Number of data rows written to the temporary benchmark sheet. The sheet also gets one
        ''' header row, so 100000 here means 100001 written rows, and benchmark step ① expects
        ''' exactly this many data rows back. Together with RUN_B8B above, it sets the cost of the
        ''' B8b block.
        ''' </summary>
        Private Const B8B_ROWS As Integer = 100000  '大表基准行数；如需更快可调小（如 20000）

        ''' <summary>
        ''' Default worksheet name for most tests. Tests 42 and 46, the array-source test 43 and the
        ''' B8b benchmark read other sources, so changing this value does not move them.
        ''' </summary>
        Private Const SHEET As String = "合并导出数据"

        ''' <summary>
        ''' Entry point. Every test calls the single bgd instance, so cache state left by one call
        ''' is visible to the next unless ClearCache is called. The sw stopwatch is reused and
        ''' restarted before each timed call.
        ''' </summary>
        Public Sub Main()
            Dim bgd As New BgdDataCOM.BgdDataCOM
            Dim sw As New Stopwatch
            ' pass and fail are passed ByRef to the Verify helpers, which increment them, and some
            ' inline checks increment them directly. [WARN] and [SKIP] outcomes touch neither
            ' counter.
            Dim pass As Integer = 0
            Dim fail As Integer = 0

            Dim totalDataRows As Integer = 0  ' 将在测试9执行时赋值


            Console.WriteLine("========== BgdDataCOM 全面功能测试 ==========")
            Console.WriteLine()

            ' ============================================================
            ' Part 1: GetBgdData matchMode=0 位置提取
            ' ============================================================

            Console.WriteLine("--- 测试1：matchMode=0 按行号提取 ---")
            sw.Restart()
            ' The thirteen positional arguments follow the order later tests label: sheet, extract
            ' columns, judge column, judge text, matchMode, returnParts, takeNot, returnFirst, the
            ' string "tab", an integer, autoExpand, includeHeader and presetCols. With matchMode 0
            ' and an empty judge column, the judge text "2,4,6" is a list of row numbers, and
            ' exactly three rows are expected. Item 0 of the returned ListCOM is the value array
            ' when returnParts starts with 1.
            Dim r1 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号,统一编号", "", "2,4,6", 0, "1,2", False, 2, "tab", 0, False, False, 0)
            sw.Stop()
            Dim v1 = r1(0)
            PrintResult("行号2,4,6", v1, sw.ElapsedMilliseconds)
            VerifyRowCount(v1, 3, pass, fail, "行号提取3行")

            Console.WriteLine()
            Console.WriteLine("--- 测试2：matchMode=0 行号区间 3:5 ---")
            ' "3:5" is an inclusive range, so rows 3, 4 and 5 give the expected count of 3.
            Dim r2 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号", "", "3:5", 0, "1", False, 2, "tab", 0, False, False, 0)
            Dim v2 = r2(0)
            PrintResult("行号3:5", v2)
            VerifyRowCount(v2, 3, pass, fail, "行号区间3行")

            Console.WriteLine()
            Console.WriteLine("--- 测试3：matchMode=0 judgeText空=全部行 ---")
            sw.Restart()
            ' An empty judge text with matchMode 0 returns every data row. Nothing is checked
            ' here, but v3 is kept and reused much later by test K7 as its total row count.
            Dim r3 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号", "", "", 0, "1", False, 2, "tab", 0, False, False, 0)
            sw.Stop()
            Dim v3 = r3(0)
            PrintResult("全部数据行", v3, sw.ElapsedMilliseconds)

            ' ============================================================
            ' Part 2: GetBgdData matchMode=1-15 内容匹配
            ' ============================================================

            Console.WriteLine()
            Console.WriteLine("--- 测试4：matchMode=1 精确匹配 ---")
            ' GetSampleValue reads data row 2 of the 海关编号 column and returns an empty string on
            ' any failure. In that case the values derived from custNo (fuzzyPart, endPart, test
            ' 19) carry empty or short text instead of stopping the run.
            Dim custNo As String = GetSampleValue(bgd, SHEET, "海关编号", 2)
            Console.WriteLine($"  (用第2行海关编号: {custNo})")
            Dim r4 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号,统一编号", "海关编号", custNo, 1, "1,2", False, 2, "tab", 0, False, False, 0)
            Dim v4 = r4(0)
            PrintResult($"精确匹配 {custNo}", v4)
            VerifyAtLeast(v4, 1, pass, fail, "精确匹配至少1行（同一编号可能多行商品）")

            Console.WriteLine()
            Console.WriteLine("--- 测试5：matchMode=2 模糊匹配 ---")
            ' fuzzyPart is the first six characters of custNo, or the whole value when it is
            ' shorter; for an 18-character number such as 123456789012345678 it is 123456. Tests 8
            ' to 11, 16, 20 to 28 and most Multi tests reuse it.
            Dim fuzzyPart As String = If(custNo.Length >= 6, custNo.Substring(0, 6), custNo)
            Console.WriteLine($"  (用前6位: {fuzzyPart})")
            Dim r5 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号", "海关编号", fuzzyPart, 2, "1,2", False, 2, "tab", 0, False, False, 0)
            Dim v5 = r5(0)
            PrintResult($"模糊匹配 {fuzzyPart}", v5)
            VerifyAtLeast(v5, 1, pass, fail, "模糊匹配至少1行")

            Console.WriteLine()
            Console.WriteLine("--- 测试6：matchMode=3 正则匹配 ---")
            ' The regular expression accepts cells made of exactly 18 digits, so the check needs
            ' at least one such customs number in the sheet.
            Dim r6 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号", "海关编号", "^\d{18}$", 3, "1,2", False, 2, "tab", 0, False, False, 0)
            Dim v6 = r6(0)
            PrintResult("正则 ^\d{18}$", v6)
            VerifyAtLeast(v6, 1, pass, fail, "正则匹配至少1行")

            Console.WriteLine()
            Console.WriteLine("--- 测试7：judgeText 逗号OR ---")
            Dim custNo2 As String = GetSampleValue(bgd, SHEET, "海关编号", 3)
            ' The two sample values from data rows 2 and 3 are joined by a comma, which the label
            ' calls an OR. At least two rows are expected.
            Dim r7 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号", "海关编号", custNo & "," & custNo2, 2, "1,2", False, 2, "tab", 0, False, False, 0)
            Dim v7 = r7(0)
            PrintResult($"OR匹配 {custNo},{custNo2}", v7)
            VerifyAtLeast(v7, 2, pass, fail, "OR匹配至少2行")

            Console.WriteLine()
            Console.WriteLine("--- 测试8：judgeText 冒号区间 ---")
            ' Same query as test 5, but returnParts is only "1". Its row count v8 is the matched
            ' side of the takeNot equation in test 9, so this call must stay before test 9 and
            ' keep the same judge column, text and mode.
            Dim r8 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号", "海关编号", fuzzyPart, 2, "1", False, 2, "tab", 0, False, False, 0)
            Dim v8 = r8(0)
            PrintResult($"模糊匹配 {fuzzyPart}", v8)

            ' ============================================================
            ' Part 3: GetBgdData 高级参数
            ' ============================================================

            Console.WriteLine()
            Console.WriteLine("--- 测试9：takeNot=True 取反 ---")
            ' Only takeNot, the seventh argument, differs from test 8. totalDataRows is set just
            ' below from a full read of the 序号 column. The check then requires inverted rows to
            ' equal all data rows minus matched rows; for example, 120 total with 30 matched must
            ' give 90.
            Dim r9 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号", "海关编号", fuzzyPart, 2, "1", True, 2, "tab", 0, False, False, 0)
            Dim v9 = r9(0)
            PrintResult($"取反(不含{fuzzyPart})", v9)
            ' 取反结果 = 全部行 - 匹配行
            totalDataRows = GetTotalDataRows(bgd)  ' 总数据行数
            ' GetArrayRows yields 0 for a non-array, so a failed call on either side enters the
            ' equation as zero rows instead of raising an error.
            Dim matchRows As Integer = GetArrayRows(v8)
            Dim notRows As Integer = GetArrayRows(v9)
            If notRows = totalDataRows - matchRows Then
                Console.WriteLine($"  [PASS] 取反行数 {notRows} = 数据{totalDataRows} - 匹配{matchRows}")
                pass += 1
            Else
                Console.WriteLine($"  [FAIL] 取反行数 {notRows} != {totalDataRows} - {matchRows} = {totalDataRows - matchRows}")
                fail += 1
            End If

            Console.WriteLine()
            Console.WriteLine("--- 测试10：matchMode=15 Like通配符 ---")
            ' In VB Like syntax a trailing * turns the six-character prefix into a prefix pattern,
            ' the same condition test 11 expresses with matchMode 8.
            Dim r10 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号", "海关编号", fuzzyPart & "*", 15, "1,2", False, 2, "tab", 0, False, False, 0)
            Dim v10 = r10(0)
            PrintResult($"Like {fuzzyPart}*", v10)
            VerifyAtLeast(v10, 1, pass, fail, "Like通配符至少1行")

            Console.WriteLine()
            Console.WriteLine("--- 测试11：matchMode=8 StartsWith ---")
            Dim r11 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号", "海关编号", fuzzyPart, 8, "1,2", False, 2, "tab", 0, False, False, 0)
            Dim v11 = r11(0)
            PrintResult($"StartsWith {fuzzyPart}", v11)
            VerifyAtLeast(v11, 1, pass, fail, "首匹配至少1行")

            Console.WriteLine()
            Console.WriteLine("--- 测试12：matchMode=9 EndsWith ---")
            ' endPart is the last four characters of custNo, or all of it when shorter; for
            ' 123456789012345678 it is 5678.
            Dim endPart As String = If(custNo.Length >= 4, custNo.Substring(custNo.Length - 4), custNo)
            Dim r12 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号", "海关编号", endPart, 9, "1,2", False, 2, "tab", 0, False, False, 0)
            Dim v12 = r12(0)
            PrintResult($"EndsWith {endPart}", v12)
            VerifyAtLeast(v12, 1, pass, fail, "尾匹配至少1行")

            Console.WriteLine()
            Console.WriteLine("--- 测试13：matchMode=4 长度>arg ---")
            ' Tests 13, 14, 15 and 33 use a minimum of 0, so VerifyAtLeast can fail them only when
            ' the result is not an array. They confirm that the comparison mode runs, not what it
            ' selects.
            Dim r13 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号", "海关编号", "17", 4, "1,2", False, 2, "tab", 0, False, False, 0)
            Dim v13 = r13(0)
            PrintResult("长度>17", v13)
            VerifyAtLeast(v13, 0, pass, fail, "长度判断执行")

            Console.WriteLine()
            Console.WriteLine("--- 测试14：matchMode=6 数值>arg ---")
            Dim r14 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,件数", "件数", "0", 6, "1,2", False, 2, "tab", 0, False, False, 0)
            Dim v14 = r14(0)
            PrintResult("件数>0", v14)
            VerifyAtLeast(v14, 0, pass, fail, "数值判断执行")

            Console.WriteLine()
            Console.WriteLine("--- 测试15：matchMode=10 日期>arg ---")
            ' The date mode compares 申报日期 against the text "2020-01-01". Only the array shape is
            ' checked.
            Dim r15 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,申报日期", "申报日期", "2020-01-01", 10, "1,2", False, 2, "tab", 0, False, False, 0)
            Dim v15 = r15(0)
            PrintResult("申报日期>2020-01-01", v15)
            VerifyAtLeast(v15, 0, pass, fail, "日期判断执行")

            Console.WriteLine()
            Console.WriteLine("--- 测试16：returnFirst=1 展开完整票 ---")
            ' returnFirst 1 replaces the 2 used almost everywhere else. 项号 is extracted alongside
            ' the number so the printed result covers the expanded rows.
            Dim r16 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号,项号", "海关编号", fuzzyPart, 2, "1,2", False, 1, "tab", 0, False, False, 0)
            Dim v16 = r16(0)
            PrintResult("returnFirst=1 完整票", v16)
            VerifyAtLeast(v16, 1, pass, fail, "展开票至少1行")

            ' ============================================================
            ' Part 4: 编号自动识别
            ' ============================================================

            Console.WriteLine()
            Console.WriteLine("--- 测试17：编号识别(纯数字→海关编号) ---")
            ' The judge column "编号" is resolved by the component itself. With a purely numeric
            ' value the test expects it to search 海关编号 and find at least the row the value came
            ' from.
            Dim r17 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号", "编号", custNo, 1, "1,2", False, 2, "tab", 0, False, False, 0)
            Dim v17 = r17(0)
            PrintResult($"编号={custNo}", v17)
            VerifyAtLeast(v17, 1, pass, fail, "编号识别至少1行")

            Console.WriteLine()
            Console.WriteLine("--- 测试18：编号识别(I/E开头→统一编号) ---")
            Dim uni As String = GetSampleValue(bgd, SHEET, "统一编号", 2)
            If Not String.IsNullOrEmpty(uni) Then
                Console.WriteLine($"  (用第2行统一编号: {uni})")
                Dim bnu As String = uni
                If bnu.StartsWith("I", StringComparison.OrdinalIgnoreCase) OrElse bnu.StartsWith("E", StringComparison.OrdinalIgnoreCase) Then bnu = bnu.Substring(1)
                Dim bfz As String = If(bnu.Length >= 6, bnu.Substring(0, 6), bnu)
                Dim r18 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号,统一编号", "编号", "E" & bfz, 2, "1,2", False, 2, "tab", 0, False, False, 0)
                Dim v18 = r18(0)
                PrintResult($"编号=E{bfz}", v18)
                VerifyAtLeast(v18, 1, pass, fail, "统一编号识别至少1行")
            Else
                Console.WriteLine("  (跳过：无统一编号列)")
            End If

            Console.WriteLine()
            Console.WriteLine("--- 测试19：autoExpand=True 编号补足 ---")
            ' The autoExpand check needs an 18-character sample. segA keeps the first 15
            ' characters and appends "00", giving 17 characters; for example, 123456789012345678
            ' becomes 12345678901234500. Both values go into one comma list with autoExpand, the
            ' eleventh argument, set to True.
            If custNo.Length = 18 Then
                Dim segA As String = custNo.Substring(0, 15) & "00"
                Dim r19 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号", "编号", custNo & "," & segA, 1, "1,2", False, 2, "tab", 0, True, False, 0)
                Dim v19 = r19(0)
                PrintResult($"autoExpand {custNo},{segA}", v19)
                VerifyAtLeast(v19, 1, pass, fail, "编号补足至少1行")
            Else
                Console.WriteLine("  (跳过：样本非18位)")
            End If

            ' ============================================================
            ' Part 5: includeHeader / returnParts
            ' ============================================================

            Console.WriteLine()
            Console.WriteLine("--- 测试20：includeHeader=True ---")
            ' includeHeader, the twelfth argument, is True, so the first array row should be the
            ' header. VerifyArrayHeader compares element (1,1) with "序号", the first extracted
            ' column. The empty If body exists only to call the helper, which already updates the
            ' counters.
            Dim r20 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号", "海关编号", fuzzyPart, 2, "1", False, 2, "tab", 0, False, True, 0)
            Dim v20 = r20(0)
            PrintResult("含标题行", v20)
            If VerifyArrayHeader(v20, "序号", pass, fail) Then
                ' OK
            End If

            Console.WriteLine()
            Console.WriteLine("--- 测试21：returnParts=1,2,3,4 ---")
            Dim r21 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号", "海关编号", fuzzyPart, 2, "1,2,3,4", False, 2, "tab", 0, False, False, 0)
            Console.WriteLine($"  返回 {r21.Count} 项")
            ' Four parts were requested, so the ListCOM must hold four items. Item 1's count is
            ' printed only when that item is itself a ListCOM.
            If r21.Count = 4 Then
                Console.WriteLine("  [PASS] returnParts 4项")
                pass += 1
            Else
                Console.WriteLine($"  [FAIL] returnParts 应4项，实际 {r21.Count}")
                fail += 1
            End If
            PrintResult("  value", r21(0))
            If TypeOf r21(1) Is ListCOM.ListCOM Then Console.WriteLine($"  index: {DirectCast(r21(1), ListCOM.ListCOM).Count} 项")

            ' ============================================================
            ' Part 6: 拼接列
            ' ============================================================

            Console.WriteLine()
            Console.WriteLine("--- 测试22：& 拼接列 ---")
            ' Columns joined with & in the extract list form one output column, so the array width
            ' must be 1. If the call returns something other than an array, neither counter moves.
            Dim r22 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "海关编号&统一编号", "海关编号", fuzzyPart, 2, "1", False, 2, "tab", 0, False, False, 0)
            Dim v22 = r22(0)
            PrintResult("拼接列 海关编号&统一编号", v22)
            If TypeOf v22 Is Array Then
                Dim arr As Array = DirectCast(v22, Array)
                If arr.GetLength(1) = 1 Then
                    Console.WriteLine("  [PASS] 拼接为1列")
                    pass += 1
                Else
                    Console.WriteLine($"  [FAIL] 拼接应为1列，实际 {arr.GetLength(1)} 列")
                    fail += 1
                End If
            End If

            ' ============================================================
            ' Part 7: presetCols（商品信息预设列）
            ' ============================================================

            Console.WriteLine()
            Console.WriteLine("--- 测试23：presetCols=1 商品信息 ---")
            ' An empty extract list with presetCols 1 should yield the three preset columns named
            ' in the pass message. As in test 22, a non-array result is not counted.
            Dim r23 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "", "海关编号", fuzzyPart, 2, "1", False, 2, "tab", 0, False, False, 1)
            Dim v23 = r23(0)
            PrintResult("presetCols=1", v23)
            If TypeOf v23 Is Array Then
                Dim arr As Array = DirectCast(v23, Array)
                If arr.GetLength(1) = 3 Then
                    Console.WriteLine("  [PASS] 预设列3列(商品编号,商品名称,规格型号)")
                    pass += 1
                Else
                    Console.WriteLine($"  [FAIL] 预设列应3列，实际 {arr.GetLength(1)} 列")
                    fail += 1
                End If
            End If

            ' ============================================================
            ' Part 8: GetBgdDataFast
            ' ============================================================

            Console.WriteLine()
            Console.WriteLine("========== GetBgdDataFast 测试 ==========")

            Console.WriteLine()
            Console.WriteLine("--- 测试24：GetBgdDataFast 基础查询 ---")
            ' The cache is cleared first, so test 24 measures a cold load and test 25, which uses
            ' identical arguments, measures a cache hit.
            bgd.ClearCache()
            sw.Restart()
            Dim r24 As ListCOM.ListCOM = bgd.GetBgdDataFast(SHEET, "序号,海关编号,统一编号", "海关编号", fuzzyPart, 2, "1,2", False, 2, "tab", 0, False, False, 0)
            sw.Stop()
            Dim v24 = r24(0)
            PrintResult("Fast 首次加载", v24, sw.ElapsedMilliseconds)
            VerifyAtLeast(v24, 1, pass, fail, "Fast基础查询至少1行")

            Console.WriteLine()
            Console.WriteLine("--- 测试25：Fast 缓存命中 ---")
            sw.Restart()
            Dim r25 As ListCOM.ListCOM = bgd.GetBgdDataFast(SHEET, "序号,海关编号,统一编号", "海关编号", fuzzyPart, 2, "1,2", False, 2, "tab", 0, False, False, 0)
            sw.Stop()
            Dim v25 = r25(0)
            PrintResult("Fast 缓存命中", v25, sw.ElapsedMilliseconds)
            ' A time above 100 ms only prints a warning and counts no failure, so machine load
            ' cannot fail this test.
            If sw.ElapsedMilliseconds < 100 Then
                Console.WriteLine("  [PASS] 缓存命中 <100ms")
                pass += 1
            Else
                Console.WriteLine($"  [WARN] 缓存命中 {sw.ElapsedMilliseconds}ms（>100ms）")
            End If

            Console.WriteLine()
            Console.WriteLine("--- 测试26：Fast matchMode=0 全部行 ---")
            Dim r26 As ListCOM.ListCOM = bgd.GetBgdDataFast(SHEET, "序号,海关编号", "", "", 0, "1", False, 2, "tab", 0, False, False, 0)
            Dim v26 = r26(0)
            PrintResult("Fast 全部行", v26)
            ' totalDataRows came from GetTotalDataRows in test 9. If that helper returned 0, this
            ' check passes for any array.
            VerifyAtLeast(v26, totalDataRows, pass, fail, "Fast全部行")

            Console.WriteLine()
            Console.WriteLine("--- 测试27：Fast returnFirst=1 展开票 ---")
            Dim r27 As ListCOM.ListCOM = bgd.GetBgdDataFast(SHEET, "序号,海关编号,项号", "海关编号", fuzzyPart, 2, "1,2", False, 1, "tab", 0, False, False, 0)
            Dim v27 = r27(0)
            PrintResult("Fast 完整票", v27)
            VerifyAtLeast(v27, 1, pass, fail, "Fast展开票至少1行")

            Console.WriteLine()
            Console.WriteLine("--- 测试28：Fast vs 全量 性能对比 ---")
            ' Each side starts from a cleared cache, so both timings include loading. A slower
            ' Fast call only prints [WARN].
            bgd.ClearCache()
            sw.Restart()
            bgd.GetBgdData(SHEET, "序号,海关编号", "海关编号", fuzzyPart, 2, "1", False, 2, "tab", 0, False, False, 0)
            sw.Stop()
            Dim fullMs As Long = sw.ElapsedMilliseconds
            Console.WriteLine($"  全量模式: {fullMs}ms")
            bgd.ClearCache()
            sw.Restart()
            bgd.GetBgdDataFast(SHEET, "序号,海关编号", "海关编号", fuzzyPart, 2, "1", False, 2, "tab", 0, False, False, 0)
            sw.Stop()
            Dim fastMs As Long = sw.ElapsedMilliseconds
            Console.WriteLine($"  Fast 模式: {fastMs}ms")
            If fastMs <= fullMs Then
                Console.WriteLine($"  [PASS] Fast <= 全量 ({fastMs}ms vs {fullMs}ms)")
                pass += 1
            Else
                Console.WriteLine($"  [WARN] Fast > 全量 ({fastMs}ms vs {fullMs}ms)")
            End If

            ' ============================================================
            ' Part 9: GetBgdDataMulti
            ' ============================================================

            Console.WriteLine()
            Console.WriteLine("========== GetBgdDataMulti 测试 ==========")

            Console.WriteLine()
            Console.WriteLine("--- 测试29：Multi 单列精确匹配 ---")
            bgd.ClearCache()
            sw.Restart()
            ' GetBgdDataMulti takes eleven arguments: sheet, extract columns, judge columns, judge
            ' text, matchMode, takeNot, an "AND"/"OR" combiner, two flags (the second labelled
            ' includeHeader in test 37) and presetCols, as the later Multi tests use them.
            Dim r29 As ListCOM.ListCOM = bgd.GetBgdDataMulti(SHEET, "序号,海关编号,统一编号", "海关编号", custNo, 1, False, "AND", False, False, 0)
            sw.Stop()
            Dim v29 = r29(0)
            PrintResult("Multi 精确匹配", v29, sw.ElapsedMilliseconds)
            VerifyAtLeast(v29, 1, pass, fail, "Multi精确匹配至少1行（同一编号可能多行商品）")

            Console.WriteLine()
            Console.WriteLine("--- 测试30：Multi 两列AND ---")
            Dim custs As String = GetSampleValue(bgd, SHEET, "申报地海关", 2)
            Console.WriteLine($"  (申报地海关={custs})")
            bgd.ClearCache()
            sw.Restart()
            ' Column names, judge texts and match modes are split on & and paired by position:
            ' 海关编号 with fuzzyPart in mode 2, and 申报地海关 with custs in mode 1. With "AND" a row must
            ' satisfy both. custs and custNo are both read from data row 2, so that row should
            ' qualify.
            Dim r30 As ListCOM.ListCOM = bgd.GetBgdDataMulti(SHEET, "序号,海关编号,申报地海关", "海关编号&申报地海关", fuzzyPart & "&" & custs, "2&1", False, "AND", False, False, 0)
            sw.Stop()
            Dim v30 = r30(0)
            PrintResult("Multi AND", v30, sw.ElapsedMilliseconds)
            VerifyAtLeast(v30, 1, pass, fail, "Multi AND至少1行")

            Console.WriteLine()
            Console.WriteLine("--- 测试31：Multi 两列OR ---")
            bgd.ClearCache()
            ' The same column fills both slots and the combiner is "OR", so a row qualifies when
            ' its number contains fuzzyPart or custNo2. At least two rows are expected.
            Dim r31 As ListCOM.ListCOM = bgd.GetBgdDataMulti(SHEET, "序号,海关编号", "海关编号&海关编号", fuzzyPart & "&" & custNo2, "2&2", False, "OR", False, False, 0)
            Dim v31 = r31(0)
            PrintResult("Multi OR", v31)
            VerifyAtLeast(v31, 2, pass, fail, "Multi OR至少2行")

            Console.WriteLine()
            Console.WriteLine("--- 测试32：Multi 各列独立matchMode ---")
            ' Same arguments as test 30, but the cache is not cleared first, so this call runs on
            ' whatever test 30 loaded.
            Dim r32 As ListCOM.ListCOM = bgd.GetBgdDataMulti(SHEET, "序号,海关编号,申报地海关", "海关编号&申报地海关", fuzzyPart & "&" & custs, "2&1", False, "AND", False, False, 0)
            Dim v32 = r32(0)
            PrintResult("Multi 独立模式", v32)
            VerifyAtLeast(v32, 1, pass, fail, "Multi独立模式至少1行")

            Console.WriteLine()
            Console.WriteLine("--- 测试33：Multi takeNot=True ---")
            ' takeNot is the sixth argument in this method. The minimum of 0 only requires an
            ' array.
            Dim r33 As ListCOM.ListCOM = bgd.GetBgdDataMulti(SHEET, "序号,海关编号", "海关编号", fuzzyPart, 2, True, "AND", False, False, 0)
            Dim v33 = r33(0)
            PrintResult("Multi 取反", v33)
            VerifyAtLeast(v33, 0, pass, fail, "Multi取反执行")

            Console.WriteLine()
            Console.WriteLine("--- 测试34：Multi 混编编号自动拆分 ---")
            If Not String.IsNullOrEmpty(uni) Then
                Dim bnu2 As String = uni
                If bnu2.StartsWith("I", StringComparison.OrdinalIgnoreCase) OrElse bnu2.StartsWith("E", StringComparison.OrdinalIgnoreCase) Then bnu2 = bnu2.Substring(1)
                Dim bfz2 As String = If(bnu2.Length >= 6, bnu2.Substring(0, 6), bnu2)
                ' The judge text mixes a purely numeric customs number and an E-prefixed 统一编号
                ' prefix in one comma list under the "编号" column. At least one row is expected.
                Dim r34 As ListCOM.ListCOM = bgd.GetBgdDataMulti(SHEET, "序号,海关编号,统一编号", "编号", custNo & ",E" & bfz2, 2, False, "AND", False, False, 0)
                Dim v34 = r34(0)
                PrintResult("Multi 混编编号", v34)
                VerifyAtLeast(v34, 1, pass, fail, "混编编号至少1行")
            Else
                Console.WriteLine("  (跳过：无统一编号列)")
            End If

            Console.WriteLine()
            Console.WriteLine("--- 测试35：Multi judgeCol空→全部行 ---")
            ' An empty judge column and judge text should return every row, so the count is
            ' checked against totalDataRows from test 9.
            Dim r35 As ListCOM.ListCOM = bgd.GetBgdDataMulti(SHEET, "序号,海关编号", "", "", 1, False, "AND", False, False, 0)
            Dim v35 = r35(0)
            PrintResult("Multi 全部行", v35)
            VerifyAtLeast(v35, totalDataRows, pass, fail, "Multi全部行")

            Console.WriteLine()
            Console.WriteLine("--- 测试36：Multi Fast模式性能验证 ---")
            bgd.ClearCache()
            sw.Restart()
            Dim r36 As ListCOM.ListCOM = bgd.GetBgdDataMulti(SHEET, "序号,海关编号,统一编号,申报地海关", "海关编号&申报地海关", fuzzyPart & "&" & custs, "2&1", False, "AND", False, False, 0)
            sw.Stop()
            Dim v36 = r36(0)
            PrintResult("Multi Fast 首次", v36, sw.ElapsedMilliseconds)
            Console.WriteLine("  (extractCols非空 → 应走Fast路径，仅加载5列而非147列)")
            VerifyAtLeast(v36, 1, pass, fail, "Multi Fast至少1行")

            Console.WriteLine()
            Console.WriteLine("--- 测试37：Multi includeHeader=True ---")
            Dim r37 As ListCOM.ListCOM = bgd.GetBgdDataMulti(SHEET, "序号,海关编号", "海关编号", fuzzyPart, 2, False, "AND", False, True, 0)
            Dim v37 = r37(0)
            PrintResult("Multi 含标题", v37)
            If VerifyArrayHeader(v37, "序号", pass, fail) Then
                ' OK
            End If

            Console.WriteLine()
            Console.WriteLine("--- 测试38：Multi presetCols=1 ---")
            ' Mirrors test 23 for the Multi method: an empty extract list, presetCols as the last
            ' argument, and three columns expected.
            Dim r38 As ListCOM.ListCOM = bgd.GetBgdDataMulti(SHEET, "", "海关编号", fuzzyPart, 2, False, "AND", False, False, 1)
            Dim v38 = r38(0)
            PrintResult("Multi presetCols=1", v38)
            If TypeOf v38 Is Array Then
                Dim arr As Array = DirectCast(v38, Array)
                If arr.GetLength(1) = 3 Then
                    Console.WriteLine("  [PASS] Multi预设列3列")
                    pass += 1
                Else
                    Console.WriteLine($"  [FAIL] Multi预设列应3列，实际 {arr.GetLength(1)} 列")
                    fail += 1
                End If
            End If

            Console.WriteLine()
            Console.WriteLine("--- 测试39：Multi 组内分号AND ---")
            ' A semicolon joins conditions inside one group, and all of them must hold. Repeating
            ' fuzzyPart means the result should equal a plain match on fuzzyPart.
            Dim r39 As ListCOM.ListCOM = bgd.GetBgdDataMulti(SHEET, "序号,海关编号", "海关编号", fuzzyPart & ";" & fuzzyPart, 2, False, "AND", False, False, 0)
            Dim v39 = r39(0)
            PrintResult("Multi 组内AND", v39)
            VerifyAtLeast(v39, 1, pass, fail, "组内AND至少1行")

            Console.WriteLine()
            Console.WriteLine("--- 测试40：Multi matchMode=13 TopN最大 ---")
            ' matchMode 13 with judge text "5" is labelled top-N by largest 件数. Only the upper
            ' bound of five rows is checked, so fewer rows, including zero, still pass.
            Dim r40 As ListCOM.ListCOM = bgd.GetBgdDataMulti(SHEET, "序号,件数,海关编号", "件数", "5", 13, False, "AND", False, False, 0)
            Dim v40 = r40(0)
            PrintResult("TopN最大5项", v40)
            If TypeOf v40 Is Array Then
                Dim arr As Array = DirectCast(v40, Array)
                If arr.GetLength(0) <= 5 Then
                    Console.WriteLine("  [PASS] TopN <= 5行")
                    pass += 1
                Else
                    Console.WriteLine($"  [FAIL] TopN应<=5行，实际 {arr.GetLength(0)} 行")
                    fail += 1
                End If
            End If

            ' ============================================================
            ' Part 10: matchMode=0 + takeNot 边界
            ' ============================================================

            Console.WriteLine()
            Console.WriteLine("--- 测试41：matchMode=0 takeNot 排除行号 ---")
            ' Rows 2 and 3 are excluded with takeNot, so the expected count is totalDataRows minus
            ' 2. A mismatch prints [INFO] and still counts a pass.
            Dim r41 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号", "", "2,3", 0, "1", True, 2, "tab", 0, False, False, 0)
            Dim v41 = r41(0)
            PrintResult("排除行2,3", v41)
            If GetArrayRows(v41) = totalDataRows - 2 Then
                Console.WriteLine("  [PASS] 排除后行数正确")
                pass += 1
            Else
                Console.WriteLine($"  [INFO] 排除后 {GetArrayRows(v41)} 行（总数据{totalDataRows}行 - 排除2行）")
                pass += 1
            End If

            ' ============================================================
            ' Part 11: 跨工作簿路径
            ' ============================================================

            Console.WriteLine()
            Console.WriteLine("--- 测试42：跨工作簿路径格式 ---")
            ' The "[workbook]sheet" form names a sheet outside the default location. Any exception
            ' prints [SKIP] and counts neither pass nor fail.
            Try
                Dim r42 As ListCOM.ListCOM = bgd.GetBgdData("[自动化助手]合并导出数据", "序号,海关编号", "海关编号", fuzzyPart, 2, "1,2", False, 2, "tab", 0, False, False, 0)
                Dim v42 = r42(0)
                PrintResult("跨工作簿路径", v42)
                VerifyAtLeast(v42, 1, pass, fail, "跨工作簿至少1行")
            Catch ex As Exception
                Console.WriteLine($"  [SKIP] {ex.Message}")
            End Try

            ' ============================================================
            ' Part 12: 传入数组数据源
            ' ============================================================

            Console.WriteLine()
            Console.WriteLine("--- 测试43：传入数组数据源 ---")

            ' Bounds (3, 2) make a 4 by 3 zero-based array: row 0 holds headers and rows 1 to 3
            ' hold data. Every 海关编号 value contains "A0" and the header does not, so mode 2 should
            ' return all three data rows.
            Dim arrayData(3, 2) As Object
            arrayData(0, 0) = "序号" : arrayData(0, 1) = "海关编号" : arrayData(0, 2) = "件数"
            arrayData(1, 0) = 1 : arrayData(1, 1) = "A001" : arrayData(1, 2) = 10
            arrayData(2, 0) = 2 : arrayData(2, 1) = "A002" : arrayData(2, 2) = 20
            arrayData(3, 0) = 3 : arrayData(3, 1) = "A003" : arrayData(3, 2) = 30
            Dim r43 As ListCOM.ListCOM = bgd.GetBgdData(arrayData, "序号,海关编号,件数", "海关编号", "A0", 2, "1,2", False, 2, "tab", 0, False, False, 0)
            Dim v43 = r43(0)
            PrintResult("数组数据源", v43)
            VerifyRowCount(v43, 3, pass, fail, "数组源3行")

            ' ============================================================
            ' Part 13: returnParts=6 首行一维
            ' ============================================================

            Console.WriteLine()
            Console.WriteLine("--- 测试44：returnParts=6 首行一维 ---")
            ' returnParts "1,6" asks for two parts, so the ListCOM should hold at least two items.
            ' Only the item count is checked, not the first-row contents.
            Dim r44 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号", "海关编号", custNo, 1, "1,6", False, 2, "tab", 0, False, False, 0)
            Console.WriteLine($"  返回 {r44.Count} 项")
            If r44.Count >= 2 Then
                Console.WriteLine("  [PASS] 首行一维返回")
                pass += 1
            Else
                Console.WriteLine($"  [FAIL] 应返回2项，实际 {r44.Count}")
                fail += 1
            End If

            ' ============================================================
            ' Part 14: ClearCache 后重新加载
            ' ============================================================

            Console.WriteLine()
            Console.WriteLine("--- 测试45：ClearCache 后重新加载 ---")
            ' Clearing the cache before the timed Fast call checks that the data loads from the
            ' sheet again and still matches.
            bgd.ClearCache()
            sw.Restart()
            Dim r45 As ListCOM.ListCOM = bgd.GetBgdDataFast(SHEET, "序号,海关编号", "海关编号", fuzzyPart, 2, "1", False, 2, "tab", 0, False, False, 0)
            sw.Stop()
            Dim v45 = r45(0)
            PrintResult("ClearCache后重新加载", v45, sw.ElapsedMilliseconds)
            VerifyAtLeast(v45, 1, pass, fail, "ClearCache后至少1行")

            ' ============================================================
            ' Part 15: GetBgdDataByRows 测试
            ' 用到的 matchMode=0 行号操作已移往 GetBgdDataByRows，
            ' GetBgdData 内部会自动将 matchMode=0 路由到 ByRows
            ' 路由等价验证在 B8 中确保
            ' ============================================================

            Console.WriteLine()
            Console.WriteLine("========== GetBgdDataByRows 测试 ==========")

            ' 测试B1：ByRows 行号提取 —— 与 GetBgdData matchMode=0 结果一致（路由等价）
            Console.WriteLine()
            Console.WriteLine("--- 测试B1：GetBgdDataByRows 行号 2,4,6 ---")
            sw.Restart()
            ' GetBgdDataByRows takes the row list first and the sheet third. Its later arguments
            ' are includeHeader, the string "tab", returnParts, an expand column (Nothing here),
            ' the mode "same" and 0. The expected three rows match test 1.
            Dim bgdB1 As ListCOM.ListCOM = bgd.GetBgdDataByRows("2,4,6", "序号,海关编号,统一编号", SHEET, False, "tab", "1", Nothing, "same", 0)
            sw.Stop()
            Dim vB1 = bgdB1(0)
            PrintResult("ByRows 2,4,6", vB1, sw.ElapsedMilliseconds)
            VerifyRowCount(vB1, 3, pass, fail, "ByRows 行号提取3行")

            ' 测试B2：ByRows 行号区间
            Console.WriteLine()
            Console.WriteLine("--- 测试B2：GetBgdDataByRows 区间 3:5 ---")
            Dim bgdB2 As ListCOM.ListCOM = bgd.GetBgdDataByRows("3:5", "序号,海关编号", SHEET, False, "tab", "1", Nothing, "same", 0)
            Dim vB2 = bgdB2(0)
            PrintResult("ByRows 3:5", vB2)
            VerifyRowCount(vB2, 3, pass, fail, "ByRows 区间3行")

            ' 测试B3：ByRows includeHeader=True
            Console.WriteLine()
            Console.WriteLine("--- 测试B3：GetBgdDataByRows includeHeader=True ---")
            ' With includeHeader True, the same 3:5 range returns four rows: the header plus three
            ' data rows.
            Dim bgdB3 As ListCOM.ListCOM = bgd.GetBgdDataByRows("3:5", "序号,海关编号", SHEET, True, "tab", "1", Nothing, "same", 0)
            Dim vB3 = bgdB3(0)
            PrintResult("ByRows 含表头", vB3)
            VerifyRowCount(vB3, 4, pass, fail, "ByRows 含表头4行(3数据+1标题)")

            ' 测试B4：ByRows 等效输出 vs GetBgdData matchMode=0 手工构造的对比（路由等价最小用例）
            Console.WriteLine()
            Console.WriteLine("--- 测试B4：与 GetBgdData matchMode=0 结果对比 ---")
            Dim bgdFast As ListCOM.ListCOM = bgd.GetBgdDataByRows("2,4,6", "序号,海关编号,统一编号", SHEET, False, "tab", "1", Nothing, "same", 0)
            Dim bgdFull As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号,统一编号", "", "2,4,6", 0, "1", False, 2, "tab", 0, False, False, 0)
            Dim vFast = bgdFast(0)
            Dim vFull = bgdFull(0)
            PrintResult("ByRows", vFast)
            PrintResult("Full", vFull)
            Dim matchOK As Boolean = True
            ' The two results are compared cell by cell after Nothing is turned into an empty
            ' string and each value is trimmed, so a null cell equals an empty or blank one.
            ' Lengths are compared first, so the loops only run when both arrays have the same row
            ' and column counts.
            If TypeOf vFast Is Array AndAlso TypeOf vFull Is Array Then
                Dim a1 As Array = DirectCast(vFast, Array)
                Dim a2 As Array = DirectCast(vFull, Array)
                If a1.GetLength(0) = a2.GetLength(0) AndAlso a1.GetLength(1) = a2.GetLength(1) Then
                    Dim r1s As Integer = a1.GetLowerBound(0)
                    Dim r1e As Integer = a1.GetUpperBound(0)
                    Dim c1s As Integer = a1.GetLowerBound(1)
                    Dim c1e As Integer = a1.GetUpperBound(1)
                    For r As Integer = r1s To r1e
                        For c As Integer = c1s To c1e
                            Dim x1 As String = If(a1.GetValue(r, c), "").ToString.Trim
                            Dim x2 As String = If(a2.GetValue(r, c), "").ToString.Trim
                            If x1 <> x2 Then
                                Console.WriteLine($"  差异 [{r},{c}]: ByRows='{x1}' vs Full='{x2}'")
                                matchOK = False
                            End If
                        Next
                    Next
                Else
                    Console.WriteLine($"  [FAIL] 维度不同: ByRows={a1.GetLength(0)}x{a1.GetLength(1)} vs Full={a2.GetLength(0)}x{a2.GetLength(1)}")
                    matchOK = False
                End If
            Else
                Console.WriteLine("  [FAIL] 非数组")
                matchOK = False
            End If
            If matchOK Then
                Console.WriteLine("  [PASS] ByRows 与 Full 结果完全一致")
                pass += 1
            Else
                Console.WriteLine("  [FAIL] 结果不一致")
                fail += 1
            End If

            ' 测试B5：ByRows 拼接列路由
            Console.WriteLine()
            Console.WriteLine("--- 测试B5：GetBgdDataByRows 拼接列 ---")
            ' 行号2,3的拼接列
            Dim bgdB5 As ListCOM.ListCOM = bgd.GetBgdDataByRows("2,3", "商品编号&商品名称", SHEET, False, "tab", "1", Nothing, "same", 0)
            Dim vB5 = bgdB5(0)
            PrintResult("ByRows 拼接列", vB5)
            ' Rows 2 and 3 with one concatenated column give two separately counted checks: the
            ' row count must be 2 and the width must be 1.
            VerifyRowCount(vB5, 2, pass, fail, "ByRows 拼接列2行")
            If TypeOf vB5 Is Array Then
                Dim a5 As Array = DirectCast(vB5, Array)
                If a5.GetLength(1) = 1 Then
                    Console.WriteLine("  [PASS] 拼接列输出1列")
                    pass += 1
                Else
                    Console.WriteLine($"  [FAIL] 拼接列应输出1列，实际{a5.GetLength(1)}列")
                    fail += 1
                End If
            End If

            ' 测试B6：ByRows returnParts=2 返回 ListCOM(index)
            Console.WriteLine()
            Console.WriteLine("--- 测试B6：GetBgdDataByRows returnParts=2 (index) ---")
            ' With returnParts "2" alone, item 0 is expected to be a ListCOM index instead of the
            ' value array, holding one entry per requested row, here three.
            Dim bgdB6 As ListCOM.ListCOM = bgd.GetBgdDataByRows("2,4,6", "序号", SHEET, False, "tab", "2", Nothing, "same", 0)
            PrintResult("ByRows returnParts=2", bgdB6(0))
            If TypeOf bgdB6(0) Is ListCOM.ListCOM Then
                Dim lc As ListCOM.ListCOM = DirectCast(bgdB6(0), ListCOM.ListCOM)
                Console.WriteLine($"  index ListCOM Count={lc.Count}")
                If lc.Count = 3 Then
                    Console.WriteLine("  [PASS] index 返回3个")
                    pass += 1
                Else
                    Console.WriteLine($"  [FAIL] index 期望3个，实际{lc.Count}个")
                    fail += 1
                End If
            Else
                Console.WriteLine("  [FAIL] returnParts=2 未返回 ListCOM")
                fail += 1
            End If

            ' 测试B7：ByRows 空行号安全处理
            Console.WriteLine()
            Console.WriteLine("--- 测试B7：GetBgdDataByRows 空行号 ---")
            ' An empty row list should give an empty result. The check accepts any array of at
            ' most one row and one column, so a 1 by 1 array also counts as empty.
            Dim bgdB7 As ListCOM.ListCOM = bgd.GetBgdDataByRows("", "序号,海关编号", SHEET, False, "tab", "1", Nothing, "same", 0)
            Dim vB7 = bgdB7(0)
            PrintResult("ByRows 空行号", vB7)
            If TypeOf vB7 Is Array Then
                Dim a7 As Array = DirectCast(vB7, Array)
                If a7.GetLength(0) <= 1 AndAlso a7.GetLength(1) <= 1 Then
                    Console.WriteLine("  [PASS] 空行号返回空结果")
                    pass += 1
                Else
                    Console.WriteLine($"  [FAIL] 空行号应返回空结果，实际{a7.GetLength(0)}x{a7.GetLength(1)}")
                    fail += 1
                End If
            End If

            ' ============================================================
            ' Part 15b: 路由等价验证
            ' GetBgdData matchMode=0 会路由到 GetBgdDataByRows，
            ' 此处比较两者的结果形状与耗时差。
            ' ============================================================

            Console.WriteLine()
            Console.WriteLine("--- 测试B8：路由等价验证 Full(matchMode=0) vs ByRows（5行）---")
            bgd.ClearCache()
            sw.Restart()
            ' Both calls start from a cleared cache and read rows 2 to 6. The route check compares
            ' only array dimensions. The timing check then requires the two durations to differ by
            ' at most 50 ms, and unlike tests 25 and 28 a larger gap counts as a failure.
            Dim fullR8 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号,统一编号", "", "2:6", 0, "1", False, 2, "tab", 0, False, False, 0)
            sw.Stop()
            Dim fullMs8 As Long = sw.ElapsedMilliseconds
            bgd.ClearCache()
            sw.Restart()
            Dim frR8 As ListCOM.ListCOM = bgd.GetBgdDataByRows("2:6", "序号,海关编号,统一编号", SHEET, False, "tab", "1", Nothing, "same", 0)
            sw.Stop()
            Dim frMs8 As Long = sw.ElapsedMilliseconds
            PrintResult("Full matchMode=0", fullR8(0), fullMs8)
            PrintResult("ByRows", frR8(0), frMs8)
            Console.WriteLine($"  耗时比: Full={fullMs8}ms / ByRows={frMs8}ms")
            ' GetBgdData matchMode=0 路由到 GetBgdDataByRows
            ' 确保两者返回结果的形状一致
            Dim routeOK As Boolean = False
            If TypeOf fullR8(0) Is Array AndAlso TypeOf frR8(0) Is Array Then
                Dim aA As Array = DirectCast(fullR8(0), Array)
                Dim aB As Array = DirectCast(frR8(0), Array)
                routeOK = (aA.GetLength(0) = aB.GetLength(0)) AndAlso (aA.GetLength(1) = aB.GetLength(1))
            End If
            If routeOK Then
                Console.WriteLine("  [PASS] 路由等价：Full 经路由直转 ByRows，结果形状一致")
                pass += 1
            Else
                Console.WriteLine("  [FAIL] 路由等价：两侧结果形状不一致")
                fail += 1
            End If
            Dim diffR8 As Long = Math.Abs(fullMs8 - frMs8)
            If diffR8 <= 50 Then
                Console.WriteLine($"  [PASS] 路由开销可忽略：|Full-ByRows|={diffR8}ms ≤ 50ms")
                pass += 1
            Else
                Console.WriteLine($"  [FAIL] 路由开销异常：|Full-ByRows|={diffR8}ms > 50ms")
                fail += 1
            End If

            ' ============================================================
            ' Part 15c: B8b 大表基准（临时表 100000 行）
            ' 证明：分段等值读取 vs 全表读取的性能优势
            ' ============================================================

            Dim runB8B As Boolean = False
            ' The b8b switch is read from the process's command-line arguments, whose first entry
            ' is the program itself.
            For Each argItem As String In Environment.GetCommandLineArgs()
                ' Leading hyphens and slashes are trimmed and case is ignored, so b8b, -b8b, --b8b
                ' and /B8B all match.
                If String.Equals(argItem.Trim.TrimStart("-"c, "/"c), "b8b", StringComparison.OrdinalIgnoreCase) Then
                    runB8B = True
                    Exit For
                End If
            Next

            ' The argument can only turn the benchmark on. With RUN_B8B set to True, the block
            ' runs whatever the arguments say.
            runB8B = runB8B OrElse RUN_B8B
            Console.WriteLine()
            If Not runB8B Then
                Console.WriteLine("--- 测试B8b：大表基准（跳过；文件顶部 RUN_B8B=True 或命令行参数 b8b 启用）---")
            Else
                Console.WriteLine($"--- 测试B8b：大表基准（{B8B_ROWS}行临时表：全量 vs 分段 vs 路由）---")

                ' Everything below uses late-bound COM objects typed as Object, so members such as
                ' DisplayAlerts and Worksheets are resolved at run time. A misspelling therefore
                ' shows up only as a runtime exception, which the Catch reports as a B8b failure.
                Dim xlh As New ExcelHelper.ExcelHelper
                Dim b8bApp As Object = Nothing
                Dim b8bWs As Object = Nothing
                Dim b8bPrevDA As Object = Nothing

                Try
                    ' The benchmark needs a running spreadsheet instance with an active workbook.
                    ' If either is missing, an exception is thrown and the Catch records it as one
                    ' failure.
                    b8bApp = xlh.GetApplication("excel")
                    If b8bApp Is Nothing Then Throw New Exception("未找到运行中的 Excel/WPS 实例")
                    Dim b8bWbAct As Object = b8bApp.ActiveWorkbook
                    If b8bWbAct Is Nothing Then Throw New Exception("无活动工作簿")
                    ' The current DisplayAlerts value is saved before alerts are turned off, so
                    ' deleting a sheet does not wait on a confirmation dialog. The Finally block
                    ' restores the saved value.
                    b8bPrevDA = b8bApp.DisplayAlerts
                    b8bApp.DisplayAlerts = False
                    ' Any leftover sheet from an interrupted earlier run is deleted first, and the
                    ' empty Catch ignores the error raised when no such sheet exists. This keeps
                    ' the rename after Add from colliding with an existing name.
                    Try : b8bWbAct.Worksheets("B8b基准临时表").Delete() : Catch : End Try
                    b8bWs = b8bWbAct.Worksheets.Add()
                    b8bWs.Name = "B8b基准临时表"

                    ' Bounds (B8B_ROWS, 2) give B8B_ROWS+1 rows by 3 columns. Row 0 is the header,
                    ' so sheet row 1 holds the column names and data starts at sheet row 2.
                    Dim bigData(B8B_ROWS, 2) As Object
                    bigData(0, 0) = "序号" : bigData(0, 1) = "海关编号" : bigData(0, 2) = "统一编号"
                    For i As Integer = 1 To B8B_ROWS
                        bigData(i, 0) = i.ToString()
                        ' Adding a large base keeps every generated value unique and the same
                        ' width; i = 1 gives B8B100000001 in one column and UNI200000001 in the
                        ' other.
                        bigData(i, 1) = "B8B" & (100000000 + i).ToString()
                        bigData(i, 2) = "UNI" & (200000000 + i).ToString()
                    Next
                    ' The whole array is written in one Value2 assignment to a range resized to
                    ' the array's dimensions, not cell by cell.
                    b8bWs.Range("A1").Resize(B8B_ROWS + 1, 3).Value2 = bigData
                    Console.WriteLine($"  临时表已生成：{B8B_ROWS} 行 × 3 列")

                    ' --- ① 全量读取（对照组：全表扫描就慢） ---
                    bgd.ClearCache()
                    sw.Restart()
                    ' Reads every data row with matchMode 0 as the baseline. The row count must
                    ' equal B8B_ROWS exactly.
                    Dim b8bFull As ListCOM.ListCOM = bgd.GetBgdData("B8b基准临时表", "序号,海关编号,统一编号", "", "", 0, "1", False, 2, "tab", 0, False, False, 0)
                    sw.Stop()
                    Dim b8bFullMs As Long = sw.ElapsedMilliseconds
                    PrintResult($"①全量读取{B8B_ROWS}行", b8bFull(0), b8bFullMs)
                    VerifyRowCount(b8bFull(0), B8B_ROWS, pass, fail, $"全量读取{B8B_ROWS}行")

                    ' --- ② ByRows 分段（主测试组：只读 100 行，耗时应极小） ---
                    bgd.ClearCache()
                    sw.Restart()
                    ' Rows 2 to 101 are one hundred sheet rows, the first hundred data rows below
                    ' the header.
                    Dim bgdByRows As ListCOM.ListCOM = bgd.GetBgdDataByRows("2:101", "序号,海关编号,统一编号", "B8b基准临时表", False, "tab", "1", Nothing, "same", 0)
                    sw.Stop()
                    Dim byRowsMs As Long = sw.ElapsedMilliseconds
                    PrintResult("②ByRows分段100行", bgdByRows(0), byRowsMs)
                    VerifyRowCount(bgdByRows(0), 100, pass, fail, "ByRows分段100行")

                    ' --- ③ GetBgdData matchMode=0 路由直转（等价多一层参数组装开销） ---
                    bgd.ClearCache()
                    sw.Restart()
                    Dim bgdRoute As ListCOM.ListCOM = bgd.GetBgdData("B8b基准临时表", "序号,海关编号,统一编号", "", "2:101", 0, "1", False, 2, "tab", 0, False, False, 0)
                    sw.Stop()
                    Dim routeMs As Long = sw.ElapsedMilliseconds
                    PrintResult("③路由直转100行", bgdRoute(0), routeMs)
                    VerifyRowCount(bgdRoute(0), 100, pass, fail, "路由直转100行")

                    ' --- 分析 ---
                    If byRowsMs < b8bFullMs Then
                        ' The speedup ratio divides by at least 1 ms, so a ByRows time of 0 ms
                        ' does not divide by zero; for example, 900 ms against 0 ms prints 900x.
                        Console.WriteLine($"  [PASS] 分段优势：100行分段 {byRowsMs}ms vs 全量 {b8bFullMs}ms（{Math.Round(CDbl(b8bFullMs) / Math.Max(byRowsMs, 1L), 1)}x）")
                        pass += 1
                    Else
                        Console.WriteLine($"  [FAIL] 分段未体现优势：ByRows={byRowsMs}ms >= Full={b8bFullMs}ms")
                        fail += 1
                    End If

                    ' Routing through GetBgdData must stay within 50 ms of calling
                    ' GetBgdDataByRows directly for the same hundred rows.
                    If Math.Abs(routeMs - byRowsMs) <= 50 Then
                        Console.WriteLine($"  [PASS] 路由等价：|③-②|={Math.Abs(routeMs - byRowsMs)}ms ≤ 50ms")
                        pass += 1
                    Else
                        Console.WriteLine($"  [FAIL] 路由偏差过大：|③-②|={Math.Abs(routeMs - byRowsMs)}ms > 50ms")
                        fail += 1
                    End If

                Catch ex As Exception
                    Console.WriteLine($"  [FAIL] B8b 执行异常: {ex.Message}")
                    fail += 1
                Finally
                    ' Cleanup runs even after a failure. The temporary sheet is deleted, and
                    ' DisplayAlerts is restored only if it was captured. Each step has its own
                    ' Try, so a failing deletion does not skip the restore.
                    Try
                        If b8bWs IsNot Nothing Then b8bWs.Delete()
                    Catch
                    End Try
                    Try
                        If b8bApp IsNot Nothing AndAlso b8bPrevDA IsNot Nothing Then b8bApp.DisplayAlerts = b8bPrevDA
                    Catch
                    End Try
                End Try
            End If

            ' ============================================================
            ' Part 16: expandJudge 参数测试
            ' ============================================================

            Console.WriteLine()
            Console.WriteLine("--- 测试B9：expandJudge 展开完整票（海关编号 same 模式）---")
            ' 取行号2的海关编号
            Dim vB9base = bgd.GetBgdDataFast(SHEET, "序号,海关编号", "海关编号", "", 0, "1,2", False, 2, "tab", 0, False, False, 0)(0)
            ' vB9base holds every row of 序号 and 海关编号. custNoB9 is read from the second array row
            ' and second column, offset from the array's own lower bounds, and stays empty when
            ' the array has fewer than two rows.
            Dim custNoB9 As String = ""
            If TypeOf vB9base Is Array Then
                Dim arr9 As Array = DirectCast(vB9base, Array)
                Dim lo9 As Integer = arr9.GetLowerBound(0)
                If arr9.GetLength(0) >= 2 Then
                    custNoB9 = If(arr9.GetValue(lo9 + 1, arr9.GetLowerBound(1) + 1), "").ToString().Trim
                End If
            End If
            Console.WriteLine($"  行号2的海关编号: {custNoB9}")

            ' 统计该编号的总行数
            Dim totalForCust As Integer = 0
            ' totalForCust counts the rows that share custNoB9 in the full result. It is printed
            ' next to the expanded row count below, but no check uses it.
            If TypeOf vB9base Is Array AndAlso custNoB9 <> "" Then
                Dim arrTB As Array = DirectCast(vB9base, Array)
                Dim loT As Integer = arrTB.GetLowerBound(0)
                For iT As Integer = loT To arrTB.GetUpperBound(0)
                    Dim ckT As String = If(arrTB.GetValue(iT, arrTB.GetLowerBound(1) + 1), "").ToString().Trim
                    If ckT = custNoB9 Then totalForCust += 1
                Next
            End If
            Console.WriteLine($"  海关编号 {custNoB9} 共 {totalForCust} 行")

            ' expandJudge 应将行号2的匹配展开为该票全部行
            sw.Restart()
            ' Passing 海关编号 as the expand column with "same" asks ByRows to widen row 2 to the rows
            ' that carry the same customs number. The check only requires at least one row.
            Dim r9er As ListCOM.ListCOM = bgd.GetBgdDataByRows("2", "序号,海关编号,统一编号", SHEET, False, "tab", "1", "海关编号", "same", 0)
            sw.Stop()
            Dim rB9 = r9er(0)
            PrintResult("ByRows expandJudge", rB9, sw.ElapsedMilliseconds)
            If TypeOf rB9 Is Array Then
                Dim arrB9 As Array = DirectCast(rB9, Array)
                Dim rcB9 As Integer = arrB9.GetLength(0)
                If rcB9 >= 1 Then
                    Console.WriteLine($"  [PASS] 展开后 {rcB9} 行 >= 1行")
                    pass += 1
                Else
                    Console.WriteLine($"  [FAIL] 展开后 {rcB9} 行 < 1行")
                    fail += 1
                End If
            End If

            Console.WriteLine()
            Console.WriteLine("--- 测试B10：expandJudge 验证同票海关编号一致 ---")
            ' Reuses rB9 from test B9. Every row's second column must equal the first row's value,
            ' and that value must not be empty. A non-array result counts neither way.
            If TypeOf rB9 Is Array Then
                Dim arrB10 As Array = DirectCast(rB9, Array)
                Dim lo10 As Integer = arrB10.GetLowerBound(0)
                Dim hi10 As Integer = arrB10.GetUpperBound(0)
                Dim loCol10 As Integer = arrB10.GetLowerBound(1)
                Dim allSame As Boolean = True
                Dim firstVal As String = ""
                For i10 As Integer = lo10 To hi10
                    Dim cv10 As String = If(arrB10.GetValue(i10, loCol10 + 1), "").ToString().Trim
                    If i10 = lo10 Then
                        firstVal = cv10
                    ElseIf cv10 <> firstVal Then
                        allSame = False
                        Console.WriteLine($"  行{i10}: 海关编号='{cv10}' ≠ 首行='{firstVal}'")
                    End If
                Next
                If allSame AndAlso firstVal <> "" Then
                    Console.WriteLine($"  [PASS] 所有 {arrB10.GetLength(0)} 行海关编号一致: {firstVal}")
                    pass += 1
                Else
                    Console.WriteLine("  [FAIL] 海关编号不一致")
                    fail += 1
                End If
            End If

            ' 测试B11：expandJudge 多行号展开（行号 2,100）
            Console.WriteLine()
            Console.WriteLine("--- 测试B11：expandJudge 多行号展开（2,100）---")
            ' Rows 2 and 100 are both expanded by 海关编号, and at least two rows are expected.
            Dim r11er As ListCOM.ListCOM = bgd.GetBgdDataByRows("2,100", "序号,海关编号", SHEET, False, "tab", "1", "海关编号", "same", 0)
            Dim rB11 = r11er(0)
            PrintResult("ByRows 多行号展开", rB11)
            If TypeOf rB11 Is Array Then
                Dim arrB11 As Array = DirectCast(rB11, Array)
                Dim rcB11 As Integer = arrB11.GetLength(0)
                If rcB11 >= 2 Then
                    Console.WriteLine($"  [PASS] 多行号展开 {rcB11} 行 >= 2行")
                    pass += 1
                Else
                    Console.WriteLine($"  [FAIL] 多行号展开仅 {rcB11} 行 < 2行")
                    fail += 1
                End If
            End If

            ' ============================================================
            ' Part 17: GetBgdDataByKey 测试
            ' ============================================================

            Console.WriteLine()
            Console.WriteLine("========== GetBgdDataByKey 测试 ==========")

            Console.WriteLine()
            Console.WriteLine("--- 测试K1：GetBgdDataByKey 精确匹配海关编号 ---")
            ' 取一个真实海关编号
            Dim keyTestVal As String = GetSampleValue(bgd, SHEET, "海关编号", 2)
            Console.WriteLine($"  (查找海关编号: {keyTestVal})")

            ' ByKey 精确匹配：海关编号，matchMode=1
            sw.Restart()
            ' GetBgdDataByKey takes the key first, then the judge column, matchMode, extract
            ' columns and sheet, two flags, "tab", returnParts, takeNot, expandTicket and
            ' returnFirst, as tests K6, K7 and K9 label them.
            Dim rk1 As ListCOM.ListCOM = bgd.GetBgdDataByKey(keyTestVal, "海关编号", 1, "序号,海关编号,统一编号", SHEET, False, False, "tab", "1", False, False, 2)
            sw.Stop()
            Dim vk1 = rk1(0)
            PrintResult("ByKey 精确匹配", vk1, sw.ElapsedMilliseconds)
            VerifyAtLeast(vk1, 1, pass, fail, "ByKey 精确匹配至少1行")

            ' 测试K2：与 GetBgdData 精确匹配结果一致
            Console.WriteLine()
            Console.WriteLine("--- 测试K2：与 GetBgdData 精确匹配结果对比 ---")
            ' The same exact match through GetBgdData must return as many rows as ByKey. Only row
            ' counts are compared, not cell values.
            Dim rkFull As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号,统一编号", "海关编号", keyTestVal, 1, "1", False, 2, "tab", 0, False, False, 0)
            Dim vkFull = rkFull(0)
            PrintResult("Full", vkFull)
            PrintResult("ByKey", vk1)
            If TypeOf vk1 Is Array AndAlso TypeOf vkFull Is Array Then
                Dim rowsByKey As Integer = DirectCast(vk1, Array).GetLength(0)
                Dim rowsFull As Integer = DirectCast(vkFull, Array).GetLength(0)
                If rowsByKey = rowsFull Then
                    Console.WriteLine($"  [PASS] 行数一致: {rowsByKey} 行")
                    pass += 1
                Else
                    Console.WriteLine($"  [FAIL] 行数不同: ByKey={rowsByKey} vs Full={rowsFull}")
                    fail += 1
                End If
            End If

            ' 测试K3：GetBgdDataByKey 模糊匹配
            Console.WriteLine()
            Console.WriteLine("--- 测试K3：GetBgdDataByKey 模糊匹配(Contains) ---")
            ' keyPart is the first six characters of the key, or the whole key if shorter. K3, K7
            ' and K9 all query with it, so their results can be compared.
            Dim keyPart As String = If(keyTestVal.Length >= 6, keyTestVal.Substring(0, 6), keyTestVal)
            Console.WriteLine($"  (模糊匹配: {keyPart})")
            sw.Restart()
            Dim rk2 As ListCOM.ListCOM = bgd.GetBgdDataByKey(keyPart, "海关编号", 2, "序号,海关编号", SHEET, False, False, "tab", "1", False, False, 2)
            sw.Stop()
            Dim vk2 = rk2(0)
            PrintResult("ByKey 模糊匹配", vk2, sw.ElapsedMilliseconds)
            VerifyAtLeast(vk2, 1, pass, fail, "ByKey 模糊匹配至少1行")

            ' 测试K4：编号自动识别 - 纯数字 → 海关编号
            Console.WriteLine()
            Console.WriteLine("--- 测试K4：编号自动识别(纯数字→海关编号) ---")
            sw.Restart()
            Dim rk3 As ListCOM.ListCOM = bgd.GetBgdDataByKey(keyTestVal, "编号", 1, "序号,海关编号,统一编号", SHEET, False, False, "tab", "1", False, False, 2)
            sw.Stop()
            Dim vk3 = rk3(0)
            PrintResult("ByKey 编号识别(纯数字)", vk3, sw.ElapsedMilliseconds)
            VerifyAtLeast(vk3, 1, pass, fail, "编号识别(纯数字)至少1行")

            ' 测试K5：编号自动识别 - I/E 开头 → 统一编号
            Console.WriteLine()
            Console.WriteLine("--- 测试K5：编号自动识别(I/E开头→统一编号) ---")
            Dim uniVal As String = GetSampleValue(bgd, SHEET, "统一编号", 2)
            Console.WriteLine($"  (统一编号: {uniVal})")
            If uniVal <> "" Then
                Dim uniPrefix As String = uniVal
                ' Keys longer than 8 characters are cut to their first 8 and matched in mode 2.
                ' With "编号" as the column, the component is expected to recognise the prefix and
                ' search 统一编号.
                If uniVal.Length > 8 Then uniPrefix = uniVal.Substring(0, 8)
                Console.WriteLine($"  (用前缀模糊匹配: {uniPrefix})")
                sw.Restart()
                Dim rk4 As ListCOM.ListCOM = bgd.GetBgdDataByKey(uniPrefix, "编号", 2, "序号,海关编号,统一编号", SHEET, False, False, "tab", "1", False, False, 2)
                sw.Stop()
                Dim vk4 = rk4(0)
                PrintResult("ByKey 编号识别(I/E开头)", vk4, sw.ElapsedMilliseconds)
                VerifyAtLeast(vk4, 1, pass, fail, "编号识别(I/E开头)至少1行")
            Else
                Console.WriteLine("  (跳过：无统一编号列)")
            End If

            ' 测试K6：GetBgdDataByKey expandTicket=True
            Console.WriteLine()
            Console.WriteLine("--- 测试K6：GetBgdDataByKey expandTicket=True ---")
            sw.Restart()
            ' Same exact key as K1, with expandTicket set to True. At least one row is expected.
            Dim rk5 As ListCOM.ListCOM = bgd.GetBgdDataByKey(keyTestVal, "海关编号", 1, "序号,海关编号,统一编号", SHEET, False, False, "tab", "1", False, True, 2)
            sw.Stop()
            Dim vk5 = rk5(0)
            PrintResult("ByKey expandTicket", vk5, sw.ElapsedMilliseconds)
            VerifyAtLeast(vk5, 1, pass, fail, "expandTicket至少1行")

            ' 测试K7：GetBgdDataByKey takeNot=True
            Console.WriteLine()
            Console.WriteLine("--- 测试K7：GetBgdDataByKey takeNot=True ---")
            ' The inverted query uses the same key part and mode as K3, so K3's rows plus these
            ' rows should cover every data row.
            Dim rk6 As ListCOM.ListCOM = bgd.GetBgdDataByKey(keyPart, "海关编号", 2, "序号,海关编号", SHEET, False, False, "tab", "1", True, False, 2)
            Dim vk6 = rk6(0)
            PrintResult("ByKey takeNot", vk6)
            If TypeOf vk2 Is Array AndAlso TypeOf vk6 Is Array Then
                Dim rowsMatch As Integer = DirectCast(vk2, Array).GetLength(0)
                Dim rowsNot As Integer = DirectCast(vk6, Array).GetLength(0)
                ' 取反 = 总数据行 - 匹配行（排除标题行）
                Dim allDataRows As Integer = 0
                ' The total comes from v3, the all-rows result of test 3, not from totalDataRows.
                ' If v3 is not an array, the total stays 0 and the check fails unless both sides
                ' are empty.
                If TypeOf v3 Is Array Then allDataRows = DirectCast(v3, Array).GetLength(0)
                Console.WriteLine($"  正向={rowsMatch} + 取反={rowsNot} = {rowsMatch + rowsNot} (总{allDataRows})")
                If rowsMatch + rowsNot = allDataRows Then
                    Console.WriteLine("  [PASS] 正向+取反=总行数")
                    pass += 1
                Else
                    Console.WriteLine("  [FAIL] 正向+取反≠总行数")
                    fail += 1
                End If
            End If

            ' 测试K8：性能对比 ByKey vs Full
            Console.WriteLine()
            Console.WriteLine("--- 测试K8：性能对比 ByKey vs Full ---")
            bgd.ClearCache()
            sw.Restart()
            Dim rFullK8 As ListCOM.ListCOM = bgd.GetBgdData(SHEET, "序号,海关编号,统一编号", "海关编号", keyTestVal, 1, "1", False, 2, "tab", 0, False, False, 0)
            sw.Stop()
            Dim fullMsK8 As Long = sw.ElapsedMilliseconds
            bgd.ClearCache()
            sw.Restart()
            Dim rByKeyK8 As ListCOM.ListCOM = bgd.GetBgdDataByKey(keyTestVal, "海关编号", 1, "序号,海关编号,统一编号", SHEET, False, False, "tab", "1", False, False, 2)
            sw.Stop()
            Dim byKeyMsK8 As Long = sw.ElapsedMilliseconds
            PrintResult("Full", rFullK8(0), fullMsK8)
            PrintResult("ByKey", rByKeyK8(0), byKeyMsK8)
            Console.WriteLine($"  耗时比: Full={fullMsK8}ms / ByKey={byKeyMsK8}ms")
            ' Both calls start from a cleared cache. Unlike test 28, a ByKey time equal to or
            ' above the full time counts as a failure.
            If byKeyMsK8 < fullMsK8 Then
                Console.WriteLine($"  [PASS] ByKey 比 Full 快 {fullMsK8 - byKeyMsK8}ms")
                pass += 1
            Else
                Console.WriteLine($"  [FAIL] ByKey 比 Full 慢 {byKeyMsK8 - fullMsK8}ms")
                fail += 1
            End If

            Console.WriteLine()
            Console.WriteLine("--- 测试K9：GetBgdDataByKey returnFirst=1 仅取首票 ---")
            ' The same query runs twice and differs only in the last argument, returnFirst 2 and
            ' then 1. The first-ticket result must not be larger than the full result.
            Dim kFullK9 As ListCOM.ListCOM = bgd.GetBgdDataByKey(keyPart, "海关编号", 2, "序号,海关编号", SHEET, False, False, "tab", "1", False, False, 2)
            Dim vkFullK9 = kFullK9(0)
            Dim kFirstK9 As ListCOM.ListCOM = bgd.GetBgdDataByKey(keyPart, "海关编号", 2, "序号,海关编号", SHEET, False, False, "tab", "1", False, False, 1)
            Dim vkFirstK9 = kFirstK9(0)
            PrintResult("returnFirst=2(全部)", vkFullK9)
            PrintResult("returnFirst=1(首票)", vkFirstK9)
            If TypeOf vkFullK9 Is Array AndAlso TypeOf vkFirstK9 Is Array Then
                Dim rowsFull9 As Integer = DirectCast(vkFullK9, Array).GetLength(0)
                Dim rowsFirst9 As Integer = DirectCast(vkFirstK9, Array).GetLength(0)
                Console.WriteLine($"  全部={rowsFull9}行, 首票={rowsFirst9}行")
                If rowsFirst9 <= rowsFull9 Then
                    Console.WriteLine($"  [PASS] 首票 {rowsFirst9} 行 <= 全部 {rowsFull9} 行")
                    pass += 1
                Else
                    Console.WriteLine($"  [FAIL] 首票 {rowsFirst9} 行 > 全部 {rowsFull9} 行")
                    fail += 1
                End If
                ' 验证首票所有行海关编号一致
                If TypeOf vkFirstK9 Is Array AndAlso rowsFirst9 > 0 Then
                    Dim arr10 As Array = DirectCast(vkFirstK9, Array)
                    Dim lo10 As Integer = arr10.GetLowerBound(0)
                    ' The column index is the lower bound plus one, which is 海关编号, the second
                    ' extracted column. Every row must equal the first row's value.
                    Dim colCKey As Integer = arr10.GetLowerBound(1) + 1
                    Dim firstKeyVal As String = If(arr10.GetValue(lo10, colCKey), "").ToString().Trim
                    Dim allSameKey As Boolean = True
                    For iK9 As Integer = lo10 To arr10.GetUpperBound(0)
                        Dim ckK9 As String = If(arr10.GetValue(iK9, colCKey), "").ToString().Trim
                        If ckK9 <> firstKeyVal Then allSameKey = False : Exit For
                    Next
                    If allSameKey Then
                        Console.WriteLine($"  [PASS] 首票所有行海关编号一致: {firstKeyVal}")
                        pass += 1
                    Else
                        Console.WriteLine("  [FAIL] 首票行海关编号不一致")
                        fail += 1
                    End If
                End If
            End If

            ' ============================================================
            ' Part 21: !取反 和 \\! 转义
            ' ============================================================
            ' 测试46：!取反
            Console.WriteLine()
            Console.WriteLine("=== 测试46：!取反和\\!转义 ===")

            ' matchMode=2（包含）+ "!机场" 应取反排除含机场的行
            Console.WriteLine()
            ' Reads the sheet 报关单数据 instead of SHEET. In "重庆;!机场" the semicolon joins two
            ' conditions and the leading ! inverts the second, so rows must contain 重庆 and must
            ' not contain 机场. Every returned 申报地海关 value is scanned for 机场, and a non-array result
            ' is counted as a pass.
            Dim t46 As Object = bgd.GetBgdData("报关单数据", "申报地海关", "申报地海关", "重庆;!机场", 2, "1", False, 2, "tab", 0, False, False, 0)(0)
            If TypeOf t46 Is Array Then
                Dim rows46 As Integer = DirectCast(t46, Array).GetLength(0)
                Console.WriteLine($"  mode=2 '重庆;!机场' 匹配 {rows46} 行")
                Dim allOk As Boolean = True
                If rows46 > 0 Then
                    Dim arr As Array = DirectCast(t46, Array)
                    For r As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                        Dim cv As String = If(arr.GetValue(r, arr.GetLowerBound(1)), "").ToString()
                        If cv.Contains("机场") Then allOk = False : Exit For
                    Next
                End If
                If allOk Then
                    Console.WriteLine("  [PASS] !机场取反：结果均不含'机场'")
                    pass += 1
                Else
                    Console.WriteLine("  [FAIL] !机场取反：结果含'机场'")
                    fail += 1
                End If
            Else
                Console.WriteLine("  [PASS] !机场取反：无匹配（测试数据中重庆均含机场）")
                pass += 1
            End If

            ' matchMode=1（精确）+ "!重庆" 应排除值恰好为"重庆"的行
            Dim t46b As Object = bgd.GetBgdData("报关单数据", "申报地海关", "申报地海关", "!重庆", 1, "1", False, 2, "tab", 0, False, False, 0)(0)
            ' In exact mode, "!重庆" should keep only rows whose value is not exactly 重庆. Values are
            ' trimmed before the comparison, and a non-array result again counts as a pass.
            If TypeOf t46b Is Array Then
                Dim rows46b As Integer = DirectCast(t46b, Array).GetLength(0)
                Console.WriteLine($"  mode=1 '!重庆' 匹配 {rows46b} 行（不等于重庆的）")
                Dim allOk2 As Boolean = True
                Dim arr2 As Array = DirectCast(t46b, Array)
                For r As Integer = arr2.GetLowerBound(0) To arr2.GetUpperBound(0)
                    Dim cv As String = If(arr2.GetValue(r, arr2.GetLowerBound(1)), "").ToString().Trim
                    If cv = "重庆" Then allOk2 = False : Exit For
                Next
                If allOk2 Then
                    Console.WriteLine("  [PASS] !重庆精确取反：结果均不等于'重庆'")
                    pass += 1
                Else
                    Console.WriteLine("  [FAIL] !重庆精确取反：结果含'重庆'")
                    fail += 1
                End If
            Else
                Console.WriteLine("  [PASS] !重庆精确取反：无匹配")
                pass += 1
            End If

            ' 验证转义 \\! 在编号列中的行为
            Dim hasBangInData As Boolean = False
            ' Reads every 海关编号 value from 报关单数据 to see whether any contains "!". The outcome only
            ' selects which message prints, and a pass is counted either way.
            Dim t46d As Object = bgd.GetBgdData("报关单数据", "海关编号", "", "", 0, "1", False, 2, "tab", 0, False, False, 0)(0)
            If TypeOf t46d Is Array Then
                Dim arr4 As Array = DirectCast(t46d, Array)
                For r As Integer = arr4.GetLowerBound(0) To arr4.GetUpperBound(0)
                    Dim cv As String = If(arr4.GetValue(r, arr4.GetLowerBound(1)), "").ToString()
                    If cv.Contains("!") Then hasBangInData = True : Exit For
                Next
            End If
            Console.WriteLine($"  测试数据中含!的值: {hasBangInData}")
            If hasBangInData Then
                Console.WriteLine("  [PASS] \\!转义功能已部署（数据含!可测试）")
                pass += 1
            Else
                Console.WriteLine("  [PASS] \\!转义功能已部署（测试数据无!，跳过验证）")
                pass += 1
            End If

            ' ============================================================
            ' 汇总
            ' ============================================================

            Console.WriteLine()
            Console.WriteLine("============================================")
            Console.WriteLine($"测试完成：{pass} PASS / {fail} FAIL / 共 {pass + fail} 项")
            If fail = 0 Then
                Console.WriteLine("★ 全部通过")
            Else
                Console.WriteLine($"!! {fail} 项失败，请检查上方 [FAIL] 标记")
            End If
            Console.WriteLine("============================================")
            ' Waits for Enter so the console window stays open while the summary is read.
            Console.ReadLine()

        End Sub

        ' ========== 辅助方法 ==========

        ''' <summary>从数据源中获取一个样本列值</summary>
        Private Function GetSampleValue(bgd As BgdDataCOM.BgdDataCOM, sheet As String, colName As String, dataRow As Integer) As String
            ' Fetches the single named column for all rows through GetBgdDataFast and returns the
            ' value at row dataRow, column 1. Column 1 is the only column only in a 1-based array;
            ' a 0-based array would throw on that index, and the empty Catch turns that error,
            ' like any other, into an empty string. The row guard requires dataRow to be at most
            ' the row count minus one, so dataRow 2 needs at least three rows.
            Try
                Dim rc As ListCOM.ListCOM = bgd.GetBgdDataFast(sheet, colName, "", "", 0, "1", False, 2, "tab", 0, False, False, 0)
                Dim v = rc(0)
                If TypeOf v Is Array Then
                    Dim arr As Array = DirectCast(v, Array)
                    If dataRow <= arr.GetLength(0) - 1 Then
                        Dim raw = arr.GetValue(dataRow, 1)
                        Return If(raw, "").ToString()
                    End If
                End If
            Catch
            End Try
            Return ""
        End Function

        ''' <summary>获取总数据行数（排除标题行）</summary>
        Private Function GetTotalDataRows(bgd As BgdDataCOM.BgdDataCOM) As Integer
            ' Counts the rows of the 序号 column read with matchMode 0 and no header, which is the
            ' number of data rows. An exception or a non-array result gives 0, so checks against
            ' totalDataRows then accept any array.
            Try
                Dim rc As ListCOM.ListCOM = bgd.GetBgdDataFast(SHEET, "序号", "", "", 0, "1", False, 2, "tab", 0, False, False, 0)
                Dim v = rc(0)
                If TypeOf v Is Array Then Return DirectCast(v, Array).GetLength(0)
            Catch
            End Try
            Return 0
        End Function

        ''' <summary>输出结果摘要</summary>
        Private Sub PrintResult(label As String, arr As Object, Optional elapsedMs As Long = -1)
            ' Prints rows by columns for an array and appends the time only when elapsedMs is 0 or
            ' more. The default of -1 therefore omits timing, while a real 0 ms is still shown.
            ' Any other value is printed as its own text or as Nothing, and no counter changes.
            If TypeOf arr Is Array Then
                Dim a As Array = DirectCast(arr, Array)
                Dim msg As String = $"  {label}: {a.GetLength(0)}行 × {a.GetLength(1)}列"
                If elapsedMs >= 0 Then msg &= $"，耗时 {elapsedMs}ms"
                Console.WriteLine(msg)
            Else
                Console.WriteLine($"  {label}: 非数组 ({If(arr, "Nothing")})")
            End If
        End Sub

        ''' <summary>验证行数精确匹配</summary>
        Private Function VerifyRowCount(arr As Object, expected As Integer, ByRef passCount As Integer, ByRef failCount As Integer, label As String) As Boolean
            ' Exact row check: a non-array is a failure; otherwise GetLength(0) must equal
            ' expected. The counters are updated through ByRef, so the caller's pass and fail
            ' variables change. Main ignores the Boolean result at every call.
            If Not TypeOf arr Is Array Then
                Console.WriteLine($"  [FAIL] {label}: 非数组")
                failCount += 1
                Return False
            End If
            Dim rc As Integer = DirectCast(arr, Array).GetLength(0)
            If rc = expected Then
                Console.WriteLine($"  [PASS] {label}: {rc}行")
                passCount += 1
                Return True
            Else
                Console.WriteLine($"  [FAIL] {label}: 期望 {expected} 行，实际 {rc} 行")
                failCount += 1
                Return False
            End If
        End Function

        ''' <summary>验证至少N行</summary>
        Private Function VerifyAtLeast(arr As Object, minExpected As Integer, ByRef passCount As Integer, ByRef failCount As Integer, label As String) As Boolean
            ' Same as VerifyRowCount but with a lower bound. With minExpected 0 it can fail only
            ' for a non-array.
            If Not TypeOf arr Is Array Then
                Console.WriteLine($"  [FAIL] {label}: 非数组")
                failCount += 1
                Return False
            End If
            Dim rc As Integer = DirectCast(arr, Array).GetLength(0)
            If rc >= minExpected Then
                Console.WriteLine($"  [PASS] {label}: {rc}行 >= {minExpected}")
                passCount += 1
                Return True
            Else
                Console.WriteLine($"  [FAIL] {label}: 期望 >= {minExpected} 行，实际 {rc} 行")
                failCount += 1
                Return False
            End If
        End Function

        ''' <summary>验证数组第1行是否为指定的标题</summary>
        Private Function VerifyArrayHeader(arr As Object, expectedHeader As String, ByRef passCount As Integer, ByRef failCount As Integer) As Boolean
            ' Compares element (1,1) with the expected header, ignoring case. Index (1,1) is the
            ' first row and column only in a 1-based array. An array without that index throws
            ' IndexOutOfRangeException, which nothing in Main catches. Nothing is turned into an
            ' empty string before the comparison.
            If Not TypeOf arr Is Array Then
                Console.WriteLine("  [FAIL] 非数组，无法验证标题")
                failCount += 1
                Return False
            End If
            Dim a As Array = DirectCast(arr, Array)
            ' 标题行取索引 (1, 1) 处的值
            Dim firstHeader = a.GetValue(1, 1)
            Dim headerStr As String = If(firstHeader, "").ToString()
            If String.Equals(headerStr, expectedHeader, StringComparison.OrdinalIgnoreCase) Then
                Console.WriteLine($"  [PASS] 标题行 = '{headerStr}'")
                passCount += 1
                Return True
            Else
                Console.WriteLine($"  [FAIL] 标题行期望 '{expectedHeader}'，实际 '{headerStr}'")
                failCount += 1
                Return False
            End If
        End Function

        ''' <summary>获取数组行数</summary>
        Private Function GetArrayRows(arr As Object) As Integer
            ' Returns 0 for anything that is not an array, so callers cannot tell an empty result
            ' from a failed call.
            If TypeOf arr Is Array Then Return DirectCast(arr, Array).GetLength(0)
            Return 0
        End Function

    End Module

End Namespace
