' Runs a console self-check of the RegexCOM wrapper. Main builds instances, calls each public
' method with fixed inputs, and passes each expected-versus-actual condition to PassIf, which
' prints a PASS or FAIL line and increments one of two counters that Main owns and passes by
' reference. The tests run in one fixed order and several of them share state: r1 is recompiled
' between sections and then reused for RegexOp calls, and some cases depend on an earlier Compile,
' GetPatt or RegexOp call leaving a stored regex that a later call with an empty pattern argument
' reuses. When a result has the wrong shape, Fail records a single failure in place of the element
' checks that would index into it. At the end the totals are printed and the run waits for Enter.
Namespace TestMode
Public Module TestRegexData

    ''' <summary>
    ''' Each check asserts on its own, but instances are reused across checks, so moving a section
    ''' can change results wherever a later call relies on a regex stored by an earlier one.
    ''' </summary>
    Sub Main()
        ' These counters are changed only through PassIf and Fail, which take them ByRef. The
        ' final summary reports their sum as the number of checks run.
        Dim passCount As Integer = 0
        Dim failCount As Integer = 0

        ' ============================================================
        ' 基础功能测试（Compile / Match / Options / Group / Values / Escape / UnEscape / IsValid / 分组匹配 / 环视）
        ' ============================================================

        Console.WriteLine("========== RegexCOM 全面功能测试 ==========")
        Console.WriteLine()

        ' ---- 测试1：Compile + IsMatch ----
        Console.WriteLine("--- 测试1：Compile + IsMatch ----")
        ' r1 is the shared instance for most of the file. It is compiled here, recompiled in tests
        ' 4 and 11, and reused with explicit patterns in the RegexOp and batch sections. The
        ' eighth Compile argument is the keyword flag that test 20 sets to True. Here it is False,
        ' so the pattern is taken as plain .NET syntax.
        Dim r1 As New RegexCOM.RegexCOM()
        r1.Compile("\d+", True, True, True, False, False, False, False)
        ' An empty pattern argument makes IsMatch fall back to the regex compiled on the instance.
        ' abc123 contains a digit run and abc contains none, which gives the two expected results.
        PassIf(r1.IsMatch("abc123", "", False), passCount, failCount, "IsMatch abc123=True")
        PassIf(Not r1.IsMatch("abc", "", False), passCount, failCount, "IsMatch abc=False")
        Console.WriteLine()

        ' ---- 测试2：Compile + Options + IsMatch(忽略大小写) ----
        Console.WriteLine("--- 测试2：Compile 忽略大小写 ----")
        Dim r2 As New RegexCOM.RegexCOM()
        ' This uses the same flag set as r1. The check expects uppercase input to match the
        ' lowercase pattern, so this flag combination is expected to enable case-insensitive
        ' matching.
        r2.Compile("hello", True, True, True, False, False, False, False)
        PassIf(r2.IsMatch("HELLO world", "", False), passCount, failCount, "忽略大小写=True")
        Console.WriteLine()

        ' ---- 测试3：Match ----
        Console.WriteLine("--- 测试3：Match ----")
        ' Here the pattern is passed explicitly instead of left empty. The first digit run in
        ' abc123def456 is 123, so the later run 456 must not be returned.
        Dim r3 As String = r1.Match("abc123def456", "\d+", False)
        PassIf(r3 = "123", passCount, failCount, "Match='123'")
        Console.WriteLine()

        ' ---- 测试4：MatchCount ----
        Console.WriteLine("--- 测试4：MatchCount ----")
        ' r1 is recompiled to the same pattern so that the empty-pattern calls below see a known
        ' regex, whatever the explicit-pattern Match call above left stored.
        r1.Compile("\d+", True, True, True, False, False, False, False)
        ' a1b2c3 holds three separate single-digit runs, so \d+ yields three matches rather than
        ' one.
        Dim cnt As Integer = r1.MatchCount("a1b2c3", "", False)
        PassIf(cnt = 3, passCount, failCount, "MatchCount=3")
        Console.WriteLine()

        ' ---- 测试5：Matches ----
        Console.WriteLine("--- 测试5：Matches ----")
        ' Matches returns an Object array. Count() here is the LINQ extension over that array and
        ' equals its Length.
        Dim r5() As Object = r1.Matches("a1b2c3", "", False)
        PassIf(r5.Count() = 3, passCount, failCount, "Matches 3个")
        Console.WriteLine()

        ' ---- 测试6：Replace ----
        Console.WriteLine("--- 测试6：Replace ----")
        ' The argument order is input, replacement, pattern, then keyword flag. Every digit run is
        ' replaced, so a1b2c3 becomes aXbXcX.
        Dim r6 As String = r1.Replace("a1b2c3", "X", "", False)
        PassIf(r6 = "aXbXcX", passCount, failCount, "Replace='aXbXcX'")
        Console.WriteLine()

        ' ---- 测试7：Group(分组) ----
        Console.WriteLine("--- 测试7：Group ----")
        Dim r7 As New RegexCOM.RegexCOM()
        ' The pattern has two capture groups: group 1 is the digit run before the hyphen and group
        ' 2 is the word-character run after it.
        r7.Compile("(\d+)-(\w+)", True, True, True, False, False, False, False)
        ' The second argument is the group index. For 123-abc, index 1 gives 123 and index 2 gives
        ' abc.
        Dim g1 As String = r7.Group("123-abc", 1, "")
        PassIf(g1 = "123", passCount, failCount, "Group(1)='123'")
        Dim g2 As String = r7.Group("123-abc", 2, "")
        PassIf(g2 = "abc", passCount, failCount, "Group(2)='abc'")
        Console.WriteLine()

        ' ---- 测试8：Groups ----
        Console.WriteLine("--- 测试8：Groups ----")
        Dim r8 As ListCOM.ListCOM = r7.Groups("123-abc", "", False)
        ' Only a lower bound is checked, so the list may or may not also carry group 0, the whole
        ' match. Either way, at least the two capture groups must be present.
        PassIf(r8.Count >= 2, passCount, failCount, "Groups>=2个")
        Console.WriteLine()

        ' ---- 测试9：Values ----
        Console.WriteLine("--- 测试9：Values ----")
        ' The expected count of two matches the two whole matches 123-abc and 456-def, not their
        ' four group values.
        Dim r9 As ListCOM.ListCOM = r7.Values("123-abc 456-def", "", False)
        PassIf(r9.Count = 2, passCount, failCount, "Values 2个(整体匹配)")
        Console.WriteLine()

        ' ---- 测试10：GroupsAll ----
        Console.WriteLine("--- 测试10：GroupsAll ----")
        Dim r7b As New RegexCOM.RegexCOM()
        ' A separate instance keeps r7's two-group regex intact, because this one needs a
        ' single-group pattern.
        r7b.Compile("(\d+)", True, True, True, False, False, False, False)
        ' The group index is passed as the string 1. Each digit of a1b2c3 is its own match, which
        ' gives the three group values 1, 2 and 3.
        Dim r10 As ListCOM.ListCOM = r7b.GroupsAll("a1b2c3", "1", "", False)
        PassIf(r10.Count = 3, passCount, failCount, "GroupsAll 3个(1,2,3)")
        Console.WriteLine()

        ' ---- 测试11：IsMatchAt ----
        Console.WriteLine("--- 测试11：IsMatchAt ----")
        ' r1 is recompiled to a single-digit pattern for the position checks that follow.
        r1.Compile("\d", True, True, True, False, False, False, False)
        ' In abc1 the digit sits at index 3, so a search from there succeeds. abc has no digit at
        ' any index, so the second call must return False.
        PassIf(r1.IsMatchAt("abc1", 3, "", False) = True, passCount, failCount, "IsMatchAt(3)=True")
        PassIf(r1.IsMatchAt("abc", 0, "", False) = False, passCount, failCount, "IsMatchAt(abc,0)=False(无数字)")
        Console.WriteLine()

        ' ---- 测试12：Escape / UnEscape ----
        Console.WriteLine("--- 测试12：Escape/UnEscape ----")
        ' Only the presence of an escaped dot is asserted, not the exact output, so the form used
        ' for the asterisk is left open.
        Dim esc As String = r1.Escape("a.b*c")
        PassIf(esc.Contains("\."), passCount, failCount, "Escape转义.")
        ' This is a round-trip check: unescaping the escaped text must return the starting string
        ' exactly.
        Dim unesc As String = r1.UnEscape(esc)
        PassIf(unesc = "a.b*c", passCount, failCount, "UnEscape还原")
        Console.WriteLine()

        ' ---- 测试13：IsValidPattern ----
        Console.WriteLine("--- 测试13：IsValidPattern ----")
        PassIf(r1.IsValidPattern("\d+") = True, passCount, failCount, "有效正则=True")
        ' A lone opening parenthesis is an unbalanced group. The call is expected to report the
        ' pattern invalid by returning False, not by throwing.
        PassIf(r1.IsValidPattern("(") = False, passCount, failCount, "无效正则=False")
        Console.WriteLine()

        ' ---- 测试14：环视（零宽断言） ----
        Console.WriteLine("--- 测试14：Lookaround ----")
        Dim r14 As New RegexCOM.RegexCOM()
        ' The lookbehind for a dollar sign and the lookahead for a semicolon are zero-width. They
        ' constrain where the digits sit without becoming part of the match.
        r14.Compile("(?<=\$)\d+(?=;)", True, True, True, False, False, False, False)
        Dim r14m As String = r14.Match("price:$100;", "", False)
        ' In price:$100; the match must be just 100, without the surrounding $ or ;.
        PassIf(r14m = "100", passCount, failCount, "Lookaround='100'")
        Console.WriteLine()

        ' ============================================================
        ' 中文关键字扩展测试
        ' ============================================================

        ' ---- 测试15：GetPatt 中文关键字翻译 ----
        Console.WriteLine("--- 测试15：GetPatt 中文关键字翻译 ----")
        ' pp15 is reused by test 16, whose empty-pattern Match relies on the regex that GetPatt
        ' stores on this instance.
        Dim pp15 As New RegexCOM.RegexCOM()

        ' With False as the second argument, GetPatt only returns the translated pattern. The
        ' checks below compare the result against the translations named in their labels.
        Dim t1 As String = pp15.GetPatt("空(数字+)", False)
        Console.WriteLine($"  翻译: 空(数字+) → {t1}")
        PassIf(t1.Contains("\s+?"), passCount, failCount, "空→\s+?")

        Dim t2 As String = pp15.GetPatt("汉字数字", False)
        Console.WriteLine($"  翻译: 汉字数字 → {t2}")
        PassIf(t2.Contains("[一-龥0-9]"), passCount, failCount, "汉字数字→[一-龥0-9]")

        ' A caret in front of the keyword is expected to negate the character class, producing
        ' [^一-龥] rather than a start-of-text anchor.
        Dim t3 As String = pp15.GetPatt("^汉字", False)
        Console.WriteLine($"  翻译: ^汉字 → {t3}")
        PassIf(t3.Contains("[^一-龥]"), passCount, failCount, "^汉字→[^一-龥]")

        Dim t4 As String = pp15.GetPatt("小数", False)
        Console.WriteLine($"  翻译: 小数 → {t4}")
        ' This is the only exact-equality check on a translation. The others use Contains, so
        ' extra wrapper text around the translated piece does not fail them.
        PassIf(t4 = "[,.0-9]+", passCount, failCount, "小数→[,.0-9]+")

        Dim t5 As String = pp15.GetPatt("型号", False)
        Console.WriteLine($"  翻译: 型号 → {t5}")
        ' Only the {5,} quantifier is asserted, so the character set in this translation is left
        ' unchecked.
        PassIf(t5.Contains("{5,}"), passCount, failCount, "型号含{5,}")

        ' The first keyword is preceded by a backslash and the second is not, so one call covers
        ' both paths: the escaped text is kept literally, and the unescaped keyword followed by +
        ' becomes [0-9]+.
        Dim t6 As String = pp15.GetPatt("\数字数字+", False)
        Console.WriteLine($"  翻译: \数字数字+ → {t6}")
        PassIf(t6.Contains("数字"), passCount, failCount, "转义\数字保留原文")
        PassIf(t6.Contains("[0-9]+"), passCount, failCount, "未转义数字→[0-9]+")

        Console.WriteLine()

        ' ---- 测试16：GetPatt + Match 带关键字 ----
        Console.WriteLine("--- 测试16：GetPatt + Match 带关键字 ----")
        ' With True, the translated pattern is also compiled into pp15. The next Match passes an
        ' empty pattern and so depends on that compiled regex.
        pp15.GetPatt("空(数字+)空(汉字+?)", True)
        Dim m16 As String = pp15.Match("  123 张三  abc", "", False)
        Console.WriteLine($"  Match结果: [{m16}]")
        ' Only a non-empty result is required, so the exact span returned across the leading
        ' spaces, the digits and the later keyword group is not pinned down.
        PassIf(m16 <> "", passCount, failCount, "GetPatt+Match有结果")

        Console.WriteLine()

        ' ---- 测试17：Match 带 useKeywords=True 一步到位 ----
        Console.WriteLine("--- 测试17：Match useKeywords=True ----")
        Dim r17 As New RegexCOM.RegexCOM()
        ' The keyword pattern and flag go straight to Match, so this instance needs no earlier
        ' Compile or GetPatt call.
        Dim m17 As String = r17.Match("  123张三", "空(数字+)", True)
        Console.WriteLine($"  Match结果: [{m17}]")
        PassIf(m17 <> "", passCount, failCount, "Match useKeywords有结果")

        Console.WriteLine()

        ' ---- 测试18：Matches 带 useKeywords=True ----
        Console.WriteLine("--- 测试18：Matches useKeywords=True ----")
        Dim r18 As New RegexCOM.RegexCOM()
        ' The input holds three space-prefixed digit runs, but the check only requires at least
        ' one match.
        Dim m18 As Object() = r18.Matches("  123  456  789", "空数字", True)
        ' TypeOf ... Is Array is False for Nothing, so a missing result lands in the Else branch
        ' as a recorded failure instead of throwing on Length.
        If TypeOf m18 Is Array Then
            Dim ml As Array = m18
            Console.WriteLine($"  Matches {ml.Length}个")
            PassIf(ml.Length >= 1, passCount, failCount, "Matches useKeywords有结果")
        Else
            PassIf(False, passCount, failCount, "Matches useKeywords非数组")
        End If

        Console.WriteLine()

        ' ---- 测试19：Replace 带 useKeywords=True ----
        Console.WriteLine("--- 测试19：Replace useKeywords=True ----")
        Dim r19 As New RegexCOM.RegexCOM()
        ' The replacement comes before the keyword pattern in the argument list. The leading
        ' spaces are what the single keyword is expected to hit, so a hyphen must appear in the
        ' output.
        Dim m19 As String = r19.Replace("  123张三", "-", "空", True)
        Console.WriteLine($"  Replace结果: [{m19}]")
        PassIf(m19.Contains("-"), passCount, failCount, "Replace useKeywords有替换")

        Console.WriteLine()

        ' ---- 测试20：Compile 带 useKeywords=True ----
        Console.WriteLine("--- 测试20：Compile useKeywords=True ----")
        Dim r20 As New RegexCOM.RegexCOM()
        ' The eighth Compile argument is True here, so the keyword pattern is translated before it
        ' is compiled. The empty-pattern Match below uses that compiled result.
        r20.Compile("空(数字+)", True, True, True, False, False, False, True)
        Dim m20 As String = r20.Match("  456abc", "", False)
        Console.WriteLine($"  Match结果: [{m20}]")
        PassIf(m20 <> "", passCount, failCount, "Compile useKeywords+Match有结果")

        Console.WriteLine()

        ' ---- 测试21：useKeywords=False 默认行为不变 ----
        Console.WriteLine("--- 测试21：useKeywords=False 默认兼容 ----")
        Dim r21 As New RegexCOM.RegexCOM()
        ' This checks that a plain .NET pattern with the keyword flag off still behaves as an
        ' ordinary regex: the first digit run in "  123abc" is 123.
        r21.Compile("\d+", True, True, True, False, False, False, False)
        Dim m21 As String = r21.Match("  123abc", "", False)
        PassIf(m21 = "123", passCount, failCount, "传统正则兼容(无关键字)")

        Console.WriteLine()

        ' ---- 测试22：GetPatt 缓存命中 ----
        Console.WriteLine("--- 测试22：GetPatt 缓存命中 ----")
        Dim r22 As New RegexCOM.RegexCOM()
        ' These are two identical requests on the same instance. The check only asserts that the
        ' results are equal, so it would also pass without any cache.
        Dim t22a As String = r22.GetPatt("空(数字+)", False)
        Dim t22b As String = r22.GetPatt("空(数字+)", False)
        PassIf(t22a = t22b, passCount, failCount, "缓存命中结果一致")

        Console.WriteLine()

        ' ---- 测试23：大于 辅助条件 ----
        Console.WriteLine("--- 测试23：大于 辅助条件 ----")
        Dim r23 As New RegexCOM.RegexCOM()
        ' The trailing condition filters candidate matches by numeric value. 50 is not greater
        ' than 100, so the first match accepted is 200, and 500 is never reached.
        Dim m23 As String = r23.Match("50 200 30 500", "数字+大于100", True)
        Console.WriteLine($"  Match结果: [{m23}]")
        PassIf(m23 = "200", passCount, failCount, "大于100 第一个满足=200")

        Console.WriteLine()

        ' ---- 测试24：小于 辅助条件 ----
        Console.WriteLine("--- 测试24：小于 辅助条件 ----")
        Dim r24 As New RegexCOM.RegexCOM()
        ' This mirrors the previous case: 500 fails the less-than-100 test, so the first match
        ' accepted is 30.
        Dim m24 As String = r24.Match("500 30 200 50", "数字+小于100", True)
        Console.WriteLine($"  Match结果: [{m24}]")
        PassIf(m24 = "30", passCount, failCount, "小于100 第一个满足=30")

        Console.WriteLine()

        ' ---- 测试25：包含 辅助条件 ----
        Console.WriteLine("--- 测试25：包含 辅助条件 ----")
        Dim r25 As New RegexCOM.RegexCOM()
        ' abc contains a lowercase bc but is expected to be rejected, so the contains condition is
        ' expected to be case-sensitive. BCD is the first letter run that holds an uppercase BC.
        Dim m25 As String = r25.Match("abc xyz BCD efg", "字母+包含BC", True)
        Console.WriteLine($"  Match结果: [{m25}]")
        PassIf(m25 = "BCD", passCount, failCount, "包含BC 第一个满足=BCD")

        Console.WriteLine()

        ' ---- 测试26：不含 辅助条件 ----
        Console.WriteLine("--- 测试26：不含 辅助条件 ----")
        Dim r26 As New RegexCOM.RegexCOM()
        ' Matches applies the not-contains condition to every match. Only BCD holds BC, which
        ' leaves abc, xyz and efg.
        Dim m26 As Object() = r26.Matches("abc xyz BCD efg", "字母+不含BC", True)
        If TypeOf m26 Is Array Then
            Dim ml As Array = m26
            Console.WriteLine($"  Matches {ml.Length}个")
            PassIf(ml.Length = 3, passCount, failCount, "不含BC 返回3个(abc/xyz/efg)")
        Else
            PassIf(False, passCount, failCount, "不含BC 非数组")
        End If

        Console.WriteLine()

        ' ---- 测试27：IsMatch 带 useKeywords=True ----
        Console.WriteLine("--- 测试27：IsMatch useKeywords=True ----")
        Dim r27 As New RegexCOM.RegexCOM()
        Dim a27 As Boolean = r27.IsMatch("  123abc", "空数字", True)
        PassIf(a27 = True, passCount, failCount, "IsMatch 空数字=True")
        ' Conditions also apply to IsMatch. 200 satisfies greater-than-100, so the result is True
        ' even though 50 comes first.
        Dim b27 As Boolean = r27.IsMatch("50 200", "数字+大于100", True)
        PassIf(b27 = True, passCount, failCount, "IsMatch 大于100=True")

        Console.WriteLine()

        ' ---- 测试28：IsMatchAt 带 useKeywords=True ----
        Console.WriteLine("--- 测试28：IsMatchAt useKeywords=True ----")
        Dim r28 As New RegexCOM.RegexCOM()
        ' Both positions are expected to return True, including index 0, where the character is a
        ' letter. IsMatchAt is therefore expected to search forward from the index rather than
        ' require the match to start exactly there.
        Dim a28 As Boolean = r28.IsMatchAt("abc  123", 3, "空数字", True)
        PassIf(a28 = True, passCount, failCount, "IsMatchAt(3) 空数字=True")
        Dim b28 As Boolean = r28.IsMatchAt("abc  123", 0, "空数字", True)
        PassIf(b28 = True, passCount, failCount, "IsMatchAt(0) 空数字=True")

        Console.WriteLine()

        ' ---- 测试29：MatchCount 带 useKeywords=True ----
        Console.WriteLine("--- 测试29：MatchCount useKeywords=True ----")
        Dim r29 As New RegexCOM.RegexCOM()
        ' Four separate digit runs give a count of 4. With the greater-than-100 condition, only
        ' 200 and 500 count, giving 2.
        Dim c29 As Integer = r29.MatchCount("50 200 30 500", "数字+", True)
        Console.WriteLine($"  MatchCount={c29}")
        PassIf(c29 = 4, passCount, failCount, "MatchCount 数字+=4")
        Dim c29b As Integer = r29.MatchCount("50 200 30 500", "数字+大于100", True)
        Console.WriteLine($"  MatchCount(大于100)={c29b}")
        PassIf(c29b = 2, passCount, failCount, "MatchCount 大于100=2")

        Console.WriteLine()

        ' ---- 测试30：ReplaceCount 带 useKeywords=True ----
        Console.WriteLine("--- 测试30：ReplaceCount useKeywords=True ----")
        Dim r30 As New RegexCOM.RegexCOM()
        ' The parameters are input, replacement, maximum number of replacements, pattern, then
        ' keyword flag. With a limit of 2, the first two numbers, 50 and 200, become X and the
        ' rest are left alone.
        Dim r30a As String = r30.ReplaceCount("50 200 30 500", "X", 2, "数字+", True)
        Console.WriteLine($"  ReplaceCount(2)=[{r30a}]")
        PassIf(r30a = "X X 30 500", passCount, failCount, "ReplaceCount 数字+替换2个")
        ' Filtered-out matches do not use up the limit. 50 is skipped because it is not above 100,
        ' so the single replacement lands on 200 and 500 stays.
        Dim r30b As String = r30.ReplaceCount("50 200 30 500", "X", 1, "数字+大于100", True)
        Console.WriteLine($"  ReplaceCount(大于100,1)=[{r30b}]")
        PassIf(r30b = "50 X 30 500", passCount, failCount, "ReplaceCount 大于100替换1个")

        Console.WriteLine()

        ' ---- 测试31：默认参数兼容性 ----
        Console.WriteLine("--- 测试31：默认参数兼容性 ----")
        Dim r31 As New RegexCOM.RegexCOM()
        ' This reruns IsMatch, MatchCount, IsMatchAt and ReplaceCount with an empty pattern and
        ' the keyword flag False, to check that each one falls back to the compiled digit-run
        ' regex.
        r31.Compile("\d+", True, True, True, False, False, False, False)
        PassIf(r31.IsMatch("123abc", "", False), passCount, failCount, "IsMatch 默认兼容")
        PassIf(r31.MatchCount("12 34 56", "", False) = 3, passCount, failCount, "MatchCount 默认兼容")
        PassIf(r31.IsMatchAt("abc123", 3, "", False) = True, passCount, failCount, "IsMatchAt 默认兼容")
        ' ReplaceCount with a limit of 1 changes only the first digit run of "12 34".
        PassIf(r31.ReplaceCount("12 34", "X", 1, "", False) = "X 34", passCount, failCount, "ReplaceCount 默认兼容")

        Console.WriteLine()

        ' ============================================================
        ' ExtractMatches + ExtractBatch 测试
        ' ============================================================
        Console.WriteLine("====== ExtractMatches + ExtractBatch 测试 ======")
        ' One instance serves every ExtractMatches and ExtractBatch case, and each call passes its
        ' own pattern.
        Dim erCOM As New RegexCOM.RegexCOM()

        ' ---- 2.1 extractMode=2：首项 + 无分组 ----
        Console.WriteLine()
        Console.WriteLine("--- ExtractMatches 首项 无分组 ---")
        ' The arguments are: input, pattern, a flag that is True throughout, the separator |^|,
        ' the extract mode, the keyword flag, a find text and its replacement, the
        ' empty-returns-input flag, and a final integer left at 0. Mode 2 returns only the first
        ' match, 13800.
        Dim ex1 As String = erCOM.ExtractMatches("电话13800邮箱abc@test", "\d+", True, "|^|", 2, False, "", "", False, 0)
        PassIf(ex1 = "13800", passCount, failCount, $"首项无分组='13800' 实际='{ex1}'")

        ' ---- 2.2 extractMode=1：所有项 + 无分组 ----
        Console.WriteLine()
        Console.WriteLine("--- ExtractMatches 所有项 无分组 ---")
        ' Mode 1 joins every match with the separator, so 13800 and 6789 become 13800|^|6789.
        Dim ex2 As String = erCOM.ExtractMatches("电话13800邮箱abc@test6789", "\d+", True, "|^|", 1, False, "", "", False, 0)
        PassIf(ex2 = "13800|^|6789", passCount, failCount, $"所有项无分组='13800|^|6789' 实际='{ex2}'")

        ' ---- 2.3 extractMode=3：尾项 + 无分组 ----
        Console.WriteLine()
        Console.WriteLine("--- ExtractMatches 尾项 ---")
        ' Mode 3 keeps only the last match, which among the four single digits is 4.
        Dim ex3 As String = erCOM.ExtractMatches("a1b2c3d4", "\d", True, "|^|", 3, False, "", "", False, 0)
        PassIf(ex3 = "4", passCount, failCount, $"尾项='4' 实际='{ex3}'")

        ' ---- 2.4 extractMode=4：清除匹配项 ----
        Console.WriteLine()
        Console.WriteLine("--- ExtractMatches 清除匹配项 ---")
        ' Mode 4 returns the input with every match removed, so deleting the digits from a1b2c3
        ' leaves abc.
        Dim ex4 As String = erCOM.ExtractMatches("a1b2c3", "\d", True, "|^|", 4, False, "", "", False, 0)
        PassIf(ex4 = "abc", passCount, failCount, $"清除匹配='abc' 实际='{ex4}'")

        ' ---- 2.5 分组匹配 子项 ----
        Console.WriteLine()
        Console.WriteLine("--- ExtractMatches 分组提取子项 ---")
        ' When the pattern has capture groups, mode 1 is expected to emit each group value instead
        ' of the whole match. The order is by match, then by group: name, number, name, number.
        Dim ex5 As String = erCOM.ExtractMatches("张三13800李四6789", "([一-龥]+)(\d+)", True, "|^|", 1, False, "", "", False, 0)
        PassIf(ex5 = "张三|^|13800|^|李四|^|6789", passCount, failCount, $"分组子项='张三|^|13800|^|李四|^|6789' 实际='{ex5}'")

        ' ---- 2.6 extractMode=5：index,length ----
        Console.WriteLine()
        Console.WriteLine("--- ExtractMatches mode=5 index,length ---")
        ' Mode 5 reports each match's zero-based index and length, joined by a comma. 12 starts at
        ' 2 with length 2 and 34 starts at 6 with length 2, giving 2,2|^|6,2.
        Dim ex6 As String = erCOM.ExtractMatches("ab12cd34", "\d+", True, "|^|", 5, False, "", "", False, 0)
        PassIf(ex6 = "2,2|^|6,2", passCount, failCount, $"index,length='2,2|^|6,2' 实际='{ex6}'")

        ' ---- 2.7 无匹配返回空 ----
        Console.WriteLine()
        Console.WriteLine("--- ExtractMatches 无匹配返回空 ---")
        ' With no match and the empty-returns-input flag False, the result is the empty string.
        Dim ex7 As String = erCOM.ExtractMatches("abc", "\d+", True, "|^|", 1, False, "", "", False, 0)
        PassIf(ex7 = "", passCount, failCount, $"无匹配='' 实际='{ex7}'")

        ' ---- 为空返原值=True ----
        Console.WriteLine()
        Console.WriteLine("--- ExtractMatches 为空返原值 ---")
        ' This is the same input with the flag True, so the unmatched call returns the input text
        ' abc unchanged.
        Dim ex8 As String = erCOM.ExtractMatches("abc", "\d+", True, "|^|", 1, False, "", "", True, 0)
        PassIf(ex8 = "abc", passCount, failCount, $"为空返原值='abc' 实际='{ex8}'")

        ' ---- 大于过滤 ----
        Console.WriteLine()
        Console.WriteLine("--- ExtractMatches 大于100过滤 ---")
        ' The keyword flag is False here, yet the trailing condition is still expected to filter.
        ' Of 50, 150, 200 and 30, only 150 and 200 exceed 100.
        Dim ex9 As String = erCOM.ExtractMatches("50 150 200 30", "\d+大于100", True, "|^|", 1, False, "", "", False, 0)
        PassIf(ex9 = "150|^|200", passCount, failCount, $"大于100='150|^|200' 实际='{ex9}'")

        ' ---- 小于过滤 ----
        Console.WriteLine()
        Console.WriteLine("--- ExtractMatches 小于100过滤 ---")
        ' With the same data and a less-than-100 condition, 50 and 30 survive, in input order.
        Dim ex10 As String = erCOM.ExtractMatches("50 150 200 30", "\d+小于100", True, "|^|", 1, False, "", "", False, 0)
        PassIf(ex10 = "50|^|30", passCount, failCount, $"小于100='50|^|30' 实际='{ex10}'")

        ' ---- 包含过滤 ----
        Console.WriteLine()
        Console.WriteLine("--- ExtractMatches 包含ab过滤 ---")
        ' Of the four letter runs, abc, abx and cab contain ab, so only xyz is dropped.
        Dim ex11 As String = erCOM.ExtractMatches("abc xyz abx cab", "[a-z]+包含ab", True, "|^|", 1, False, "", "", False, 0)
        PassIf(ex11 = "abc|^|abx|^|cab", passCount, failCount, $"包含ab='abc|^|abx|^|cab' 实际='{ex11}'")

        ' ---- 不含过滤 ----
        Console.WriteLine()
        Console.WriteLine("--- ExtractMatches 不含ab过滤 ---")
        ' This is the complement of the previous case: only xyz lacks ab.
        Dim ex12 As String = erCOM.ExtractMatches("abc xyz abx cab", "[a-z]+不含ab", True, "|^|", 1, False, "", "", False, 0)
        PassIf(ex12 = "xyz", passCount, failCount, $"不含ab='xyz' 实际='{ex12}'")

        ' ---- strReplace 替换 ----
        Console.WriteLine()
        Console.WriteLine("--- ExtractMatches strReplace替换 ---")
        ' The find and replace texts are applied to each extracted item, not to the input. The
        ' item 1 becomes X, while 2 and 3 are untouched.
        Dim ex13 As String = erCOM.ExtractMatches("a1b2c3", "\d", True, "|^|", 1, False, "1", "X", False, 0)
        PassIf(ex13 = "X|^|2|^|3", passCount, failCount, $"替换1→X='X|^|2|^|3' 实际='{ex13}'")

        ' ---- 中文关键字 ----
        Console.WriteLine()
        Console.WriteLine("--- ExtractMatches 中文关键字 ---")
        ' With the keyword flag True, the keyword pattern is translated first. The only digit run
        ' in the input is 13800.
        Dim ex14 As String = erCOM.ExtractMatches("电话13800邮箱", "数字+", True, "|^|", 1, True, "", "", False, 0)
        PassIf(ex14 = "13800", passCount, failCount, $"中文关键字数字+='13800' 实际='{ex14}'")

        ' ---- ExtractBatch 字符串数组 ----
        Console.WriteLine()
        Console.WriteLine("--- ExtractBatch 字符串数组 ---")
        Dim batchData As String() = {"a1b2", "c3d4", "e5f6"}
        ' ExtractBatch takes an array of inputs. After the separator come the extract mode (1, all
        ' matches) and an output form. Form 1 is expected to give one joined string per input
        ' element.
        Dim batch1() As Object = erCOM.ExtractBatch(batchData, "\d+", True, "|^|", 1, 1, False, "", "", False)
        ' The element checks run only when the result has the expected length, so a short or
        ' missing array records one failure instead of causing an index error.
        If batch1 IsNot Nothing AndAlso batch1.Length = 3 Then
            PassIf(batch1(0).ToString() = "1|^|2", passCount, failCount, $"批量[0]='1|^|2' 实际='{batch1(0)}'")
            PassIf(batch1(1).ToString() = "3|^|4", passCount, failCount, $"批量[1]='3|^|4' 实际='{batch1(1)}'")
            PassIf(batch1(2).ToString() = "5|^|6", passCount, failCount, $"批量[2]='5|^|6' 实际='{batch1(2)}'")
        Else
            Fail(passCount, failCount, "批量字符串数组 长度!=3")
        End If

        ' ---- ExtractBatch 数组数组 ----
        Console.WriteLine()
        Console.WriteLine("--- ExtractBatch 数组数组 ---")
        ' Form 2 is expected to give, for each input, an array of the individual matches instead
        ' of a joined string.
        Dim batch2() As Object = erCOM.ExtractBatch(batchData, "\d+", True, "|^|", 1, 2, False, "", "", False)
        If batch2 IsNot Nothing AndAlso batch2.Length = 3 Then
            ' DirectCast does no conversion, so each element must already be an Array. For a1b2
            ' its two items are 1 and 2.
            Dim arr0 As Array = DirectCast(batch2(0), Array)
            PassIf(arr0.Length = 2, passCount, failCount, $"批量数组[0] 长度=2 实际={arr0.Length}")
            PassIf(arr0.GetValue(0).ToString() = "1", passCount, failCount, $"批量数组[0][0]='1' 实际='{arr0.GetValue(0)}'")
            PassIf(arr0.GetValue(1).ToString() = "2", passCount, failCount, $"批量数组[0][1]='2' 实际='{arr0.GetValue(1)}'")
        Else
            Fail(passCount, failCount, "批量数组数组 长度!=3")
        End If

        ' ---- ExtractBatch 为空返原值=True ----
        Console.WriteLine()
        Console.WriteLine("--- ExtractBatch 为空返原值 ---")
        ' The empty-returns-input flag works per element: abc has no digits and is returned as is,
        ' while 1d2 yields 1|^|2.
        Dim batch3() As Object = erCOM.ExtractBatch(New String() {"abc", "1d2"}, "\d+", True, "|^|", 1, 1, False, "", "", True)
        If batch3 IsNot Nothing AndAlso batch3.Length = 2 Then
            PassIf(batch3(0).ToString() = "abc", passCount, failCount, $"批量为空返原值[0]='abc' 实际='{batch3(0)}'")
            PassIf(batch3(1).ToString() = "1|^|2", passCount, failCount, $"批量为空返原值[1]='1|^|2' 实际='{batch3(1)}'")
        Else
            Fail(passCount, failCount, "批量为空返原值 长度!=2")
        End If

        ' ---- ExtractBatch 无匹配返回空 ----
        Console.WriteLine()
        Console.WriteLine("--- ExtractBatch 无匹配返回空 ---")
        ' With the flag False, inputs without matches give empty strings, which keeps one result
        ' per input.
        Dim batch4() As Object = erCOM.ExtractBatch(New String() {"abc", "xyz"}, "\d+", True, "|^|", 1, 1, False, "", "", False)
        If batch4 IsNot Nothing AndAlso batch4.Length = 2 Then
            PassIf(batch4(0).ToString() = "", passCount, failCount, "批量无匹配[0]=''")
            PassIf(batch4(1).ToString() = "", passCount, failCount, "批量无匹配[1]=''")
        Else
            Fail(passCount, failCount, "批量无匹配 长度!=2")
        End If

        ' ============================================================
        ' RegexOp 万能正则操作测试
        ' ============================================================

        Console.WriteLine()
        Console.WriteLine("====== RegexOp 万能正则操作测试 ======")

        ' ---- RegexOp test ----
        Console.WriteLine()
        Console.WriteLine("--- 测试R1：RegexOp test ---")
        ' The RegexOp arguments are: input, pattern, operation name, replacement, group selector,
        ' option letters, then count. The result type depends on the operation, so each check
        ' converts it with CBool, CStr, CInt or CType.
        PassIf(CBool(r1.RegexOp("abc123", "\d+", "test", "", "", "i", 0)) = True, passCount, failCount, "test \d+=True")
        PassIf(CBool(r1.RegexOp("abc", "\d+", "test", "", "", "i", 0)) = False, passCount, failCount, "test 无数字=False")
        ' Option i makes Hello match hello. With an empty option string, the same comparison must
        ' return False.
        PassIf(CBool(r1.RegexOp("Hello", "hello", "test", "", "", "i", 0)) = True, passCount, failCount, "test 忽略大小写=True")
        PassIf(CBool(r1.RegexOp("Hello", "hello", "test", "", "", "", 0)) = False, passCount, failCount, "test 区分大小写=False")

        ' ---- RegexOp match 整体 ----
        Console.WriteLine()
        Console.WriteLine("--- 测试R2：RegexOp match 整体 ---")
        ' The match operation returns the first whole match as a string, which here is the
        ' hyphenated three-number run, not the later 100.
        PassIf(CStr(r1.RegexOp("2026-08-14 价格:100", "\d+-\d+-\d+", "match", "", "", "i", 0)) = "2026-08-14", passCount, failCount, "match 整体='2026-08-14'")
        ' No match is expected to produce the empty string.
        PassIf(CStr(r1.RegexOp("abc", "\d+", "match", "", "", "i", 0)) = "", passCount, failCount, "match 无匹配=''")

        ' ---- RegexOp match + group_ ----
        Console.WriteLine()
        Console.WriteLine("--- 测试R3：match + group_ 数字组 ---")
        Dim g3 As String = "(\d+)-(\d+)-(\d+)"
        ' The group selector is a string: 1, 2 and 3 pick the three captured numbers, and 0 picks
        ' the whole match.
        PassIf(CStr(r1.RegexOp("2026-08-14", g3, "match", "", "1", "i", 0)) = "2026", passCount, failCount, "match group1='2026'")
        PassIf(CStr(r1.RegexOp("2026-08-14", g3, "match", "", "2", "i", 0)) = "08", passCount, failCount, "match group2='08'")
        PassIf(CStr(r1.RegexOp("2026-08-14", g3, "match", "", "3", "i", 0)) = "14", passCount, failCount, "match group3='14'")
        PassIf(CStr(r1.RegexOp("2026-08-14", g3, "match", "", "0", "i", 0)) = "2026-08-14", passCount, failCount, "match group0=整体")

        ' ---- RegexOp match + group_ 命名组 ----
        Console.WriteLine()
        Console.WriteLine("--- 测试R4：match + 命名组 ---")
        Dim g4 As String = "(?<year>\d+)-(?<month>\d+)-(?<day>\d+)"
        PassIf(CStr(r1.RegexOp("2026-08-14", g4, "match", "", "year", "i", 0)) = "2026", passCount, failCount, "match 命名组year='2026'")
        PassIf(CStr(r1.RegexOp("2026-08-14", g4, "match", "", "month", "i", 0)) = "08", passCount, failCount, "match 命名组month='08'")
        PassIf(CStr(r1.RegexOp("2026-08-14", g4, "match", "", "day", "i", 0)) = "14", passCount, failCount, "match 命名组day='14'")
        ' Every group here is named, so under .NET group numbering the first named group is also
        ' number 1. The selector 1 therefore gives the same value as year.
        PassIf(CStr(r1.RegexOp("2026-08-14", g4, "match", "", "1", "i", 0)) = "2026", passCount, failCount, "match 命名组+数字1等价='2026'")

        ' ---- RegexOp all 整体 ----
        Console.WriteLine()
        Console.WriteLine("--- 测试R5：all 所有匹配整体 ---")
        ' The all operation returns a ListCOM of every whole match. Its indexer is zero-based, so
        ' items 0 and 2 are the first and third digits.
        Dim all5 As ListCOM.ListCOM = CType(r1.RegexOp("a1b2c3", "\d", "all", "", "", "i", 0), ListCOM.ListCOM)
        PassIf(all5.Count = 3, passCount, failCount, "all 整体 3个")
        PassIf(CStr(all5(0)) = "1", passCount, failCount, "all[0]='1'")
        PassIf(CStr(all5(2)) = "3", passCount, failCount, "all[2]='3'")

        ' ---- RegexOp all + group_ ----
        Console.WriteLine()
        Console.WriteLine("--- 测试R6：all + group_ 第1组 ---")
        ' With a group selector, all returns that group from each match. Two matches give two
        ' first-group values, and selector 2 gives the two middle numbers, 08 and 09.
        Dim all6 As ListCOM.ListCOM = CType(r1.RegexOp("2026-08-14 和 2026-09-20", "(\d+)-(\d+)-(\d+)", "all", "", "1", "i", 0), ListCOM.ListCOM)
        PassIf(all6.Count = 2, passCount, failCount, "all group1 2个")
        PassIf(CStr(all6(0)) = "2026", passCount, failCount, "all group1[0]='2026'")
        PassIf(CStr(all6(1)) = "2026", passCount, failCount, "all group1[1]='2026'")
        Dim all6b As ListCOM.ListCOM = CType(r1.RegexOp("2026-08-14 和 2026-09-20", "(\d+)-(\d+)-(\d+)", "all", "", "2", "i", 0), ListCOM.ListCOM)
        PassIf(CStr(all6b(0)) = "08", passCount, failCount, "all group2[0]='08'")
        PassIf(CStr(all6b(1)) = "09", passCount, failCount, "all group2[1]='09'")

        ' ---- RegexOp all + count_ ----
        Console.WriteLine()
        Console.WriteLine("--- 测试R7：all + count_ 限制 ---")
        ' A count of 2 caps the list at the first two of the four digit matches. Count 0, used in
        ' the other calls, applies no cap.
        Dim all7 As ListCOM.ListCOM = CType(r1.RegexOp("a1b2c3d4", "\d", "all", "", "", "i", 2), ListCOM.ListCOM)
        PassIf(all7.Count = 2, passCount, failCount, "all count=2 返回2个")

        ' ---- RegexOp groups ----
        Console.WriteLine()
        Console.WriteLine("--- 测试R8：groups 所有捕获组 ---")
        ' The groups operation lists the capture groups of the first match without group 0, hence
        ' 3 items.
        Dim g8 As ListCOM.ListCOM = CType(r1.RegexOp("2026-08-14", "(\d+)-(\d+)-(\d+)", "groups", "", "", "i", 0), ListCOM.ListCOM)
        PassIf(g8.Count = 3, passCount, failCount, "groups 3个")
        PassIf(CStr(g8(0)) = "2026", passCount, failCount, "groups[0]='2026'")
        PassIf(CStr(g8(1)) = "08", passCount, failCount, "groups[1]='08'")
        PassIf(CStr(g8(2)) = "14", passCount, failCount, "groups[2]='14'")

        ' ---- RegexOp groups 无括号 ----
        Console.WriteLine()
        Console.WriteLine("--- 测试R9：groups 无括号退化 ---")
        ' With no capture groups, the result falls back to the whole match, giving one item, abc.
        Dim g9 As ListCOM.ListCOM = CType(r1.RegexOp("abc123", "[a-z]+", "groups", "", "", "i", 0), ListCOM.ListCOM)
        PassIf(g9.Count = 1, passCount, failCount, "groups 无括号=1个")
        PassIf(CStr(g9(0)) = "abc", passCount, failCount, "groups 无括号[0]='abc'")

        ' ---- RegexOp groups 无匹配 ----
        Console.WriteLine()
        Console.WriteLine("--- 测试R10：groups 无匹配 ---")
        ' No match yields an empty ListCOM rather than Nothing, which the Count check relies on.
        Dim g10 As ListCOM.ListCOM = CType(r1.RegexOp("abc", "\d+", "groups", "", "", "i", 0), ListCOM.ListCOM)
        PassIf(g10.Count = 0, passCount, failCount, "groups 无匹配=0个")

        ' ---- RegexOp replace ----
        Console.WriteLine()
        Console.WriteLine("--- 测试R11：replace ---")
        ' replace takes the fourth argument as the replacement text, and $1, $2 and $3 are .NET
        ' group substitutions. In the third call, count 2 stops after the first two digits, so c3
        ' is left.
        PassIf(CStr(r1.RegexOp("abc123def", "\d+", "replace", "X", "", "i", 0)) = "abcXdef", passCount, failCount, "replace='abcXdef'")
        PassIf(CStr(r1.RegexOp("2026-08-14", "(\d+)-(\d+)-(\d+)", "replace", "$1年$2月$3日", "", "i", 0)) = "2026年08月14日", passCount, failCount, "replace $1$2$3='2026年08月14日'")
        PassIf(CStr(r1.RegexOp("a1b2c3", "\d", "replace", "N", "", "i", 2)) = "aNbNc3", passCount, failCount, "replace count=2='aNbNc3'")

        ' ---- RegexOp split ----
        Console.WriteLine()
        Console.WriteLine("--- 测试R12：split ---")
        ' Each of the three delimiters splits, giving four pieces. In the second call, count 2 is
        ' expected to give three pieces: a, b and the unsplit rest c|d. So count here limits the
        ' number of splits, not the number of pieces.
        Dim spl As ListCOM.ListCOM = CType(r1.RegexOp("a,b;c|d", "[,;|]", "split", "", "", "i", 0), ListCOM.ListCOM)
        PassIf(spl.Count = 4, passCount, failCount, "split 4段")
        PassIf(CStr(spl(0)) = "a", passCount, failCount, "split[0]='a'")
        PassIf(CStr(spl(3)) = "d", passCount, failCount, "split[3]='d'")
        Dim spl2 As ListCOM.ListCOM = CType(r1.RegexOp("a,b;c|d", "[,;|]", "split", "", "", "i", 2), ListCOM.ListCOM)
        PassIf(spl2.Count = 3, passCount, failCount, "split count=2 → 3段(2+剩余)")

        ' ---- RegexOp count ----
        Console.WriteLine()
        Console.WriteLine("--- 测试R13：count ---")
        ' count returns an Integer: 3 for the three digits, 1 for the single hyphenated run, and 0
        ' when nothing matches.
        PassIf(CInt(r1.RegexOp("a1b2c3", "\d", "count", "", "", "i", 0)) = 3, passCount, failCount, "count=3")
        PassIf(CInt(r1.RegexOp("2026-08-14", "\d+-\d+-\d+", "count", "", "", "i", 0)) = 1, passCount, failCount, "count 日期=1")
        PassIf(CInt(r1.RegexOp("abc", "\d+", "count", "", "", "i", 0)) = 0, passCount, failCount, "count 无匹配=0")

        ' ---- 中文别名 ----
        Console.WriteLine()
        Console.WriteLine("--- 测试R14：中文别名 ---")
        ' The operation name also accepts Chinese aliases, which the expected results show acting
        ' as test, match, count and all respectively.
        PassIf(CBool(r1.RegexOp("abc123", "\d+", "匹配", "", "", "i", 0)) = True, passCount, failCount, "中文'匹配'=True")
        PassIf(CStr(r1.RegexOp("abc123", "\d+", "取", "", "", "i", 0)) = "123", passCount, failCount, "中文'取'='123'")
        PassIf(CInt(r1.RegexOp("a1b2", "\d", "计数", "", "", "i", 0)) = 2, passCount, failCount, "中文'计数'=2")
        Dim asc14 As ListCOM.ListCOM = CType(r1.RegexOp("a1b2", "\d", "全部", "", "", "i", 0), ListCOM.ListCOM)
        PassIf(asc14.Count = 2, passCount, failCount, "中文'全部'=2个")

        ' ---- 容错：正则语法错误 ----
        Console.WriteLine()
        Console.WriteLine("--- 测试R15：正则语法错误容错 ---")
        ' A malformed pattern is expected to produce each operation's empty result (False, the
        ' empty string or 0) instead of an exception.
        PassIf(CBool(r1.RegexOp("abc", "(", "test", "", "", "i", 0)) = False, passCount, failCount, "语法错误 test=False")
        PassIf(CStr(r1.RegexOp("abc", "(", "match", "", "", "i", 0)) = "", passCount, failCount, "语法错误 match=''")
        PassIf(CInt(r1.RegexOp("abc", "(", "count", "", "", "i", 0)) = 0, passCount, failCount, "语法错误 count=0")

        ' ---- 容错：自动编译同步_regex ----
        Console.WriteLine()
        Console.WriteLine("--- 测试R16：自动编译同步_regex ---")
        ' This is a fresh instance with nothing compiled. RegexOp is expected to compile the
        ' pattern and store it, so the empty-pattern Match that follows finds 456 in xyz456.
        Dim r16 As New RegexCOM.RegexCOM()
        Dim res16 As String = CStr(r16.RegexOp("abc123def", "\d+", "match", "", "", "i", 0))
        PassIf(res16 = "123", passCount, failCount, "RegexOp 自动编译 match='123'")
        Dim r16b As String = r16.Match("xyz456", "", False)
        PassIf(r16b = "456", passCount, failCount, "后续 Match 复用_regex='456'")

        ' ---- 容错：options_ 多行模式 ----
        Console.WriteLine()
        Console.WriteLine("--- 测试R17：options_ 多行模式 ---")
        ' The lines are separated by CR LF, and \w+ stops at the CR, so each line contributes just
        ' its word.
        Dim multiLine As String = "line1" & vbCrLf & "line2" & vbCrLf & "line3"
        ' Option m makes ^ match after each line break, giving three matches. Without it, ^
        ' matches only at the start of the text, giving one.
        Dim ml17 As ListCOM.ListCOM = CType(r1.RegexOp(multiLine, "^\w+", "all", "", "", "m", 0), ListCOM.ListCOM)
        PassIf(ml17.Count = 3, passCount, failCount, "多行 ^ 匹配3行")
        Dim sl17 As ListCOM.ListCOM = CType(r1.RegexOp(multiLine, "^\w+", "all", "", "", "", 0), ListCOM.ListCOM)
        PassIf(sl17.Count = 1, passCount, failCount, "非多行 ^ 只匹配1个")

        ' ============================================================
        ' 第十八部分：批量模式测试
        ' ============================================================
        Console.WriteLine()
        Console.WriteLine("====== 第十八部分：批量模式 ======")

        ' ---- 18.1 批量 match 一维数组 ----
        Console.WriteLine()
        Console.WriteLine("--- B1：批量 match 一维数组 ---")
        ' In batch mode, passing an array instead of a string is expected to return a ListCOM with
        ' one result per element, in element order. The third element has no digits but must still
        ' hold a slot.
        Dim colData As String() = {"a1b", "xx2yy", "no digits", "3end"}
        ' Each slot holds the same type that the single-string call returns, which here is a
        ' string.
        Dim bMatch As ListCOM.ListCOM = CType(r1.RegexOp(colData, "\d+", "match", "", "", "i", 0), ListCOM.ListCOM)
        Console.WriteLine($"  结果数={bMatch.Count}")
        PassIf(bMatch.Count = 4, passCount, failCount, "match 批量返回4条")
        PassIf(CStr(bMatch(0)) = "1", passCount, failCount, "match[0]='1'")
        PassIf(CStr(bMatch(1)) = "2", passCount, failCount, "match[1]='2'")
        PassIf(CStr(bMatch(2)) = "", passCount, failCount, "match[2]='' (无匹配)")
        PassIf(CStr(bMatch(3)) = "3", passCount, failCount, "match[3]='3'")

        ' ---- 18.2 批量 count 一维数组 ----
        Console.WriteLine()
        Console.WriteLine("--- B2：批量 count 一维数组 ---")
        ' The per-element counts use the single-digit pattern. An element with no digits gives 0,
        ' not a missing entry.
        Dim bCount As ListCOM.ListCOM = CType(r1.RegexOp(colData, "\d", "count", "", "", "i", 0), ListCOM.ListCOM)
        PassIf(CInt(bCount(0)) = 1, passCount, failCount, "count[0]=1")
        PassIf(CInt(bCount(1)) = 1, passCount, failCount, "count[1]=1")
        PassIf(CInt(bCount(2)) = 0, passCount, failCount, "count[2]=0")
        PassIf(CInt(bCount(3)) = 1, passCount, failCount, "count[3]=1")

        ' ---- 18.3 批量 test 一维数组 ----
        Console.WriteLine()
        Console.WriteLine("--- B3：批量 test 一维数组 ---")
        Dim bTest As ListCOM.ListCOM = CType(r1.RegexOp(colData, "\d", "test", "", "", "i", 0), ListCOM.ListCOM)
        PassIf(CBool(bTest(0)) = True, passCount, failCount, "test[0]=True")
        PassIf(CBool(bTest(1)) = True, passCount, failCount, "test[1]=True")
        PassIf(CBool(bTest(2)) = False, passCount, failCount, "test[2]=False")
        PassIf(CBool(bTest(3)) = True, passCount, failCount, "test[3]=True")

        ' ---- 18.4 批量 replace 一维数组 ----
        Console.WriteLine()
        Console.WriteLine("--- B4：批量 replace 一维数组 ---")
        ' An element without a match comes back unchanged, which keeps the list aligned with the
        ' input.
        Dim bReplace As ListCOM.ListCOM = CType(r1.RegexOp(colData, "\d+", "replace", "N", "", "i", 0), ListCOM.ListCOM)
        PassIf(CStr(bReplace(0)) = "aNb", passCount, failCount, "replace[0]='aNb'")
        PassIf(CStr(bReplace(1)) = "xxNyy", passCount, failCount, "replace[1]='xxNyy'")
        PassIf(CStr(bReplace(2)) = "no digits", passCount, failCount, "replace[2]='no digits' (无匹配原样)")
        PassIf(CStr(bReplace(3)) = "Nend", passCount, failCount, "replace[3]='Nend'")

        ' ---- 18.5 批量 all 一维数组 ----
        Console.WriteLine()
        Console.WriteLine("--- B5：批量 all 一维数组 ---")
        Dim allData As String() = {"a1b2c3", "xyz", "4_5_6"}
        ' For all, each slot is itself a ListCOM of that element's matches. An element without
        ' matches gets an empty ListCOM rather than Nothing, which the Count checks below need.
        Dim bAll As ListCOM.ListCOM = CType(r1.RegexOp(allData, "\d", "all", "", "", "i", 0), ListCOM.ListCOM)
        PassIf(bAll.Count = 3, passCount, failCount, "all 批量返回3条")
        Dim all0 As ListCOM.ListCOM = CType(bAll(0), ListCOM.ListCOM)
        PassIf(all0.Count = 3, passCount, failCount, "all[0] 有3个匹配")
        PassIf(CStr(all0(0)) = "1", passCount, failCount, "all[0][0]='1'")
        Dim all1 As ListCOM.ListCOM = CType(bAll(1), ListCOM.ListCOM)
        PassIf(all1.Count = 0, passCount, failCount, "all[1] 空（无匹配）")
        Dim all2 As ListCOM.ListCOM = CType(bAll(2), ListCOM.ListCOM)
        PassIf(all2.Count = 3, passCount, failCount, "all[2] 有3个匹配")

        ' ---- 18.6 批量 groups 一维数组 ----
        Console.WriteLine()
        Console.WriteLine("--- B6：批量 groups 一维数组 ---")
        Dim grpData As String() = {"2026-08-14", "no match", "2025-12-25"}
        ' In the groups batch, each slot holds that element's capture-group list. The middle
        ' element does not match and gets an empty list.
        Dim bGrps As ListCOM.ListCOM = CType(r1.RegexOp(grpData, "(\d+)-(\d+)-(\d+)", "groups", "", "", "i", 0), ListCOM.ListCOM)
        PassIf(bGrps.Count = 3, passCount, failCount, "groups 批量返回3条")
        Dim grp0 As ListCOM.ListCOM = CType(bGrps(0), ListCOM.ListCOM)
        PassIf(grp0.Count = 3, passCount, failCount, "groups[0] 有3个组")
        PassIf(CStr(grp0(0)) = "2026", passCount, failCount, "groups[0][0]='2026'")
        PassIf(CStr(grp0(2)) = "14", passCount, failCount, "groups[0][2]='14'")
        Dim grp1 As ListCOM.ListCOM = CType(bGrps(1), ListCOM.ListCOM)
        PassIf(grp1.Count = 0, passCount, failCount, "groups[1] 空（无匹配）")

        ' ---- 18.7 批量 split 一维数组 ----
        Console.WriteLine()
        Console.WriteLine("--- B7：批量 split 一维数组 ---")
        Dim splData As String() = {"a,b,c", "x;y;z", "no_split"}
        ' In the split batch, an element with no delimiter yields one piece, the whole string.
        Dim bSplit As ListCOM.ListCOM = CType(r1.RegexOp(splData, "[,;]", "split", "", "", "i", 0), ListCOM.ListCOM)
        PassIf(bSplit.Count = 3, passCount, failCount, "split 批量返回3条")
        Dim sp0 As ListCOM.ListCOM = CType(bSplit(0), ListCOM.ListCOM)
        PassIf(sp0.Count = 3, passCount, failCount, "split[0] 有3段")
        PassIf(CStr(sp0(0)) = "a", passCount, failCount, "split[0][0]='a'")
        Dim sp2 As ListCOM.ListCOM = CType(bSplit(2), ListCOM.ListCOM)
        PassIf(sp2.Count = 1, passCount, failCount, "split[2] 有1段（无分隔符）")

        ' ---- 18.8 ListCOM 输入批量 ----
        Console.WriteLine()
        Console.WriteLine("--- B8：ListCOM 传入批量 ---")
        Dim lcom As New ListCOM.ListCOM()
        lcom.Add("2026-08-14")
        lcom.Add("2025-12-25")
        lcom.Add("no date")
        ' A ListCOM is accepted as batch input just like an array. Group selector 1 returns the
        ' first number of each matching element, and empty for the element with no hyphenated run.
        Dim bList As ListCOM.ListCOM = CType(r1.RegexOp(lcom, "(\d+)-(\d+)-(\d+)", "match", "", "1", "i", 0), ListCOM.ListCOM)
        PassIf(bList.Count = 3, passCount, failCount, "ListCOM 批量返回3条")
        PassIf(CStr(bList(0)) = "2026", passCount, failCount, "ListCOM match[0]='2026'")
        PassIf(CStr(bList(1)) = "2025", passCount, failCount, "ListCOM match[1]='2025'")
        PassIf(CStr(bList(2)) = "", passCount, failCount, "ListCOM match[2]='' (无匹配)")

        ' ---- 18.9 单行 2D (1×N) ----
        Console.WriteLine()
        Console.WriteLine("--- B9：单行2D (1×N) 传入批量 ---")
        ' Bounds (0, 2) declare one row and three columns. The batch result is expected to be
        ' flat, with one entry per cell.
        Dim row2D(0, 2) As String
        row2D(0, 0) = "a1b"
        row2D(0, 1) = "c2d"
        row2D(0, 2) = "e3f"
        Dim bRow2D As ListCOM.ListCOM = CType(r1.RegexOp(row2D, "\d", "match", "", "", "i", 0), ListCOM.ListCOM)
        PassIf(bRow2D.Count = 3, passCount, failCount, "单行2D 批量返回3条")
        PassIf(CStr(bRow2D(0)) = "1", passCount, failCount, "单行2D match[0]='1'")
        PassIf(CStr(bRow2D(1)) = "2", passCount, failCount, "单行2D match[1]='2'")
        PassIf(CStr(bRow2D(2)) = "3", passCount, failCount, "单行2D match[2]='3'")

        ' ---- 18.10 单列 2D (N×1) ----
        Console.WriteLine()
        Console.WriteLine("--- B10：单列2D (N×1) 传入批量 ---")
        ' Bounds (2, 0) declare three rows in one column. Again three flat results are expected,
        ' here counts.
        Dim col2D(2, 0) As String
        col2D(0, 0) = "x1y"
        col2D(1, 0) = "x2y"
        col2D(2, 0) = "x3y"
        Dim bCol2D As ListCOM.ListCOM = CType(r1.RegexOp(col2D, "\d", "count", "", "", "i", 0), ListCOM.ListCOM)
        PassIf(bCol2D.Count = 3, passCount, failCount, "单列2D 批量返回3条")
        PassIf(CInt(bCol2D(0)) = 1, passCount, failCount, "单列2D count[0]=1")
        PassIf(CInt(bCol2D(1)) = 1, passCount, failCount, "单列2D count[1]=1")
        PassIf(CInt(bCol2D(2)) = 1, passCount, failCount, "单列2D count[2]=1")

        ' ---- 18.11 空数组 ----
        Console.WriteLine()
        Console.WriteLine("--- B11：空数组 → 空 ListCOM ---")
        ' An empty input array is expected to give an empty ListCOM, not Nothing and not a scalar.
        Dim emptyData As String() = {}
        Dim bEmpty As ListCOM.ListCOM = CType(r1.RegexOp(emptyData, "\d+", "match", "", "", "i", 0), ListCOM.ListCOM)
        PassIf(bEmpty.Count = 0, passCount, failCount, "空数组返回空ListCOM")

        ' ---- 18.12 单字符串 → 普通返回 ----
        Console.WriteLine()
        Console.WriteLine("--- B12：单字符串向后兼容 ---")
        ' A plain string keeps the scalar return, so CInt applies directly to the Integer count.
        Dim singleResult As Object = r1.RegexOp("a1b2c3", "\d", "count", "", "", "i", 0)
        PassIf(CInt(singleResult) = 3, passCount, failCount, "单字符串 count=3 (非ListCOM)")

        ' ---- 18.13 批量 + group_ ----
        Console.WriteLine()
        Console.WriteLine("--- B13：批量 match with group_ ---")
        Dim gData As String() = {"2026-08-14", "2025-12-25", "nope"}
        ' The group selector and batch mode combine: selector 2 gives the middle number of each
        ' match, and empty for the element that does not match.
        Dim bGroup As ListCOM.ListCOM = CType(r1.RegexOp(gData, "(\d+)-(\d+)-(\d+)", "match", "", "2", "i", 0), ListCOM.ListCOM)
        PassIf(CStr(bGroup(0)) = "08", passCount, failCount, "group_=2 match[0]='08'")
        PassIf(CStr(bGroup(1)) = "12", passCount, failCount, "group_=2 match[1]='12'")
        PassIf(CStr(bGroup(2)) = "", passCount, failCount, "group_=2 match[2]='' (无匹配)")

        ' ---- 18.14 批量 + options_ ----
        Console.WriteLine()
        Console.WriteLine("--- B14：批量 with options_ 忽略大小写 ---")
        Dim coData As String() = {"Hello World", "hello world", "HELLO"}
        ' The option letters apply to every element, so all three spellings of hello match under
        ' i.
        Dim bCase As ListCOM.ListCOM = CType(r1.RegexOp(coData, "hello", "test", "", "", "i", 0), ListCOM.ListCOM)
        PassIf(CBool(bCase(0)) = True, passCount, failCount, "忽略大小写 test[0]=True")
        PassIf(CBool(bCase(1)) = True, passCount, failCount, "忽略大小写 test[1]=True")
        PassIf(CBool(bCase(2)) = True, passCount, failCount, "忽略大小写 test[2]=True")

        ' ---- 18.15 批量 replace + count_ ----
        Console.WriteLine()
        Console.WriteLine("--- B15：批量 replace with count_ 限制 ---")
        Dim reData As String() = {"a1b2c3", "x1y2z3"}
        ' The count limit applies per element: each string has its first two digits replaced and
        ' keeps the third.
        Dim bRepCount As ListCOM.ListCOM = CType(r1.RegexOp(reData, "\d", "replace", "N", "", "i", 2), ListCOM.ListCOM)
        PassIf(CStr(bRepCount(0)) = "aNbNc3", passCount, failCount, "count_=2 replace[0]='aNbNc3'")
        PassIf(CStr(bRepCount(1)) = "xNyNz3", passCount, failCount, "count_=2 replace[1]='xNyNz3'")

        ' ============================================================
        ' 汇总
        ' ============================================================
        Console.WriteLine()
        Console.WriteLine("============================================")
        ' The total is the sum of both counters. It varies with how many length-guarded blocks
        ' took their Fail branch in place of several checks.
        Console.WriteLine($"测试完成：{passCount} PASS / {failCount} FAIL / 共 {passCount + failCount} 项")
        If failCount = 0 Then
            Console.WriteLine("★ 全部通过")
        Else
            Console.WriteLine($"!! {failCount} 项失败，请检查上方 [FAIL] 标记")
        End If
        Console.WriteLine("============================================")
        ' Blocks until Enter so that the summary stays visible when the console window would
        ' otherwise close.
        Console.ReadLine()
    End Sub

    ''' <summary>
    ''' Records one check by printing a PASS or FAIL line with the label and incrementing the
    ''' matching counter. The counters are ByRef so that the increments reach Main's locals; passed
    ''' by value, Main's totals would stay 0.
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
    ''' Records a failure with no condition to test. It is used when a result's shape rules out the
    ''' per-element checks, so one failure stands in for all of them and passCount is left
    ''' unchanged.
    ''' </summary>
    Private Sub Fail(ByRef passCount As Integer, ByRef failCount As Integer, label As String)
        Console.WriteLine($"  [FAIL] {label}")
        failCount += 1
    End Sub

End Module
End Namespace
