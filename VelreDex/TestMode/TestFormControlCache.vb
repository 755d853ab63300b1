' Runs an interactive console check of FormControlCache against a live VBA user form that
' ExcelHelper fetches from a running Excel session, printing [PASS]/[FAIL] for each assertion.
' Main builds one cache from the form and then runs the numbered tests in a fixed order. Counts
' captured early, such as listCount, directCount, recurCount and allCount, become the expected
' values for later comparisons, so reordering or dropping an early test changes what later tests
' check. Several tests write Tag and Text values to controls on the open form. The PassIf and Fail
' helpers tally results through ByRef counters, which feed the final summary.
Imports VelreDex.ExcelHelper
Imports VelreDex.FormControlCache
Imports VelreDex.ListCOM
Imports VelreDex.DictionaryCOM

Namespace TestMode
''' <summary>
''' FormControlCache + CtrlOp 完整测试（基于真实窗体字典）
'''
''' 测试项：
'''   1. BuildCache 构建
'''   2. GetStats / GetAllControls
'''   3. ListBox 父级诊断（Name ParentName ParentType ParentId）
'''   4. CtrlOp type_ / op_ / container / recursive
'''   5. 未归一化方法（FilterControls / GetControlBy / ExtractProperties / RefreshValues 等）
'''   6. 所有断言标注 [PASS] / [FAIL]
''' </summary>
Public Module TestFormControlCache

    ''' <summary>
    ''' The test is manual: it waits for the user to confirm the form is open, and returns early if
    ''' the user skips or the form cannot be obtained. Every later section reads from the single
    ''' cache that BuildCache fills in test 1.
    ''' </summary>
    Public Sub Main()
        ' Each assertion goes through PassIf or Fail, which update these two counters by
        ' reference, so their sum is the number of assertions that actually ran.
        Dim passCount As Integer = 0
        Dim failCount As Integer = 0

        ' One Stopwatch is restarted before BuildCache and stopped after it, so only cache
        ' construction is timed.
        Dim sw As New Stopwatch()
        ' This name is passed unchanged to GetUserForm, so it must match the form that is
        ' currently open in Excel.
        Dim formName As String = "昕熙报关自动化助手"
        ' The container that the recursive and container tests in sections four and five, test 18
        ' and test 27 are built around.
        Dim containerName As String = "Frame181"
        ' The ListBoxes expected under the container when searching recursively. Test 10 fails if
        ' any of them is missing, but extra names only produce warnings.
        Dim parentListBox As String() = {"ListBox45", "ListBox46", "ListBox47", "ListBox48"}

        Console.WriteLine("========== FormControlCache + CtrlOp 测试 ==========")
        Console.WriteLine()
        Console.WriteLine($"  ★ 请确保 VBA 窗体[{formName}]已打开")
        Console.WriteLine("  打开窗体后按回车键继续，或输入 S 跳过所有测试...")
        Dim skipChoice As String = Console.ReadLine()
        ' The input is trimmed and upper-cased, so "s" or " S " also skip, while a plain Enter or
        ' any other text continues.
        If skipChoice.Trim().ToUpper() = "S" Then
            Console.WriteLine("  [SKIP] 用户选择跳过")
            Return
        End If

        Dim helper As New ExcelHelper.ExcelHelper()
        Dim formObj As Object = Nothing
        Try
            ' Any exception is reported and then treated the same as a Nothing result by the check
            ' below.
            formObj = helper.GetUserForm(formName, "GetUserForm", "", "excel")
        Catch ex As Exception
            Console.WriteLine($"  [ERROR] GetUserForm 失败: {ex.Message}")
        End Try
        If formObj Is Nothing Then
            Console.WriteLine("  [SKIP] 无法获取窗体，测试终止")
            ' Waits for Enter so the console stays readable before Main returns.
            Console.ReadLine()
            Return
        End If

        ' Every test below shares this one instance, so cache state changed by the set and refresh
        ' tests carries over to the tests after them.
        Dim cache As New FormControlCache.FormControlCache()

        ' ========== 第一部分：BuildCache ==========
        Console.WriteLine()
        Console.WriteLine("====== 第一部分：BuildCache ======")
        Console.WriteLine("--- 测试1：BuildCache(formObj) ---")
        sw.Restart()
        ' Pass or fail depends only on the returned Boolean. The elapsed milliseconds are for
        ' information and are embedded in the label.
        Dim built As Boolean = cache.BuildCache(formObj)
        sw.Stop()
        PassIf(built, passCount, failCount, $"BuildCache 成功 ({sw.ElapsedMilliseconds}ms)")

        Console.WriteLine()
        Console.WriteLine("--- 测试2：GetStats ---")
        ' The variable is declared without a type, so the ToString call below is resolved late.
        Dim stats = Nothing
        ' An exception is printed but not counted here. Because stats stays Nothing, it is counted
        ' as a failure by the Else branch instead.
        Try : stats = cache.GetStats() : Catch ex As Exception : Console.WriteLine($"  [ERROR] {ex.Message}") : End Try
        If stats IsNot Nothing Then
            Console.WriteLine($"  [INFO] stats = {stats.ToString()}")
            PassIf(True, passCount, failCount, "GetStats 返回非空")
        Else
            Fail(passCount, failCount, "GetStats 返回空")
        End If

        Console.WriteLine()
        Console.WriteLine("--- 测试3：GetAllControls ---")
        Dim allControls As ListCOM.ListCOM = cache.GetAllControls()
        ' A Nothing result counts as zero controls. allCount is reused in test 15 as the upper
        ' bound for the show_ filter.
        Dim allCount As Integer = If(allControls IsNot Nothing, allControls.Count, 0)
        Console.WriteLine($"  [INFO] 缓存控件总数 = {allCount}")
        PassIf(allCount > 0, passCount, failCount, "GetAllControls 返回控件数 > 0")

        ' ========== 第二部分：ListBox 父级诊断 ==========
        Console.WriteLine()
        Console.WriteLine("====== 第二部分：ListBox 父级诊断 ======")
        Console.WriteLine("--- 测试4：所有 ListBox 的缓存信息 ---")

        ' These four lists are aligned by index: row j of the table pairs the name read from
        ' FindFromCache with the j-th results of three separate CtrlOp calls. The output is only
        ' meaningful if all of those calls return the ListBoxes in the same order.
        Dim allNames As New List(Of String)()
        Dim allParents As New List(Of String)()
        Dim allParentTypes As New List(Of String)()
        Dim allParentIds As New List(Of Integer)()

        Try
            ' Filters only by type "ListBox" with VB Like matching. All other filter strings are
            ' empty.
            Dim listboxCtrls As ListCOM.ListCOM = cache.FindFromCache("ListBox", "", "", "", "", "", MatchMode.VBLike, False, False)
            Console.WriteLine($"  [INFO] 缓存中 ListBox 总数 = {listboxCtrls.Count}")
            For i As Integer = 0 To listboxCtrls.Count - 1
                Dim ctrl As Object = listboxCtrls(i)
                If ctrl Is Nothing Then Continue For
                Dim n As String = "" : Dim pn As String = "" : Dim pt As String = ""
                ' Reads Name through late binding. On failure the empty string is still added, so
                ' the name list keeps one entry per non-Nothing control.
                Try : n = CallByName(ctrl, "Name", VbGet) : Catch : End Try
                allNames.Add(n)
            Next

            ' An op_ that names a property makes CtrlOp return a list of that property's values
            ' for the matched controls, here the parent names of every ListBox in the whole form.
            Dim parentNames = cache.CtrlOp("form", "ParentName", Nothing, False, MatchMode.VBLike, False, "ListBox", "", "", "", "", "", False)
            For i As Integer = 0 To parentNames.Count - 1 : allParents.Add(parentNames(i)) : Next
            Dim parentTypes = cache.CtrlOp("form", "ParentType", Nothing, False, MatchMode.VBLike, False, "ListBox", "", "", "", "", "", False)
            For i As Integer = 0 To parentTypes.Count - 1 : allParentTypes.Add(parentTypes(i)) : Next
            Dim parentIds = cache.CtrlOp("form", "ParentId", Nothing, False, MatchMode.VBLike, False, "ListBox", "", "", "", "", "", False)
            For i As Integer = 0 To parentIds.Count - 1
                Dim pidVal As Integer = 0
                ' A value that does not parse as an integer leaves pidVal at 0, and it is still
                ' added so that the ParentId list stays aligned with the names.
                Integer.TryParse(parentIds(i), pidVal)
                allParentIds.Add(pidVal)
            Next

            ' Negative alignment widths pad each column on the right, giving left-aligned columns,
            ' so the separator line below uses the same widths of 4, 15, 15, 10 and 12.
            Console.WriteLine($"  {"序号",-4} {"Name",-15} {"ParentName",-15} {"ParentType",-10} {"ParentId",-12}")
            Console.WriteLine($"  {New String("-"c, 4)} {New String("-"c, 15)} {New String("-"c, 15)} {New String("-"c, 10)} {New String("-"c, 12)}")
            For j = 0 To allNames.Count - 1
                ' In this loop, n holds the parent name. A parent list shorter than the name list
                ' prints "?"; for example, 5 names with 4 parents gives "?" in row 5.
                Dim n As String = If(j < allParents.Count, allParents(j), "?")
                Dim pt As String = If(j < allParentTypes.Count, allParentTypes(j), "?")
                Dim pid As String = If(j < allParentIds.Count, allParentIds(j).ToString(), "?")
                Dim marker As String = ""
                ' A parent name equal to the container marks that ListBox as a direct child, which
                ' helps explain the counts in tests 9, 10 and 18.
                If n = containerName Then marker = $" ← {containerName} 直接子控件"
                Console.WriteLine($"  {j + 1,-4} {allNames(j),-15} {n,-15} {pt,-10} {pid,-12}{marker}")
            Next
            ' This is a diagnostic step: it passes once the table is printed, and only an
            ' exception in the block counts as a failure.
            PassIf(True, passCount, failCount, "ListBox 父级诊断完成")
        Catch ex As Exception
            Fail(passCount, failCount, $"ListBox 父级诊断异常: {ex.Message}")
        End Try

        ' ========== 第三部分：CtrlOp 基础功能 ==========
        Console.WriteLine()
        Console.WriteLine("====== 第三部分：CtrlOp 基础功能 ======")
        Console.WriteLine("--- 测试5：CtrlOp(type_:=ListBox) → list ---")
        ' listCount is the baseline ListBox count for the whole form. Tests 6, 8, 17, 19 and 26
        ' each compare their own count against it.
        Dim listboxes = cache.CtrlOp("form", "list", Nothing, False, MatchMode.VBLike, False, "ListBox", "", "", "", "", "", False)
        Dim listCount As Integer = If(listboxes IsNot Nothing, listboxes.Count, 0)
        Console.WriteLine($"  [INFO] 返回 ListBox 数量 = {listCount}")
        PassIf(listCount > 0, passCount, failCount, "CtrlOp type_=ListBox 返回 > 0")

        Console.WriteLine()
        Console.WriteLine("--- 测试6：CtrlOp(type_:=listbox) 大小写忽略 ---")
        Dim listboxes2 = cache.CtrlOp("form", "list", Nothing, False, MatchMode.VBLike, False, "listbox", "", "", "", "", "", False)
        Dim listCount2 As Integer = If(listboxes2 IsNot Nothing, listboxes2.Count, 0)
        ' The lowercase type filter must return the same count as "ListBox". Equal counts are
        ' taken as proof that type matching ignores case.
        PassIf(listCount2 = listCount, passCount, failCount, $"listbox 大小写忽略 ({listCount2} = {listCount})")

        Console.WriteLine()
        Console.WriteLine("--- 测试7：CtrlOp(op_:=first, type_:=ListBox) ---")
        ' With op_ "first", CtrlOp returns a single control object rather than a list, so Name is
        ' read from it directly.
        Dim firstLB = cache.CtrlOp("form", "first", Nothing, False, MatchMode.VBLike, False, "ListBox", "", "", "", "", "", False)
        If firstLB IsNot Nothing Then
            Dim fn As String = ""
            Try : fn = CallByName(firstLB, "Name", VbGet) : Catch : End Try
            Console.WriteLine($"  [INFO] 首个 ListBox = {fn}")
            PassIf(True, passCount, failCount, "CtrlOp first 返回非空")
        Else
            Fail(passCount, failCount, "CtrlOp first 返回 Nothing")
        End If

        Console.WriteLine()
        Console.WriteLine("--- 测试8：CtrlOp(op_:=Name, type_:=ListBox) ---")
        Dim namesLB = cache.CtrlOp("form", "Name", Nothing, False, MatchMode.VBLike, False, "ListBox", "", "", "", "", "", False)
        Dim namesCount As Integer = If(namesLB IsNot Nothing, namesLB.Count, 0)
        Console.WriteLine($"  [INFO] 返回属性值数量 = {namesCount}")
        For i As Integer = 0 To namesCount - 1
            Console.WriteLine($"    [{i + 1}] = {namesLB(i)}")
        Next
        ' The property-value form must yield one value per control, for example 12 names for 12
        ' ListBoxes.
        PassIf(namesCount = listCount, passCount, failCount, $"props 返回数 ({namesCount}) = list 返回数 ({listCount})")

        ' ========== 第四部分：容器递归测试 ==========
        Console.WriteLine()
        Console.WriteLine($"====== 第四部分：容器递归测试 ({containerName}) ======")
        Console.WriteLine($"--- 测试9：CtrlOp(container:={containerName}) 直接子控件 ---")
        ' The container name replaces "form" as the first argument and the type filter is empty,
        ' so this asks for every direct child of any type. directCount is reused in test 13.
        Dim frameDirect = cache.CtrlOp(containerName, "list", Nothing, False, MatchMode.VBLike, False, "", "", "", "", "", "", False)
        Dim directCount As Integer = If(frameDirect IsNot Nothing, frameDirect.Count, 0)
        Console.WriteLine($"  [INFO] {containerName} 直接子控件数 = {directCount}")
        For i As Integer = 0 To directCount - 1
            Dim child = frameDirect(i)
            Dim cn As String = "" : Dim ct As String = ""
            Try : cn = CallByName(child, "Name", VbGet) : Catch : End Try
            ' TypeName gives the control's type name, which is printed next to its name.
            Try : ct = TypeName(child) : Catch : End Try
            Console.WriteLine($"    [{i + 1}] {cn} ({ct})")
        Next
        PassIf(directCount > 0, passCount, failCount, $"{containerName} 直接子控件 > 0")

        Console.WriteLine()
        Console.WriteLine($"--- 测试10：CtrlOp(container:={containerName}, type_:=ListBox, recursive:=True) ---")
        ' recursive is True, so descendants at any depth under the container are included.
        ' recurCount is the baseline for tests 11, 12, 14 and 27.
        Dim recurLB = cache.CtrlOp(containerName, "list", Nothing, False, MatchMode.VBLike, True, "ListBox", "", "", "", "", "", False)
        Dim recurCount As Integer = If(recurLB IsNot Nothing, recurLB.Count, 0)
        Console.WriteLine($"  [INFO] {containerName} 递归 ListBox 数 = {recurCount}")
        Dim recurNames As New List(Of String)()
        For i As Integer = 0 To recurCount - 1
            Dim lb = recurLB(i)
            Dim ln As String = ""
            Try : ln = CallByName(lb, "Name", VbGet) : Catch : End Try
            recurNames.Add(ln)
            Console.WriteLine($"    [{i + 1}] {ln}")
        Next
        Dim missingLB = New List(Of String)()
        ' Each expected name must appear among the returned names; for example, if ListBox48 is
        ' not returned, the failure message lists "ListBox48".
        For Each exp As String In parentListBox
            If Not recurNames.Contains(exp) Then missingLB.Add(exp)
        Next
        If missingLB.Count = 0 Then
            PassIf(True, passCount, failCount, $"所有预期 ListBox 都在结果中 ({recurNames.Count} 个)")
        Else
            Fail(passCount, failCount, $"缺失 ListBox: {String.Join(", ", missingLB)}")
        End If
        Dim extraLB As New List(Of String)()
        Dim extraName As String
        ' Names outside the expected set are only printed as warnings and do not change the pass
        ' or fail counts.
        For Each extraName In recurNames
            If Array.IndexOf(parentListBox, extraName) < 0 Then
                Console.WriteLine($"  [WARN] 返回了非预期 ListBox: {extraName}")
            End If
        Next

        Console.WriteLine()
        ' This block only prints information and records no pass or fail. It compares Frame134's
        ' CtrlId with ListBox48's ParentId to show whether the parent link between them resolves.
        Console.WriteLine("  [诊断] Frame134 与 ListBox48 的 CtrlId 匹配：")
        Try
            ' The target control's name is passed in the filter slot just before show_, and the
            ' result is used only to decide whether Frame134 exists.
            Dim frame134Obj = cache.CtrlOp("form", "first", Nothing, False, MatchMode.VBLike, False, "", "", "", "", "Frame134", "", False)
            If frame134Obj IsNot Nothing Then
                ' ExtractProperties reads CtrlId from each control in the list that CtrlOp
                ' returns, and only the first value is printed.
                Dim listboxCtrlIds = cache.ExtractProperties(cache.CtrlOp("form", "list", Nothing, False, MatchMode.VBLike, False, "", "", "", "", "Frame134", "", False), "CtrlId")
                If listboxCtrlIds.Count > 0 Then
                    Console.WriteLine($"  [INFO] Frame134 CtrlId = {listboxCtrlIds(0)}")
                End If
            Else
                Console.WriteLine("  [INFO] Frame134 未找到")
            End If

            Dim lb48ParentIds = cache.ExtractProperties(cache.CtrlOp("form", "list", Nothing, False, MatchMode.VBLike, False, "", "", "", "", "ListBox48", "", False), "ParentId")
            If lb48ParentIds.Count > 0 Then
                Console.WriteLine($"  [INFO] ListBox48 ParentId = {lb48ParentIds(0)}")
            End If

            Dim frame134Ids = cache.ExtractProperties(cache.CtrlOp("form", "list", Nothing, False, MatchMode.VBLike, False, "", "", "", "", "Frame134", "", False), "CtrlId")
            If frame134Ids.Count > 0 AndAlso lb48ParentIds.Count > 0 Then
                ' Both values are converted to strings, so the match is a text comparison; for
                ' example, CtrlId "37" against ParentId "37" prints the match message.
                Dim cid As String = CStr(frame134Ids(0))
                Dim pid As String = CStr(lb48ParentIds(0))
                Console.WriteLine($"  [INFO] Frame134 CtrlId={cid}, ListBox48 ParentId={pid}")
                If cid = pid Then
                    Console.WriteLine("  [INFO] ★ CtrlId 匹配！BFS 主路径应该能找到")
                Else
                    Console.WriteLine("  [WARN] ★ CtrlId 不匹配！这就是 BFS 找不到 ListBox48 的原因")
                End If
            End If
        Catch ex As Exception
            Console.WriteLine($"  [ERROR] 诊断异常: {ex.Message}")
        End Try

        Console.WriteLine()
        Console.WriteLine($"--- 测试11：CtrlOp(container:={containerName}, op_:=Name, type_:=ListBox, recursive:=True) ---")
        ' The same recursive query as test 10 but returning Name values, so the count must equal
        ' recurCount.
        Dim recurNames2 = cache.CtrlOp(containerName, "Name", Nothing, False, MatchMode.VBLike, True, "ListBox", "", "", "", "", "", False)
        Dim recurName2Count As Integer = If(recurNames2 IsNot Nothing, recurNames2.Count, 0)
        Console.WriteLine($"  [INFO] 返回 Name 属性值数量 = {recurName2Count}")
        For i As Integer = 0 To recurName2Count - 1
            Console.WriteLine($"    [{i + 1}] {recurNames2(i)}")
        Next
        PassIf(recurName2Count = recurCount, passCount, failCount, $"props 返回数 ({recurName2Count}) = list 返回数 ({recurCount})")

        Console.WriteLine()
        Console.WriteLine("--- 测试12：非递归 vs 递归对比 ---")
        Dim frameLB2 = cache.CtrlOp(containerName, "list", Nothing, False, MatchMode.VBLike, False, "ListBox", "", "", "", "", "", False)
        Dim frameLBNR As Integer = If(frameLB2 IsNot Nothing, frameLB2.Count, 0)
        Console.WriteLine($"  [INFO] 非递归 ListBox 数 = {frameLBNR}, 递归 ListBox 数 = {recurCount}")
        ' A recursive search includes the direct children, so it should never find fewer; for
        ' example, 4 recursive and 0 direct passes.
        If recurCount >= frameLBNR Then
            PassIf(True, passCount, failCount, $"递归数 ({recurCount}) >= 非递归数 ({frameLBNR})")
        Else
            Fail(passCount, failCount, $"递归数 ({recurCount}) < 非递归数 ({frameLBNR}) 异常")
        End If

        ' ========== 第五部分：GetByContainer 对比 ==========
        Console.WriteLine()
        Console.WriteLine("====== 第五部分：GetByContainer 对比 ======")
        Console.WriteLine("--- 测试13：GetByContainer(Frame181, recursive:=False) ---")
        ' GetByContainer is called non-recursively with a third argument of 0, and its count must
        ' equal CtrlOp's count of direct children from test 9.
        Dim directList = cache.GetByContainer(containerName, False, 0)
        Dim directCount2 As Integer = If(directList IsNot Nothing, directList.Count, 0)
        Console.WriteLine($"  [INFO] GetByContainer 非递归 = {directCount2}")
        PassIf(directCount2 = directCount, passCount, failCount, $"GetByContainer 非递归 ({directCount2}) = CtrlOp 非递归 ({directCount})")

        Console.WriteLine()
        Console.WriteLine("--- 测试14：GetByContainer(Frame181, recursive:=True) ---")
        Dim recurList = cache.GetByContainer(containerName, True, 0)
        Dim frameControlCount As Integer = If(recurList IsNot Nothing, recurList.Count, 0)
        Console.WriteLine($"  [INFO] GetByContainer 递归 = {frameControlCount}")
        Dim frameListBoxCount As Integer = 0
        For i As Integer = 0 To frameControlCount - 1
            Dim ctrl = recurList(i)
            Dim cTypeCCount As String = ""
            Try : cTypeCCount = TypeName(ctrl) : Catch : End Try
            ' The recursive result contains every control type, so only controls whose TypeName is
            ' "ListBox" are counted and compared with recurCount.
            If cTypeCCount = "ListBox" Then
                frameListBoxCount += 1
                Dim ln As String = ""
                Try : ln = CallByName(ctrl, "Name", VbGet) : Catch : End Try
                Console.WriteLine($"    ListBox: {ln}")
            End If
        Next
        Console.WriteLine($"  [INFO] GetByContainer 递归结果中 ListBox 数 = {frameListBoxCount}")
        PassIf(frameListBoxCount = recurCount, passCount, failCount, $"GetByContainer 递归 ListBox ({frameListBoxCount}) = CtrlOp 递归 ({recurCount})")

        ' ========== 第六部分：show_ 匹配 ==========
        Console.WriteLine()
        Console.WriteLine("====== 第六部分：show_ 匹配 ======")
        Console.WriteLine("--- 测试15：CtrlOp(show_:=查询) 缓存模式过滤 ---")
        ' Only the show_ slot carries text ("查询"). To pass, the result must be a strict subset:
        ' more than zero controls but fewer than allCount. An empty cache cannot pass this test.
        Dim showResult = cache.CtrlOp("form", "list", Nothing, False, MatchMode.VBLike, False, "", "", "", "", "", "查询", False)
        Dim showCount As Integer = If(showResult IsNot Nothing, showResult.Count, 0)
        Console.WriteLine($" [INFO] show_=查询 返回 {showCount} 个（全缓存 {allCount} 个）")
        PassIf(showCount > 0 AndAlso showCount < allCount, passCount, failCount, $"show_ 真过滤 ({showCount} < 全量 {allCount})")

        ' ========== 第七部分：属性名+propValue ==========
        Console.WriteLine()
        Console.WriteLine("====== 第七部分：属性名+propValue 批量设置 ======")
        Console.WriteLine("--- 测试16：CtrlOp(op_:=Tag, propValue:=test_tag, type_:=Label) ---")
        Dim setLabelCount As Integer = 0
        Try
            ' When a property name and a propValue are both given, the return value is converted
            ' to an Integer as the number of controls set. This writes the Tag of every Label on
            ' the live form, and the value stays afterwards.
            setLabelCount = CInt(cache.CtrlOp("form", "Tag", "test_tag", False, MatchMode.VBLike, False, "Label", "", "", "", "", "", False))
        Catch ex As Exception
            Console.WriteLine($"  [ERROR] {ex.Message}")
            ' -1 marks an exception, including a failed CInt conversion, so the check below fails
            ' only in that case.
            setLabelCount = -1
        End Try
        Console.WriteLine($"  [INFO] 设置了 {setLabelCount} 个 Label.Tag")
        PassIf(setLabelCount >= 0, passCount, failCount, $"set 执行无异常")

        ' ========== 第八部分：未归一化方法测试 ==========
        Console.WriteLine()
        Console.WriteLine("====== 第八部分：未归一化方法测试 ======")

        Console.WriteLine("--- 测试17：FilterControls(typeName:=ListBox, captionPattern:=, tagPattern:=) ---")
        Dim filterResult As DictionaryCOM.DictionaryCOM = Nothing
        Try
            ' FilterControls returns a dictionary whose values are grouped lists. The total is
            ' summed over every group and must equal listCount.
            filterResult = cache.FilterControls("ListBox", "", "", MatchMode.VBLike)
            Dim totalCtrls As Integer = 0
            If filterResult IsNot Nothing AndAlso filterResult.Count > 0 Then
                ' The keys are used only if they come back as an Array. Its own lower and upper
                ' bounds are used, so an array that does not start at 0 is handled.
                Dim keysTest As Object = filterResult.Keys(False)
                If TypeOf keysTest Is Array Then
                    Dim keyArr As Array = CType(keysTest, Array)
                    For i As Integer = keyArr.GetLowerBound(0) To keyArr.GetUpperBound(0)
                        Dim keyName As Object = keyArr.GetValue(i)
                        Dim groupList As Object = filterResult(keyName)
                        ' Any group value that is not a ListCOM is skipped and adds nothing to the
                        ' total.
                        If TypeOf groupList Is ListCOM.ListCOM Then
                            totalCtrls += CType(groupList, ListCOM.ListCOM).Count
                        End If
                    Next
                End If
            End If
            Console.WriteLine($"  [INFO] FilterControls 返回 {filterResult.Count} 组 / {totalCtrls} 个控件")
            PassIf(totalCtrls = listCount, passCount, failCount, $"FilterControls 控件数 ({totalCtrls}) = CtrlOp type_ ({listCount})")
        Catch ex As Exception
            Fail(passCount, failCount, $"FilterControls 异常: {ex.Message}")
        End Try

        Console.WriteLine()
        Console.WriteLine("--- 测试18：GetControlBy(typeName:=ListBox, containerName:=Frame181) ---")
        Try
            ' The container is passed as the sixth argument. Both a control and Nothing count as a
            ' pass, so this test fails only on an exception.
            Dim singleLB = cache.GetControlBy("ListBox", "", "", "", "", containerName, MatchMode.VBLike)
            If singleLB IsNot Nothing Then
                Dim lbn As String = ""
                Try : lbn = CallByName(singleLB, "Name", VbGet) : Catch : End Try
                Console.WriteLine($"  [INFO] GetControlBy 返回 = {lbn}")
                PassIf(True, passCount, failCount, "GetControlBy 返回非空")
            Else
                Console.WriteLine("  [INFO] GetControlBy 返回 Nothing（Frame181 直接子控件中无 ListBox）")
                PassIf(True, passCount, failCount, "GetControlBy 正常执行（无直接子 ListBox）")
            End If
        Catch ex As Exception
            Fail(passCount, failCount, $"GetControlBy 异常: {ex.Message}")
        End Try

        Console.WriteLine()
        Console.WriteLine("--- 测试19：ExtractProperties(list, TypeName) ---")
        Try
            Dim lbList As Object = cache.CtrlOp("form", "list", Nothing, False, MatchMode.VBLike, False, "ListBox", "", "", "", "", "", False)
            ' Extracting TypeName must produce one value per ListBox, matching listCount.
            Dim extList = cache.ExtractProperties(lbList, "TypeName")
            Dim extCount As Integer = If(extList IsNot Nothing, extList.Count, 0)
            Console.WriteLine($"  [INFO] ExtractProperties 返回 {extCount} 个属性值")
            PassIf(extCount = listCount, passCount, failCount, $"ExtractProperties ({extCount}) = list ({listCount})")
        Catch ex As Exception
            Fail(passCount, failCount, $"ExtractProperties 异常: {ex.Message}")
        End Try

        Console.WriteLine()
        Console.WriteLine("--- 测试20：SetPropertyToList(list, Tag, restore_tag) ---")
        Try
            Dim lbList20 As Object = cache.CtrlOp("form", "list", Nothing, False, MatchMode.VBLike, False, "ListBox", "", "", "", "", "", False)
            ' Overwrites the Tag of every ListBox on the form. Any count of zero or more passes.
            Dim setCount As Integer = cache.SetPropertyToList(lbList20, "Tag", "restore_tag")
            Console.WriteLine($"  [INFO] SetPropertyToList 设置了 {setCount} 个控件")
            PassIf(setCount >= 0, passCount, failCount, $"SetPropertyToList 执行无异常 ({setCount})")
        Catch ex As Exception
            Fail(passCount, failCount, $"SetPropertyToList 异常: {ex.Message}")
        End Try

        Console.WriteLine()
        Console.WriteLine("--- 测试21：SetPropertyToListIf(list, Tag, cond_tag, *ListBox4*) ---")
        Try
            Dim lbList21 As Object = cache.CtrlOp("form", "list", Nothing, False, MatchMode.VBLike, False, "ListBox", "", "", "", "", "", False)
            ' Sets Tag only on ListBoxes whose match against "ListBox4" succeeds under VB Like
            ' rules. The number set is printed, and any count of zero or more passes.
            Dim setIfCount As Integer = cache.SetPropertyToListIf(lbList21, "Tag", "cond_tag", "ListBox4", MatchMode.VBLike)
            Console.WriteLine($"  [INFO] SetPropertyToListIf 设置了 {setIfCount} 个控件（匹配 ListBox4*）")
            PassIf(setIfCount >= 0, passCount, failCount, $"SetPropertyToListIf 执行无异常 ({setIfCount})")
        Catch ex As Exception
            Fail(passCount, failCount, $"SetPropertyToListIf 异常: {ex.Message}")
        End Try

        Console.WriteLine()
        Console.WriteLine("--- 测试22：GetForm() ---")
        Try
            ' The form is expected to be the one given to BuildCache, so its Name should match the
            ' form opened above.
            Dim theForm = cache.GetForm()
            If theForm IsNot Nothing Then
                Dim formN As String = ""
                Try : formN = CallByName(theForm, "Name", VbGet) : Catch : End Try
                Console.WriteLine($"  [INFO] GetForm 返回窗体 = {formN}")
                PassIf(True, passCount, failCount, "GetForm 返回非空")
            Else
                Fail(passCount, failCount, "GetForm 返回 Nothing")
            End If
        Catch ex As Exception
            Fail(passCount, failCount, $"GetForm 异常: {ex.Message}")
        End Try

        Console.WriteLine()
        Console.WriteLine("--- 测试23：RefreshValues 验证 ---")
        Try
            Dim theTx As Object = cache.GetControlByName("TextBox52")
            ' If no control named TextBox52 is cached, the first cached TextBox (index 0) is used
            ' instead.
            If theTx Is Nothing Then theTx = cache.GetControlByType("TextBox", 0)
            If theTx Is Nothing Then
                Fail(passCount, failCount, "RefreshValues 前置: 找不到任何 TextBox")
            Else
                ' Nothing has been edited since the build, so the first refresh must report 0
                ' changed controls. If the user edits the form during the run, this assertion
                ' fails.
                Dim refreshedFirstCount As Integer = cache.RefreshValues(True)
                PassIf(refreshedFirstCount = 0, passCount, failCount, $"无变化时 RefreshValues 返回 0（实际 {refreshedFirstCount}）")
                Dim txOldVal As String = ""
                Try : txOldVal = CallByName(theTx, "Text", VbGet) : Catch : End Try
                If txOldVal <> "" Then
                    ' The null-conditional Count combined with If turns a Nothing result into 0.
                    ' The current text must already be indexed, so at least one hit is expected.
                    Dim oldResults As Integer = If(cache.GetByValue(txOldVal, 0, False)?.Count, 0)
                    PassIf(oldResults >= 1, passCount, failCount, $"刷新后旧值索引命中 ({oldResults} >= 1)")
                Else
                    PassIf(True, passCount, failCount, "旧值为空，跳过索引命中断言")
                End If
                ' The new text ends in the current time of day, so it differs from the old value;
                ' for example, at 14:05:09 it is "refresh_140509".
                Dim txNewVal As String = "refresh_" & DateTime.Now.ToString("HHmmss")
                Dim txWriteOK As Boolean = True
                Try
                    ' The write goes through late binding. If it throws, the change-detection
                    ' assertions are skipped, as handled below.
                    CallByName(theTx, "Text", VbSet, txNewVal)
                Catch ex As Exception
                    txWriteOK = False
                    Console.WriteLine($" [WARN] 控件写入失败（跳过差分断言）: {ex.Message}")
                End Try
                If txWriteOK Then
                    Dim refreshedAfterChange As Integer = cache.RefreshValues(True)
                    Console.WriteLine($"    [INFO] RefreshValues 刷新了 {refreshedAfterChange} 个控件")
                    ' After one TextBox changes, the refresh must report at least one changed
                    ' control, and the cache's value lookup must then find the new text.
                    PassIf(refreshedAfterChange >= 1, passCount, failCount, $"RefreshValues 检测到值变化 ({refreshedAfterChange} >= 1)")
                    Dim newResults As Integer = If(cache.GetByValue(txNewVal, 0, False)?.Count, 0)
                    PassIf(newResults >= 1, passCount, failCount, $"刷新后缓存索引命中新值")
                    ' Restores the original text and refreshes again with False so the cache
                    ' matches the form again. That refresh's result is not asserted.
                    Try : CallByName(theTx, "Text", VbSet, txOldVal) : Catch : End Try
                    cache.RefreshValues(False)
                    PassIf(True, passCount, failCount, "RefreshValues 执行无异常（含恢复）")
                Else
                    PassIf(True, passCount, failCount, "写失败降级：差分断言跳过（无变化返回0 语义已验证）")
                End If
            End If
        Catch ex As Exception
            Fail(passCount, failCount, $"RefreshValues 异常: {ex.Message}")
        End Try

        Console.WriteLine()
        Console.WriteLine("--- 测试24：GetControlPropertiesTable() ---")
        Try
            ' With every filter empty, the table is expected as a two-dimensional array, rows by
            ' columns, and it passes if there is at least one row.
            Dim propTable As Object = cache.GetControlPropertiesTable("", "", "", "", "", MatchMode.VBLike)
            If TypeOf propTable Is Array Then
                Dim arr As Array = CType(propTable, Array)
                Console.WriteLine($"  [INFO] GetControlPropertiesTable 返回 {arr.GetLength(0)} 行 × {arr.GetLength(1)} 列")
                PassIf(arr.GetLength(0) > 0, passCount, failCount, $"属性表行数 ({arr.GetLength(0)}) > 0")
            Else
                Fail(passCount, failCount, "GetControlPropertiesTable 未返回数组")
            End If
        Catch ex As Exception
            Fail(passCount, failCount, $"GetControlPropertiesTable 异常: {ex.Message}")
        End Try

        Console.WriteLine()
        Console.WriteLine("--- 测试25：DiagnoseParentName() ---")
        Try
            ' Any dictionary, even an empty one, passes. Only Nothing or an exception fails.
            Dim diagResult As DictionaryCOM.DictionaryCOM = cache.DiagnoseParentName()
            If diagResult IsNot Nothing Then
                Console.WriteLine($"  [INFO] DiagnoseParentName 返回 {diagResult.Count} 条诊断信息")
                PassIf(True, passCount, failCount, "DiagnoseParentName 正常执行")
            Else
                Fail(passCount, failCount, "DiagnoseParentName 返回 Nothing")
            End If
        Catch ex As Exception
            Fail(passCount, failCount, $"DiagnoseParentName 异常: {ex.Message}")
        End Try

        Console.WriteLine()
        Console.WriteLine("--- 测试26：FindFromContainer(formObj, recursive:=True, typeName:=ListBox) ---")
        Try
            ' Starts from the form object instead of the cache, searching recursively for
            ' ListBoxes, so the count must match the form-wide listCount.
            Dim fcResult As ListCOM.ListCOM = cache.FindFromContainer(formObj, True, "ListBox", "", "", "", "", MatchMode.VBLike, False)
            Dim fcCount As Integer = If(fcResult IsNot Nothing, fcResult.Count, 0)
            Console.WriteLine($"  [INFO] FindFromContainer 递归返回 {fcCount} 个 ListBox")
            PassIf(fcCount = listCount, passCount, failCount, $"FindFromContainer ({fcCount}) = CtrlOp type_ ({listCount})")
        Catch ex As Exception
            Fail(passCount, failCount, $"FindFromContainer 异常: {ex.Message}")
        End Try

        Console.WriteLine()
        Console.WriteLine("--- 测试27：FindFromForm(formName, containerName:=Frame181, typeName:=ListBox, recursive:=True) ---")
        Try
            ' Resolves the form by its name and the container by containerName, then searches
            ' recursively, so the result must equal CtrlOp's recursive count recurCount.
            Dim ffResult As ListCOM.ListCOM = cache.FindFromForm(formName, containerName, "", True, "ListBox", "", "", "", "", MatchMode.VBLike, False)
            Dim ffCount As Integer = If(ffResult IsNot Nothing, ffResult.Count, 0)
            Console.WriteLine($"  [INFO] FindFromForm 返回 {ffCount} 个 ListBox")
            PassIf(ffCount = recurCount, passCount, failCount, $"FindFromForm ({ffCount}) = CtrlOp recursive ({recurCount})")
        Catch ex As Exception
            Fail(passCount, failCount, $"FindFromForm 异常: {ex.Message}")
        End Try

        Console.WriteLine()
        Console.WriteLine("--- 测试28：ToggleControls() 自动同步 ---")
        Try
            ' Called with Nothing and an empty string. Any count of zero or more passes.
            Dim toggleResult As Integer = cache.ToggleControls(Nothing, "")
            Console.WriteLine($"  [INFO] ToggleControls 影响了 {toggleResult} 个控件")
            PassIf(toggleResult >= 0, passCount, failCount, "ToggleControls 正常执行")
        Catch ex As Exception
            Fail(passCount, failCount, $"ToggleControls 异常: {ex.Message}")
        End Try

        Console.WriteLine()
        Console.WriteLine("--- 测试29：BuildDicEle() ---")
        Try
            ' Called with "|" as the separator argument. The returned collection must contain at
            ' least one entry.
            Dim dicEle = cache.BuildDicEle("|")
            If dicEle IsNot Nothing Then
                Console.WriteLine($"  [INFO] BuildDicEle 返回 {dicEle.Count} 条")
                PassIf(dicEle.Count > 0, passCount, failCount, $"BuildDicEle ({dicEle.Count}) > 0")
            Else
                Fail(passCount, failCount, "BuildDicEle 返回 Nothing")
            End If
        Catch ex As Exception
            Fail(passCount, failCount, $"BuildDicEle 异常: {ex.Message}")
        End Try

        ' ========== 总结 ==========
        Console.WriteLine()
        Console.WriteLine("============================================")
        ' The total is passCount plus failCount, which is the number of assertions that actually
        ' ran, not the number of test headings.
        Console.WriteLine($"测试完成：{passCount} PASS / {failCount} FAIL / 共 {passCount + failCount} 项")
        If failCount = 0 Then
            Console.WriteLine("★ 全部通过")
        Else
            Console.WriteLine($"!! {failCount} 项失败，请检查上方 [FAIL] 标记")
        End If
        Console.WriteLine("============================================")
        ' Waits for Enter so the summary stays visible before the console closes.
        Console.ReadLine()
    End Sub

    ''' <summary>
    ''' Prints the label with [PASS] or [FAIL] and increments exactly one of the two counters, which
    ''' are passed by reference so Main's totals change.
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
    ''' Records a failure unconditionally, for branches where the outcome is already known without a
    ''' condition.
    ''' </summary>
    Private Sub Fail(ByRef passCount As Integer, ByRef failCount As Integer, label As String)
        Console.WriteLine($"  [FAIL] {label}")
        failCount += 1
    End Sub

End Module
End Namespace
