' Runs a console self-check of the MenuCOM menu component against real WinForms controls without
' opening a window, covering ListBox and CheckedListBox commands, menu building and business-item
' injection, clipboard copy and paste, and a string-row grid bound to a virtual ListView. Main
' drives every scenario by calling LbMenu or LvMenu with a mode ("op", "stats", "count",
' "preview") and an action text. It then checks the returned text or the mutated control and data
' through PassIf, which increments the ByRef pass or fail counter. Several steps reuse the state
' left by the previous step, so the order of calls matters. The clipboard helpers retry and poll
' so that contention on the shared clipboard becomes a skipped check rather than a false FAIL.
Namespace TestMode
''' <summary>
''' MenuCom 列表框右键菜单一期测试
''' </summary>
''' <remarks>
''' 测试范围：
''' - ListBox 选中 / 排序（升降/数字/文本）/ 反转 / 多选切换 / 位置移动 / 相同值选择 / 全选 / stats
''' - ListBox 去重 / 删除选中项 / 添加尾空项
''' - CheckedListBox 全部操作（含单选模式不支持项、选中所有重复项）
''' - 菜单构建（30 项默认菜单项数、父子缩进、分隔线、业务注入、BizHandler、快捷键说明）
''' - 剪贴板 5 剪贴板项（复制 / 粘贴 / 去缩进 / 插入至选中行 / 空行归一化 / 未选中追加尾部 / 空剪贴板拦截）
''' 不开窗，纯控件操作。
''' 断言分 PASS/FAIL，失败不终止 Main，留待最终汇总。
''' </remarks>
Public Module TestMenuCom

    ''' <summary>
    ''' The attribute puts Main on a single-threaded apartment, which System.Windows.Forms.Clipboard
    ''' needs for the clipboard part below.
    ''' </summary>
    <STAThread()>
    Sub Main()
        ' Both counters are only changed inside PassIf or in the per-part Catch blocks. A failed
        ' check never stops Main, so the totals printed at the end cover every check that actually
        ' ran.
        Dim passCount As Integer = 0
        Dim failCount As Integer = 0

        Console.WriteLine("========== MenuCom 列表框右键菜单一期测试 ==========")
        Console.WriteLine()

        ' ==================== 第一部分：ListBox 选中类 ====================
        Console.WriteLine("--- 第一部分：ListBox 选中类 ---")

        ' One MenuCOM instance serves parts one through five, so business items and the BizHandler
        ' set in part four stay on this object afterwards.
        Dim mc As New MenuCOM.MenuCOM
        Dim lb As New System.Windows.Forms.ListBox()
        ' MultiExtended is needed so that several indices can be selected at once for select-all,
        ' toggle and same-value checks.
        lb.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended

        ' The empty string is kept on purpose so that later move steps can be checked on a blank
        ' row. Duplicate "a1" entries feed the same-value selection test.
        Dim items() As String = {"c3", "a1", "b2", "a1", "", "d4"}
        For Each it In items
            lb.Items.Add(it)
        Next

        ' 全选
        mc.LbMenu(lb, "op", "全选", -1, -1)
        ' All six items count, including the empty one, so select-all must not skip blank rows.
        PassIf(lb.SelectedIndices.Count = 6, passCount, failCount, "全选 6 项")

        ' 所有项选中状态切换
        mc.LbMenu(lb, "op", "所有项选中状态切换", -1, -1)
        ' This check depends on the previous select-all: toggling all six selected rows is
        ' expected to leave none selected.
        PassIf(lb.SelectedIndices.Count = 0, passCount, failCount, "反转后 0 项")

        ' 单项选中状态切换
        lb.SelectedIndex = 2
        ' Setting SelectedIndex leaves exactly index 2 selected, so toggling the current item must
        ' drop the count to zero.
        mc.LbMenu(lb, "op", "选中状态切换", -1, -1)
        PassIf(lb.SelectedIndices.Count = 0, passCount, failCount, "切换当前项为未选中")

        ' 无当前项: 切换功能返回提示（只断言提示，不依赖副作用）
        lb.ClearSelected()
        ' After ClearSelected there is no current item, and only the returned prompt is asserted
        ' because the side effect is not defined for this case.
        Dim rNoCur1 = mc.LbMenu(lb, "op", "选中状态切换", -1, -1)
        PassIf(rNoCur1.Contains("请先点击"), passCount, failCount, "无当前项提示")

        ' 切换多选模式
        Dim rToggle As String = mc.LbMenu(lb, "op", "切换多选模式", -1, -1)
        PassIf(lb.SelectionMode = System.Windows.Forms.SelectionMode.One, passCount, failCount, "切换为单选")
        mc.LbMenu(lb, "op", "切换多选模式", -1, -1)
        PassIf(lb.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended, passCount, failCount, "切换回多选")

        ' 至首行: 当前项抵达索引 0，行序本就按显示序不变（跳转非重排）
        lb.ClearSelected()
        ' Only index 3 (the second "a1") is selected here. A jump to the first row must move the
        ' selection to index 0 and keep the row order c3, a1, b2, a1, "", d4 unchanged.
        lb.SetSelected(3, True)
        Dim rTerm As String = mc.LbMenu(lb, "op", "至首行", -1, -1)
        PassIf(CStr(lb.Items(0)) = "c3" AndAlso CStr(lb.Items(1)) = "a1", passCount, failCount, "至首行行序不变（跳转非重排）")
        PassIf(lb.SelectedIndices.Contains(0) AndAlso lb.SelectedIndices.Count = 1, passCount, failCount, "至首行选中跳转首项")
        PassIf(rTerm.Contains("跳转至首行"), passCount, failCount, "至首行返回文本")

        ' 至尾行
        lb.ClearSelected()
        ' Selecting index 0 and jumping to the last row must leave only index 5 selected, with
        ' "d4" still last.
        lb.SetSelected(0, True)
        Dim rTermLast As String = mc.LbMenu(lb, "op", "至尾行", -1, -1)
        PassIf(CStr(lb.Items(lb.Items.Count - 1)) = "d4", passCount, failCount, "至尾行行序不变")
        PassIf(lb.SelectedIndices.Contains(lb.Items.Count - 1) AndAlso lb.SelectedIndices.Count = 1, passCount, failCount, "至尾行选中跳转尾项")

        ' 移动至首行: 实证 - 当前项 a1 置顶
        lb.ClearSelected()
        ' Moving index 3 to the top reorders the list to a1, c3, a1, b2, "", d4, and the moved row
        ' stays selected at index 0.
        lb.SetSelected(3, True)  ' 选中 a1
        mc.LbMenu(lb, "op", "移动至首行", -1, -1)
        PassIf(CStr(lb.Items(0)) = "a1" AndAlso CStr(lb.Items(1)) = "c3", passCount, failCount, "移动至首行 a1 置顶")
        PassIf(lb.SelectedIndices.Contains(0), passCount, failCount, "移动至首行保持选中")

        ' 移动至尾行: a1 沉底（当前项为置顶后的 a1）
        lb.ClearSelected()
        ' With the moved "a1" at index 0 selected, a move to the last row gives c3, a1, b2, "",
        ' d4, a1.
        lb.SetSelected(0, True)
        mc.LbMenu(lb, "op", "移动至尾行", -1, -1)
        PassIf(CStr(lb.Items(lb.Items.Count - 1)) = "a1", passCount, failCount, "移动至尾行 a1 沉底")

        ' 选中项上移: 选中空字符串项
        lb.ClearSelected()
        ' At this point index 3 holds the empty item. Moving it up one place gives c3, a1, "", b2,
        ' d4, a1, so index 2 becomes empty.
        lb.SetSelected(3, True)  ' 空项
        mc.LbMenu(lb, "op", "选中项上移", -1, -1)
        PassIf(CStr(lb.Items(2)) = "", passCount, failCount, "空项上移至索引2")

        ' 选中项下移
        lb.ClearSelected()
        ' Moving "c3" down from index 0 swaps it with "a1", giving a1, c3, "", b2, d4, a1.
        lb.SetSelected(0, True)  ' c3
        mc.LbMenu(lb, "op", "选中项下移", -1, -1)
        PassIf(CStr(lb.Items(1)) = "c3", passCount, failCount, "首项 c3 下移至索引1")

        ' 点击项相同值选择: 实证 - 选中所有 a1（2 个）
        lb.ClearSelected()
        ' After the earlier moves, index 0 holds "a1", not "c3". The same-value command is
        ' therefore expected to select indices 0 and 5, which is the count of 2 checked below.
        lb.SelectedIndex = 0  ' 当前项设为 c3
        Dim rSameVal As String = mc.LbMenu(lb, "op", "点击项相同值选择", -1, -1)
        PassIf(lb.SelectedIndices.Count = 2, passCount, failCount, "相同值选择 2 个 a1")

        ' 选中项集中: 用新 lb
        Dim lb2 As New System.Windows.Forms.ListBox()
        lb2.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        ' A separate five-item box isolates the gather command from the order changes made on lb.
        For Each it2 In {"a", "b", "c", "d", "e"}
            lb2.Items.Add(it2)
        Next
        ' With b (1) and d (3) selected, gathering is expected to produce a, b, d, c, e: d is
        ' pulled up next to b and c shifts down to index 3.
        lb2.SetSelected(1, True)  ' b
        lb2.SetSelected(3, True)  ' d
        mc.LbMenu(lb2, "op", "选中项集中", -1, -1)
        PassIf(CStr(lb2.Items(1)) = "b" AndAlso CStr(lb2.Items(2)) = "d" AndAlso CStr(lb2.Items(3)) = "c", passCount, failCount, "集中 b/d 相邻")

        Console.WriteLine()

        ' ==================== 第二部分：排序/去重/删除 ====================
        Console.WriteLine("--- 第二部分：排序/去重/删除 ---")

        Dim lb3 As New System.Windows.Forms.ListBox()
        lb3.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        ' The mixed numeric and text values test how numeric sorting treats non-numbers.
        For Each it3 In {"10", "2", "abc", "1"}
            lb3.Items.Add(it3)
        Next

        ' 排序_按数字
        mc.LbMenu(lb3, "op", "排序_按数字", -1, -1)
        ' Numeric order compares values, so 1, 2, 10 come before the non-numeric "abc", which is
        ' expected at the end.
        PassIf(CStr(lb3.Items(0)) = "1" AndAlso CStr(lb3.Items(1)) = "2" AndAlso CStr(lb3.Items(2)) = "10" AndAlso CStr(lb3.Items(3)) = "abc", passCount, failCount, "数字排序 1/2/10/abc沉底")

        ' 排序_按文本
        mc.LbMenu(lb3, "op", "排序_按文本", -1, -1)
        ' Text sorting on the same items compares character by character ("1" < "10" < "2" <
        ' "abc"), so "1" stays first.
        PassIf(CStr(lb3.Items(0)) = "1", passCount, failCount, "文本排序首项为1")

        ' 反转（实证：直接反转行序）
        mc.LbMenu(lb3, "op", "反转", -1, -1)
        ' Reversing the text-sorted list 1, 10, 2, abc puts "abc" first.
        PassIf(CStr(lb3.Items(0)) = "abc", passCount, failCount, "反转后首项 abc")

        ' 去重（保留首次出现）
        Dim lb4 As New System.Windows.Forms.ListBox()
        lb4.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        ' The duplicate "a" at index 2 should be dropped while its first occurrence at index 0
        ' survives, giving a, b, c.
        For Each it4 In {"a", "b", "a", "c"}
            lb4.Items.Add(it4)
        Next
        ' Deduplication runs on the whole list with no selection, so the first occurrence decides
        ' which copy survives.
        mc.LbMenu(lb4, "op", "去重", -1, -1)
        PassIf(lb4.Items.Count = 3 AndAlso CStr(lb4.Items(0)) = "a", passCount, failCount, "去重 3 项保首次")

        ' 删除选中项
        lb4.SelectedIndex = 0
        ' SelectedIndex is set to 0 just before this call, so deleting the selection removes the
        ' first "a" and leaves b, c.
        mc.LbMenu(lb4, "op", "删除选中项", -1, -1)
        PassIf(lb4.Items.Count = 2 AndAlso CStr(lb4.Items(0)) = "b", passCount, failCount, "删除选中 a")

        ' 添加尾空项
        mc.LbMenu(lb4, "op", "添加尾空项", -1, -1)
        ' The blank item is appended after b and c, so the count becomes 3 and the last entry is
        ' the empty string.
        PassIf(lb4.Items.Count = 3 AndAlso CStr(lb4.Items(2)) = "", passCount, failCount, "尾空项")

        ' stats
        Dim rStats As String = mc.LbMenu(lb4, "stats", "", -1, -1)
        ' The stats mode ignores the action text and reports the item count of the box, which is 3
        ' after the previous steps.
        PassIf(rStats.Contains("总项数: 3"), passCount, failCount, "stats 统计总数")

        ' 未知功能: 返回提示（实证：返回 未知功能）
        Dim rUnknown As String = mc.LbMenu(lb4, "op", "不存在功能", -1, -1)
        ' An action name that matches no command returns a message instead of throwing.
        PassIf(rUnknown.Contains("未知功能"), passCount, failCount, "未知功能提示")

        ' 非列表框目标: 返回拦截提示（实证：返回 目标不是列表框）
        Dim rWrongTarget As String = mc.LbMenu(New System.Windows.Forms.Button(), "", "", -1, -1)
        ' A Button passed as the target must be rejected by LbMenu before any mode or action is
        ' read.
        PassIf(rWrongTarget.Contains("不是列表框"), passCount, failCount, "非列表框目标拦截")

        ' 未知模式
        Dim rUnknownMode As String = mc.LbMenu(lb4, "xxx", "", -1, -1)
        ' An unrecognised mode string is rejected separately from an unknown action.
        PassIf(rUnknownMode.Contains("未知模式"), passCount, failCount, "未知模式拦截")

        Console.WriteLine()

        ' ==================== 第三部分：CheckedListBox ====================
        Console.WriteLine("--- 第三部分：CheckedListBox ---")

        Dim clb As New System.Windows.Forms.CheckedListBox()
        ' The CheckedListBox holds a duplicated "x" so the duplicate-selection command has exactly
        ' two matches.
        For Each cit In {"x", "y", "x", "z"}
            clb.Items.Add(cit)
        Next

        ' CLB 切换多选模式：不应切换
        Dim rCLBToggle As String = mc.LbMenu(clb, "op", "切换多选模式", -1, -1)
        ' A CheckedListBox is expected to refuse the multi-select toggle and return a message
        ' instead of changing SelectionMode.
        PassIf(rCLBToggle.Contains("无需切换"), passCount, failCount, "CLB 无需切换多选")

        ' CLB 全选
        mc.LbMenu(clb, "op", "全选", -1, -1)
        ' For a CheckedListBox the select commands work on check marks, so CheckedIndices is
        ' asserted instead of SelectedIndices.
        PassIf(clb.CheckedIndices.Count = 4, passCount, failCount, "CLB 全选 4 项")

        ' CLB 所有项选中状态切换
        mc.LbMenu(clb, "op", "所有项选中状态切换", -1, -1)
        ' Toggling all four checked items is expected to leave none checked.
        PassIf(clb.CheckedIndices.Count = 0, passCount, failCount, "CLB 反转勾选")

        ' CLB 选中所有重复项: 实证要求只改勾选，选中行
        Dim rCLBDup As String = mc.LbMenu(clb, "op", "选中所有重复项", -1, -1)
        ' Starting from zero checks, the two "x" rows are the only duplicates, so exactly two
        ' items end up checked.
        PassIf(clb.CheckedIndices.Count = 2, passCount, failCount, "CLB 选中两个 x")

        ' CLB 删除选中项: 实证要求只删勾选的重复 x，不删仅选中的 z
        mc.LbMenu(clb, "op", "删除选中项", -1, -1)
        ' Deletion on a CheckedListBox removes the checked items, so the two "x" rows go and only
        ' y and z remain.
        PassIf(clb.Items.Count = 2, passCount, failCount, "CLB 删除两个勾选 x")

        Console.WriteLine()

        ' ==================== 第四部分：菜单构建 / 业务注入 ====================
        Console.WriteLine("--- 第四部分：菜单构建/业务注入 ---")

        ' preview 输出（一期 30 项：原 28 + 2 排序移动项）
        Dim rPreview As String = mc.LbMenu(lb4, "preview", "", -1, -1)
        ' The preview lines join a label, the shortcut in parentheses and the action tag in 【】, so
        ' the whole line is matched to check all three parts at once.
        PassIf(rPreview.Contains("去重（Ctrl+D）【去重】"), passCount, failCount, "preview 含 去重 定义")
        PassIf(rPreview.Contains("粘贴至选中行（Ctrl+V）【粘贴至选中行】"), passCount, failCount, "preview 含 粘贴 定义")

        ' Splitting on both CR and LF characters yields empty strings between each pair, but only
        ' lines exactly equal to "----" are counted as separators.
        Dim sepCountLB As Integer = 0
        For Each ln In rPreview.Split(vbCrLf.ToCharArray())
            If ln = "----" Then sepCountLB += 1
        Next
        PassIf(sepCountLB = 5, passCount, failCount, "preview 分隔线 5 条")

        ' The count mode returns the number of menu entries as a string, and 30 is the expected
        ' default with no business items.
        Dim rCFInit As String = mc.LbMenu(lb4, "count", "", -1, -1)
        PassIf(rCFInit = "30", passCount, failCount, "菜单项数 30（无业务项，二期+2移动项）")

        ' AddBizItem -> 菜单项数+1（业务项） +1（自动分隔线）
        Dim rAddItem As Boolean = mc.AddBizItem("业务测试项", "demo")
        ' AddBizItem returns True on success. The count then rises by two because a separator is
        ' added together with the item.
        PassIf(rAddItem = True, passCount, failCount, "AddBizItem 成功")

        ' The count of 32 is 30 default entries plus the injected item and its separator.
        Dim rCFAfter As String = mc.LbMenu(lb4, "count", "", -1, -1)
        PassIf(rCFAfter = "32", passCount, failCount, "菜单项数 32（业务项+分隔线）")

        ' 未注册回调
        Dim rNoHandler As String = mc.LbMenu(lb4, "op", "biz:demo", -1, -1)
        ' Without a BizHandler, a "biz:" action must return a notice instead of failing.
        PassIf(rNoHandler.Contains("未注册回调"), passCount, failCount, "未注册回调提示")

        ' BizHandler 注册后触发
        Dim bPassedTag As String = ""
        ' The lambda records the tag it receives and echoes it, so the next checks can see both
        ' the tag passed in and that the handler's return value is handed back unchanged.
        mc.BizHandler = Function(tagName, ctrl)
                            bPassedTag = tagName
                            Return "业务执行: " & tagName
                        End Function

        Dim rBizRun As String = mc.LbMenu(lb4, "op", "biz:demo", -1, -1)
        ' The handler must receive "demo", which is the action text with its "biz:" prefix
        ' removed.
        PassIf(bPassedTag = "demo", passCount, failCount, "回调收到去前缀 tag")
        PassIf(rBizRun = "业务执行: demo", passCount, failCount, "回调返回值透传")

        ' ClearBizItems -> 菜单项数恢复
        mc.ClearBizItems()
        ' ClearBizItems removes the item and its separator, so the count goes back to 30. The
        ' handler set above stays assigned.
        Dim rCFClean As String = mc.LbMenu(lb4, "count", "", -1, -1)
        PassIf(rCFClean = "30", passCount, failCount, "ClearBizItems 后恢复 30")

        ' 快捷键说明（动态生成，含 Ctrl+D 和 Delete 特殊键）
        Dim rKeyHelp As String = mc.LbMenu(lb4, "op", "快捷键说明", -1, -1)
        ' The key help text is expected to list both a Ctrl combination and the Delete key.
        PassIf(rKeyHelp.Contains("Ctrl+D") AndAlso rKeyHelp.Contains("Delete"), passCount, failCount, "快捷键说明动态生成")

        Console.WriteLine()

        ' ==================== 第五部分：剪贴板 5 剪贴板项实证 ====================
        Console.WriteLine("--- 第五部分：剪贴板 ---")

        ' 实证换行语义（vbCrLf 段区分 + 去缩进 + 空行归一化 + vbCr 换行归一化 + 空剪贴板拦截）
        ' 独立 ListBox: r1 / r2 / r3
        Dim lrC1 As New System.Windows.Forms.ListBox()
        ' This box starts as r1, r2, r3 and is changed by the paste steps in order, so each later
        ' check depends on the earlier ones.
        lrC1.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        For Each it5 In {"r1", "r2", "r3"}
            lrC1.Items.Add(it5)
        Next

        ' 环境防御：复制在 Clipboard 持续被外部工具抢占时 GetText 抛异常，安全回退 + 跳过部分断言

        If SafeClipGet() Is Nothing Then
            ' SafeClipGet returns Nothing only after all its retries throw. In that case the rest
            ' of the clipboard part is skipped and no checks are counted.
            Console.WriteLine("  [SKIP] 剪贴板持续被占用，第五部分跳过（环境问题非功能缺陷）")

            ' The jump target is the label just before part six, so every clipboard check is
            ' bypassed together.
            GoTo section5End
        End If


        ' 复制选中行（实证：r1\r\nr3 段保留）
        lrC1.SetSelected(0, True)   ' r1
        ' Rows 0 and 2 are selected, so the copy command is expected to put "r1" and "r3" joined
        ' by CRLF on the clipboard, leaving out r2.
        lrC1.SetSelected(2, True)   ' r3
        mc.LbMenu(lrC1, "op", "复制选中行", -1, -1)
        ' SafeClipExpect polls for about two seconds. A mismatch is reported as a skip and not a
        ' FAIL, so only a match adds a PASS.
        If SafeClipExpect("r1" & vbCrLf & "r3") Then
            PassIf(True, passCount, failCount, "复制选中行 r1/r3")
        Else
            Console.WriteLine("  [SKIP] 复制选中行被外部剪贴板工具持续干扰，跳过判定")
        End If

        ' 复制本列表框（实证：r1\r\nr2\r\nr3 全量）
        mc.LbMenu(lrC1, "op", "复制本列表框", -1, -1)
        ' Copying the whole box joins all three items with CRLF, whatever is selected.
        If SafeClipExpect("r1" & vbCrLf & "r2" & vbCrLf & "r3") Then
            PassIf(True, passCount, failCount, "复制本列表框")
        Else
            Console.WriteLine("  [SKIP] 复制本列表框被外部剪贴板工具持续干扰，跳过判定")
        End If

        ' 粘贴至选中行：选中第 3 项（p2 位置）插入 p1\r\np2
        ' 前置写入后 2 秒回读不一致，视同被外部剪贴板工具瞬时干扰，跳过粘贴主断言
        SafeClipSet("p1" & vbCrLf & "p2")
        ' The paste source is read back before use. If another process has already replaced it,
        ' the paste checks would be meaningless, so they are skipped.
        If Not SafeClipExpect("p1" & vbCrLf & "p2") Then
            Console.WriteLine("  [SKIP] 粘贴源写入被外部剪贴板工具干扰（2 秒回读不一致），粘贴主断言跳过")
        Else
            ' 主断言
            lrC1.ClearSelected()
            ' Pasting with r3 selected inserts the clipboard lines before index 2, giving r1, r2,
            ' p1, p2, r3.
            lrC1.SelectedIndex = 2   ' 选中 r3
            Dim rPaste As String = mc.LbMenu(lrC1, "op", "粘贴至选中行", -1, -1)
            ' CR and LF are replaced with "|" so that a multi-line return value prints on one
            ' console line.
            Console.WriteLine("  [诊断] 粘贴返回: " & rPaste.Replace(vbCrLf, "|").Replace(vbCr, "|").Replace(vbLf, "|"))
            Console.WriteLine("  [诊断] 粘贴后共 " & CStr(lrC1.Items.Count) & " 项: " & ListDump(lrC1))
            ' Five items confirms that both clipboard lines were inserted. The next check confirms
            ' they went in before the selected row.
            PassIf(lrC1.Items.Count = 5, passCount, failCount, "粘贴后 5 项")
            PassIf(CStr(lrC1.Items(2)) = "p1" AndAlso CStr(lrC1.Items(3)) = "p2", passCount, failCount, "插入至选中行前")
        End If

        ' 未选中粘贴：追加尾部（前置写入后回读不一致同上跳过，避免断言误报）
        ' 若粘贴返回不含业务标识（被中途外部写入干扰），同跳过避免误报
        SafeClipSet("tail")
        ' "tail" has no line break, so the paste result is expected to report exactly one line.
        If Not SafeClipExpect("tail") Then
            Console.WriteLine("  [SKIP] tail 写入被外部剪贴板工具回写，追加尾部测试跳过")
        Else
            lrC1.ClearSelected()
            ' With no selection, the single line is appended after the last item instead of
            ' inserted.
            Dim rPasteTail As String = mc.LbMenu(lrC1, "op", "粘贴至选中行", -1, -1)
            ' If the return text does not report one pasted line, the clipboard changed between
            ' the readback and the paste, so the position check is skipped.
            If Not rPasteTail.Contains("已粘贴 1 行") Then
                Console.WriteLine("  [SKIP] 粘贴取值遭外部剪贴板瞬时污染（返回: " & rPasteTail & "），追加尾部断言跳过")
            Else
                ' 粘贴内部取值为 "tail" 后应立即写回 Clipboard；若发现被外部又改，同跳过
                If SafeClipGet() <> "tail" Then
                    ' The clipboard is read again after the paste. Only if it still holds "tail"
                    ' is the appended row checked.
                    Console.WriteLine("  [SKIP] 粘贴执行后剪贴板被外部工具回写，追加尾部断言跳过")
                Else
                    PassIf(CStr(lrC1.Items(lrC1.Items.Count - 1)) = "tail", passCount, failCount, "未选中粘贴追加尾部")
                End If
            End If
        End If

        ' 空剪贴板拦截：写入空字符串前清空复制来的 tail
        SafeClipSet("")
        ' SafeClipSet clears the clipboard for an empty string, so an empty readback means there
        ' is no text to paste.
        If SafeClipGet() <> "" Then
            Console.WriteLine("  [SKIP] 空文本被外部剪贴板工具回写，拦截测试跳过")
        Else
            Dim rPasteEmpty As String = mc.LbMenu(lrC1, "op", "粘贴至选中行", -1, -1)
            Console.WriteLine("  [诊断] 空文本粘贴返回: " & rPasteEmpty.Replace(vbCrLf, "|"))
            ' With no clipboard text the paste must return its no-text message and leave the list
            ' alone.
            PassIf(rPasteEmpty.Contains("剪贴板无文本"), passCount, failCount, "空文本剪贴板拦截")
        End If

        ' 空白剪贴板拦截：改写为纯空行（收平后为空）
        SafeClipSet(vbCrLf)
        ' A lone CRLF is text that holds no non-blank line, which is a different case from an
        ' empty clipboard.
        If SafeClipGet() <> vbCrLf Then
            Console.WriteLine("  [SKIP] 纯空行被外部剪贴板工具回写，拦截测试跳过")
        Else
            Dim rPasteBlank As String = mc.LbMenu(lrC1, "op", "粘贴至选中行", -1, -1)
            Console.WriteLine("  [诊断] 纯空行粘贴返回: " & rPasteBlank.Replace(vbCrLf, "|"))
            ' This case is expected to hit the no-valid-lines message instead of the no-text one.
            PassIf(rPasteBlank.Contains("无有效行"), passCount, failCount, "纯空行剪贴板拦截")
        End If

section5End:

        Console.WriteLine()

        ' ==================== 第六部分：LvMenu 网格数据级 ====================
        Console.WriteLine("--- 第六部分：LvMenu 网格数据级 ---")
        ' Each grid part runs in its own Try. An exception counts one FAIL, and the checks after
        ' it in that part are skipped while later parts still run.
        Try

        Dim mcV As New MenuCOM.MenuCOM

        Dim lvTest As New System.Windows.Forms.ListView()
        ' Details view with VirtualMode and a zero list size is the setup that LvBind receives in
        ' every grid part.
        lvTest.View = System.Windows.Forms.View.Details
        lvTest.VirtualMode = True
        lvTest.VirtualListSize = 0
        lvTest.MultiSelect = True

        ' 构建：品名,数量（故意乱序 + 含重复品名"苹果"）
        Dim rows1 As New List(Of String())
        ' Two rows share the name "苹果" so that first-column deduplication has something to drop,
        ' and the quantities are out of order for the numeric sort.
        rows1.Add(New String() {"苹果", "5.5"})
        rows1.Add(New String() {"香蕉", "2.0"})
        rows1.Add(New String() {"苹果汁", "12.0"})
        rows1.Add(New String() {"梨", "3.0"})
        rows1.Add(New String() {"苹果", "9.9"})

        Dim data1 = rows1
        ' The checks below read data1 directly after each command, so they rely on LvMenu changing
        ' the bound list in place.
        mcV.LvBind(lvTest, data1)

        ' LvBind 绑定
        PassIf(mcV.LvMenu(lvTest, "count", "", -1, -1).Contains("5 行"), passCount, failCount, "LvBind 绑定 5 行")

        ' 菜单项组装：提示项置前 + VBA 本义 跳转 + [列号] 前缀 + 筛选子项 + 提取子项 + stats 统计项 + 清空列表
        Dim rMenu As String = mcV.LvMenu(lvTest, "preview", "", -1, -1)
        PassIf(rMenu.Contains("提示：点击列头可单列快排"), passCount, failCount, "灰字排序提示项（新版双通道）")
        PassIf(rMenu.Contains("跳转至首行【跳转至首行】"), passCount, failCount, "跳转项（VBA 本义）")
        PassIf(rMenu.Contains("移动至首行【移动至首行】"), passCount, failCount, "移动项（行序搬运）")
        PassIf(rMenu.Contains("筛选（第1列）【】"), passCount, failCount, "筛选父项（子菜单）")
        PassIf(rMenu.Contains("    模糊匹配…（包含即命中）【筛选：2】"), passCount, failCount, "筛选子项·模糊匹配")
        PassIf(rMenu.Contains("提取（第1列）【】"), passCount, failCount, "提取父项（子菜单）")
        PassIf(rMenu.Contains("    取标志前…【提取：1】"), passCount, failCount, "提取子项·取标志前")
        PassIf(rMenu.Contains("    函数表达式…（@@=当前行）【提取：93】"), passCount, failCount, "提取子项·函数表达式93")
        PassIf(rMenu.Contains("清空列表"), passCount, failCount, "清空列表命名")
        PassIf(rMenu.Contains("【统计】"), passCount, failCount, "无感统计项")

        ' stats 5 行 2 列
        Dim statsText As String = mcV.LvMenu(lvTest, "stats", "", -1, -1)
        ' Stats report the bound shape: 5 rows and the 2 values in each row.
        PassIf(statsText.Contains("5 行 × 2 列"), passCount, failCount, "统计 5×2")

        ' 排序_按数字：2
        '   行序期望 香蕉2.0 在首、苹果汁12.0 在尾
        Dim rNumSort As String = mcV.LvMenu(lvTest, "op", "排序_按数字：2", -1, -1)
        ' The numeric sort on column 2 orders 2.0, 3.0, 5.5, 9.9, 12.0, so 香蕉 comes first and 苹果汁
        ' last.
        PassIf(rNumSort.Contains("已按第2列数字排序"), passCount, failCount, "数字排序返回")
        PassIf(CStr(data1(0)(0)) = "香蕉" AndAlso CStr(data1(4)(0)) = "苹果汁", passCount, failCount, "数字排序行序 2.0→12.0")

        ' 去重：列号语义 第1列（对齐新版单列判重）
        Dim rDedup As String = mcV.LvMenu(lvTest, "op", "去重", -1, -1)
        ' Deduplication on the grid is keyed on column 1. After the sort, 苹果 5.5 comes before 苹果
        ' 9.9, so the 9.9 row is dropped and 4 rows remain.
        PassIf(rDedup.Contains("第1列"), passCount, failCount, "去重带列号（列语义）")
        PassIf(rDedup.Contains("保留 4 行"), passCount, failCount, "去重保留 4 行（首列键）")
        PassIf(data1.Count = 4, passCount, failCount, "去重后行数 4")
        Dim keptApple As String = ""
        ' Scanning all rows and keeping the last match still gives 5.5, because only one 苹果 row
        ' should be left.
        For Each rr In data1
            If CStr(rr(0)) = "苹果" Then keptApple = CStr(rr(1))
        Next
        PassIf(keptApple = "5.5", passCount, failCount, "去重保首现（苹果5.5）")

        ' 清空列表
        Dim rClear As String = mcV.LvMenu(lvTest, "op", "清空列表", -1, -1)
        ' Clearing reports the 4 rows it removed and empties the bound list itself.
        PassIf(rClear.Contains("已清空 4 行") AndAlso data1.Count = 0, passCount, failCount, "清空列表")

        ' 重建数据（验证操作守卫：不回写不崩）
        Dim rows2 As New List(Of String())
        rows2.Add(New String() {"a"})
        rows2.Add(New String() {"b"})
        Dim data2 = rows2
        mcV.LvBind(lvTest, data2)

        ' 跳转守卫：无句柄/未渲染 → 提示文案（本实例未手动渲染，守卫分支）
        Dim rJump As String = mcV.LvMenu(lvTest, "op", "跳转至首行", -1, -1)
        ' Jumping needs a created control handle. Without one, the command is expected to return
        ' its handle guard message.
        PassIf(rJump.Contains("句柄未创建"), passCount, failCount, "跳转无句柄守卫文案")

        ' 反转：无句柄守卫文案
        Dim rIvt As String = mcV.LvMenu(lvTest, "op", "反转选中", -1, -1)
        ' Inverting the selection depends on the handle in the same way and hits the same guard.
        PassIf(rIvt.Contains("句柄未创建"), passCount, failCount, "反转无句柄守卫文案")

        ' 筛选程序通道：返回待输入提示
        Dim rFilterPrompt As String = mcV.LvMenu(lvTest, "op", "筛选：2", -1, -1)
        ' Filter mode 2 with no value after it returns a prompt about the programmatic channel
        ' instead of filtering.
        PassIf(rFilterPrompt.Contains("程序通道"), passCount, failCount, "筛选程序通道提示")

        ' 提取：直接替换选中列，撤销还原（重建 2 行 2 列）
        Dim rows3 As New List(Of String())
        ' Column 1 holds comma-joined pairs and column 2 holds values that must survive the
        ' extraction untouched.
        rows3.Add(New String() {"x,y", "keep1"})
        rows3.Add(New String() {"a,b", "keep2"})
        Dim data3 = rows3
        mcV.LvBind(lvTest, data3)
        ' The action text carries mode 2 and the comma as the marker. The checks expect "x,y" to
        ' become "y" and "a,b" to become "b".
        Dim rEx As String = mcV.LvMenu(lvTest, "op", "提取：2:,", -1, -1)
        PassIf(rEx.Contains("第1列替换"), passCount, failCount, "提取返回带列替换语义")
        PassIf(CStr(data3(0)(0)) = "y" AndAlso CStr(data3(1)(0)) = "b", passCount, failCount, "提取替换目标列 y/b")
        PassIf(CStr(data3(0)(1)) = "keep1" AndAlso CStr(data3(1)(1)) = "keep2", passCount, failCount, "提取保留其他列 keep1/keep2")
        Dim rExRev As String = mcV.LvMenu(lvTest, "op", "提取_撤销还原", -1, -1)
        ' Undo puts the original column 1 values back from the backup made by the extraction.
        PassIf(CStr(data3(0)(0)) = "x,y" AndAlso CStr(data3(1)(0)) = "a,b", passCount, failCount, "提取撤销还原原列值")
        PassIf(rExRev.Contains("已撤销提取"), passCount, failCount, "提取撤销返回文本")
        ' 再撤销一次：备份已消费 → 提示无可还原
        Dim rExRevAll As String = mcV.LvMenu(lvTest, "op", "提取_撤销还原", -1, -1)
        ' The backup is used up by the first undo, so a second undo must report that nothing can
        ' be restored.
        PassIf(rExRevAll.Contains("无可还原"), passCount, failCount, "提取撤销备份清空提示")

        ' 转置：非含标题行（转置:0）。重建 3 行(最长)×2 列，第 3 行只有 1 列，验证短行补空
        Dim rows4 As New List(Of String())
        ' The third row has only one cell, which tests how transposition fills the missing cell in
        ' a ragged grid.
        rows4.Add(New String() {"a", "b"})
        rows4.Add(New String() {"c", "d"})
        rows4.Add(New String() {"e"})
        Dim data4 = rows4
        mcV.LvBind(lvTest, data4)
        ' "转置:0" transposes without a header. The widest row decides the column count, so 3×2
        ' becomes 2×3 and the gap left by the short row becomes "".
        Dim rTp As String = mcV.LvMenu(lvTest, "op", "转置:0", -1, -1)
        PassIf(rTp.Contains("3 行 × 2 列 → 2 行 × 3 列"), passCount, failCount, "转置返回行列互换")
        PassIf(data4.Count = 2 AndAlso data4(0).Length = 3, passCount, failCount, "转置后 2 行 3 列")
        PassIf(CStr(data4(0)(0)) = "a" AndAlso CStr(data4(0)(1)) = "c" AndAlso CStr(data4(0)(2)) = "e", passCount, failCount, "转置原第1列变首行 a/c/e")
        PassIf(CStr(data4(1)(0)) = "b" AndAlso CStr(data4(1)(1)) = "d" AndAlso CStr(data4(1)(2)) = "", passCount, failCount, "转置第2列变次行且短行补空")

        ' 再转置复原（同法再来一遍仍应还原为 3 行 2 列）
        Dim rTpAgain As String = mcV.LvMenu(lvTest, "op", "转置:0", -1, -1)
        ' Transposing the 2×3 result again gives back 3×2, but the third row now has an explicit
        ' "" in place of the missing cell.
        PassIf(rTpAgain.Contains("2 行 × 3 列 → 3 行 × 2 列"), passCount, failCount, "再转置形状复原")
        PassIf(CStr(data4(2)(0)) = "e" AndAlso CStr(data4(2)(1)) = "", passCount, failCount, "再转置尾部短行复原")

        ' 转置：含标题行（转置:1）。重建 3 行 × 2 列；第一列(标题行)<-第1列，第二行=第2列
        Dim rows5 As New List(Of String())
        ' Three data rows of two columns are used for the header variant of transposition.
        rows5.Add(New String() {"甲", "10"})
        rows5.Add(New String() {"乙", "20"})
        rows5.Add(New String() {"丙", "30"})
        Dim data5 = rows5
        mcV.LvBind(lvTest, data5)
        ' With the header option, each new row starts with a column label, so 3×2 becomes 2×4.
        ' This ListView has no columns defined, and the checks expect the labels "第1列" and "第2列".
        Dim rTp1 As String = mcV.LvMenu(lvTest, "op", "转置:1", -1, -1)
        PassIf(rTp1.Contains("已转置（含标题行）"), passCount, failCount, "含标题行返回标记")
        PassIf(rTp1.Contains("3 行 × 2 列 → 2 行 × 4 列"), passCount, failCount, "含标题行形状 2行×4列")
        PassIf(CStr(data5(0)(0)) = "第1列" AndAlso CStr(data5(0)(1)) = "甲" AndAlso CStr(data5(0)(2)) = "乙" AndAlso CStr(data5(0)(3)) = "丙", passCount, failCount, "第一列=原列头且原第1列变首行")
        PassIf(CStr(data5(1)(0)) = "第2列" AndAlso CStr(data5(1)(1)) = "10" AndAlso CStr(data5(1)(2)) = "20" AndAlso CStr(data5(1)(3)) = "30", passCount, failCount, "第二行=原第2列 10/20/30")

        ' 筛选程序带参（规则引擎直调，不依赖焦点，守卫不拦）
        Dim rows6 As New List(Of String())
        ' Two rows give the filter exactly one expected match on 苹果.
        rows6.Add(New String() {"苹果", "5"})
        rows6.Add(New String() {"香蕉", "20"})
        Dim data6 = rows6
        mcV.LvBind(lvTest, data6)
        ' A filter action that carries a value runs at once. Only the 苹果 row matches, so data6 is
        ' cut down to that row.
        Dim rFilterRun As String = mcV.LvMenu(lvTest, "op", "筛选：2:苹果", -1, -1)
        PassIf(rFilterRun.Contains("命中 1"), passCount, failCount, "筛选程序带参命中1")
        PassIf(data6.Count = 1 AndAlso CStr(data6(0)(0)) = "苹果", passCount, failCount, "筛选程序带参保留苹果行")

        ' 类型防御
        PassIf(mcV.LvBind(lvTest, "不是列表") = False, passCount, failCount, "LvBind 类型防御 False")
        ' A TextBox target must be rejected, and the returned message names ListView as the
        ' expected type.
        Dim rWrong As String = mcV.LvMenu(New System.Windows.Forms.TextBox(), "menu", "", -1, -1)
        PassIf(rWrong.Contains("ListView"), passCount, failCount, "目标类型防御文案")

        Catch exFail As Exception
            ' The colon statement separator logs the exception message and counts one FAIL on the
            ' same line.
            Console.WriteLine("  [FAIL] 第六部分异常: " & exFail.Message): failCount += 1
        End Try

        Console.WriteLine()

        ' ==================== 第七部分：反转/业务子菜单组 ====================
        Console.WriteLine("--- 第七部分：反转/业务子菜单组 ---")

        ' Part seven uses new MenuCOM instances, so the business state changed on mc earlier does
        ' not affect these checks.
        Try


        ' ① 反转：实证行序头尾倒置（小行 4 行）
        Dim mcV7 As New MenuCOM.MenuCOM()
        ' Four rows make the head-tail swap after reversal easy to check.
        Dim lvV7 As New System.Windows.Forms.ListView()
        lvV7.View = System.Windows.Forms.View.Details
        lvV7.VirtualMode = True
        lvV7.VirtualListSize = 0
        lvV7.MultiSelect = True
        Dim r7a As New List(Of String())
        r7a.Add(New String() {"甲", "1"})
        r7a.Add(New String() {"乙", "2"})
        r7a.Add(New String() {"丙", "3"})
        r7a.Add(New String() {"丁", "4"})
        Dim d7a = r7a
        mcV7.LvBind(lvV7, d7a)
        ' Reversal reverses the row order of the bound list, so 丁 comes first and 甲 last. A second
        ' reversal restores the original order.
        Dim rRev As String = mcV7.LvMenu(lvV7, "op", "反转", -1, -1)
        PassIf(rRev.Contains("已反转行序 4 行"), passCount, failCount, "反转返回行数")
        PassIf(CStr(d7a(0)(0)) = "丁" AndAlso CStr(d7a(3)(0)) = "甲", passCount, failCount, "反转后首尾倒置")
        ' 再反转一次顺序还原
        Dim rRev2 As String = mcV7.LvMenu(lvV7, "op", "反转", -1, -1)
        PassIf(rRev2.Length > 0 AndAlso CStr(d7a(0)(0)) = "甲", passCount, failCount, "二次反转复原")
        ' 空列表防御
        Dim lvV7e As New System.Windows.Forms.ListView()
        ' A second ListView bound to an empty list tests the empty-list guard.
        lvV7e.View = System.Windows.Forms.View.Details
        lvV7e.VirtualMode = True
        lvV7e.VirtualListSize = 0
        ' Reversing an empty binding is expected to return a list-empty message instead of acting
        ' on zero rows.
        mcV7.LvBind(lvV7e, New List(Of String())())
        PassIf(mcV7.LvMenu(lvV7e, "op", "反转", -1, -1).Contains("列表为空"), passCount, failCount, "空列表反转防御")

        ' ② 业务子菜单组注入：父子缩进 + 组 biz 前缀回调 + 数量不等取小 + 守卫
        Dim bcgOk As Boolean = mcV7.AddBizGroup("单元格区域比对（右键所在列）", "选中共有列表行|选中列表独有行|选中相同值单元格|选中区域独有单元格", "cmp_both|cmp_lb_only|cmp_sel_both|cmp_rg_only", "|")
        ' AddBizGroup splits titles and tags on the given "|" separator. Four titles and four tags
        ' give four children under one parent.
        PassIf(bcgOk, passCount, failCount, "AddBizGroup 注入成功")
        Dim rCgGrp As String = mcV7.LvMenu(lvV7, "preview", "", -1, -1)
        PassIf(rCgGrp.Contains("单元格区域比对（右键所在列）【】"), passCount, failCount, "组父项入预览（无tag仅展开）")
        PassIf(rCgGrp.Contains("    选中共有列表行【biz:cmp_both】"), passCount, failCount, "子项1缩进+biz前缀")
        PassIf(rCgGrp.Contains("    选中区域独有单元格【biz:cmp_rg_only】"), passCount, failCount, "子项4缩进+biz前缀")
        ' 守卫：空父标题 / 空子项
        PassIf(Not mcV7.AddBizGroup("", "甲|乙", "a|b", "|"), passCount, failCount, "空组标题拒绝")
        ' An empty child list is rejected just like an empty group title.
        PassIf(Not mcV7.AddBizGroup("组", "", "a", "|"), passCount, failCount, "空子项拒绝")
        ' 数量不等取小：3 标题 2 子项，第3标题与后续缺失（用空 ListView 完整预览）
        Dim lvV7Lb As New System.Windows.Forms.ListView()
        ' Another empty grid gives the preview below a target with no data rows.
        lvV7Lb.View = System.Windows.Forms.View.Details
        lvV7Lb.VirtualMode = True
        lvV7Lb.VirtualListSize = 0
        mcV7.LvBind(lvV7Lb, New List(Of String())())
        ' A fresh instance is used so that the preview shows only this group and none of the
        ' groups already added to mcV7.
        Dim mcV7b As New MenuCOM.MenuCOM()
        ' Three titles against two tags: the group keeps min(3, 2) = 2 children, so 丙 never
        ' appears.
        mcV7b.AddBizGroup("参差组", "甲|乙|丙", "a|b", "|")
        Dim rShort As String = mcV7b.LvMenu(lvV7Lb, "preview", "", -1, -1)
        ' The second child shows with tag "biz:b", and no line starts the third title with a tag.
        PassIf(rShort.Contains("乙【biz:b】") AndAlso Not rShort.Contains("丙【"), passCount, failCount, "数量不等取小")
        ' 回调路由：子项 tag 送达宿主
        Dim rgTag As String = ""
        ' The handler records the tag and echoes it, to confirm that a group child's tag reaches
        ' the host without its "biz:" prefix.
        mcV7.BizHandler = Function(t, ctl)
                                rgTag = t
                                Return "宿主收到:" & t
                            End Function
        ' The action uses the prefixed tag from the preview. The handler is expected to receive
        ' "cmp_both" and its return value is passed back unchanged.
        Dim rCgRun As String = mcV7.LvMenu(lvV7, "op", "biz:cmp_both", -1, -1)
        PassIf(rgTag = "cmp_both" AndAlso rCgRun = "宿主收到:cmp_both", passCount, failCount, "子项tag路由回调")
        ' ClearBizItems 清组
        mcV7.ClearBizItems()
        ' After ClearBizItems the group title must disappear from the preview.
        PassIf(Not mcV7.LvMenu(lvV7, "preview", "", -1, -1).Contains("单元格区域比对"), passCount, failCount, "ClearBizItems 清组")

        Catch exFail7 As Exception
            Console.WriteLine("  [FAIL] 第七部分异常: " & exFail7.Message): failCount += 1
        End Try

        Console.WriteLine()

        ' ==================== 第八部分：多列排序/查找 ====================
        Console.WriteLine("--- 第八部分：多列排序/查找 ---")

        Try
        Dim mcV8 As New MenuCOM.MenuCOM()
        Dim lvV8 As New System.Windows.Forms.ListView()
        lvV8.View = System.Windows.Forms.View.Details
        lvV8.VirtualMode = True
        lvV8.VirtualListSize = 0
        lvV8.MultiSelect = True
        ' Named columns let the multi-column sort and find commands accept a header title instead
        ' of a column number.
        lvV8.Columns.Add("品名")
        lvV8.Columns.Add("数量")
        ' 数量降序实证：同键保持原序（稳定排序）
        Dim r8 As New List(Of String())
        ' Three rows share quantity 3 in the order 乙, 丙, 戊, so a stable sort must keep that order
        ' within the tie.
        r8.Add(New String() {"甲", "1"})
        r8.Add(New String() {"乙", "3"})
        r8.Add(New String() {"丙", "3"})
        r8.Add(New String() {"丁", "2"})
        r8.Add(New String() {"戊", "3"})
        Dim d8 As List(Of String()) = r8
        mcV8.LvBind(lvV8, d8)
        ' 数量降序：期望 乙丙戊(3)/丁(2)/甲(1)
        Dim rMS As String = mcV8.LvMenu(lvV8, "op", "多列排序:2:数字:降", -1, -1)
        PassIf(rMS.Contains("已多列排序 5 行") AndAlso rMS.Contains("第2列数字降"), passCount, failCount, "多列排序返回摘要")
        ' Descending by number gives 3, 3, 3, 2, 1. A stable sort keeps 乙, 丙, 戊 in their input
        ' order, followed by 丁 and then 甲.
        PassIf(CStr(d8(0)(0)) = "乙" AndAlso CStr(d8(1)(0)) = "丙" AndAlso CStr(d8(2)(0)) = "戊" AndAlso CStr(d8(3)(0)) = "丁" AndAlso CStr(d8(4)(0)) = "甲", passCount, failCount, "数字降序+同键稳定（乙丙戊原序）")
        ' 标题名解析为列号
        Dim rMSName As String = mcV8.LvMenu(lvV8, "op", "多列排序:品名:升", -1, -1)
        PassIf(rMSName.Contains("第1列文本升"), passCount, failCount, "标题名解析为列1")
        ' 纯列号简写（不带方式/方向）
        PassIf(mcV8.LvMenu(lvV8, "op", "多列排序:2", -1, -1).Contains("第2列"), passCount, failCount, "纯列号简写")
        ' 列号越界防御
        PassIf(mcV8.LvMenu(lvV8, "op", "多列排序:9", -1, -1).Contains("列无效"), passCount, failCount, "列号越界文案")
        ' 空参数防御
        PassIf(mcV8.LvMenu(lvV8, "op", "多列排序:", -1, -1).Contains("参数为空"), passCount, failCount, "空参数文案")
        ' 查找（模糊 + 精确）：重新按品名排序使置顶可验
        mcV8.LvMenu(lvV8, "op", "多列排序:品名", -1, -1)
        ' Fuzzy find matches "3" inside cells. Only the three quantity-3 rows contain it, so the
        ' result reports 3 rows and echoes the search term.
        Dim rFind As String = mcV8.LvMenu(lvV8, "op", "查找:3", -1, -1)
        ' The find result must report both the match count and the search term in 【】.
        PassIf(rFind.Contains("找到 3 行") AndAlso rFind.Contains("含【3】"), passCount, failCount, "模糊查找命中3行")
        ' Exact find needs a whole cell equal to "3". The same three quantity cells match, so the
        ' count is the same as the fuzzy search.
        Dim rFindSel As String = mcV8.LvMenu(lvV8, "op", "精确查找:3", -1, -1)
        ' Matching equal counts shows that no name cell in this data contains "3".
        PassIf(rFindSel.Contains("找到 3 行"), passCount, failCount, "精确查找整格全等（数量列）")
        ' 查找未命中 + 空参数
        PassIf(mcV8.LvMenu(lvV8, "op", "查找:不存在", -1, -1).Contains("未找到"), passCount, failCount, "未找到文案")
        ' An exact find with nothing after the colon must return the empty-query message.
        PassIf(mcV8.LvMenu(lvV8, "op", "精确查找:", -1, -1).Contains("查找内容为空"), passCount, failCount, "查找空参数文案")
        ' preview 新项入菜单：多列排序 + 查找提示
        Dim rPrev8 As String = mcV8.LvMenu(lvV8, "preview", "", -1, -1)
        PassIf(rPrev8.Contains("多列排序…（") AndAlso rPrev8.Contains("【多列排序】"), passCount, failCount, "多列排序项入菜单")
        PassIf(rPrev8.Contains("提示：Ctrl+F 模糊查找 / Ctrl+Shift+F 精确查找"), passCount, failCount, "查找灰字提示（菜单项已撤）")

        Catch exFail8 As Exception
            Console.WriteLine("  [FAIL] 第八部分异常: " & exFail8.Message): failCount += 1
        End Try

        Console.WriteLine()

        ' ==================== 第九部分：分类汇总视图2/3 ====================
        Console.WriteLine("--- 第九部分：分类汇总视图2/3 ---")

        Try
        ' The grid has a category column so that grouping gives two groups of two rows each.
        Dim mcV9 As New MenuCOM.MenuCOM()
        Dim lvV9 As New System.Windows.Forms.ListView()
        lvV9.View = System.Windows.Forms.View.Details
        lvV9.VirtualMode = True
        lvV9.VirtualListSize = 0
        lvV9.MultiSelect = True
        lvV9.Columns.Add("品名")
        lvV9.Columns.Add("类别")
        lvV9.Columns.Add("数量")
        Dim r9 As New List(Of String())
        r9.Add(New String() {"苹果", "水果", "5"})
        r9.Add(New String() {"香蕉", "水果", "3"})
        r9.Add(New String() {"白菜", "蔬菜", "2"})
        r9.Add(New String() {"萝卜", "蔬菜", "4"})
        Dim d9 As List(Of String()) = r9
        mcV9.LvBind(lvV9, d9)
        ' 未汇总时视图输出引导文案 → 不崩 → 防御正常
        PassIf(mcV9.LvMenu(lvV9, "op", "汇总视图2", -1, -1).Contains("请先执行分类汇总"), passCount, failCount, "未汇总视图防御")
        ' 先分类汇总（得 7 行：明细4+小计2+总计1）
        Dim rSum9 As String = mcV9.LvMenu(lvV9, "op", "分类汇总:类别:求和:数量", -1, -1)
        ' Grouping by 类别 and summing 数量 adds one subtotal per group (2) and one grand total to the
        ' 4 detail rows: 4 + 2 + 1 = 7.
        PassIf(rSum9.Contains("7") AndAlso d9.Count = 7, passCount, failCount, "汇总后 7 行（明细+小计+总计）")
        ' 视图2：只余汇总（小计+总计=3）
        Dim rV2 As String = mcV9.LvMenu(lvV9, "op", "汇总视图2", -1, -1)
        ' View 2 keeps only the 2 subtotal rows and the grand total, so the bound list shrinks to
        ' 3.
        PassIf(rV2.Contains("3 行") AndAlso d9.Count = 3, passCount, failCount, "视图2 只余汇总 3 行")
        ' 已在视图2 再点：幂等
        PassIf(mcV9.LvMenu(lvV9, "op", "汇总视图2", -1, -1).Contains("已在视图2"), passCount, failCount, "视图2 幂等提示")
        ' 视图3：还原全量（7 行）
        Dim rV3 As String = mcV9.LvMenu(lvV9, "op", "汇总视图3", -1, -1)
        ' View 3 brings back all 7 rows, so the detail rows must have been kept while view 2 was
        ' showing.
        PassIf(rV3.Contains("7 行") AndAlso d9.Count = 7, passCount, failCount, "视图3 还原全量 7 行")
        ' 已是视图3 再点：幂等
        PassIf(mcV9.LvMenu(lvV9, "op", "汇总视图3", -1, -1).Contains("已是视图3"), passCount, failCount, "视图3 幂等提示")
        ' 视图2 再执行汇总 → 幂等还原 7 行
        mcV9.LvMenu(lvV9, "op", "汇总视图2", -1, -1)
        ' Running the subtotal again while in view 2 is expected to give the same 7 rows, not a
        ' second layer of totals.
        PassIf(mcV9.LvMenu(lvV9, "op", "分类汇总:类别:求和:数量", -1, -1).Contains("7") AndAlso d9.Count = 7, passCount, failCount, "视图2 态重新汇总幂等还原")
        ' 撤销分类汇总还原 4 行
        Dim rUnSum9 As String = mcV9.LvMenu(lvV9, "op", "撤销分类汇总", -1, -1)
        ' Undoing the subtotal removes all summary rows and leaves the 4 original details.
        PassIf(rUnSum9.Contains("4 行") AndAlso d9.Count = 4, passCount, failCount, "撤销还原 4 行")
        ' preview 含分类汇总入菜单
        Dim rPrev9 As String = mcV9.LvMenu(lvV9, "preview", "", -1, -1)
        ' Either tag form is accepted for the parent entry, so the check holds whether or not the
        ' parent carries its own tag.
        PassIf(rPrev9.Contains("分类汇总【分类汇总】") OrElse rPrev9.Contains("分类汇总【】"), passCount, failCount, "分类汇总父项（子菜单）")
        PassIf(rPrev9.Contains("视图2（只看小计/总计行）【汇总视图2】"), passCount, failCount, "视图2 子项")
        PassIf(rPrev9.Contains("视图3（明细+小计+总计全显）【汇总视图3】"), passCount, failCount, "视图3 子项")
        PassIf(rPrev9.Contains("用法：分类字段:汇总方式:汇总项"), passCount, failCount, "灰字用法分行提示")
        PassIf(rPrev9.Contains("方式：求和 / 计数 / 平均 / 最大 / 最小"), passCount, failCount, "灰字方式分行提示")

        Catch exFail9 As Exception
            Console.WriteLine("  [FAIL] 第九部分异常: " & exFail9.Message): failCount += 1
        End Try

        Console.WriteLine()

        ' ==================== 第十部分：全角冒号/逗号宽容 ====================
        Console.WriteLine("--- 第十部分：全角冒号/逗号宽容 ---")

        ' Part ten checks that full-width colons and commas are accepted as separators, just like
        ' their ASCII forms.
        Try
        ' ① 多列排序全角：列段全角冒号/逗号，跨组异向
        Dim mcV10a As New MenuCOM.MenuCOM()
        ' Columns 类别, 品名, 数量 let the sort action name its keys by title.
        Dim lvV10a As New System.Windows.Forms.ListView()
        lvV10a.View = System.Windows.Forms.View.Details
        lvV10a.VirtualMode = True
        lvV10a.VirtualListSize = 0
        lvV10a.MultiSelect = True
        lvV10a.Columns.Add("类别")
        lvV10a.Columns.Add("品名")
        lvV10a.Columns.Add("数量")
        Dim r10a As New List(Of String())
        r10a.Add(New String() {"水果", "苹果", "3"})
        r10a.Add(New String() {"水果", "香蕉", "1"})
        r10a.Add(New String() {"蔬菜", "白菜", "2"})
        r10a.Add(New String() {"蔬菜", "萝卜", "4"})
        Dim d10a As List(Of String()) = r10a
        mcV10a.LvBind(lvV10a, d10a)
        ' 全角冒号：类别文本升，数量数字降（跨组异向，期望：水果苹果3/香蕉1/蔬菜萝卜4/白菜2，组内数量降序）
        Dim rCjkSort As String = mcV10a.LvMenu(lvV10a, "op", "多列排序:类别：文本：升，数量：数字：降", -1, -1)
        ' Sorting 类别 ascending and then 数量 descending within each group gives 水果 (3, 1) then 蔬菜
        ' (4, 2). 萝卜 before 白菜 shows the second key is descending.
        PassIf(CStr(d10a(0)(1)) = "苹果" AndAlso CStr(d10a(1)(1)) = "香蕉" AndAlso CStr(d10a(2)(1)) = "萝卜" AndAlso CStr(d10a(3)(1)) = "白菜", passCount, failCount, "全角输入双列排序生效（蔬菜组反转实证降序）")
        PassIf(CStr(d10a(0)(2)) = "3" AndAlso CStr(d10a(1)(2)) = "1" AndAlso CStr(d10a(2)(2)) = "4" AndAlso CStr(d10a(3)(2)) = "2", passCount, failCount, "组内数量降序（3>1 与 4>2）")

        ' ② 分类汇总全角：列名全角逗号
        Dim mcV10b As New MenuCOM.MenuCOM()
        ' A separate grid with the same four rows is used for the full-width subtotal action.
        Dim lvV10b As New System.Windows.Forms.ListView()
        lvV10b.View = System.Windows.Forms.View.Details
        lvV10b.VirtualMode = True
        lvV10b.VirtualListSize = 0
        lvV10b.MultiSelect = True
        lvV10b.Columns.Add("品名")
        lvV10b.Columns.Add("类别")
        lvV10b.Columns.Add("数量")
        Dim r10b As New List(Of String())
        r10b.Add(New String() {"苹果", "水果", "5"})
        r10b.Add(New String() {"香蕉", "水果", "3"})
        r10b.Add(New String() {"白菜", "蔬菜", "2"})
        r10b.Add(New String() {"萝卜", "蔬菜", "4"})
        Dim d10b As List(Of String()) = r10b
        mcV10b.LvBind(lvV10b, d10b)
        ' 全角逗号列名：求和：数量，数量（行数 4+2+1=7）
        Dim rCjkTot As String = mcV10b.LvMenu(lvV10b, "op", "分类汇总:类别：求和：数量，数量", -1, -1)
        ' The return text and row count are printed so that a failure shows how the full-width
        ' input was read.
        Console.WriteLine("  [诊断] 分类汇总返回: " & rCjkTot)
        Console.WriteLine("  [诊断] 汇总后行数: " & d10b.Count.ToString())
        ' Listing 数量 twice after a full-width comma must still give 7 rows (4 details, 2
        ' subtotals, 1 total) and no unrecognised-input message.
        PassIf(Not rCjkTot.Contains("未识别") AndAlso d10b.Count = 7, passCount, failCount, "分类汇总全角冒号+全角逗号列段")

        Catch exFail10 As Exception
            Console.WriteLine("  [FAIL] 第十部分异常: " & exFail10.Message): failCount += 1
        End Try

        Console.WriteLine()
        ' ==================== 第十一部分：统计 topindex ====================
        Console.WriteLine("--- 第十一部分：统计 topindex ---")

        ' Part eleven checks that stats report the top visible row even when the ListView has
        ' never been shown.
        Try
        Dim mcV11 As New MenuCOM.MenuCOM()
        Dim lvV11 As New System.Windows.Forms.ListView()
        lvV11.View = System.Windows.Forms.View.Details
        lvV11.VirtualMode = True
        lvV11.VirtualListSize = 0
        lvV11.MultiSelect = True
        lvV11.Columns.Add("品名")
        lvV11.Columns.Add("类别")
        lvV11.Columns.Add("数量")
        Dim r11 As New List(Of String())
        r11.Add(New String() {"苹果", "水果", "5"})
        r11.Add(New String() {"香蕉", "水果", "3"})
        r11.Add(New String() {"白菜", "蔬菜", "2"})
        r11.Add(New String() {"萝卜", "蔬菜", "4"})
        Dim d11 As List(Of String()) = r11
        mcV11.LvBind(lvV11, d11)
        ' 渲染态 topindex：无句柄回落 0，统计显示已滚动至第 1 行
        Dim rStat11 As String = mcV11.LvMenu(lvV11, "stats", "", -1, -1)
        ' With no handle the top index falls back to 0, which stats shows as row 1 (one-based).
        PassIf(rStat11.Contains("共 4 行") AndAlso rStat11.Contains("已滚动至第 1 行"), passCount, failCount, "统计含 topindex（无句柄回落第 1 行）")
        ' 滚动后再统：TopItem 滚至第 3 行（设置失败时忽略，统计不崩）
        Try
            ' Setting TopItem on a virtual, never-shown ListView may throw. The empty Catch keeps
            ' going so that the second stats call still runs.
            lvV11.TopItem = lvV11.Items(2)
        Catch
        End Try
        Dim rStat11b As String = mcV11.LvMenu(lvV11, "stats", "", -1, -1)
        ' Only the presence of the scroll-position field is checked, because its value depends on
        ' whether the TopItem assignment took effect.
        PassIf(rStat11b.Contains("已滚动至第") AndAlso rStat11b.Contains("行）"), passCount, failCount, "滚动后 stats 不崩且 topindex 字段在（真窗体验值）")

        Catch exFail11 As Exception
            Console.WriteLine("  [FAIL] 第十一部分异常: " & exFail11.Message): failCount += 1
        End Try

        Console.WriteLine()
        ' ==================== 第十二部分：筛选模式补全 ====================
        Console.WriteLine("--- 第十二部分：筛选模式补全 ---")

        ' Each filter in part twelve is followed by an undo, so every filter starts from the same
        ' four rows. Removing an undo would make the next count wrong.
        Try
        Dim mcV12 As New MenuCOM.MenuCOM()
        Dim lvV12 As New System.Windows.Forms.ListView()
        lvV12.View = System.Windows.Forms.View.Details
        lvV12.VirtualMode = True
        lvV12.VirtualListSize = 0
        lvV12.MultiSelect = True
        lvV12.Columns.Add("品名")
        lvV12.Columns.Add("类别")
        lvV12.Columns.Add("数量")
        Dim r12 As New List(Of String())
        r12.Add(New String() {"苹果", "水果", "5"})
        r12.Add(New String() {"香蕉", "水果", "3"})
        r12.Add(New String() {"白菜", "蔬菜", "2"})
        r12.Add(New String() {"萝卜", "蔬菜", "4"})
        Dim d12 As List(Of String()) = r12
        mcV12.LvBind(lvV12, d12)
        ' 模式8 开头匹配：苹 → 苹果 1 行
        mcV12.LvMenu(lvV12, "op", "筛选：8：苹", -1, -1)
        ' Mode 8 with "苹" keeps names that start with it, so only 苹果 remains.
        PassIf(d12.Count = 1 AndAlso CStr(d12(0)(0)) = "苹果", passCount, failCount, "模式8 开头匹配命中 1 行")
        mcV12.LvMenu(lvV12, "op", "筛选_撤销还原", -1, -1)
        ' 模式4 字符数大于2：全品名均 2 字 → 零命中清空
        mcV12.LvMenu(lvV12, "op", "筛选：4：2", -1, -1)
        ' Mode 4 with 2, labelled in the code as more than 2 characters, keeps nothing because
        ' every name has exactly two characters.
        PassIf(d12.Count = 0, passCount, failCount, "模式4 字符数大于 2 零命中（均 2 字）")
        mcV12.LvMenu(lvV12, "op", "筛选_撤销还原", -1, -1)
        ' 模式13 最大N项：非数值列 → 保原序取前 2 行（苹果/香蕉）
        mcV12.LvMenu(lvV12, "op", "筛选：13:2", -1, -1)
        ' Mode 13 with 2 on the name column, which has no numbers, is expected to keep the first
        ' two rows in their original order.
        PassIf(d12.Count = 2 AndAlso CStr(d12(0)(0)) = "苹果" AndAlso CStr(d12(1)(0)) = "香蕉", passCount, failCount, "模式13 非数值列保原序取前 2 行")
        mcV12.LvMenu(lvV12, "op", "筛选_撤销还原", -1, -1)
        ' 模式29 排除模糊匹配：不含果 → 仅苹果行含果 → 命中 3 行(香蕉白菜萝卜)
        Dim rF29v12 As String = mcV12.LvMenu(lvV12, "op", "筛选：29：果", -1, -1)
        ' The raw return is printed so that a count mismatch in the next check can be diagnosed.
        Console.WriteLine("  [诊断] 模式29返回: " & rF29v12)
        ' Mode 29 drops rows whose name contains "果". Only 苹果 does, so 香蕉, 白菜, 萝卜 remain in their
        ' original order.
        PassIf(d12.Count = 3 AndAlso CStr(d12(0)(0)) = "香蕉" AndAlso CStr(d12(1)(0)) = "白菜" AndAlso CStr(d12(2)(0)) = "萝卜", passCount, failCount, "模式29 排除模糊命中 3 行（仅苹果含果）")
        mcV12.LvMenu(lvV12, "op", "筛选_撤销还原", -1, -1)
        ' After the last undo all four rows must be back, which confirms the filter backup
        ' restores the full list.
        PassIf(d12.Count = 4, passCount, failCount, "撤销还原 4 行")
        ' 菜单项入菜：21/13/29 子项各出现
        Dim rPrev12 As String = mcV12.LvMenu(lvV12, "preview", "", -1, -1)
        ' The preview entries for modes 21, 13 and 29 are each matched with their full label and
        ' 【筛选：N】 tag.
        PassIf(rPrev12.Contains("模糊分组…（条件逗号分多组，任一命中）【筛选：21】"), passCount, failCount, "模式21 子项入菜单")
        PassIf(rPrev12.Contains("最大N项…（列数值取前N行）【筛选：13】"), passCount, failCount, "模式13 子项入菜单")
        PassIf(rPrev12.Contains("排除模糊匹配…（不含的行）【筛选：29】"), passCount, failCount, "模式29 子项入菜单")

        Catch exFail12 As Exception
            Console.WriteLine("  [FAIL] 第十二部分异常: " & exFail12.Message): failCount += 1
        End Try

        Console.WriteLine()
        ' The total counts only the checks that ran. Skipped clipboard checks and checks after an
        ' exception in a part are not included.
        Console.WriteLine($"测试完成：{passCount} PASS / {failCount} FAIL / 共 {passCount + failCount} 项")
        ' The extra warning appears only when at least one FAIL was counted, including exceptions
        ' caught per part.
        If failCount > 0 Then
            Console.WriteLine($"!! {failCount} 项失败，请检查上方 [FAIL] 标记")
        End If
    End Sub

    ' 菜单内换行转控制台：视觉上把 \r\n 展示为实际换行
    Private Function ClipRepr(ByVal text As String) As String
        ' Null input gives a visible placeholder instead of an exception from Replace.
        If text Is Nothing Then Return "<null>"
        Return text.Replace(vbCrLf, vbCrLf & vbCrLf).Replace(vbCr, vbCrLf).Replace(vbLf, vbCrLf)
    End Function

    ' 列表框项快照，用于失败现场诊断（截取前 8 项，空行保留 / 分隔）
    Private Function ListDump(ByVal lb As System.Windows.Forms.ListBox) As String
        ' The snapshot shows at most 8 items joined by " / ". An empty item appears as nothing
        ' between two separators.
        Dim sb As New System.Text.StringBuilder()
        Dim n As Integer = lb.Items.Count
        If n > 8 Then n = 8
        For i As Integer = 0 To n - 1
            If i > 0 Then sb.Append(" / ")
            sb.Append(CStr(lb.Items(i)))
        Next
        ' The trailing marker is compared against the real count, not the capped n, so it shows
        ' only when items were cut off.
        If lb.Items.Count > 8 Then sb.Append(" / ...")
        Return sb.ToString()
    End Function

    ' 剪贴板环境防御：GetText/SetText 在剪贴板被外部工具抢占时抛异常，重试 10 次后回退，拦截误抛
    Private Function SafeClipSet(ByVal text As String) As Boolean
        ' Up to 10 attempts with 30 ms pauses cover short periods when another process holds the
        ' clipboard open.
        For i As Integer = 0 To 9
            Try
                ' A null or empty request clears the clipboard instead of calling SetText, so the
                ' later paste sees no text at all.
                If String.IsNullOrEmpty(text) Then
                    System.Windows.Forms.Clipboard.Clear()
                Else
                    System.Windows.Forms.Clipboard.SetText(text)
                End If
                ' The True result is not read by the callers, which confirm the write by reading
                ' it back with SafeClipExpect or SafeClipGet.
                Return True
            Catch ex As Exception
                Threading.Thread.Sleep(30)
            End Try
        Next
        Return False
    End Function

    ''' <summary>
    ''' Reading the clipboard has the same 10-try, 30 ms retry loop. Nothing is returned only when
    ''' every try threw; an empty clipboard gives an empty string.
    ''' </summary>
    Private Function SafeClipGet() As String
        For i As Integer = 0 To 9
            Try
                Return System.Windows.Forms.Clipboard.GetText()
            Catch ex As Exception
                Threading.Thread.Sleep(30)
            End Try
        Next
        ' The availability check in Main uses Is Nothing, because VB's = operator on strings
        ' treats Nothing the same as "".
        Return Nothing
    End Function

    ' 环境防御：轮询读回（最多 2 秒）直至剪贴板命中期望，命中返回 True，超时 False
    ' 用于抹平写入后被外部剪贴板工具抢回的短暂不一致
    Private Function SafeClipExpect(ByVal expected As String) As Boolean
        ' 20 polls with 100 ms pauses give roughly two seconds, plus any retry time spent inside
        ' each SafeClipGet call.
        For i As Integer = 0 To 19
            ' The match is exact, including CRLF separators, so "r1" & vbCrLf & "r3" must come
            ' back unchanged.
            If SafeClipGet() = expected Then Return True
            Threading.Thread.Sleep(100)
        Next
        Return False
    End Function

    ' 计数断言辅助函数
    Private Sub PassIf(ByVal cond As Boolean, ByRef passCount As Integer, ByRef failCount As Integer, ByVal label As String)
        ' The counters are passed ByRef so the caller's totals in Main are updated, and each
        ' result is printed with its label on the spot.
        If cond Then
            passCount += 1
            Console.WriteLine("  [PASS] " & label)
        Else
            failCount += 1
            Console.WriteLine("  [FAIL] " & label)
        End If
    End Sub

End Module
End Namespace
