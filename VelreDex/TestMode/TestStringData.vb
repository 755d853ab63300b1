' Runs a fixed sequence of 21 StringCOM checks from Main, each calling one method (or an
' encode/decode pair) on a small literal input and testing the result. Every check feeds PassIf or
' Fail, which raise the passCount and failCount locals by reference, and a summary with the totals
' closes the run. Several checks test only a property of the output, such as its length, a
' substring or a round trip, rather than its exact text.
Namespace TestMode
''' <summary>
''' StringCOM 全面功能测试 — 逐个验证每个方法的返回值。
''' </summary>
Public Module TestStringData

    Public Sub Main()
        Dim sc As New StringCOM.StringCOM()
        ' Both counters go ByRef to PassIf and Fail, so each helper updates Main's totals.
        Dim passCount As Integer = 0
        Dim failCount As Integer = 0

        Console.WriteLine("========== StringCOM 全面功能测试 ==========")
        Console.WriteLine()

        ' ── Split ──
        Console.WriteLine("--- 测试1：Split ----")
        Dim splitRet As Object = sc.Split("a,b,c,d", ",", 0)
        ' A non-array result is logged as its own failure instead of being cast, which would
        ' throw.
        If TypeOf splitRet Is Array Then
            ' Only the count is checked: four pieces from three commas, not their values.
            PassIf(CType(splitRet, Array).Length = 4, passCount, failCount, "Split 4个")
        Else : Fail(passCount, failCount, "Split非数组") : End If
        Console.WriteLine()

        Console.WriteLine("--- 测试2：SplitCount ----")
        Dim c2 As Integer = sc.SplitCount("a,b,c,d", ",", 0)
        PassIf(c2 = 4, passCount, failCount, "SplitCount=4")
        Console.WriteLine()

        Console.WriteLine("--- 测试3：SplitWrap ----")
        Dim w As String = sc.SplitWrap("a,b,c", ",", "[", "]", "", 0)
        Console.WriteLine($"  SplitWrap='{w}'")
        ' Only the first and last pieces are checked for wrapping; the middle item and the joining
        ' text are unchecked.
        PassIf(w.Contains("[a]") AndAlso w.Contains("[c]"), passCount, failCount, "SplitWrap包裹正确")
        Console.WriteLine()

        ' ── Join ──
        Console.WriteLine("--- 测试4：Join ----")
        Dim items4 As String() = {"a", "b", "c"}
        Dim j4 As String = sc.Join(",", items4)
        PassIf(j4 = "a,b,c", passCount, failCount, "Join='a,b,c'")
        Console.WriteLine()

        Console.WriteLine("--- 测试5：JoinPairs ----")
        Dim names5 As String() = {"A", "B"} : Dim vals5 As Integer() = {1, 2}
        Dim jp As String = sc.JoinPairs(names5, vals5, "=", ",")
        ' Contains checks each name=value pair without fixing the pair order or where the
        ' separator falls.
        PassIf(jp.Contains("A=1") AndAlso jp.Contains("B=2"), passCount, failCount, "JoinPairs正确")
        Console.WriteLine()

        ' ── Trim ──
        Console.WriteLine("--- 测试6：TrimAdvanced ----")
        Dim t6 As String = sc.TrimAdvanced("  hello  ", "")
        PassIf(t6 = "hello", passCount, failCount, "Trim='hello'")
        Console.WriteLine()

        Console.WriteLine("--- 测试7：TrimStartAdvanced ----")
        Dim ts As String = sc.TrimStartAdvanced("xxhello", "x")
        PassIf(ts = "hello", passCount, failCount, "TrimStart='hello'")
        Console.WriteLine()

        Console.WriteLine("--- 测试8：TrimEndAdvanced ----")
        Dim te As String = sc.TrimEndAdvanced("helloxx", "x")
        PassIf(te = "hello", passCount, failCount, "TrimEnd='hello'")
        Console.WriteLine()

        ' ── RegEx ──
        Console.WriteLine("--- 测试9：RegexReplace ----")
        Dim rp As String = sc.RegexReplace("a1b2c3", "\d", "X", 0)
        PassIf(rp = "aXbXcX", passCount, failCount, "RegexReplace='aXbXcX'")
        Console.WriteLine()

        Console.WriteLine("--- 测试10：RegexSplit ----")
        Dim rs As Object = sc.RegexSplit("a1b2c3", "\d", 0)
        If TypeOf rs Is Array Then
            Dim aa As Array = CType(rs, Array)
            Console.WriteLine($"  RegexSplit长度={aa.Length}")
            ' Splitting a1b2c3 at each digit gives a, b, c and possibly an empty piece after the
            ' final 3, so three or more counts as a pass.
            PassIf(aa.Length >= 3, passCount, failCount, $"RegexSplit {aa.Length}个(>=3)")
        Else : Fail(passCount, failCount, "RegexSplit非数组") : End If
        Console.WriteLine()

        Console.WriteLine("--- 测试11：RegexEscape ----")
        Dim re As String = sc.RegexEscape("a.b*c")
        ' Only the dot is checked; whether * is escaped is not tested.
        PassIf(re.Contains("\."), passCount, failCount, "RegexEscape转义.")
        Console.WriteLine()

        ' ── 大小写/格式 ──
        Console.WriteLine("--- 测试12：ToUpper ----")
        PassIf(sc.ToUpper("abc", "") = "ABC", passCount, failCount, "ToUpper='ABC'")
        Console.WriteLine()

        Console.WriteLine("--- 测试13：ToLower ----")
        PassIf(sc.ToLower("ABC", "") = "abc", passCount, failCount, "ToLower='abc'")
        Console.WriteLine()

        Console.WriteLine("--- 测试14：ToTitleCase ----")
        Dim tc As String = sc.ToTitleCase("hello world", "")
        PassIf(tc = "Hello World", passCount, failCount, "ToTitleCase='Hello World'")
        Console.WriteLine()

        Console.WriteLine("--- 测试15：NormalizeWhitespace ----")
        Dim nw As String = sc.NormalizeWhitespace("a   b  c")
        ' Accepts any output without two adjacent spaces, such as 'a b c'; it does not require
        ' exactly one space between words.
        PassIf(Not nw.Contains("  "), passCount, failCount, "无连续空格")
        Console.WriteLine()

        Console.WriteLine("--- 测试16：RemoveDiacritics ----")
        Dim rd As String = sc.RemoveDiacritics("café")
        PassIf(rd = "cafe", passCount, failCount, "RemoveDiacritics='cafe'")
        Console.WriteLine()

        ' ── 编码 ──
        Console.WriteLine("--- 测试17：Base64Encode/Decode ----")
        Dim b64 As String = sc.Base64Encode("Hello", "UTF-8")
        Dim b64d As String = sc.Base64Decode(b64, "UTF-8")
        ' The round trip shows that Encode and Decode agree under UTF-8 but does not check the
        ' encoded text.
        PassIf(b64d = "Hello", passCount, failCount, "Base64往返")
        Console.WriteLine()

        Console.WriteLine("--- 测试18：MD5Hash ----")
        Dim md5 As String = sc.MD5Hash("abc")
        ' 32 characters matches a 128-bit digest written as hex, two characters per byte; the
        ' digest value itself is not checked.
        PassIf(md5.Length = 32, passCount, failCount, "MD5长度32")
        Console.WriteLine()

        Console.WriteLine("--- 测试19：SHA1Hash ----")
        Dim sha1 As String = sc.SHA1Hash("abc")
        ' 40 characters matches a 160-bit digest in hex.
        PassIf(sha1.Length = 40, passCount, failCount, "SHA1长度40")
        Console.WriteLine()

        Console.WriteLine("--- 测试20：UrlEncode/Decode ----")
        ' The input holds a space and an ampersand, both of which URL encoding must escape; only
        ' the round trip is tested.
        Dim ue As String = sc.UrlEncode("a b&c", "UTF-8")
        Dim ud As String = sc.UrlDecode(ue, "UTF-8")
        PassIf(ud = "a b&c", passCount, failCount, "UrlEncode往返")
        Console.WriteLine()

        Console.WriteLine("--- 测试21：HtmlEncode/Decode ----")
        Dim he As String = sc.HtmlEncode("<div>")
        Dim hd As String = sc.HtmlDecode(he)
        PassIf(hd = "<div>", passCount, failCount, "HtmlEncode往返")
        Console.WriteLine()

        ' ── 汇总 ──
        Console.WriteLine("============================================")
        Console.WriteLine($"测试完成：{passCount} PASS / {failCount} FAIL / 共 {passCount + failCount} 项")
        If failCount = 0 Then
            Console.WriteLine("★ 全部通过")
        Else
            Console.WriteLine($"!! {failCount} 项失败，请检查上方 [FAIL] 标记")
        End If
        Console.WriteLine("============================================")
        ' Waits for Enter so the console window stays open to read the results.
        Console.ReadLine()
    End Sub

    ''' <summary>
    ''' This module keeps its own copy of the helper because TestRngData's PassIf and Fail are
    ''' Private to that module and not reachable here.
    ''' </summary>
    Private Sub PassIf(cond As Boolean, ByRef passCount As Integer, ByRef failCount As Integer, label As String)
        If cond Then
            Console.WriteLine($"  [PASS] {label}") : passCount += 1
        Else
            Console.WriteLine($"  [FAIL] {label}") : failCount += 1
        End If
    End Sub

    Private Sub Fail(ByRef passCount As Integer, ByRef failCount As Integer, label As String)
        Console.WriteLine($"  [FAIL] {label}") : failCount += 1
    End Sub

End Module
End Namespace
