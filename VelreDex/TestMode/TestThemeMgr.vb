' Exercises the theme manager from a console entry point and prints one PASS or FAIL line per
' check. The checks cover loading and saving the state string, radio-group toggling, switch
' flipping, colour-card cycling, and card colour reads and writes. Each numbered test builds a
' fresh manager, so no state carries between tests. Mock controls are planted into the manager's
' private control map and main-frame fields by reflection before Load, so colour lookups have
' something to read without a live form. A final optional block tries a real form and counts a
' failure only when a form is actually found.
Namespace TestMode

Public Module TestThemeMgr

    ''' <summary>
    ''' Two counters are passed ByRef into every PassIf call, and the summary at the end reads them.
    ''' Nothing stops on a failed check, so all tests always run and the summary reports the total.
    ''' </summary>
    Public Sub Main()
        ' This timer is created but never started or read.
        Dim sw As New Stopwatch()
        Dim pass As Integer = 0
        Dim fail As Integer = 0
        Console.WriteLine("========== ThemeManager 主题管理器测试 ==========")
        Console.WriteLine()

        ' ========== 测试 1：Load 旧格式（TextBox名:√ 显示文本）==========
        Console.WriteLine("--- 测试1：Load 旧格式（TextBox名:√ 显示文本）---")
        Dim tm1 As New ThemeManager.ThemeManager()
        ' In the older format each entry is "control name:mark display text", separated by "|".
        ' The test expects the text after the mark (for example 组1) to become the item key, and
        ' the control name to be ignored.
        Dim oldFmt As String = "TextBox1:√ 组1|TextBox2:□ 组2|TextBox3:√ 顶部|TextBox4:□ 底部|TextBox5:√ 标签|TextBox6:□ 显示窗体边框线|TextBox7:□ 关闭动效"
        tm1.Load(oldFmt)
        ' GetChecked takes a group name such as 色卡, 位置 or 风格 and is expected to return the one
        ' item in that group whose mark is √.
        PassIf(tm1.GetChecked("色卡") = "组1", pass, fail, "旧格式 色卡选中=组1")
        PassIf(tm1.GetChecked("位置") = "顶部", pass, fail, "旧格式 位置选中=顶部")
        PassIf(tm1.GetChecked("风格") = "标签", pass, fail, "旧格式 风格选中=标签")
        ' Both switches are marked □ here, so the expected result is False for each.
        PassIf(Not tm1.GetSwitch("显示窗体边框线"), pass, fail, "旧格式 边框线=False")
        PassIf(Not tm1.GetSwitch("关闭动效"), pass, fail, "旧格式 关闭动效=False")
        Console.WriteLine()

        ' ========== 测试 2：Load 新格式（显示文本:√）==========
        Console.WriteLine("--- 测试2：Load 新格式（显示文本:√）---")
        Dim tm2 As New ThemeManager.ThemeManager()
        ' In the newer format the display text comes first and the mark follows the colon. Item
        ' order inside the string is deliberately scrambled (组3 before 组1) to show that the
        ' position in the string does not decide selection.
        Dim newFmt As String = "组3:√|组1:□|随窗体:□|底部:√|顶部:□|扁平:√|标签:□|显示窗体边框线:√|关闭动效:√"
        tm2.Load(newFmt)
        PassIf(tm2.GetChecked("色卡") = "组3", pass, fail, "新格式 色卡选中=组3")
        PassIf(tm2.GetChecked("位置") = "底部", pass, fail, "新格式 位置选中=底部")
        PassIf(tm2.GetChecked("风格") = "扁平", pass, fail, "新格式 风格选中=扁平")
        PassIf(tm2.GetSwitch("显示窗体边框线"), pass, fail, "新格式 边框线=True")
        PassIf(tm2.GetSwitch("关闭动效"), pass, fail, "新格式 关闭动效=True")
        Console.WriteLine()

        ' ========== 测试 3：Save 新格式输出 ==========
        Console.WriteLine("--- 测试3：Save 新格式 ---")
        ' Save is called on the manager loaded by test 2. Contains is used instead of an exact
        ' compare, so entry order and separators in the output are not pinned down by these
        ' checks.
        Dim saved As String = tm2.Save()
        PassIf(saved.Contains("组3:√"), pass, fail, "Save 含 组3:√")
        PassIf(saved.Contains("组1:□"), pass, fail, "Save 含 组1:□")
        PassIf(saved.Contains("底部:√"), pass, fail, "Save 含 底部:√")
        PassIf(saved.Contains("扁平:√"), pass, fail, "Save 含 扁平:√")
        PassIf(saved.Contains("显示窗体边框线:√"), pass, fail, "Save 含 边框线:√")
        Console.WriteLine()

        ' ========== 测试 4：Load 空字符串 ==========
        Console.WriteLine("--- 测试4：Load 空字符串/Nothing ---")
        Dim tm3 As New ThemeManager.ThemeManager()
        ' An empty input is expected to leave every group without a selection, so GetChecked
        ' returns an empty string rather than throwing.
        tm3.Load("")
        PassIf(tm3.GetChecked("色卡") = "", pass, fail, "Load空 色卡无选中")
        Console.WriteLine()

        ' ========== 测试 5：Load→Save 往返一致性 ==========
        Console.WriteLine("--- 测试5：Load→Save 往返一致性 ---")
        Dim tm4 As New ThemeManager.ThemeManager()
        ' The round trip compares two managers' answers rather than the saved text against
        ' origStr. The check therefore holds even if Save reorders entries or writes items that
        ' were not in the input.
        Dim origStr As String = "组5:√|组1:□|右部:√|顶部:□|按钮:√|标签:□|显示窗体边框线:√|关闭动效:□"
        tm4.Load(origStr)
        Dim savedStr As String = tm4.Save()
        Dim tm5 As New ThemeManager.ThemeManager()
        tm5.Load(savedStr)
        PassIf(tm5.GetChecked("色卡") = tm4.GetChecked("色卡"), pass, fail, "往返 色卡一致")
        PassIf(tm5.GetChecked("位置") = tm4.GetChecked("位置"), pass, fail, "往返 位置一致")
        PassIf(tm5.GetChecked("风格") = tm4.GetChecked("风格"), pass, fail, "往返 风格一致")
        PassIf(tm5.GetSwitch("显示窗体边框线") = tm4.GetSwitch("显示窗体边框线"), pass, fail, "往返 边框线一致")
        PassIf(tm5.GetSwitch("关闭动效") = tm4.GetSwitch("关闭动效"), pass, fail, "往返 关闭动效一致")
        Console.WriteLine()

        ' ========== 测试 6：ToggleRadio 同组联锁 ==========
        Console.WriteLine("--- 测试6：ToggleRadio 色卡切换 ---")
        Dim tm6 As New ThemeManager.ThemeManager()
        ' 组1 starts checked. After toggling 组3, the interlock should clear 组1 and leave 组2
        ' unchecked, which the GetState reads below confirm.
        tm6.Load("组1:√|组2:□|组3:□|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        tm6.ToggleRadio("色卡", "组3")
        PassIf(tm6.GetChecked("色卡") = "组3", pass, fail, "Toggle后 色卡=组3")
        ' GetState returns a dictionary keyed by item display text, with Boolean-convertible
        ' values. CBool is used because the values come back as Object.
        Dim st6 As DictionaryCOM.DictionaryCOM = tm6.GetState()
        PassIf(Not CBool(st6("组1")), pass, fail, "联锁 组1=False")
        PassIf(CBool(st6("组3")), pass, fail, "联锁 组3=True")
        PassIf(Not CBool(st6("组2")), pass, fail, "联锁 组2=False")
        Console.WriteLine()

        ' ========== 测试 7：ToggleRadio 位置切换 ==========
        Console.WriteLine("--- 测试7：ToggleRadio 位置切换 ---")
        Dim tm7 As New ThemeManager.ThemeManager()
        ' Same interlock as test 6, applied to the 位置 group: checking 左部 must clear 顶部.
        tm7.Load("组1:√|顶部:√|底部:□|左部:□|右部:□|标签:√|显示窗体边框线:□|关闭动效:□")
        tm7.ToggleRadio("位置", "左部")
        PassIf(tm7.GetChecked("位置") = "左部", pass, fail, "Toggle后 位置=左部")
        Dim st7 As DictionaryCOM.DictionaryCOM = tm7.GetState()
        PassIf(Not CBool(st7("顶部")), pass, fail, "联锁 顶部=False")
        PassIf(CBool(st7("左部")), pass, fail, "联锁 左部=True")
        Console.WriteLine()

        ' ========== 测试 8：ToggleRadio 风格切换 ==========
        Console.WriteLine("--- 测试8：ToggleRadio 风格切换 ---")
        Dim tm8 As New ThemeManager.ThemeManager()
        ' Same interlock applied to the 风格 group: checking 扁平 must clear 标签.
        tm8.Load("组1:√|顶部:√|标签:√|按钮:□|扁平:□|显示窗体边框线:□|关闭动效:□")
        tm8.ToggleRadio("风格", "扁平")
        PassIf(tm8.GetChecked("风格") = "扁平", pass, fail, "Toggle后 风格=扁平")
        Dim st8 As DictionaryCOM.DictionaryCOM = tm8.GetState()
        PassIf(Not CBool(st8("标签")), pass, fail, "联锁 标签=False")
        PassIf(CBool(st8("扁平")), pass, fail, "联锁 扁平=True")
        Console.WriteLine()

        ' ========== 测试 9：ToggleRadio 无效组名 ==========
        Console.WriteLine("--- 测试9：ToggleRadio 无效组名 ---")
        Dim tm9 As New ThemeManager.ThemeManager()
        tm9.Load("组1:√|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        ' ToggleRadio reports success as a Boolean. An unknown group name must return False. The
        ' test does not check whether state changed.
        Dim ret9 As Boolean = tm9.ToggleRadio("无效组", "组1")
        PassIf(Not ret9, pass, fail, "无效组名返回False")
        Console.WriteLine()

        ' ========== 测试 10：ToggleRadio 无效项名 ==========
        Console.WriteLine("--- 测试10：ToggleRadio 无效项名 ---")
        Dim tm10 As New ThemeManager.ThemeManager()
        tm10.Load("组1:√|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        ' A valid group with an item name that belongs to no group must also return False.
        Dim ret10 As Boolean = tm10.ToggleRadio("色卡", "无效项")
        PassIf(Not ret10, pass, fail, "无效项名返回False")
        Console.WriteLine()

        ' ========== 测试 11：ToggleSwitch 正常翻转 ==========
        Console.WriteLine("--- 测试11：ToggleSwitch 翻转 ---")
        Dim tm11 As New ThemeManager.ThemeManager()
        tm11.Load("组1:√|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        ' ToggleSwitch returns the new value after flipping. Starting from □, the first call gives
        ' True, the second gives False again, and the other switch flips independently.
        Dim t1 As Boolean = tm11.ToggleSwitch("显示窗体边框线")
        PassIf(t1, pass, fail, "首次Toggle 边框线→True")
        Dim t2 As Boolean = tm11.ToggleSwitch("显示窗体边框线")
        PassIf(Not t2, pass, fail, "二次Toggle 边框线→False")
        Dim t3 As Boolean = tm11.ToggleSwitch("关闭动效")
        PassIf(t3, pass, fail, "首次Toggle 关闭动效→True")
        Console.WriteLine()

        ' ========== 测试 12：ToggleSwitch 不影响其他项 ==========
        Console.WriteLine("--- 测试12：ToggleSwitch 不影响其他项 ---")
        Dim tm12 As New ThemeManager.ThemeManager()
        tm12.Load("组1:√|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        ' Only the result of flipping 关闭动效 is ignored here. The point is that radio selections and
        ' the other switch keep the values they had after Load.
        tm12.ToggleSwitch("关闭动效")
        PassIf(tm12.GetChecked("色卡") = "组1", pass, fail, "Switch后 色卡不变=组1")
        PassIf(tm12.GetChecked("位置") = "顶部", pass, fail, "Switch后 位置不变=顶部")
        PassIf(Not tm12.GetSwitch("显示窗体边框线"), pass, fail, "Switch后 边框线不变=False")
        Console.WriteLine()

        ' ========== 测试 13：SwitchCard 顺序切换 ==========
        Console.WriteLine("--- 测试13：SwitchCard 顺序切换 ---")
        Dim tm13 As New ThemeManager.ThemeManager()
        tm13.Load("组1:√|组2:□|组3:□|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        ' SwitchCard(1) moves the 色卡 selection one step forward and returns the new item name. Two
        ' calls from 组1 therefore give 组2 and then 组3.
        Dim r1 As String = tm13.SwitchCard(1)
        PassIf(r1 = "组2", pass, fail, "组1→组2")
        Dim r2 As String = tm13.SwitchCard(1)
        PassIf(r2 = "组3", pass, fail, "组2→组3")
        Console.WriteLine()

        ' ========== 测试 14：SwitchCard 逆序 ==========
        Console.WriteLine("--- 测试14：SwitchCard 逆序切换 ---")
        Dim tm14 As New ThemeManager.ThemeManager()
        tm14.Load("组3:√|组1:□|组2:□|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        ' A negative step walks backward through the same sequence: 组3 to 组2 to 组1.
        Dim r3 As String = tm14.SwitchCard(-1)
        PassIf(r3 = "组2", pass, fail, "组3→组2(逆序)")
        Dim r4 As String = tm14.SwitchCard(-1)
        PassIf(r4 = "组1", pass, fail, "组2→组1(逆序)")
        Console.WriteLine()

        ' ========== 测试 15：SwitchCard 循环回到组1（组12→随窗体→组1）==========
        Console.WriteLine("--- 测试15：SwitchCard 边界循环（组12→随窗体→组1）---")
        Dim tm15 As New ThemeManager.ThemeManager()
        ' The forward order ends 组12, then 随窗体, then wraps to 组1. 组12 is checked here, so one step
        ' gives 随窗体 and the next gives 组1.
        tm15.Load("组12:√|组1:□|随窗体:□|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        Dim r5 As String = tm15.SwitchCard(1)
        PassIf(r5 = "随窗体", pass, fail, "组12→随窗体")
        Dim r6 As String = tm15.SwitchCard(1)
        PassIf(r6 = "组1", pass, fail, "随窗体→组1（循环）")
        Console.WriteLine()

        ' ========== 测试 16：SwitchCard 逆序到组12（组1→随窗体→组12）==========
        Console.WriteLine("--- 测试16：SwitchCard 逆序边界（组1→随窗体→组12）---")
        Dim tm16 As New ThemeManager.ThemeManager()
        ' Backward from 组1, the sequence wraps to 随窗体 first and then to 组12, mirroring test 15.
        tm16.Load("组1:√|组12:□|随窗体:□|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        Dim r7 As String = tm16.SwitchCard(-1)
        PassIf(r7 = "随窗体", pass, fail, "组1→随窗体(逆序)")
        Dim r8 As String = tm16.SwitchCard(-1)
        PassIf(r8 = "组12", pass, fail, "随窗体→组12(逆序循环)")
        Console.WriteLine()

        ' ========== 测试 17：SwitchCard 无选中时默认组1 ==========
        Console.WriteLine("--- 测试17：SwitchCard 无选中时默认 ---")
        Dim tm17 As New ThemeManager.ThemeManager()
        ' With nothing loaded there is no current card. The test expects a forward step to land on
        ' 组1 rather than fail.
        tm17.Load("")
        Dim r9 As String = tm17.SwitchCard(1)
        PassIf(r9 = "组1", pass, fail, "无选中 顺序→组1")
        Console.WriteLine()

        ' ========== 测试 18：GetChecked 无选中返回空串 ==========
        Console.WriteLine("--- 测试18：GetChecked 无选中返回空串 ---")
        Dim tm18 As New ThemeManager.ThemeManager()
        ' Every item in the string is □, so each group has no selection even though the keys
        ' themselves exist.
        tm18.Load("组1:□|组2:□|组3:□|顶部:□|底部:□|标签:□|显示窗体边框线:□|关闭动效:□")
        PassIf(tm18.GetChecked("色卡") = "", pass, fail, "全□ 色卡无选中")
        PassIf(tm18.GetChecked("位置") = "", pass, fail, "全□ 位置无选中")
        PassIf(tm18.GetChecked("风格") = "", pass, fail, "全□ 风格无选中")
        Console.WriteLine()

        ' ========== 测试 19：GetSwitch 不存在的项返回 False ==========
        Console.WriteLine("--- 测试19：GetSwitch 不存在的项返回False ---")
        Dim tm19 As New ThemeManager.ThemeManager()
        tm19.Load("组1:√|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        ' A switch name that was never loaded must read as False instead of raising a missing-key
        ' error.
        PassIf(Not tm19.GetSwitch("不存在的开关"), pass, fail, "不存在项=False")
        Console.WriteLine()

        ' ========== 测试 20：GetState 返回完整状态 ==========
        Console.WriteLine("--- 测试20：GetState 返回完整状态 ---")
        Dim tm20 As New ThemeManager.ThemeManager()
        ' Six entries are loaded, so at least six keys are expected. The count is a lower bound
        ' because the manager may add keys for items it knows about but that were absent from the
        ' string.
        tm20.Load("组5:√|组1:□|左部:√|按钮:√|显示窗体边框线:√|关闭动效:□")
        Dim st20 As DictionaryCOM.DictionaryCOM = tm20.GetState()
        PassIf(st20.Count >= 6, pass, fail, $"状态字典≥6项（实际{st20.Count}）")
        PassIf(CBool(st20("组5")), pass, fail, "GetState 组5=True")
        PassIf(Not CBool(st20("组1")), pass, fail, "GetState 组1=False")
        PassIf(CBool(st20("左部")), pass, fail, "GetState 左部=True")
        PassIf(CBool(st20("按钮")), pass, fail, "GetState 按钮=True")
        PassIf(CBool(st20("显示窗体边框线")), pass, fail, "GetState 边框线=True")
        PassIf(Not CBool(st20("关闭动效")), pass, fail, "GetState 关闭动效=False")
        Console.WriteLine()

        ' ========== 测试 21：完整工作流 Load→Toggle→Save→重Load ==========
        Console.WriteLine("--- 测试21：完整工作流 Load→Toggle→Save→重Load ---")
        Dim tm21 As New ThemeManager.ThemeManager()
        ' This is the full workflow: three radio toggles and one switch flip, then Save, then Load
        ' into a brand-new manager. The new manager is used so that nothing but the saved string
        ' can carry the result.
        Dim initStr As String = "组1:√|组2:□|组3:□|顶部:√|底部:□|标签:√|按钮:□|扁平:□|显示窗体边框线:□|关闭动效:□"
        tm21.Load(initStr)
        tm21.ToggleRadio("色卡", "组3")
        tm21.ToggleRadio("位置", "底部")
        tm21.ToggleRadio("风格", "扁平")
        tm21.ToggleSwitch("关闭动效")
        ' Save
        Dim savedStr21 As String = tm21.Save()
        ' 重新Load
        Dim tm22 As New ThemeManager.ThemeManager()
        tm22.Load(savedStr21)
        PassIf(tm22.GetChecked("色卡") = "组3", pass, fail, "重Load 色卡=组3")
        PassIf(tm22.GetChecked("位置") = "底部", pass, fail, "重Load 位置=底部")
        PassIf(tm22.GetChecked("风格") = "扁平", pass, fail, "重Load 风格=扁平")
        PassIf(tm22.GetSwitch("关闭动效"), pass, fail, "重Load 关闭动效=True")
        PassIf(Not tm22.GetSwitch("显示窗体边框线"), pass, fail, "重Load 边框线=False")
        Console.WriteLine()

        ' ========== 测试 22：连续 ToggleRadio 同组多次切换 ==========
        Console.WriteLine("--- 测试22：连续 ToggleRadio 同组多次切换 ---")
        Dim tm23 As New ThemeManager.ThemeManager()
        ' Several successive toggles in one group must leave exactly the last one checked. The
        ' final GetState check confirms that the items toggled earlier, 组2 and 组4, were cleared.
        tm23.Load("组1:√|组2:□|组3:□|组4:□|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        tm23.ToggleRadio("色卡", "组2")
        PassIf(tm23.GetChecked("色卡") = "组2", pass, fail, "切到组2")
        tm23.ToggleRadio("色卡", "组4")
        PassIf(tm23.GetChecked("色卡") = "组4", pass, fail, "切到组4")
        tm23.ToggleRadio("色卡", "组1")
        PassIf(tm23.GetChecked("色卡") = "组1", pass, fail, "切回组1")
        Dim st23 As DictionaryCOM.DictionaryCOM = tm23.GetState()
        PassIf(Not CBool(st23("组2")) AndAlso Not CBool(st23("组4")), pass, fail, "其他项都已联锁为False")
        Console.WriteLine()

        ' ========== 测试 23：SwitchCard 13轮循环 ==========
        Console.WriteLine("--- 测试23：SwitchCard 13轮完整循环 ---")
        Dim tm24 As New ThemeManager.ThemeManager()
        ' Only 组1 and 组2 appear in the loaded string, yet the expected cycle visits 组1 to 组12 and
        ' 随窗体. This shows the card sequence is fixed and independent of which items were loaded.
        ' Thirteen forward steps return to 组1.
        tm24.Load("组1:√|组2:□|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        Dim expected As String() = {"组2", "组3", "组4", "组5", "组6", "组7", "组8", "组9", "组10", "组11", "组12", "随窗体", "组1"}
        Dim allOk As Boolean = True
        For Each exp As String In expected
            Dim got As String = tm24.SwitchCard(1)
            ' In a single-line If, both colon-separated statements belong to the Then part, so the
            ' mismatch is printed only when got differs from exp. Any single mismatch clears allOk
            ' for the final check.
            If got <> exp Then allOk = False : Console.WriteLine($"  期望={exp} 实际={got}")
        Next
        PassIf(allOk, pass, fail, "13轮顺序循环全部正确")
        Console.WriteLine()

        ' ========== 测试 24：GetSelectedCardColor 正常路径 ==========
        Console.WriteLine("--- 测试24：GetSelectedCardColor 读选中色卡颜色 ---")
        Dim tm25 As New ThemeManager.ThemeManager()
        ' The mock's Value mirrors the old "mark display text" layout. For colour lookup, what
        ' matters is the map key passed to SetCtrlMapViaReflection, which here is 组3.
        Dim btn3 As New MockControl("txtCard3", "色卡框3", "√ 组3")
        btn3.BackColor = 16777215   ' 白色
        btn3.ForeColor = 0           ' 黑色
        ' The control is planted before Load. The test expects GetSelectedCardColor to find the
        ' control by the checked 色卡 key in _ctrlMap and return its BackColor or ForeColor.
        SetCtrlMapViaReflection(tm25, "组3", btn3)
        tm25.Load("组3:√|组1:□|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        Dim bg As Object = tm25.GetSelectedCardColor("back")
        ' The result is Object and may be Nothing, so the IsNot Nothing guard runs before CLng.
        ' AndAlso short-circuits, so the conversion is skipped when nothing came back.
        PassIf(bg IsNot Nothing AndAlso CLng(bg) = 16777215, pass, fail, "背景色=16777215")
        Dim fg As Object = tm25.GetSelectedCardColor("fore")
        PassIf(fg IsNot Nothing AndAlso CLng(fg) = 0, pass, fail, "字体色=0")
        Console.WriteLine()

        ' ========== 测试 25：SetSelectedCardColor 正常路径 ==========
        Console.WriteLine("--- 测试25：SetSelectedCardColor 写选中色卡颜色 ---")
        Dim tm26 As New ThemeManager.ThemeManager()
        Dim btn5 As New MockControl("txtCard5", "色卡框5", "√ 组5")
        SetCtrlMapViaReflection(tm26, "组5", btn5)
        tm26.Load("组5:√|组1:□|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        ' SetSelectedCardColor is expected to write straight onto the mapped control, which is
        ' verified by reading the mock's own property afterwards.
        tm26.SetSelectedCardColor("back", 255)
        PassIf(btn5.BackColor = 255, pass, fail, "设置背景色=255")
        tm26.SetSelectedCardColor("fore", 16711680)
        PassIf(btn5.ForeColor = 16711680, pass, fail, "设置字体色=16711680")
        Console.WriteLine()

        ' ========== 测试 26：随窗体模式读主框架颜色 ==========
        Console.WriteLine("--- 测试26：随窗体模式读主框架颜色 ---")
        Dim tm27 As New ThemeManager.ThemeManager()
        Dim frame As New MockControl("fmMain", "自制主题框架套件", "")
        frame.BackColor = 12632256    ' 灰色
        frame.ForeColor = 0
        ' 随窗体 is checked, so the colour is expected from the planted main frame rather than from
        ' any entry in _ctrlMap, which is empty here.
        SetMainFrameViaReflection(tm27, frame)
        tm27.Load("随窗体:√|组1:□|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        Dim bgFrame As Object = tm27.GetSelectedCardColor("back")
        PassIf(bgFrame IsNot Nothing AndAlso CLng(bgFrame) = 12632256, pass, fail, "随窗体 背景色=12632256(主框架)")
        Dim fgFrame As Object = tm27.GetSelectedCardColor("fore")
        PassIf(fgFrame IsNot Nothing AndAlso CLng(fgFrame) = 0, pass, fail, "随窗体 字体色=0(主框架)")
        Console.WriteLine()

        ' ========== 测试 27：GetSelectedCardColor 无选中返回Nothing ==========
        Console.WriteLine("--- 测试27：GetSelectedCardColor 无选中返回Nothing ---")
        Dim tm28 As New ThemeManager.ThemeManager()
        ' No 色卡 item is checked, so there is no card to read from and the result must be Nothing.
        tm28.Load("组1:□|组2:□|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        Dim nothingBg As Object = tm28.GetSelectedCardColor("back")
        PassIf(nothingBg Is Nothing, pass, fail, "无选中 背景色=Nothing")
        Console.WriteLine()

        ' ========== 测试 28：GetDebugInfo 诊断信息 ==========
        Console.WriteLine("--- 测试28：GetDebugInfo 诊断信息 ---")
        Dim tm29 As New ThemeManager.ThemeManager()
        Dim btnDbg As New MockControl("txtCard3", "色卡框3", "√ 组3")
        btnDbg.BackColor = 16777215
        btnDbg.ForeColor = 0
        SetCtrlMapViaReflection(tm29, "组3", btnDbg)
        ' Two controls are planted, which is why ctrlMap数量 must equal exactly 2 below, while the
        ' state count is only a lower bound.
        SetCtrlMapViaReflection(tm29, "组1", New MockControl("txtCard1", "色卡框1", "□ 组1"))
        tm29.Load("组3:√|组1:□|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        ' GetDebugInfo returns a dictionary with the current selection per group, the state and
        ' map counts, a string of map keys checked with Contains, and a main-frame flag.
        Dim info As DictionaryCOM.DictionaryCOM = tm29.GetDebugInfo()
        PassIf(CStr(info("色卡选中")) = "组3", pass, fail, "诊断 色卡选中=组3")
        PassIf(CStr(info("位置选中")) = "顶部", pass, fail, "诊断 位置选中=顶部")
        PassIf(CStr(info("风格选中")) = "标签", pass, fail, "诊断 风格选中=标签")
        PassIf(CInt(info("state数量")) >= 6, pass, fail, $"诊断 state数量≥6（实际{CInt(info("state数量"))}）")
        PassIf(CInt(info("ctrlMap数量")) = 2, pass, fail, $"诊断 ctrlMap数量=2（实际{CInt(info("ctrlMap数量"))}）")
        PassIf(CStr(info("ctrlMap键")).Contains("组3"), pass, fail, "诊断 ctrlMap键含组3")
        PassIf(CStr(info("ctrlMap键")).Contains("组1"), pass, fail, "诊断 ctrlMap键含组1")
        ' Neither Init nor SetMainFrameViaReflection was called on this manager, so the main-frame
        ' flag must be False.
        PassIf(Not CBool(info("主框架存在")), pass, fail, "诊断 主框架存在=False（未调Init）")
        Console.WriteLine()

        ' ========== 测试 29：GetDebugInfo 空状态 ==========
        Console.WriteLine("--- 测试29：GetDebugInfo 空状态 ---")
        Dim tm30 As New ThemeManager.ThemeManager()
        ' After an empty Load the state and the control map must both report zero entries, and the
        ' 色卡 selection must be an empty string.
        tm30.Load("")
        Dim info2 As DictionaryCOM.DictionaryCOM = tm30.GetDebugInfo()
        PassIf(CStr(info2("色卡选中")) = "", pass, fail, "空状态 色卡选中=空")
        PassIf(CInt(info2("state数量")) = 0, pass, fail, "空状态 state数量=0")
        PassIf(CInt(info2("ctrlMap数量")) = 0, pass, fail, "空状态 ctrlMap数量=0")
        Console.WriteLine()

        ' ========== 测试 30：_ctrlMap 为空时 GetSelectedCardColor 不崩溃 ==========
        Console.WriteLine("--- 测试30：_ctrlMap为空时 GetSelectedCardColor ---")
        Dim tm31 As New ThemeManager.ThemeManager()
        ' 组3 is checked but no control was planted, so the lookup has nothing to read and must
        ' return Nothing instead of throwing.
        tm31.Load("组3:√|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        Dim resBgEmpty As Object = tm31.GetSelectedCardColor("back")
        PassIf(resBgEmpty Is Nothing, pass, fail, "ctrlMap空 返回Nothing")
        Console.WriteLine()

        ' ========== 测试 31：选中项不在 _ctrlMap 中 ==========
        Console.WriteLine("--- 测试31：选中项不在ctrlMap中 ---")
        Dim tm32 As New ThemeManager.ThemeManager()
        ' Only 组1 is mapped while 组3 is checked. The lookup must miss and return Nothing, not fall
        ' back to another mapped control.
        SetCtrlMapViaReflection(tm32, "组1", New MockControl("txt1", "tag1", "□ 组1"))
        tm32.Load("组3:√|组1:□|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        Dim resBgMiss As Object = tm32.GetSelectedCardColor("back")
        PassIf(resBgMiss Is Nothing, pass, fail, "选中组3但ctrlMap只有组1 返回Nothing")
        Console.WriteLine()

        ' ========== 测试 32：控件 BackColor 返回 Nothing 时不崩溃 ==========
        Console.WriteLine("--- 测试32：控件BackColor返回Nothing时不崩溃 ---")
        Dim tm33 As New ThemeManager.ThemeManager()
        Dim brokenCtrl As New MockControl("txtBad", "tagBad", "√ 组5")
        ' With this flag set, the mock's BackColor getter returns Nothing. The test expects that
        ' Nothing to pass through as the result without a conversion error.
        brokenCtrl.ThrowOnBackColor = True
        SetCtrlMapViaReflection(tm33, "组5", brokenCtrl)
        tm33.Load("组5:√|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        Dim resBgBug3 As Object = tm33.GetSelectedCardColor("back")
        PassIf(resBgBug3 Is Nothing, pass, fail, "属性异常 返回Nothing不崩溃")
        Console.WriteLine()

        ' ========== 测试 33：Cards全未勾选时 GetSelectedCardColor ==========
        Console.WriteLine("--- 测试33：色卡全未勾选时 GetSelectedCardColor ---")
        Dim tm34 As New ThemeManager.ThemeManager()
        SetCtrlMapViaReflection(tm34, "组1", New MockControl("txt1", "t1", "□ 组1"))
        ' A mapped control exists for 组1, but every card including 随窗体 is □. The control alone
        ' must not be treated as selected.
        tm34.Load("组1:□|组2:□|组3:□|随窗体:□|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        Dim resBg As Object = tm34.GetSelectedCardColor("back")
        PassIf(resBg Is Nothing, pass, fail, "全未勾选 返回Nothing")
        Console.WriteLine()

        ' ========== 测试 34：完整流程诊断 ==========
        Console.WriteLine("--- 测试34：完整流程诊断 ---")
        Dim tmAll As New ThemeManager.ThemeManager()
        Dim btnA As New MockControl("txtA", "色卡框A", "□ 组1")
        btnA.BackColor = 16777215 : btnA.ForeColor = 0
        Dim btnB As New MockControl("txtB", "色卡框B", "√ 组2")
        btnB.BackColor = 255 : btnB.ForeColor = 16711680
        SetCtrlMapViaReflection(tmAll, "组1", btnA)
        SetCtrlMapViaReflection(tmAll, "组2", btnB)
        ' The two controls carry different colours, so each toggle below can be confirmed by which
        ' BackColor comes back. 组1 gives 16777215 and 组2 gives 255.
        tmAll.Load("组2:√|组1:□|顶部:√|标签:√|显示窗体边框线:□|关闭动效:□")
        ' 切到组1
        tmAll.ToggleRadio("色卡", "组1")
        Dim bgAll As Object = tmAll.GetSelectedCardColor("back")
        PassIf(bgAll IsNot Nothing AndAlso CLng(bgAll) = 16777215, pass, fail, "切到组1 背景色=16777215")
        ' 再切到组2
        tmAll.ToggleRadio("色卡", "组2")
        Dim bgAll2 As Object = tmAll.GetSelectedCardColor("back")
        PassIf(bgAll2 IsNot Nothing AndAlso CLng(bgAll2) = 255, pass, fail, "切到组2 背景色=255")
        ' 诊断确认
        Dim allInfo As DictionaryCOM.DictionaryCOM = tmAll.GetDebugInfo()
        PassIf(CStr(allInfo("色卡选中")) = "组2", pass, fail, "诊断确认 色卡选中=组2")
        Console.WriteLine()

        ' ========== 测试 35：真实 Init 上下文（VBA 环境下才能运行）==========
        Console.WriteLine("--- 真实窗体测试（需 VBA 环境）---")
        ' Everything in this block is wrapped so that an exception is printed rather than ending
        ' the run. Such an exception is not counted as a failure, and a missing form skips the
        ' block without counting anything.
        Try
            Dim helper As New ExcelHelper.ExcelHelper()
            Dim form As Object = helper.GetUserForm("", "GetUserForm", "", "excel")
            If form IsNot Nothing Then
                Console.WriteLine("  获取到活动窗体，开始真实控件测试...")
                Dim tmReal As New ThemeManager.ThemeManager()
                ' The second Init argument is the same string used as the mock frame's Tag in test
                ' 26. The test then expects the real control map to be non-empty.
                Dim initOk As Boolean = tmReal.Init(Nothing, "自制主题框架套件", Nothing)
                PassIf(initOk, pass, fail, "真实 Init 成功")
                Dim realInfo As DictionaryCOM.DictionaryCOM = tmReal.GetDebugInfo()
                Console.WriteLine($"  主框架存在={realInfo("主框架存在")}")
                Console.WriteLine($"  ctrlMap数量={realInfo("ctrlMap数量")}")
                Console.WriteLine($"  ctrlMap键={realInfo("ctrlMap键")}")
                PassIf(CInt(realInfo("ctrlMap数量")) > 0, pass, fail, $"真实 ctrlMap有控件（{CInt(realInfo("ctrlMap数量"))}个）")
                If CInt(realInfo("ctrlMap数量")) > 0 Then
                    ' 从控件同步状态，验证有数据返回
                    tmReal.SyncStateFromControls()
                    Dim realInfo2 As DictionaryCOM.DictionaryCOM = tmReal.GetDebugInfo()
                    Console.WriteLine($"  同步后 色卡选中={realInfo2("色卡选中")}")
                    Console.WriteLine($"  同步后 state数量={realInfo2("state数量")}")
                    ' 尝试读取选中色卡颜色
                    Dim cardName As String = CStr(realInfo2("色卡选中"))
                    ' Colour reading is skipped for 随窗体 and for an empty selection. Only a named
                    ' card has an entry expected in the control map.
                    If Not String.IsNullOrEmpty(cardName) AndAlso cardName <> "随窗体" Then
                        Dim realBg As Object = tmReal.GetSelectedCardColor("back")
                        If realBg IsNot Nothing Then
                            Console.WriteLine($"  色卡={cardName} 背景色={CLng(realBg)}")
                            PassIf(True, pass, fail, $"真实 GetSelectedCardColor 成功={CLng(realBg)}")
                        Else
                            Console.WriteLine($"  色卡={cardName} 背景色=Nothing")
                            PassIf(False, pass, fail, "真实 GetSelectedCardColor 返回Nothing")
                        End If
                    Else
                        Console.WriteLine($"  当前色卡选中={cardName}，跳过颜色读取")
                    End If
                End If
            Else
                Console.WriteLine("  未获取到活动窗体（控制台环境无VBA），跳过真实控件测试")
            End If
        Catch ex As Exception
            Console.WriteLine($"  真实窗体测试异常：{ex.GetType().Name}: {ex.Message}")
            Console.WriteLine("  （控制台环境无法获取VBA窗体，此异常预期）")
        End Try
        Console.WriteLine()

        ' ========== 总结 ==========
        Console.WriteLine("============================================")
        Console.WriteLine($"测试完成：{pass} PASS / {fail} FAIL / 共 {pass + fail} 项")
        If fail = 0 Then
            Console.WriteLine("★ 全部通过")
        Else
            Console.WriteLine($"!! {fail} 项失败，请检查上方 [FAIL] 标记")
        End If
        Console.WriteLine("============================================")
        ' This waits for Enter so that the console window stays open long enough to read the
        ' summary.
        Console.ReadLine()
    End Sub

    ''' <summary>
    ''' The field must hold an object exposing an Item indexer that takes the key. Setting Item with
    ''' the key as index adds or replaces that entry. If the field is not found, nothing is planted
    ''' and the later colour checks fail instead of throwing here.
    ''' </summary>
    Private Sub SetCtrlMapViaReflection(tm As ThemeManager.ThemeManager, key As String, ctrl As Object)
        ' 通过反射直接设置 _ctrlMap(key) = ctrl
        Dim flags As System.Reflection.BindingFlags = System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic
        Dim fi As System.Reflection.FieldInfo = GetType(ThemeManager.ThemeManager).GetField("_ctrlMap", flags)
        If fi IsNot Nothing Then
            Dim map As Object = fi.GetValue(tm)
            Dim setter As System.Reflection.PropertyInfo = map.GetType().GetProperty("Item")
            setter.SetValue(map, ctrl, {key})
        End If
    End Sub

    ''' <summary>
    ''' This assigns the frame object directly to the manager's _mainFrame field, which is needed
    ''' for the 随窗体 colour path without calling Init. It does nothing if the field is not found.
    ''' </summary>
    Private Sub SetMainFrameViaReflection(tm As ThemeManager.ThemeManager, frame As Object)
        Dim flags As System.Reflection.BindingFlags = System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic
        Dim fi As System.Reflection.FieldInfo = GetType(ThemeManager.ThemeManager).GetField("_mainFrame", flags)
        If fi IsNot Nothing Then
            fi.SetValue(tm, frame)
        End If
    End Sub

    ''' <summary>
    ''' The outcome is printed with its label, and exactly one of the two ByRef counters is
    ''' incremented.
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


    ' ========== 模拟控件 ==========
    Public Class MockControl
        ''' <summary>
        ''' The colours are held as Object, starting at 0, so tests can assign integer colour values
        ''' and the manager can return them as Object for CLng to convert.
        ''' </summary>
        Private _backColor As Object = 0
        Private _foreColor As Object = 0
        Public Property Value As String = ""
        Public Property Name As String = ""
        Public Property Tag As String = ""
        ''' <summary>
        ''' This defaults to "TextBox" and is never changed by any test here.
        ''' </summary>
        Public Property TypeName As String = "TextBox"
        ''' <summary>
        ''' This is a public field rather than a property. While it is True, the BackColor getter
        ''' returns Nothing, as used by test 32, while the setter still stores values.
        ''' </summary>
        Public ThrowOnBackColor As Boolean = False
        Public Property BackColor As Object
            Get
                ' Only the getter honours the flag. ForeColor has no such switch.
                If ThrowOnBackColor Then Return Nothing
                Return _backColor
            End Get
            Set(value As Object)
                _backColor = value
            End Set
        End Property
        Public Property ForeColor As Object
            Get
                Return _foreColor
            End Get
            Set(value As Object)
                _foreColor = value
            End Set
        End Property
        ''' <summary>
        ''' The constructor's arguments set Name, Tag and Value in that order. BackColor and
        ''' ForeColor are left at 0 until a test assigns them.
        ''' </summary>
        Public Sub New(name As String, tag As String, value As String)
            Me.Name = name
            Me.Tag = tag
            Me.Value = value
        End Sub
    End Class

    ' ========== 模拟窗体 ==========
    Public Class MockForm
        ''' <summary>
        ''' This holds a list of mock controls and a fixed default name. No test in this module
        ''' constructs it.
        ''' </summary>
        Public Controls As New List(Of MockControl)
        Public Property Name As String = "MockForm"
    End Class

End Module

End Namespace
