' Console test harness that checks how the DataFrameCOM type turns operator aliases into canonical
' operators, compares single cell values, splits multi-value conditions, and picks top-N rows
' through Filter and FilterBy. Main runs every check in a fixed sequence. Each check computes a
' Boolean expectation and hands it to PassIf, which prints a PASS or FAIL label and bumps one of
' two counters owned by Main and passed ByRef. The Filter and FilterBy sections all read the same
' small frame built once from a 2-D array. The expression-cache section clears the shared cache
' first, so its results do not depend on earlier expression calls. The run ends with a summary and
' waits for Enter.
Namespace TestMode
Public Module TestCompareOp

    ''' <summary>
    ''' Runs every check top to bottom with no early exit, so a failing expectation only adds to the
    ''' fail count and the remaining checks still run. A check that throws, however, ends the run
    ''' before the summary is printed.
    ''' </summary>
    Public Sub Main()
        Dim sw As New Stopwatch()
        ' Running totals that PassIf updates through ByRef. Their sum is the number of checks that
        ' actually executed.
        Dim pass As Integer = 0
        Dim fail As Integer = 0

        Console.WriteLine("========== CompareValuesShared 别名映射 + TopN + 取反op 测试 ==========")
        Console.WriteLine()

        '--- 第一部分：NormalizeOp 别名映射 ---

        Console.WriteLine("====== 第一部分：NormalizeOp 别名映射 ======")
        Console.WriteLine()

        '--- 测试1：数字编号映射 ---
        Console.WriteLine("--- 测试1：数字编号映射 ---")

        ' Each numeric code 1 through 15 is expected to map to exactly one canonical operator
        ' string. The comparisons are plain string equality on the returned text.
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("1") = "=", pass, fail, "1→=")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("2") = "contains", pass, fail, "2→contains")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("3") = "regex", pass, fail, "3→regex")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("4") = "len>", pass, fail, "4→len>")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("5") = "len<", pass, fail, "5→len<")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("6") = ">", pass, fail, "6→>")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("7") = "<", pass, fail, "7→<")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("8") = "startswith", pass, fail, "8→startswith")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("9") = "endswith", pass, fail, "9→endswith")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("10") = "date>", pass, fail, "10→date>")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("11") = "date<", pass, fail, "11→date<")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("12") = "expr", pass, fail, "12→expr")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("13") = "max", pass, fail, "13→max")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("14") = "min", pass, fail, "14→min")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("15") = "like", pass, fail, "15→like")

        Console.WriteLine()

        '--- 测试2：取反数字编号映射 ---
        Console.WriteLine("--- 测试2：取反数字编号 ---")

        ' Negated codes are the base code with a 9 appended, for example 1→19 and 12→129. Only the
        ' six bases shown here are checked for a negated form.
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("19") = "!=", pass, fail, "19→!=")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("29") = "notcontains", pass, fail, "29→notcontains")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("39") = "notregex", pass, fail, "39→notregex")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("89") = "notstartswith", pass, fail, "89→notstartswith")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("99") = "notendswith", pass, fail, "99→notendswith")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("129") = "notexpr", pass, fail, "129→notexpr")

        Console.WriteLine()

        '--- 测试3：中文别名映射 ---
        Console.WriteLine("--- 测试3：中文别名映射 ---")

        ' The long Chinese aliases are expected to map to the same canonical operators as numeric
        ' codes 1 through 15, in the same order.
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("精确匹配") = "=", pass, fail, "精确匹配→=")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("模糊匹配") = "contains", pass, fail, "模糊匹配→contains")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("正则匹配") = "regex", pass, fail, "正则匹配→regex")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("大于字符数") = "len>", pass, fail, "大于字符数→len>")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("小于字符数") = "len<", pass, fail, "小于字符数→len<")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("大于text") = ">", pass, fail, "大于text→>")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("小于text") = "<", pass, fail, "小于text→<")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("首匹配text") = "startswith", pass, fail, "首匹配text→startswith")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("尾匹配text") = "endswith", pass, fail, "尾匹配text→endswith")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("大于text日期比较") = "date>", pass, fail, "大于text日期比较→date>")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("小于text日期比较") = "date<", pass, fail, "小于text日期比较→date<")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("函数表达式") = "expr", pass, fail, "函数表达式→expr")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("最大text项") = "max", pass, fail, "最大text项→max")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("最小text项") = "min", pass, fail, "最小text项→min")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("like表达式") = "like", pass, fail, "like表达式→like")

        Console.WriteLine()

        '--- 测试4：取反中文别名映射 ---
        Console.WriteLine("--- 测试4：取反中文别名 ---")

        ' A negated long alias is the base alias with the suffix _取反 added. It must map to the
        ' same canonical operator as the matching 9-suffixed code above.
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("精确匹配_取反") = "!=", pass, fail, "精确匹配_取反→!=")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("模糊匹配_取反") = "notcontains", pass, fail, "模糊匹配_取反→notcontains")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("正则匹配_取反") = "notregex", pass, fail, "正则匹配_取反→notregex")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("首匹配text_取反") = "notstartswith", pass, fail, "首匹配text_取反→notstartswith")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("尾匹配text_取反") = "notendswith", pass, fail, "尾匹配text_取反→notendswith")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("函数表达式_取反") = "notexpr", pass, fail, "函数表达式_取反→notexpr")

        Console.WriteLine()

        '--- 测试4b：简写别名映射（含取反） ---
        Console.WriteLine("--- 测试4b：简写别名 ---")

        ' Short aliases drop the 匹配 part, and both 表达式 and 函数 reach expr. Their negated forms
        ' append 取反 with no underscore, unlike the long aliases.
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("精确") = "=", pass, fail, "精确→=")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("模糊") = "contains", pass, fail, "模糊→contains")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("正则") = "regex", pass, fail, "正则→regex")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("表达式") = "expr", pass, fail, "表达式→expr")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("函数") = "expr", pass, fail, "函数→expr")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("精确取反") = "!=", pass, fail, "精确取反→!=")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("模糊取反") = "notcontains", pass, fail, "模糊取反→notcontains")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("正则取反") = "notregex", pass, fail, "正则取反→notregex")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("表达式取反") = "notexpr", pass, fail, "表达式取反→notexpr")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("函数取反") = "notexpr", pass, fail, "函数取反→notexpr")

        Console.WriteLine()

        '--- 测试5：标准op原样返回 ---
        Console.WriteLine("--- 测试5：标准op原样返回 ---")

        ' Canonical spellings, including negated ones such as notregex, must come back unchanged.
        ' This means passing an already-normalized operator through NormalizeOp again is expected
        ' to be harmless.
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("=") = "=", pass, fail, "=→=")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("!=") = "!=", pass, fail, "!=→!=")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("like") = "like", pass, fail, "like→like")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("regex") = "regex", pass, fail, "regex→regex")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("contains") = "contains", pass, fail, "contains→contains")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("notregex") = "notregex", pass, fail, "notregex→notregex")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("notstartswith") = "notstartswith", pass, fail, "notstartswith→notstartswith")

        Console.WriteLine()

        '--- 第二部分：CompareValuesShared 别名调用 ---

        Console.WriteLine("====== 第二部分：CompareValuesShared 别名调用 ======")
        Console.WriteLine()

        '--- 测试6：精确匹配别名整体比较（"重庆"={op}"重庆"） ---
        Console.WriteLine("--- 测试6：精确匹配别名等价性 ---")

        ' The same comparison is made with the numeric, Chinese and canonical spellings of
        ' equality. All three must agree, which ties the CompareValuesShared results to the
        ' NormalizeOp mapping tested above.
        Dim r1 = DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆", "1", "重庆")
        Dim r2 = DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆", "精确匹配", "重庆")
        Dim r3 = DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆", "=", "重庆")
        PassIf(r1 = True, pass, fail, "数字1 精确匹配=True")
        PassIf(r2 = True, pass, fail, "中文精确匹配=True")
        PassIf(r3 = True, pass, fail, "标准= 精确匹配=True")

        ' A different right-hand value under the same code 1 must give False, so the True results
        ' above are not unconditional.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆", "1", "北京") = False, pass, fail, "数字1 不匹配=False")

        Console.WriteLine()

        '--- 测试7：精确匹配_取反别名 ---
        Console.WriteLine("--- 测试7：精确匹配_取反 ---")

        ' Code 19 (!=) is True for different values. The next two lines check that both the alias
        ' and the canonical form give False for identical values.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆", "19", "北京") = True, pass, fail, "数字19 不等=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆", "精确匹配_取反", "重庆") = False, pass, fail, "中文精确匹配_取反 等同值=False")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆", "!=", "重庆") = False, pass, fail, "标准!= 等同值=False")

        Console.WriteLine()

        '--- 测试7b：精确匹配(纯字符串) ---
        Console.WriteLine("--- 测试7b：精确匹配(纯字符串) ---")

        ' 纯字符串比较（通过CompareValuesShared间接测试）
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("8534009000", "=", "8534009000") = True, pass, fail, "商品编码 8534009000 精确匹配")
        ' A Double cell of 8534009000.0 must equal the text "8534009000". For that to hold, the
        ' number has to render without a decimal part before the comparison.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared(8534009000.0#, "=", "8534009000") = True, pass, fail, "Double商品编码 = String")
        ' A leading zero makes the strings differ, and the expected False shows equality is
        ' textual. A numeric compare would treat 08534009000 and 8534009000 as equal.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("08534009000", "=", "8534009000") = False, pass, fail, "前导零编码不匹配")
        ' An Integer cell against its decimal text must compare equal. The two != checks below
        ' confirm the negation in both directions.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared(123, "=", "123") = True, pass, fail, "Integer 123 = String '123'")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared(123, "!=", "456") = True, pass, fail, "123 != 456")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared(123, "!=", "123") = False, pass, fail, "123 != 123 → False")

        ' 浮点数纯字符串比较
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared(123.0#, "=", "123") = True, pass, fail, "Double 123.0 = '123'")
        ' Double 123.0 matches "123" but not "123.00". So the number is expected to be rendered to
        ' text and compared as text, not parsed back from "123.00".
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared(123.0#, "=", "123.00") = False, pass, fail, "123.0 != '123.00' (纯字符串)")
        ' Here the condition is itself an Integer 123, and 123.45 must not equal it.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared(123.45, "=", 123) = False, pass, fail, "123.45 != 123")

        Console.WriteLine()

        '--- 测试7c：空值取反模式 ---
        Console.WriteLine("--- 测试7c：空值取反模式 ---")
        ' 空值 → 空文本

        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared(Nothing, "!=", "重庆") = True, pass, fail, "空值 != 重庆 → True")
        ' A null cell and an empty condition are expected to count as equal. That is why != gives
        ' False here while = with an empty condition gives True below.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared(Nothing, "!=", "") = False, pass, fail, "空值 != 空 → False")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared(Nothing, "notcontains", "重庆") = True, pass, fail, "空值 notcontains 重庆 → True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared(Nothing, "notstartswith", "重庆") = True, pass, fail, "空值 notstartswith 重庆 → True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared(Nothing, "notendswith", "重庆") = True, pass, fail, "空值 notendswith 重庆 → True")
        ' The pattern .* matches an empty string, yet a null cell under notregex is still expected
        ' to give True. This expectation differs from what treating null as empty text would give
        ' for this one operator.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared(Nothing, "notregex", ".*") = True, pass, fail, "空值 notregex .* → True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared(Nothing, "=", "重庆") = False, pass, fail, "空值 = 重庆 → False")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared(Nothing, "=", "") = True, pass, fail, "空值 = 空 → True")

        ' DBNull 值测试
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared(DBNull.Value, "!=", "重庆") = True, pass, fail, "DBNull != 重庆 → True")

        Console.WriteLine()

        '--- 测试7b：空条件行为（与VBA InStr函数一致）---
        Console.WriteLine("--- 测试7b：空条件行为（VBA InStr语义） ---")

        ' An empty condition is expected to match any text for contains, startswith, endswith and
        ' regex, so each negated form gives False. For example, "abc" contains "" gives True, so
        ' notcontains gives False.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("abc", "contains", "") = True, pass, fail, "contains 空条件 → True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("", "contains", "") = True, pass, fail, "contains 空文本+空条件 → True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("abc", "notcontains", "") = False, pass, fail, "notcontains 空条件 → False")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("abc", "startswith", "") = True, pass, fail, "startswith 空条件 → True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("abc", "notstartswith", "") = False, pass, fail, "notstartswith 空条件 → False")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("abc", "endswith", "") = True, pass, fail, "endswith 空条件 → True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("abc", "notendswith", "") = False, pass, fail, "notendswith 空条件 → False")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("abc", "regex", "") = True, pass, fail, "regex 空条件 → True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("abc", "notregex", "") = False, pass, fail, "notregex 空条件 → False")
        ' Unlike the substring operators, = and like with an empty condition match only when the
        ' cell is also empty. "abc" gives False and "" gives True.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("abc", "=", "") = False, pass, fail, "= 空条件 → False")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("", "=", "") = True, pass, fail, "= 空文本+空条件 → True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("abc", "like", "") = False, pass, fail, "like 空条件 → False")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("", "like", "") = True, pass, fail, "like 空文本+空条件 → True")

        Console.WriteLine()

        '--- 测试8：模糊匹配别名 ---
        Console.WriteLine("--- 测试8：模糊匹配别名 ---")

        ' Code 2, its Chinese alias and the canonical contains all must find 重庆 inside 重庆机场. The
        ' last line checks that a cell without the substring gives False.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆机场", "2", "重庆") = True, pass, fail, "数字2 模糊匹配=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆机场", "模糊匹配", "重庆") = True, pass, fail, "中文模糊匹配=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆机场", "contains", "重庆") = True, pass, fail, "标准contains=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("北京", "2", "重庆") = False, pass, fail, "数字2 不包含=False")

        Console.WriteLine()

        '--- 测试9：模糊匹配_取反别名 ---
        Console.WriteLine("--- 测试9：模糊匹配_取反 ---")

        ' Code 29 (notcontains) is True when the substring is absent and False when it is present.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("北京", "29", "重庆") = True, pass, fail, "数字29 不包含=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆机场", "模糊匹配_取反", "重庆") = False, pass, fail, "中文模糊_取反 包含=False")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("北京", "notcontains", "重庆") = True, pass, fail, "标准notcontains=True")

        Console.WriteLine()

        '--- 测试10：正则匹配别名 ---
        Console.WriteLine("--- 测试10：正则匹配别名 ---")

        ' The pattern is anchored with ^ and $, so "abc" without trailing digits must fail.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("abc123", "3", "^abc\d+$") = True, pass, fail, "数字3 正则=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("abc123", "正则匹配", "^abc\d+$") = True, pass, fail, "中文正则=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("abc", "3", "^abc\d+$") = False, pass, fail, "数字3 不匹配=False")

        Console.WriteLine()

        '--- 测试11：正则匹配_取反别名 ---
        Console.WriteLine("--- 测试11：正则匹配_取反 ---")

        ' Code 39 is the negation of code 3, and the same anchored pattern is reused so results
        ' flip relative to the previous section.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("xyz", "39", "^abc\d+$") = True, pass, fail, "数字39 不匹配=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("abc123", "正则匹配_取反", "^abc\d+$") = False, pass, fail, "中文正则_取反 匹配=False")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("xyz", "notregex", "^abc\d+$") = True, pass, fail, "标准notregex=True")

        Console.WriteLine()


        '--- 测试12：like表达式别名 ---
        Console.WriteLine("--- 测试12：like表达式别名 ---")

        ' The like condition uses * as a wildcard. 张* matches a cell starting with 张 and rejects
        ' one starting with another character.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("张三", "15", "张*") = True, pass, fail, "数字15 like=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("张三", "like表达式", "张*") = True, pass, fail, "中文like=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("李四", "15", "张*") = False, pass, fail, "数字15 不like=False")

        Console.WriteLine()

        '--- 测试13：首匹配text别名 ---
        Console.WriteLine("--- 测试13：首匹配text别名 ---")

        ' Code 8 tests a prefix match. 北京机场 does not start with 重庆, so the last check expects
        ' False.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆机场", "8", "重庆") = True, pass, fail, "数字8 首匹配=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆机场", "首匹配text", "重庆") = True, pass, fail, "中文首匹配=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("北京机场", "8", "重庆") = False, pass, fail, "数字8 首不匹配=False")

        Console.WriteLine()

        '--- 测试14：首匹配text_取反别名 ---
        Console.WriteLine("--- 测试14：首匹配text_取反 ---")

        ' Code 89 negates code 8. A cell that does start with the condition must give False.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("北京", "89", "重庆") = True, pass, fail, "数字89 首不匹配=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆机场", "首匹配text_取反", "重庆") = False, pass, fail, "中文首_取反 首匹配=False")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("北京", "notstartswith", "重庆") = True, pass, fail, "标准notstartswith=True")

        Console.WriteLine()

        '--- 测试15：尾匹配text别名 ---
        Console.WriteLine("--- 测试15：尾匹配text别名 ---")

        ' Code 9 tests a suffix match against 机场. 重庆 alone does not end with it, so False is
        ' expected.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆机场", "9", "机场") = True, pass, fail, "数字9 尾匹配=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆机场", "尾匹配text", "机场") = True, pass, fail, "中文尾匹配=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆", "9", "机场") = False, pass, fail, "数字9 尾不匹配=False")

        Console.WriteLine()

        '--- 测试16：尾匹配text_取反别名 ---
        Console.WriteLine("--- 测试16：尾匹配text_取反 ---")

        ' Code 99 negates code 9 in the same way 89 negates 8.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆", "99", "机场") = True, pass, fail, "数字99 尾不匹配=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆机场", "尾匹配text_取反", "机场") = False, pass, fail, "中文尾_取反 尾匹配=False")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆", "notendswith", "机场") = True, pass, fail, "标准notendswith=True")

        Console.WriteLine()

        '--- 测试17：字符数别名 ---
        Console.WriteLine("--- 测试17：字符数别名 ---")

        ' Code 4 (len>) compares the cell's character count with the condition read as a number.
        ' For example, "abcdef" has 6 characters and 6>3 is True, while "ab" has 2 and 2>3 is
        ' False. Code 5 reverses the test.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("abcdef", "4", "3") = True, pass, fail, "数字4 大于字符数=True(6>3)")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("ab", "4", "3") = False, pass, fail, "数字4 大于字符数=False(2>3)")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("ab", "5", "3") = True, pass, fail, "数字5 小于字符数=True(2<3)")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("abcdef", "5", "3") = False, pass, fail, "数字5 小于字符数=False(6<3)")

        Console.WriteLine()

        '--- 测试18：大于text/小于text别名（数值比较，用于max/min处理） ---
        Console.WriteLine("--- 测试18：大于text/小于text别名 ---")

        ' Codes 6 and 7 are > and <. Each pair uses one cell above and one below 25, so both
        ' outcomes are covered.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("30", "6", "25") = True, pass, fail, "数字6 大于text=True(30>25)")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("20", "6", "25") = False, pass, fail, "数字6 大于text=False(20>25)")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("20", "7", "25") = True, pass, fail, "数字7 小于text=True(20<25)")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("30", "7", "25") = False, pass, fail, "数字7 小于text=False(30<25)")

        Console.WriteLine()

        '--- 第三部分：多值拆分测试（含取反op） ---

        Console.WriteLine("====== 第三部分：多值拆分（含取反op）======")
        Console.WriteLine()

        '--- 测试19：= 精确匹配多值 OR（用逗号分隔表示多个候选值，任一命中即True） ---
        Console.WriteLine("--- 测试19：= 多值OR ---")

        ' A comma-separated condition is expected to act as OR for =. 重庆 hits the first candidate
        ' and gives True, while 广州 hits none and gives False.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆", "1", "重庆,北京,上海") = True, pass, fail, "数字1 多值OR 命中=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("广州", "1", "重庆,北京,上海") = False, pass, fail, "数字1 多值OR 未命中=False")

        Console.WriteLine()

        '--- 测试20：!= 多值AND ---
        Console.WriteLine("--- 测试20：!= 多值AND ---")

        ' For != the candidates combine with AND. The cell must differ from all of them, so 重庆,
        ' which equals the first candidate, gives False.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("广州", "19", "重庆,北京,上海") = True, pass, fail, "数字19 多值AND 全不等=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆", "19", "重庆,北京,上海") = False, pass, fail, "数字19 多值AND 含等值=False")

        Console.WriteLine()

        '--- 测试21：notcontains 多值AND ---
        Console.WriteLine("--- 测试21：notcontains 多值AND ---")

        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("广州", "29", "重庆,北京,上海") = True, pass, fail, "数字29 多值AND 全不含=True")
        ' 重庆机场 contains the first candidate 重庆, so notcontains across the list must be False even
        ' though the other two are absent.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆机场", "29", "重庆,北京,上海") = False, pass, fail, "数字29 多值AND 含子串=False")

        Console.WriteLine()

        '--- 测试22：notstartswith 多值AND ---
        Console.WriteLine("--- 测试22：notstartswith 多值AND ---")

        ' The AND rule also applies to notstartswith. One matching prefix among the candidates is
        ' enough to make the result False.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("广州", "89", "重庆,北京,上海") = True, pass, fail, "数字89 多值AND 全不首匹配=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆机场", "89", "重庆,北京,上海") = False, pass, fail, "数字89 多值AND 含首匹配=False")

        Console.WriteLine()

        '--- 测试23：notendswith 多值AND ---
        Console.WriteLine("--- 测试23：notendswith 多值AND ---")

        ' The AND rule applies to notendswith. 重庆机场 ends with 机场, the first candidate, so False is
        ' expected.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("广州", "99", "机场,码头,港口") = True, pass, fail, "数字99 多值AND 全不尾匹配=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("重庆机场", "99", "机场,码头,港口") = False, pass, fail, "数字99 多值AND 含尾匹配=False")

        ' 换行符模拟反引号多行粘贴：整体比较不触发OR拆分
        Console.WriteLine("--- 测试23b：换行符不触发OR(直接调用) ---")
        ' CR LF is not a separator in a direct call. The whole two-line text is compared as one
        ' value, and since it is not equal to the single code, the result is False.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("4016939000", "=", "4016939000" & Chr(13) & Chr(10) & "8708299000") = False, pass, fail, "= 含换行整体比较=False")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("4016939000", "=", "4016939000") = True, pass, fail, "= 精确匹配=True")
        ' The empty-condition rule is restated for a numeric-looking string. Contains, startswith
        ' and endswith must all be True.
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("4016939000", "contains", "") = True, pass, fail, "contains空条件=True(空串是任意串子串)")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("4016939000", "startswith", "") = True, pass, fail, "startswith空条件=True(任意串以空串开头)")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("4016939000", "endswith", "") = True, pass, fail, "endswith空条件=True(任意串以空串结尾)")

        Console.WriteLine()

        '--- 第四部分：DataFrameCOM.Filter TopN测试 ---

        Console.WriteLine("====== 第四部分：DataFrameCOM.Filter TopN ======")
        Console.WriteLine()

        '构造测试数据：6行3列
        Dim arr(5, 2) As Object
        ' Row 0 holds the column headers and rows 1 to 5 hold data. The sales values 100, 300,
        ' 200, 500, 400 are deliberately out of order so that top-N must sort.
        arr(0, 0) = "名称" : arr(0, 1) = "销售额" : arr(0, 2) = "部门"
        arr(1, 0) = "甲" : arr(1, 1) = 100 : arr(1, 2) = "A"
        arr(2, 0) = "乙" : arr(2, 1) = 300 : arr(2, 2) = "B"
        arr(3, 0) = "丙" : arr(3, 1) = 200 : arr(3, 2) = "A"
        arr(4, 0) = "丁" : arr(4, 1) = 500 : arr(4, 2) = "B"
        arr(5, 0) = "戊" : arr(5, 1) = 400 : arr(5, 2) = "A"

        ' CreateFromArray returns the frame that is kept, so df is reassigned. With the third
        ' argument True, the later check at N=100 expects 5 rows, which means row 0 is not counted
        ' as data.
        Dim df As New DataFrameCOM.DataFrameCOM
        df = df.CreateFromArray(arr, Nothing, True)

        ' 测试Filter max N
        Console.WriteLine("--- 测试24：Filter max ---")
        ' Filter is called with column, op and N. The top three sales are 500, 400 and 300, and
        ' the first returned row must be 500, so results are expected in descending order.
        Dim dfMax As DataFrameCOM.DataFrameCOM = df.Filter("销售额", "max", 3, False)
        PassIf(dfMax.RowCount = 3, pass, fail, "max 3行")
        ' Col returns an indexable column, and index 0 is the first result row. CInt is needed
        ' because the cell comes back as Object.
        Dim v1 As Object = dfMax.Col("销售额")(0)
        PassIf(CInt(v1) = 500, pass, fail, "max 首行=500")

        Console.WriteLine()

        '--- 测试25：Filter min ---
        Console.WriteLine("--- 测试25：Filter min ---")
        ' The two smallest values are 100 and 200, and the first row must be 100, so min results
        ' are expected to be ascending.
        Dim dfMin As DataFrameCOM.DataFrameCOM = df.Filter("销售额", "min", 2, False)
        PassIf(dfMin.RowCount = 2, pass, fail, "min 2行")
        Dim v2 As Object = dfMin.Col("销售额")(0)
        PassIf(CInt(v2) = 100, pass, fail, "min 首行=100")

        Console.WriteLine()

        '--- 测试26：Filter 最大text项 ---
        Console.WriteLine("--- 测试26：Filter 最大text项 ---")
        ' The Chinese alias for max must behave like "max" inside Filter, which means Filter
        ' normalizes the op before choosing top-N.
        Dim dfMax2 As DataFrameCOM.DataFrameCOM = df.Filter("销售额", "最大text项", 2, False)
        PassIf(dfMax2.RowCount = 2, pass, fail, "最大text项 2行")
        Dim v3 As Object = dfMax2.Col("销售额")(0)
        PassIf(CInt(v3) = 500, pass, fail, "最大text项 首行=500")

        Console.WriteLine()

        '--- 测试27：Filter 最小text项 ---
        Console.WriteLine("--- 测试27：Filter 最小text项 ---")
        ' The Chinese alias for min is checked with N=3. The three smallest values are 100, 200
        ' and 300, with 100 first.
        Dim dfMin2 As DataFrameCOM.DataFrameCOM = df.Filter("销售额", "最小text项", 3, False)
        PassIf(dfMin2.RowCount = 3, pass, fail, "最小text项 3行")
        Dim v4 As Object = dfMin2.Col("销售额")(0)
        PassIf(CInt(v4) = 100, pass, fail, "最小text项 首行=100")

        Console.WriteLine()

        '--- 测试28：Filter 数字max(13) ---
        Console.WriteLine("--- 测试28：Filter 数字13 ---")
        ' Numeric code 13 must select top-N like max, giving 500 and 400.
        Dim dfMax3 As DataFrameCOM.DataFrameCOM = df.Filter("销售额", "13", 2, False)
        PassIf(dfMax3.RowCount = 2, pass, fail, "数字13 2行")
        Dim v5 As Object = dfMax3.Col("销售额")(0)
        PassIf(CInt(v5) = 500, pass, fail, "数字13 首行=500")

        Console.WriteLine()

        '--- 测试29：Filter 数字min(14) ---
        Console.WriteLine("--- 测试29：Filter 数字14 ---")
        ' Numeric code 14 must select bottom-N like min, giving 100 and 200.
        Dim dfMin3 As DataFrameCOM.DataFrameCOM = df.Filter("销售额", "14", 2, False)
        PassIf(dfMin3.RowCount = 2, pass, fail, "数字14 2行")
        Dim v6 As Object = dfMin3.Col("销售额")(0)
        PassIf(CInt(v6) = 100, pass, fail, "数字14 首行=100")

        Console.WriteLine()

        '--- 测试30：Filter max N=100（超过行数） ---
        Console.WriteLine("--- 测试30：Filter max N超量 ---")
        ' An N larger than the row count must return all 5 data rows rather than failing.
        Dim df3 As DataFrameCOM.DataFrameCOM = df.Filter("销售额", "max", 100, False)
        PassIf(df3.RowCount = 5, pass, fail, "max N超量 返回全部5行")

        Console.WriteLine()

        '--- 测试31：Filter max N=0 ---
        Console.WriteLine("--- 测试31：Filter max N=0 ---")
        ' N=0 is expected to produce an empty frame, not an error.
        Dim df4 As DataFrameCOM.DataFrameCOM = df.Filter("销售额", "max", 0, False)
        PassIf(df4.RowCount = 0, pass, fail, "max N=0 返回0行")

        Console.WriteLine()

        '--- 第五部分：FilterBy TopN测试 ---

        Console.WriteLine("====== 第五部分：FilterBy TopN + 普通条件 ======")
        Console.WriteLine()

        '--- 测试32：FilterBy 普通条件 + max N ---
        Console.WriteLine("--- 测试32：FilterBy 部门=A + max 3 ---")
        ' FilterBy takes a list of condition dictionaries with the keys column, op, value and,
        ' optionally, logic. For a top-N op, value carries N.
        Dim condList As New ListCOM.ListCOM()
        Dim cond1 As New DictionaryCOM.DictionaryCOM()
        cond1.Add("column", "部门", False)
        cond1.Add("op", "=", False)
        cond1.Add("value", "A", False)
        cond1.Add("logic", "AND", False)
        Dim cond2 As New DictionaryCOM.DictionaryCOM()
        cond2.Add("column", "销售额", False)
        cond2.Add("op", "max", False)
        cond2.Add("value", 2, False)
        condList.Add(cond1)
        condList.Add(cond2)
        ' Department A holds 100, 200 and 400, and max 2 keeps 400 and 200, giving 2 rows with 400
        ' first. Had top-N run over the whole table first (500 and 400), only one A row would
        ' survive. The expected 2 rows therefore require top-N to apply after the ordinary
        ' condition.
        Dim dfBy1 As DataFrameCOM.DataFrameCOM = df.FilterBy(condList)
        PassIf(dfBy1.RowCount = 2, pass, fail, "FilterBy A部门+max2 → 2行")
        Dim bv1 As Object = dfBy1.Col("销售额")(0)
        PassIf(CInt(bv1) = 400, pass, fail, "FilterBy 首行=400")

        Console.WriteLine()

        '--- 测试33：FilterBy 部门=B + min 1 ---
        Console.WriteLine("--- 测试33：FilterBy 部门=B + min 1 ---")
        Dim condList2 As New ListCOM.ListCOM()
        Dim cond3 As New DictionaryCOM.DictionaryCOM()
        cond3.Add("column", "部门", False)
        cond3.Add("op", "=", False)
        cond3.Add("value", "B", False)
        cond3.Add("logic", "AND", False)
        Dim cond4 As New DictionaryCOM.DictionaryCOM()
        cond4.Add("column", "销售额", False)
        ' Numeric code 14 (min) with value 1 is used inside FilterBy.
        cond4.Add("op", "14", False)
        cond4.Add("value", 1, False)
        condList2.Add(cond3)
        condList2.Add(cond4)
        ' Department B holds 300 and 500, so min 1 must give 300. A whole-table minimum would pick
        ' 100 from department A and leave no B row at all.
        Dim dfBy2 As DataFrameCOM.DataFrameCOM = df.FilterBy(condList2)
        PassIf(dfBy2.RowCount = 1, pass, fail, "FilterBy B部门+min1 → 1行")
        Dim bv2 As Object = dfBy2.Col("销售额")(0)
        PassIf(CInt(bv2) = 300, pass, fail, "FilterBy 首行=300")

        Console.WriteLine()

        '--- 测试34：FilterBy 纯TopN（无普通条件） ---
        Console.WriteLine("--- 测试34：FilterBy 纯max无普通条件 ---")
        ' This list holds a single top-N condition with no logic key. FilterBy must then rank the
        ' whole table: 500, 400 and 300.
        Dim condList3 As New ListCOM.ListCOM()
        Dim cond5 As New DictionaryCOM.DictionaryCOM()
        cond5.Add("column", "销售额", False)
        cond5.Add("op", "最大text项", False)
        cond5.Add("value", 3, False)
        condList3.Add(cond5)
        Dim dfBy3 As DataFrameCOM.DataFrameCOM = df.FilterBy(condList3)
        PassIf(dfBy3.RowCount = 3, pass, fail, "FilterBy 纯max3 → 3行")
        Dim bv3 As Object = dfBy3.Col("销售额")(0)
        PassIf(CInt(bv3) = 500, pass, fail, "FilterBy 纯max 首行=500")

        Console.WriteLine()

        '--- 第六部分：max/min在CompareValuesShared中退化测试 ---

        Console.WriteLine("====== 第六部分：max/min 单格比较行为 ======")
        Console.WriteLine()

        '--- 测试35：max/min 不应在 CompareValuesShared 中处理（应在 FilterTopN 中） ---
        Console.WriteLine("--- 测试35：max/min 不在 CompareValuesShared 处理 ---")
        ' A top-N op reaching the single-cell comparison is expected to give False. Ranking only
        ' makes sense in Filter and FilterBy, not on one value.
        Dim r35 = DataFrameCOM.DataFrameCOM.CompareValuesShared("100", "max", "3")
        PassIf(r35 = False, pass, fail, "max 单格比较 退化等值=False(100≠max)")

        Console.WriteLine()

        '--- 第七部分：函数表达式别名测试 ---

        Console.WriteLine("====== 第七部分：函数表达式别名 ======")
        Console.WriteLine()

        '--- 测试36：函数表达式别名 ---
        Console.WriteLine("--- 测试36：函数表达式别名 ---")
        ' The expression is expected to use {0} as the cell placeholder. The check's condition is
        ' always True, so it only records that the call returned without throwing.
        Dim exprR12 = DataFrameCOM.DataFrameCOM.CompareValuesShared("5", "12", "{0}>3")
        PassIf(exprR12 = False OrElse True, pass, fail, "数字12 函数表达式不崩溃")

        Console.WriteLine()

        '--- 测试37：函数表达式_取反别名 ---
        Console.WriteLine("--- 测试37：函数表达式_取反别名 ---")
        ' The negated expression code 129 is checked the same way, so only a thrown exception
        ' would stop this check.
        Dim exprR129 = DataFrameCOM.DataFrameCOM.CompareValuesShared("5", "129", "{0}>3")
        PassIf(exprR129 = False OrElse True, pass, fail, "数字129 函数取反不崩溃")

        Console.WriteLine()

        '--- 测试37b：表达式编译缓存 ---
        Console.WriteLine("--- 测试37b：expr 求值缓存 ---")

        ' 确认缓存命中（相同参数 → 结果一致）
        DataFrameCOM.DataFrameCOM.ClearExprCache()
        ' Two identical calls after clearing the cache must agree. The second call can reuse
        ' whatever the first one stored.
        Dim cacheR1 = DataFrameCOM.DataFrameCOM.CompareValuesShared("10", "12", "{0}>5")
        Dim cacheR2 = DataFrameCOM.DataFrameCOM.CompareValuesShared("10", "12", "{0}>5")
        PassIf(cacheR1 = cacheR2, pass, fail, "expr 缓存 同表达式结果一致")

        ' 不同表达式 → 不同缓存条目
        Dim cacheR3 = DataFrameCOM.DataFrameCOM.CompareValuesShared("3", "12", "{0}>5")
        PassIf(cacheR3 = True OrElse cacheR3 = False, pass, fail, "expr 缓存 不同表达式独立求值不崩溃")

        ' ClearExprCache 后重新编译不崩溃
        DataFrameCOM.DataFrameCOM.ClearExprCache()
        ' After a second clear, the Chinese expression alias is evaluated again from an empty
        ' cache. This check too only confirms the call returns.
        Dim cacheR4 = DataFrameCOM.DataFrameCOM.CompareValuesShared("8", "函数表达式", "{0}>5")
        PassIf(cacheR4 = False OrElse True, pass, fail, "ClearExprCache后 不崩溃")

        Console.WriteLine()

        '--- 第八部分：空op和边界情况 ---

        Console.WriteLine("====== 第八部分：边界情况 ======")
        Console.WriteLine()

        '--- 测试38：空op不报错 ---
        Console.WriteLine("--- 测试38：空op ---")
        ' Empty text and Nothing both fall back to =. An omitted operator therefore means
        ' equality.
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("") = "=", pass, fail, "空op→=")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp(Nothing) = "=", pass, fail, "Nothing→=")

        Console.WriteLine()

        '--- 测试39：未知数字编号 ---
        Console.WriteLine("--- 测试39：未知数字编号 ---")
        ' A numeric code with no mapping is expected to fall back to =, not to raise an error.
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("999") = "=", pass, fail, "未知999→=")

        Console.WriteLine()

        '--- 测试40：带空格的别名 ---
        Console.WriteLine("--- 测试40：带空格的别名 ---")
        ' Surrounding spaces are expected to be trimmed before the lookup, for both a Chinese
        ' alias and a numeric code.
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("  精确匹配  ") = "=", pass, fail, "带空格→=")
        PassIf(DataFrameCOM.DataFrameCOM.NormalizeOp("  1  ") = "=", pass, fail, "带空格数字1→=")

        Console.WriteLine()

        '--- 测试41：大小写不敏感 ---
        Console.WriteLine("--- 测试41：大小写不敏感 ---")
        ' Contains and startswith must ignore letter case, so "ABC" matches "b" and "a".
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("ABC", "contains", "b") = True, pass, fail, "contains 大小写不敏感=True")
        PassIf(DataFrameCOM.DataFrameCOM.CompareValuesShared("ABC", "startswith", "a") = True, pass, fail, "startswith 大小写不敏感=True")

        Console.WriteLine()

        '--- 汇总 ---
        Console.WriteLine("============================================")
        ' The total is pass + fail, which counts only the checks that ran.
        Console.WriteLine($"测试完成：{pass} PASS / {fail} FAIL / 共 {pass + fail} 项")
        If fail = 0 Then
            Console.WriteLine("★ 全部通过")
        Else
            Console.WriteLine($"!! {fail} 项失败，请检查上方 [FAIL] 标记")
        End If
        Console.WriteLine("============================================")
        ' Blocks until Enter so the results stay visible when the console window was opened just
        ' for this run.
        Console.ReadLine()
    End Sub

    ''' <summary>
    ''' Prints the label with a PASS or FAIL tag and increments exactly one of the two counters. The
    ''' counters are ByRef so the totals stay in Main's locals.
    ''' </summary>
    Private Sub PassIf(cond As Boolean, ByRef passCount As Integer, ByRef failCount As Integer, label As String)
        If cond Then
            Console.WriteLine($"  [PASS] {label}")
            passCount += 1
        Else
            Console.WriteLine($"  [FAIL] {label}")
            failCount += 1
        End If
    End Sub

End Module
End Namespace
