' Applies and undoes mouse-hover "flash" styling on form controls by late-bound property writes.
' The colours, borders, font weight and position it sets depend on the control's type and on
' keywords in its Tag. The field _hoverItem acts as a latch: each flash entry point returns early
' while it is nonzero and sets it to 1 once a control is handled. _hoverPrevCtrl records the
' flashed control, so HoverRestoreCustomButton can restore it from the state saved by
' HoverSaveSnapshot. HoverHighlightRelated extends a flash to other controls named in the Tag
' (mode 1) and undoes it (mode 2). HoverIsCustomButton classifies controls by Tag or by their
' geometry.
Imports System.Runtime.InteropServices

Namespace ThemeManager
Partial Public Class ThemeManager
    Implements IThemeManager

#Region "Module-level state (mirror of VBA MODULE 25)"

#End Region

#Region "MODULE 25: UserForm_MouseMove"

    ''' <summary>
    ''' 通用单一控件闪烁处理 - 将不同控件的闪烁逻辑汇集于一处
    ''' </summary>
    Private Sub HoverFlashSingleControl(ctrl As Object, ctrlType As String)
        Try
            _hoverPrevCtrl = ctrl
            ' A nonzero latch means a flash is already active, so nothing else is changed until
            ' something resets it to 0.
            If _hoverItem <> 0 Then Return

            ' 检查是否免闪烁
            Dim flashTag As String = HoverSafeGetStr(ctrl, "Tag")
            ' Exempt controls get no snapshot and no colour change, but they still highlight
            ' related controls, show their tooltip and set the latch.
            If HoverIsFlashExempt(flashTag) Then
                HoverHighlightRelated(ctrl, 1)
                If flashTag <> "" Then HoverShowTooltip(ctrl, 1, "")
                _hoverItem = 1
                Return
            End If

            ' The snapshot is taken before any property write so that restoring returns the
            ' control to its pre-hover state.
            HoverSaveSnapshot(ctrl)
            Dim colors As Object() = HoverGetColorCard()

            ' 计算亮背景色
            _hoverIsLightYellow = HoverIsLightYellow()
            ' In light-yellow mode the hover background is derived from the base colour
            ' (AdjustColor by 40). The darkened font colour is written back into _hoverColors(1),
            ' so later reads of that slot see the adjusted value.
            If _hoverIsLightYellow Then
                _hoverLightBackColor = AdjustColor(_hoverColors(0), 40)
                ' 亮黄时同步加深字体颜色，保证对比度可读
                _hoverColors(1) = AdjustColor(_hoverColors(1), 6)
            Else
                _hoverLightBackColor = _hoverColors(10)
            End If

            ' 提示
            Dim tipTag As String = HoverSafeGetStr(ctrl, "Tag")
            ' The Tag is read again here; it is the same text as flashTag.
            If tipTag <> "" Then HoverShowTooltip(ctrl, 1, "")

            ' 统计区过滤器
            If HoverIsFilterStatsComponent(ctrl, 1) Then
                ' Do nothing
            ElseIf ctrlType = "CheckBox" OrElse ctrlType = "OptionButton" Then
                ' 非主题框内勾选框：改 ForeColor=31232 + 加亮底色 + 加粗文字
                If Not HoverIsThemeFrameControl(ctrl) Then
                    HoverSafeSet(ctrl, "ForeColor", 31232)
                    HoverSafeSet(ctrl, "BackColor", CInt(_hoverColors(10)))
                    HoverSafeSetFontProp(ctrl, "Bold", True)
                Else
                    ' Check boxes inside a theme frame get no colour change, only SpecialEffect 0.
                    HoverSafeSet(ctrl, "SpecialEffect", 0)
                End If
                HoverSafeSet(ctrl, "TextAlign", 2)
                _hoverPrevCtrl = ctrl
                _hoverItem = 1
            ElseIf ctrlType = "Label" Then
                HoverFlashLabel(ctrl, colors)
                _hoverPrevCtrl = ctrl
                _hoverItem = 1
            ElseIf ctrlType = "Frame" Then
                If HoverIsRotateButtonGroup(ctrl) Then
                    HoverSafeSet(ctrl, "BorderStyle", 1)
                    HoverSafeSet(ctrl, "BorderColor", CInt(_hoverColors(7)))
                    _hoverPrevCtrl = ctrl
                    _hoverItem = 1
                End If
            ElseIf ctrlType = "CommandButton" Then
                ' Buttons take the card's colour from the local colors array, not from
                ' _hoverColors.
                Dim btnColor As Integer = CInt(colors(2))
                HoverSafeSet(ctrl, "BackColor", btnColor)
                _hoverPrevCtrl = ctrl
                _hoverItem = 1
            ElseIf HoverIsTextInList(ctrlType, "TextBox,ComboBox,ListBox", 2, 1) Then
                HoverFlashTextBoxComboList(ctrl, ctrlType)
                ' _hoverPrevCtrl is not reassigned in this branch because it was already set to
                ' ctrl on entry.
                _hoverItem = 1
            End If

            ' executeFontStyleTooltip：按提示匹配字体样式
            If tipTag.Contains("字体加粗") Then
                ' Bold is tested first, so a Tag containing both keywords only turns on bold. This
                ' runs for every non-exempt control type, after the type-specific styling.
                HoverSafeSetFontProp(ctrl, "Bold", True)
            ElseIf tipTag.Contains("字体倾斜") Then
                HoverSafeSetFontProp(ctrl, "Italic", True)
            End If

            ' 调用关联控件闪烁处理
            HoverHighlightRelated(_hoverPrevCtrl, 1)
        Catch ex As Exception
            ' Exceptions are not rethrown; the message is kept in _hoverDiagnostic, and any latch
            ' already set stays set.
            _hoverDiagnostic = $"闪烁异常({ctrlType}): {ex.GetType().Name}: {ex.Message}"
        End Try
    End Sub

    ''' <summary>
    ''' Label 控件的闪烁处理
    ''' </summary>
    Private Sub HoverFlashLabel(ctrl As Object, colorS() As Object)
        ' Labels fall into three kinds: MultiPage tab labels, labels belonging to a check box, and
        ' plain labels. Each kind sets BackStyle 1 first so that the new BackColor is visible.
        Dim tag As String = HoverSafeGetStr(ctrl, "Tag")
        Dim captionText As String = HoverSafeGetStr(ctrl, "Caption")

        If HoverIsMultiPageLabel(ctrl) Then
            ' MultiPage选项标签
            HoverSafeSet(ctrl, "BackStyle", 1)
            ' Only the captions "增值功能" and "验证检测" get the light background and also recolour
            ' Frame233's border; other tab labels use _hoverColors(4).
            If Not HoverIsTextInList(captionText, "增值功能,验证检测", 1, 1) Then
                HoverSafeSet(ctrl, "BackColor", CInt(_hoverColors(4)))
            Else
                HoverSafeSet(ctrl, "BackColor", _hoverLightBackColor)
                ' Frame233边框
                Dim frame233Obj = HoverSafeGetProp(_cache.GetForm(), "Frame233")
                ' Frame233 is looked up by name on the cached form and skipped when it is absent.
                If frame233Obj IsNot Nothing Then HoverSafeSet(frame233Obj, "BorderColor", CInt(_hoverColors(3)))
            End If
            ' Tab-label borders appear only in light-yellow mode, and only when the Tag lacks
            ' "不显示边框".
            If Not tag.Contains("不显示边框") AndAlso _hoverIsLightYellow Then
                HoverSafeSet(ctrl, "BorderStyle", 1)
                HoverSafeSet(ctrl, "BorderColor", CInt(_hoverColors(6)))
            End If
        ElseIf HoverIsCheckboxLabel(ctrl) Then
            ' 复选框对应标签
            HoverSafeSet(ctrl, "BackStyle", 1)
            If Not tag.Contains("不改背景色") Then
                HoverSafeSet(ctrl, "BackColor", _hoverLightBackColor)
            End If
            ' Check-box labels ignore "不显示边框"; their border depends on light-yellow mode alone.
            If _hoverIsLightYellow Then
                HoverSafeSet(ctrl, "BorderStyle", 1)
                HoverSafeSet(ctrl, "BorderColor", CInt(_hoverColors(7)))
            End If
        Else
            ' 普通标签
            HoverSafeSet(ctrl, "BackStyle", 1)
            If Not tag.Contains("不改背景色") Then
                HoverSafeSet(ctrl, "BackColor", _hoverLightBackColor)
            End If
            ' Plain labels honour both Tag opt-outs independently.
            If Not tag.Contains("不显示边框") Then
                If _hoverIsLightYellow Then
                    HoverSafeSet(ctrl, "BorderStyle", 1)
                    HoverSafeSet(ctrl, "BorderColor", CInt(_hoverColors(7)))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' TextBox/ComboBox/ListBox 的闪烁处理
    ''' </summary>
    Private Sub HoverFlashTextBoxComboList(ctrl As Object, ctrlType As String)
        Dim tag As String = HoverSafeGetStr(ctrl, "Tag")
        ' Three size cases. Under 3 wide, nothing is coloured. Height 40 or less, or a
        ' "闪烁"/"多选复合框" Tag, gets background and border. Anything else gets only a border colour.
        ' For example, a 60-high TextBox with no such Tag falls to the border-only branch.
        Dim w As Single = HoverSafeGetFloat(ctrl, "Width")
        If w < 3 Then
            ' 过窄控件不改颜色
        ElseIf HoverSafeGetFloat(ctrl, "Height") <= 40 OrElse tag.Contains("闪烁") OrElse tag.Contains("多选复合框") Then
            ' 高度<=40，或Tag含"闪烁"/"多选复合框"：改底色与边框
            Dim ctrlValue As String = HoverSafeGetStr(ctrl, "Value")
            ' A Value containing "组" marks a group control. Its border is set even outside
            ' light-yellow mode, and only a ListBox also gets _hoverColors(10) as background.
            If Not ctrlValue.Contains("组") Then
                HoverSafeSet(ctrl, "BackColor", AdjustColor(_hoverColors(0), 4))
                If Not tag.Contains("不显示边框") Then
                    If _hoverIsLightYellow Then
                        HoverSafeSet(ctrl, "BorderStyle", 1)
                        HoverSafeSet(ctrl, "BorderColor", CInt(_hoverColors(7)))
                    End If
                End If
            Else
                ' 组控件 ListBox 亮色近白背景色
                If Not tag.Contains("不显示边框") Then
                    HoverSafeSet(ctrl, "BorderStyle", 1)
                    HoverSafeSet(ctrl, "BorderColor", CInt(_hoverColors(7)))
                End If
                If ctrlType = "ListBox" Then HoverSafeSet(ctrl, "BackColor", CInt(_hoverColors(10)))
            End If
        Else
            ' 其余：非复选文本框只改边框色
            If Not tag.Contains("不显示边框") AndAlso Not HoverIsCheckboxTextBox(ctrl) Then
                ' Check-box text boxes are left unchanged in the border-only case.
                HoverSafeSet(ctrl, "BorderColor", CInt(_hoverColors(7)))
            End If
        End If

        If tag.Contains("多选复合框") Then
            ' The tooltip shows list item 0 as the current selection.
            Dim currVal As String = HoverSafeGetListItem(ctrl, 0)
            HoverShowTooltip(ctrl, 1, "尾  当前选择：" & currVal)
        ElseIf tag.Contains("随窗体") Then
            ' "随窗体" runs after the colour branches, so it overrides any hover background with the
            ' base colour _hoverColors(0) and clears bold.
            HoverSafeSetFontProp(ctrl, "Bold", False)
            HoverSafeSet(ctrl, "BackColor", CInt(_hoverColors(0)))
        End If

        ' The parent frame is flashed as well, unless the Tag contains "自制标签".
        If Not tag.Contains("自制标签") Then HoverSyncParentFrameFlash(ctrl)
        _hoverItem = 1
    End Sub

    ''' <summary>
    ''' 恢复已闪烁的自制按钮 — 使其回弹到原位
    ''' </summary>
    Private Sub HoverRestoreCustomButton()
        ' With no recorded control there is nothing to restore.
        If _hoverPrevCtrl Is Nothing Then Return
        Dim prev As Object = _hoverPrevCtrl
        Try
            ' The control's own snapshot is restored first, then its tooltip, then related
            ' controls (mode 2), then the UX resets. An exception part-way is swallowed, leaving
            ' the later steps undone.
            HoverRestoreFromSnapshot(prev)
            ' 按钮特有：恢复 tooltip
            HoverShowTooltip(prev, 2, "")
            ' 恢复关联控件（modeCode=2）
            HoverHighlightRelated(prev, 2)
            ' 恢复交互重置
            HoverRestoreUxResets(prev, HoverSafeTypeName(prev))
        Catch ex As Exception
            ' ignore
        End Try
    End Sub

    ''' <summary>
    ''' 自制按钮闪烁
    ''' </summary>
    Private Sub HoverFlashCustomButton(ctrl As Object)
        Try
            ' 进入闪烁前保存当前控件，并保存按钮的父控件
            _hoverPrevCtrl = ctrl
            ' The parent is read before the latch check, so it reflects the current control even
            ' when the method then returns.
            Dim btnParent As Object = HoverSafeGetProp(ctrl, "Parent")
            If _hoverItem <> 0 Then Return

            Dim btnTag As String = HoverSafeGetStr(ctrl, "Tag")
            ' 闪烁免除的按钮跳过闪烁
            If HoverIsFlashExempt(btnTag) Then
                ' Unlike the general path, exempt custom buttons do not highlight related
                ' controls.
                If btnTag <> "" Then HoverShowTooltip(ctrl, 1, "")
                _hoverItem = 1
                Return
            End If

            HoverSaveSnapshot(ctrl)
            Dim colors As Object() = HoverGetColorCard()

            ' 按钮背景色
            Dim btnBg As Boolean = ((GetChecked("色卡")) = "随窗体")
            ' The "色卡" option set to "随窗体" switches to slot 8 and a fixed grey foreground;
            ' otherwise card slots 2 and 3 are used.
            If Not btnBg Then
                _hoverBtnBackColor = _hoverColors(2)
                _hoverBtnForeColor = _hoverColors(3)
            Else
                ' 随窗体时 textMouseMoveAtControlColor = &H787878
                _hoverBtnBackColor = _hoverColors(8)
                _hoverBtnForeColor = &H787878
            End If

            ' The latch is set before the visual changes, so an exception below still leaves the
            ' button latched.
            _hoverItem = 1

            ' 显示提示
            Dim btnTip As String = HoverSafeGetStr(ctrl, "Tag")
            If btnTip <> "" Then HoverShowTooltip(ctrl, 1, "")
            ' 调用关联控件闪烁处理
            HoverHighlightRelated(_hoverPrevCtrl, 1)

            ' 按钮特效：上移1像素
            HoverSafeSet(ctrl, "Top", HoverSafeGetFloat(ctrl, "Top") - 1)
            ' The button is raised 1 unit by lowering its Top, then recoloured.
            HoverSafeSet(ctrl, "BackColor", _hoverBtnBackColor)

            ' 闪烁时同时改变按钮父控件边框颜色
            If btnParent IsNot Nothing Then
                ' The containing frame is tinted too, with its border from slot 7 and its
                ' background from the card's button colour.
                HoverSafeSet(btnParent, "BorderColor", CInt(_hoverColors(7)))
                ' 父控件底色取色卡按钮色
                HoverSafeSet(btnParent, "BackColor", CInt(colors(2)))
            End If

            ' executeFontStyleTooltip：自制按钮的字体样式
            If btnTip.Contains("字体加粗") Then
                HoverSafeSetFontProp(ctrl, "Bold", True)
            ElseIf btnTip.Contains("字体倾斜") Then
                HoverSafeSetFontProp(ctrl, "Italic", True)
            End If
        Catch ex As Exception
            ' ignore
        End Try
    End Sub

    ''' <summary>
    ''' MODULE 25：关联控件突出显示 - hoverExecuteHighlightRelatedFormControlWhenMouseMoveAtControl
    ''' Tag 中 "关联突出显示" 后跟控件缩写列表，鼠标悬停时加深这些控件的边框与背景颜色
    ''' </summary>
    ''' <param name="ctrl">触发控件</param>
    ''' <param name="mode">1=闪烁突出 2=闪烁恢复</param>
    Private Sub HoverHighlightRelated(ctrl As Object, mode As Integer)
        If ctrl Is Nothing Then Return
        Try
            ' VBA 关联突出显示格式：abbrev//tooltip 或 abbrev；tooltip
            ' 只提取缩写部分（控件名），不含提示文字
            Dim tagString As String = HoverSafeGetStr(ctrl, "Tag")
            If Not tagString.Contains("关联突出显示") Then Return
            Dim tagIdx As Integer = tagString.IndexOf("关联突出显示")
            If tagIdx < 0 Then Return
            ' Everything after the keyword is parsed. For example, "关联突出显示bt1、ck2//提示" gives
            ' rawList "bt1,ck2,提示"; bt1 and ck2 pass the regex, 提示 is dropped, and abbrevList
            ' becomes ",bt1,ck2" with a leading comma.
            Dim afterTag As String = tagString.Substring(tagIdx + "关联突出显示".Length)
            ' 将 // ； ; 、 统一为逗号分隔
            Dim rawList As String = afterTag.Replace("//", ",").Replace("；", ",").Replace(";", ",").Replace("、", ",")
            ' 逐段提取：只保留看起来像缩写的部分（1-2字母+数字，且不含汉字）
            Dim abbrevList As String = ""
            For Each seg In rawList.Split(","c)
                ' The match is tested on lower case, so "JL1" passes as "jl1". "btn1" fails
                ' because it has three letters before the digits.
                seg = seg.Trim()
                ' 缩写格式：1-2个拉丁字母+数字，如 bt1, ck2, JL1, c1
                If System.Text.RegularExpressions.Regex.IsMatch(seg.ToLower(), "^[a-z]{1,2}\d+$") Then
                    abbrevList &= "," & seg
                End If
            Next
            If abbrevList = "" Then Return
            Dim formObj = _cache.GetForm()
            If formObj Is Nothing Then Return
            ' Controls is fetched late-bound, because the form is held as Object.
            Dim ctrls = CallByName(formObj, "Controls", CallType.Get)
            If ctrls Is Nothing Then Return
            Dim colorCard As Object() = HoverGetColorCard()
            For Each refName As String In HoverParseControlAbbreviations(abbrevList)
                Dim refCtrl As Object = HoverTryGetFormControl(ctrls, refName)
                If refCtrl Is Nothing Then Continue For
                If mode = 1 Then
                    ' Each related control is snapshotted before it is changed, so that mode 2 can
                    ' restore it.
                    HoverSaveSnapshot(refCtrl)
                    ' HoverSaveSnapshot 已保存原始状态，此处直接设置高亮边框
                    Dim refTag As String = HoverSafeGetStr(refCtrl, "Tag")
                    Dim refCtrlType As String = HoverSafeTypeName(refCtrl)
                    HoverSafeSet(refCtrl, "BorderStyle", 1)  ' fmBorderStyleSingle
                    If Not refTag.Contains("自制按钮组") Then
                        ' Ordinary related controls get a border 10 darker than the base colour.
                        ' Check boxes also get a background 6 darker, and command buttons get the
                        ' card's button colour.
                        HoverSafeSet(refCtrl, "BorderColor", AdjustColor(_hoverColors(0), -10))
                        If refCtrlType = "CheckBox" Then
                            HoverSafeSet(refCtrl, "BackColor", AdjustColor(_hoverColors(0), -6))
                        ElseIf refCtrlType = "CommandButton" Then
                            HoverSafeSet(refCtrl, "BackColor", CInt(colorCard(2)))
                        End If
                    Else
                        HoverSafeSet(refCtrl, "BackColor", CInt(_hoverColors(0)))
                        HoverSafeSet(refCtrl, "BorderColor", CInt(_hoverColors(7)))
                        ' 自制按钮组：第一个按钮 Top 设为 3（高度>21 时为 5）
                        Dim btnH As Integer = If(HoverSafeGetFloat(refCtrl, "Height") > 21, 5, 3)
                        Dim btnCtrls = HoverSafeGetProp(refCtrl, "Controls")
                        If btnCtrls IsNot Nothing AndAlso HoverSafeCount(btnCtrls) > 0 Then
                            HoverSafeSet(HoverSafeItem(btnCtrls, 0), "Top", CSng(btnH))
                        End If
                    End If
                ElseIf mode = 2 Then
                    ' Modes other than 1 and 2 change nothing.
                    HoverRestoreFromSnapshot(refCtrl)
                End If
            Next
        Catch ex As Exception
            ' ignore
        End Try
    End Sub

    ''' <summary>
    ''' MODULE 25：自制按钮识别 - isCustomButton
    ''' 自制按钮特征：
    '''   1. Tag 含 自制按钮组
    '''   2. 宽≤120, 高≤50, 且是贴住 Frame 左上角并覆盖其高度的 Label（背景条）
    '''      或是内含这样一个 Label 的 Frame（装饰性按钮容器）
    ''' </summary>
    Private Function HoverIsCustomButton(ctrl As Object) As Boolean
        If ctrl Is Nothing Then Return False
        Try
            Dim tag As String = HoverSafeGetStr(ctrl, "Tag")
            ' The Tag match is checked before the size limits, so a tagged control counts as a
            ' custom button at any size.
            If tag.Contains("自制按钮组") Then Return True
            Dim w As Single = HoverSafeGetFloat(ctrl, "Width")
            Dim h As Single = HoverSafeGetFloat(ctrl, "Height")
            If w > 120 OrElse h > 50 Then Return False
            ' 情形1：背景 Label：Left=0 Top<=8 Top+Height>=Frame.Height
            Dim typeName As String = HoverSafeTypeName(ctrl)
            If typeName = "Label" Then
                Dim parentObj = HoverSafeGetProp(ctrl, "Parent")
                If parentObj IsNot Nothing AndAlso HoverSafeTypeName(parentObj) = "Frame" Then
                    Dim lLeft As Single = HoverSafeGetFloat(ctrl, "Left")
                    Dim lTop As Single = HoverSafeGetFloat(ctrl, "Top")
                    Dim parentH As Single = HoverSafeGetFloat(parentObj, "Height")
                    ' The label must sit at the frame's left edge and reach its bottom. For
                    ' example, Top 2 and Height 20 in a 22-high frame gives 22 >= 22, which is
                    ' true.
                    If lLeft = 0 AndAlso lTop <= 8 AndAlso h + lTop >= parentH Then Return True
                End If
            ' 情形2：Frame 自制按钮：左上角背景标签 Left=0 Top<=8 Top+Height>=按钮高度
            ElseIf typeName = "Frame" Then
                Dim controlsObj = HoverSafeGetProp(ctrl, "Controls")
                If controlsObj IsNot Nothing Then
                    Dim cnt As Integer = HoverSafeCount(controlsObj)
                    For i As Integer = 0 To cnt - 1
                        Dim item = HoverSafeItem(controlsObj, i)
                        If item IsNot Nothing AndAlso HoverSafeTypeName(item) = "Label" Then
                            Dim pName As String = HoverSafeGetName(HoverSafeGetProp(item, "Parent"))
                            ' 检查 Label 的 Parent 是否为当前 Frame
                            If pName = HoverSafeGetName(ctrl) Then
                                Dim lLeft As Single = HoverSafeGetFloat(item, "Left")
                                Dim lTop As Single = HoverSafeGetFloat(item, "Top")
                                Dim lHeight As Single = HoverSafeGetFloat(item, "Height")
                                Dim btnHeight As Single = HoverSafeGetFloat(ctrl, "Height")
                                If lLeft = 0 AndAlso lTop <= 8 AndAlso lHeight + lTop >= btnHeight Then
                                    ' 背景 Label
                                    Return True
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            Return False
        Catch
            ' Any failure while probing properties classifies the control as not a custom button.
            Return False
        End Try
    End Function

#End Region

End Class
End Namespace
