' Runs a console self-test of VelreDex.ListCOM.ListCOM: each block builds a list, calls one group
' of members, prints what came back and passes a Boolean check to PassIf or Fail. Main owns the
' two tallies and hands them ByRef to those helpers, so every result lands in the same counters
' printed at the end. Blocks run top to bottom. Where a list is reused, later checks assume
' earlier calls left it unchanged. An unexpected exception from any call ends Main early, because
' only the two unknown-format blocks catch.
Namespace TestMode
''' <summary>
''' Holds Main and the two tally helpers; as a Module its members are shared, so Main calls PassIf
''' and Fail without an instance.
''' </summary>
Public Module TestListData

    ''' <summary>
    ''' Entry point; it ends with a banner giving passes, failures and their sum, then waits for
    ''' Enter before returning.
    ''' </summary>
    Public Sub Main()


        Dim watch As New Stopwatch()
        ' Both counters start at zero and change only through PassIf and Fail, which take them
        ' ByRef; the final report treats their sum as the number of checks run.
        Dim passCount As Integer = 0
        Dim failCount As Integer = 0

        Console.WriteLine("========== ListCOM.ListCOM 全面功能测试 ==========")
        Console.WriteLine("")

        ' ============================================================
        ' 基础功能
        ' ============================================================

        Console.WriteLine("--- 测试1：Add + Count ----")
        Dim myList As New VelreDex.ListCOM.ListCOM
        ' The chained calls rely on Add returning the list itself, so three Adds on a new list
        ' should give Count 3.
        myList.Add("A").Add("B").Add("C")
        Console.WriteLine($"  Count={myList.Count}")
        PassIf(myList.Count = 3, passCount, failCount, "Add 3个")
        Console.WriteLine("")

        Console.WriteLine("--- 测试2：Insert ----")
        Dim il As New VelreDex.ListCOM.ListCOM
        il.Add("A").Add("C")
        ' Inserting at 1 into A,C shifts C right, so the expected order is A,B,C with B at
        ' zero-based index 1.
        il.Insert(1, "B")
        Console.WriteLine($"  [0]={il.GetValue(0)}, [1]={il.GetValue(1)}, [2]={il.GetValue(2)}")
        PassIf(il.GetValue(1) = "B", passCount, failCount, "Insert B在索引1")
        PassIf(il.Count = 3, passCount, failCount, "Insert后3个")
        Console.WriteLine("")

        Console.WriteLine("--- 测试3：Remove/RemoveAt ----")
        Dim rl As New VelreDex.ListCOM.ListCOM
        rl.Add("A").Add("B").Add("C").Add("B")
        ' The list holds B twice; the checks expect Remove to drop only the first match, leaving
        ' A,C,B with Count 3.
        rl.Remove("B")
        Console.WriteLine($"  Remove(B)后 Count={rl.Count}, [0]={rl.GetValue(0)}, [1]={rl.GetValue(1)}")
        PassIf(rl.Count = 3, passCount, failCount, "Remove后3个")
        PassIf(rl.GetValue(0) = "A", passCount, failCount, "首个=A")
        ' After Remove the list is A,C,B, so removing index 0 should leave C at the front; B there
        ' would mean Remove had taken the last B instead.
        rl.RemoveAt(0)
        Console.WriteLine($"  RemoveAt(0)后 [0]={rl.GetValue(0)}")
        PassIf(rl.GetValue(0) = "C", passCount, failCount, "RemoveAt后首个=C")
        Console.WriteLine("")

        Console.WriteLine("--- 测试4：SetValue/GetValue ----")
        Dim sl As New VelreDex.ListCOM.ListCOM
        sl.Add("X").Add("Y").Add("Z")
        ' SetValue replaces in place without changing Count; only index 1 is expected to differ
        ' afterwards.
        sl.SetValue(1, "YYY")
        Console.WriteLine($"  [1]={sl.GetValue(1)}")
        PassIf(sl.GetValue(1) = "YYY", passCount, failCount, "SetValue")
        Console.WriteLine("")

        Console.WriteLine("--- 测试5：IndexOf/LastIndexOf/Contains ----")
        Dim ii As New VelreDex.ListCOM.ListCOM
        ii.Add("A").Add("B").Add("A").Add("C")
        ' With A at indexes 0 and 2, IndexOf should stop at the first hit and LastIndexOf at the
        ' last; Z is absent, so Contains must return False rather than throw.
        Dim idx = ii.IndexOf("A")
        Dim lidx = ii.LastIndexOf("A")
        Dim hasC = ii.Contains("C")
        Dim hasZ = ii.Contains("Z")
        Console.WriteLine($"  IndexOf(A)={idx}, LastIndexOf(A)={lidx}, Contains(C)={hasC}, Contains(Z)={hasZ}")
        PassIf(idx = 0, passCount, failCount, "IndexOf=0")
        PassIf(lidx = 2, passCount, failCount, "LastIndexOf=2")
        PassIf(hasC = True, passCount, failCount, "Contains(C)=True")
        PassIf(hasZ = False, passCount, failCount, "Contains(Z)=False")
        Console.WriteLine("")

        Console.WriteLine("--- 测试6：Last/LastOrDefault ----")
        Dim nl As New VelreDex.ListCOM.ListCOM
        ' Integers are stored here, so Last is compared with the number 30, not the text 30.
        nl.Add(10).Add(20).Add(30)
        Dim lastVal = nl.Last()
        Console.WriteLine($"  Last={lastVal}")
        PassIf(lastVal = 30, passCount, failCount, "Last=30")
        Dim emptyLC As New VelreDex.ListCOM.ListCOM
        ' On an empty list LastOrDefault is expected to return the supplied fallback unchanged
        ' instead of raising an error.
        Dim defVal = emptyLC.LastOrDefault("EMPTY")
        Console.WriteLine($"  空List LastOrDefault={defVal}")
        PassIf(defVal = "EMPTY", passCount, failCount, "空List默认值")
        Console.WriteLine("")

        Console.WriteLine("--- 测试7：Distinct ----")
        Dim dl As New VelreDex.ListCOM.ListCOM
        dl.Add("A").Add("B").Add("A").Add("C").Add("B")
        ' A,B,A,C,B has three distinct values, so Distinct should return a list of 3; the check
        ' reads the returned list, not dl.
        Dim dlDis = dl.Distinct()
        Console.WriteLine($"  Distinct后 Count={dlDis.Count}")
        PassIf(dlDis.Count = 3, passCount, failCount, "去重3个")
        Console.WriteLine("")

        Console.WriteLine("--- 测试8：Clone ----")
        Dim cl As New VelreDex.ListCOM.ListCOM
        cl.Add("A").Add("B").Add("C")
        ' Changing slot 0 of the clone must leave cl untouched, so the clone is expected to have
        ' its own storage for top-level items.
        Dim cloned = cl.Clone()
        cloned.SetValue(0, "X")
        Console.WriteLine($"  原始[0]={cl.GetValue(0)}, 克隆[0]={cloned.GetValue(0)}")
        PassIf(cl.GetValue(0) = "A", passCount, failCount, "原未变=A")
        PassIf(cloned.GetValue(0) = "X", passCount, failCount, "克隆=X")
        Console.WriteLine("")

        ' ============================================================
        ' 多列/合并操作
        ' ============================================================

        Console.WriteLine("--- 测试9：AddRange ----")
        Dim ar1 As New VelreDex.ListCOM.ListCOM
        ar1.Add("A")
        Dim ar2 As New VelreDex.ListCOM.ListCOM
        ar2.Add("B").Add("C").Add("D")
        ' The trailing arguments are passed as False, 0 and an empty string; the checks only
        ' expect ar2's three items appended after A, so index 3 holds D.
        ar1.AddRange(ar2, False, False, False, 0, "")
        Console.WriteLine($"  AddRange后 Count={ar1.Count}")
        PassIf(ar1.Count = 4, passCount, failCount, "4个元素")
        PassIf(ar1.GetValue(3) = "D", passCount, failCount, "末尾=D")
        Console.WriteLine("")

        Console.WriteLine("--- 测试10：Merge ----")
        Dim m1 As New VelreDex.ListCOM.ListCOM
        m1.Add("A").Add("B")
        Dim m2 As New VelreDex.ListCOM.ListCOM
        m2.Add("B").Add("C")
        ' Without deduplication, A,B plus B,C keeps both B entries for a count of 4.
        Dim mr = m1.Merge(m2, False)
        Console.WriteLine($"  Merge(不去重) Count={mr.Count}")
        PassIf(mr.Count = 4, passCount, failCount, "不去重4个")
        ' Fresh lists are built for the deduplicating case, so its expected count does not depend
        ' on what the first Merge left in m1 or m2.
        Dim m3 As New VelreDex.ListCOM.ListCOM
        m3.Add("A").Add("B")
        Dim m4 As New VelreDex.ListCOM.ListCOM
        m4.Add("B").Add("C")
        ' With deduplication the shared B counts once: A,B,C gives 3.
        Dim mrDis = m3.Merge(m4, True)
        Console.WriteLine($"  Merge(去重) Count={mrDis.Count}")
        PassIf(mrDis.Count = 3, passCount, failCount, "去重3个")
        Console.WriteLine("")

        ' ============================================================
        ' 切片操作
        ' ============================================================

        Console.WriteLine("--- 测试11：GetRange ----")
        Dim gl As New VelreDex.ListCOM.ListCOM
        gl.Add(10).Add(20).Add(30).Add(40).Add(50)
        ' GetRange takes a zero-based start and a count: start 1, count 3 over 10..50 yields
        ' 20,30,40.
        Dim gr = gl.GetRange(1, 3, False)
        Console.WriteLine($"  GetRange(1,3) Count={gr.Count}, [0]={gr.GetValue(0)}")
        PassIf(gr.Count = 3, passCount, failCount, "3个")
        PassIf(gr.GetValue(0) = 20, passCount, failCount, "首=20")
        Console.WriteLine("")

        Console.WriteLine("--- 测试11b：GetRange takeNot ----")
        Dim gl2 As New VelreDex.ListCOM.ListCOM
        gl2.Add(10).Add(20).Add(30).Add(40).Add(50)
        ' With the inverting flag, the range (1,2) covers 20 and 30, and the result is everything
        ' else: 10,40,50.
        Dim grNot = gl2.GetRange(1, 2, True)
        Console.WriteLine($"  GetRange(1,2,True) Count={grNot.Count}")
        PassIf(grNot.Count = 3, passCount, failCount, "取反3个")
        PassIf(grNot.GetValue(0) = 10, passCount, failCount, "首=10")
        Console.WriteLine("")


        Console.WriteLine("--- 测试12：Slice(1,3) ----")
        Dim sl2 As New VelreDex.ListCOM.ListCOM
        sl2.Add("A").Add("B").Add("C").Add("D").Add("E")
        ' Slice here is zero-based with an exclusive end: 1 to 3 over A..E yields only B and C.
        Dim sr = sl2.Slice(1, 3, 1, False)
        Console.WriteLine($"  Slice(1,3) Count={sr.Count}")
        PassIf(sr.Count = 2, passCount, failCount, "2个(B,C)")
        PassIf(sr.GetValue(0) = "B", passCount, failCount, "首=B")
        Console.WriteLine("")

        Console.WriteLine("--- 测试12b：Slice(1,3,1,True) ----")
        ' sl2 is reused, so this assumes the previous Slice did not change it; inverting B,C
        ' leaves A,D,E.
        Dim srNot = sl2.Slice(1, 3, 1, True)
        Console.WriteLine($"  Slice(1,3,1,True) Count={srNot.Count}")
        PassIf(srNot.Count = 3, passCount, failCount, "取反3个")
        PassIf(srNot.GetValue(0) = "A" AndAlso srNot.GetValue(1) = "D", passCount, failCount, "A,D,E")
        Console.WriteLine("")


        Console.WriteLine("--- 测试12c：SliceFlex 灵活切片 ---")
        Dim sf6 As New VelreDex.ListCOM.ListCOM
        ' All SliceFlex checks below share sf6 and assume it still holds six items A..F, so each
        ' call is expected to return a new list rather than trim sf6.
        sf6.Add("A").Add("B").Add("C").Add("D").Add("E").Add("F")

        ' 1:3 → [A, B, C]
        Dim sfg1 = sf6.SliceFlex("1:3", False)
        ' Unlike Slice, the spec 1:3 is read as one-based and inclusive at both ends, so it picks
        ' positions 1, 2 and 3: A,B,C.
        Console.WriteLine($"  SliceFlex 1:3 Count={sfg1.Count}")
        PassIf(sfg1.Count = 3, passCount, failCount, "1:3 → 3个")
        PassIf(sfg1.GetValue(0) = "A" AndAlso sfg1.GetValue(2) = "C", passCount, failCount, "1:3 → A,B,C")

        ' -2: → [E, F]
        Dim sfg2 = sf6.SliceFlex("-2:", False)
        ' A negative start counts from the end: -2 on six items starts at E, and the open end runs
        ' through F.
        Console.WriteLine($"  SliceFlex -2: Count={sfg2.Count}")
        PassIf(sfg2.Count = 2, passCount, failCount, "-2: → 2个")
        PassIf(sfg2.GetValue(1) = "F", passCount, failCount, "-2: 末元素=F")

        ' :3 → [A, B, C]
        Dim sfg3 = sf6.SliceFlex(":3", False)
        ' :3 leaves the start open, so it begins at the first item and stops after position 3.
        Console.WriteLine($"  SliceFlex :3 Count={sfg3.Count}")
        PassIf(sfg3.Count = 3, passCount, failCount, ":3 → 3个")

        ' :-1 → [A, B, C, D, E]  （只排除最后一个）
        Dim sfg4 = sf6.SliceFlex(":-1", False)
        ' A negative end trims from the tail: :-1 on six items stops before F and yields A..E,
        ' five items.
        Console.WriteLine($"  SliceFlex :-1 Count={sfg4.Count}")
        PassIf(sfg4.Count = 5, passCount, failCount, ":-1 → 5个")
        PassIf(sfg4.GetValue(4) = "E", passCount, failCount, ":-1 末元素=E")

        ' 2,4:6 → [B, D, E, F]
        Dim sfg5 = sf6.SliceFlex("2,4:6", False)
        ' Comma-separated parts are joined in order: 2 gives B and 4:6 gives D,E,F, so four items
        ' with B first and D second.
        Console.WriteLine($"  SliceFlex 2,4:6 Count={sfg5.Count}")
        PassIf(sfg5.Count = 4, passCount, failCount, "2,4:6 → 4个")
        PassIf(sfg5.GetValue(0) = "B" AndAlso sfg5.GetValue(1) = "D", passCount, failCount, "2,4:6 → B,D,E,F")

        ' 空 / ":"
        Dim sfg6a = sf6.SliceFlex("", False)
        ' An empty spec, like a bare colon, is expected to select the whole list.
        Console.WriteLine($"  SliceFlex 空 Count={sfg6a.Count}")
        PassIf(sfg6a.Count = 6, passCount, failCount, "空=全取6个")
        Dim sfg6b = sf6.SliceFlex(":", False)
        PassIf(sfg6b.Count = 6, passCount, failCount, "': '=全取6个")


        ' --- takeNot: 反向取范围（负缩小）---
        Dim sfg7 = sf6.SliceFlex("1:3", True)
        ' With the inverting flag, the complement of positions 1..3 is kept: D,E,F.
        Console.WriteLine($"  SliceFlex 1:3 takeNot Count={sfg7.Count}")
        PassIf(sfg7.Count = 3, passCount, failCount, "1:3 takeNot → 3个")
        PassIf(sfg7.GetValue(0) = "D" AndAlso sfg7.GetValue(2) = "F", passCount, failCount, "1:3 takeNot → D,E,F")

        ' The complement of :-1 is just the last item, F.
        Dim sfg7b = sf6.SliceFlex(":-1", True)
        Console.WriteLine($"  SliceFlex :-1 takeNot Count={sfg7b.Count}")
        PassIf(sfg7b.Count = 1, passCount, failCount, ":-1 takeNot → 1个")
        PassIf(sfg7b.GetValue(0) = "F", passCount, failCount, ":-1 takeNot → F")

        ' --- takeNot 空 → 空列表 ---
        Dim sfg7c = sf6.SliceFlex("", True)
        ' An empty spec means everything, so its complement is an empty list rather than all six
        ' items.
        PassIf(sfg7c.Count = 0, passCount, failCount, "空 takeNot → 0个")


        ' --- 单索引 / 负数单索引 → 返回单元素 List ---
        Dim sfs1 = sf6.SliceFlex("3", False)
        ' A single position still returns a one-item list; 3 is one-based and gives C, whereas
        ' GetValue(3) would give D.
        PassIf(sfs1.Count = 1 AndAlso sfs1.GetValue(0) = "C", passCount, failCount, "3 → C")
        Dim sfs2 = sf6.SliceFlex("-1", False)
        ' -1 as a single position is the last item, F.
        PassIf(sfs2.Count = 1 AndAlso sfs2.GetValue(0) = "F", passCount, failCount, "-1 → F")
        Console.WriteLine("")


        ' ============================================================
        ' 删除/删除范围/排序
        ' ============================================================

        Console.WriteLine("--- 测试13：RemoveRange ----")
        Dim rr As New VelreDex.ListCOM.ListCOM
        rr.Add("A").Add("B").Add("C").Add("D").Add("E")
        ' RemoveRange takes a zero-based start and a count: removing 2 from index 1 drops B and C,
        ' leaving A,D,E.
        rr.RemoveRange(1, 2)
        Console.WriteLine($"  RemoveRange(1,2) Count={rr.Count}, [0]={rr.GetValue(0)}, [1]={rr.GetValue(1)}")
        PassIf(rr.Count = 3, passCount, failCount, "删后3个")
        PassIf(rr.GetValue(1) = "D", passCount, failCount, "[1]=D")
        Console.WriteLine("")

        Console.WriteLine("--- 测试14：SortDescending ----")
        Dim sdl As New VelreDex.ListCOM.ListCOM
        sdl.Add(3).Add(1).Add(4).Add(1).Add(5)
        ' The returned list is read, not sdl; for 3,1,4,1,5 the largest value, 5, must come first.
        Dim sdesc = sdl.SortDescending()
        Console.Write("  SortDescending: ")
        ' This single-line loop prints every sorted value followed by a space.
        For si = 0 To sdesc.Count - 1 : Console.Write(sdesc.GetValue(si) & " ") : Next
        Console.WriteLine("")
        PassIf(sdesc.GetValue(0) = 5, passCount, failCount, "首=5")
        Console.WriteLine("")

        ' ============================================================
        ' 文本过滤
        ' ============================================================

        Console.WriteLine("--- 测试15：FilterByText ----")
        Dim ft As New VelreDex.ListCOM.ListCOM
        ft.Add("apple").Add("banana").Add("apricot").Add("cherry")
        ' Of the four words only apple and apricot contain ap, so 2 matches are expected.
        Dim ftr = ft.FilterByText("ap", True, ";", ",")
        Console.WriteLine($"  FilterByText('ap') Count={ftr.Count}")
        PassIf(ftr.Count = 2, passCount, failCount, "2个匹配")
        Console.WriteLine("")

        Console.WriteLine("--- 测试15b：FilterNotByText ----")
        Dim fnt As New VelreDex.ListCOM.ListCOM
        fnt.Add("apple").Add("banana").Add("apricot").Add("cherry")
        ' On the same words, the inverse filter keeps banana and cherry.
        Dim fntr = fnt.FilterNotByText("ap", True, ";", ",")
        Console.WriteLine($"  FilterNotByText('ap') Count={fntr.Count}")
        PassIf(fntr.Count = 2, passCount, failCount, "2个不匹配")
        Console.WriteLine("")

        Console.WriteLine("--- 测试16：FilterByPattern(^A) ----")
        Dim rt As New VelreDex.ListCOM.ListCOM
        rt.Add("A001").Add("B002").Add("A003").Add("C004")
        ' ^A is a regular expression anchored at the start of the text, so A001 and A003 match and
        ' the other two codes do not.
        Dim rtr = rt.FilterByPattern("^A", True, Nothing, ";", ",")
        Console.WriteLine($"  FilterByPattern('^A') Count={rtr.Count}")
        PassIf(rtr.Count = 2, passCount, failCount, "2个A开头")
        Console.WriteLine("")

        ' ============================================================
        ' 查找/筛选
        ' ============================================================

        Console.WriteLine("--- 测试17：FindByText/FindIndexByText ----")
        Dim finderl As New VelreDex.ListCOM.ListCOM
        finderl.Add("A").Add("B").Add("C")
        ' FindByText returns the matched value and FindIndexByText its zero-based position, so B
        ' gives B and 1.
        Dim foundVal = finderl.FindByText("B", True, False)
        Dim foundIdx = finderl.FindIndexByText("B", True, False)
        Console.WriteLine($"  FindByText('B')={foundVal}, FindIndexByText('B')={foundIdx}")
        PassIf(foundVal = "B", passCount, failCount, "找到B")
        PassIf(foundIdx = 1, passCount, failCount, "索引=1")
        Console.WriteLine("")

        Console.WriteLine("--- 测试18：FilterNotEmpty ----")
        Dim nel As New VelreDex.ListCOM.ListCOM
        nel.Add("A").Add("").Add("B").Add(Nothing).Add("C")
        ' Both the empty string and Nothing are expected to be dropped, leaving A,B,C.
        Dim nefr = nel.FilterNotEmpty(True)
        Console.WriteLine($"  FilterNotEmpty Count={nefr.Count}")
        PassIf(nefr.Count = 3, passCount, failCount, "3个非空")
        Console.WriteLine("")

        ' ============================================================
        ' 合并集合
        ' ============================================================

        Console.WriteLine("--- 测试19：Union/Intersect/Except ----")
        Dim su1 As New VelreDex.ListCOM.ListCOM
        su1.Add(1).Add(2).Add(3).Add(4)
        Dim su2 As New VelreDex.ListCOM.ListCOM
        su2.Add(3).Add(4).Add(5).Add(6)
        ' For {1,2,3,4} and {3,4,5,6}, Union has 6 distinct values, Intersect keeps 3 and 4, and
        ' Except keeps 1 and 2. su1 is reused by all three calls, so each assumes the earlier ones
        ' left it unchanged.
        Dim uRes = su1.Union(su2, False, False, False)
        Dim iRes = su1.Intersect(su2, False, False, False)
        Dim eRes = su1.Except(su2, False, False, False)
        Console.WriteLine($"  Union={uRes.Count}, Intersect={iRes.Count}, Except={eRes.Count}")
        PassIf(uRes.Count = 6, passCount, failCount, "Union=6")
        PassIf(iRes.Count = 2, passCount, failCount, "Intersect=2")
        PassIf(eRes.Count = 2, passCount, failCount, "Except=2")
        Console.WriteLine("")

        ' ============================================================
        ' 文本处理
        ' ============================================================

        Console.WriteLine("--- 测试20：TextReplace ----")
        Dim tr As New VelreDex.ListCOM.ListCOM
        tr.Add("A").Add("B").Add("A").Add("C")
        ' Items equal to A become Z, so indexes 0 and 2 change while B and C stay as they are.
        Dim trr = tr.TextReplace("A", "Z", False)
        Console.Write("  TextReplace A→Z: ")
        For ti = 0 To trr.Count - 1 : Console.Write(trr.GetValue(ti) & " ") : Next
        Console.WriteLine("")
        PassIf(trr.GetValue(0) = "Z" AndAlso trr.GetValue(2) = "Z", passCount, failCount, "A全替Z")
        Console.WriteLine("")

        Console.WriteLine("--- 测试21：TextToUpper/TextToLower ----")
        Dim tu As New VelreDex.ListCOM.ListCOM
        tu.Add("abc").Add("DeF").Add("XYZ")
        ' The return value is ignored here, so the check relies on TextToUpper changing tu itself.
        tu.TextToUpper()
        Console.WriteLine($"  ToUpper后 [0]={tu.GetValue(0)}, [1]={tu.GetValue(1)}")
        PassIf(tu.GetValue(0) = "ABC", passCount, failCount, "ToUpper")
        Dim tl As New VelreDex.ListCOM.ListCOM
        tl.Add("ABC").Add("DeF").Add("XYZ")
        ' The same in-place expectation holds for TextToLower: mixed-case DeF should come out as
        ' def.
        tl.TextToLower()
        Console.WriteLine($"  ToLower后 [0]={tl.GetValue(0)}, [1]={tl.GetValue(1)}")
        PassIf(tl.GetValue(1) = "def", passCount, failCount, "ToLower")
        Console.WriteLine("")

        Console.WriteLine("--- 测试22：TextTrimAll ----")
        Dim tt As New VelreDex.ListCOM.ListCOM
        tt.Add("  A  ").Add(" B ").Add("C")
        ' Unlike the case calls, the trimmed values are read from the returned list; the quotes in
        ' the output make any leftover spaces visible.
        Dim ttr = tt.TextTrimAll()
        Console.WriteLine($"  Trim[0]='{ttr.GetValue(0)}', [1]='{ttr.GetValue(1)}'")
        PassIf(ttr.GetValue(0) = "A" AndAlso ttr.GetValue(1) = "B", passCount, failCount, "已trim")
        Console.WriteLine("")

        Console.WriteLine("--- 测试23：JoinText ----")
        Dim jl As New VelreDex.ListCOM.ListCOM
        jl.Add("A").Add("B").Add("C")
        ' Joining three items with a comma must add no leading or trailing separator: A,B,C.
        Dim jr = jl.JoinText(",", True, "", "")
        Console.WriteLine($"  JoinText: '{jr}'")
        PassIf(jr = "A,B,C", passCount, failCount, "A,B,C")
        Console.WriteLine("")

        ' ============================================================
        ' 计算/转换
        ' ============================================================

        Console.WriteLine("--- 测试24：Calc ----")
        Dim cnl As New VelreDex.ListCOM.ListCOM
        cnl.Add(10).Add(20).Add(30)
        ' Adding 5 to each of 10,20,30 gives 15,25,35; the check tests the first and last values.
        Dim cnr = cnl.Calc("+", 5, -1)
        Console.Write("  Calc +5: ")
        For ci = 0 To cnr.Count - 1 : Console.Write(cnr.GetValue(ci) & " ") : Next
        Console.WriteLine("")
        PassIf(cnr.GetValue(0) = 15 AndAlso cnr.GetValue(2) = 35, passCount, failCount, "10+5=15, 30+5=35")
        Console.WriteLine("")

        Console.WriteLine("--- 测试25：From2DArray/To2DArray ----")
        ' VB array bounds are upper indexes, so (2,1) makes 3 rows by 2 columns.
        Dim arr3x2(2, 1) As Object ' 3行2列
        arr3x2(0, 0) = "A" : arr3x2(0, 1) = 1
        arr3x2(1, 0) = "B" : arr3x2(1, 1) = 2
        arr3x2(2, 0) = "C" : arr3x2(2, 1) = 3
        Dim lc2d As New VelreDex.ListCOM.ListCOM
        ' From2DArray is called on an instance, but its result is assigned back, so lc2d ends up
        ' as the returned list with one item per row.
        lc2d = lc2d.From2DArray(arr3x2)
        Console.WriteLine($"  From2DArray Count={lc2d.Count}")
        PassIf(lc2d.Count = 3, passCount, failCount, "3行")
        ' TryCast yields Nothing instead of throwing when the row is not a nested ListCOM, so the
        ' test can record a failure and continue.
        Dim firstRow = TryCast(lc2d.GetValue(0), VelreDex.ListCOM.ListCOM)
        If firstRow IsNot Nothing Then
            PassIf(firstRow.GetValue(0) = "A" AndAlso firstRow.GetValue(1) = 1, passCount, failCount, "首行=A,1")
        Else
            Fail(passCount, failCount, "首行非ListCOM")
        End If
        Console.WriteLine("")

        ' ============================================================
        ' 分组/统计
        ' ============================================================

        Console.WriteLine("--- 测试26：GroupByValue ----")
        Dim gbl As New VelreDex.ListCOM.ListCOM
        gbl.Add("A").Add("B").Add("A").Add("C").Add("B").Add("A")
        ' The checks expect three groups keyed in lower case, so A,B,A,C,B,A should group under a,
        ' b and c.
        Dim gbrv = gbl.GroupByValue(False, True, False)
        Console.WriteLine($"  GroupByValue: {gbrv.Count}组")
        PassIf(gbrv.Count = 3, passCount, failCount, "3组(a,b,c)")
        ' 检查a组有3个
        If gbrv.ContainsKey("a") Then
            ' Group a should hold the three A entries; the value is type-checked before CType, so
            ' a non-list value goes to Fail instead of raising an InvalidCastException.
            Dim aVal = gbrv("a")
            If TypeOf aVal Is VelreDex.ListCOM.ListCOM Then
                Console.WriteLine($"  a组: {CType(aVal, VelreDex.ListCOM.ListCOM).Count}个")
                PassIf(CType(aVal, VelreDex.ListCOM.ListCOM).Count = 3, passCount, failCount, "a组3个")
            Else
                Fail(passCount, failCount, "a组非ListCOM")
            End If
        Else
            ' Without an a key the block records a failure instead of indexing a missing key.
            Fail(passCount, failCount, "无a组")
        End If
        Console.WriteLine("")

        Console.WriteLine("--- 测试27：GroupByBatch ----")
        Dim bg2 As New VelreDex.ListCOM.ListCOM
        For bi = 1 To 10
            bg2.Add(bi)
        Next
        ' Ten items in batches of 3 give ceiling(10/3) = 4 groups: three groups of 3 and a final
        ' group of 1.
        Dim bgr = bg2.GroupByBatch(3)
        Console.WriteLine($"  GroupByBatch(3): {bgr.Count}组")
        PassIf(bgr.Count = 4, passCount, failCount, "4组(3+3+3+1)")
        Console.WriteLine("")

        Console.WriteLine("--- 测试28：CountByText ----")
        Dim ctl As New VelreDex.ListCOM.ListCOM
        ctl.Add("apple").Add("banana").Add("apricot").Add("cherry").Add("avocado")
        ' apple and apricot contain ap; avocado has a and p but not next to each other, so the
        ' count is 2.
        Dim ctCnt = ctl.CountByText("ap", True, False)
        Console.WriteLine($"  CountByText('ap')={ctCnt}")
        PassIf(ctCnt = 2, passCount, failCount, "2个含ap")
        Console.WriteLine("")

        Console.WriteLine("--- 测试29：Flatten ----")
        Dim fll As New VelreDex.ListCOM.ListCOM
        Dim fl1 As New VelreDex.ListCOM.ListCOM
        fl1.Add("A").Add("B")
        Dim fl2 As New VelreDex.ListCOM.ListCOM
        fl2.Add("C").Add("D")
        fll.Add(fl1).Add(fl2).Add("E")
        ' Two nested lists of two items, plus the loose E, flatten to A,B,C,D,E, which is five
        ' items.
        Dim flr = fll.Flatten(True)
        Console.WriteLine($"  Flatten(递归) Count={flr.Count}")
        PassIf(flr.Count = 5, passCount, failCount, "5个(A,B,C,D,E)")
        Console.WriteLine("")

        ' ============================================================
        ' 输出
        ' ============================================================

        Console.WriteLine("--- 测试30：ToArray1D ----")
        Dim a1l As New VelreDex.ListCOM.ListCOM
        a1l.Add("X").Add("Y").Add("Z")
        ' The result is typed as Object, so it is checked as an Array before DirectCast and then
        ' read through GetLength and GetValue.
        Dim a1dArr = a1l.ToArray1D(0)
        If TypeOf a1dArr Is Array Then
            Dim arrA1 = DirectCast(a1dArr, Array)
            Console.WriteLine($"  ToArray1D(0): {arrA1.GetLength(0)}个, [0]={arrA1.GetValue(0)}")
            PassIf(arrA1.GetLength(0) = 3, passCount, failCount, "3个")
            PassIf(arrA1.GetValue(0) = "X", passCount, failCount, "[0]=X")
        Else
            Fail(passCount, failCount, "非数组")
        End If
        Console.WriteLine("")

        ' ============================================================
        ' LCTo 万能转换器测试
        ' ============================================================

        Console.WriteLine("====== LCTo 万能转换器 ======")

        ' --- 准备源数据 ---
        Dim lcto_src As New VelreDex.ListCOM.ListCOM


        ' 添加3个元素
        lcto_src.Add("A")
        ' lcto_src holds A,B,C and is shared by every LCTo test; each expects length 3, so LCTo is
        ' assumed to leave the source unchanged.
        lcto_src.Add("B")
        lcto_src.Add("C")


        ' --- 测试1: LCTo("1d") — 一维 ---
        Console.WriteLine("")
        Console.WriteLine("--- LCTo(""1d"") → 一维 ---")
        ' The format string picks the output shape; 1d should give a rank-1 array of 3 whose first
        ' element prints as A.
        Dim a1d = lcto_src.LCTo("1d", 0, False)
        If TypeOf a1d Is Array Then
            Dim arr = DirectCast(a1d, Array)
            PassIf(arr.Rank = 1, passCount, failCount, "1d 是一维")
            PassIf(arr.Length = 3, passCount, failCount, $"1d 长度=3 实际={arr.Length}")
            PassIf(arr.GetValue(0).ToString() = "A", passCount, failCount, "1d 首元素=A")
        Else
            Fail(passCount, failCount, "1d 非数组")
        End If

        ' --- 测试: LCTo("arr") — "arr" 别名 ---
        Console.WriteLine("")
        Console.WriteLine("--- LCTo(""arr"") 别名 ---")
        ' arr is checked as another name for the one-dimensional form, by length only.
        Dim aarr = lcto_src.LCTo("arr", 0, False)
        If TypeOf aarr Is Array Then
            PassIf(DirectCast(aarr, Array).Length = 3, passCount, failCount, "arr 别名 长度=3")
        Else
            Fail(passCount, failCount, "arr 别名 非数组")
        End If

        ' --- 测试2: LCTo("str") — 一维字符串数组 ---
        Console.WriteLine("")
        Console.WriteLine("--- LCTo(""str"") → String() ---")
        ' str is expected to give a rank-1 array of the same three values; string is checked next
        ' as its alias.
        Dim astr = lcto_src.LCTo("str", 0, False)
        If TypeOf astr Is Array Then
            Dim arrStr = DirectCast(astr, Array)
            PassIf(arrStr.Rank = 1, passCount, failCount, "str 是一维")
            PassIf(arrStr.Length = 3, passCount, failCount, $"str 长度=3 实际={arrStr.Length}")
            PassIf(arrStr.GetValue(0).ToString() = "A", passCount, failCount, "str 首元素=A")
        Else
            Fail(passCount, failCount, "str 非数组")
        End If

        ' --- 测试: LCTo("string") — "string" 别名 ---
        Console.WriteLine("")
        Console.WriteLine("--- LCTo(""string"") 别名 ---")
        Dim astring = lcto_src.LCTo("string", 0, False)
        If TypeOf astring Is Array Then
            PassIf(DirectCast(astring, Array).Length = 3, passCount, failCount, "string 别名 长度=3")
        Else
            Fail(passCount, failCount, "string 别名 非数组")
        End If

        ' --- 测试3: LCTo("coll") — COM集合 ---
        Console.WriteLine("")
        Console.WriteLine("--- LCTo(""coll"") → Collection ---")
        ' For the collection forms only a non-Nothing result is checked, because the returned
        ' object is not read further.
        Dim acoll = lcto_src.LCTo("coll", 0, False)
        PassIf(acoll IsNot Nothing, passCount, failCount, "coll 非空")

        ' --- 测试: LCTo("collection") — "collection" 别名 ---
        Console.WriteLine("")
        Console.WriteLine("--- LCTo(""collection"") 别名 ---")
        Dim acollection = lcto_src.LCTo("collection", 0, False)
        PassIf(acollection IsNot Nothing, passCount, failCount, "collection 别名 非空")

        ' --- 测试4: LCTo("listbox") — 二维可编辑数组 ---
        Console.WriteLine("")
        Console.WriteLine("--- LCTo(""listbox"") → ListBox数组 ---")
        ' The list-box form is two-dimensional with one row per item, so GetLength(0) should be 3.
        Dim alb = lcto_src.LCTo("listbox", 0, False)
        If TypeOf alb Is Array Then
            Dim arrLB = DirectCast(alb, Array)
            PassIf(arrLB.Rank = 2, passCount, failCount, "listbox 是二维")
            PassIf(arrLB.GetLength(0) = 3, passCount, failCount, $"listbox 行数=3 实际={arrLB.GetLength(0)}")
        Else
            Fail(passCount, failCount, "listbox 非数组")
        End If

        ' --- 测试: LCTo("lb") — "lb" 别名 ---
        Console.WriteLine("")
        Console.WriteLine("--- LCTo(""lb"") 别名 ---")
        ' The lb alias is checked only for rank 2, not for its row count.
        Dim alb2 = lcto_src.LCTo("lb", 0, False)
        If TypeOf alb2 Is Array Then
            PassIf(DirectCast(alb2, Array).Rank = 2, passCount, failCount, "lb 别名 是二维")
        Else
            Fail(passCount, failCount, "lb 别名 非数组")
        End If

        ' --- 测试: LCTo 默认1d ---
        Console.WriteLine("")
        Console.WriteLine("--- LCTo() 省略 → 默认1d ---")
        Dim adefault = lcto_src.LCTo("1d", 0, False)
        If TypeOf adefault Is Array Then
            PassIf(DirectCast(adefault, Array).Length = 3, passCount, failCount, "默认1d 长度=3")
        Else
            Fail(passCount, failCount, "默认1d 非数组")
        End If

        ' --- 测试: 不支持的 to_ → 抛异常 ---
        Console.WriteLine("")
        Console.WriteLine("--- LCTo(""xyz"") 不支持 → 异常 ---")
        Try
            ' An unknown format is expected to throw. If the call returns, the next line records a
            ' failure; the bare Catch turns any exception into a pass.
            lcto_src.LCTo("xyz", 0, False)
            Fail(passCount, failCount, "不支持 应抛异常")
        Catch
            PassIf(True, passCount, failCount, "不支持 抛异常")
        End Try


        ' ============================================================
        ' LCFrom 万能输入器测试
        ' ============================================================

        Console.WriteLine("")
        Console.WriteLine("====== LCFrom 万能输入器 ======")

        ' --- 测试1: LCFrom(1D数组, "1d") ---
        Console.WriteLine("")
        Console.WriteLine("--- LCFrom(1D数组, ""1d"") ---")
        Dim lf1 As New VelreDex.ListCOM.ListCOM
        Dim arr1D As Object = New String() {"X", "Y", "Z"}
        ' LCFrom fills the receiver itself, so Count and the default indexer are read from lf1
        ' after the call.
        lf1.LCFrom(arr1D, "1d")
        PassIf(lf1.Count = 3, passCount, failCount, $"1D→List Count=3 实际={lf1.Count}")
        PassIf(lf1(0).ToString() = "X", passCount, failCount, "1D→List 首元素=X")

        ' --- 测试2: LCFrom(1D数组, "arr") — "arr" 别名 ---
        Console.WriteLine("")
        Console.WriteLine("--- LCFrom(1D, ""arr"") 别名 ---")
        Dim lf1b As New VelreDex.ListCOM.ListCOM
        lf1b.LCFrom(arr1D, "arr")
        PassIf(lf1b.Count = 3, passCount, failCount, $"arr别名 Count=3 实际={lf1b.Count}")

        ' --- 测试3: LCFrom(2D数组, "2d") ---
        Console.WriteLine("")
        Console.WriteLine("--- LCFrom(2D数组, ""2d"") ---")
        Dim lf2 As New VelreDex.ListCOM.ListCOM
        Dim arr2x2(1, 1) As Object
        arr2x2(0, 0) = "A" : arr2x2(0, 1) = "B"
        arr2x2(1, 0) = "C" : arr2x2(1, 1) = "D"
        ' The check accepts any non-empty result, so it holds whether the 2x2 array becomes two
        ' row items or four cell items.
        lf2.LCFrom(arr2x2, "2d")
        PassIf(lf2.Count >= 1, passCount, failCount, $"2D→List Count>=1 实际={lf2.Count}")

        ' --- 测试4: LCFrom(2D数组, "array") — "array" 别名 ---
        Console.WriteLine("")
        Console.WriteLine("--- LCFrom(2D, ""array"") 别名 ---")
        Dim lf3 As New VelreDex.ListCOM.ListCOM
        lf3.LCFrom(arr2x2, "array")
        PassIf(lf3.Count >= 1, passCount, failCount, $"array别名 Count>=1 实际={lf3.Count}")

        ' --- 测试5: LCFrom(JSON, "") 自动识别 ---
        Console.WriteLine("")
        Console.WriteLine("--- LCFrom(JSON) 自动识别 ---")
        Dim lf4 As New VelreDex.ListCOM.ListCOM
        ' An empty source type leaves detection to LCFrom; a JSON array of two objects should give
        ' two items.
        lf4.LCFrom("[{""id"":1},{""id"":2}]", "")
        PassIf(lf4.Count = 2, passCount, failCount, $"JSON→List Count=2 实际={lf4.Count}")

        ' --- 测试7: LCFrom(JSON, "json") 显式 ---
        Console.WriteLine("")
        Console.WriteLine("--- LCFrom(JSON, ""json"") 显式 ---")
        Dim lf6 As New VelreDex.ListCOM.ListCOM
        ' With json named explicitly, a three-number array should give three items.
        lf6.LCFrom("[1,2,3]", "json")
        PassIf(lf6.Count = 3, passCount, failCount, $"JSON显式 Count=3 实际={lf6.Count}")

        ' --- 测试8: LCFrom(ListCOM源) 自动识别 ---
        Console.WriteLine("")
        Console.WriteLine("--- LCFrom(ListCOM) 自动识别 ---")
        Dim srcList As New VelreDex.ListCOM.ListCOM
        srcList.Add("P") : srcList.Add("Q")
        Dim lf7 As New VelreDex.ListCOM.ListCOM
        ' Another ListCOM as the source should copy its items in order, with P first.
        lf7.LCFrom(srcList, "")
        PassIf(lf7.Count = 2, passCount, failCount, $"List→List Count=2 实际={lf7.Count}")
        PassIf(lf7(0).ToString() = "P", passCount, failCount, "List→List 首元素=P")

        ' --- 测试9: LCFrom(1D数组) 空 from_ → 自动识别 ---
        Console.WriteLine("")
        Console.WriteLine("--- LCFrom(1D数组) 省略 from_ ---")
        Dim lf8 As New VelreDex.ListCOM.ListCOM
        ' The same 1D array with an empty source type must be detected as an array and give three
        ' items.
        lf8.LCFrom(arr1D, "")
        PassIf(lf8.Count = 3, passCount, failCount, $"自动识别1D Count=3 实际={lf8.Count}")

        ' --- 测试10: LCFrom(Nothing) → 不报错 ---
        Console.WriteLine("")
        Console.WriteLine("--- LCFrom(Nothing) → 不报错 ---")
        Dim lf9 As New VelreDex.ListCOM.ListCOM
        ' Nothing as input is expected to leave the list empty rather than throw.
        lf9.LCFrom(Nothing, "")
        PassIf(lf9.Count = 0, passCount, failCount, "Nothing→List Count=0")

        ' --- 测试11: LCFrom 链式调用 ---
        Console.WriteLine("")
        Console.WriteLine("--- LCFrom 链式调用 ---")
        Dim lf10 As New VelreDex.ListCOM.ListCOM
        Dim lf10r = lf10.LCFrom(arr1D, "1d")
        ' Is compares references, so this passes only when LCFrom returns the very instance it was
        ' called on.
        PassIf(lf10r Is lf10, passCount, failCount, "LCFrom 返回Me(链式)")

        ' --- 测试12: LCFrom 不支持的 from_ → 抛异常 ---
        Console.WriteLine("")
        Console.WriteLine("--- LCFrom(data, ""xyz"") 不支持 → 异常 ---")
        Try
            ' lf10 already holds data from the chained call; the unknown type xyz must still
            ' throw.
            lf10.LCFrom(arr1D, "xyz")
            Fail(passCount, failCount, "不支持 应抛异常")
        Catch
            PassIf(True, passCount, failCount, "不支持 抛异常")
        End Try


        ' ============================================================
        ' 汇总
        ' ============================================================

        Console.WriteLine("")
        Console.WriteLine("============================================")
        ' The total is passCount plus failCount, so it counts every PassIf and Fail call,
        ' including those made inside Catch blocks.
        Console.WriteLine($"测试完成：{passCount} PASS / {failCount} FAIL / 共 {passCount + failCount} 项")
        If failCount = 0 Then
            Console.WriteLine("★ 全部通过")
        Else
            Console.WriteLine($"!! {failCount} 项失败，请检查上方 [FAIL] 标记")
        End If
        Console.WriteLine("============================================")
        ' Waits for Enter so the results stay visible in a console window.
        Console.ReadLine()
    End Sub

    ' ==================== 辅助函数 ====================

    Private Sub PassIf(cond As Boolean, ByRef passCount As Integer, ByRef failCount As Integer, label As String)
        ' Prints the label with a PASS or FAIL tag and increments exactly one of the two ByRef
        ' counters, which are Main's own locals.
        If cond Then
            Console.WriteLine($"  [PASS] {label}")
            passCount += 1
        Else
            Console.WriteLine($"  [FAIL] {label}")
            failCount += 1
        End If
    End Sub

    ''' <summary>
    ''' Records a failure with no condition, for branches such as a wrong result type where nothing
    ''' can be compared; it prints the same FAIL tag as PassIf and leaves passCount as it is.
    ''' </summary>
    Private Sub Fail(ByRef passCount As Integer, ByRef failCount As Integer, label As String)
        Console.WriteLine($"  [FAIL] {label}")
        failCount += 1
    End Sub

End Module
End Namespace
