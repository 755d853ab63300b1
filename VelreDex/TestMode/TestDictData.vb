' Runs a console test of DictionaryCOM, one feature per numbered block, and prints a [PASS] or
' [FAIL] line for each expectation. Every check goes through PassIf or Fail, which update the pass
' and fail counters that Main owns and passes by reference; Main prints the totals at the end and
' then waits for Enter. Several fixtures are shared across blocks: d2dList feeds both AddRange2D
' and DCFrom "2d", d2dH and d2dRowH feed the exception block, d2dFr feeds every From2DArray and
' To2DArray block, and dct2 and dcfSrc are reused by later DCTo and DCFrom blocks, so editing one
' fixture changes expected values further down. Reading Count late-bound from the object DCTo
' returns depends on Option Strict Off. Checks that test the type or the presence of a key before
' reading a value turn a wrong result into a recorded FAIL; otherwise an exception would end Main
' before the summary.
Option Strict Off
Option Explicit On
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Imports VelreDex.ArrayCOM

Namespace TestMode

    ' ============================================================
    ' DictionaryCOM 全面功能测试（2026-05-13）
    ' 覆盖：增删改查、排序、数据提取、视图、多列、DCTo、DCFrom
    ' ============================================================
    Public Module TestDictData

        ''' <summary>
        ''' Runs the blocks strictly in order. An exception thrown outside the Try blocks skips
        ''' every later block and the summary, so new checks that may throw should follow the same
        ''' guarded pattern.
        ''' </summary>
        Sub Main()
            Dim sw As New Stopwatch
            ' Running totals, passed ByRef into PassIf and Fail. The only state the helpers change
            ' lives here, and the final report is computed from these two values alone.
            Dim passCount As Integer = 0
            Dim failCount As Integer = 0
            System.Console.WriteLine("========== DictionaryCOM 全面功能测试 ==========")
            System.Console.WriteLine()

            ' ====================================================
            ' 第一部分：基础增删改查
            ' ====================================================

            System.Console.WriteLine("--- 测试1：Add + Count + Item ----")
            Dim dict As New DictionaryCOM.DictionaryCOM
            ' Add returns the dictionary itself, which allows the chain; after three distinct keys
            ' the test expects Count 3 and direct Item lookups by key.
            dict.Add("A", 1, False).Add("B", 2, False).Add("C", 3, False)
            PassIf(dict.Count = 3, passCount, failCount, "3个")
            PassIf(dict("A") = 1, passCount, failCount, "Item(A)=1")
            PassIf(dict("C") = 3, passCount, failCount, "Item(C)=3")

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试2：Set_ 链式 ----")
            ' Set_ is also chainable; it inserts D and then replaces A's value, so the dictionary
            ' becomes A=10, B=2, C=3, D=4 with four keys.
            dict.Set_("D", 4).Set_("A", 10)
            PassIf(dict("D") = 4, passCount, failCount, "Set_(D)=4")
            PassIf(dict("A") = 10, passCount, failCount, "Set_覆盖A=10")

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试3：ContainsKey ----")
            PassIf(dict.ContainsKey("B"), passCount, failCount, "ContainsKey(B)=True")
            PassIf(Not dict.ContainsKey("Z"), passCount, failCount, "ContainsKey(Z)=False")

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试4：Remove ----")
            ' Trace: after test 2 the keys are A, B, C, D (four keys); removing B leaves A, C, D,
            ' so the expected Count is 3 and not 2.
            dict.Remove("B")
            PassIf(Not dict.ContainsKey("B"), passCount, failCount, "Remove后B不存在")
            PassIf(dict.Count = 3, passCount, failCount, "Count=3")

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试5：GetByIndex ----")
            Dim gi As New DictionaryCOM.DictionaryCOM
            gi.Add("X", 100, False).Add("Y", 200, False)
            ' The check accepts either value, so it makes no assumption about which entry sits at
            ' index 0; it only requires that index 0 resolves to one of the stored values.
            Dim giVal = gi.GetByIndex(0)
            PassIf(giVal = 100 OrElse giVal = 200, passCount, failCount, "GetByIndex(0)有值")

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试6：Clear ----")
            Dim cl As New DictionaryCOM.DictionaryCOM
            cl.Add("A", 1, False).Add("B", 2, False)
            ' Clear on a two-entry dictionary must bring Count to zero; later blocks never reuse
            ' cl.
            cl.Clear()
            PassIf(cl.Count = 0, passCount, failCount, "Clear后Count=0")

            ' ====================================================
            ' 第二部分：迭代器 + 数组输出
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试7：Keys ----")
            Dim dk As New DictionaryCOM.DictionaryCOM
            dk.Add("A", 1, False).Add("B", 2, False).Add("C", 3, False)
            ' Keys(False) is expected to return a .NET Array. The TypeOf guard records a FAIL,
            ' instead of throwing on the cast, when some other object comes back.
            Dim keysResult = dk.Keys(False)
            If TypeOf keysResult Is Array Then
                PassIf(DirectCast(keysResult, Array).Length = 3, passCount, failCount, "3个Key")
            Else
                Fail(passCount, failCount, "Keys非数组")
            End If

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试8：Values ----")
            ' Values takes two arguments here, False and an empty string, and must yield an array
            ' with one element per entry, three for A, B, C.
            Dim valsResult = dk.Values(False, "")
            If TypeOf valsResult Is Array Then
                PassIf(DirectCast(valsResult, Array).Length = 3, passCount, failCount, "3个Value")
            Else
                Fail(passCount, failCount, "Values非数组")
            End If

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试9：ValuesStr ----")
            ' ValuesStr joins the values with the given separator; the loose Contains checks for
            ' "1" and "3" make no assumption about order or spacing.
            Dim valStr = dk.ValuesStr(",")
            PassIf(valStr.Contains("1") AndAlso valStr.Contains("3"), passCount, failCount, "包含1和3")

            ' ====================================================
            ' 第三部分：模糊查詢 + FindKeys + 过滤
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试10：ItemFuzzy ----")
            Dim dfz As New DictionaryCOM.DictionaryCOM
            dfz.Add("apple", 1, False).Add("banana", 2, False).Add("apricot", 3, False)
            ' With "Contains" as the mode, "app" matches apple and also apricot-like keys only if
            ' they contain it; the test requires only a non-Nothing result, not a particular
            ' match.
            Dim fu = dfz.ItemFuzzy("app", "Contains")
            PassIf(fu IsNot Nothing, passCount, failCount, "ItemFuzzy找到")

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试11：FindKeys ----")
            ' With StartsWith, "ap" matches apple and apricot but not banana, which gives 2. The
            ' third string argument is passed as-is.
            Dim fkeys = dfz.FindKeys("ap", "StartsWith", "Contains/StartsWith/EndsWith/Regex")
            PassIf(fkeys.Count = 2, passCount, failCount, "FindKeys(ap*)=2个")

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试12：FilterByKey ----")
            ' With Contains, "a" appears in apple, banana and apricot, so all three entries
            ' survive the filter.
            Dim fk = dfz.FilterByKey("a", "Contains", "Contains/StartsWith/EndsWith/Regex")
            PassIf(fk.Count = 3, passCount, failCount, "FilterByKey(a)=3个")

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试13：FilterByValue ----")
            ' Values 1, 2 and 3 are matched as text; only 1 contains "1", but the assertion
            ' demands just at least one hit.
            Dim fv = dfz.FilterByValue("1", "Contains", "Contains/StartsWith/EndsWith/Regex")
            PassIf(fv.Count >= 1, passCount, failCount, "FilterByValue(1)>=1个")

            ' ====================================================
            ' 第四部分：合并 + 克隆 + 排序 + 切片 + 转换
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试14：Merge(不覆盖) ----")
            Dim dm1 As New DictionaryCOM.DictionaryCOM
            dm1.Add("A", 1, False).Add("B", 2, False)
            Dim dm2 As New DictionaryCOM.DictionaryCOM
            dm2.Add("B", 20, False).Add("C", 3, False)
            ' Without overwrite, dm2's B=20 is ignored because B already exists, while C is added,
            ' giving A=1, B=2, C=3.
            dm1.Merge(dm2, False)
            PassIf(dm1.Count = 3, passCount, failCount, "Merge后3个")
            PassIf(dm1("B") = 2, passCount, failCount, "B不覆盖=2")

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试15：Merge(覆盖) ----")
            Dim dm3 As New DictionaryCOM.DictionaryCOM
            dm3.Add("A", 1, False).Add("B", 2, False)
            Dim dm4 As New DictionaryCOM.DictionaryCOM
            dm4.Add("B", 20, False).Add("C", 3, False)
            ' Same inputs as test 14, but with the overwrite flag True, dm2's B=20 replaces the
            ' existing 2.
            dm3.Merge(dm4, True)
            PassIf(dm3("B") = 20, passCount, failCount, "B覆盖=20")

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试16：Clone ----")
            Dim dc1 As New DictionaryCOM.DictionaryCOM
            dc1.Add("A", 1, False).Add("B", 2, False)
            ' Changing the clone must leave the source untouched: dc2 gets A=99 while dc1 still
            ' reports A=1, so the clone cannot share storage with the source.
            Dim dc2 = dc1.Clone()
            dc2.Set_("A", 99)
            PassIf(dc1("A") = 1, passCount, failCount, "原未变=1")
            PassIf(dc2("A") = 99, passCount, failCount, "克隆=99")

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试17：SortedByKey ----")
            Dim ds As New DictionaryCOM.DictionaryCOM
            ds.Add("C", 3, False).Add("A", 1, False).Add("B", 2, False)
            ' SortedByKey(True) is checked only for keeping its contents (A still maps to 1); the
            ' order of the result is not asserted.
            Dim dsSorted = ds.SortedByKey(True)
            PassIf(dsSorted("A") = 1, passCount, failCount, "排序后A仍在")

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试18：Slice(0, 2) ----")
            Dim dsl As New DictionaryCOM.DictionaryCOM
            dsl.Add("A", 1, False).Add("B", 2, False).Add("C", 3, False).Add("D", 4, False)
            ' Slice(0, 2, 1) on four entries is expected to return a two-entry result; which two
            ' is not checked.
            Dim dslResult = dsl.Slice(0, 2, 1)
            PassIf(dslResult.Count = 2, passCount, failCount, "Slice 2个")

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试19：ToArray ----")
            Dim dta As New DictionaryCOM.DictionaryCOM
            dta.Add("A", 1, False).Add("B", 2, False).Add("C", 3, False)
            ' ToArray receives a key list "A,B,C" plus three more arguments; only the result being
            ' a non-empty Array is verified.
            Dim ta = dta.ToArray("A,B,C", False, "", 1)
            If TypeOf ta Is Array Then
                PassIf(DirectCast(ta, Array).Length > 0, passCount, failCount, "ToArray有数据")
            Else
                Fail(passCount, failCount, "ToArray非数组")
            End If

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试20：ToJson ----")
            ' The JSON text must contain the key A and the value 1 somewhere; the exact layout is
            ' not asserted.
            Dim tj = dta.ToJson("")
            PassIf(tj.Contains("A") AndAlso tj.Contains("1"), passCount, failCount, "ToJson含A和1")

            ' ====================================================
            ' 第五部分：CompareMode + Peek
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试21：CompareMode(不区分大小写) ----")
            Dim cc As New DictionaryCOM.DictionaryCOM
            ' CompareMode is called on the empty dictionary before the first Add. The test then
            ' expects a key stored as "Key" to be found as "key" and as "KEY".
            cc.CompareMode(1, "1")
            cc.Add("Key", "value1", False)
            PassIf(cc.ContainsKey("key"), passCount, failCount, "小写key找到")
            PassIf(cc.ContainsKey("KEY"), passCount, failCount, "大写KEY找到")

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试22：Peek ----")
            Dim pk As New DictionaryCOM.DictionaryCOM
            pk.Add("A", 1, False).Add("B", 2, False).Add("C", 3, False)
            ' Peek(2) on three entries must return a ListCOM holding exactly two items; a
            ' different return type is reported through the TypeOf branch.
            Dim pkResult = pk.Peek(2)
            If TypeOf pkResult Is ListCOM.ListCOM Then
                PassIf(DirectCast(pkResult, ListCOM.ListCOM).Count = 2, passCount, failCount, "Peek(2)返回2个")
            Else
                Fail(passCount, failCount, "Peek非ListCOM")
            End If

            ' ====================================================
            ' 第六部分：AddRange2D（已重构，含分区解析）
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试23：AddRange2D 按列提取 ----")
            Dim arr As New ArrayCOM.ArrayCOM
            ' Builds a 3x3 array whose indexes start at 1, so row r and column c map directly to
            ' d2dList(r, c). It has no header row: column 1 holds names, column 2 codes, column 3
            ' colours.
            Dim d2dList = arr.Create1Based2DArray(3, 3, False)
            d2dList(1, 1) = "苹果" : d2dList(1, 2) = "001" : d2dList(1, 3) = "红"
            d2dList(2, 1) = "香蕉" : d2dList(2, 2) = "002" : d2dList(2, 3) = "黄"
            d2dList(3, 1) = "葡萄" : d2dList(3, 2) = "003" : d2dList(3, 3) = "紫"

            ' 按列提取：第1列(名称)=键, 第2列(编号)=值, byRow=False
            Dim rowDict As New DictionaryCOM.DictionaryCOM
            ' Numeric selectors: column 1 becomes the key and column 2 the value; byRow False
            ' means each row gives one pair, so 苹果→001, 香蕉→002, 葡萄→003.
            rowDict.AddRange2D(d2dList, 1, 2, False, False)
            PassIf(rowDict.Count = 3, passCount, failCount, "数字列号 3个键值对")
            PassIf(rowDict("苹果") = "001", passCount, failCount, "数字 苹果=001")
            PassIf(rowDict("葡萄") = "003", passCount, failCount, "数字 葡萄=003")

            ' 用字母列标 A, B, C
            Dim dictByLetter As New DictionaryCOM.DictionaryCOM
            ' Letter selectors are expected to act like spreadsheet columns: "A" is column 1 and
            ' "C" is column 3, hence 苹果→红.
            dictByLetter.AddRange2D(d2dList, "A", "C", False, False)
            PassIf(dictByLetter.Count = 3, passCount, failCount, "字母列标 3个键值对")
            PassIf(dictByLetter("苹果") = "红", passCount, failCount, "字母 苹果=红")

            ' 有标题行的测试
            Dim d2dH = arr.Create1Based2DArray(4, 3, False)
            d2dH(1, 1) = "名称" : d2dH(1, 2) = "编号" : d2dH(1, 3) = "颜色"
            d2dH(2, 1) = "苹果" : d2dH(2, 2) = "001" : d2dH(2, 3) = "红"
            d2dH(3, 1) = "香蕉" : d2dH(3, 2) = "002" : d2dH(3, 3) = "黄"
            d2dH(4, 1) = "葡萄" : d2dH(4, 2) = "003" : d2dH(4, 3) = "紫"

            ' 用标题名提取：名称=键, 颜色=值, byRow=False
            Dim dictByTitle As New DictionaryCOM.DictionaryCOM
            ' Here the row-1 cells are titles. The selectors name columns by title, and the
            ' expected Count of 3 shows that the title row itself is not added as a pair.
            dictByTitle.AddRange2D(d2dH, "名称", "颜色", False, False)
            PassIf(dictByTitle.Count = 3, passCount, failCount, "标题名 3个键值对")
            PassIf(dictByTitle("苹果") = "红", passCount, failCount, "标题 苹果=红")
            PassIf(dictByTitle("香蕉") = "黄", passCount, failCount, "标题 香蕉=黄")

            ' trimValues=True 测试
            Dim d2dTrim = arr.Create1Based2DArray(2, 2, False)
            d2dTrim(1, 1) = "A" : d2dTrim(1, 2) = "  X  "
            d2dTrim(2, 1) = "B" : d2dTrim(2, 2) = "  Y  "
            Dim dictTrim As New DictionaryCOM.DictionaryCOM
            ' The fourth argument True must strip the spaces around "  X  ", so the stored value
            ' is "X".
            dictTrim.AddRange2D(d2dTrim, 1, 2, True, False)
            PassIf(dictTrim("A") = "X", passCount, failCount, "trimValues=True 去空格")

            ' ====================================================
            ' 第七部分：AddRange2D byRow=True 按行提取
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试24：AddRange2D byRow=True 按行提取 ----")
            Dim d2dRow = arr.Create1Based2DArray(3, 3, False)
            d2dRow(1, 1) = "苹果" : d2dRow(1, 2) = "香蕉" : d2dRow(1, 3) = "葡萄"
            d2dRow(2, 1) = "001" : d2dRow(2, 2) = "002" : d2dRow(2, 3) = "003"
            d2dRow(3, 1) = "红" : d2dRow(3, 2) = "黄" : d2dRow(3, 3) = "紫"

            ' 按行提取：第1行(水果名称)=键, 第2行(编号)=值, byRow=True
            Dim dictByRow As New DictionaryCOM.DictionaryCOM
            ' Transposed layout: with byRow True, row 1 supplies the keys and row 2 the values,
            ' reading across the columns, so column 1 gives 苹果→001 and column 3 gives 葡萄→003.
            dictByRow.AddRange2D(d2dRow, 1, 2, False, True)
            PassIf(dictByRow.Count = 3, passCount, failCount, "byRow 数字行号 3个键值对")
            PassIf(dictByRow("苹果") = "001", passCount, failCount, "byRow 苹果=001")
            PassIf(dictByRow("葡萄") = "003", passCount, failCount, "byRow 葡萄=003")

            ' 行标题：第1行(字段名)=键, 第3行(颜色)=值
            Dim d2dRowH = arr.Create1Based2DArray(3, 4, False)
            d2dRowH(1, 1) = "字段" : d2dRowH(1, 2) = "苹果" : d2dRowH(1, 3) = "香蕉" : d2dRowH(1, 4) = "葡萄"
            d2dRowH(2, 1) = "编号" : d2dRowH(2, 2) = "001" : d2dRowH(2, 3) = "002" : d2dRowH(2, 4) = "003"
            d2dRowH(3, 1) = "颜色" : d2dRowH(3, 2) = "红" : d2dRowH(3, 3) = "黄" : d2dRowH(3, 4) = "紫"

            ' 用行标题：字段=键, 颜色=值, byRow=True
            Dim dictByRowTitle As New DictionaryCOM.DictionaryCOM
            ' Column 1 holds row titles, so "字段" picks row 1 for keys and "颜色" picks row 3 for
            ' values. Pairs come from columns 2 to 4 only, which gives three entries.
            dictByRowTitle.AddRange2D(d2dRowH, "字段", "颜色", False, True)
            PassIf(dictByRowTitle.Count = 3, passCount, failCount, "byRow 行标题名 3个键值对")
            PassIf(dictByRowTitle("苹果") = "红", passCount, failCount, "byRow标题 苹果=红")
            PassIf(dictByRowTitle("香蕉") = "黄", passCount, failCount, "byRow标题 香蕉=黄")

            ' ====================================================
            ' 第八部分：AddRange2D 异常场景
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试25：AddRange2D 异常场景 ----")
            ' 无效列标题抛异常
            Try
                ' Reuses d2dH from test 23; no row-1 cell is "不存在的列", so AddRange2D is expected to
                ' throw.
                Dim dArg As New DictionaryCOM.DictionaryCOM
                dArg.AddRange2D(d2dH, "不存在的列", 2, False, False)
                ' Reached only if the call above returned normally; otherwise the Catch counts the
                ' exception as the expected outcome. Any exception type counts.
                Fail(passCount, failCount, "无效列标题应抛异常")
            Catch ex As Exception
                PassIf(True, passCount, failCount, "无效列标题正确抛异常")
            End Try

            ' 无效行标题抛异常
            Try
                Dim dArg2 As New DictionaryCOM.DictionaryCOM
                ' Same check in row mode on d2dRowH: no column-1 title matches, so an exception is
                ' expected.
                dArg2.AddRange2D(d2dRowH, "不存在的行", 2, False, True)
                Fail(passCount, failCount, "无效行标题应抛异常")
            Catch ex As Exception
                PassIf(True, passCount, failCount, "无效行标题正确抛异常")
            End Try

            ' ====================================================
            ' 第九部分：From2DArray 基础模式
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试26：From2DArray 基础（first/last/count）----")
            Dim arr9 As New ArrayCOM.ArrayCOM
            ' Shared fixture for every From2DArray and To2DArray block: a title row plus four data
            ' rows, with A001 repeated (10/100.5 and 5/50.5) so the aggregation modes give
            ' distinct results.
            Dim d2dFr = arr9.Create1Based2DArray(5, 3, False)
            d2dFr(1, 1) = "商品编码" : d2dFr(1, 2) = "数量" : d2dFr(1, 3) = "金额"
            d2dFr(2, 1) = "A001" : d2dFr(2, 2) = 10 : d2dFr(2, 3) = 100.5
            d2dFr(3, 1) = "A002" : d2dFr(3, 2) = 20 : d2dFr(3, 3) = 200.0
            d2dFr(4, 1) = "A001" : d2dFr(4, 2) = 5 : d2dFr(4, 3) = 50.5
            d2dFr(5, 1) = "A003" : d2dFr(5, 2) = 30 : d2dFr(5, 3) = 300.0

            ' first 模式：A001 应取第一项的值 10
            Dim dFrFirst As New DictionaryCOM.DictionaryCOM
            ' Arguments in order: data, key column(s), value column(s), the separator used to join
            ' composite keys, aggregation mode, join separator, addRowIndex flag. "first" keeps
            ' A001's first quantity, 10.
            dFrFirst.From2DArray(d2dFr, "商品编码", "数量", "-", "first", ",", False)
            PassIf(dFrFirst.Count = 3, passCount, failCount, "first 3个键")
            ' Results are compared as text through ToString, so the check holds whether the stored
            ' value is an Integer, Double or String.
            PassIf(dFrFirst("A001").ToString() = "10", passCount, failCount, "first A001=10")
            PassIf(dFrFirst("A002").ToString() = "20", passCount, failCount, "first A002=20")

            ' last 模式：A001 应取第二项的值 5
            Dim dFrLast As New DictionaryCOM.DictionaryCOM
            ' "last" keeps the value from the later duplicate row: A001 takes 5 from row 4 instead
            ' of 10.
            dFrLast.From2DArray(d2dFr, "商品编码", "数量", "-", "last", ",", False)
            PassIf(dFrLast("A001").ToString() = "5", passCount, failCount, "last A001=5")

            ' count 模式：A001 出现 2 次，A002 出现 1 次，A003 出现 1 次
            Dim dFrCount As New DictionaryCOM.DictionaryCOM
            ' "count" stores the number of rows per key, whatever the values: A001 appears in rows
            ' 2 and 4, which gives 2.
            dFrCount.From2DArray(d2dFr, "商品编码", "数量", "-", "count", ",", False)
            PassIf(dFrCount("A001").ToString() = "2", passCount, failCount, "count A001=2")
            PassIf(dFrCount("A002").ToString() = "1", passCount, failCount, "count A002=1")
            PassIf(dFrCount("A003").ToString() = "1", passCount, failCount, "count A003=1")

            ' ====================================================
            ' 第十部分：From2DArray 数学模式
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试27：From2DArray sum/avg/max/min ----")
            Dim dFrSum As New DictionaryCOM.DictionaryCOM
            ' "sum" adds the quantities per key: A001 is 10 + 5 = 15 and A002 stays 20. CDbl
            ' accepts whatever numeric type comes back.
            dFrSum.From2DArray(d2dFr, "商品编码", "数量", "-", "sum", ",", False)
            PassIf(CDbl(dFrSum("A001")) = 15, passCount, failCount, "sum A001=15")
            PassIf(CDbl(dFrSum("A002")) = 20, passCount, failCount, "sum A002=20")

            Dim dFrAvg As New DictionaryCOM.DictionaryCOM
            ' Average over the duplicates: (10 + 5) / 2 = 7.5.
            dFrAvg.From2DArray(d2dFr, "商品编码", "数量", "-", "avg", ",", False)
            PassIf(CDbl(dFrAvg("A001")) = 7.5, passCount, failCount, "avg A001=7.5")

            Dim dFrMax As New DictionaryCOM.DictionaryCOM
            ' max over A001's quantities {10, 5} is 10.
            dFrMax.From2DArray(d2dFr, "商品编码", "数量", "-", "max", ",", False)
            PassIf(CDbl(dFrMax("A001")) = 10, passCount, failCount, "max A001=10")

            Dim dFrMin As New DictionaryCOM.DictionaryCOM
            ' min over the same pair is 5.
            dFrMin.From2DArray(d2dFr, "商品编码", "数量", "-", "min", ",", False)
            PassIf(CDbl(dFrMin("A001")) = 5, passCount, failCount, "min A001=5")

            ' ====================================================
            ' 第十一部分：From2DArray countnums / product
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试28：From2DArray countnums/product ----")
            ' Second fixture: three rows share key X and one value is the non-numeric "abc", which
            ' separates counting rows from counting numbers.
            Dim d2dNum = arr9.Create1Based2DArray(4, 2, False)
            d2dNum(1, 1) = "编码" : d2dNum(1, 2) = "值"
            d2dNum(2, 1) = "X" : d2dNum(2, 2) = 10
            d2dNum(3, 1) = "X" : d2dNum(3, 2) = "abc"
            d2dNum(4, 1) = "X" : d2dNum(4, 2) = 20

            Dim dFrCN As New DictionaryCOM.DictionaryCOM
            ' "countnums" counts only numeric values, 10 and 20, and skips "abc", so the result is
            ' 2.
            dFrCN.From2DArray(d2dNum, "编码", "值", "-", "countnums", ",", False)
            PassIf(dFrCN("X").ToString() = "2", passCount, failCount, "countnums X=2")

            ' count 模式直接计数行数 (3行)
            Dim dFrCountAll As New DictionaryCOM.DictionaryCOM
            ' Unlike countnums, "count" includes the "abc" row, so X gives 3.
            dFrCountAll.From2DArray(d2dNum, "编码", "值", "-", "count", ",", False)
            PassIf(dFrCountAll("X").ToString() = "3", passCount, failCount, "count X=3行")

            ' product 模式
            Dim dFrProd As New DictionaryCOM.DictionaryCOM
            ' "product" multiplies the numeric values only: 10 × 20 = 200. The "abc" row must not
            ' zero the product or break it.
            dFrProd.From2DArray(d2dNum, "编码", "值", "-", "product", ",", False)
            PassIf(CDbl(dFrProd("X")) = 200, passCount, failCount, "product X=200")

            ' ====================================================
            ' 第十二部分：From2DArray stddev / var
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试29：From2DArray stddev/var ----")
            ' 样本标准差
            Dim dFrStd As New DictionaryCOM.DictionaryCOM
            ' Sample standard deviation (n − 1 divisor). The expectation is compared against
            ' Math.Sqrt(12.5) within 0.0001, so rounding in the square root does not cause a
            ' failure.
            dFrStd.From2DArray(d2dFr, "商品编码", "数量", "-", "stddev", ",", False)
            ' A001的数量: 10, 5 → 均值7.5, 方差=((10-7.5)^2+(5-7.5)^2)/(2-1)=12.5, sqrt=3.5355
            PassIf(Math.Abs(CDbl(dFrStd("A001")) - Math.Sqrt(12.5)) < 0.0001, passCount, failCount, "stddev A001≈3.5355")

            Dim dFrStdp As New DictionaryCOM.DictionaryCOM
            ' Population variant: the same squared deviations, 6.25 + 6.25 = 12.5, divided by n =
            ' 2, give 6.25, whose root is exactly 2.5.
            dFrStdp.From2DArray(d2dFr, "商品编码", "数量", "-", "stddevp", ",", False)
            ' n=2: 方差=12.5/2=6.25, sqrt=2.5
            PassIf(Math.Abs(CDbl(dFrStdp("A001")) - 2.5) < 0.0001, passCount, failCount, "stddevp A001=2.5")

            Dim dFrVar As New DictionaryCOM.DictionaryCOM
            ' "var" is the sample variance without the root: 12.5 / (2 − 1) = 12.5.
            dFrVar.From2DArray(d2dFr, "商品编码", "数量", "-", "var", ",", False)
            PassIf(Math.Abs(CDbl(dFrVar("A001")) - 12.5) < 0.0001, passCount, failCount, "var A001=12.5")

            Dim dFrVarp As New DictionaryCOM.DictionaryCOM
            ' "varp" is the population variance: 12.5 / 2 = 6.25.
            dFrVarp.From2DArray(d2dFr, "商品编码", "数量", "-", "varp", ",", False)
            PassIf(Math.Abs(CDbl(dFrVarp("A001")) - 6.25) < 0.0001, passCount, failCount, "varp A001=6.25")

            ' ====================================================
            ' 第十三部分：From2DArray 多列
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试30：From2DArray 多值列+多键列 ----")
            ' 多值列：键=商品编码, 值=数量,金额
            Dim dFrMV As New DictionaryCOM.DictionaryCOM
            ' Two value columns give each key an array of results in the order the columns are
            ' listed: index 0 is the quantity sum, index 1 the amount sum.
            dFrMV.From2DArray(d2dFr, "商品编码", "数量,金额", "-", "sum", ",", False)
            PassIf(dFrMV.Count = 3, passCount, failCount, "多值列 3个键")
            Dim mvVal = dFrMV("A001")
            ' A single-column aggregate comes back as a scalar, but with several value columns an
            ' Array is expected; anything else is recorded as a failure.
            If TypeOf mvVal Is Array Then
                Dim mvArr = DirectCast(mvVal, Array)
                PassIf(CDbl(mvArr.GetValue(0)) = 15, passCount, failCount, "多值列 sum A001 数量=15")
                ' Amount sum for A001: 100.5 + 50.5 = 151, compared within 0.01 because the values
                ' are Doubles.
                PassIf(Math.Abs(CDbl(mvArr.GetValue(1)) - 151) < 0.01, passCount, failCount, "多值列 sum A001 金额=151")
            Else
                Fail(passCount, failCount, "多值列应返回数组")
            End If

            ' 多键列：键="商品编码,数量", 值="金额"
            Dim dFrMK As New DictionaryCOM.DictionaryCOM
            ' Two key columns are joined with the "-" separator into one key. Each code/quantity
            ' pair is unique, so the four data rows give four keys, e.g. "A001-10" and "A001-5".
            dFrMK.From2DArray(d2dFr, "商品编码,数量", "金额", "-", "first", ",", False)
            PassIf(dFrMK.Count = 4, passCount, failCount, "复合键 4个（A001-10/A002-20/A001-5/A003-30）")
            PassIf(CDbl(dFrMK("A001-10")) = 100.5, passCount, failCount, "复合键 A001-10=100.5")
            PassIf(CDbl(dFrMK("A001-5")) = 50.5, passCount, failCount, "复合键 A001-5=50.5")

            ' ====================================================
            ' 第十四部分：From2DArray join 模式
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试31：From2DArray join 模式 ----")
            Dim dFrJoin As New DictionaryCOM.DictionaryCOM
            ' The sixth argument sets the separator for "join", so A001's quantities 10 and 5
            ' become "10;5".
            dFrJoin.From2DArray(d2dFr, "商品编码", "数量", "-", "join", ";", False)
            ' A001的数量：10, 5 → "10;5"
            PassIf(dFrJoin("A001").ToString() = "10;5", passCount, failCount, "join A001=10;5")
            ' A002：20（只有一项，join不加分隔符）
            PassIf(dFrJoin("A002").ToString() = "20", passCount, failCount, "join A002=20（单项无分隔符）")

            ' ====================================================
            ' 第十五部分：From2DArray valueColumns 省略 ——默认全部非键列
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试32：From2DArray valueColumns 省略=非键列 ----")
            Dim dFrAll As New DictionaryCOM.DictionaryCOM
            ' With Nothing for the value columns, every non-key column is used: 数量 and 金额, two
            ' columns, in sheet order. The first value is the quantity 10.
            dFrAll.From2DArray(d2dFr, "商品编码", Nothing, "-", "first", ",", False)
            Dim dAllVal = dFrAll("A001")
            If TypeOf dAllVal Is Array Then
                Dim gArr = DirectCast(dAllVal, Array)
                PassIf(gArr.Length = 2, passCount, failCount, "省略值列=2个非键列")
                PassIf(gArr.GetValue(0).ToString() = "10", passCount, failCount, "省略值列 首值数量=10")
            Else
                Fail(passCount, failCount, "省略值列应返回数组")
            End If

            ' ====================================================
            ' 第十六部分：From2DArray 无表头（数字索引）
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试33：From2DArray 无表头（数字列号）----")
            ' No title row. Numeric selectors 1 and 2 treat row 1 as data, which the test shows: A
            ' sums rows 1 and 3, 10 + 30 = 40, and would be 30 if row 1 were skipped.
            Dim d2dND = arr9.Create1Based2DArray(4, 2, False)
            d2dND(1, 1) = "A" : d2dND(1, 2) = 10
            d2dND(2, 1) = "B" : d2dND(2, 2) = 20
            d2dND(3, 1) = "A" : d2dND(3, 2) = 30
            d2dND(4, 1) = "C" : d2dND(4, 2) = 40

            Dim dNoHead As New DictionaryCOM.DictionaryCOM
            dNoHead.From2DArray(d2dND, 1, 2, "-", "sum", ",", False)
            PassIf(dNoHead.Count = 3, passCount, failCount, "无表头 3个键")
            PassIf(CDbl(dNoHead("A")) = 40, passCount, failCount, "无表头 sum A=40")

            ' ====================================================
            ' 第十七部分：To2DArray 导出
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试34：To2DArray 导出 ----")
            Dim dNoHeadSum As New DictionaryCOM.DictionaryCOM
            dNoHeadSum.From2DArray(d2dFr, "商品编码", "数量,金额", "-", "sum", ",", False)
            ' Exports the summed dictionary with one title row; the key title plus two
            ' comma-separated value titles give 1 + 3 rows by 1 + 2 columns.
            Dim exp2d = dNoHeadSum.To2DArray(True, "商品编码", "数量合计,金额合计")
            If TypeOf exp2d Is Array Then
                Dim exp2dArr = DirectCast(exp2d, Array)
                PassIf(exp2dArr.GetLength(0) = 4, passCount, failCount, "To2DArray 4行（1标题+3数据）")
                PassIf(exp2dArr.GetLength(1) = 3, passCount, failCount, "To2DArray 3列（键+2值）")
                ' GetValue(0, 0) reads the title, so the exported array is expected to start at
                ' index 0, unlike the 1-based input arrays built by Create1Based2DArray.
                PassIf(exp2dArr.GetValue(0, 0).ToString() = "商品编码", passCount, failCount, "标题行(0,0)=商品编码")
                PassIf(exp2dArr.GetValue(0, 1).ToString() = "数量合计", passCount, failCount, "标题行(0,1)=数量合计")
            Else
                Fail(passCount, failCount, "To2DArray 非数组")
            End If

            ' 无标题导出
            Dim dExpNoTitle = dNoHeadSum.To2DArray(False, "", "")
            If TypeOf dExpNoTitle Is Array Then
                Dim dExpArr = DirectCast(dExpNoTitle, Array)
                PassIf(dExpArr.GetLength(0) = 3, passCount, failCount, "To2DArray 无标题 3行")
                PassIf(dExpArr.GetLength(1) = 3, passCount, failCount, "To2DArray 无标题 3列")
            Else
                Fail(passCount, failCount, "To2DArray 无标题 非数组")
            End If

            ' ====================================================
            ' 第十八部分：To2DArray 单值列导出
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试35：To2DArray 单值列导出 ----")
            Dim dSimp As New DictionaryCOM.DictionaryCOM
            dSimp.From2DArray(d2dFr, "商品编码", "数量", "-", "sum", ",", False)
            ' A single value column gives scalar values, so the export has two columns: the key
            ' and the one aggregate.
            Dim simpExp = dSimp.To2DArray(True, "编码", "数量合计")
            If TypeOf simpExp Is Array Then
                Dim simpArr = DirectCast(simpExp, Array)
                PassIf(simpArr.GetLength(0) = 4, passCount, failCount, "单值列 4行（1标题+3数据）")
                PassIf(simpArr.GetLength(1) = 2, passCount, failCount, "单值列 2列（键+1值）")
                PassIf(simpArr.GetValue(0, 1).ToString() = "数量合计", passCount, failCount, "单值列标题(0,1)=数量合计")
            Else
                Fail(passCount, failCount, "单值列 To2DArray 非数组")
            End If

            ' ====================================================
            ' 第19部分：addRowIndex 行索引
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试36：From2DArray addRowIndex=True ----")
            Dim dRowIdx As New DictionaryCOM.DictionaryCOM
            ' The final True asks for row indexes. They are expected under an extra key
            ' "<key>__rows" in the same dictionary, next to the aggregate under the plain key.
            dRowIdx.From2DArray(d2dFr, "商品编码", "数量", "-", "sum", ",", True)
            ' d2dFr: Row1=标题, Row2=A001/10/100.5, Row3=A002/20/200, Row4=A001/5/50.5, Row5=A003/30/300
            ' A001 的行号为 1 和 3 → "A001__rows" = ListCOM(1, 3)
            Dim rowIdxA001 As String = "A001__rows"
            ' The ContainsKey guard and the TryCast make a missing or mistyped entry a recorded
            ' failure instead of an exception that would abort the run.
            PassIf(dRowIdx.ContainsKey(rowIdxA001), passCount, failCount, "A001__rows 键存在")
            ' Row numbers count data rows from 1, after the title row: A001 in array rows 2 and 4
            ' becomes 1 and 3, and A002 in array row 3 becomes 2.
            If dRowIdx.ContainsKey(rowIdxA001) Then
                Dim rowsA001 = TryCast(dRowIdx(rowIdxA001), ListCOM.ListCOM)
                If rowsA001 IsNot Nothing Then
                    PassIf(rowsA001.Count = 2, passCount, failCount, "A001__rows 2个行号")
                    ' Indexing only happens when at least two items exist, so a short list fails
                    ' the Count check above without throwing here.
                    If Not rowsA001.Count < 2 Then
                        PassIf(CInt(rowsA001(0)) = 1, passCount, failCount, "A001__rows(0)=1")
                        PassIf(CInt(rowsA001(1)) = 3, passCount, failCount, "A001__rows(1)=3")
                    End If
                Else
                    Fail(passCount, failCount, "A001__rows 非 ListCOM")
                End If
            End If
            PassIf(dRowIdx.ContainsKey("A002__rows"), passCount, failCount, "A002__rows 键存在")
            If dRowIdx.ContainsKey("A002__rows") Then
                Dim rowsA002 = TryCast(dRowIdx("A002__rows"), ListCOM.ListCOM)
                If rowsA002 IsNot Nothing Then
                    PassIf(rowsA002.Count = 1, passCount, failCount, "A002__rows 1个行号")
                    PassIf(CInt(rowsA002(0)) = 2, passCount, failCount, "A002__rows(0)=2")
                End If
            End If
            ' 确认其他模式（sum）的值不受 addRowIndex 影响
            PassIf(CDbl(dRowIdx("A001")) = 15, passCount, failCount, "addRowIndex不影响value A001 sum=15")

            ' first 模式 + addRowIndex
            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试36b：first 模式 addRowIndex ----")
            Dim dRowFirst As New DictionaryCOM.DictionaryCOM
            ' In "first" mode the row index records only the row that supplied the kept value, so
            ' A001 has a single entry, 1, not both rows.
            dRowFirst.From2DArray(d2dFr, "商品编码", "数量", "-", "first", ",", True)
            PassIf(dRowFirst.ContainsKey("A001__rows"), passCount, failCount, "first A001__rows 键存在")
            If dRowFirst.ContainsKey("A001__rows") Then
                Dim rowsF = TryCast(dRowFirst("A001__rows"), ListCOM.ListCOM)
                If rowsF IsNot Nothing Then
                    PassIf(rowsF.Count = 1, passCount, failCount, "first A001__rows 1个行号")
                    PassIf(CInt(rowsF(0)) = 1, passCount, failCount, "first A001__rows(0)=1")
                End If
            End If

            ' count 模式 + addRowIndex
            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试36c：count 模式 addRowIndex ----")
            Dim dRowCnt As New DictionaryCOM.DictionaryCOM
            ' "count" records every contributing row, so A001's list has two entries, matching its
            ' count of 2.
            dRowCnt.From2DArray(d2dFr, "商品编码", "数量", "-", "count", ",", True)
            PassIf(CInt(dRowCnt("A001")) = 2, passCount, failCount, "count A001=2")
            PassIf(dRowCnt.ContainsKey("A001__rows"), passCount, failCount, "count A001__rows 键存在")
            If dRowCnt.ContainsKey("A001__rows") Then
                Dim rowsC = TryCast(dRowCnt("A001__rows"), ListCOM.ListCOM)
                If rowsC IsNot Nothing Then
                    PassIf(rowsC.Count = 2, passCount, failCount, "count A001__rows 2个行号")
                End If
            End If

            ' 默认关闭 ——addRowIndex=False 时不存 __rows
            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试36d：addRowIndex=False（默认）----")
            Dim dNoIdx As New DictionaryCOM.DictionaryCOM
            ' With the flag False, no "__rows" keys may appear.
            dNoIdx.From2DArray(d2dFr, "商品编码", "数量", "-", "sum", ",", False)
            PassIf(Not dNoIdx.ContainsKey("A001__rows"), passCount, failCount, "默认不存__rows键")

            ' ====================================================
            ' 第20部分：DCTo 导出（JSON）
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试37：DCTo ""j"" JSON ----")
            Dim dct1 As New DictionaryCOM.DictionaryCOM
            dct1.Add("name", "张三", False).Add("age", 25, False)
            ' DCTo takes a format keyword, a field list and a separator. With "j" and an empty
            ' field list the whole dictionary is serialized to a JSON string.
            Dim jsonResult = dct1.DCTo("j", "", ",")
            PassIf(TypeOf jsonResult Is String, passCount, failCount, "DCTo j 返回字符串")
            PassIf(jsonResult.ToString().Contains("name"), passCount, failCount, "JSON 含 name")
            PassIf(jsonResult.ToString().Contains("张三"), passCount, failCount, "JSON 含 张三")
            ' A non-empty field list restricts the output to the named keys: "name" appears and
            ' "age" must not.
            Dim jsonFields = dct1.DCTo("j", "name", ",")
            PassIf(jsonFields.ToString().Contains("name"), passCount, failCount, "fieldList=name 含 name")
            PassIf(Not jsonFields.ToString().Contains("age"), passCount, failCount, "fieldList=name 不含 age")

            ' ====================================================
            ' 第21部分：DCTo 导出（二维数组）
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试38：DCTo ""2d"" / ""2dh"" ----")
            Dim dct2 As New DictionaryCOM.DictionaryCOM
            dct2.Add("A", 1, False).Add("B", 2, False).Add("C", 3, False)
            ' "2d" lays the entries out vertically, one row per entry, so three entries give three
            ' rows.
            Dim d2d = dct2.DCTo("2d", "", ",")
            If TypeOf d2d Is Array Then
                Dim d2dArr = DirectCast(d2d, Array)
                PassIf(d2dArr.GetLength(0) = 3, passCount, failCount, "2d 纵向 3行")
            Else
                Fail(passCount, failCount, "2d 非数组")
            End If
            ' For "2dh" only the result being two-dimensional is checked, not its shape.
            Dim d2dhResult = dct2.DCTo("2dh", "", ",")
            If TypeOf d2dhResult Is Array Then
                Dim d2dhArr = DirectCast(d2dhResult, Array)
                PassIf(d2dhArr.Rank = 2, passCount, failCount, "2dh 二维")
            Else
                Fail(passCount, failCount, "2dh 非数组")
            End If

            ' ====================================================
            ' 第22部分：DCTo 导出（flat 布局）
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试39：DCTo ""r"" / ""b"" 布局 ----")
            ' The "r" and "b" layouts are checked only for returning an Array.
            Dim rhor = dct2.DCTo("r", "", ",")
            PassIf(TypeOf rhor Is Array, passCount, failCount, "r 返回数组")
            Dim rall = dct2.DCTo("b", "", ",")
            PassIf(TypeOf rall Is Array, passCount, failCount, "b 返回数组")

            ' ====================================================
            ' 第23部分：DCTo 导出（flat 平铺）
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试40：DCTo ""f"" flat ----")
            Dim df As New DictionaryCOM.DictionaryCOM
            df.Add("X", 100, False).Add("Y", 200, False)
            ' "f" on two entries must give two rows with at least two columns; the exact column
            ' count is left open.
            Dim flat = df.DCTo("f", "", ",")
            If TypeOf flat Is Array Then
                Dim flatArr = DirectCast(flat, Array)
                PassIf(flatArr.GetLength(0) = 2, passCount, failCount, "flat 2行")
                PassIf(flatArr.GetLength(1) >= 2, passCount, failCount, "flat 至少2列")
            Else
                Fail(passCount, failCount, "flat 非数组")
            End If

            ' ====================================================
            ' 第24部分：DCTo 导出（一维数组 / 二维数组）
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试41：DCTo ""k"" / ""kh"" / ""v"" / ""vh"" ----")
            ' "k" and "v" must give one-dimensional arrays with one element per entry; "kh" and
            ' "vh" are checked only for being arrays.
            Dim keys1d = dct2.DCTo("k", "", ",")
            PassIf(TypeOf keys1d Is Array, passCount, failCount, "k 返回一维数组")
            If TypeOf keys1d Is Array Then PassIf(DirectCast(keys1d, Array).Length = 3, passCount, failCount, "k 3个键")
            Dim keys2d = dct2.DCTo("kh", "", ",")
            PassIf(TypeOf keys2d Is Array, passCount, failCount, "kh 返回二维数组")
            Dim vals1d = dct2.DCTo("v", "", ",")
            PassIf(TypeOf vals1d Is Array, passCount, failCount, "v 返回一维数组")
            If TypeOf vals1d Is Array Then PassIf(DirectCast(vals1d, Array).Length = 3, passCount, failCount, "v 3个值")
            Dim vals2d = dct2.DCTo("vh", "", ",")
            PassIf(TypeOf vals2d Is Array, passCount, failCount, "vh 返回二维数组")

            ' ====================================================
            ' 第25部分：DCTo 导出（ListCOM）
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试42：DCTo ""kl"" / ""vl"" ListCOM ----")
            ' The "kl" and "vl" variants return ListCOM objects instead of arrays, one item per
            ' key or value.
            Dim keysL = dct2.DCTo("kl", "", ",")
            PassIf(TypeOf keysL Is ListCOM.ListCOM, passCount, failCount, "kl 返回 ListCOM")
            If TypeOf keysL Is ListCOM.ListCOM Then PassIf(DirectCast(keysL, ListCOM.ListCOM).Count = 3, passCount, failCount, "kl 3个键")
            Dim valsL = dct2.DCTo("vl", "", ",")
            PassIf(TypeOf valsL Is ListCOM.ListCOM, passCount, failCount, "vl 返回 ListCOM")
            If TypeOf valsL Is ListCOM.ListCOM Then PassIf(DirectCast(valsL, ListCOM.ListCOM).Count = 3, passCount, failCount, "vl 3个值")

            ' ====================================================
            ' 第26部分：DCTo 导出（ks/vs/is/kv 串）
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试43：DCTo ""ks"" / ""vs"" / ""is"" / ""kv"" ----")
            ' "ks" and "vs" join the keys or the values into one string using the third argument
            ' as separator.
            Dim ks = dct2.DCTo("ks", "", ",")
            PassIf(TypeOf ks Is String, passCount, failCount, "ks 返回字符串")
            PassIf(ks.ToString().Contains("A"), passCount, failCount, "ks 含 A")
            Dim vs = dct2.DCTo("vs", "", ",")
            PassIf(TypeOf vs Is String, passCount, failCount, "vs 返回字符串")
            PassIf(vs.ToString().Contains("1"), passCount, failCount, "vs 含 1")
            ' "is" is expected to produce exactly the same string as "vs" for the same dictionary.
            Dim iss = dct2.DCTo("is", "", ",")
            PassIf(TypeOf iss Is String, passCount, failCount, "is 返回字符串（与 vs 相同）")
            PassIf(iss.ToString() = vs.ToString(), passCount, failCount, "is = vs 结果相同")
            ' A tab as the separator must appear in the "kv" output, which shows that the third
            ' argument is used as the delimiter.
            Dim kv = dct2.DCTo("kv", "", vbTab)
            PassIf(TypeOf kv Is String, passCount, failCount, "kv 返回字符串")
            PassIf(kv.ToString().Contains(vbTab), passCount, failCount, "kv 含 Tab 分隔符")

            ' ====================================================
            ' 第27部分：DCTo 导出（vba 字典）
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试44：DCTo ""vba"" VBA字典 ----")
            ' DCTo("vba") returns an object whose type is not known at compile time; only a
            ' non-Nothing result is checked first.
            Dim col = dct2.DCTo("vba", "", ",")
            PassIf(col IsNot Nothing, passCount, failCount, "vba 返回非空对象")
            Try
                ' col.Count is a late-bound call, allowed by Option Strict Off. The Try turns a
                ' missing member or a failed conversion into a failure with the exception message.
                Dim vbaCount As Integer = CInt(col.Count)
                PassIf(vbaCount = 3, passCount, failCount, "vba 字典 3个键")
            Catch ex As Exception
                Fail(passCount, failCount, "vba 字典访问失败: " & ex.Message)
            End Try

            ' ====================================================
            ' 第28部分：DCFrom 加载（JSON）
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试45：DCFrom ""j"" JSON 加载 ----")
            Dim dcf1 As New DictionaryCOM.DictionaryCOM
            ' The doubled quotes inside the VB literal make the text {"name":"李四","age":30}. The
            ' numeric age is compared through ToString, so "30" matches whether it is parsed as a
            ' number or kept as text.
            dcf1.DCFrom("{""name"":""李四"",""age"":30}", "j", Nothing, False)
            PassIf(dcf1.Count = 2, passCount, failCount, "j 加载 2个键")
            PassIf(dcf1("name").ToString() = "李四", passCount, failCount, "j name=李四")
            PassIf(dcf1("age").ToString() = "30", passCount, failCount, "j age=30")

            ' ====================================================
            ' 第29部分：DCFrom 加载（键值串）
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试46：DCFrom ""kv"" 键值串 ----")
            Dim dcf2 As New DictionaryCOM.DictionaryCOM
            ' "kv" input uses "=" between key and value and "," between pairs; the third argument
            ' is unused for this format and passed as Nothing.
            dcf2.DCFrom("name=王五,age=28", "kv", Nothing, False)
            PassIf(dcf2.Count = 2, passCount, failCount, "kv 加载 2个键")
            PassIf(dcf2("name").ToString() = "王五", passCount, failCount, "kv name=王五")
            PassIf(dcf2("age").ToString() = "28", passCount, failCount, "kv age=28")

            ' ====================================================
            ' 第30部分：DCFrom 加载（2s 双字符串）
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试47：DCFrom ""2s"" 双字符串 ----")
            Dim dcf3 As New DictionaryCOM.DictionaryCOM
            ' "2s" pairs two comma-separated strings by position: the keys come from the first
            ' argument and the values from the third, so name→赵六 and age→35.
            dcf3.DCFrom("name,age", "2s", "赵六,35", False)
            PassIf(dcf3.Count = 2, passCount, failCount, "2s 加载 2个键")
            PassIf(dcf3("name").ToString() = "赵六", passCount, failCount, "2s name=赵六")
            PassIf(dcf3("age").ToString() = "35", passCount, failCount, "2s age=35")

            ' ====================================================
            ' 第31部分：DCFrom 加载（2a 双数组）
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试48：DCFrom ""2a"" 双数组 ----")
            Dim dcf4 As New DictionaryCOM.DictionaryCOM
            Dim dcf4Keys() As Object = {"K1", "K2", "K3"}
            Dim dcf4Vals() As Object = {10, 20, 30}
            ' "2a" pairs two arrays element by element: K1→10, K2→20, K3→30. Both arrays here are
            ' ordinary zero-based VB arrays.
            dcf4.DCFrom(dcf4Keys, "2a", dcf4Vals, False)
            PassIf(dcf4.Count = 3, passCount, failCount, "2a 加载 3个键")
            PassIf(dcf4("K1").ToString() = "10", passCount, failCount, "2a K1=10")
            PassIf(dcf4("K3").ToString() = "30", passCount, failCount, "2a K3=30")

            ' ====================================================
            ' 第32部分：DCFrom 加载（2d 二维数组）
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试49：DCFrom ""2d"" 二维数组 ----")
            Dim dcf5 As New DictionaryCOM.DictionaryCOM
            ' Reuses the 1-based d2dList from test 23. The third argument "1,2" selects the key
            ' and value columns, as AddRange2D does with 1 and 2.
            dcf5.DCFrom(d2dList, "2d", "1,2", False)
            PassIf(dcf5.Count = 3, passCount, failCount, "2d 加载 3个键")
            PassIf(dcf5("苹果").ToString() = "001", passCount, failCount, "2d 苹果=001")
            PassIf(dcf5("葡萄").ToString() = "003", passCount, failCount, "2d 葡萄=003")
            ' 用字母列标
            Dim dcf5L As New DictionaryCOM.DictionaryCOM
            ' Letter selectors use "|" as the separator in this format: "A|C" selects columns 1
            ' and 3, which gives 苹果→红.
            dcf5L.DCFrom(d2dList, "2d", "A|C", False)
            PassIf(dcf5L("苹果").ToString() = "红", passCount, failCount, "2d A|C 苹果=红")

            ' ====================================================
            ' 第33部分：DCFrom 合并（dc）
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试50：DCFrom ""dc"" 合并 ----")
            Dim dcfSrc As New DictionaryCOM.DictionaryCOM
            dcfSrc.Add("X", 1, False).Add("Y", 2, False)
            Dim dcfTar As New DictionaryCOM.DictionaryCOM
            dcfTar.Add("Y", 99, False).Add("Z", 3, False)
            ' For "dc" the third argument is the overwrite flag. With False, the existing Y=99
            ' stays, X=1 is added and Z is untouched, which gives three keys.
            dcfTar.DCFrom(dcfSrc, "dc", False, False)
            ' overwrite=False, Y 已存在则不覆盖
            PassIf(dcfTar.Count = 3, passCount, failCount, "dc 不覆盖 3个键")
            PassIf(dcfTar("Y").ToString() = "99", passCount, failCount, "dc 不覆盖 Y=99（保留原值）")
            PassIf(dcfTar("X").ToString() = "1", passCount, failCount, "dc 不覆盖 X=1（新增）")
            ' overwrite=True
            Dim dcfTar2 As New DictionaryCOM.DictionaryCOM
            dcfTar2.Add("Y", 99, False)
            ' Same source with overwrite True: Y takes dcfSrc's value 2 in place of 99.
            dcfTar2.DCFrom(dcfSrc, "dc", True, False)
            PassIf(dcfTar2("Y").ToString() = "2", passCount, failCount, "dc 覆盖 Y=2（被覆盖）")

            ' ====================================================
            ' 第34部分：DCFrom vba 字典
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试51：DCFrom ""vba"" VBA字典 ----")
            ' Round trip: exports dct2 as a "vba" dictionary object and loads it back, so keys and
            ' values must come out as A=1, B=2, C=3.
            Dim vbaDict = dct2.DCTo("vba", "", ",")
            Dim dcfVba As New DictionaryCOM.DictionaryCOM
            dcfVba.DCFrom(vbaDict, "vba", Nothing, False)
            PassIf(dcfVba.Count = 3, passCount, failCount, "vba 加载 3个键")
            PassIf(dcfVba("A").ToString() = "1", passCount, failCount, "vba A=1")
            PassIf(dcfVba("C").ToString() = "3", passCount, failCount, "vba C=3")

            ' ====================================================
            ' 第35部分：DCFrom 自动识别
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试52：DCFrom 自动识别 ----")
            Dim dcfAuto1 As New DictionaryCOM.DictionaryCOM
            ' An empty format keyword asks DCFrom to detect the input kind: text starting with a
            ' brace is expected to be treated as JSON.
            dcfAuto1.DCFrom("{""k1"":""v1""}", "", Nothing, False)
            PassIf(dcfAuto1.Count = 1, passCount, failCount, "自动识别 JSON")
            PassIf(dcfAuto1("k1").ToString() = "v1", passCount, failCount, "自动识别 k1=v1")

            Dim dcfAuto2 As New DictionaryCOM.DictionaryCOM
            ' Text without braces but with "=" is expected to be read as a key=value string.
            dcfAuto2.DCFrom("k2=v2", "", Nothing, False)
            PassIf(dcfAuto2.Count = 1, passCount, failCount, "自动识别 键值串")
            PassIf(dcfAuto2("k2").ToString() = "v2", passCount, failCount, "自动识别 k2=v2")

            Dim dcfAuto3 As New DictionaryCOM.DictionaryCOM
            ' A DictionaryCOM argument is detected as such and copied, giving dcfSrc's two
            ' entries.
            dcfAuto3.DCFrom(dcfSrc, "", Nothing, False)
            PassIf(dcfAuto3.Count = 2, passCount, failCount, "自动识别 DictionaryCOM")
            PassIf(dcfAuto3("X").ToString() = "1", passCount, failCount, "自动识别 X=1")

            ' ====================================================
            ' 第36部分：AddFromVbaDict 兼容
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试53：AddFromVbaDict ----")
            Dim vbaDict2 = dct2.DCTo("vba", "", ",")
            Dim dcfAddVba1 As New DictionaryCOM.DictionaryCOM
            ' AddFromVbaDict takes the exported dictionary object and an overwrite flag. Into an
            ' empty target, all three entries arrive.
            dcfAddVba1.AddFromVbaDict(vbaDict2, True)
            PassIf(dcfAddVba1.Count = 3, passCount, failCount, "AddFromVbaDict 3个键")
            PassIf(dcfAddVba1("A").ToString() = "1", passCount, failCount, "AddFromVbaDict A=1")

            ' overwrite=False
            Dim dcfAddVba2 As New DictionaryCOM.DictionaryCOM
            dcfAddVba2.Add("A", 999, False)
            ' With overwrite False, the pre-existing A=999 must survive; vbaDict2's A=1 is not
            ' applied.
            dcfAddVba2.AddFromVbaDict(vbaDict2, False)
            PassIf(dcfAddVba2("A").ToString() = "999", passCount, failCount, "overwrite=False A 保留=999")

            ' ====================================================
            ' 第37部分：DCTo 别名兼容
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试54：DCTo 别名兼容 ----")
            Dim dcAlias As New DictionaryCOM.DictionaryCOM
            dcAlias.Add("P", 1, False).Add("Q", 2, False)
            ' Long names must map to the short keywords: json→j gives a String, and array, right,
            ' keys and values give Arrays.
            PassIf(TypeOf dcAlias.DCTo("json", "", ",") Is String, passCount, failCount, "别名 json → j")
            PassIf(TypeOf dcAlias.DCTo("array", "", ",") Is Array, passCount, failCount, "别名 array → 2d")
            PassIf(TypeOf dcAlias.DCTo("right", "", ",") Is Array, passCount, failCount, "别名 right → r")
            PassIf(TypeOf dcAlias.DCTo("keys", "", ",") Is Array, passCount, failCount, "别名 keys → k")
            PassIf(TypeOf dcAlias.DCTo("values", "", ",") Is Array, passCount, failCount, "别名 values → v")

            ' ====================================================
            ' 第38部分：错误处理
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试55：DCTo 无效关键字 ----")
            Try
                ' An unknown keyword must raise an exception; if DCTo returns normally, Fail
                ' records the missing exception.
                dcAlias.DCTo("xyz", "", ",")
                Fail(passCount, failCount, "无效关键字应抛异常")
            Catch ex As Exception
                PassIf(True, passCount, failCount, "无效关键字正确抛异常")
            End Try

            System.Console.WriteLine()
            System.Console.WriteLine("--- 测试56：DCFrom 无效关键字 ----")
            Try
                Dim dcfErr As New DictionaryCOM.DictionaryCOM
                ' The same rule for DCFrom: "xyz" is not a recognized input format, so the call
                ' must throw.
                dcfErr.DCFrom("test", "xyz", Nothing, False)
                Fail(passCount, failCount, "无效关键字应抛异常")
            Catch ex As Exception
                PassIf(True, passCount, failCount, "无效关键字正确抛异常")
            End Try

            ' ====================================================
            ' 总结
            ' ====================================================

            System.Console.WriteLine()
            System.Console.WriteLine("============================================")
            ' The total is derived as passCount + failCount, so it always equals the number of
            ' PassIf and Fail calls that ran.
            System.Console.WriteLine($"测试完成：{passCount} PASS / {failCount} FAIL / 共 {passCount + failCount} 项")
            ' Any non-zero failCount takes the second branch, which points back to the [FAIL]
            ' lines printed above.
            If failCount = 0 Then
                System.Console.WriteLine("★ 全部通过")
            Else
                System.Console.WriteLine($"!! {failCount} 项失败，请检查上方 [FAIL] 标记")
            End If
            System.Console.WriteLine("============================================")
            ' 等待按键，防止测试窗口自动关闭
            System.Console.ReadLine()
        End Sub

        ''' <summary>
        ''' Single assertion helper: prints the label with its outcome and increments exactly one of
        ''' the two ByRef counters, so Main's totals change without any shared module state.
        ''' </summary>
        Private Sub PassIf(cond As Boolean, ByRef passCount As Integer, ByRef failCount As Integer, label As String)
            If cond Then
                System.Console.WriteLine($"  [PASS] {label}")
                passCount += 1
            Else
                System.Console.WriteLine($"  [FAIL] {label}")
                failCount += 1
            End If
        End Sub

        ''' <summary>
        ''' Records an unconditional failure for branches where no boolean condition applies, such
        ''' as an unexpected return type or a missing exception; only failCount changes.
        ''' </summary>
        Private Sub Fail(ByRef passCount As Integer, ByRef failCount As Integer, label As String)
            System.Console.WriteLine($"  [FAIL] {label}")
            failCount += 1
        End Sub

    End Module

End Namespace
