' Tracks mouse movement over the controls of a cached form and gives hover feedback through the
' COM-visible IThemeManager interface. ProcessMouseMove checks initialization and form visibility
' and refreshes the color cache. When the 关闭动效 switch is on it only swaps tooltips; otherwise it
' restores the previously hovered control and then flashes the new one. HoverSaveSnapshot records
' a control's visual properties in _snapshots by name, and HoverRestoreFromSnapshot writes them
' back and drops the entry, so each save and restore pair up per name. _hoverPrevCtrl and
' _hoverItem carry the hover state between calls, and _hoverDiagnostic describes the outcome of
' the latest call.
Imports System.Runtime.InteropServices

Namespace ThemeManager
<Guid("D5E6F7A8-B9C0-1234-5678-9ABCDEF01234"), ClassInterface(ClassInterfaceType.None), ProgId("VelreDex.ThemeManager"), ComVisible(True)>
Partial Public Class ThemeManager
    Implements IThemeManager

    ' 鼠标移动主接口：打表保存原始颜色 → 还原上一个控件或组件 → 改变当前控件或组件颜色为浅黄 → 显示Label提示信息
    Private _hoverDiagnostic As String = ""
    ''' <summary>
    ''' The control handled by the previous call, kept across calls so it can be restored once the
    ''' mouse reaches a control with a different name.
    ''' </summary>
    Private _hoverPrevCtrl As Object
    ''' <summary>
    ''' Hover marker for _hoverPrevCtrl: ProcessMouseMove resets it to 0 before a restore, and
    ''' HoverRestoreSingleControl only acts when it is 0.
    ''' </summary>
    Private _hoverItem As Integer = 0
    Private _hoverColors As Object()
    Private _hoverLightBackColor As Integer
    Private _hoverBtnBackColor As Integer
    Private _hoverBtnForeColor As Integer
    Private _hoverIsLightYellow As Boolean

    ' 控件属性快照（按控件名称保存）
    Private _snapshots As New Dictionary(Of String, HoverSnap)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Win32 WM_SETREDRAW message number, sent through the SendMessage import declared below.
    ''' </summary>
    Private Const WM_SETREDRAW As Integer = 11
    Private _freezeCount As Integer = 0
    Private _freezeHwnd As IntPtr = IntPtr.Zero
    Private _freezeForm As Object = Nothing
    Private _cache As New Global.VelreDex.FormControlCache.FormControlCache()
    Private _eh As New Global.VelreDex.ExcelHelper.ExcelHelper()
    ''' <summary>
    ''' Keys in this and the following name-keyed dictionaries match without regard to letter case.
    ''' </summary>
    Private _state As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
    Private _colors As New Dictionary(Of String, Long())(StringComparer.OrdinalIgnoreCase)
    Private _ctrlMap As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private _mainFrame As Object
    Private _storageSheet As Object
    Private _storageCell As Object
    Private _initialized As Boolean = False
    Private _anchorCell As Object = Nothing
    Private _mainMultiPage As Object
    Private _headerFrame As Object
    Private _headerCtrlOrder As List(Of Object)
    Private _subHeaderFrames As List(Of Object)
    Private _subHeaderCtrlOrder As New Dictionary(Of Object, List(Of Object))()
    ''' <summary>
    ''' Starts equal to the first value of the 随窗体 card preset and to the 浅蓝 system preset.
    ''' </summary>
    Private _systemBackColor As Long = 16115419L
    Private _systemForeColor As Long = 0L

    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Private Shared Function SendMessage(hWnd As IntPtr, Msg As Integer, wParam As Integer, lParam As Integer) As Integer
    End Function

    ''' <summary>
    ''' Each of these thirteen names is also a key of CardColorPresets, so a selected card item can
    ''' always be looked up there.
    ''' </summary>
    Private Shared ReadOnly CardItems As String() = {"组1", "组2", "组3", "组4", "组5", "组6", "组7", "组8", "组9", "组10", "组11", "组12", "随窗体"}
    Private Shared ReadOnly PositionItems As String() = {"顶部", "底部", "左部", "右部"}
    Private Shared ReadOnly StyleItems As String() = {"标签", "按钮", "扁平"}
    Private Shared ReadOnly SwitchItems As String() = {"显示窗体边框线", "关闭动效"}

    ''' <summary>
    ''' Maps each option group name to its item list; SwitchItems is held separately and is not part
    ''' of this table.
    ''' </summary>
    Private Shared ReadOnly GroupDefs As New Dictionary(Of String, String()) From {
        {"色卡", CardItems},
        {"位置", PositionItems},
        {"风格", StyleItems}
    }

    ''' <summary>
    ''' Each card name maps to a two-element Long array holding a pair of color values for that
    ''' card.
    ''' </summary>
    Private Shared ReadOnly CardColorPresets As New Dictionary(Of String, Long()) From {
        {"组1", New Long() {15591651L, 16384L}},
        {"组2", New Long() {32768L, 16777215L}},
        {"组3", New Long() {8421376L, 16777215L}},
        {"组4", New Long() {12615808L, 16777215L}},
        {"组5", New Long() {16749000L, 16777215L}},
        {"组6", New Long() {5415843L, 16777215L}},
        {"组7", New Long() {3986040L, 16777215L}},
        {"组8", New Long() {4699849L, 16777215L}},
        {"组9", New Long() {16777215L, 2971993L}},
        {"组10", New Long() {12954975L, 16777215L}},
        {"组11", New Long() {15527148L, 2971993L}},
        {"组12", New Long() {1617626L, 16777215L}},
        {"随窗体", New Long() {16115419L, 11707498L}}
    }

    Private Shared ReadOnly SystemColorPresets As New Dictionary(Of String, Long) From {
        {"默认", 16448250L},
        {"浅灰", 15790320L},
        {"浅绿", 14409687L},
        {"浅蓝", 16115419L},
        {"浅紫", 15654620L},
        {"浅粉", 16768491L},
        {"浅黄", 15793662L}
    }

    ''' <summary>
    ''' Lists the same seven keys as SystemColorPresets in a fixed sequence, which enumerating a
    ''' Dictionary does not promise.
    ''' </summary>
    Private Shared ReadOnly SystemColorOrder As String() = {"默认", "浅灰", "浅绿", "浅蓝", "浅紫", "浅粉", "浅黄"}

#Region "鼠标事件"

    ''' <summary>
    ''' Text of the latest ProcessMouseMove outcome; it is not changed when ele is Nothing or when
    ''' the form is hidden.
    ''' </summary>
    Public ReadOnly Property HoverDiagnostic As String Implements IThemeManager.HoverDiagnostic
        Get
            Return _hoverDiagnostic
        End Get
    End Property

    ''' <summary>
    ''' Returns True when the hover was handled and False when it was skipped or an exception was
    ''' caught, in which case HoverDiagnostic holds the reason.
    ''' </summary>
    Public Function ProcessMouseMove(Optional ele As Object = Nothing, Optional mode As Integer = 1,
                                     Optional Button As Integer = 0, Optional Shift As Integer = 0,
                                     Optional X As Single = 0, Optional Y As Single = 0,
                                     Optional ts As Boolean = False) As Boolean Implements IThemeManager.ProcessMouseMove
        If ele Is Nothing Then Return False
        Try
            If Not _initialized Then
                _hoverDiagnostic = "未初始化: _initialized=False, 请先调用 tm.Init"
                Return False
            End If
            ' Init must have run first, since the form comes from _cache and nothing is done
            ' without it.
            Dim frm = _cache.GetForm()
            If frm Is Nothing Then
                _hoverDiagnostic = "窗体未找到: _cache.GetForm()=Nothing"
                Return False
            End If
            ' A hidden form ends the call quietly, without updating the diagnostic text.
            If Not HoverSafeGetBool(frm, "Visible", True) Then Return False

            '按需检查所选调色板与系统色，若改变则更新缓存
            HoverRefreshColorCache()

            ' 模式识别：有自制按钮组结构的标签、Frame或按钮为自制按钮组，其余为单一控件
            Dim mode_text As String = If(HoverIsCustomButton(ele), "自制按钮组", "单一控件")

            ' ── 关闭动效分支: 仅显示提示语, 不打表不改色 ──
            If GetSwitch("关闭动效") Then
                _hoverDiagnostic = "关闭动效已勾选，仅显示提示语"

                ' With effects off, moving onto a different control clears the tooltip on
                ' _hoverPrevCtrl and shows the one for ele, which is then stored in
                ' _hoverPrevCtrl. Further moves over the same control change nothing.
                Dim offPrevName As String = HoverSafeGetName(_hoverPrevCtrl)
                ' Names, not object references, decide whether the mouse moved to another control,
                ' so two controls sharing a name are treated as the same one.
                Dim offEleName As String = HoverSafeGetName(ele)
                If _hoverItem = 0 OrElse offPrevName <> offEleName Then
                    '此时鼠标移入新的控件，_hoverPrevCtrl指向上一个控件，这时之前显示的控件提示清除
                    If _hoverItem <> 0 AndAlso _hoverPrevCtrl IsNot Nothing Then
                        HoverHighlightRelated(_hoverPrevCtrl, 2)
                        HoverShowTooltip(_hoverPrevCtrl, 2, "")
                    End If
                    '鼠标移入的控件显示浅黄提示
                    HoverHighlightRelated(ele, 1)
                    HoverShowTooltip(ele, 1, "")
                    _hoverPrevCtrl = ele
                    _hoverItem = 1 ' 可以选择是否保存当前选中标记
                End If
                Return True
            End If

            '标签处理：如果是带关键字标签，则根据关键字决定其闪烁行为
            HoverProcessTagKeywords(ele)

            ' ── 动效分支: 打表 → 还原PrevCtrl → 改变颜色 ──
            Dim typeName As String = HoverSafeTypeName(ele)

            Dim prevName As String = HoverSafeGetName(_hoverPrevCtrl)          '第一次输入时prevName为空
            Dim eleName As String = HoverSafeGetName(ele)

            '交换焦点还原_hoverPrevCtrl
            If prevName <> "" AndAlso prevName <> eleName Then
                ' Resetting the marker must come before the restore calls, because
                ' HoverRestoreSingleControl does nothing unless _hoverItem is 0.
                _hoverItem = 0

                Dim prevType As String = HoverSafeTypeName(_hoverPrevCtrl)
                ' The path is chosen from the previous control's own kind, not from the new one,
                ' so a custom button group is restored by HoverRestoreCustomButton even when the
                ' mouse now sits on a single control.
                Dim prevIsCustomButton As Boolean = HoverIsCustomButton(_hoverPrevCtrl)
                If prevIsCustomButton Then
                    HoverRestoreCustomButton()
                Else
                    HoverRestoreSingleControl(prevType)
                End If
            End If

            ' This message is written after any restore and before the flash, so a flash failure
            ' can replace it with text that starts with 闪烁异常.
            _hoverDiagnostic = String.Format("ele={0}, type={1}, mode={2}, colors(0)={3}, item={4}, lightYellow={5}",
                HoverSafeGetName(ele), typeName, mode_text, _hoverColors(0), _hoverItem, _hoverIsLightYellow)

            '更改鼠标移入的控件颜色
            If mode_text = "自制按钮组" Then
                HoverFlashCustomButton(ele)
            Else
                HoverFlashSingleControl(ele, typeName)
            End If

            '附加诊断追加完成标记（异常分支已含异常信息，不重复覆盖）
            If Not _hoverDiagnostic.StartsWith("闪烁异常") Then
                _hoverDiagnostic &= String.Format(" → 完成, item={0}", _hoverItem)
            End If

            Return True
        Catch ex As Exception
            ' Any exception from the steps above ends here, so a failed call leaves the exception
            ' type and message as its diagnostic.
            _hoverDiagnostic = String.Format("异常: {0}: {1}", ex.GetType().Name, ex.Message)
            Return False
        End Try
    End Function

    '还原上一个控件的颜色
    '不需要传入颜色，直接读取原来的颜色并还原
    Private Sub HoverRestoreSingleControl(prevType As String)
        ' The steps share one Try, so if tooltip clearing throws, the border, highlight and cursor
        ' resets after it are skipped without notice.
        If _hoverPrevCtrl Is Nothing Then Exit Sub
        Dim obj As Object = _hoverPrevCtrl
        Try
            If _hoverItem = 0 Then

                ' Restoring the snapshot first also removes its entry, so the next flash of this
                ' control can save fresh values.
                HoverRestoreFromSnapshot(obj)                'flash模块在改变控件颜色之前保存了控件各个属性（用于还原）的快照，本模块提供该快照的还原
                HoverShowTooltip(obj, 2, "")                 '清除上一个控件的提示语
                HoverRestoreFrame233Border()                    ' Frame233 边框按 0 恢复
                HoverHighlightRelated(obj, 2)                ' 竖线按 0 恢复
                HoverRestoreUxResets(obj, prevType)          ' TextBox 光标复位
            End If
        Catch
        End Try
    End Sub

#End Region

#Region "闪烁状态管理 (Flash State)"

    ' 保存控件当前属性快照（仅在未保存过时执行）
    Private Sub HoverSaveSnapshot(ctrl As Object)
        If ctrl Is Nothing Then Exit Sub
        Try
            Dim nm As String = HoverSafeGetName(ctrl)
            If nm = "" Then Exit Sub
            ' Because a second save never overwrites the first, repeated flashes keep the values
            ' from before the first highlight, and restore returns to them rather than to a
            ' highlighted color.
            If _snapshots.ContainsKey(nm) Then Exit Sub   ' 已保存过则不覆盖
            Dim snap As New HoverSnap()
            snap.BackColor = HoverSafeGetInt(ctrl, "BackColor")
            snap.BorderColor = HoverSafeGetInt(ctrl, "BorderColor")
            snap.ForeColor = HoverSafeGetInt(ctrl, "ForeColor")
            snap.BorderStyle = HoverSafeGetInt(ctrl, "BorderStyle")
            snap.BackStyle = HoverSafeGetInt(ctrl, "BackStyle")
            snap.SpecialEffect = HoverSafeGetInt(ctrl, "SpecialEffect")
            snap.Top = HoverSafeGetFloat(ctrl, "Top")
            snap.Height = HoverSafeGetFloat(ctrl, "Height")
            snap.TextAlign = HoverSafeGetInt(ctrl, "TextAlign")
            ' Font reads have their own Try, so a control without a Font keeps the default False
            ' for Bold and Italic.
            Try : snap.Bold = CBool(ctrl.Font.Bold) : Catch : End Try
            Try : snap.Italic = CBool(ctrl.Font.Italic) : Catch : End Try
            ' Parent colors and height are captured as well, since the flash may change the
            ' container around the control.
            Dim parent = HoverSafeGetProp(ctrl, "Parent")
            If parent IsNot Nothing Then
                snap.HasParent = True
                snap.ParentBackColor = HoverSafeGetInt(parent, "BackColor")
                snap.ParentBorderColor = HoverSafeGetInt(parent, "BorderColor")
                snap.ParentHeight = HoverSafeGetFloat(parent, "Height")
            End If
            If HoverSafeTypeName(ctrl) = "Frame" Then
                Try
                    Dim ctrls = HoverSafeGetProp(ctrl, "Controls")
                    If ctrls IsNot Nothing AndAlso HoverSafeCount(ctrls) > 0 Then
                        ' Only the first child is checked, and it counts only when its type name
                        ' is Label.
                        Dim childLbl = HoverSafeItem(ctrls, 0)
                        If childLbl IsNot Nothing AndAlso HoverSafeTypeName(childLbl) = "Label" Then
                            snap.HasChildLabel = True
                            snap.ChildLabelTop = HoverSafeGetFloat(childLbl, "Top")
                        End If
                    End If
                Catch
                End Try
            End If
            ' The entry is stored only after every read is done; an exception before this point
            ' leaves no snapshot for the name.
            _snapshots(nm) = snap
        Catch
        End Try
    End Sub

    ' 从快照中还原控件原始状态（仅恢复与当前值不同的属性，避免误覆盖）
    Private Sub HoverRestoreFromSnapshot(ctrl As Object)
        If ctrl Is Nothing Then Exit Sub
        Try
            Dim nm As String = HoverSafeGetName(ctrl)
            If nm = "" Then Exit Sub
            Dim snap As HoverSnap = Nothing
            If Not _snapshots.TryGetValue(nm, snap) Then Exit Sub

            ' ── 仅恢复与快照不一致的属性 ──
            If HoverSafeGetInt(ctrl, "BackColor") <> snap.BackColor Then HoverSafeSet(ctrl, "BackColor", snap.BackColor)
            If HoverSafeGetInt(ctrl, "BorderColor") <> snap.BorderColor Then HoverSafeSet(ctrl, "BorderColor", snap.BorderColor)
            If HoverSafeGetInt(ctrl, "ForeColor") <> snap.ForeColor Then HoverSafeSet(ctrl, "ForeColor", snap.ForeColor)
            If HoverSafeGetInt(ctrl, "BorderStyle") <> snap.BorderStyle Then HoverSafeSet(ctrl, "BorderStyle", snap.BorderStyle)
            If HoverSafeGetInt(ctrl, "BackStyle") <> snap.BackStyle Then HoverSafeSet(ctrl, "BackStyle", snap.BackStyle)
            If HoverSafeGetInt(ctrl, "SpecialEffect") <> snap.SpecialEffect Then HoverSafeSet(ctrl, "SpecialEffect", snap.SpecialEffect)
            ' Float properties use a 0.01 tolerance: with Top 10.005 saved as 10.0 the difference
            ' is 0.005, so nothing is written.
            If Math.Abs(HoverSafeGetFloat(ctrl, "Top") - snap.Top) > 0.01F Then HoverSafeSet(ctrl, "Top", snap.Top)
            If Math.Abs(HoverSafeGetFloat(ctrl, "Height") - snap.Height) > 0.01F Then HoverSafeSet(ctrl, "Height", snap.Height)
            If HoverSafeGetInt(ctrl, "TextAlign") <> snap.TextAlign Then HoverSafeSet(ctrl, "TextAlign", snap.TextAlign)

            ' 字体属性
            Try
                ' Each font property is compared before being set and kept in its own Try, so a
                ' failure on Bold still lets Italic be restored.
                If ctrl.Font.Bold <> snap.Bold Then ctrl.Font.Bold = snap.Bold
            Catch
            End Try
            Try
                If ctrl.Font.Italic <> snap.Italic Then ctrl.Font.Italic = snap.Italic
            Catch
            End Try

            ' 父容器属性
            If snap.HasParent Then
                ' The parent is read again now, so values go to whatever container holds the
                ' control at restore time.
                Dim parent = HoverSafeGetProp(ctrl, "Parent")
                If parent IsNot Nothing Then
                    If HoverSafeGetInt(parent, "BackColor") <> snap.ParentBackColor Then HoverSafeSet(parent, "BackColor", snap.ParentBackColor)
                    If HoverSafeGetInt(parent, "BorderColor") <> snap.ParentBorderColor Then HoverSafeSet(parent, "BorderColor", snap.ParentBorderColor)
                    If Math.Abs(HoverSafeGetFloat(parent, "Height") - snap.ParentHeight) > 0.01F Then HoverSafeSet(parent, "Height", snap.ParentHeight)
                End If
            End If

            ' Frame 子 Label 的 Top（仅 Frame）
            If snap.HasChildLabel Then
                Try
                    Dim ctrls = HoverSafeGetProp(ctrl, "Controls")
                    If ctrls IsNot Nothing AndAlso HoverSafeCount(ctrls) > 0 Then
                        Dim childLbl = HoverSafeItem(ctrls, 0)
                        If childLbl IsNot Nothing AndAlso HoverSafeTypeName(childLbl) = "Label" Then
                            If Math.Abs(HoverSafeGetFloat(childLbl, "Top") - snap.ChildLabelTop) > 0.01F Then HoverSafeSet(childLbl, "Top", snap.ChildLabelTop)
                        End If
                    End If
                Catch
                End Try
            End If
        Catch
        Finally
            ' 恢复完成，从快照中移除该控件
            Dim nmF As String = HoverSafeGetName(ctrl)
            ' Removal in Finally drops the snapshot even when restoring failed, so a failed
            ' restore is never retried from the same entry.
            If nmF <> "" Then _snapshots.Remove(nmF)
        End Try
    End Sub

    ' 上一个控件 UX 收尾：带自制标签标记的 TextBox 光标回到开头
    Private Sub HoverRestoreUxResets(ctrl As Object, ctrlType As String)
        Try
            ' Only a TextBox whose Tag contains 自制标签 has its caret moved back to position 0; other
            ' controls are left alone.
            Dim prevTag As String = HoverSafeGetStr(ctrl, "Tag")
            If ctrlType = "TextBox" AndAlso prevTag.Contains("自制标签") Then HoverSafeSet(ctrl, "SelStart", 0)
        Catch
        End Try
    End Sub

#End Region

#Region "标签分类闪烁"

    '判断标签是否含有免闪烁的关键字

    Private Function HoverIsFlashExempt(tag As String) As Boolean
        ' An empty or Nothing tag is never exempt; otherwise the result is True when the tag
        ' contains 一级框架 anywhere.
        If String.IsNullOrEmpty(tag) Then Return False
        Dim keywords = New String() {"一级框架"}
        For Each kw In keywords
            If tag.Contains(kw) Then Return True
        Next
        Return False
    End Function
#End Region

End Class

End Namespace
