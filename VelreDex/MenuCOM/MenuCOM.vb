' Attaches a right-click menu of list-editing operations to a WinForms ListBox or CheckedListBox
' (through LbMenu) and to a Details-view ListView whose rows are a List(Of String()) (through
' LvMenu and LvBind). Each menu is first described as a tree of MenuDefItem records, and the same
' tree feeds the real ContextMenuStrip, the text previews and the item counts, so the tags agree
' on every path. A click goes through OnMenuItemClick, which walks up to the root strip and reads
' the ListAdapter or LvAdapter stored in its Tag. It then dispatches through RunOp or RunLvOp, and
' the "op" mode calls those same dispatchers by tag with dialogs off. Business items registered
' with a "biz:" tag appear in both menus and are forwarded to BizHandler. One LvAdapter is kept
' per ListView, so sort direction, undo snapshots and the right-clicked cell persist between
' calls.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms

Namespace MenuCOM
    ''' <summary>
    ''' ClassInterfaceType.None means no class interface is generated, so COM clients reach this
    ''' object through the members mapped with Implements IMenuCOM. MoveOpsGrouped and BizHandler
    ''' carry no Implements clause.
    ''' </summary>
    <Guid("C4D5E6F7-A8B9-0123-4567-89ABCDEF0141"), ProgId("VelreDex.MenuCOM")>
    <ClassInterface(ClassInterfaceType.None)>
    <ComVisible(True)>
    Public Class MenuCOM
        Implements IMenuCOM

        ''' <summary>菜单项定义（纯数据，供组装与分级预览复用）</summary>
        Private Class MenuDefItem
            ''' <summary>
            ''' An empty Caption marks a separator everywhere: every builder and preview tests
            ''' Caption = "" before anything else, so a real item must never have an empty caption.
            ''' Tag is the operation key that RunOp or RunLvOp matches. Submenu parents carry an
            ''' empty tag.
            ''' </summary>
            Public Caption As String = ""
            Public Tag As String = ""
            Public Enabled As Boolean = True
            ''' <summary>
            ''' When Children is not Nothing the item becomes a submenu host. Builders then attach
            ''' no Click handler to it and recurse into the children instead.
            ''' </summary>
            Public Children As List(Of MenuDefItem) = Nothing
        End Class
        ''' <summary>
        ''' Single business items, already stored with the "biz:" prefix. The same MenuDefItem
        ''' instances are appended into every definition built afterwards, for the ListBox menu and
        ''' the ListView menu alike, until ClearBizItems empties the list.
        ''' </summary>
        Private ReadOnly _bizItems As New List(Of MenuDefItem)
        ''' <summary>
        ''' Grouped business items, each a parent whose children carry the "biz:" tags. Only
        ''' BuildLvMenuDef adds these; the single-column ListBox menu lists only _bizItems.
        ''' </summary>
        Private ReadOnly _bizGroups As New List(Of MenuDefItem)
        ''' <summary>
        ''' When True, both menu builders fold the five move operations into one "移动选择项" submenu.
        ''' Their tags stay the same, so dispatch and the "op" mode work identically either way.
        ''' </summary>
        Public Property MoveOpsGrouped As Boolean = False
        ''' <summary>
        ''' Receives the tag with its four-character "biz:" prefix removed, plus the target control:
        ''' the ListBox from RunOp or the ListView from RunLvOp. It returns the status text. While
        ''' it is Nothing, business items only report that no callback is registered.
        ''' </summary>
        Public BizHandler As Func(Of String, Object, String)
        ''' <summary>
        ''' Adapters are created lazily by LvMenu or LvBind and are never removed from this
        ''' dictionary. Each ListView therefore keeps its sort toggle, backups and right-click
        ''' position for the lifetime of this object.
        ''' </summary>
        Private ReadOnly _lvAdapters As New Dictionary(Of ListView, LvAdapter)

        ''' <summary>目标控件菜单入口；支持 ListBox / CheckedListBox</summary>
        Public Function LbMenu(Optional target As Object = Nothing, Optional mode_ As String = "",
                               Optional text_ As String = "", Optional x As Integer = -1,
                               Optional y As Integer = -1) As String Implements IMenuCOM.LbMenu
            ' Every failure is reported as a returned message rather than an exception. A
            ' successfully shown menu returns "", and the other modes return their result text.
            Dim tgt As Object = target
            If tgt Is Nothing Then Return "目标控件为空"
            ' A late-bound COM caller that omits an optional argument passes
            ' System.Reflection.Missing, so it is treated the same as Nothing.
            If TypeOf tgt Is System.Reflection.Missing Then Return "目标控件为空"
            Dim sm As String = mode_
            If sm Is Nothing Then sm = ""
            ' CreateAdapter accepts any ListBox, which includes CheckedListBox as a subclass, and
            ' returns Nothing for every other object type.
            Dim ad = CreateAdapter(tgt)
            If ad Is Nothing Then Return "目标控件不是列表框（支持 ListBox / CheckedListBox）"
            ' Mode matching is trimmed and case-insensitive, so " MENU " and "" both open the
            ' menu. LvMenu, by contrast, matches its modes exactly.
            Select Case sm.Trim().ToLowerInvariant()
                Case "", "menu"
                    ' A new strip is built on every call because the first caption embeds the
                    ' current item count. The strip's Tag holds the adapter, which is how clicks
                    ' find this list again.
                    Dim ml = BuildListMenu(ad)
                    ' Both coordinates must be zero or greater to be used as a screen position. If
                    ' either keeps its default of -1, the menu opens at the current mouse
                    ' position.
                    If x >= 0 AndAlso y >= 0 Then
                        ml.Show(x, y)
                    Else
                        ml.Show(System.Windows.Forms.Control.MousePosition)
                    End If
                    Return ""
                ' Runs one operation by its tag, e.g. text_ "反转" or "biz:save", with showUI False,
                ' so no message boxes appear and the caller gets the status text.
                Case "op"
                    Dim st As String = text_
                    If st Is Nothing Then st = ""
                    If st = "" Then Return "功能名为空"
                    Return RunOp(st, ad, False)
                Case "stats"
                    Return StatsText(ad)
                Case "preview"
                    Return MenuPreview(ad)
                ' Counts the top-level ToolStrip items of a freshly built strip. Separators are
                ' included and submenu children are not. The strip is disposed immediately because
                ' it is never shown.
                Case "count"
                    Dim pm = BuildListMenu(ad)
                    Dim n = pm.Items.Count
                    pm.Dispose()
                    Return n.ToString()
                Case Else
                    Return "未知模式: " & sm
            End Select
        End Function

        ''' <summary>注册业务菜单项（菜单与逻辑分离）</summary>
        Public Function AddBizItem(caption As String, tag As String) As Boolean Implements IMenuCOM.AddBizItem
            ' Both strings are required. The "biz:" prefix is what lets RunOp and RunLvOp send
            ' this item to BizHandler instead of the built-in table. Registering the same caption
            ' twice makes it appear twice.
            If String.IsNullOrEmpty(caption) OrElse String.IsNullOrEmpty(tag) Then Return False
            _bizItems.Add(New MenuDefItem With {.Caption = caption, .Tag = "biz:" & tag, .Enabled = True})
            Return True
        End Function

        ''' <summary>清空业务菜单注册表（重载脚本时使用）</summary>
        Public Function ClearBizItems() As Boolean Implements IMenuCOM.ClearBizItems
            ' Empties both registries, so menus built afterwards contain only the built-in items.
            ' Menus already built keep their items.
            _bizItems.Clear()
            _bizGroups.Clear()
            Return True
        End Function

        ''' <summary>将多个业务菜单项注册为一个有层级菜单（顶层一个，子层为 captions 的各项），每项 tags 一一对应；captions/tags 可 | 分隔或自定义sep分隔</summary>
        Public Function AddBizGroup(groupCaption As String, captions As String, tags As String, Optional sep As String = "|") As Boolean Implements IMenuCOM.AddBizGroup
            ' All three texts are required. An empty separator falls back to "|".
            If String.IsNullOrEmpty(groupCaption) OrElse String.IsNullOrEmpty(captions) OrElse String.IsNullOrEmpty(tags) Then Return False
            Dim s As String = sep : If String.IsNullOrEmpty(s) Then s = "|"
            ' RemoveEmptyEntries drops empty pieces before captions and tags are paired by
            ' position. "A||B" therefore gives two captions, and an empty slot in one list shifts
            ' the pairing of the later entries.
            Dim cels() As String = captions.Split(New String() {s}, StringSplitOptions.RemoveEmptyEntries)
            Dim tgs() As String = tags.Split(New String() {s}, StringSplitOptions.RemoveEmptyEntries)
            If cels.Length = 0 OrElse tgs.Length = 0 Then Return False
            ' Extra entries in the longer list are dropped. For example, captions "A|B|C" with
            ' tags "x|y" give two children: A→biz:x and B→biz:y.
            Dim n As Integer = Math.Min(cels.Length, tgs.Length)
            ' The parent's tag stays empty and, because it gets children, no click handler is
            ' attached to it; only the children dispatch.
            Dim grp As New MenuDefItem With {.Caption = groupCaption, .Tag = "", .Enabled = True}
            Dim kids As New List(Of MenuDefItem)
            For i As Integer = 0 To n - 1
                kids.Add(New MenuDefItem With {.Caption = cels(i), .Tag = "biz:" & tgs(i), .Enabled = True})
            Next
            grp.Children = kids
            _bizGroups.Add(grp)
            Return True
        End Function

        ''' <summary>普通菜单项</summary>
        Private Shared Function Def(caption As String, tag As String) As MenuDefItem
            Return New MenuDefItem With {.Caption = caption, .Tag = tag, .Enabled = True}
        End Function

        ''' <summary>灰色提示项（禁用，作分隔提示）</summary>
        Private Shared Function HintDef(caption As String) As MenuDefItem
            ' Disabled with a non-empty caption, so builders render it as grey text rather than a
            ' separator, and a click on it never fires.
            Return New MenuDefItem With {.Caption = caption, .Tag = "", .Enabled = False}
        End Function

        ''' <summary>分隔条项</summary>
        Private Shared Function SepDef() As MenuDefItem
            ' Only the empty caption matters here. Every builder turns it into a
            ' ToolStripSeparator before looking at Enabled.
            Return New MenuDefItem With {.Caption = "", .Tag = "", .Enabled = False}
        End Function

        ''' <summary>构建单列列表菜单项定义（按邻近语义分行）</summary>
        Private Function BuildListMenuDef(statsTitle As String) As List(Of MenuDefItem)
            ' The trailing numbers give each item's position when grouping is off. Business items
            ' go just before the final help entry and get their own separator after them.
            Dim L As New List(Of MenuDefItem)()
            ' The caption comes from the caller (StatsCaption with the live count, or a fixed
            ' title in ShortcutText), while the tag "项数统计" stays fixed for dispatch.
            L.Add(Def(statsTitle, "项数统计"))                                  '1 统计
            L.Add(Def("切换多选模式（Ctrl+M）", "切换多选模式"))                '2
            L.Add(Def("选中状态切换（Space）", "选中状态切换"))                 '3
            L.Add(Def("所有项选中状态切换", "所有项选中状态切换"))              '4
            L.Add(SepDef())                                                     '5
            L.Add(Def("至首行（Ctrl+↑）", "至首行"))                            '6
            L.Add(Def("至尾行（Ctrl+↓）", "至尾行"))                            '7
            If MoveOpsGrouped Then                                              '8-12 分组（默认关）
                Dim mv As New MenuDefItem With {.Caption = "移动选择项", .Tag = "", .Enabled = True}
                mv.Children = New List(Of MenuDefItem) From {Def("移动至首行", "移动至首行"), Def("移动至尾行", "移动至尾行"), Def("选中项上移（Shift+←）", "选中项上移"), Def("选中项下移（Shift+→）", "选中项下移"), Def("选中项集中（Ctrl+Shift+S）", "选中项集中")}
                L.Add(mv)
            Else
                L.Add(Def("移动至首行", "移动至首行"))                          '8
                L.Add(Def("移动至尾行", "移动至尾行"))                          '9
                L.Add(Def("选中项上移（Shift+←）", "选中项上移"))              '10
                L.Add(Def("选中项下移（Shift+→）", "选中项下移"))              '11
                L.Add(Def("选中项集中（Ctrl+Shift+S）", "选中项集中"))         '12
            End If
            L.Add(SepDef())                                                     '13
            L.Add(Def("全选（Ctrl+A）", "全选"))                               '14
            L.Add(Def("点击项相同值选择（Ctrl+Shift+A）", "点击项相同值选择")) '15
            L.Add(Def("选中所有重复项", "选中所有重复项"))                      '16
            L.Add(SepDef())                                                     '17
            L.Add(Def("排序_按文本（Ctrl+S）", "排序_按文本"))                  '18
            L.Add(Def("排序_按数字（Shift+S）", "排序_按数字"))                 '19
            L.Add(Def("反转（Ctrl+R）", "反转"))                               '20
            L.Add(Def("去重（Ctrl+D）", "去重"))                               '21
            L.Add(SepDef())                                                     '22
            L.Add(Def("复制选中行（Ctrl+C）", "复制选中行"))                   '23
            L.Add(Def("复制所有列选中行（Ctrl+Shift+C）", "复制所有列选中行")) '24
            L.Add(Def("复制本列表框", "复制本列表框"))                          '25
            L.Add(Def("粘贴至选中行（Ctrl+V）", "粘贴至选中行"))               '26
            L.Add(SepDef())                                                     '27
            L.Add(Def("删除选中项（Delete）", "删除选中项"))                   '28
            L.Add(Def("添加尾空项", "添加尾空项"))                              '29
            ' The block and its separator are added only when at least one single business item
            ' exists. Groups from AddBizGroup never reach this single-column menu.
            If _bizItems.Count > 0 Then
                For i As Integer = 0 To _bizItems.Count - 1
                    L.Add(_bizItems(i))                                         '【业务项】
                Next
                L.Add(SepDef())
            End If
            L.Add(Def("快捷键说明", "快捷键说明"))                             '30
            Return L
        End Function

        ''' <summary>按定义构建 ContextMenuStrip（真用法入口）</summary>
        Private Function BuildListMenu(ad As ListAdapter) As ContextMenuStrip
            Dim ctx As New ContextMenuStrip()
            ' OnMenuItemClick relies on this Tag to find the adapter. Without it, clicks on this
            ' strip are silently ignored.
            ctx.Tag = ad
            For Each di As MenuDefItem In BuildListMenuDef(StatsCaption(ad))
                If di.Caption = "" Then
                    ctx.Items.Add(New ToolStripSeparator())
                Else
                    Dim it As New ToolStripMenuItem(di.Caption)
                    it.Tag = di.Tag
                    it.Enabled = di.Enabled
                    ' Only leaf items get the Click handler; parent items just open their
                    ' DropDown.
                    If di.Children Is Nothing Then AddHandler it.Click, AddressOf OnMenuItemClick
                    ctx.Items.Add(it)
                    ' Children are filled after the parent is added to the strip, and
                    ' FillChildItems recurses for deeper levels.
                    If di.Children IsNot Nothing Then FillChildItems(it.DropDown, di.Children)
                End If
            Next
            Return ctx
        End Function

        Private Sub OnMenuItemClick(sender As Object, e As EventArgs)
            ' Shared by the ListBox and ListView menus. The target is identified only by the type
            ' of the root strip's Tag.
            Dim it As ToolStripItem = TryCast(sender, ToolStripItem)
            If it Is Nothing Then Return
            Dim opTag As String = ""
            If it.Tag IsNot Nothing Then opTag = it.Tag.ToString()
            ' A top-level item's Owner is the ContextMenuStrip itself. For a nested item it is the
            ' parent's DropDown, which the loop below climbs.
            Dim ctx As ContextMenuStrip = TryCast(it.Owner, ContextMenuStrip)
            ' 【子菜单】DropDown 的 Owner 为 ToolStripDropDown，取不到 ContextMenuStrip；沿宿主链回溯至根菜单，确保二级菜单项可用。
            If ctx Is Nothing Then
                Dim dd0 As ToolStripDropDown = TryCast(it.Owner, ToolStripDropDown)
                Dim host As ToolStripItem = Nothing
                If dd0 IsNot Nothing Then host = dd0.OwnerItem
                ' Each step goes from a dropdown to its OwnerItem and then to that item's Owner.
                ' For a second-level item: item.Owner is the DropDown, DropDown.OwnerItem is the
                ' parent item, and parent.Owner is the root strip.
                While host IsNot Nothing AndAlso ctx Is Nothing
                    ctx = TryCast(host.Owner, ContextMenuStrip)
                    If ctx Is Nothing Then
                        Dim dd As ToolStripDropDown = TryCast(host.Owner, ToolStripDropDown)
                        If dd Is Nothing Then Exit While
                        host = dd.OwnerItem
                    End If
                End While
            End If
            ' An item that is not hosted under any ContextMenuStrip cannot name its target, so the
            ' click is dropped.
            If ctx Is Nothing Then Return
            Dim ad As ListAdapter = TryCast(ctx.Tag, ListAdapter)
            If ad IsNot Nothing Then
                Try
                    ' The returned status string is discarded on this path. Feedback comes only
                    ' from the message boxes that RunOp shows when showUI is True.
                    RunOp(opTag, ad, True)
                Catch ex As Exception
                    ' Exceptions from an operation are shown in a message box instead of escaping
                    ' into the WinForms event loop.
                    System.Windows.Forms.MessageBox.Show("功能执行失败: " & ex.Message, "【列表菜单】")
                End Try
                Return
            End If
            ' 【多列 ListView】
            Dim la As LvAdapter = TryCast(ctx.Tag, LvAdapter)
            If la IsNot Nothing Then
                Try
                    RunLvOp(opTag, la, True)
                Catch ex As Exception
                    System.Windows.Forms.MessageBox.Show("功能执行失败: " & ex.Message, "【列表菜单】")
                End Try
            End If
        End Sub

        ''' <summary>预览文本（基于菜单定义，不弹菜单）</summary>
        Private Function MenuPreview(ad As ListAdapter) As String
            ' Builds the same definition the live menu would use, so the first line shows the
            ' current count. Only top-level entries are listed; the children of the grouped move
            ' submenu are not expanded.
            Dim defs As List(Of MenuDefItem) = BuildListMenuDef(StatsCaption(ad))
            Dim sb As New StringBuilder()
            For Each di As MenuDefItem In defs
                If di.Caption = "" Then
                    sb.Append("----").Append(vbCrLf)
                Else
                    ' Each line has the form caption【tag】, so preview output can be used to look
                    ' up the tags that the "op" mode accepts.
                    sb.Append(di.Caption).Append("【").Append(di.Tag).Append("】").Append(vbCrLf)
                End If
            Next
            ' Removes only the final CRLF. An empty StringBuilder is left untouched by the length
            ' check.
            If sb.Length >= vbCrLf.Length Then sb.Remove(sb.Length - vbCrLf.Length, vbCrLf.Length)
            Return sb.ToString()
        End Function

        ''' <summary>按功能 Tag 执行对应逻辑；showUI=True 真用法（弹窗/收尾提示），False 程序通道</summary>
        Private Function RunOp(opTag As String, ad As ListAdapter, showUI As Boolean) As String
            Dim ot As String = opTag
            If ot Is Nothing Then ot = ""
            ' The ordinal prefix test runs before the built-in table, so a business tag can never
            ' collide with a built-in name.
            If ot.StartsWith("biz:", StringComparison.Ordinal) Then
                If BizHandler Is Nothing Then Return "业务菜单项未注册回调: " & ot
                Dim r As String = ""
                Try
                    ' Substring(4) removes "biz:", so a registered tag "save" arrives as "save"
                    ' together with the ListBox.
                    r = BizHandler(ot.Substring(4), ad.Control)
                Catch ex As Exception
                    Return "业务回调执行失败: " & ex.Message
                End Try
                If r Is Nothing Then r = ""
                Return r
            End If
            ' Cases are the exact tag strings from BuildListMenuDef. Any other tag returns an
            ' "未知功能" message rather than throwing.
            Select Case ot
                Case "项数统计"               '1
                    Dim statsMsg = StatsText(ad)
                    ' The statistics text is both shown (menu path) and returned (program path).
                    If showUI Then System.Windows.Forms.MessageBox.Show(statsMsg, "【项数统计】")
                    Return statsMsg
                Case "快捷键说明"             '30
                    Dim shortcutMsg = ShortcutText()
                    If showUI Then System.Windows.Forms.MessageBox.Show(shortcutMsg, "【快捷键说明】")
                    Return shortcutMsg
                Case "切换多选模式"           '2
                    Dim toggleMsg = OpToggleMulti(ad)
                    ' Only failures pop up on the menu path; a successful mode switch is silent.
                    If showUI AndAlso toggleMsg.StartsWith("切换失败") Then System.Windows.Forms.MessageBox.Show(toggleMsg, "【列表菜单】")
                    Return toggleMsg
                Case "选中状态切换" : Return OpToggleCurrent(ad)                 '3
                Case "所有项选中状态切换" : Return OpInvertAll(ad)              '4
                Case "至首行" : Return OpJump(ad, True)                         '6
                Case "至尾行" : Return OpJump(ad, False)                        '7
                Case "移动至首行" : Return OpMoveBlock(ad, True)                '8
                Case "移动至尾行" : Return OpMoveBlock(ad, False)               '9
                Case "选中项上移" : Return OpMoveStep(ad, True)                 '10
                Case "选中项下移" : Return OpMoveStep(ad, False)                '11
                Case "选中项集中" : Return OpCompact(ad)                        '12
                Case "全选" : Return OpSelectAll(ad)                           '14
                Case "点击项相同值选择" : Return OpSelectSameValue(ad)        '15
                Case "选中所有重复项" : Return OpSelectDuplicates(ad)         '16
                Case "排序_按文本" : Return OpSortText(ad)                    '18
                Case "排序_按数字" : Return OpSortNumeric(ad)                '19
                Case "反转" : Return OpReverse(ad)                            '20
                Case "去重" : Return OpDistinct(ad)                           '21
                ' Both copy tags copy the same single-column text; a ListBox has no other columns.
                Case "复制选中行", "复制所有列选中行" : Return OpCopySelected(ad) '23/24
                Case "复制本列表框" : Return OpCopyAll(ad)                 '25
                Case "粘贴至选中行" : Return OpPaste(ad)                      '26
                Case "删除选中项" : Return OpDeleteSelected(ad)               '28
                Case "添加尾空项"                                             '29
                    ' Appends directly to the control without rebuilding, so the current selection
                    ' is left as it is.
                    ad.Control.Items.Add("")
                    Return "已添加尾空项"
                Case Else : Return "未知功能: " & ot
            End Select
        End Function

        Private Shared Function OpToggleMulti(ad As ListAdapter) As String
            ' A CheckedListBox always counts as multi-select, because checks stand in for
            ' selection.
            If ad.IsCheckedListBox Then Return "CheckedListBox 勾选即多选，无需切换"
            Try
                ad.ToggleMultiMode()
            Catch ex As Exception
                Return "切换失败: " & ex.Message
            End Try
            ' The result is read back from the control after the switch, so the message reports
            ' the mode actually in effect.
            Return If(ad.IsMultiSelect, "已切换为多选模式", "已切换为单选模式")
        End Function

        Private Shared Function OpToggleCurrent(ad As ListAdapter) As String
            ' CurrentIndex is ListBox.SelectedIndex, which is -1 when no row is selected. On a
            ' CheckedListBox the toggle then flips the check of that row.
            Dim cur = ad.CurrentIndex
            If cur < 0 Then Return "请先点击一个列表项"
            ad.ToggleSelectedAt(cur)
            Return "已切换当前项选中状态"
        End Function

        Private Shared Function OpInvertAll(ad As ListAdapter) As String
            ' Inverting in single-select mode would need several rows selected at once, so the
            ' user is asked to switch modes first.
            If Not ad.IsCheckedListBox AndAlso Not ad.IsMultiSelect Then Return "当前为单选模式，请先执行【切换多选模式】"
            ad.InvertAll()
            Return If(ad.IsCheckedListBox, "已反转所有勾选状态", "已反转所有选中状态")
        End Function

        Private Shared Function OpJump(ad As ListAdapter, toTop As Boolean) As String
            Dim ctrl As ListBox = ad.Control
            If ctrl.Items.Count = 0 Then Return "列表为空"
            ' Index 0 or Count-1. An empty list was already rejected, so SetSelected always
            ' receives a valid index.
            Dim newIndex = If(toTop, 0, ctrl.Items.Count - 1)
            Try
                ' Clearing first leaves exactly one selected row, even in multi-select mode.
                ctrl.ClearSelected()
                ctrl.SetSelected(newIndex, True)
                ' TopIndex scrolls the target row into view, placing it at the top where the list
                ' can scroll that far.
                ctrl.TopIndex = newIndex
            Catch ex As Exception
                Return "跳转失败: " & ex.Message
            End Try
            Return If(toTop, "已跳转至首行", "已跳转至尾行") & "（共 " & ctrl.Items.Count.ToString() & " 项）"
        End Function

        Private Shared Function OpMoveBlock(ad As ListAdapter, toTop As Boolean) As String
            ' GetSelectedIndices returns checked rows for a CheckedListBox and selected rows
            ' otherwise, so the move follows whichever marks the user sees.
            Dim selIdx = ad.GetSelectedIndices()
            If selIdx.Count = 0 Then Return "未选中任何项"
            Dim all = ad.GetItems()
            Dim selSet As New HashSet(Of Integer)()
            For Each i As Integer In selIdx
                selSet.Add(i)
            Next
            ' Items are split into selected and unselected lists, each keeping its original order.
            ' For example, A B C D with B and D selected gives B D A C toward the top, or A C B D
            ' toward the bottom.
            Dim selVals As New List(Of String)(), selValsSameOrd As New List(Of String)()
            For i As Integer = 0 To all.Count - 1
                If selSet.Contains(i) Then selVals.Add(all(i)) Else selValsSameOrd.Add(all(i))
            Next
            Dim order As New List(Of String)()
            If toTop Then
                order.AddRange(selVals) : order.AddRange(selValsSameOrd)
            Else
                order.AddRange(selValsSameOrd) : order.AddRange(selVals)
            End If
            ' Rebuild restores the selection by text, so any other item with the same text as a
            ' moved item also ends up selected.
            ad.Rebuild(order, selVals)
            Return "已移动 " & selVals.Count & " 项至" & If(toTop, "首", "尾") & "行"
        End Function

        Private Shared Function OpMoveStep(ad As ListAdapter, dirUp As Boolean) As String
            Dim selIdx = ad.GetSelectedIndices()
            If selIdx.Count = 0 Then Return "未选中任何项"
            Dim arr = ad.GetItems()
            Dim n = arr.Count
            ' One flag per position. It stays aligned with arr through each swap, so it always
            ' marks where the selected items currently are.
            Dim curKeys(n - 1) As Boolean
            For Each si As Integer In selIdx
                curKeys(si) = True
            Next
            Dim moved = 0
            If dirUp Then
                ' Scans downward from index 1, and a selected item swaps up only when the item
                ' above is unselected, so a selected run moves as a block. For example, A B C with
                ' B and C selected: i=1 gives B A C, then i=2 gives B C A, so moved=2.
                For i As Integer = 1 To n - 1
                    If curKeys(i) AndAlso Not curKeys(i - 1) Then
                        Dim tmpS = arr(i) : arr(i) = arr(i - 1) : arr(i - 1) = tmpS
                        Dim tmpK = curKeys(i) : curKeys(i) = curKeys(i - 1) : curKeys(i - 1) = tmpK
                        moved += 1
                    End If
                Next
            Else
                ' Mirror of the upward pass, scanning from n-2 toward 0 so a selected run at the
                ' bottom moves down together. A selected item already in the last position stays
                ' put.
                For i As Integer = n - 2 To 0 Step -1
                    If curKeys(i) AndAlso Not curKeys(i + 1) Then
                        Dim tmpS = arr(i) : arr(i) = arr(i + 1) : arr(i + 1) = tmpS
                        Dim tmpK = curKeys(i) : curKeys(i) = curKeys(i + 1) : curKeys(i + 1) = tmpK
                        moved += 1
                    End If
                Next
            End If
            ' The new selection is rebuilt from the flags that travelled with the items, then
            ' reapplied by text in Rebuild.
            Dim sels As New List(Of String)()
            For i = 0 To n - 1
                If curKeys(i) Then sels.Add(arr(i))
            Next
            ad.Rebuild(arr, sels)
            Return "已" & If(dirUp, "上移", "下移") & " " & moved & " 项"
        End Function

        Private Shared Function OpCompact(ad As ListAdapter) As String
            Dim selIdx = ad.GetSelectedIndices()
            If selIdx.Count = 0 Then Return "未选中任何项"
            Dim all = ad.GetItems()
            ' The first selected index is used as the anchor where the gathered block begins.
            Dim firstIdx = selIdx(0)
            Dim selSet As New HashSet(Of Integer)()
            For Each i As Integer In selIdx
                selSet.Add(i)
            Next
            Dim selVals As New List(Of String)(), nonSel As New List(Of String)()
            For i As Integer = 0 To all.Count - 1
                If selSet.Contains(i) Then selVals.Add(all(i)) Else nonSel.Add(all(i))
            Next
            Dim order As New List(Of String)()
            ' No selected item precedes firstIdx, so nonSel(0..firstIdx-1) are exactly the items
            ' that stay in front. For example, A B C D E with B and D selected gives firstIdx 1
            ' and nonSel A C E, so the order becomes A, B D, C E.
            For i = 0 To firstIdx - 1
                order.Add(nonSel(i))
            Next
            order.AddRange(selVals)
            For i = firstIdx To nonSel.Count - 1
                order.Add(nonSel(i))
            Next
            ad.Rebuild(order, selVals)
            Return "已集中选中项 " & selVals.Count & " 个"
        End Function

        Private Shared Function OpSelectAll(ad As ListAdapter) As String
            ' On a CheckedListBox, "select all" means checking every row, in either selection
            ' mode.
            If ad.IsCheckedListBox Then
                ad.SetAllChecked(True)
                Return "已勾选全部项"
            End If
            If Not ad.IsMultiSelect Then Return "当前为单选模式，请先执行【切换多选模式】"
            ad.SetAllSelected(True)
            Return "已全选"
        End Function

        Private Shared Function OpSelectSameValue(ad As ListAdapter) As String
            Dim idx = ad.CurrentIndex
            If idx < 0 Then Return "请先点击一个列表项"
            Dim all = ad.GetItems()
            ' The value compared against comes from the current item, not from every selected
            ' item.
            Dim val As String = all(idx)
            Dim cnt = 0
            For i As Integer = 0 To all.Count - 1
                If String.Equals(all(i), val, StringComparison.Ordinal) Then cnt += 1
            Next
            ' The uniqueness check comes before the mode check, so a unique value is reported even
            ' in single-select mode.
            If cnt <= 1 Then Return "与当前项相同的值只有 1 个"
            If Not ad.IsCheckedListBox AndAlso Not ad.IsMultiSelect Then Return "当前为单选模式，请先执行【切换多选模式】"
            ' On a CheckedListBox, existing checks are kept and matching rows are added. On a
            ' plain ListBox the selection is cleared first.
            ad.SelectByText(val)
            Return "已选中相同值 " & cnt & " 项"
        End Function

        Private Shared Function OpSelectDuplicates(ad As ListAdapter) As String
            Dim all = ad.GetItems()
            Dim counts As New Dictionary(Of String, Integer)()
            ' Counts are ordinal and case-sensitive, because the dictionary uses the default
            ' string comparer.
            For Each sv In all
                If counts.ContainsKey(sv) Then counts(sv) += 1 Else counts.Add(sv, 1)
            Next
            Dim dupCnt = 0
            For Each kv In counts
                ' Every occurrence of a repeated value is counted, including the first. For
                ' example, A A B C C C gives 2 + 3 = 5.
                If kv.Value > 1 Then dupCnt += kv.Value
            Next
            If dupCnt = 0 Then Return "没有重复项"
            If Not ad.IsCheckedListBox AndAlso Not ad.IsMultiSelect Then Return "当前为单选模式，请先执行【切换多选模式】"
            ad.SelectWhereDuplicate(counts)
            Return "已选中重复项 " & dupCnt & " 个"
        End Function

        Private Shared Function OpSortText(ad As ListAdapter) As String
            Dim items = ad.GetItems()
            Dim sels = ad.GetSelectedTexts()
            ' Sorts with the current culture's ordering, then Rebuild reselects the previously
            ' selected texts wherever they have moved.
            items.Sort(StringComparer.CurrentCulture)
            ad.Rebuild(items, sels)
            Return "已按文本排序"
        End Function

        Private Shared Function OpSortNumeric(ad As ListAdapter) As String
            Dim all = ad.GetItems()
            Dim sels = ad.GetSelectedTexts()
            Dim numKeys As New List(Of Decimal)(), numItems As New List(Of String)(), noNum As New List(Of String)()
            For Each val As String In all
                Dim isNum As Boolean
                ' NumericKeyOf reads only a leading number, so "12kg" sorts as 12 and "kg12" is
                ' treated as non-numeric.
                Dim key = NumericKeyOf(val, isNum)
                If isNum Then
                    numKeys.Add(key)
                    numItems.Add(val)
                Else
                    noNum.Add(val)
                End If
            Next
            ' An insertion sort with a strict ">" leaves equal keys in their original order.
            ' List.Sort would not guarantee that.
            For i As Integer = 1 To numItems.Count - 1
                Dim k = numKeys(i)
                Dim v = numItems(i)
                Dim j = i - 1
                While j >= 0 AndAlso numKeys(j) > k
                    numKeys(j + 1) = numKeys(j)
                    numItems(j + 1) = numItems(j)
                    j -= 1
                End While
                numKeys(j + 1) = k
                numItems(j + 1) = v
            Next
            Dim order As New List(Of String)()
            ' Non-numeric items follow all the numeric ones, in their original order. For example,
            ' "10","b","2a","-1" becomes "-1","2a","10","b".
            order.AddRange(numItems) : order.AddRange(noNum)
            ad.Rebuild(order, sels)
            Return "已按数字排序"
        End Function

        Private Shared Function OpReverse(ad As ListAdapter) As String
            Dim all = ad.GetItems()
            Dim sels = ad.GetSelectedTexts()
            ' Reverses the snapshot list, not the control. Rebuild then writes it back and
            ' reselects by text.
            all.Reverse()
            ad.Rebuild(all, sels)
            Return "已反转列表顺序"
        End Function

        Private Shared Function OpDistinct(ad As ListAdapter) As String
            Dim all = ad.GetItems()
            Dim sels = ad.GetSelectedTexts()
            Dim seen As New HashSet(Of String)(), uniq As New List(Of String)()
            For Each sv In all
                ' HashSet.Add returns False for a repeat, so only the first occurrence of each
                ' text is kept.
                If seen.Add(sv) Then uniq.Add(sv)
            Next
            If uniq.Count = all.Count Then Return "没有重复项，无需去重"
            Dim removed = all.Count - uniq.Count
            Dim newSels As New List(Of String)()
            ' seen holds every original text, so every previously selected text is carried over
            ' and reselected on the surviving first occurrence.
            For Each sv In sels
                If seen.Contains(sv) Then newSels.Add(sv)
            Next
            ad.Rebuild(uniq, newSels)
            Return "已去重，删除 " & removed & " 项"
        End Function

        Private Shared Function OpCopySelected(ad As ListAdapter) As String
            Dim sels = ad.GetSelectedTexts()
            If sels.Count = 0 Then Return "未选中任何行"
            ' Lines are joined with CRLF and have no trailing newline. OpPaste strips trailing
            ' empty lines anyway.
            SendClipboard(String.Join(vbCrLf, sels))
            Return "已复制 " & sels.Count & " 行至剪贴板"
        End Function

        Private Shared Function OpCopyAll(ad As ListAdapter) As String
            Dim all = ad.GetItems()
            If all.Count = 0 Then Return "列表框为空"
            SendClipboard(String.Join(vbCrLf, all))
            Return "已复制全部 " & all.Count & " 项至剪贴板"
        End Function

        Private Shared Function OpPaste(ad As ListAdapter) As String
            Dim txt = GetClipboard()
            If txt = "" Then Return "剪贴板无文本"
            ' CRLF is listed first, so a Windows line ending splits once rather than leaving an
            ' empty piece between CR and LF.
            Dim pLines() As String = txt.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
            Dim newVals As New List(Of String)()
            For Each pl In pLines
                newVals.Add(pl)
            Next
            ' Only trailing empty lines are dropped, such as the newline that copied text usually
            ' ends with. Empty lines inside the text become empty items.
            While newVals.Count > 0 AndAlso newVals(newVals.Count - 1) = ""
                newVals.RemoveAt(newVals.Count - 1)
            End While
            If newVals.Count = 0 Then Return "剪贴板无有效行"
            Dim items = ad.GetItems()
            Dim sels = ad.GetSelectedTexts()
            ' The pasted lines go before the current item. For example, A B C with B current and
            ' clipboard "x\r\ny\r\n" gives A x y B C, and the message reports row 2.
            Dim afterIdx = ad.CurrentIndex
            ' With no current item, the lines are appended after the last item.
            If afterIdx < 0 OrElse afterIdx > items.Count Then afterIdx = items.Count
            Dim order As New List(Of String)()
            For i = 0 To afterIdx - 1
                order.Add(items(i))
            Next
            order.AddRange(newVals)
            For i = afterIdx To items.Count - 1
                order.Add(items(i))
            Next
            ' The old selection texts are reapplied, so the pasted lines are selected only if they
            ' repeat a text that was already selected.
            ad.Rebuild(order, sels)
            Return "已粘贴 " & newVals.Count & " 行（插入至第 " & (afterIdx + 1) & " 行）"
        End Function

        Private Shared Function OpDeleteSelected(ad As ListAdapter) As String
            Dim selIdx = ad.GetSelectedIndices()
            If selIdx.Count = 0 Then Return "未选中任何项"
            Dim all = ad.GetItems()
            Dim selSet As New HashSet(Of Integer)()
            For Each i As Integer In selIdx
                selSet.Add(i)
            Next
            Dim rest As New List(Of String)()
            For i As Integer = 0 To all.Count - 1
                If Not selSet.Contains(i) Then rest.Add(all(i))
            Next
            ' An empty selection list makes Rebuild clear all selection and checks.
            ad.Rebuild(rest, New List(Of String)())
            Return "已删除 " & selIdx.Count & " 项"
        End Function

        Private Shared Function StatsCaption(ad As ListAdapter) As String
            Dim all = ad.GetItems()
            ' Only the total is shown in the menu caption. The fuller breakdown lives in
            ' StatsText.
            Return "项数统计（总: " & all.Count & "）"
        End Function

        Private Shared Function StatsText(ad As ListAdapter) As String
            Dim all = ad.GetItems()
            Dim selCnt = ad.GetSelectedIndices().Count
            Dim emptyCnt = 0
            Dim idxMap As New Dictionary(Of String, Integer)()
            For Each sv In all
                ' An empty-string item counts as empty and also takes part in duplicate counting,
                ' so two blank rows add 2 to both figures.
                If sv = "" Then emptyCnt += 1
                If idxMap.ContainsKey(sv) Then
                    idxMap(sv) += 1
                Else
                    idxMap.Add(sv, 1)
                End If
            Next
            Dim dupCnt = 0
            For Each kv In idxMap
                ' Duplicates are counted as in OpSelectDuplicates: every occurrence of a value
                ' that appears more than once.
                If kv.Value > 1 Then dupCnt += kv.Value
            Next
            Dim sb As New StringBuilder()
            sb.Append("总项数: ").Append(all.Count).Append(vbCrLf)
            sb.Append("选中: ").Append(selCnt).Append(vbCrLf)
            sb.Append("空项: ").Append(emptyCnt).Append(vbCrLf)
            sb.Append("重复值项: ").Append(dupCnt)
            Return sb.ToString()
        End Function

        Private Function ShortcutText() As String
            ' A fixed title is passed because only captions with shortcut keys are kept. Only
            ' top-level definitions are scanned, so items inside the grouped move submenu are not
            ' listed when MoveOpsGrouped is True.
            Dim defs As List(Of MenuDefItem) = BuildListMenuDef("项数统计")
            Dim sb As New StringBuilder()
            For Each di As MenuDefItem In defs
                If di.Caption = "" Then Continue For
                If di.Caption.Contains("Ctrl") OrElse di.Caption.Contains("Shift") OrElse di.Caption.Contains("Space") OrElse di.Caption.Contains("Delete") Then
                    sb.Append(di.Caption).Append(vbCrLf)
                End If
            Next
            If sb.Length >= vbCrLf.Length Then sb.Remove(sb.Length - vbCrLf.Length, vbCrLf.Length)
            Return sb.ToString()
        End Function

        Private Shared Sub SendClipboard(text As String)
            ' The system clipboard can be briefly locked by another process, so the write is tried
            ' up to ten times, 30 ms apart. If all ten fail, nothing is raised.
            For r = 0 To 9
                Try
                    Clipboard.SetText(text)
                    Exit For
                Catch ex As Exception
                    System.Threading.Thread.Sleep(30)
                End Try
            Next
        End Sub

        Private Shared Function GetClipboard() As String
            ' Uses the same ten-try retry. Having no text on the clipboard returns "" at once
            ' without retrying, and ten failures also yield "".
            For r = 0 To 9
                Try
                    If Clipboard.ContainsText() Then
                        Dim txt = Clipboard.GetText()
                        If txt Is Nothing Then Return ""
                        Return txt
                    Else
                        Return ""
                    End If
                Catch ex As Exception
                    System.Threading.Thread.Sleep(30)
                End Try
            Next
            Return ""
        End Function

        Private Shared Function NumericKeyOf(text As String, ByRef isNum As Boolean) As Decimal
            ' Reads the leading numeric prefix after trimming: an optional sign, digits, and at
            ' most one decimal point. For example, " -3.5kg" gives -3.5, "1.2.3" gives 1.2, and
            ' ".5" gives 0.5.
            isNum = False
            If text Is Nothing Then Return 0
            Dim s = text.Trim()
            Dim sb As New StringBuilder()
            Dim i = 0
            If i < s.Length AndAlso (s(i) = "-"c OrElse s(i) = "+"c) Then
                sb.Append(s(i)) : i += 1
            End If
            Dim sawDigit = False
            While i < s.Length
                Dim ch = s(i)
                If Char.IsDigit(ch) Then
                    sb.Append(ch) : sawDigit = True : i += 1
                ElseIf ch = "."c AndAlso sb.ToString().IndexOf("."c) < 0 Then
                    sb.Append(ch)                         ' 仅首个小数点参与提取
                    i += 1
                Else
                    Exit While
                End If
            End While
            ' A sign or dot with no digit ("-", ".") is non-numeric. Callers test isNum rather
            ' than the returned 0.
            If Not sawDigit Then Return 0
            Dim d As Decimal
            ' A digit run too long for Decimal fails TryParse, and the text is then treated as
            ' non-numeric instead of throwing.
            If Decimal.TryParse(sb.ToString(), d) Then
                isNum = True
                Return d
            End If
            Return 0
        End Function

        ''' <summary>由目标控件创建适配器（ListBox 及其子类 CheckedListBox）</summary>
        Private Shared Function CreateAdapter(target As Object) As ListAdapter
            ' A failed TryCast returns Nothing, which LbMenu reports as "not a list box".
            Dim lb = TryCast(target, ListBox)
            If lb Is Nothing Then Return Nothing
            Return New ListAdapter(lb)
        End Function

        ''' <summary>多列 ListView 总调度（首入参：传控件引用）</summary>
        Public Function LvMenu(Optional target As Object = Nothing, Optional mode_ As String = "",
                               Optional text_ As String = "", Optional x As Integer = -1,
                               Optional y As Integer = -1) As String Implements IMenuCOM.LvMenu
            ' Missing stands for an omitted COM optional argument, exactly as in LbMenu.
            If target Is Nothing OrElse TypeOf target Is System.Reflection.Missing Then Return "目标控件为空"
            Dim lv = TryCast(target, ListView)
            If lv Is Nothing Then Return "目标需为 WinForms ListView"
            ' Only Details view shows subitems as columns, and every operation here is
            ' column-based.
            If lv.View <> View.Details Then Return "ListView 需为 Details 视图（多列网格）"
            Dim sm = mode_
            If String.IsNullOrEmpty(sm) Then sm = "menu"
            Dim ad As LvAdapter = Nothing
            ' Reusing the cached adapter keeps DefaultCol, the sort toggle and the undo snapshots
            ' from earlier calls.
            If Not _lvAdapters.TryGetValue(lv, ad) Then
                ad = New LvAdapter(lv)
                _lvAdapters(lv) = ad
            End If
            ' 【数据源重连】行集为空时，从 ListView.Tag 取 List(Of String()) 绑定
            If ad.Rows Is Nothing OrElse ad.Rows.Count = 0 Then
                ' A list stored in lv.Tag is bound only while the adapter has no rows. BindRows
                ' returns early when it is the same list object.
                Dim d0 = TryCast(lv.Tag, List(Of String()))
                If d0 IsNot Nothing Then ad.BindRows(d0)
            End If
            ' Matching is exact here, unlike LbMenu, so "Menu" falls through to the unknown-mode
            ' message.
            Select Case sm
                Case "menu"
                    Try
                        ' The cell under the cursor becomes the target of column and row
                        ' operations: DefaultCol is 1-based and DefaultRow is the item index.
                        Dim hit = lv.HitTest(lv.PointToClient(System.Windows.Forms.Cursor.Position))
                        If hit IsNot Nothing AndAlso hit.Item IsNot Nothing AndAlso hit.SubItem IsNot Nothing Then
                            ' SubItems(0) is the item's own text, so index 0 becomes column 1.
                            Dim si = hit.Item.SubItems.IndexOf(hit.SubItem)
                            ad.DefaultCol = If(si >= 0, si + 1, 1) : ad.DefaultRow = hit.Item.Index
                        Else
                            ad.DefaultCol = 1 : ad.DefaultRow = -1
                        End If
                    Catch
                        ' If the hit test fails, the defaults are column 1 and no row. Row-based
                        ' operations then fall back to the first selected row.
                        ad.DefaultCol = 1 : ad.DefaultRow = -1
                    End Try
                    Dim ctx = BuildLvMenu(ad)
                    If x >= 0 AndAlso y >= 0 Then
                        ctx.Show(x, y)
                    Else
                        ' This overload takes a point relative to the ListView, so the cursor
                        ' position is converted to client coordinates.
                        ctx.Show(lv, lv.PointToClient(System.Windows.Forms.Cursor.Position))
                    End If
                    Return "菜单已弹出"
                Case "op"
                    ' Menu tags use a full-width colon, e.g. "筛选：2". Normalizing here lets callers
                    ' pass either colon form.
                    Dim ot = NormTagText(text_)
                    Return RunLvOp(ot, ad, False)
                Case "stats"
                    Return ad.StatsText()
                Case "preview"
                    Return LvMenuPreview(ad)
                Case "count"
                    ' Counts top-level definitions only, including separators and disabled hints.
                    ' The empty title does not change the count.
                    Return "菜单定义 " & BuildLvMenuDef("", 1).Count.ToString() & " 项 / 数据 " & (If(ad.Rows Is Nothing, 0, ad.Rows.Count)).ToString() & " 行"
                Case Else
                    Return "未知模式: " & sm & "（menu/op/stats/preview/count）"
            End Select
        End Function

        ''' <summary>多列 ListView 绑定数据行（传 List(Of String()) 数据；与 LvMenu 首入参=控件互补）</summary>
        Public Function LvBind(target As Object, rows As Object) As Boolean Implements IMenuCOM.LvBind
            Dim lv = TryCast(target, ListView)
            If lv Is Nothing Then Return False
            ' Only a genuine List(Of String()) is accepted. A COM array or any other collection
            ' returns False.
            Dim r = TryCast(rows, List(Of String()))
            If r Is Nothing Then Return False
            Dim ad As LvAdapter = Nothing
            If Not _lvAdapters.TryGetValue(lv, ad) Then
                ad = New LvAdapter(lv)
                _lvAdapters(lv) = ad
            End If
            ' The list is bound by reference and edits are made in place on it, so the caller's
            ' list reflects sorting, filtering and deletion.
            ad.BindRows(r)
            Return True
        End Function

        ''' <summary>text_ 宽容归一化: 全角冒号“：”→半角“:”</summary>
        Private Shared Function NormTagText(t As String) As String
            If t Is Nothing Then Return ""
            ' Only the full-width colon is replaced; full-width commas are handled later inside
            ' SortRowsMulti and ResolveColSegs.
            Return t.Replace("："c, ":"c)
        End Function

        ''' <summary>由 "list:2" 提取列索引(0基), 无效返回0(第1列)</summary>
        Private Shared Function TagColArg(opArg As String) As Integer
            ' For example, "3" gives 2, while "0", "-1" or "x" give 0 (first column).
            If String.IsNullOrEmpty(opArg) Then Return 0
            Dim n As Integer
            If Integer.TryParse(opArg.Trim(), n) AndAlso n >= 1 Then Return n - 1
            Return 0
        End Function

        ''' <summary>多列 ListView 菜单定义（按分区分层;selCol=右键所在显示列号(1基),筛选/提取菜单名标注该列）</summary>
        Private Function BuildLvMenuDef(statsTitle As String, selCol As Integer) As List(Of MenuDefItem)
            Dim L As New List(Of MenuDefItem)()
            ' The column number appears in the Filter and Extract captions, so it is clamped to a
            ' displayable 1 or more.
            If selCol < 1 Then selCol = 1
            ' BuildLvMenu looks for this exact tag to keep a handle on the stats item and refresh
            ' it each time the menu opens.
            L.Add(Def(statsTitle, "统计"))
            L.Add(SepDef())
            ' Single items are listed before groups. The separator after them appears only if
            ' there is at least one of either kind.
            For i As Integer = 0 To _bizItems.Count - 1
                L.Add(_bizItems(i))
            Next
            For i As Integer = 0 To _bizGroups.Count - 1
                L.Add(_bizGroups(i))
            Next
            If _bizItems.Count + _bizGroups.Count > 0 Then L.Add(SepDef())
            ' 【复制/粘贴】
            Dim cp As MenuDefItem = Def("复制/粘贴", "")
            Dim cpk As New List(Of MenuDefItem)()
            ' Disabled hint lines describe the drag behaviour; they carry no tag and do nothing
            ' when clicked.
            cpk.Add(HintDef("按住行直接拖出即复制（更简便的复制粘贴）："))
            cpk.Add(HintDef("按住未选中的行拖出=该格单值；先选中再拖=整行文本"))
            cpk.Add(HintDef("选中多行再拖=多行文本（Excel 落下自动分列展开）"))
            cpk.Add(Def("复制选中行（Ctrl+C，可直贴 Excel）", "复制选中行"))
            cpk.Add(Def("复制选中列（选中行×右键所在列）", "复制选中列"))
            cpk.Add(Def("复制整列（右键所在列全部行）", "复制整列"))
            cpk.Add(Def("复制选中格（右键行×列单值）", "复制选中格"))
            cpk.Add(Def("复制全部行", "复制全部行"))
            cpk.Add(Def("粘贴至选中行（Ctrl+V，从 Excel 粘贴自动分列）", "粘贴至选中行"))
            cp.Children = cpk : L.Add(cp)
            L.Add(New MenuDefItem With {.Caption = "提示：双击行，弹窗查看/编辑该行（点【保存回该行】写回）", .Tag = "", .Enabled = False})
            L.Add(SepDef())
            ' 【筛选】菜单名括号=右键所在列
            Dim fil As MenuDefItem = Def("筛选（第" & selCol.ToString() & "列）", "")
            Dim fk As New List(Of MenuDefItem)()
            ' Mode numbers ending in 9 that are above 15 (19, 29) are the excluding forms of 1 and
            ' 2, and 21 is handled as 2. See FilterRows.
            fk.Add(Def("模糊匹配…（包含即命中）", "筛选：2"))
            fk.Add(Def("精确匹配…（整格全等）", "筛选：1"))
            fk.Add(Def("模糊分组…（条件逗号分多组，任一命中）", "筛选：21"))
            fk.Add(Def("正则匹配…", "筛选：3"))
            fk.Add(Def("开头匹配…（首字符起）", "筛选：8"))
            fk.Add(Def("结尾匹配…（尾字符止）", "筛选：9"))
            fk.Add(Def("通配符匹配…（* 任意串 / ? 单字）", "筛选：15"))
            fk.Add(SepDef())
            fk.Add(Def("数值大于…", "筛选：6"))
            fk.Add(Def("数值小于…", "筛选：7"))
            fk.Add(Def("字符数大于…", "筛选：4"))
            fk.Add(Def("字符数小于…", "筛选：5"))
            fk.Add(Def("日期大于…", "筛选：10"))
            fk.Add(Def("日期小于…", "筛选：11"))
            fk.Add(Def("最大N项…（列数值取前N行）", "筛选：13"))
            fk.Add(Def("最小N项…（列数值取前N行）", "筛选：14"))
            fk.Add(SepDef())
            fk.Add(Def("函数表达式…（@@=当前项文本，@#=行号，如 len(@@)>5）", "筛选：12"))
            fk.Add(Def("排除模糊匹配…（不含的行）", "筛选：29"))
            fk.Add(Def("排除精确匹配…（不等的行）", "筛选：19"))
            fk.Add(SepDef())
            fk.Add(Def("筛选_撤销还原", "筛选_撤销还原"))
            fil.Children = fk : L.Add(fil)
            ' 【提取】菜单名括号=右键所在列
            Dim ext As MenuDefItem = Def("提取（第" & selCol.ToString() & "列）", "")
            Dim ek As New List(Of MenuDefItem)()
            ' Each tag is "提取：N", with N sent to ExtractRows. Modes 5, 51, 6, 7 and 93 take a
            ' different argument layout there.
            ek.Add(Def("取标志前…", "提取：1"))
            ek.Add(Def("取标志前·带标志…", "提取：11"))
            ek.Add(Def("取尾标前…", "提取：12"))
            ek.Add(Def("取尾标前·带标志…", "提取：13"))
            ek.Add(Def("取标志后…", "提取：2"))
            ek.Add(Def("取标志后·带标志…", "提取：21"))
            ek.Add(Def("取尾标后…", "提取：22"))
            ek.Add(Def("取尾标后·带标志…", "提取：23"))
            ek.Add(Def("消首尾取标志前…", "提取：3"))
            ek.Add(Def("消首尾取标志后…", "提取：4"))
            ek.Add(SepDef())
            ek.Add(Def("取字符数前…", "提取：5"))
            ek.Add(Def("字符数切片…（如 2,5）", "提取：51"))
            ek.Add(Def("取字符数后…", "提取：6"))
            ek.Add(Def("前后各去字符数…", "提取：7"))
            ek.Add(SepDef())
            ek.Add(Def("取正则标志·全量…", "提取：8"))
            ek.Add(Def("取首项正则…", "提取：80"))
            ek.Add(Def("取正则前…", "提取：81"))
            ek.Add(Def("取正则前·带本身…", "提取：82"))
            ek.Add(Def("取正则后…", "提取：83"))
            ek.Add(Def("取正则后·带本身…", "提取：84"))
            ek.Add(SepDef())
            ek.Add(Def("添加标志在首…", "提取：90"))
            ek.Add(Def("添加标志在尾…", "提取：91"))
            ek.Add(Def("取标志本身…", "提取：92"))
            ek.Add(Def("函数表达式…（@@=当前行）", "提取：93"))
            ek.Add(SepDef())
            ek.Add(Def("提取_撤销还原", "提取_撤销还原"))
            ext.Children = ek : L.Add(ext)
            ' 【分类汇总】结构+语法提示（汇总项未写=全部数值列）
            Dim grp As MenuDefItem = Def("分类汇总", "")
            Dim gk As New List(Of MenuDefItem)()
            gk.Add(HintDef("用法：分类字段:汇总方式:汇总项"))
            gk.Add(HintDef("列写列号（如 1,3）或标题名（如 经营单位），可混合"))
            gk.Add(HintDef("方式：求和 / 计数 / 平均 / 最大 / 最小（可省=求和）"))
            gk.Add(HintDef("汇总项可省略 = 全部数值列"))
            gk.Add(Def("分类汇总…（弹窗输入）", "分类汇总"))
            gk.Add(Def("视图2（只看小计/总计行）", "汇总视图2"))
            gk.Add(Def("视图3（明细+小计+总计全显）", "汇总视图3"))
            gk.Add(Def("撤销分类汇总（恢复原数据）", "撤销分类汇总"))
            grp.Children = gk : L.Add(grp)
            L.Add(SepDef())
            ' 【排序+反转+去重】
            L.Add(New MenuDefItem With {.Caption = "提示：点击列头可单列快排；多列综合排序用【多列排序】", .Tag = "", .Enabled = False})
            L.Add(Def("排序_按文本（右键所在列）", "排序_按文本"))
            L.Add(Def("排序_按数字（右键所在列）", "排序_按数字"))
            L.Add(Def("多列排序…（列:类型:方向，逗号分多列）", "多列排序"))
            L.Add(Def("反转（Ctrl+R）", "反转"))
            L.Add(Def("去重（右键所在列）", "去重"))
            L.Add(Def("转置（行列互换）", "转置"))
            L.Add(SepDef())
            ' 【选择】组
            L.Add(Def("全选（Ctrl+A）", "全选"))
            L.Add(Def("反转选中", "反转选中"))
            L.Add(Def("点击项相同值选择", "点击项相同值选择"))
            L.Add(Def("选中所有重复项", "选中所有重复项"))
            L.Add(SepDef())
            ' 【移动】组
            L.Add(New MenuDefItem With {.Caption = "提示：Ctrl+F 模糊查找 / Ctrl+Shift+F 精确查找", .Tag = "", .Enabled = False})
            L.Add(Def("跳转至首行", "跳转至首行"))
            L.Add(Def("跳转至尾行", "跳转至尾行"))
            If MoveOpsGrouped Then
                Dim mv As New MenuDefItem With {.Caption = "移动选择项", .Tag = "", .Enabled = True}
                mv.Children = New List(Of MenuDefItem) From {Def("移动至首行", "移动至首行"), Def("移动至尾行", "移动至尾行"), Def("选中项上移", "选中项上移"), Def("选中项下移", "选中项下移"), Def("选中项集中", "选中项集中")}
                L.Add(mv)
            Else
                L.Add(Def("移动至首行", "移动至首行"))
                L.Add(Def("移动至尾行", "移动至尾行"))
                L.Add(Def("选中项上移", "选中项上移"))
                L.Add(Def("选中项下移", "选中项下移"))
                L.Add(Def("选中项集中", "选中项集中"))
            End If
            L.Add(SepDef())
            L.Add(Def("删除选中行（Delete）", "删除选中行"))
            L.Add(Def("清空列表", "清空列表"))
            Return L
        End Function

        ''' <summary>多列菜单分级预览文本(复用定义,不弹菜单)</summary>
        Private Function LvMenuPreview(ad As LvAdapter) As String
            ' The live stats text is used as the first caption, and the right-click column shows
            ' in the Filter and Extract captions.
            Dim defs As List(Of MenuDefItem) = BuildLvMenuDef(ad.StatsText(), ad.DefaultCol)
            Dim sb As New StringBuilder()
            AppendDefs(sb, defs, "")
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Each nesting level adds four spaces. Disabled entries get a "（灰字）" suffix so hints can
        ''' be told apart from actions.
        ''' </summary>
        Private Shared Sub AppendDefs(sb As StringBuilder, defs As List(Of MenuDefItem), indent As String)
            For i As Integer = 0 To defs.Count - 1
                Dim d As MenuDefItem = defs(i)
                If d.Caption = "" Then
                    sb.AppendLine(indent & "----")
                Else
                    ' Separators inside submenus print as an indented "----".
                    sb.AppendLine(indent & d.Caption & "【" & d.Tag & "】" & If(d.Enabled, "", "（灰字）"))
                    If d.Children IsNot Nothing Then AppendDefs(sb, d.Children, indent & "    ")
                End If
            Next
        End Sub

        ''' <summary>由菜单定义构建 ContextMenuStrip（含业务组/统计锚点，挂 Opening 刷新统计）</summary>
        Private Function BuildLvMenu(ad As LvAdapter) As ContextMenuStrip
            Dim ctx As New ContextMenuStrip()
            ctx.Tag = ad
            ' Cleared before the build, so a strip without a "统计" item never refreshes a stale
            ' item from an earlier strip.
            ad.StatsItem = Nothing
            Dim defs As List(Of MenuDefItem) = BuildLvMenuDef(ad.StatsText(), ad.DefaultCol)
            For i As Integer = 0 To defs.Count - 1
                Dim d As MenuDefItem = defs(i)
                If d.Caption = "" Then
                    ctx.Items.Add(New ToolStripSeparator())
                    Continue For
                End If
                Dim it As New ToolStripMenuItem(d.Caption)
                it.Tag = d.Tag : it.Enabled = d.Enabled
                If d.Children Is Nothing Then AddHandler it.Click, AddressOf OnMenuItemClick
                ctx.Items.Add(it)
                ' Only the top level is checked, which is where BuildLvMenuDef places the stats
                ' item.
                If d.Tag = "统计" Then ad.StatsItem = it
                If d.Children IsNot Nothing Then FillChildItems(it.DropDown, d.Children)
            Next
            ' Refreshes the stats caption every time this strip opens, because the selection and
            ' scroll position can change after the build.
            AddHandler ctx.Opening, AddressOf ad.OnMenuOpening
            Return ctx
        End Function

        ''' <summary>递归填充子菜单项（叶子项挂 OnMenuItemClick）</summary>
        Private Sub FillChildItems(parent As ToolStripDropDown, defs As List(Of MenuDefItem))
            ' Mirrors the top-level loop of the builders, so submenus keep separators, disabled
            ' hints and nested children.
            For i As Integer = 0 To defs.Count - 1
                Dim d As MenuDefItem = defs(i)
                If d.Caption = "" Then
                    parent.Items.Add(New ToolStripSeparator())
                    Continue For
                End If
                Dim it As New ToolStripMenuItem(d.Caption)
                it.Tag = d.Tag : it.Enabled = d.Enabled
                If d.Children Is Nothing Then AddHandler it.Click, AddressOf OnMenuItemClick
                parent.Items.Add(it)
                If d.Children IsNot Nothing Then FillChildItems(it.DropDown, d.Children)
            Next
        End Sub

        Private Function RunLvOp(opTag As String, ad As LvAdapter, showUI As Boolean) As String
            ' Normalizes again, because menu clicks pass the raw full-width tags directly.
            Dim ot = NormTagText(opTag)
            If ot.StartsWith("biz:", StringComparison.Ordinal) Then
                If BizHandler Is Nothing Then Return "业务菜单项未注册回调: " & ot
                ' The remainder after "biz:" goes to the handler together with the ListView
                ' itself, not the row list.
                Dim bt = ot.Substring(4)
                Dim bv As Object = ad.View
                Try
                    Return BizHandler(bt, bv)
                Catch ex As Exception
                    Return "业务回调异常: " & ex.Message
                End Try
            End If
            '【tag:参数】拆分键与参数(筛选/提取/分类汇总的模式/条件均经此解析)
            Dim key As String = ot, arg As String = ""
            ' Only the first colon splits the tag, and only when it is after position 0. For
            ' example, "筛选:2:abc" gives key "筛选" and arg "2:abc", which FilterRows splits again
            ' into mode 2 and condition "abc".
            Dim ci As Integer = ot.IndexOf(":"c)
            If ci > 0 Then key = ot.Substring(0, ci) : arg = ot.Substring(ci + 1)
            Select Case key
                Case "统计" : Return ad.StatsText()
                Case "复制选中行" : Return ad.CopySelected()
                Case "复制全部行" : Return ad.CopyAll()
                Case "粘贴至选中行" : Return ad.Paste()
                Case "全选" : Return ad.SelectAll()
                Case "反转选中" : Return ad.InvertSelection()
                Case "分类汇总" : Return ad.GroupBy(arg, showUI)
                Case "汇总视图2" : Return ad.GroupView(2)
                Case "汇总视图3" : Return ad.GroupView(3)
                Case "撤销分类汇总" : Return ad.GroupUndo()
                Case "点击项相同值选择" : Return ad.SelectSameValue()
                Case "选中所有重复项" : Return ad.SelectDuplicates()
                ' ColIndex turns the argument into a 0-based column. An empty or invalid argument
                ' uses the right-clicked column.
                Case "排序_按文本" : Return ad.SortRows(ad.ColIndex(arg), False)
                Case "排序_按数字" : Return ad.SortRows(ad.ColIndex(arg), True)
                Case "反转" : Return ad.ReverseRows()
                Case "多列排序" : Return ad.SortRowsMulti(arg, showUI)
                Case "查找" : Return ad.FindRows(arg, showUI, False) '模糊匹配
                Case "精确查找" : Return ad.FindRows(arg, showUI, True) '精确匹配
                Case "去重" : Return ad.Dedupe()
                ' No argument keeps -1, so Transpose asks with a dialog. "1" means a header row. A
                ' non-number leaves 0 after the failed TryParse, which means no header and no
                ' dialog.
                Case "转置"
                    Dim thm As Integer = -1
                    If arg <> "" Then Integer.TryParse(arg, thm)
                    Return ad.Transpose(thm)
                Case "筛选" : Return ad.FilterRows(arg, showUI)
                Case "筛选_撤销还原" : Return ad.FilterUndo()
                Case "提取" : Return ad.ExtractRows(arg, showUI)
                Case "提取_撤销还原" : Return ad.ExtractUndo()
                Case "复制选中列" : Return ad.CopySelectedCol()
                Case "复制整列" : Return ad.CopyWholeCol()
                Case "复制选中格" : Return ad.CopySelectedCell()
                Case "跳转至首行" : Return ad.JumpRow(True)
                Case "跳转至尾行" : Return ad.JumpRow(False)
                Case "移动至首行" : Return ad.MoveBlock(True)
                Case "移动至尾行" : Return ad.MoveBlock(False)
                Case "选中项上移" : Return ad.ShiftRows(-1)
                Case "选中项下移" : Return ad.ShiftRows(1)
                Case "选中项集中" : Return ad.GatherRows()
                Case "删除选中行" : Return ad.DeleteSelected()
                Case "清空列表" : Return ad.ClearAll()
                Case Else : Return "未知功能: " & ot
            End Select
        End Function

        ''' <summary>单列列表框适配器（ListBox / CheckedListBox 统一取值、选中与重建）</summary>
        Private Class ListAdapter
            ''' <summary>
            ''' This is the only handle to the control; all reads and rebuilds go through it.
            ''' </summary>
            Private ReadOnly _list As ListBox
            Private ReadOnly _checked As Boolean
            Public Sub New(list As ListBox)
                _list = list
                ' CheckedListBox derives from ListBox. When this flag is set, check marks stand in
                ' for selection throughout the adapter.
                _checked = TypeOf list Is CheckedListBox
            End Sub
            Public ReadOnly Property Control As ListBox
                Get
                    Return _list
                End Get
            End Property
            Public ReadOnly Property IsCheckedListBox As Boolean
                Get
                    Return _checked
                End Get
            End Property
            Public ReadOnly Property IsMultiSelect As Boolean
                Get
                    ' Checks are independent of SelectionMode, so a CheckedListBox always counts
                    ' as multi-select.
                    If _checked Then Return True
                    Return _list.SelectionMode <> SelectionMode.One
                End Get
            End Property
            Public ReadOnly Property CurrentIndex As Integer
                Get
                    ' Returns -1 when no row is selected. OpPaste and OpSelectSameValue depend on
                    ' that value.
                    Return _list.SelectedIndex
                End Get
            End Property
            ''' <summary>
            ''' Each item is turned into its ToString text. A Nothing item becomes "".
            ''' </summary>
            Public Function GetItems() As List(Of String)
                Dim items As New List(Of String)()
                For i As Integer = 0 To _list.Items.Count - 1
                    items.Add(ItemText(_list.Items(i)))
                Next
                Return items
            End Function
            ''' <summary>选中下标（CheckedListBox 以勾选为准）</summary>
            Public Function GetSelectedIndices() As List(Of Integer)
                Dim idx As New List(Of Integer)()
                If _checked Then
                    Dim clb = DirectCast(_list, CheckedListBox)
                    For i As Integer = 0 To clb.Items.Count - 1
                        If clb.GetItemChecked(i) Then idx.Add(i)
                    Next
                Else
                    ' Plain ListBox: the control's selected indices are used as reported.
                    For Each i As Integer In _list.SelectedIndices
                        idx.Add(i)
                    Next
                End If
                Return idx
            End Function
            Public Function GetSelectedTexts() As List(Of String)
                Dim idx = GetSelectedIndices()
                Dim items = GetItems()
                Dim texts As New List(Of String)()
                For Each i As Integer In idx
                    If i >= 0 AndAlso i < items.Count Then texts.Add(items(i))
                Next
                Return texts
            End Function
            Public Sub ToggleSelectedAt(index As Integer)
                If _checked Then
                    Dim clb = DirectCast(_list, CheckedListBox)
                    ' Flips only the row at the given index. The caller has already ensured it is
                    ' at least 0.
                    clb.SetItemChecked(index, Not clb.GetItemChecked(index))
                ElseIf _list.SelectionMode = SelectionMode.One Then
                    ' In single-select mode, toggling the selected row clears the selection and
                    ' toggling another row moves it.
                    If _list.SelectedIndex = index Then
                        _list.ClearSelected()
                    Else
                        _list.SelectedIndex = index
                    End If
                Else
                    _list.SetSelected(index, Not _list.GetSelected(index))
                End If
            End Sub
            Public Sub InvertAll()
                If _checked Then
                    Dim clb = DirectCast(_list, CheckedListBox)
                    ' States are read first: Mono's CheckedListBox checks equal items together.
                    Dim was As List(Of Boolean) = Enumerable.Range(0, clb.Items.Count).Select(Function(k) clb.GetItemChecked(k)).ToList()
                    For i As Integer = 0 To clb.Items.Count - 1
                        clb.SetItemChecked(i, Not was(i))
                    Next
                Else
                    ' Each row is flipped in place. This branch runs only in a multi-select mode,
                    ' because OpInvertAll blocks single-select.
                    For i As Integer = 0 To _list.Items.Count - 1
                        _list.SetSelected(i, Not _list.GetSelected(i))
                    Next
                End If
            End Sub
            Public Sub SetAllSelected(on_ As Boolean)
                If _checked Then
                    Dim clb = DirectCast(_list, CheckedListBox)
                    For i As Integer = 0 To clb.Items.Count - 1
                        clb.SetItemChecked(i, on_)
                    Next
                Else
                    For i As Integer = 0 To _list.Items.Count - 1
                        _list.SetSelected(i, on_)
                    Next
                End If
            End Sub
            Public Sub SetAllChecked(on_ As Boolean)
                ' Delegates to SetAllSelected, whose CheckedListBox branch sets check marks, so
                ' both names behave the same.
                SetAllSelected(on_)
            End Sub
            Public Sub SelectByText(text As String)
                ' Existing checks are kept and matching rows are added; only the plain ListBox
                ' branch clears first.
                If _checked Then
                    Dim clb = DirectCast(_list, CheckedListBox)
                    For i As Integer = 0 To clb.Items.Count - 1
                        If String.Equals(ItemText(clb.Items(i)), text, StringComparison.Ordinal) Then clb.SetItemChecked(i, True)
                    Next
                Else
                    _list.ClearSelected()
                    For i As Integer = 0 To _list.Items.Count - 1
                        If String.Equals(ItemText(_list.Items(i)), text, StringComparison.Ordinal) Then _list.SetSelected(i, True)
                    Next
                End If
            End Sub
            Public Sub SelectWhereDuplicate(counts As Dictionary(Of String, Integer))
                If _checked Then
                    Dim clb = DirectCast(_list, CheckedListBox)
                    For i As Integer = 0 To clb.Items.Count - 1
                        Dim s = ItemText(clb.Items(i))
                        ' The dictionary comes from OpSelectDuplicates. Only texts seen more than
                        ' once are checked.
                        If counts.ContainsKey(s) AndAlso counts(s) > 1 Then clb.SetItemChecked(i, True)
                    Next
                Else
                    _list.ClearSelected()
                    For i As Integer = 0 To _list.Items.Count - 1
                        Dim s = ItemText(_list.Items(i))
                        If counts.ContainsKey(s) AndAlso counts(s) > 1 Then _list.SetSelected(i, True)
                    Next
                End If
            End Sub
            Public Sub ToggleMultiMode()
                ' A CheckedListBox keeps its mode; OpToggleMulti reports that before this is
                ' reached.
                If _checked Then Return
                If _list.SelectionMode = SelectionMode.One Then
                    _list.SelectionMode = SelectionMode.MultiExtended
                Else
                    _list.SelectionMode = SelectionMode.One
                End If
            End Sub
            ''' <summary>按新顺序重建列表项，并按文本恢复选中</summary>
            Public Sub Rebuild(items As List(Of String), selectTexts As List(Of String))
                ' BeginUpdate suspends repainting while every item is re-added. The Finally block
                ' guarantees EndUpdate even if adding fails.
                _list.BeginUpdate()
                Try
                    ' Items come back as plain strings, so any non-string objects in the list are
                    ' replaced by their text.
                    _list.Items.Clear()
                    For i As Integer = 0 To items.Count - 1
                        _list.Items.Add(items(i))
                    Next
                Finally
                    _list.EndUpdate()
                End Try
                ' Nothing or an empty list clears the selection, or the checks on a
                ' CheckedListBox.
                If selectTexts IsNot Nothing AndAlso selectTexts.Count > 0 Then
                    SetSelectedByTexts(selectTexts)
                Else
                    ClearSelected()
                End If
            End Sub
            Private Sub ClearSelected()
                If _checked Then
                    Dim clb = DirectCast(_list, CheckedListBox)
                    For i As Integer = 0 To clb.Items.Count - 1
                        If clb.GetItemChecked(i) Then clb.SetItemChecked(i, False)
                    Next
                Else
                    _list.ClearSelected()
                End If
            End Sub
            Private Sub SetSelectedByTexts(selectTexts As List(Of String))
                Dim wanted As New HashSet(Of String)()
                For Each s In selectTexts
                    wanted.Add(s)
                Next
                ' Every row whose text is wanted is checked and every other row unchecked, so
                ' stale checks disappear.
                If _checked Then
                    Dim clb = DirectCast(_list, CheckedListBox)
                    For i As Integer = 0 To clb.Items.Count - 1
                        clb.SetItemChecked(i, wanted.Contains(ItemText(clb.Items(i))))
                    Next
                ElseIf _list.SelectionMode = SelectionMode.One Then
                    ' In single-select mode only the first row with a wanted text is selected.
                    _list.ClearSelected()
                    For i As Integer = 0 To _list.Items.Count - 1
                        If wanted.Contains(ItemText(_list.Items(i))) Then
                            _list.SelectedIndex = i
                            Exit For
                        End If
                    Next
                Else
                    _list.ClearSelected()
                    For i As Integer = 0 To _list.Items.Count - 1
                        If wanted.Contains(ItemText(_list.Items(i))) Then _list.SetSelected(i, True)
                    Next
                End If
            End Sub
            Private Shared Function ItemText(obj As Object) As String
                ' Keeps Nothing items from throwing during text comparisons.
                If obj Is Nothing Then Return ""
                Return obj.ToString()
            End Function
        End Class

        ''' <summary>多列 ListView 适配器（数据源 List(Of String())，菜单操作直接改行集并同步显示）</summary>
        Private Class LvAdapter
            ''' <summary>
            ''' LVM_FIRST (0x1000) + 43 is the ListView message that sets item state. A wParam of -1
            ''' applies the state to every item at once.
            ''' </summary>
            Private Const LVM_SETITEMSTATE As Integer = &H1000 + 43
            Private Const LVIS_SELECTED As Integer = &H2
            ''' <summary>
            ''' Sequential layout matches the leading fields of the native item structure through
            ''' stateMask, which are the fields this message reads.
            ''' </summary>
            <StructLayout(LayoutKind.Sequential)>
            Private Structure LVITEM
                Public mask, iItem, iSubItem, state, stateMask As Integer
            End Structure
            ''' <summary>
            ''' Binding the structure ByRef passes its address as lParam, as the message expects.
            ''' </summary>
            <DllImport("user32.dll", EntryPoint:="SendMessageW")>
            Private Shared Function LvmSetItemState(hWnd As IntPtr, msg As Integer, wParam As Integer, ByRef lvi As LVITEM) As IntPtr
            End Function
            Private ReadOnly _lv As ListView
            ''' <summary>
            ''' Bound by reference. ReplaceRows and the in-place sorts keep this same list object,
            ''' so callers holding it see every change.
            ''' </summary>
            Private _rows As List(Of String())
            Private _filterBackup As List(Of String()) = Nothing  ' 筛选前快照（供撤销还原）
            Private _extractBackup As List(Of String()) = Nothing ' 提取前快照（供撤销还原）
            ''' <summary>
            ''' Set by BuildLvMenu to the stats menu item; OnMenuOpening rewrites its caption.
            ''' </summary>
            Public StatsItem As ToolStripMenuItem
            Public DefaultCol As Integer = 1, DefaultRow As Integer = -1 ' [菜单取值] 右键定位列(1基)/行; 默认第1列/未定位
            Private _sortCol As Integer = -1, _sortAsc As Boolean = True ' 单列排序状态
            Private _groupBackup As List(Of String()) = Nothing, _viewFull As List(Of String()) = Nothing ' 分类汇总备份/视图3全量
            Public Sub New(lv As ListView)
                _lv = lv
                ' The handler is always attached, but the event is raised only while the ListView
                ' is in VirtualMode.
                AddHandler _lv.RetrieveVirtualItem, AddressOf OnRetrieveVirtualItem
            End Sub
            Public ReadOnly Property Rows As List(Of String())
                Get
                    Return _rows
                End Get
            End Property
            Public ReadOnly Property View As ListView
                Get
                    Return _lv
                End Get
            End Property
            ''' <summary>绑定数据: 将行集合挂到此控件并对齐显示(引用不变则早退)</summary>
            Public Sub BindRows(data As List(Of String()))
                ' Rebinding the same list does nothing, including no display refresh; call
                ' SyncCount when that list's contents change.
                If _rows Is data Then Return
                _rows = data
                SyncCount(True)
            End Sub
            ''' <summary>虚拟模式显示回调：从 Rows 取数</summary>
            Private Sub OnRetrieveVirtualItem(sender As Object, e As RetrieveVirtualItemEventArgs)
                Try
                    ' Out-of-range requests and errors still get a blank item, so e.Item is never
                    ' left unset.
                    If _rows IsNot Nothing AndAlso e.ItemIndex >= 0 AndAlso e.ItemIndex < _rows.Count Then
                        Dim r = _rows(e.ItemIndex)
                        Dim cols As Integer = 1
                        ' 至少按控件已建列数填充,防某行列比标题少时单元格缺失
                        Try
                            If _lv.Columns.Count > cols Then cols = _lv.Columns.Count
                        Catch
                        End Try
                        ' A Nothing row, or a Nothing first cell, shows as an empty first column.
                        Dim row = If(r IsNot Nothing AndAlso r.Length > 0 AndAlso r(0) IsNot Nothing, r(0), "")
                        Dim li As New ListViewItem(row)
                        Dim nRow As Integer = If(r Is Nothing, 0, r.Length)
                        ' Each row is padded to at least the column count and widened to its own
                        ' length, so short rows show blank cells.
                        If nRow > cols Then cols = nRow
                        For j As Integer = 1 To cols - 1
                            Dim cs = If(r IsNot Nothing AndAlso j < r.Length AndAlso r(j) IsNot Nothing, r(j), "")
                            li.SubItems.Add(cs)
                        Next
                        e.Item = li
                    Else
                        ' An index outside _rows (for example, while the list size is being
                        ' updated) yields a blank row.
                        e.Item = New ListViewItem("")
                    End If
                Catch
                    e.Item = New ListViewItem("")
                End Try
            End Sub
            ''' <summary>同步显示：虚拟模式对齐数量；普通模式逐行重填；forceReset=True 时先清零再置</summary>
            Public Sub SyncCount(forceReset As Boolean)
                If _rows Is Nothing Then Return
                If _lv.VirtualMode Then
                    ' Setting the size to 0 and back forces the control to drop cached items,
                    ' which matters after a reorder that keeps the count unchanged.
                    If forceReset OrElse _lv.VirtualListSize <> _rows.Count Then
                        _lv.BeginUpdate()
                        _lv.VirtualListSize = 0
                        _lv.VirtualListSize = _rows.Count
                        _lv.EndUpdate()
                    End If
                    _lv.Invalidate()
                Else
                    ' 普通模式：逐行填入 Items
                    _lv.BeginUpdate()
                    Try
                        ' Non-virtual mode rebuilds every ListViewItem from _rows, so each
                        ' operation costs time proportional to the row count.
                        _lv.Items.Clear()
                        For i As Integer = 0 To _rows.Count - 1
                            Dim cs As String() = _rows(i)
                            Dim li As ListViewItem
                            If cs Is Nothing OrElse cs.Length = 0 Then
                                li = New ListViewItem("")
                            Else
                                li = New ListViewItem(cs(0))
                                For j As Integer = 1 To cs.Length - 1
                                    li.SubItems.Add(cs(j))
                                Next
                            End If
                            _lv.Items.Add(li)
                        Next
                    Finally
                        _lv.EndUpdate()
                    End Try
                End If
                ' Runs after every sync, so the column count tracks the widest data row after
                ' filters, transposes and summaries.
                EnsureColumns()
            End Sub
            ''' <summary>列不足按数据补空列，列多于数据则移除多余列</summary>
            Private Sub EnsureColumns()
                ' No rows, or only empty rows, leave the existing columns untouched.
                Dim maxCol As Integer = MaxCols()
                If maxCol = 0 Then Return
                If _rows.Count = 0 AndAlso _lv.Columns.Count = 0 Then
                    _lv.Columns.Add("第1列", 80)
                Else
                    ' Missing columns get generated headers "第N列" with width 80. Columns beyond
                    ' the widest row are removed from the right.
                    If _lv.Columns.Count < maxCol Then
                        For c As Integer = _lv.Columns.Count To maxCol - 1
                            _lv.Columns.Add("第" & (c + 1).ToString() & "列", 80)
                        Next
                    ElseIf _lv.Columns.Count > maxCol Then
                        While _lv.Columns.Count > maxCol
                            _lv.Columns.RemoveAt(_lv.Columns.Count - 1)
                        End While
                    End If
                End If
            End Sub
            ''' <summary>数据最大列数</summary>
            Public Function MaxCols() As Integer
                ' Nothing rows are skipped. The value is the longest row, not the row count.
                If _rows Is Nothing Then Return 0
                Dim m As Integer = 0
                For Each r In _rows
                    If r IsNot Nothing AndAlso r.Length > m Then m = r.Length
                Next
                Return m
            End Function
            Public Function StatsText() As String
                ' Total rows, the widest row, the selected count and the first visible row are
                ' combined into one caption.
                Dim total As Integer = If(_rows Is Nothing, 0, _rows.Count)
                Dim sel0 As Integer = SafeSelCount()
                Dim top0 As Integer = 0
                Try
                    Dim ti = _lv.TopItem
                    If ti IsNot Nothing Then top0 = ti.Index
                    If top0 < 0 Then top0 = 0
                    ' The top index is clamped into 0..total-1, so an empty list still reports row
                    ' 1.
                    If top0 > total - 1 Then top0 = Math.Max(0, total - 1)
                Catch
                    top0 = 0
                End Try
                Return "统计（共 " & total.ToString() & " 行 × " & MaxCols().ToString() & " 列，选中 " & sel0.ToString() & " 行，已滚动至第 " & (top0 + 1).ToString() & " 行）"
            End Function
            ''' <summary>菜单弹出时刷新统计锚点</summary>
            Public Sub OnMenuOpening(sender As Object, e As System.ComponentModel.CancelEventArgs)
                ' Reads fresh counts each time the menu opens, because the caption set at build
                ' time goes stale.
                If StatsItem IsNot Nothing Then StatsItem.Text = StatsText()
            End Sub
            ''' <summary>选中行下标升序</summary>
            Public Function SelectedAsc() As List(Of Integer)
                Dim idx As New List(Of Integer)()
                If _rows Is Nothing Then Return idx
                ' Errors while reading the selection give an empty or partial list instead of
                ' failing the operation.
                Try
                    For Each i As Integer In _lv.SelectedIndices
                        idx.Add(i)
                    Next
                Catch
                End Try
                ' Sorting lets callers treat idx(0) as the first selected row and remove from the
                ' end without shifting indexes.
                idx.Sort()
                Return idx
            End Function
            Private Function SafeSelCount() As Integer
                ' Derived from SelectedAsc, so it reports 0 rather than throwing when the
                ' selection cannot be read.
                Return SelectedAsc().Count
            End Function
            Private Sub SetRowSelected(i As Integer, on_ As Boolean)
                Try
                    ' Without a window handle no message can be sent, so the call is a no-op.
                    If Not _lv.IsHandleCreated Then Return
                    Dim lvi As New LVITEM
                    lvi.iItem = i
                    lvi.state = If(on_, LVIS_SELECTED, 0)
                    lvi.stateMask = LVIS_SELECTED
                    ' iItem also goes in wParam, which names the row whose state changes. Only the
                    ' selected bit is touched, because stateMask names only it.
                    LvmSetItemState(_lv.Handle, LVM_SETITEMSTATE, i, lvi)
                Catch e As Exception
                    ' No user32 here (Mono on Linux): the managed selection list serves instead.
                    Try
                        If on_ Then _lv.SelectedIndices.Add(i) Else _lv.SelectedIndices.Remove(i)
                    Catch
                    End Try
                End Try
            End Sub
            Public Function SelectAll() As String
                ' An empty list returns early so the native call is never made with nothing to
                ' select.
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                Try
                    If _lv.IsHandleCreated Then
                        Dim lvi As New LVITEM
                        lvi.state = LVIS_SELECTED
                        lvi.stateMask = LVIS_SELECTED
                        ' One message with index -1 selects every row.
                        LvmSetItemState(_lv.Handle, LVM_SETITEMSTATE, -1, lvi)
                    End If
                Catch
                End Try
                ' If the bulk call did not take effect, each row is selected individually through
                ' SetRowSelected and its fallback.
                If SafeSelCount() <> _rows.Count AndAlso _lv.IsHandleCreated Then
                    For i As Integer = 0 To _rows.Count - 1
                        SetRowSelected(i, True)
                    Next
                End If
                Return "已全选 " & _rows.Count.ToString() & " 行（实际选中 " & SafeSelCount().ToString() & " 行）"
            End Function
            Public Sub ClearSelection()
                Try
                    If _lv.IsHandleCreated Then
                        Dim lvi As New LVITEM
                        lvi.state = 0
                        ' A state of 0 under the selected mask deselects every row in one message.
                        lvi.stateMask = LVIS_SELECTED
                        LvmSetItemState(_lv.Handle, LVM_SETITEMSTATE, -1, lvi)
                    End If
                Catch
                End Try
                ' The indices are copied into a list first, because deselecting inside the loop
                ' would change the collection being enumerated.
                If SafeSelCount() > 0 AndAlso _lv.IsHandleCreated Then
                    Dim cleared As New List(Of Integer)()
                    For Each i As Integer In _lv.SelectedIndices
                        cleared.Add(i)
                    Next
                    For Each i As Integer In cleared
                        SetRowSelected(i, False)
                    Next
                End If
            End Sub
            Public Function InvertSelection() As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                ' Row selection goes through the window handle, so without a created window
                ' nothing can change.
                If Not _lv.IsHandleCreated Then Return "控件句柄未创建（真窗体环境执行）"
                ' The current selection is taken first; each row is then set to the opposite of
                ' its old state.
                Dim selSet As New HashSet(Of Integer)(SelectedAsc())
                For i As Integer = 0 To _rows.Count - 1
                    SetRowSelected(i, Not selSet.Contains(i))
                Next
                Return "已反转选中（当前选中 " & SafeSelCount().ToString() & " 行）"
            End Function
            Private Sub SelectByRefs(selRows As List(Of String()))
                ' Selection is restored by row array identity, not content, so duplicate rows are
                ' told apart correctly after a reorder.
                For i As Integer = 0 To _rows.Count - 1
                    ' List.Contains on arrays compares references, so the whole restore takes rows
                    ' × selected comparisons.
                    SetRowSelected(i, selRows.Contains(_rows(i)))
                Next
            End Sub
            Public Function SelectSameValue() As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                If Not _lv.IsHandleCreated Then Return "控件句柄未创建（真窗体环境执行）"
                ' The right-clicked row is used when valid. Otherwise the first selected row is
                ' used, which covers calls from the "op" mode.
                Dim si As Integer = DefaultRow ' [菜单取值] 右键所在行; 无则取选中行的首行
                If si < 0 OrElse si >= _rows.Count Then
                    Dim idxs = SelectedAsc()
                    If idxs.Count = 0 Then Return "请先左键选中一行，或直接在目标行上右键"
                    si = idxs(0)
                End If
                ' The column is 1-based here; ColAt below takes col - 1.
                Dim col As Integer = DefaultCol : If col < 1 Then col = 1   ' [菜单取值] 右键所在列(整格精确相同)
                ' A missing or Nothing cell reads as "", so rows shorter than the column match
                ' each other as empty.
                Dim val As String = ColAt(_rows(si), col - 1)
                Dim cnt As Integer = 0
                For i As Integer = 0 To _rows.Count - 1
                    ' The comparison is ordinal and case-sensitive. Rows that do not match are
                    ' deselected at the same time.
                    Dim hit As Boolean = (ColAt(_rows(i), col - 1) = val)
                    SetRowSelected(i, hit)
                    If hit Then cnt += 1
                Next
                Return "第" & col.ToString() & "列同值选中 " & cnt.ToString() & " 行（" & If(val = "", "空", val) & "）"
            End Function
            Public Function SelectDuplicates() As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                If Not _lv.IsHandleCreated Then Return "控件句柄未创建（真窗体环境执行）"
                Dim col As Integer = DefaultCol : If col < 1 Then col = 1   ' 右键所在列:按该列整格精确判重
                ' Counts cover every row, so the second loop can look up each row's own value
                ' directly.
                Dim counts As New Dictionary(Of String, Integer)()
                For Each rr In _rows
                    Dim cv As String = ColAt(rr, col - 1)
                    If counts.ContainsKey(cv) Then counts(cv) += 1 Else counts(cv) = 1
                Next
                Dim session As Integer = 0
                For i As Integer = 0 To _rows.Count - 1
                    ' A value appearing two or more times selects every one of its rows, the first
                    ' included.
                    Dim dup As Boolean = (counts(ColAt(_rows(i), col - 1)) >= 2)
                    SetRowSelected(i, dup)
                    If dup Then session += 1
                Next
                Return "重复项选中 " & session.ToString() & " 行"
            End Function
            ''' <summary>MatchTexts 命中标志归为布尔数组；类型或长度不符返回 False</summary>
            Private Shared Function FlagsToBoolArray(flags As Object, expected As Integer, ByRef bools As Boolean()) As Boolean
                bools = Nothing
                ' Returns False for anything not convertible, and callers then abandon the filter.
                If flags Is Nothing Then Return False
                ' No rows expected means an empty array counts as success.
                If expected <= 0 Then
                    bools = New Boolean(-1) {}
                    Return True
                End If
                ' A single Boolean result applies to every row.
                If TypeOf flags Is Boolean Then
                    bools = New Boolean(expected - 1) {}
                    Dim fv As Boolean = CBool(flags)
                    For k = 0 To expected - 1
                        bools(k) = fv
                    Next
                    Return True
                End If
                ' A one-dimensional array with exactly one entry per row is required; any other
                ' rank or length is rejected.
                Dim arr As Array = TryCast(flags, Array)
                If arr Is Nothing OrElse arr.Rank <> 1 OrElse arr.Length <> expected Then Return False ' 长度+秩 1
                bools = New Boolean(expected - 1) {}
                ' Reading from the actual lower bound also accepts COM-style arrays based at 1.
                Dim low As Integer = arr.GetLowerBound(0)
                For k = 0 To expected - 1
                    Dim ev As Object = arr.GetValue(low + k)
                    If ev Is Nothing Then
                        bools(k) = False
                    ElseIf TypeOf ev Is Boolean Then
                        bools(k) = CBool(ev)
                    Else
                        ' Elements may be Nothing (treated as False), Booleans, or text that
                        ' parses as "True" or "False". Anything else rejects the whole result.
                        If Not Boolean.TryParse(ev.ToString(), bools(k)) Then Return False ' 不可转布尔
                    End If
                Next
                Return True
            End Function
            Private Shared Function RowKey(r As String()) As String
                If r Is Nothing Then Return ""
                Return String.Join(vbTab, r)
            End Function
            ''' <summary>安全取指定列(0 基)，列不存在或空引用返空串</summary>
            Private Shared Function ColAt(r As String(), ci As Integer) As String
                ' A Nothing row or an out-of-range column yields "". Comparisons and parsing rely
                ' on this so they never throw.
                If r Is Nothing Then Return ""
                If ci < 0 OrElse ci >= r.Length Then Return ""
                Return If(r(ci) Is Nothing, "", r(ci))
            End Function
            ''' <summary>列号解析(返回 0 基)；省略或无效输入均回退默认列(右键所在列)</summary>
            Public Function ColIndex(spec As String) As Integer
                ' For example, with 5 columns, "3" gives 2, while "9", "0" or "x" fall back to
                ' DefaultCol - 1.
                Dim d As Integer = DefaultCol - 1 : If d < 0 Then d = 0
                If String.IsNullOrEmpty(spec) Then Return d
                Dim n As Integer
                If Integer.TryParse(spec.Trim(), n) AndAlso n >= 1 AndAlso n <= MaxCols() Then Return n - 1
                Return d
            End Function
            ''' <summary>复制选中行(制表符分列，可直贴 Excel/文本)</summary>
            Public Function CopySelected() As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                ' Ascending indices keep the copied rows in their on-screen order.
                Dim idx = SelectedAsc()
                If idx.Count = 0 Then Return "未选中任何行"
                Dim sb As New System.Text.StringBuilder()
                For k = 0 To idx.Count - 1
                    ' Cells are joined with tabs and each row ends with a newline, which
                    ' spreadsheets paste as a grid. Nothing cells become empty.
                    sb.AppendLine(String.Join(vbTab, _rows(idx(k))))
                Next
                Try
                    ' A single attempt with no retry, unlike the ListBox path's SendClipboard; a
                    ' failure is reported as text.
                    Clipboard.SetText(sb.ToString())
                Catch ex As Exception
                    Return "剪贴板写入失败: " & ex.Message
                End Try
                Return "已复制 " & idx.Count.ToString() & " 行（可直贴 Excel）"
            End Function
            Public Function CopyAll() As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                Dim sb As New System.Text.StringBuilder()
                For i As Integer = 0 To _rows.Count - 1
                    sb.AppendLine(String.Join(vbTab, _rows(i)))
                Next
                Try
                    Clipboard.SetText(sb.ToString())
                Catch ex As Exception
                    Return "剪贴板写入失败: " & ex.Message
                End Try
                Return "已复制全部 " & _rows.Count.ToString() & " 行"
            End Function
            ''' <summary>粘贴: 剪贴板以制表符分列转多列行, 插入选中行前(无选中插尾)</summary>
            Public Function Paste() As String
                Dim txt As String = ""
                Try
                    ' An exception while reading the clipboard means it is reported as
                    ' unavailable.
                    txt = Clipboard.GetText()
                Catch
                    Return "剪贴板不可用"
                End Try
                If String.IsNullOrEmpty(txt) Then Return "剪贴板无文本"
                Dim lines As New List(Of String())()
                ' CRLF is folded to LF so each line splits once. Each line is then split on tabs
                ' into cells.
                For Each ln In txt.Replace(vbCrLf, vbLf).Split(ControlChars.Lf)
                    ' Lines that are blank after trimming are skipped, so spacer lines from a
                    ' spreadsheet copy are not inserted.
                    If Not String.IsNullOrEmpty(ln.Trim()) Then lines.Add(ln.Split(ControlChars.Tab))
                Next
                If lines.Count = 0 Then Return "剪贴板无有效行"
                If _rows Is Nothing Then _rows = New List(Of String())()
                Dim selp = SelectedAsc()
                Dim insAt As Integer = _rows.Count
                ' The new rows go before the first selected row; with nothing selected they are
                ' appended.
                If selp.Count > 0 Then insAt = selp(0)
                ' The new order is built on a copy because ReplaceRows clears _rows before adding.
                Dim newRows As New List(Of String())(_rows)
                newRows.InsertRange(insAt, lines)
                ReplaceRows(newRows)
                SyncCount(True)
                Return "已粘贴 " & lines.Count.ToString() & " 行" & If(selp.Count > 0, "（插入至选中行前）", "（追加至尾部）")
            End Function
            ''' <summary>以 newRows 整体替换底层集合(就地 Clear+AddRange,保持 _rows 引用)</summary>
            Private Sub ReplaceRows(newRows As List(Of String()))
                ' Clearing and refilling keeps the same list object, so a caller's bound list and
                ' lv.Tag stay in sync.
                _rows.Clear() : _rows.AddRange(newRows)
            End Sub
            ''' <summary>按列排序(单列; numeric=True 数字序/可解析值在前；同列再次排序切换升降)</summary>
            Public Function SortRows(ci As Integer, numeric As Boolean) As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                If ci < 0 Then ci = 0
                If ci > MaxCols() - 1 Then Return "列号超出范围（共 " & MaxCols().ToString() & " 列）"
                ' Sorting the same column again flips direction. For example, sorting column 2
                ' three times gives ascending, descending, ascending; switching columns restarts
                ' at ascending.
                If _sortCol = ci Then
                    _sortAsc = Not _sortAsc
                Else
                    _sortCol = ci
                    _sortAsc = True
                End If
                Dim asc As Boolean = _sortAsc
                '【选择跟随】选中行(按引用)→排序→重选
                Dim selRows As List(Of String()) = Nothing
                Dim selIdx = SelectedAsc()
                If selIdx.Count > 0 Then
                    Dim selSet As New HashSet(Of Integer)(selIdx) : selRows = New List(Of String())()
                    For i As Integer = 0 To _rows.Count - 1
                        If selSet.Contains(i) Then selRows.Add(_rows(i))
                    Next
                End If
                ' In numeric mode, parsable cells come before unparsable ones in either direction.
                ' Two unparsable cells fall back to a culture text comparison.
                If numeric Then
                    _rows.Sort(Function(a As String(), b As String())
                                   Dim da, db As Double
                                   Dim pa = Double.TryParse(ColAt(a, ci), da)
                                   Dim pb = Double.TryParse(ColAt(b, ci), db)
                                   ' The lambda captures the local asc, so the comparison cannot
                                   ' change while the sort runs.
                                   If pa AndAlso pb Then Return If(asc, da.CompareTo(db), -da.CompareTo(db))
                                   If pa Then Return -1
                                   If pb Then Return 1
                                   Return If(asc, String.Compare(ColAt(a, ci), ColAt(b, ci)), -String.Compare(ColAt(a, ci), ColAt(b, ci)))
                               End Function)
                Else
                    ' Text mode uses String.Compare with the current culture, unlike
                    ' MultiKeyComparer, which compares ordinally.
                    _rows.Sort(Function(a As String(), b As String()) If(asc, String.Compare(ColAt(a, ci), ColAt(b, ci)), -String.Compare(ColAt(a, ci), ColAt(b, ci))))
                End If
                ' The list is sorted in place, so the display is refreshed and the previously
                ' selected row objects are selected again.
                SyncCount(True) : If selRows IsNot Nothing Then SelectByRefs(selRows)
                Return "已按第" & (ci + 1).ToString() & "列" & If(numeric, "数字", "文本") & "排序" & If(asc, "（升）", "（降）") & " " & _rows.Count.ToString() & " 行"
            End Function
            ''' <summary>反转行序(选中行按引用跟随)</summary>
            Public Function ReverseRows() As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                Dim selRows As List(Of String()) = Nothing
                Dim selIdx = SelectedAsc()
                If selIdx.Count > 0 Then
                    Dim selSet As New HashSet(Of Integer)(selIdx) : selRows = New List(Of String())()
                    For i As Integer = 0 To _rows.Count - 1
                        If selSet.Contains(i) Then selRows.Add(_rows(i))
                    Next
                End If
                _rows.Reverse()
                SyncCount(True) : If selRows IsNot Nothing Then SelectByRefs(selRows)
                Return "已反转行序 " & _rows.Count.ToString() & " 行" & If(selRows IsNot Nothing, "（选中 " & selRows.Count.ToString() & " 行跟随）", "")
            End Function
            ''' <summary>多列综合排序: 逐列优先级(先比首项,相等再比次项)。spec 为 "列:类型:方向" 逗号分组,列可为列号或标题名,类型:数字|文本,方向:升|降</summary>
            Public Function SortRowsMulti(spec As String, showUI As Boolean) As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                ' Nothing is treated as empty, which triggers the prompt on the menu path.
                Dim tag As String = If(spec, "").Trim()
                If tag = "" Then
                    If Not showUI Then Return "多列排序参数为空（应如 2:数字:降,1）"
                    ' An empty or cancelled dialog returns "已取消", and no sort happens.
                    tag = LvPromptForm.Ask(_lv.FindForm(), "多列排序", "逗号分多列，每列 列号或标题名:类型:方向（可省略）" & vbCrLf & "类型：文本（默认）/数字；方向：升（默认）/降" & vbCrLf & "示例：2:数字:降,1    或    申报日期,序号:数字")
                    If String.IsNullOrEmpty(tag) Then Return "已取消"
                End If
                ' 宽容归一化: 全角冒号"："→半角":"; 全角逗号"，"→","
                tag = tag.Replace("："c, ":"c)
                ' Full-width commas are converted so that "，" separates columns as well as ",".
                tag = tag.Replace("，"c, ","c)
                Dim cols As New List(Of Integer)()
                Dim isNum As New List(Of Boolean)()
                Dim isDesc As New List(Of Boolean)()
                ' Each comma segment is one sort key, in priority order. Empty segments (e.g. a
                ' trailing comma) are skipped.
                For Each seg In tag.Split(","c)
                    Dim ts = seg.Trim() : If ts = "" Then Continue For
                    Dim parts = ts.Split(":"c)
                    Dim cp = parts(0).Trim()
                    Dim num As Boolean = False, desc As Boolean = False
                    ' Attributes after the column can come in any order; a later conflicting one
                    ' wins. For example, "2:降:数字" is the same as "2:数字:降".
                    For k = 1 To parts.Length - 1
                        Dim at = parts(k).Trim() : If at = "" Then Continue For
                        If at = "数字" OrElse at = "数值" OrElse at.ToLowerInvariant() = "n" OrElse at.ToLowerInvariant() = "num" Then
                            num = True
                        ElseIf at = "-" OrElse at = "降" OrElse at = "降序" OrElse at = "反" OrElse at.ToLowerInvariant() = "desc" OrElse at.ToLowerInvariant() = "d" Then
                            desc = True
                        ElseIf at = "升" OrElse at = "升序" OrElse at = "+" OrElse at.ToLowerInvariant() = "asc" Then
                            desc = False
                        ElseIf at = "文本" OrElse at.ToLowerInvariant() = "t" OrElse at.ToLowerInvariant() = "text" Then
                            num = False
                        End If
                    Next
                    ' ResolveColSegs accepts a number or a header name. Only its first result is
                    ' used, because a segment names one column.
                    Dim bad As String = "", cs = ResolveColSegs(cp, bad)
                    ' One invalid segment rejects the whole request before anything is reordered.
                    If cs Is Nothing OrElse cs.Count = 0 OrElse bad <> "" OrElse cs(0) < 1 OrElse cs(0) > MaxCols() Then Return "列无效: 【" & cp & "】（应如 2:数字:降,1 或标题名，共 " & MaxCols().ToString() & " 列）"
                    cols.Add(cs(0)) : isNum.Add(num) : isDesc.Add(desc)
                Next
                If cols.Count = 0 Then Return "多列排序参数无效（应如 2:数字:降,1）"
                Dim selRows As List(Of String()) = Nothing
                Dim selIdx = SelectedAsc()
                If selIdx.Count > 0 Then
                    Dim selSet As New HashSet(Of Integer)(selIdx) : selRows = New List(Of String())()
                    For i As Integer = 0 To _rows.Count - 1
                        If selSet.Contains(i) Then selRows.Add(_rows(i))
                    Next
                End If
                Dim cmp = New MultiKeyComparer(cols, isNum, isDesc)
                ' OrderBy is a stable sort, so rows equal on every key keep their current relative
                ' order.
                Dim sorted = _rows.OrderBy(Function(r As String()) r, cmp).ToList()
                ' The sorted copy is written into the existing list, keeping the bound reference.
                ReplaceRows(sorted)
                SyncCount(True) : If selRows IsNot Nothing Then SelectByRefs(selRows)
                Dim sb As New System.Text.StringBuilder()
                For k = 0 To cols.Count - 1
                    If sb.Length > 0 Then sb.Append("+")
                    sb.Append("第" & cols(k).ToString() & "列" & If(isNum(k), "数字", "文本") & If(isDesc(k), "降", "升"))
                Next
                Return "已多列排序 " & _rows.Count.ToString() & " 行（" & sb.ToString() & "）"
            End Function
            ''' <summary>查找: exact=True 整格相同才命中; False 任意列包含即命中。命中行选中并滚动到首个；showUI=True 空时弹窗输入</summary>
            Public Function FindRows(text As String, showUI As Boolean, exact As Boolean) As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                ' A condition made only of spaces counts as empty, because the text is trimmed.
                Dim key As String = If(text, "").Trim()
                If key = "" Then
                    If Not showUI Then Return "查找内容为空"
                    key = LvPromptForm.Ask(_lv.FindForm(), If(exact, "精确查找", "查找"), If(exact, "整格完全相同才命中，命中行选中并滚动到首个", "任意列包含即命中，命中行选中并滚动到首个"))
                    If String.IsNullOrEmpty(key) Then Return "已取消"
                End If
                Dim hits As New List(Of Integer)()
                For i As Integer = 0 To _rows.Count - 1
                    Dim r = _rows(i) : If r Is Nothing Then Continue For
                    For c As Integer = 0 To r.Length - 1
                        Dim cv = ColAt(r, c)
                        ' Exact mode compares whole cells and fuzzy mode uses an ordinal Contains.
                        ' A row is recorded once, at its first matching column.
                        If If(exact, cv = key, cv.Contains(key)) Then hits.Add(i) : Exit For
                    Next
                Next
                If hits.Count = 0 Then Return "未找到【" & key & "】（" & If(exact, "整格全等", "包含匹配") & "，全行任意列）"
                ' 命中行选中,其余取消
                Dim hs As New HashSet(Of Integer)(hits)
                ' Matching rows are selected and all others deselected, so earlier selections are
                ' replaced.
                For i As Integer = 0 To _rows.Count - 1
                    SetRowSelected(i, hs.Contains(i))
                Next
                Try
                    ' Scrolls to the first hit; failures while scrolling are ignored.
                    _lv.EnsureVisible(hits(0))
                Catch
                End Try
                Return "找到 " & hits.Count.ToString() & " 行含【" & key & "】，已选中（首个在第 " & (hits(0) + 1).ToString() & " 行）"
            End Function
            ''' <summary>去重：按右键所在列判重，保留首次出现</summary>
            Public Function Dedupe() As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                ' Only the right-clicked column decides duplicates; the other columns of later
                ' rows are discarded with them.
                Dim col As Integer = DefaultCol : If col < 1 Then col = 1   ' [菜单取值] 按右键所在列判重
                Dim seen As New HashSet(Of String)()
                Dim uniq As New List(Of String())()
                For Each r In _rows
                    ' The first row with each value is kept, and later rows whose value is already
                    ' in seen are dropped.
                    If seen.Add(ColAt(r, col - 1)) Then uniq.Add(r)
                Next
                Dim removed = _rows.Count - uniq.Count
                ' Writes the kept rows back into the same list object so bindings stay valid.
                ReplaceRows(uniq) ' 整体替换,保持 _rows 引用
                SyncCount(True)
                Return "去重完成（第" & col.ToString() & "列）：保留 " & uniq.Count.ToString() & " 行，移除 " & removed.ToString() & " 行"
            End Function
            ''' <summary>行列互换（转置）：含标题行时列头作为首个源行参与转置(转置后为第一列)；headerMode&lt;0 时弹窗询问</summary>
            Public Function Transpose(Optional headerMode As Integer = -1) As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                Dim hasHeader As Boolean = False
                If headerMode < 0 Then
                    ' Only the menu path passes -1; RunLvOp passes a number whenever an argument
                    ' is given.
                    hasHeader = (MessageBox.Show("是否含标题行（列头将随数据转置，转置后为第一列）？", "【转置】标题行", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes) ' 真用法弹按钮询问
                Else
                    hasHeader = (headerMode = 1) ' 程序通道:不弹按钮
                End If
                Dim nC As Integer = MaxCols()
                ' The control's column count sets the minimum width, so header-only columns also
                ' become rows.
                If _lv.Columns.Count > nC Then nC = _lv.Columns.Count ' 按控件已建列数兜底
                Dim src As New List(Of String())()
                ' The header texts form the first source row, so after transposing they make up
                ' the first column.
                If hasHeader Then ' 含标题行：列头作首个源行
                    Dim hdr(nC - 1) As String
                    For c As Integer = 0 To nC - 1
                        hdr(c) = If(c < _lv.Columns.Count AndAlso _lv.Columns(c).Text IsNot Nothing, _lv.Columns(c).Text, "")
                    Next
                    src.Add(hdr)
                End If
                ' The original row arrays are added as sources; they are read, not modified.
                src.AddRange(_rows)
                Dim nR As Integer = _rows.Count
                Dim newRows As New List(Of String())()
                ' Each source column becomes one new row. For example, 2 rows × 3 columns with a
                ' header give 3 rows × 3 columns, each starting with its header text.
                For c As Integer = 0 To nC - 1
                    Dim col(src.Count - 1) As String
                    For q As Integer = 0 To src.Count - 1
                        Dim r = src(q)
                        col(q) = If(r IsNot Nothing AndAlso c < r.Length AndAlso r(c) IsNot Nothing, r(c), "")
                    Next
                    newRows.Add(col)
                Next
                _filterBackup = Nothing : _groupBackup = Nothing ' 结构变化致原备份失效
                ReplaceRows(newRows)
                SyncCount(True)
                Return "已转置" & If(hasHeader, "（含标题行）", "") & "：" & nR.ToString() & " 行 × " & nC.ToString() & " 列 → " & newRows.Count.ToString() & " 行 × " & src.Count.ToString() & " 列" & If(hasHeader, "（第一列=原列头）", "")
            End Function
            ''' <summary>删除选中行(降序移除防下标位移)</summary>
            Public Function DeleteSelected() As String
                If _rows Is Nothing Then Return "列表为空"
                Dim idx = SelectedAsc()
                If idx.Count = 0 Then Return "未选中任何行"
                ' Removing from the highest index down keeps the lower indices valid. The bounds
                ' check skips indices no longer in the list.
                For i As Integer = idx.Count - 1 To 0 Step -1
                    If idx(i) < _rows.Count Then _rows.RemoveAt(idx(i))
                Next
                SyncCount(True)
                Return "已删除 " & idx.Count.ToString() & " 行，剩 " & _rows.Count.ToString() & " 行"
            End Function
            Public Function ClearAll() As String
                If _rows Is Nothing Then Return "列表为空"
                Dim total = _rows.Count
                ' The filter snapshot is dropped along with the rows.
                _rows.Clear() : _filterBackup = Nothing
                SyncCount(True)
                Return "已清空 " & total.ToString() & " 行"
            End Function
            ''' <summary>解析列片段(逗号分隔的列号或列名)为去重升序列号集(1 基)。全角逗号视作半角；列名须与列头完全一致，未识别的列名归入 bad</summary>
            Private Function ResolveColSegs(segPart As String, ByRef bad As String) As List(Of Integer)
                ' Full-width commas count as separators, and bad is reset on every call so callers
                ' can test it afterwards.
                segPart = If(segPart, "").Replace("，"c, ","c) : Dim cols As New List(Of Integer)() : bad = ""
                For Each seg In segPart.Split(","c)
                    Dim ps = seg.Trim() : If ps = "" Then Continue For
                    Dim n As Integer
                    ' Numeric tokens are added without a range check; callers compare them against
                    ' their own column count.
                    If Integer.TryParse(ps, n) Then
                        If Not cols.Contains(n) Then cols.Add(n)
                    Else
                        Dim idx As Integer = -1
                        Try
                            For c As Integer = 0 To _lv.Columns.Count - 1
                                ' Header names must equal the trimmed header text exactly. Any
                                ' error reading the headers leaves idx at -1, and the name then
                                ' counts as unrecognized.
                                If _lv.Columns(c).Text.Trim() = ps Then idx = c + 1 : Exit For
                            Next
                        Catch
                        End Try
                        ' Repeats are dropped. For example, "3,经营单位,3", where 经营单位 is column 2,
                        ' gives [2,3] after sorting.
                        If idx >= 1 AndAlso Not cols.Contains(idx) Then
                            cols.Add(idx)
                        ElseIf idx < 1 Then
                            If bad <> "" Then bad &= ","
                            bad &= ps
                        End If
                    End If
                Next
                ' Returns Nothing when no valid column was found, which callers report as an
                ' invalid field.
                If cols.Count = 0 Then Return Nothing
                cols.Sort() : Return cols
            End Function
            ''' <summary>分类汇总: spec="分类字段:汇总方式:汇总项"。按分组键原始出现顺序输出，每组明细后跟小计行，末尾补总计行(小计/总计行末位写行数)；可撤销还原</summary>
            Public Function GroupBy(spec As String, showUI As Boolean) As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                ' Running again first restores the original rows, so summaries never stack on top
                ' of earlier subtotal rows.
                If _groupBackup IsNot Nothing Then ' 重新汇总:先自动撤销旧的,以原始数据为准
                    ReplaceRows(_groupBackup)
                    _groupBackup = Nothing
                    _viewFull = Nothing
                End If
                Dim tag As String = If(spec, "").Trim()
                ' On the menu path the dialog text replaces spec completely. A blank entry is
                ' allowed and means the right-clicked column with sum.
                If showUI Then ' 真用法:语法提示弹窗
                    Dim gt = LvPromptForm.Ask(_lv.FindForm(), "分类汇总", "【用法】分类字段 : 汇总方式 : 汇总项" & vbCrLf & "【列】列号（1,3）或标题名（经营单位），可混合" & vbCrLf & "【方式】求和 / 计数 / 平均 / 最大 / 最小（可省=求和）" & vbCrLf & "【汇总项】可省略 = 全部数值列" & vbCrLf & "【示例】经营单位:求和:数量,金额" & vbCrLf & "【留空】右键所在列求和，组内小计+尾部总计")
                    ' Nothing means the dialog was cancelled; an empty string continues with the
                    ' defaults.
                    If gt Is Nothing Then Return "已取消"
                    tag = gt.Trim()
                End If
                tag = tag.Replace("："c, ":"c)
                Dim g0 As String = tag, mode0 As String = "", sumSpec As String = ""
                ' For example, "经营单位:求和:数量,金额" gives the field "经营单位", the mode "求和" and the items
                ' "数量,金额".
                Dim fp = tag.Split(":"c)
                If fp.Length >= 1 Then g0 = fp(0).Trim()
                If fp.Length >= 2 Then mode0 = fp(1).Trim()
                If fp.Length >= 3 Then sumSpec = fp(2).Trim()
                ' Column numbers are checked against the widest data row, not against the
                ' control's headers.
                Dim colCount As Integer = 0 ' 列号范围：取最宽数据行
                For Each rr In _rows
                    If rr IsNot Nothing AndAlso rr.Length > colCount Then colCount = rr.Length
                Next
                If colCount = 0 Then Return "无可汇总数据"
                Dim groupCols As List(Of Integer) = Nothing
                ' An empty field means the right-clicked column. If that column is out of range,
                ' column 1 is used.
                If g0 = "" Then ' 分类字段留空=取右键所在列
                    Dim gc0 As Integer = DefaultCol
                    If gc0 < 1 OrElse gc0 > colCount Then gc0 = 1
                    groupCols = New List(Of Integer) From {gc0}
                Else
                    Dim gbad As String = ""
                    groupCols = ResolveColSegs(g0, gbad)
                    If groupCols Is Nothing Then Return "分类字段无效（应如 1,3 或标题名，且不超过 " & colCount.ToString() & " 列）"
                    If gbad <> "" Then Return "未识别的分类字段名：【" & gbad & "】——请与列头文字完全一致或改用列号"
                End If
                ' Column numbers outside 1..colCount are removed, iterating backwards so RemoveAt
                ' does not skip entries.
                For k = groupCols.Count - 1 To 0 Step -1
                    If groupCols(k) < 1 OrElse groupCols(k) > colCount Then groupCols.RemoveAt(k)
                Next
                If groupCols.Count = 0 Then Return "分类字段列号越界（超过 " & colCount.ToString() & " 列）"
                ' Chinese and English aliases collapse to one keyword; an empty mode means sum.
                Dim am As String = mode0.ToLowerInvariant() ' 汇总方式(含别名)
                If am = "" OrElse am = "sum" OrElse am = "求和" OrElse am = "合计" Then
                    am = "sum"
                ElseIf am = "count" OrElse am = "计数" OrElse am = "数量" OrElse am = "行数" Then
                    am = "count"
                ElseIf am = "avg" OrElse am = "平均" OrElse am = "均值" Then
                    am = "avg"
                ElseIf am = "max" OrElse am = "最大" OrElse am = "最大值" Then
                    am = "max"
                ElseIf am = "min" OrElse am = "最小" OrElse am = "最小值" Then
                    am = "min"
                Else
                    Return "未知汇总方式【" & mode0 & "】（求和 / 计数 / 平均 / 最大 / 最小）"
                End If
                Dim sumCols As List(Of Integer) = Nothing ' 汇总项:留空=全部数值列; 计数不需要汇总项
                ' Count mode ignores any listed items. Summed columns that are also group columns
                ' are removed below.
                If sumSpec <> "" AndAlso am <> "count" Then
                    Dim sbad As String = ""
                    sumCols = ResolveColSegs(sumSpec, sbad)
                    If sumCols Is Nothing Then Return "汇总项无效（应如 5,7 或标题名，且不超过 " & colCount.ToString() & " 列）"
                    If sbad <> "" Then Return "未识别的汇总项名：【" & sbad & "】——请与列头文字完全一致或改用列号"
                    For k = sumCols.Count - 1 To 0 Step -1
                        If sumCols(k) < 1 OrElse sumCols(k) > colCount OrElse groupCols.Contains(sumCols(k)) Then sumCols.RemoveAt(k)
                    Next
                    If sumCols.Count = 0 Then Return "汇总项与分类字段重复或越界"
                End If
                ' Index 0 is unused, so the array can be read by the 1-based column number.
                Dim numCol(colCount) As Boolean ' 数值列判定(非空值全为数值)
                For c As Integer = 1 To colCount
                    If groupCols.Contains(c) Then Continue For
                    Dim hasVal As Boolean = False, allNum As Boolean = True
                    For Each rr In _rows
                        Dim cs = ColAt(rr, c - 1).Trim()
                        If cs = "" Then Continue For
                        hasVal = True
                        Dim d As Double
                        ' A column is numeric only if it has at least one non-blank cell and every
                        ' non-blank cell parses as Double.
                        If Not Double.TryParse(cs, d) Then
                            allNum = False
                            Exit For
                        End If
                    Next
                    numCol(c) = hasVal AndAlso allNum
                Next
                Dim groups As New Dictionary(Of String, List(Of Integer))(), groupKeys As New List(Of String)()
                ' Groups keep the order in which their keys first appear, through groupKeys, not
                ' sorted order.
                For i As Integer = 0 To _rows.Count - 1 ' 分组键:多分类字段以 ChrW(1) 拼接
                    Dim kb As New System.Text.StringBuilder()
                    For Each gcc In groupCols
                        ' Each key part is prefixed with ChrW(1). For example, group columns [1,3]
                        ' and row ["A","x","B"] give ChrW(1)&"A"&ChrW(1)&"B".
                        kb.Append(ChrW(1)).Append(If(gcc <= _rows(i).Length, _rows(i)(gcc - 1), ""))
                    Next
                    Dim gk As String = kb.ToString()
                    ' A new key is recorded once, then every row index with that key is appended
                    ' to its member list.
                    If Not groups.ContainsKey(gk) Then groups(gk) = New List(Of Integer)() : groupKeys.Add(gk)
                    groups(gk).Add(i)
                Next
                ' A copy taken before ReplaceRows, so GroupUndo can restore the original rows.
                _groupBackup = New List(Of String())(_rows) ' 备份原始数据
                Dim origTotal As Integer = _rows.Count
                Dim output As New List(Of String())()
                For Each gk In groupKeys
                    Dim members = groups(gk)
                    For Each bi In members ' 先放组内行，再放小计行
                        output.Add(_rows(bi))
                    Next
                    ' Summary rows are one cell longer than the widest data row; the extra last
                    ' cell holds the row count. GroupView relies on this length to pick out
                    ' summary rows.
                    Dim sub0(colCount) As String ' 小计行:分组键列写组键,末位写组内行数
                    For c0 As Integer = 0 To colCount
                        sub0(c0) = ""
                    Next
                    Dim ks = gk.Split(ChrW(1))
                    For gi = 0 To groupCols.Count - 1
                        ' Split leaves an empty first element before the first ChrW(1), so key
                        ' part gi sits at ks(gi + 1).
                        sub0(groupCols(gi) - 1) = If(gi < ks.Length - 1, ks(gi + 1), "")
                    Next
                    ' The label goes into the first group column. For example, group "A" shows as
                    ' "A 小计".
                    sub0(groupCols(0) - 1) &= " 小计"
                    For c = 1 To colCount ' 组内汇总
                        If groupCols.Contains(c) Then Continue For
                        ' With no items listed, every numeric non-group column is summarized. With
                        ' items listed, only those columns are.
                        If sumCols Is Nothing AndAlso Not numCol(c) Then Continue For ' 汇总项留空=自动数值列
                        If sumCols IsNot Nothing AndAlso Not sumCols.Contains(c) Then Continue For
                        Dim tot As Double = 0, mn As Double = 0, mx As Double = 0
                        Dim cnt As Integer = 0
                        For Each mi In members
                            Dim cs = ColAt(_rows(mi), c - 1).Trim()
                            If cs = "" Then Continue For
                            Dim d As Double
                            If Double.TryParse(cs, d) Then
                                ' Min and max start from the first parsed value, so a group of
                                ' all-negative numbers does not report 0.
                                If cnt = 0 OrElse d < mn Then mn = d ' 首个非空数值起算,不预设0
                                If cnt = 0 OrElse d > mx Then mx = d
                                tot += d
                                cnt += 1
                            End If
                        Next
                        ' Count mode writes no value cells; its result is only the member count in
                        ' the last cell.
                        If am = "sum" Then
                            sub0(c - 1) = If(cnt > 0, tot.ToString("0.######"), "")
                        ElseIf am = "avg" Then
                            ' The average is rounded to two places, halves away from zero. For
                            ' example, 10 over 3 rows gives "3.33".
                            sub0(c - 1) = If(cnt > 0, Math.Round(tot / cnt, 2, MidpointRounding.AwayFromZero).ToString("0.00"), "")
                        ElseIf am = "max" Then
                            sub0(c - 1) = If(cnt > 0, mx.ToString("0.######"), "")
                        ElseIf am = "min" Then
                            sub0(c - 1) = If(cnt > 0, mn.ToString("0.######"), "")
                        End If
                    Next
                    ' Worked example: rows [A,1],[B,2],[A,3] grouped by column 1 with sum become
                    ' A,1 / A,3 / "A 小计","4","2" / B,2 / "B 小计","2","1" / "总计","6","3".
                    sub0(colCount) = members.Count.ToString() ' 组计数写末位
                    output.Add(sub0)
                Next
                Dim ft(colCount) As String ' 末尾补总计行
                For c0 As Integer = 0 To colCount
                    ft(c0) = ""
                Next
                ' "总计" goes in the first group column; the other group columns stay empty.
                ft(groupCols(0) - 1) = "总计"
                For c = 1 To colCount
                    If groupCols.Contains(c) Then Continue For
                    If sumCols Is Nothing AndAlso Not numCol(c) Then Continue For
                    If sumCols IsNot Nothing AndAlso Not sumCols.Contains(c) Then Continue For
                    Dim tot As Double = 0, mn As Double = 0, mx As Double = 0
                    Dim cnt As Integer = 0
                    ' Totals are computed over the original rows, which are still in _rows because
                    ' ReplaceRows has not run yet.
                    For i As Integer = 0 To origTotal - 1
                        Dim cs = ColAt(_rows(i), c - 1).Trim()
                        If cs = "" Then Continue For
                        Dim d As Double
                        If Double.TryParse(cs, d) Then
                            If cnt = 0 OrElse d < mn Then mn = d
                            If cnt = 0 OrElse d > mx Then mx = d
                            tot += d
                            cnt += 1
                        End If
                    Next
                    If am = "sum" Then
                        ft(c - 1) = If(cnt > 0, tot.ToString("0.######"), "")
                    ElseIf am = "avg" Then
                        ft(c - 1) = If(cnt > 0, Math.Round(tot / cnt, 2, MidpointRounding.AwayFromZero).ToString("0.00"), "")
                    ElseIf am = "max" Then
                        ft(c - 1) = If(cnt > 0, mx.ToString("0.######"), "")
                    ElseIf am = "min" Then
                        ft(c - 1) = If(cnt > 0, mn.ToString("0.######"), "")
                    End If
                Next
                ' The grand-total row ends with the original row count, matching the subtotal
                ' rows' last cell.
                ft(colCount) = origTotal.ToString() ' 总计数 = 原始总行数
                output.Add(ft)
                ' The summarized output replaces the rows in place; the originals stay in
                ' _groupBackup until undo or the next summary.
                ReplaceRows(output)
                SyncCount(True)
                ' Used only to choose the message: the columns actually summarized, which are the
                ' listed items or the auto-detected numeric columns.
                Dim vc As New List(Of Integer)() ' 实际汇总列:未写=全部数值列
                If sumCols IsNot Nothing Then
                    vc = sumCols
                Else
                    For c0 As Integer = 1 To colCount
                        If numCol(c0) AndAlso Not groupCols.Contains(c0) Then vc.Add(c0)
                    Next
                End If
                ' Reached when no numeric column exists outside the group columns. The rows were
                ' still summarized, but only with counts.
                If vc.Count = 0 AndAlso am <> "count" Then Return "按分类字段" & JoinCols(groupCols) & "列汇总：" & groupKeys.Count.ToString() & " 组小计（含总计行）。注意：未发现数值列，仅分组计数——文本列请加入组键"
                Return "按字段" & JoinCols(groupCols) & "列" & If(am = "sum", "求和", If(am = "count", "计数", If(am = "avg", "平均", If(am = "max", "最大", "最小")))) & If(sumCols IsNot Nothing, "（汇总列:" & JoinCols(sumCols) & "）", "") & "：" & groupKeys.Count.ToString() & " 组小计 + 总计行，共 " & output.Count.ToString() & " 行（组内小计形态，可撤销还原）"
            End Function
            Public Function GroupUndo() As String
                If _groupBackup Is Nothing Then Return "没有可撤销的分类汇总"
                ' The count is taken before the backup is written back and cleared.
                Dim n = _groupBackup.Count
                ReplaceRows(_groupBackup) : SyncCount(True) : _groupBackup = Nothing : _viewFull = Nothing
                Return "已撤销分类汇总，还原 " & n.ToString() & " 行原始数据"
            End Function
            Public Function GroupView(level As Integer) As String
                ' View switching needs either a pending summary or a saved full view.
                If _groupBackup Is Nothing AndAlso _viewFull Is Nothing Then Return "请先执行分类汇总（视图切换只在汇总后可用）"
                If level = 2 Then ' 视图2:只看小计/总计行
                    If _viewFull IsNot Nothing Then Return "已在视图2（只看小计/总计行）"
                    ' The complete summarized output is saved first, so view 3 can restore it
                    ' exactly.
                    _viewFull = New List(Of String())(_rows) ' 先存视图3全量
                    Dim maxc As Integer = 0
                    For Each rr In _rows
                        If rr IsNot Nothing AndAlso rr.Length > maxc Then maxc = rr.Length
                    Next
                    If maxc = 0 Then _viewFull = Nothing : Return "列表为空"
                    Dim sumRows As New List(Of String())()
                    For Each rr In _rows
                        ' Only rows whose length equals the maximum are kept, which is the
                        ' extra-length subtotal and total rows that GroupBy produces.
                        If rr IsNot Nothing AndAlso rr.Length = maxc Then sumRows.Add(rr) ' 汇总行=列数为 maxc
                    Next
                    ' If no row qualifies, the saved full view is dropped so the state stays
                    ' consistent.
                    If sumRows.Count = 0 Then _viewFull = Nothing : Return "未识别到汇总行（请先重新执行分类汇总）"
                    ReplaceRows(sumRows) : SyncCount(True)
                    Return "视图2：仅显示小计/总计 " & sumRows.Count.ToString() & " 行（明细已隐，视图3 还原）"
                ElseIf level = 3 Then ' 视图3:明细+小计+总计全显
                    ' A Nothing full view means the rows are already showing everything.
                    If _viewFull Is Nothing Then Return "已是视图3（明细+小计+总计全显）"
                    Dim n = _viewFull.Count
                    ReplaceRows(_viewFull) : _viewFull = Nothing : SyncCount(True)
                    Return "视图3：明细+小计+总计全显 " & n.ToString() & " 行"
                End If
                Return "未知视图级别（2=只看汇总行，3=全显）"
            End Function
            Private Shared Function JoinCols(cols As List(Of Integer)) As String
                Dim sb As New System.Text.StringBuilder()
                For k = 0 To cols.Count - 1
                    If k > 0 Then sb.Append(","c)
                    sb.Append(cols(k).ToString())
                Next
                Return sb.ToString()
            End Function
            ''' <summary>筛选: modeNo="模式" 或 "模式:条件"(程序通道必带条件)；按右键所在列经 MethodCOM.MatchTexts 判定命中；个位为9的两位以上模式为取反(排除)；13/14 取数值最大/最小 N 行</summary>
            Public Function FilterRows(modeNo As String, showUI As Boolean) As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                If String.IsNullOrEmpty(modeNo) Then Return "筛选模式序号缺失"
                ' Filtering always applies to the right-clicked column, or column 1 when none was
                ' recorded.
                Dim col As Integer = DefaultCol : If col < 1 Then col = 1   ' 右键所在列
                Dim outerParam As String = Nothing ' "模式:条件" 中冒号后的条件
                Dim rawNo As String = modeNo
                ' For example, "2:abc" gives mode "2" and condition "abc". A menu click passes
                ' only "2", so outerParam stays Nothing.
                Dim ci As Integer = modeNo.IndexOf(":"c)
                If ci >= 0 Then
                    rawNo = modeNo.Substring(0, ci)
                    outerParam = modeNo.Substring(ci + 1)
                End If
                Dim cond As String = ""
                ' On the menu path the dialog supplies the condition, and any condition embedded
                ' in modeNo is ignored.
                If showUI Then
                    cond = LvPromptForm.Ask(_lv.FindForm(), "筛选条件（模式" & rawNo & "·第" & col.ToString() & "列）", "输入筛选条件后确定：")
                    If cond Is Nothing Then Return "已取消筛选"
                    If cond = "" Then Return "筛选条件为空"
                Else
                    ' The "op" mode needs the condition inside the tag, e.g. text_ "筛选:2:abc".
                    If outerParam Is Nothing Then Return "程序通道请经 op 带参调用（筛选：模式：条件）或 ArrayCOM.FilterArray"
                    cond = outerParam
                End If
                Dim no As Integer
                ' The mode is checked after the condition is obtained, so a bad mode is reported
                ' even after a dialog entry.
                If Not Integer.TryParse(rawNo, no) Then Return "筛选模式序号无效: " & rawNo
                Dim invert As Boolean = False, origNo As Integer = no ' [排除=取反] 个位=9 则为原模式取反(19 排除精确,29 排除模糊)
                ' Only modes above 15 that end in 9 invert: 19 becomes 1 and 29 becomes 2, both
                ' excluding. Mode 9 itself stays a normal mode.
                If no > 15 AndAlso no Mod 10 = 9 Then
                    no = no \ 10
                    invert = True
                End If
                ' Mode 21 reaches the filter engine as mode 2.
                If no = 21 Then no = 2 ' 模糊分组按模糊匹配处理
                ' Each filter overwrites the snapshot, so undo returns to the state just before
                ' the most recent filter.
                _filterBackup = New List(Of String())(_rows) ' [筛选_撤销] 快照
                ' Modes 13 and 14 are handled locally rather than by the filter engine; the
                ' condition is the row count N.
                If no = 13 OrElse no = 14 Then ' 13=该列数值最大N行, 14=最小N行; 条件=N
                    Dim nKey As Integer
                    If Not Integer.TryParse(cond, nKey) OrElse nKey < 1 Then
                        _filterBackup = Nothing
                        Return "模式13/14条件应为正整数N（取前N行）"
                    End If
                    Dim order As New List(Of Integer)()
                    For i As Integer = 0 To _rows.Count - 1
                        order.Add(i)
                    Next
                    ' 13 takes the largest values (descending) and 14 the smallest (ascending).
                    Dim descSort As Boolean = (no = 13)
                    ' Values that do not parse go last, and ties fall back to the original index.
                    ' For example, values 5, x, 9, 5 with mode 13 and N=2 give 9, then the first
                    ' 5.
                    order.Sort(Function(a As Integer, b As Integer)
                                   Dim va, vb As Double
                                   Dim ha As Boolean = Double.TryParse(ColAt(_rows(a), col - 1), va)
                                   Dim hb As Boolean = Double.TryParse(ColAt(_rows(b), col - 1), vb)
                                   If ha AndAlso hb Then
                                       If va <> vb Then Return If(descSort, vb.CompareTo(va), va.CompareTo(vb))
                                       Return a.CompareTo(b) ' 同值按原序(稳定)
                                   End If
                                   If ha Then Return -1 ' 非数值垫最后
                                   If hb Then Return 1
                                   Return a.CompareTo(b)
                               End Function)
                    ' N larger than the row count is capped, so every row is returned in sorted
                    ' order.
                    If nKey > order.Count Then nKey = order.Count
                    Dim topRows As New List(Of String())()
                    For i As Integer = 0 To nKey - 1
                        topRows.Add(_rows(order(i)))
                    Next
                    ReplaceRows(topRows) : SyncCount(True)
                    Return "筛选完成（模式" & origNo.ToString() & "·第" & col.ToString() & "列）：取前 " & topRows.Count.ToString() & " / " & _filterBackup.Count.ToString() & " 行（可执行【筛选_撤销还原】）"
                End If
                ' One text per row, from the filter column. Missing cells are "", so the flags
                ' stay aligned with _rows.
                Dim texts(_rows.Count - 1) As String ' 该列文本送 MatchTexts
                For i As Integer = 0 To _rows.Count - 1
                    texts(i) = ColAt(_rows(i), col - 1)
                Next
                ' A new engine instance is created for each filter; only the mode number and
                ' condition change between calls.
                Dim pm As New Global.VelreDex.MethodCOM.MethodCOM()
                Dim res As Object = Nothing
                Try
                    ' The condition and the adjusted mode go in as a Short, along with fixed
                    ' options and a "," separator. A failure clears the snapshot and returns its
                    ' message.
                    res = pm.MatchTexts(texts, cond, CShort(no), CShort(3), CShort(2), CShort(1), Nothing, ",", False)
                Catch ex As Exception
                    _filterBackup = Nothing
                    Return "筛选失败: " & ex.Message
                End Try
                Dim flags As Boolean() = Nothing
                ' The result must convert to exactly one flag per row; otherwise the rows are left
                ' untouched.
                If Not FlagsToBoolArray(res, _rows.Count, flags) Then ' 返回类型或长度不符→清快照并中止
                    _filterBackup = Nothing
                    Return "筛选引擎返回异常类型"
                End If
                Dim nRows As New List(Of String())()
                For i As Integer = 0 To _rows.Count - 1
                    ' Xor keeps matching rows normally and non-matching rows when inverted (modes
                    ' 19 and 29).
                    If flags(i) Xor invert Then nRows.Add(_rows(i)) ' 取反时保留未命中行
                Next
                ReplaceRows(nRows) : SyncCount(True)
                Return "筛选完成（模式" & origNo.ToString() & "·第" & col.ToString() & "列）：命中 " & nRows.Count.ToString() & " / " & flags.Length.ToString() & " 行（可执行【筛选_撤销还原】）"
            End Function
            Public Function ExtractUndo() As String
                ' The row count is recorded first so the message can show both the before and
                ' after counts.
                If _extractBackup Is Nothing Then Return "无可还原的提取备份"
                Dim nowN As Integer = _rows.Count
                ReplaceRows(_extractBackup) : _extractBackup = Nothing : SyncCount(True)
                Return "已撤销提取：还原 " & _rows.Count.ToString() & " 行（提取时 " & nowN.ToString() & " 行）"
            End Function
            Public Function CopySelectedCell() As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                ' Uses the right-clicked row when valid, otherwise the first selected row.
                Dim ri As Integer = DefaultRow ' 右键所在行; 无则取选中行的首行
                If ri < 0 OrElse ri >= _rows.Count Then
                    Dim idxs = SelectedAsc()
                    If idxs.Count = 0 Then Return "请先左键选中一行，或直接在目标格上右键"
                    ri = idxs(0)
                End If
                Dim ci As Integer = DefaultCol : If ci < 1 Then ci = 1 ' 默认列=右键列
                ' A missing cell copies as an empty string and is reported as "(空)".
                Dim txt As String = ColAt(_rows(ri), ci - 1)
                Try
                    Clipboard.SetText(txt)
                Catch ex As Exception
                    Return "剪贴板写入失败: " & ex.Message
                End Try
                Return "已复制第" & (ri + 1).ToString() & "行第" & ci.ToString() & "列：" & If(txt = "", "(空)", txt)
            End Function
            Public Function CopyWholeCol() As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                ' Every row's cell in the right-clicked column is copied, one per line. Short rows
                ' contribute empty lines, so the line positions match the rows.
                Dim ci As Integer = DefaultCol : If ci < 1 Then ci = 1 ' 默认列=右键列
                Dim sb As New System.Text.StringBuilder()
                For i = 0 To _rows.Count - 1
                    sb.AppendLine(ColAt(_rows(i), ci - 1))
                Next
                Try
                    Clipboard.SetText(sb.ToString())
                Catch ex As Exception
                    Return "剪贴板写入失败: " & ex.Message
                End Try
                Return "已复制第" & ci.ToString() & "列全部 " & _rows.Count.ToString() & " 行（单列值）"
            End Function
            Public Function CopySelectedCol() As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                ' Only selected rows contribute, in ascending row order, each giving just its cell
                ' from the right-clicked column.
                Dim idx = SelectedAsc()
                If idx.Count = 0 Then Return "未选中任何行"
                Dim ci As Integer = DefaultCol : If ci < 1 Then ci = 1
                Dim sb As New System.Text.StringBuilder()
                For k = 0 To idx.Count - 1
                    sb.AppendLine(ColAt(_rows(idx(k)), ci - 1))
                Next
                Try
                    Clipboard.SetText(sb.ToString())
                Catch ex As Exception
                    Return "剪贴板写入失败: " & ex.Message
                End Try
                Return "已复制第" & ci.ToString() & "列选中 " & idx.Count.ToString() & " 行（单列值）"
            End Function
            Public Function FilterUndo() As String
                ' Each undo is one level only, because the snapshot is cleared after it is
                ' restored.
                If _filterBackup Is Nothing Then Return "无可还原的筛选备份"
                Dim nowN As Integer = _rows.Count
                ReplaceRows(_filterBackup) : _filterBackup = Nothing : SyncCount(True)
                Return "已撤销筛选：还原 " & _rows.Count.ToString() & " 行（筛选时 " & nowN.ToString() & " 行）"
            End Function
            ''' <summary>提取: modeNo="模式" 或 "模式:参数"；右键所在列各行经 MethodCOM 提取后替换该列；可撤销还原</summary>
            Public Function ExtractRows(modeNo As String, showUI As Boolean) As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                If String.IsNullOrEmpty(modeNo) Then Return "提取模式序号缺失"
                ' Extraction overwrites the cells of the right-clicked column and leaves the other
                ' columns as they were.
                Dim col As Integer = DefaultCol : If col < 1 Then col = 1                                                      ' 默认列(右键所在列)
                Dim outerParam As String = Nothing ' 同筛选:冒号后为参数
                Dim rawNo As String = modeNo                                                                                   ' 同 FilterRows 解析
                Dim ci As Integer = modeNo.IndexOf(":"c)
                If ci >= 0 Then
                    rawNo = modeNo.Substring(0, ci)
                    outerParam = modeNo.Substring(ci + 1)
                End If
                Dim cond As String = ""
                ' A non-numeric mode leaves modeNum at 0. It then takes the flag branch below,
                ' with rawNo passed through as text.
                Dim modeNum As Integer = 0 : Integer.TryParse(rawNo, modeNum)                                                  ' 模式号(同菜单tag)
                If showUI Then
                    ' The prompt label changes with the mode number, so character-count, regex and
                    ' expression modes each show their own input hint.
                    Dim promptTitle As String = "提取参数（模式" & rawNo & "·第" & col.ToString() & "列）", promptLabel As String = "输入提取标志后确定："
                    Select Case modeNum ' 按模式给出输入指引
                        Case 5, 6 : promptLabel = "输入字符数后确定："
                        Case 51 : promptLabel = "输入切片范围（如 2,5 或 2:5）后确定："
                        Case 7 : promptLabel = "输入前后各去的字符数后确定："
                        Case 8, 80, 81, 82, 83, 84 : promptLabel = "输入正则表达式后确定："
                        Case 90, 91 : promptLabel = "输入要添加的标志后确定："
                        Case 92 : promptLabel = "输入标志文本（每行将返回该标志本身）后确定："
                        Case 93 : promptLabel = "输入函数表达式（@@=当前行文本）后确定："
                    End Select
                    cond = LvPromptForm.Ask(_lv.FindForm(), promptTitle, promptLabel)
                    If cond Is Nothing Then Return "已取消提取"
                    If cond = "" Then Return "提取参数为空"
                Else
                    If outerParam Is Nothing Then Return "程序通道请经 op 带参调用（提取：模式：参数）或 ArrayCOM.ExtractText"
                    cond = outerParam
                End If
                Dim mth As New Global.VelreDex.MethodCOM.MethodCOM()
                ' The snapshot shares the original row arrays. Every row is rebuilt as a new array
                ' below, so the originals stay intact for undo.
                _extractBackup = New List(Of String())(_rows) : Dim newRows As New List(Of String())()
                For i As Integer = 0 To _rows.Count - 1
                    Dim r As String() = _rows(i), v As String = ColAt(r, col - 1), rs As String = ""
                    Try
                        ' The argument layout depends on the mode: character-count modes pass the
                        ' condition in the third slot, expression mode uses MyEvaluate, and all
                        ' other modes pass it as the flag.
                        Select Case modeNum
                            ' Modes 5, 51, 6 and 7 take a number or range, so the flag argument is
                            ' left empty.
                            Case 5, 51, 6, 7 : rs = mth.ExtractString(v, "", cond, rawNo, False) ' 字符数类无需标志
                            Case 93 : rs = mth.MyEvaluate(cond, v, "") ' 函数表达式, @@=当前行文本
                            ' Flag-based modes pass the condition as the flag, with "1" in the
                            ' third slot.
                            Case Else : rs = mth.ExtractString(v, cond, "1", rawNo, False) ' 标志类
                        End Select
                    Catch
                        ' A failure on one row produces an empty cell; the row stays and
                        ' extraction continues.
                        rs = ""
                    End Try
                    ' Rows shorter than the column are widened. For example, ["a"] with column 3
                    ' becomes a three-cell row with the result in the last cell.
                    Dim nl As Integer = col ' 补位: 行宽至少到提取列
                    If r IsNot Nothing AndAlso r.Length > nl Then nl = r.Length
                    Dim nf(nl - 1) As String
                    ' The original cells are copied into the new array; the extracted value then
                    ' overwrites only the target column.
                    If r IsNot Nothing AndAlso r.Length > 0 Then Array.Copy(r, nf, r.Length)
                    nf(col - 1) = rs
                    newRows.Add(nf) ' 不跳行,空结果也保留
                Next
                ReplaceRows(newRows) : SyncCount(True)
                Return "提取完成（第" & col.ToString() & "列替换）：共 " & newRows.Count.ToString() & " 行（模式" & rawNo & "，可执行【提取_撤销还原】）"
            End Function
            Public Function JumpRow(toFirst As Boolean) As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                If Not _lv.IsHandleCreated Then Return "控件句柄未创建（真窗体环境执行）"
                ' The first or last index is chosen; the empty-list check above guarantees it
                ' exists.
                Dim t As Integer = If(toFirst, 0, _rows.Count - 1)
                ' Clearing first leaves only the target row selected, and EnsureVisible scrolls it
                ' into view.
                ClearSelection() : SetRowSelected(t, True) : _lv.EnsureVisible(t)
                Return If(toFirst, "已跳转至首行", "已跳转至尾行") & "（共 " & _rows.Count.ToString() & " 行）"
            End Function
            Public Function MoveBlock(toTop As Boolean) As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                Dim idxs = SelectedAsc() : If idxs.Count = 0 Then Return "未选中任何行"
                ' Nothing is reordered when the block already touches the target edge.
                If toTop AndAlso idxs(0) = 0 Then Return "已在首行"
                If Not toTop AndAlso idxs(idxs.Count - 1) = _rows.Count - 1 Then Return "已在尾行"
                ' Rows are split into selected and unselected lists, each in its original order.
                ' For example, A B C D with B and D selected gives B D A C or A C B D.
                Dim selSet As New HashSet(Of Integer)(idxs)
                Dim sel As New List(Of String())(), rest As New List(Of String())()
                For i As Integer = 0 To _rows.Count - 1
                    If selSet.Contains(i) Then sel.Add(_rows(i)) Else rest.Add(_rows(i))
                Next
                ' Only the moved rows (sel) stay selected afterwards; the new order is built apart.
                ReplaceRows(If(toTop, sel.Concat(rest), rest.Concat(sel)).ToList()) : SyncCount(True) : SelectByRefs(sel)
                Return If(toTop, "已移动至首行 ", "已移动至尾行 ") & idxs.Count.ToString() & " 行（当前选中 " & SafeSelCount().ToString() & " 行）"
            End Function
            ''' <summary>上移(dir_&lt;0)/下移(dir_&gt;0) 选中行各 1 位；相邻为未选中行才互换，选中块内部相对顺序不变</summary>
            Public Function ShiftRows(dir_ As Integer) As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                Dim idxs = SelectedAsc() : If idxs.Count = 0 Then Return "未选中任何行"
                Dim selSet As New HashSet(Of Integer)(idxs), selRows As New List(Of String())()
                If dir_ < 0 Then ' 上移:从最上选中行起
                    ' The move stops when the topmost, or below the bottommost, selected row is
                    ' already at the edge. selSet follows each swapped row to its new index, so a
                    ' selected row moves on into the place its moved neighbour left.
                    If idxs(0) = 0 Then Return "选中块已在首行"
                    ' Example: rows A B C D with B and C selected. B swaps with A (B A C D, set
                    ' {0,2}), then C swaps with A (B C A D), so the block moves up one.
                    For Each i As Integer In idxs
                        If i > 0 AndAlso Not selSet.Contains(i - 1) Then
                            Dim t = _rows(i)
                            _rows(i) = _rows(i - 1)
                            _rows(i - 1) = t
                            selSet.Remove(i) : selSet.Add(i - 1)
                            selRows.Add(t)
                        Else
                            selRows.Add(_rows(i))
                        End If
                    Next
                Else ' 下移:从最下选中行起
                    ' A selected last row blocks the whole move down, mirroring the upward check.
                    If idxs(idxs.Count - 1) = _rows.Count - 1 Then Return "选中块已在尾行"
                    ' Walks from the bottom so that the lowest selected row opens the slot the row
                    ' above it moves into.
                    For k = idxs.Count - 1 To 0 Step -1
                        Dim i As Integer = idxs(k)
                        If i < _rows.Count - 1 AndAlso Not selSet.Contains(i + 1) Then
                            Dim t = _rows(i)
                            _rows(i) = _rows(i + 1)
                            _rows(i + 1) = t
                            selSet.Remove(i) : selSet.Add(i + 1)
                            selRows.Add(t)
                        Else
                            selRows.Add(_rows(i))
                        End If
                    Next
                End If
                ' Rows were swapped in place, so the display is refreshed and the moved arrays are
                ' reselected by reference.
                SyncCount(True) : SelectByRefs(selRows)
                Return If(dir_ < 0, "选中块已上移一行", "选中块已下移一行") & "（当前选中 " & SafeSelCount().ToString() & " 行）"
            End Function
            ''' <summary>选中行集中至首个选中位置</summary>
            Public Function GatherRows() As String
                If _rows Is Nothing OrElse _rows.Count = 0 Then Return "列表为空"
                ' With fewer than two rows selected there is nothing to gather.
                Dim idxs = SelectedAsc() : If idxs.Count < 2 Then Return "选中不足 2 行"
                Dim selSet As New HashSet(Of Integer)(idxs), sel As New List(Of String())(), rest As New List(Of String())()
                ' Counts the unselected rows before the first selected one, which is where the
                ' gathered block will start.
                Dim beforeFirst As Integer = 0 ' 首个选中行之前的未选中行数
                For i As Integer = 0 To _rows.Count - 1
                    If selSet.Contains(i) Then
                        sel.Add(_rows(i))
                    Else
                        rest.Add(_rows(i))
                        If i < idxs(0) Then beforeFirst += 1
                    End If
                Next
                ' Example: A B C D E with B and D selected gives beforeFirst 1, so the result is
                ' A, B D, C E.
                Dim newRows As New List(Of String())() : newRows.AddRange(rest.GetRange(0, beforeFirst))
                newRows.AddRange(sel) : newRows.AddRange(rest.GetRange(beforeFirst, rest.Count - beforeFirst))
                ReplaceRows(newRows) : SyncCount(True) : SelectByRefs(sel)
                Return "已集中 " & idxs.Count.ToString() & " 行至首个选中位置"
            End Function
            ''' <summary>多列比较器: 逐列比较(数字列可解析值在前)，首个不等列决定结果</summary>
            Private Class MultiKeyComparer
                Implements IComparer(Of String())
                ''' <summary>
                ''' The key columns are 1-based, parallel to _types (numeric flags) and _descs
                ''' (descending flags).
                ''' </summary>
                Private ReadOnly _keys As List(Of Integer)
                Private ReadOnly _types As List(Of Boolean)
                Private ReadOnly _descs As List(Of Boolean)
                Public Sub New(keys As List(Of Integer), types As List(Of Boolean), descs As List(Of Boolean))
                    _keys = keys
                    _types = types
                    _descs = descs
                End Sub
                ''' <summary>
                ''' Keys are compared in priority order, and the first key that differs decides the
                ''' result.
                ''' </summary>
                Public Function Compare(x As String(), y As String()) As Integer Implements IComparer(Of String()).Compare
                    For k As Integer = 0 To _keys.Count - 1
                        Dim a As String = ColAt(x, _keys(k) - 1)
                        Dim b As String = ColAt(y, _keys(k) - 1)
                        Dim r As Integer
                        ' Numeric keys put parsable values before unparsable ones. Two unparsable
                        ' values are compared ordinally as text.
                        If _types(k) Then
                            Dim da, db As Double
                            Dim pa As Boolean = Double.TryParse(a, da)
                            Dim pb As Boolean = Double.TryParse(b, db)
                            If pa AndAlso pb Then
                                r = da.CompareTo(db)
                            ElseIf pa AndAlso Not pb Then
                                r = -1
                            ElseIf Not pa AndAlso pb Then
                                r = 1
                            Else
                                ' Ordinal comparison compares character codes, unlike the
                                ' culture-aware single-column sort.
                                r = String.Compare(a, b, StringComparison.Ordinal)
                            End If
                        Else
                            r = String.Compare(a, b, StringComparison.Ordinal)
                        End If
                        ' Descending only flips a non-zero result, so equal keys still pass to the
                        ' next key.
                        If r <> 0 Then Return If(_descs(k), -r, r)
                    Next
                    Return 0
                End Function
            End Class
        End Class

        ''' <summary>简易单行输入弹窗</summary>
        Private Class LvPromptForm
            Inherits Form
            Private ReadOnly _txt As New TextBox
            Private _result As String = Nothing
            ''' <summary>
            ''' Returns the text on OK, which may be "", or Nothing on Cancel, Escape or closing.
            ''' Callers rely on this to tell cancelling apart from an empty entry.
            ''' </summary>
            Public Shared Function Ask(owner As IWin32Window, title As String, label As String) As String
                ' A new modal form is built on every call; no state carries over between prompts.
                Dim f As New LvPromptForm()
                f.Text = title
                f.StartPosition = FormStartPosition.CenterScreen
                f.FormBorderStyle = FormBorderStyle.FixedDialog
                f.MaximizeBox = False
                f.MinimizeBox = False
                f.ShowInTaskbar = False
                f.ClientSize = New Size(360, 128)
                ' Multi-line labels (split on CRLF or LF) enlarge the dialog so all prompt lines
                ' are visible.
                Dim lines As Integer = 1
                Try
                    lines = label.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Length
                Catch
                End Try
                ' Each line beyond the first adds 18 pixels. For example, a six-line label adds
                ' 90, shifting the text box and buttons down by 90.
                Dim extra As Integer = If(lines > 1, 18 * (lines - 1), 0)
                Dim lbl As New System.Windows.Forms.Label()
                lbl.Text = label
                lbl.SetBounds(12, 14, 336, 20 + extra)
                f.Controls.Add(lbl)
                If extra > 0 Then f.ClientSize = New Size(360, 128 + extra)
                f._txt.SetBounds(12, 40 + extra, 336, 24)
                f.Controls.Add(f._txt)
                ' The buttons' DialogResult values close the modal form, so no click handlers are
                ' needed.
                Dim ok As New Button() : ok.Text = "确定" : ok.DialogResult = DialogResult.OK : ok.SetBounds(184, 82 + extra, 75, 28) : f.Controls.Add(ok)
                Dim cancel As New Button() : cancel.Text = "取消" : cancel.DialogResult = DialogResult.Cancel : cancel.SetBounds(272, 82 + extra, 75, 28) : f.Controls.Add(cancel)
                ' Enter triggers OK and Escape triggers Cancel.
                f.AcceptButton = ok : f.CancelButton = cancel
                ' With an owner the dialog stays above the calling window; without one it is shown
                ' unowned.
                If owner IsNot Nothing Then
                    If f.ShowDialog(owner) = DialogResult.OK Then Return f._txt.Text
                Else
                    If f.ShowDialog() = DialogResult.OK Then Return f._txt.Text
                End If
                ' Reached on Cancel or close, so the caller sees Nothing.
                Return Nothing
            End Function
        End Class
    End Class
End Namespace
