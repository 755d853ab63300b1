' Runs a console self-check of the MethodCOM matching, expression and extraction routines and of
' list extraction over ListCOM, printing [PASS] or [FAIL] for each expectation and a final tally.
' Main creates one MethodCOM instance and reuses it for every case in order, so whatever state
' that instance keeps between calls carries from one section to the next. Each check goes through
' PassIf, which updates two counters passed by reference. Fail records a failure directly when a
' batch call returns something other than an array. The timing sections share one Stopwatch and
' use fixed millisecond limits, so their outcome depends on the machine running them.
Imports VelreDex.MethodCOM
Imports VelreDex.ListCOM

Namespace TestMode
''' <summary>
''' Because this is a Module, Main and both helpers are shared members and need no instance.
''' </summary>
Public Module TestMethodData

    Public Sub Main()
        ' A single instance serves every check below and none creates another, so later sections
        ' run after all earlier calls have gone through it.
        Dim method As New MethodCOM.MethodCOM
        ' Both counters change only through PassIf and Fail, which take them ByRef. Their sum is
        ' the number of checks performed, and the closing message branches on failCount being
        ' zero.
        Dim passCount As Integer = 0
        Dim failCount As Integer = 0

        Console.WriteLine("========== MethodCOM 全面功能测试 ==========")
        Console.WriteLine()

        ' ========== 一、MatchTexts 基础匹配模式 ==========
        Console.WriteLine("--- 一、MatchTexts 基础匹配模式 ---")
        Console.WriteLine()

        ' 测试1：精确匹配 mode=1
        Console.WriteLine("测试1：精确匹配（mode=1）")
        ' The argument order used throughout is: the text or an array of texts, the pattern, the
        ' match mode, the logic mode, the case mode, two arguments always left Nothing here, a
        ' comma string, and a trailing Boolean always False here. With caseMode left as Nothing,
        ' identical strings are expected to match.
        PassIf(CBool(method.MatchTexts("ABC", "ABC", 1, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "ABC=ABC → True")
        ' caseMode 1 makes case significant, so the upper and lower forms differ and the negated
        ' result must be True.
        PassIf(Not CBool(method.MatchTexts("ABC", "abc", 1, 1, 1, Nothing, Nothing, ",", False)), passCount, failCount, "ABC≠abc（caseMode=1 区分大小写）→ False")
        PassIf(CBool(method.MatchTexts("ABC", "abc", 1, 1, 2, Nothing, Nothing, ",", False)), passCount, failCount, "ABC=abc（caseMode=2 不区分大小写）→ True")
        Console.WriteLine()

        ' 测试2：模糊匹配 mode=2
        Console.WriteLine("测试2：模糊匹配（mode=2）")
        ' Mode 2 is a containment test. With caseMode Nothing, 'world' is expected to be found
        ' inside 'Hello World' despite the capital W.
        PassIf(CBool(method.MatchTexts("Hello World", "world", 2, 3, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "Hello World 包含 world → True")
        PassIf(Not CBool(method.MatchTexts("Hello", "xyz", 2, 3, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "Hello 不含 xyz → False")
        Console.WriteLine()

        ' 测试3：正则匹配 mode=3
        Console.WriteLine("测试3：正则匹配（mode=3）")
        ' Mode 3 treats the pattern as a regular expression. The anchors ^ and $ require the whole
        ' text to be digits, which is why the single letter in '12a45' flips the result.
        PassIf(CBool(method.MatchTexts("12345", "^\d+$", 3, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "12345 匹配 ^\d+$ → True")
        PassIf(Not CBool(method.MatchTexts("12a45", "^\d+$", 3, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "12a45 不匹配 ^\d+$ → False")
        Console.WriteLine()

        ' 测试4：长度判断 mode=4,5
        Console.WriteLine("测试4：长度判断（mode=4,5）")
        ' Modes 4 and 5 read the pattern as a number and compare the text's length with it. 'ABCD'
        ' has 4 characters and 4 > 2 holds. 'AB' has 2, so 2 > 2 fails, while for mode 5 the test
        ' 2 < 3 holds.
        PassIf(CBool(method.MatchTexts("ABCD", "2", 4, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "ABCD 长度>2 → True")
        PassIf(Not CBool(method.MatchTexts("AB", "2", 4, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "AB 长度>2 → False")
        PassIf(CBool(method.MatchTexts("AB", "3", 5, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "AB 长度<3 → True")
        Console.WriteLine()

        ' 测试5：数值比较 mode=6,7
        Console.WriteLine("测试5：数值比较（mode=6,7）")
        ' Modes 6 and 7 compare the text as a number. The '50' case tells numeric ordering apart
        ' from text ordering: as text '50' sorts after '100', but numerically it is smaller, and
        ' False is expected for >.
        PassIf(CBool(method.MatchTexts("150", "100", 6, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "150>100 → True")
        PassIf(Not CBool(method.MatchTexts("50", "100", 6, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "50>100 → False")
        PassIf(CBool(method.MatchTexts("50", "100", 7, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "50<100 → True")
        Console.WriteLine()

        ' 测试6：前缀/后缀 mode=8,9
        Console.WriteLine("测试6：前缀/后缀（mode=8,9）")
        ' Mode 8 is a prefix test and mode 9 a suffix test. Both use single-term patterns with
        ' logic mode 3.
        PassIf(CBool(method.MatchTexts("Hello World", "Hello", 8, 3, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "Hello World 开头 Hello → True")
        PassIf(CBool(method.MatchTexts("Hello World", "World", 9, 3, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "Hello World 结尾 World → True")
        Console.WriteLine()

        ' 测试7：Like 通配符 mode=15
        Console.WriteLine("测试7：Like 通配符（mode=15）")
        ' In Like patterns, * matches any run of characters and ? exactly one. For 'A?C*' against
        ' 'ABC123', A matches A, B fills ?, C matches C, and '123' fills *.
        PassIf(CBool(method.MatchTexts("ABC123", "A*", 15, 3, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "ABC123 Like A* → True")
        PassIf(CBool(method.MatchTexts("ABC123", "A?C*", 15, 3, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "ABC123 Like A?C* → True")
        Console.WriteLine()

        ' ========== 二、MatchTexts 逻辑组合 ==========
        Console.WriteLine("--- 二、MatchTexts 逻辑组合 ---")
        Console.WriteLine()

        ' 测试8：OR 逻辑 logicMode=1
        Console.WriteLine("测试8：OR 逻辑（logicMode=1）")
        ' Passing an array instead of a string is expected to return an array holding one Boolean
        ' per element, in input order. Mode 1 with logic 1 splits the pattern at the comma into
        ' two terms, and an element is True when it equals either term.
        Dim orResult As Object = method.MatchTexts({"苹果", "香蕉", "西瓜"}, "苹果,香蕉", 1, 1, Nothing, Nothing, Nothing, ",", False)
        ' The TypeOf check stops CType from throwing on a non-array result. Such a result is
        ' counted as one failure through Fail instead.
        If TypeOf orResult Is Array Then
            Dim arr As Array = CType(orResult, Array)
            Dim a0 As Boolean = CBool(arr.GetValue(0))
            Dim a1 As Boolean = CBool(arr.GetValue(1))
            Dim a2 As Boolean = CBool(arr.GetValue(2))
            PassIf(a0 AndAlso a1 AndAlso Not a2, passCount, failCount, "苹果,香蕉 → [T,T,F]")
        Else
            Fail(passCount, failCount, "OR 返回非数组")
        End If
        Console.WriteLine()

        ' 测试9：自动逻辑 logicMode=3
        Console.WriteLine("测试9：自动逻辑（logicMode=3）")
        ' 苹果,香蕉;!西瓜 → (苹果 OR 香蕉) AND NOT(西瓜)
        PassIf(Not CBool(method.MatchTexts("西瓜", "苹果,香蕉;!西瓜", 2, 3, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "西瓜: (苹果 OR 香蕉) AND NOT 西瓜 → False")
        ' '苹果' satisfies the first group and does not contain '西瓜', so both AND groups hold.
        PassIf(CBool(method.MatchTexts("苹果", "苹果,香蕉;!西瓜", 2, 3, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "苹果: (苹果 OR 香蕉) AND NOT 西瓜 → True")
        Console.WriteLine()

        ' ========== 三、MatchTexts 函数表达式（mode=12）==========
        Console.WriteLine("--- 三、MatchTexts 函数表达式（mode=12）---")
        Console.WriteLine()

        ' 测试10：数值比较（快速路径1）
        Console.WriteLine("测试10：数值比较（快速路径1）")
        ' Mode 12 evaluates the pattern as an expression in which @@ stands for the current text,
        ' so '@@>100' with '150' becomes 150>100. The case mode and the other optional arguments
        ' stay Nothing.
        PassIf(CBool(method.MatchTexts("150", "@@>100", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "150>100 → True")
        PassIf(Not CBool(method.MatchTexts("50", "@@>100", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "50>100 → False")
        ' Comparing 100 with 100 under both >= and <= checks that each two-character operator
        ' includes equality.
        PassIf(CBool(method.MatchTexts("100", "@@>=100", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "100>=100 → True")
        PassIf(CBool(method.MatchTexts("100", "@@<=100", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "100<=100 → True")
        ' <> is checked both ways: 150 differs from 100 (True) and 100 does not (False).
        PassIf(CBool(method.MatchTexts("150", "@@<>100", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "150<>100 → True")
        PassIf(Not CBool(method.MatchTexts("100", "@@<>100", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "100<>100 → False")
        PassIf(CBool(method.MatchTexts("100", "@@=100", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "100=100 → True")
        Console.WriteLine()

        ' 测试11：字符串比较（快速路径1）
        Console.WriteLine("测试11：字符串比较（快速路径1）")
        ' A quoted right-hand side makes this a string comparison. The 'abc' case expects case to
        ' be ignored, unlike mode 1 with caseMode 1.
        PassIf(CBool(method.MatchTexts("ABC", "@@=""ABC""", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "ABC=""ABC"" → True")
        PassIf(CBool(method.MatchTexts("ABC", "@@=""abc""", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "ABC=""abc"" → True（不区分大小写）")
        PassIf(CBool(method.MatchTexts("ABC", "@@<>""XYZ""", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "ABC<>""XYZ"" → True")
        Console.WriteLine()

        ' 测试12：行号比较
        Console.WriteLine("测试12：行号比较（@# 替换）")
        ' @# stands for each element's row number. Since the expected result for @#>=2 is [F,T,T],
        ' the first element counts as row 1, so numbering starts at 1.
        Dim rowResult As Object = method.MatchTexts({"10", "20", "30"}, "@#>=2", 12, Nothing, Nothing, Nothing, Nothing, ",", False)
        If TypeOf rowResult Is Array Then
            Dim arr As Array = CType(rowResult, Array)
            PassIf(Not CBool(arr.GetValue(0)) AndAlso CBool(arr.GetValue(1)) AndAlso CBool(arr.GetValue(2)), passCount, failCount, "@#>=2 → [F,T,T]")
        Else
            Fail(passCount, failCount, "行号比较返回非数组")
        End If
        Console.WriteLine()

        ' 测试13：LEN 长度函数（快速路径2）
        Console.WriteLine("测试13：LEN 长度函数（快速路径2）")
        ' 'textww' has 6 characters. That length makes >5, >=6, =6 and <>0 hold while >10 and <=5
        ' fail, covering every comparison operator with LEN on the left.
        PassIf(CBool(method.MatchTexts("textww", "len(@@)>5", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "len(textww)>5 → 6>5 → True")
        PassIf(CBool(method.MatchTexts("textww", "LEN(@@)>=6", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "LEN(textww)>=6 → 6>=6 → True")
        PassIf(Not CBool(method.MatchTexts("textww", "LEN(@@)>10", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "LEN(textww)>10 → 6>10 → False")
        PassIf(CBool(method.MatchTexts("textww", "len(@@)<10", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "len(textww)<10 → 6<10 → True")
        PassIf(CBool(method.MatchTexts("textww", "len(@@)=6", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "len(textww)=6 → 6=6 → True")
        PassIf(CBool(method.MatchTexts("textww", "len(@@)<>0", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "len(textww)<>0 → 6<>0 → True")
        PassIf(Not CBool(method.MatchTexts("textww", "len(@@)<=5", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "len(textww)<=5 → 6<=5 → False")
        Console.WriteLine()

        ' 测试14：单参数函数（快速路径2）
        Console.WriteLine("测试14：单参数函数（快速路径2）")
        ' Single-argument functions receive @@ as their argument, and the result is then compared
        ' with the right-hand side, which is a quoted string or a number.
        PassIf(CBool(method.MatchTexts("hello", "UPPER(@@)=""HELLO""", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "UPPER(hello)=""HELLO"" → True")
        PassIf(CBool(method.MatchTexts("HELLO", "LOWER(@@)=""hello""", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "LOWER(HELLO)=""hello"" → True")
        PassIf(CBool(method.MatchTexts("123", "ISNUMBER(@@)", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "ISNUMBER(123) → True")
        PassIf(Not CBool(method.MatchTexts("abc", "ISNUMBER(@@)", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "ISNUMBER(abc) → False")
        ' ISEVEN and ISODD give Booleans that are compared with the literal false. 5 is odd, so
        ' ISEVEN gives false and the comparison is True; 4 works the same way for ISODD.
        PassIf(CBool(method.MatchTexts("5", "ISEVEN(@@)=false", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "ISEVEN(5)=false → True")
        PassIf(CBool(method.MatchTexts("4", "ISODD(@@)=false", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "ISODD(4)=false → True")
        PassIf(CBool(method.MatchTexts("-5", "ABS(@@)=5", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "ABS(-5)=5 → True")
        ' INT(3.7) is expected to equal 3, dropping the fraction.
        PassIf(CBool(method.MatchTexts("3.7", "INT(@@)=3", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "INT(3.7)=3 → True")
        Console.WriteLine()

        ' 测试15：多参数函数（快速路径2）
        Console.WriteLine("测试15：多参数函数（快速路径2）")
        ' Positions are 1-based, so MID('Hello',2,3) starts at 'e' and takes 'ell'. LEFT and RIGHT
        ' take 3 characters from their own ends.
        PassIf(CBool(method.MatchTexts("Hello", "LEFT(@@,3)=""Hel""", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "LEFT(Hello,3)=""Hel"" → True")
        PassIf(CBool(method.MatchTexts("Hello", "RIGHT(@@,3)=""llo""", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "RIGHT(Hello,3)=""llo"" → True")
        PassIf(CBool(method.MatchTexts("Hello", "MID(@@,2,3)=""ell""", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "MID(Hello,2,3)=""ell"" → True")
        PassIf(CBool(method.MatchTexts("Hello World", "INSTR(@@,""World"")>0", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "INSTR(Hello World,World)>0 → True")
        ' REPLACE must change every occurrence: 'abcabc' holds two, which gives 'XYZXYZ'.
        PassIf(CBool(method.MatchTexts("abcabc", "REPLACE(@@,""abc"",""XYZ"")=""XYZXYZ""", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "REPLACE(abcabc,abc,XYZ)=""XYZXYZ"" → True")
        ' Rounding 3.14159 to 2 places gives 3.14, which must then compare equal to the literal
        ' 3.14.
        PassIf(CBool(method.MatchTexts("3.14159", "ROUND(@@,2)=3.14", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "ROUND(3.14159,2)=3.14 → True")
        Console.WriteLine()

        ' 测试16：嵌套函数（慢速路径）
        Console.WriteLine("测试16：嵌套函数（慢速路径）")
        ' AND and OR take comparison expressions as arguments, each using @@ again. 'Hello' has
        ' length 5 > 3 and starts with 'H', so both arguments hold.
        PassIf(CBool(method.MatchTexts("Hello", "AND(LEN(@@)>3,LEFT(@@,1)=""H"")", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "AND(LEN(Hello)>3,LEFT(Hello,1)=""H"") → True")
        ' 'Hi' starts with 'H' but has length 2, so AND fails on its first argument alone.
        PassIf(Not CBool(method.MatchTexts("Hi", "AND(LEN(@@)>3,LEFT(@@,1)=""H"")", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "AND(LEN(Hi)>3,...) → False（长度不足）")
        PassIf(CBool(method.MatchTexts("Hi", "OR(LEN(@@)>5,LEFT(@@,1)=""H"")", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "OR(LEN(Hi)>5,LEFT(Hi,1)=""H"") → True")
        ' IF yields one of its two string branches, which is then compared. Here 5 > 3 picks
        ' 'big'; in the next case 2 > 3 is false and picks 'small'.
        PassIf(CBool(method.MatchTexts("5", "IF(@@>3,""big"",""small"")=""big""", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "IF(5>3,""big"",""small"")=""big"" → True")
        PassIf(CBool(method.MatchTexts("2", "IF(@@>3,""big"",""small"")=""small""", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "IF(2>3,...)=""small"" → True")
        Console.WriteLine()

        ' 测试17：函数名大小写混合
        Console.WriteLine("测试17：函数名大小写混合")
        ' Three spellings of the same function name must all resolve, so function lookup is
        ' expected to ignore case.
        PassIf(CBool(method.MatchTexts("textww", "Len(@@)>5", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "Len(textww)>5 → True")
        PassIf(CBool(method.MatchTexts("textww", "LEN(@@)>5", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "LEN(textww)>5 → True")
        PassIf(CBool(method.MatchTexts("textww", "len(@@)>5", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "len(textww)>5 → True")
        Console.WriteLine()

        ' 测试18：数组批量函数表达式
        Console.WriteLine("测试18：数组批量函数表达式")
        ' This is the batch form of mode 12. The lengths 1, 4 and 8 checked against >3 give
        ' [F,T,T].
        Dim batchRes = method.MatchTexts({"a", "abcd", "abcdefgh"}, "LEN(@@)>3", 12, Nothing, Nothing, Nothing, Nothing, ",", False)
        If TypeOf batchRes Is Array Then
            Dim arr As Array = CType(batchRes, Array)
            PassIf(Not CBool(arr.GetValue(0)) AndAlso CBool(arr.GetValue(1)) AndAlso CBool(arr.GetValue(2)), passCount, failCount, "LEN>3 → [F,T,T]")
        Else
            Fail(passCount, failCount, "批量返回非数组")
        End If
        Console.WriteLine()

        ' 测试19：边界情况
        Console.WriteLine("测试19：边界情况")
        ' Each edge case expects a False result: an empty text has length 0, 'abc' is not numeric
        ' but is compared with a number, and the last case uses a function name the evaluator does
        ' not know.
        PassIf(Not CBool(method.MatchTexts("", "LEN(@@)>5", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "空文本 LEN>5 → False")
        PassIf(CBool(method.MatchTexts("123456", "LEN(@@)=6", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "6字符 LEN=6 → True")
        PassIf(Not CBool(method.MatchTexts("abc", "@@>100", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "非数字 @@>100 → False")
        PassIf(Not CBool(method.MatchTexts("abc", "unknownfunc(@@)>5", 12, Nothing, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "未知函数 → False")
        Console.WriteLine()

        ' ========== 四、MyEvaluate 直接调用 ==========
        Console.WriteLine("--- 四、MyEvaluate 直接调用 ---")
        Console.WriteLine()

        ' 测试20：基本判断式
        Console.WriteLine("测试20：基本判断式")
        ' MyEvaluate takes the expression, the value for @@ and the value for @#, and returns a
        ' string. Comparisons come back as lowercase 'true' or 'false', so these checks compare
        ' text, not Booleans.
        PassIf(method.MyEvaluate("5>3", "", "") = "true", passCount, failCount, "5>3 → true")
        PassIf(method.MyEvaluate("5<3", "", "") = "false", passCount, failCount, "5<3 → false")
        PassIf(method.MyEvaluate("5=5", "", "") = "true", passCount, failCount, "5=5 → true")
        PassIf(method.MyEvaluate("5<>3", "", "") = "true", passCount, failCount, "5<>3 → true")
        PassIf(method.MyEvaluate("5>=5", "", "") = "true", passCount, failCount, "5>=5 → true")
        PassIf(method.MyEvaluate("5<=5", "", "") = "true", passCount, failCount, "5<=5 → true")
        Console.WriteLine()

        ' 测试21：变量替换
        Console.WriteLine("测试21：变量替换（@@/@#）")
        ' The same expression gets different @@ values: 10>5 is true and 3>5 is false.
        PassIf(method.MyEvaluate("@@>5", "10", "") = "true", passCount, failCount, "@@>5, param1=10 → true")
        PassIf(method.MyEvaluate("@@>5", "3", "") = "false", passCount, failCount, "@@>5, param1=3 → false")
        ' The third argument fills @#, and with '3' the test 3>=2 holds.
        PassIf(method.MyEvaluate("@#>=2", "", "3") = "true", passCount, failCount, "@#>=2, param2=3 → true")
        Console.WriteLine()

        ' 测试22：函数调用
        Console.WriteLine("测试22：函数调用")
        ' Functions and @@ combine as in mode 12. 'abcdef' has 6 characters, so 6>5 holds.
        PassIf(method.MyEvaluate("LEN(@@)>5", "abcdef", "") = "true", passCount, failCount, "LEN(abcdef)>5 → true")
        PassIf(method.MyEvaluate("UPPER(@@)=""HELLO""", "hello", "") = "true", passCount, failCount, "UPPER(hello)=""HELLO"" → true")
        PassIf(method.MyEvaluate("LEFT(@@,3)=""abc""", "abcdef", "") = "true", passCount, failCount, "LEFT(abcdef,3)=""abc"" → true")
        Console.WriteLine()

        ' 测试23：四则运算
        Console.WriteLine("测试23：四则运算")
        ' The arithmetic on the left must be worked out before the = comparison, and 12/4 must
        ' equal exactly 3.
        PassIf(method.MyEvaluate("5+3=8", "", "") = "true", passCount, failCount, "5+3=8 → true")
        PassIf(method.MyEvaluate("10-3=7", "", "") = "true", passCount, failCount, "10-3=7 → true")
        PassIf(method.MyEvaluate("3*4=12", "", "") = "true", passCount, failCount, "3*4=12 → true")
        PassIf(method.MyEvaluate("12/4=3", "", "") = "true", passCount, failCount, "12/4=3 → true")
        Console.WriteLine()

        ' 测试24：SUM/MINUS/PRODUCT 函数
        Console.WriteLine("测试24：SUM/MINUS/PRODUCT 函数")
        ' SUM and PRODUCT take any number of arguments: 1+2+3 = 6 and 2*3*4 = 24. MINUS(10,3)
        ' gives 7.
        PassIf(method.MyEvaluate("SUM(1,2,3)=6", "", "") = "true", passCount, failCount, "SUM(1,2,3)=6 → true")
        PassIf(method.MyEvaluate("MINUS(10,3)=7", "", "") = "true", passCount, failCount, "MINUS(10,3)=7 → true")
        PassIf(method.MyEvaluate("PRODUCT(2,3,4)=24", "", "") = "true", passCount, failCount, "PRODUCT(2,3,4)=24 → true")
        Console.WriteLine()

        ' 测试25：字符串函数
        Console.WriteLine("测试25：字符串函数")
        ' String literals are passed straight into the functions, and both parameter values are
        ' left empty.
        PassIf(method.MyEvaluate("LEFT(""Hello"",3)=""Hel""", "", "") = "true", passCount, failCount, "LEFT(""Hello"",3)=""Hel"" → true")
        PassIf(method.MyEvaluate("RIGHT(""Hello"",3)=""llo""", "", "") = "true", passCount, failCount, "RIGHT(""Hello"",3)=""llo"" → true")
        PassIf(method.MyEvaluate("MID(""Hello"",2,3)=""ell""", "", "") = "true", passCount, failCount, "MID(""Hello"",2,3)=""ell"" → true")
        PassIf(method.MyEvaluate("INSTR(""Hello World"",""World"")>0", "", "") = "true", passCount, failCount, "INSTR(Hello World,World)>0 → true")
        PassIf(method.MyEvaluate("REPLACE(""abcabc"",""abc"",""XYZ"")=""XYZXYZ""", "", "") = "true", passCount, failCount, "REPLACE → true")
        Console.WriteLine()

        ' 测试26：嵌套函数
        Console.WriteLine("测试26：嵌套函数")
        PassIf(method.MyEvaluate("AND(LEN(@@)>3,LEFT(@@,1)=""a"")", "abcdef", "") = "true", passCount, failCount, "AND(LEN(abcdef)>3,LEFT=a) → true")
        PassIf(method.MyEvaluate("OR(LEN(@@)>10,LEFT(@@,1)=""a"")", "abc", "") = "true", passCount, failCount, "OR(LEN>10,LEFT=a) → true")
        ' IF returns its chosen branch as the result string, so the expected value is 'big' or
        ' 'small' rather than 'true'.
        PassIf(method.MyEvaluate("IF(@@>5,""big"",""small"")", "10", "") = "big", passCount, failCount, "IF(10>5,...) → big")
        PassIf(method.MyEvaluate("IF(@@>5,""big"",""small"")", "3", "") = "small", passCount, failCount, "IF(3>5,...) → small")
        Console.WriteLine()

        ' 测试27：缓存验证
        Console.WriteLine("测试27：缓存验证")
        ' Both inputs have six characters, so both evaluations of the identical expression are
        ' expected to return 'true'.
        Dim r1 = method.MyEvaluate("LEN(@@)>5", "abcdef", "")
        Dim r2 = method.MyEvaluate("LEN(@@)>5", "xyzxyz", "")
        PassIf(r1 = "true" AndAlso r2 = "true", passCount, failCount, "同表达式不同参数 → 正确求值")
        Console.WriteLine()

        ' ========== 五、性能基准 ==========
        Console.WriteLine("--- 五、性能基准 ---")
        Console.WriteLine()

        ' One Stopwatch serves every timing. Restart zeroes and starts it, so each measurement
        ' covers only its own loop.
        Dim sw As New System.Diagnostics.Stopwatch()

        ' 测试28：SimpleEval 快速路径性能
        Console.WriteLine("测试28：SimpleEval 快速路径性能（10000次）")
        ' Each loop discards its results and only the elapsed milliseconds are checked. These
        ' checks can pass or fail with machine speed and load.
        sw.Restart()
        For i As Integer = 1 To 10000
            method.MatchTexts("textww", "LEN(@@)>5", 12, Nothing, Nothing, Nothing, Nothing, ",", False)
        Next i
        sw.Stop()
        Console.WriteLine(String.Format("  快速路径 LEN(@@)>5 × 10000: {0}ms", sw.ElapsedMilliseconds))
        ' The limits differ by section: 200 ms for 10000 LEN calls, 100 ms for 10000 numeric
        ' comparisons, 500 ms for 1000 nested calls, 200 ms for 1000 direct MyEvaluate calls, and
        ' 50 ms for 10000 repeats of one constant expression.
        PassIf(sw.ElapsedMilliseconds < 200, passCount, failCount, "快速路径 < 200ms")
        Console.WriteLine()

        ' 测试29：SimpleEval 数值比较性能
        Console.WriteLine("测试29：SimpleEval 数值比较性能（10000次）")
        sw.Restart()
        For i As Integer = 1 To 10000
            method.MatchTexts("150", "@@>100", 12, Nothing, Nothing, Nothing, Nothing, ",", False)
        Next i
        sw.Stop()
        Console.WriteLine(String.Format("  数值比较 @@>100 × 10000: {0}ms", sw.ElapsedMilliseconds))
        PassIf(sw.ElapsedMilliseconds < 100, passCount, failCount, "数值比较 < 100ms")
        Console.WriteLine()

        ' 测试30：MyEvaluate 嵌套函数性能
        Console.WriteLine("测试30：MyEvaluate 嵌套函数性能（1000次）")
        sw.Restart()
        For i As Integer = 1 To 1000
            ' The nested AND expression gets a tenth of the iterations and a larger limit than the
            ' single comparisons above.
            method.MatchTexts("Hello", "AND(LEN(@@)>3,LEFT(@@,1)=""H"")", 12, Nothing, Nothing, Nothing, Nothing, ",", False)
        Next i
        sw.Stop()
        Console.WriteLine(String.Format("  嵌套 AND(LEN,LEFT) × 1000: {0}ms", sw.ElapsedMilliseconds))
        PassIf(sw.ElapsedMilliseconds < 500, passCount, failCount, "嵌套函数 < 500ms")
        Console.WriteLine()

        ' 测试31：MyEvaluate 直接调用性能
        Console.WriteLine("测试31：MyEvaluate 直接调用性能（1000次）")
        sw.Restart()
        For i As Integer = 1 To 1000
            method.MyEvaluate("LEN(@@)>5", "abcdef", "")
        Next i
        sw.Stop()
        Console.WriteLine(String.Format("  MyEvaluate LEN(@@)>5 × 1000: {0}ms", sw.ElapsedMilliseconds))
        PassIf(sw.ElapsedMilliseconds < 200, passCount, failCount, "MyEvaluate < 200ms")
        Console.WriteLine()

        ' 测试32：缓存命中性能
        Console.WriteLine("测试32：缓存命中性能（10000次同表达式）")
        sw.Restart()
        For i As Integer = 1 To 10000
            ' The same constant expression with empty parameters is evaluated 10000 times. That
            ' repeated-expression case is what the section label calls a cache hit.
            method.MyEvaluate("5>3", "", "")
        Next i
        sw.Stop()
        Console.WriteLine(String.Format("  缓存命中 5>3 × 10000: {0}ms", sw.ElapsedMilliseconds))
        PassIf(sw.ElapsedMilliseconds < 50, passCount, failCount, "缓存命中 < 50ms")
        Console.WriteLine()

        ' ========== 六、ExtractString 字符串提取 ==========
        Console.WriteLine("--- 六、ExtractString 字符串提取 ---")
        Console.WriteLine()

        ' 测试33：基础取标志前/后 mode=1,2
        Console.WriteLine("测试33：取标志前/后（mode=1,2）")
        ' ExtractString takes the text, the marker or markers, a count or position string, a mode
        ' string, and a flag that returns the original value when the result is empty. Mode '1'
        ' returns the part before the marker and '2' the part after it. A trailing digit 1, as in
        ' '11' and '21', keeps the marker in the result.
        PassIf(method.ExtractString("Hello,World", ",", "1", "1", False) = "Hello", passCount, failCount, "取逗号前 → Hello")
        PassIf(method.ExtractString("Hello,World", ",", "1", "2", False) = "World", passCount, failCount, "取逗号后 → World")
        PassIf(method.ExtractString("Hello,World", ",", "1", "11", False) = "Hello,", passCount, failCount, "取标志前带标志 → Hello,")
        PassIf(method.ExtractString("Hello,World", ",", "1", "21", False) = ",World", passCount, failCount, "取标志后带标志 → ,World")
        Console.WriteLine()

        ' 测试34：尾标
        Console.WriteLine("测试34：尾标（mode=12,22）")
        ' A second digit of 2 uses the last marker instead of the first. In 'a,b,c,d' the last
        ' comma splits off 'a,b,c' before it and 'd' after it.
        PassIf(method.ExtractString("a,b,c,d", ",", "1", "12", False) = "a,b,c", passCount, failCount, "取尾标前 → a,b,c")
        PassIf(method.ExtractString("a,b,c,d", ",", "1", "22", False) = "d", passCount, failCount, "取尾标后 → d")
        Console.WriteLine()

        ' 测试35：字符数前/后/切片 mode=5,6,51
        Console.WriteLine("测试35：字符数前/后/切片（mode=5,6,51）")
        ' Character-count modes take the count in the third argument, and the checks pass '|^|' as
        ' the marker. Mode 5 keeps the first 3 characters and mode 6 the last 3.
        PassIf(method.ExtractString("ABCDEF", "|^|", "3", "5", False) = "ABC", passCount, failCount, "前3字符 → ABC")
        PassIf(method.ExtractString("ABCDEF", "|^|", "3", "6", False) = "DEF", passCount, failCount, "后3字符 → DEF")
        ' Mode 51 slices by inclusive 1-based positions, so '2,5' in 'ABCDEF' covers B through E.
        ' A single position returns one character.
        PassIf(method.ExtractString("ABCDEF", "|^|", "2,5", "51", False) = "BCDE", passCount, failCount, "切片2-5 → BCDE")
        PassIf(method.ExtractString("ABCDEF", "|^|", "3", "51", False) = "C", passCount, failCount, "切片第3位 → C")
        Console.WriteLine()

        ' 测试36：消首尾 mode=3,4
        Console.WriteLine("测试36：消首尾（mode=3,4）")
        ' Modes 3 and 4 first drop a marker at each end, turning ',a,b,c,' into 'a,b,c'. Mode 3
        ' then takes the part before the first comma ('a') and mode 4 the part after it ('b,c').
        PassIf(method.ExtractString(",a,b,c,", ",", "1", "3", False) = "a", passCount, failCount, "消首尾取标志前 → a")
        PassIf(method.ExtractString(",a,b,c,", ",", "1", "4", False) = "b,c", passCount, failCount, "消首尾取标志后 → b,c")
        Console.WriteLine()

        ' 测试37：前后各去 mode=7
        Console.WriteLine("测试37：前后各去（mode=7）")
        ' Mode 7 removes the count from both ends. 9 characters minus 2 and 2 leaves 'Hello', and
        ' 'ABC' minus 1 and 1 leaves 'B'.
        PassIf(method.ExtractString("xxHelloxx", "|^|", "2", "7", False) = "Hello", passCount, failCount, "前后各去2 → Hello")
        PassIf(method.ExtractString("ABC", "|^|", "1", "7", False) = "B", passCount, failCount, "前后各去1 → B")
        Console.WriteLine()

        ' 测试38：正则提取 mode=8,80,81-84
        Console.WriteLine("测试38：正则提取（mode=8,80,81-84）")
        ' Modes 8 and 80 treat the marker as a regular expression and return the matched text,
        ' here the first run of digits. Mode 83 expects the text after the ':' match.
        PassIf(method.ExtractString("价格123元", "\d+", "1", "8", False) = "123", passCount, failCount, "正则提取数字 → 123")
        PassIf(method.ExtractString("abc123def", "\d+", "1", "80", False) = "123", passCount, failCount, "正则首个匹配 → 123")
        PassIf(method.ExtractString("name:John", ":", "1", "83", False) = "John", passCount, failCount, "正则标志后 → John")
        Console.WriteLine()

        ' 测试39：多轮提取
        Console.WriteLine("测试39：多轮提取")
        ' This single round splits 'Name: John, Age: 30' at the first ':' and keeps 'Name'.
        PassIf(method.ExtractString("Name: John, Age: 30", ":", "1", "1", False) = "Name", passCount, failCount, "单轮冒号前 → Name")
        ' In several rounds, markers are separated by line feeds and modes by commas, paired in
        ' order. Round one takes the part before ',' ('key=val'), and round two the part after '='
        ' ('val').
        PassIf(method.ExtractString("key=val,next", "," & vbLf & "=", "1", "1,2", False) = "val", passCount, failCount, "多轮: 逗号前→等号后 → val")
        Console.WriteLine()

        ' 测试40：为空返原值
        Console.WriteLine("测试40：为空返原值")
        ' When the marker is absent, both flag values expect the whole text back.
        PassIf(method.ExtractString("Hello", "XYZ", "1", "1", False) = "Hello", passCount, failCount, "无标志→原文（False）")
        PassIf(method.ExtractString("Hello", "XYZ", "1", "1", True) = "Hello", passCount, failCount, "无标志→原文（True）")
        ' Removing 5 characters from each end of a 2-character text leaves nothing. With the flag
        ' False the result is empty; with True the original 'AB' comes back.
        PassIf(method.ExtractString("AB", "|^|", "5", "7", False) = "", passCount, failCount, "前后各去5→空（False）")
        PassIf(method.ExtractString("AB", "|^|", "5", "7", True) = "AB", passCount, failCount, "前后各去5→原值（True）")
        Console.WriteLine()

        ' 测试41：多标志
        Console.WriteLine("测试41：多标志（逗号分隔）")
        ' Both expectations split 'a:b;c,d' at ':', the first listed character to occur, leaving
        ' 'a' before it and 'b;c,d' after it.
        PassIf(method.ExtractString("a:b;c,d", ":,;", "1", "1", False) = "a", passCount, failCount, "多标志取前 → a")
        PassIf(method.ExtractString("a:b;c,d", ":,;", "1", "2", False) = "b;c,d", passCount, failCount, "多标志取后 → b;c,d")
        Console.WriteLine()

        ' 测试42：链式调用
        Console.WriteLine("测试42：链式调用")
        ' Nesting two single-round calls must give the same 'val' as the two-round call above.
        Dim chainResult = method.ExtractString(method.ExtractString("key=val,next", ",", "1", "1", False), "=", "1", "2", False)
        PassIf(chainResult = "val", passCount, failCount, "链式：取逗号前→取等号后 → val")
        Console.WriteLine()

        ' ========== 七、ExtractList 列表提取 ==========
        Console.WriteLine("--- 七、ExtractList 列表提取 ---")
        Console.WriteLine()

        ' 测试43：基础列表提取
        Console.WriteLine("测试43：基础列表提取")
        ' ListCOM is filled with Add and indexed from 0 in the checks. ExtractList applies the
        ' ExtractString arguments to each entry and is expected to return a list of the same
        ' length.
        Dim listInput As New ListCOM.ListCOM
        listInput.Add("苹果,红")
        listInput.Add("香蕉,黄")
        listInput.Add("葡萄,紫")
        Dim extractedList = method.ExtractList(listInput, ",", "1", "1", False)
        PassIf(extractedList.Count = 3, passCount, failCount, "列表3项")
        PassIf(CStr(extractedList(0)) = "苹果", passCount, failCount, "第1项取逗号前 → 苹果")
        PassIf(CStr(extractedList(1)) = "香蕉", passCount, failCount, "第2项取逗号前 → 香蕉")
        PassIf(CStr(extractedList(2)) = "葡萄", passCount, failCount, "第3项取逗号前 → 葡萄")
        Console.WriteLine()

        ' 测试44：列表取标志后
        Console.WriteLine("测试44：列表取标志后")
        ' The same input list is reused, so this check relies on the first ExtractList call
        ' leaving the entries of listInput unchanged.
        extractedList = method.ExtractList(listInput, ",", "1", "2", False)
        PassIf(CStr(extractedList(0)) = "红", passCount, failCount, "第1项取逗号后 → 红")
        PassIf(CStr(extractedList(2)) = "紫", passCount, failCount, "第3项取逗号后 → 紫")
        Console.WriteLine()

        ' 测试45：列表字符数前
        Console.WriteLine("测试45：列表字符数前")
        Dim listInput2 As New ListCOM.ListCOM
        listInput2.Add("12345")
        listInput2.Add("67890")
        ' Character-count mode 5 with a count of 3 is applied to each entry separately.
        Dim extractedList2 = method.ExtractList(listInput2, "|^|", "3", "5", False)
        PassIf(CStr(extractedList2(0)) = "123", passCount, failCount, "第1项前3 → 123")
        PassIf(CStr(extractedList2(1)) = "678", passCount, failCount, "第2项前3 → 678")
        Console.WriteLine()

        ' 测试46：列表为空返原值
        Console.WriteLine("测试46：列表为空返原值")
        Dim listInput3 As New ListCOM.ListCOM
        listInput3.Add("Hello")
        listInput3.Add("World,Test")
        ' With the flag True, an entry without a comma stays as it is, while an entry with one
        ' yields the part after the comma.
        Dim extractedList3 = method.ExtractList(listInput3, ",", "1", "2", True)
        PassIf(CStr(extractedList3(0)) = "Hello", passCount, failCount, "无逗号→原值（True）")
        PassIf(CStr(extractedList3(1)) = "Test", passCount, failCount, "有逗号→取后 → Test")
        Console.WriteLine()

        ' 测试47：空列表
        Console.WriteLine("测试47：空列表")
        Dim emptyList As New ListCOM.ListCOM
        ' Count is read directly from the result, so an empty input must give an empty list, not
        ' Nothing.
        Dim emptyResult = method.ExtractList(emptyList, ",", "1", "1", False)
        PassIf(emptyResult.Count = 0, passCount, failCount, "空列表→空列表")
        Console.WriteLine()

        ' 测试48：列表多轮提取
        Console.WriteLine("测试48：列表多轮提取")
        Dim listInput4 As New ListCOM.ListCOM
        listInput4.Add("a=1,b=2")
        listInput4.Add("c=3,d=4")
        ' Each entry goes through both rounds: 'a=1,b=2' becomes 'a=1' before the comma, then '1'
        ' after '='.
        Dim extractedList4 = method.ExtractList(listInput4, "," & vbLf & "=", "1", "1,2", False)
        PassIf(extractedList4.Count = 2, passCount, failCount, "多轮2项")
        PassIf(CStr(extractedList4(0)) = "1", passCount, failCount, "第1项多轮→1")
        PassIf(CStr(extractedList4(1)) = "3", passCount, failCount, "第2项多轮→3")
        Console.WriteLine()

        ' ========== 八、! 取反 & \! 转义前缀 ==========
        Console.WriteLine("测试49：! 取反和 \! 转义前缀")

        ' 8a: 模糊匹配 mode=2 + logic=1 (OR)
        Console.WriteLine("  -- mode=2 模糊 + OR --")
        ' A leading ! negates a term, and logic mode 1 joins the terms with OR. 'admin user'
        ' matches the first term. 'test user' fails both terms, since it lacks admin and contains
        ' test.
        PassIf(CBool(method.MatchTexts("admin user", "admin,!test", 2, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "OR: 含admin 或 不含test → True")
        PassIf(Not CBool(method.MatchTexts("test user", "admin,!test", 2, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "OR: 不含admin 且 含test → False")
        ' Neither word appears, so 'admin' fails but '!test' is True, and OR gives True.
        PassIf(CBool(method.MatchTexts("hello world", "admin,!test", 2, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "OR: 不含admin 但 不含test → True(!test=True)")

        ' 8b: 模糊匹配 mode=2 + logic=2 (AND)
        Console.WriteLine("  -- mode=2 模糊 + AND --")
        ' Logic mode 2 requires every term to hold. 'admin test' fails on '!test', and 'hello
        ' world' fails on 'admin'.
        PassIf(CBool(method.MatchTexts("admin user", "admin,!test", 2, 2, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "AND: 含admin 且 不含test → True")
        PassIf(Not CBool(method.MatchTexts("admin test", "admin,!test", 2, 2, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "AND: 含admin 但 含test → False")
        PassIf(Not CBool(method.MatchTexts("hello world", "admin,!test", 2, 2, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "AND: 不含admin → False")

        ' 8c: 模糊匹配 mode=2 + logic=3 (自动)
        Console.WriteLine("  -- mode=2 模糊 + 自动模式 --")
        ' In automatic mode ';' joins groups with AND, so 'admin;!test' behaves like the AND case
        ' above.
        PassIf(CBool(method.MatchTexts("admin user", "admin;!test", 2, 3, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "自动: 含admin 且 不含test → True")
        PassIf(Not CBool(method.MatchTexts("admin test", "admin;!test", 2, 3, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "自动: 含admin 但 含test → False")

        ' 8d: mode=1 精确 + logic=3 自动（1,3 不能变成 13 关键字）
        Console.WriteLine("  -- mode=1 精确 + 自动模式（1,3 不能变成 13）--")
        ' The comma must stay a boundary between the two terms. Under exact matching, '13' is
        ' neither '1' nor '3'.
        PassIf(CBool(method.MatchTexts("1", "1,3", 1, 3, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "自动精确: 1 等于 1或3 → True")
        PassIf(CBool(method.MatchTexts("3", "1,3", 1, 3, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "自动精确: 3 等于 1或3 → True")
        PassIf(Not CBool(method.MatchTexts("13", "1,3", 1, 3, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "自动精确: 13 不等于 1或3 → False")
        PassIf(Not CBool(method.MatchTexts("2", "1,3", 1, 3, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "自动精确: 2 不等于 1或3 → False")

        ' 8e: mode=8 StartsWith + !
        Console.WriteLine("  -- mode=8 StartsWith + ! --")
        ' Negation applies after the mode's own test. Mode 8 finds that 'Hello' starts with 'Hel',
        ' and ! turns that True into False.
        PassIf(Not CBool(method.MatchTexts("Hello", "!Hel", 8, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "OR: 以Hel开头→!Hel=False → False")
        PassIf(CBool(method.MatchTexts("World", "!Hel", 8, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "OR: 不以Hel开头→!Hel=True → True")

        ' 8f: mode=1 精确 + !
        Console.WriteLine("  -- mode=1 精确 + ! --")
        PassIf(Not CBool(method.MatchTexts("ABC", "!ABC", 1, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "OR: 等于ABC→!ABC=False → False")
        PassIf(CBool(method.MatchTexts("XYZ", "!ABC", 1, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "OR: 不等于ABC→!ABC=True → True")

        ' 8g: mode=9 EndsWith + !
        Console.WriteLine("  -- mode=9 EndsWith + ! --")
        ' This is the same negation with a suffix test: 'test.txt' ends with '.txt', so the
        ' negated term is False.
        PassIf(Not CBool(method.MatchTexts("test.txt", "!.txt", 9, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "OR: 以.txt结尾→!.txt=False → False")
        PassIf(CBool(method.MatchTexts("test.csv", "!.txt", 9, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "OR: 不以.txt结尾→!.txt=True → True")

        ' 8h: mode=15 Like + !
        Console.WriteLine("  -- mode=15 Like + ! --")
        ' With Like, the pattern 'H*llo' matches 'Hello', so the negated term yields False.
        PassIf(Not CBool(method.MatchTexts("Hello", "!H*llo", 15, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "OR: H*llo匹配→取反=False → False")
        PassIf(CBool(method.MatchTexts("World", "!H*llo", 15, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "OR: H*llo不匹配→取反=True → True")

        ' 8i: \! 转义前缀 - 模糊匹配
        Console.WriteLine("  -- \\! 转义（字面叹号）--")
        ' A backslash before ! makes it a literal character rather than a negation, so the term is
        ' the text '!important', searched for by containment.
        PassIf(CBool(method.MatchTexts("!important", "\!important", 2, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "\!important → 字面匹配 !important → True")
        PassIf(Not CBool(method.MatchTexts("important", "\!important", 2, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "\!important → 不匹配 important → False")
        ' Because this is containment, the literal '!World' may sit in the middle of the text.
        PassIf(CBool(method.MatchTexts("Hello!World", "\!World", 2, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "\!World → 字面匹配 !World → True")

        ' 8j: \! 与 ! 混合使用
        Console.WriteLine("  -- \\! 与 ! 混合 --")
        ' Escaped and negated terms share one pattern here: '!note text' contains the literal
        ' '!note' and also lacks 'warn'.
        PassIf(CBool(method.MatchTexts("!note text", "\!note,!warn", 2, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "OR: \!note匹配 或 不含warn → True")
        PassIf(CBool(method.MatchTexts("!note warn", "\!note,!warn", 2, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "OR: \!note匹配(OR短路) → True")
        ' 'note warn' lacks the literal '!note' and contains 'warn', so both OR terms are False.
        PassIf(Not CBool(method.MatchTexts("note warn", "\!note,!warn", 2, 1, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "OR: \!note不匹配 且 含warn→!warn=False → False")
        ' Two negated terms under AND: neither 'test' nor 'warn' occurs, so both terms are True.
        PassIf(CBool(method.MatchTexts("normal text", "!test,!warn", 2, 2, Nothing, Nothing, Nothing, ",", False)), passCount, failCount, "AND: 不含test 且 不含warn → True")

        Console.WriteLine()
        Console.WriteLine("============================================")
        ' The summary reads the counters after every check, including the timing ones, has run.
        Console.WriteLine(String.Format("测试完成：{0} 项通过，{1} 项失败", passCount, failCount))
        If failCount = 0 Then
            Console.WriteLine("★ 全部通过！")
        Else
            Console.WriteLine(String.Format("!! {0} 项失败，请检查上方 [FAIL] 标记", failCount))
        End If
        Console.WriteLine("============================================")

        ' Waits for Enter so that a console window opened for the run stays visible with the
        ' results.
        Console.ReadLine()
    End Sub

    ''' <summary>
    ''' Records one check by printing the label with [PASS] or [FAIL] and incrementing the matching
    ''' counter. ByRef is what lets the increments reach Main's variables; a ByVal Integer would
    ''' only change a local copy.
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

    ''' <summary>
    ''' Counts an unconditional failure when a returned value cannot be inspected as expected.
    ''' passCount is accepted but left unchanged.
    ''' </summary>
    Private Sub Fail(ByRef passCount As Integer, ByRef failCount As Integer, label As String)
        Console.WriteLine($"  [FAIL] {label}")
        failCount += 1
    End Sub

End Module
End Namespace
