' Colours MSForms controls for the theme and manages the system theme colour for VBA callers.
' ApplyColorToControl picks colours from the control's type name, keywords in its lower-cased Tag,
' its caption and its size. It then hands off to ApplyColorByTagKeyword, which uses
' ExtractTagLevel and ComputeAdjustedColor to apply "加浓N"/"减淡N" steps on top. SetSystemColor and
' SwitchSystemColor update the shared _systemBackColor and _systemForeColor fields and then call
' ApplySystemColors(1), so tagged controls pick up the new colour. The remaining helpers build the
' derived colour array and parse or produce the "|"-joined theme state text. Option Strict Off is
' required because ctrl is an Object and every BackColor, BorderColor, ForeColor and BackStyle
' assignment is late-bound.
Option Strict Off

Namespace ThemeManager

Partial Public Class ThemeManager
    Implements IThemeManager


#Region "MSForms 控件颜色设置 — 供 VBA 调用"

    ' ===== MSForms 控件颜色设置 — 供 VBA 调用 =====

    ''' <summary>
    '''   应用颜色到具体控件
    ''' </summary>
    Private Sub ApplyColorToControl(ByVal ctrl As Object, ByVal typeName As String, ByVal tagLower As String, ByVal caption As String, ByVal bl1 As Boolean, ByVal bl2 As Boolean, ByVal bl3 As Boolean, ByVal ctrlHeight As Double, ByVal ctrlWidth As Double, ByVal sysBack As Long, ByVal sysFore As Long, ByVal backAdjust As Long, ByVal backDarken As Long, ByVal borderLighten As Long, ByVal listBoxBorder As Long, ByVal btnBack As Long, ByVal btnFore As Long)
        ' 检测是否为按钮组标记的按钮（自制按钮组/自制按钮）
        Dim isButtonGroup As Boolean = tagLower.Contains("自制按钮组") OrElse tagLower.Contains("自制按钮")
        ' 检测色卡框标记
        Dim isColorFrame As Boolean = tagLower.Contains("色卡框")
        ' 检测位置框标记
        Dim isPositionFrame As Boolean = tagLower.Contains("位置框")
        ' 检测风格框标记
        Dim isStyleFrame As Boolean = tagLower.Contains("风格框")
        ' 检测跟随窗体背景色标记
        Dim isFollowFormBackColor As Boolean = tagLower.Contains("随窗体")
        ' 检测背景加浓标记
        Dim isBackDarken As Boolean = tagLower.Contains("背景加浓")
        ' 检测复选框标记
        Dim isCheckBox As Boolean = tagLower.Contains("checkbox")
        ' 检测多页头部控件标记（自制主多页头部控件）
        Dim isMultiPageHeader As Boolean = tagLower.Contains("自制主多页头部控件")
        ' 检测多页头部框架标记（自制主多页头部框架）
        Dim isMultiPageFrameHeader As Boolean = tagLower.Contains("自制主多页头部框架")
        ' 小尺寸控件检测（Height < 4 或 Width < 4）
        Dim isSmallCtrl As Boolean = ctrlHeight < 4 OrElse ctrlWidth < 4
        ' 获取标题首字符
        Dim firstChar As String = If(caption.Length > 0, caption.Substring(0, 1), "")

        ' ===== 按钮组标记的按钮（自制按钮组 / 自制按钮） =====
        If isButtonGroup Then
            ' 按按钮类型差异化着色
            Select Case typeName
                ' Button-group controls take only these two type branches; any other type inside a
                ' button group gets no colour at all, and the Tag keyword step further down is
                ' skipped.
                Case "Frame"
                    If bl1 Then ctrl.BackColor = btnBack ' Frame按钮 → 按钮背景色
                    ' The border is not set to btnBack; it is derived from the ListBox border by a
                    ' step of -3 passed to AdjustColor.
                    If bl2 Then ctrl.BorderColor = AdjustColor(listBoxBorder, -3) ' 边框色 = ListBox边框色加深
                Case "Label"
                    If bl1 Then ctrl.BackColor = btnBack ' 普通按钮(L) → 按钮背景色
                    If bl3 Then ctrl.ForeColor = btnFore ' 按钮字体色
            End Select
            ' 按钮组不再按类型和 Tag 关键字处理
        Else
            ' 根据类型设置颜色
            Select Case typeName
                ' The tag tests form an ElseIf chain, so only the first matching keyword counts.
                ' For example, a TextBox tagged with both "随窗体" and "背景加浓" only gets backDarken,
                ' and its border is left unchanged.
                Case "TextBox"
                    If isMultiPageHeader Then
                        ' 多页头部控件 → 背景加深一，边框色4
                        If bl1 Then ctrl.BackColor = backDarken
                        If bl2 Then ctrl.BorderColor = borderLighten
                    ElseIf isFollowFormBackColor Then
                        ' 随窗体文本框 → 背景加深一，保持原有边框
                        If bl1 Then ctrl.BackColor = backDarken
                    ElseIf isColorFrame Then
                        ' 色卡框文本框 → 仅边框为窗体背景加深
                        If bl2 Then ctrl.BorderColor = AdjustColor(sysBack, -3)
                    ElseIf (isPositionFrame OrElse isStyleFrame) Then
                        ' 位置框/风格框文本框 → 背景加深一 + ListBox边框
                        If bl1 Then ctrl.BackColor = backDarken
                        If bl2 Then ctrl.BorderColor = listBoxBorder
                    ElseIf isCheckBox Then
                        ' 复选框文本框 → 背景色2 边框色1
                        If bl2 Then ctrl.BorderColor = listBoxBorder
                        If bl1 Then ctrl.BackColor = backAdjust
                    ElseIf isSmallCtrl Then
                        ' 小尺寸控件（分隔线/竖线）→ 背景为边框色4
                        If bl1 Then ctrl.BackColor = borderLighten
                    ElseIf isBackDarken Then
                        ' 背景加浓文本框 → 背景加深一 + ListBox边框
                        If bl1 Then ctrl.BackColor = backDarken
                        If bl2 Then ctrl.BorderColor = listBoxBorder
                    Else
                        ' A TextBox with no recognised keyword that is at least 4 units tall and
                        ' wide is styled like a ListBox.
                        If bl2 Then ctrl.BorderColor = listBoxBorder
                        If bl1 Then ctrl.BackColor = backAdjust
                    End If
                Case "ListBox"
                    ' ListBox → 背景色2 + 边框色1
                    If bl1 Then ctrl.BackColor = backAdjust
                    If bl2 Then ctrl.BorderColor = listBoxBorder
                ' The background depends on the 背景加浓 tag, but the border is always the ListBox
                ' border.
                Case "ComboBox"
                    ' ComboBox → 背景色2 + 边框色1，背景加浓时 → 背景加深一
                    If isBackDarken Then
                        If bl1 Then ctrl.BackColor = backDarken
                    Else
                        If bl1 Then ctrl.BackColor = backAdjust
                    End If
                    If bl2 Then ctrl.BorderColor = listBoxBorder
                ' Frames inside a button group never reach here; plain frames use the form
                ' background so they blend into it.
                Case "Frame"
                    If isMultiPageFrameHeader Then
                        ' 多页头部框架 → 背景加深一 + 边框色4
                        If bl1 Then ctrl.BackColor = backDarken
                        If bl2 Then ctrl.BorderColor = borderLighten
                    ElseIf isBackDarken Then
                        ' 背景加浓Frame → 背景加深一 + 边框色4
                        If bl1 Then ctrl.BackColor = backDarken
                        If bl2 Then ctrl.BorderColor = borderLighten
                    Else
                        If bl1 Then ctrl.BackColor = sysBack
                        If bl2 Then ctrl.BorderColor = borderLighten
                    End If
                Case "Label"
                    ' 按钮组标签 → 按钮背景色
                    If isButtonGroup Then
                        If bl1 Then ctrl.BackColor = btnBack
                        If bl2 Then ctrl.BorderColor = btnBack ' 边框色和背景色一致
                    ElseIf isBackDarken Then
                        ' 背景加浓 → 背景加深一 + 边框色4
                        If bl1 Then ctrl.BackColor = backDarken
                        If bl2 Then ctrl.BorderColor = borderLighten
                    Else
                        If bl1 Then ctrl.BackColor = sysBack
                        If bl2 Then ctrl.BorderColor = borderLighten
                    End If
                    ' "免费功能"标签的字体色为窗体背景色加深
                    If caption.Contains("免费功能") Then
                        ' This is a fixed step of -30 from the form background, applied whichever
                        ' background branch above ran.
                        If bl3 Then ctrl.ForeColor = AdjustColor(sysBack, -30)
                    End If
                Case "CheckBox"
                    ' CheckBox → 背景=窗体背景（随窗体变化），边框色4
                    If bl1 Then ctrl.BackColor = sysBack
                    If bl2 Then ctrl.BorderColor = borderLighten
                    ' A caption match is a substring test, so any caption containing either phrase
                    ' gets the fixed fore colour below.
                    If caption.Contains("显示窗体边框线") OrElse caption.Contains("随窗体") Then
                        If bl3 Then ctrl.ForeColor = 11707498
                    End If
                ' CommandButton → 按钮背景色 + 按钮字体色
                Case "CommandButton"
                    If bl1 Then ctrl.BackColor = btnBack ' 按钮背景色
                    ' For CommandButton, bl2 gates the fore colour rather than a border, so bl3
                    ' has no effect on this type.
                    If bl2 Then ctrl.ForeColor = btnFore ' 按钮字体色
                Case "OptionButton"
                    ' Exit Sub leaves the whole method, so an OptionButton whose caption starts
                    ' with "组" also skips the Tag keyword step at the end.
                    If firstChar = "组" Then
                        ' 色卡表单中的OptionButton(组?) → 不着色
                        Exit Sub
                    End If

                    ' The check that follows needs an exact, whole-caption match against the split
                    ' list. "顶部" matches, but "顶部 " or "顶部位置" does not.
                    If bl1 Then ctrl.BackColor = sysBack ' 系统背景
                    If bl2 Then ctrl.BorderColor = borderLighten ' 边框色4
                    ' The caption must equal one of the items in the comma-separated list.
                    If Array.IndexOf("顶部,底部,左部,右部,标签,按钮,扁平".Split(","c), caption) >= 0 Then
                        ' 位置/风格选项的字体色
                        If bl3 Then ctrl.ForeColor = 11707498
                    End If
                ' SpinButton → 按背景加浓状态判断
                Case "SpinButton"
                    If isBackDarken Then
                        ' 背景加浓SpinButton → 背景加深一 + 边框色4
                        If bl1 Then ctrl.BackColor = backDarken
                        If bl2 Then ctrl.BorderColor = borderLighten
                    Else
                        If bl1 Then ctrl.BackColor = sysBack
                        If bl2 Then ctrl.BorderColor = borderLighten
                    End If
                ' MultiPage → 窗体背景色 + 边框色4
                Case "MultiPage"
                    If bl1 Then ctrl.BackColor = sysBack
                    If bl2 Then ctrl.BorderColor = borderLighten
                ' Any type not listed above, such as Image or ScrollBar, falls back to the form
                ' background with the lighter border.
                Case Else
                    If bl1 Then ctrl.BackColor = sysBack
                    If bl2 Then ctrl.BorderColor = borderLighten
            End Select
            ' 根据 Tag 关键字设置背景色（加浓/减淡N级）
            If bl1 Then
                ' This runs after the type-based colours, so a 加浓/减淡 instruction in the Tag
                ' overrides the BackColor set above. It only runs when bl1 allows background
                ' changes.
                ApplyColorByTagKeyword(ctrl, tagLower, sysBack, backAdjust, btnBack, btnFore, borderLighten)
            End If
        End If
    End Sub

    ''' <summary>
    ''' 应用 Tag 中"关键字加浓N"/"关键字减淡N"指令的颜色加深/减淡
    '''   例: "背景2加浓3" → 背景色2 加深3级；"按钮减淡1" → 按钮背景色 减淡1级
    ''' </summary>
    Private Sub ApplyColorByTagKeyword(ctrl As Object, tagLower As String,
                                       sysBack As Long, backAdjust As Long,
                                       btnBack As Long, btnFore As Long,
                                       borderLighten As Long)
        ' Any late-binding failure, such as a control without a BackStyle property, is swallowed
        ' here and leaves the control as the caller coloured it.
        Try
            ' 背景关键字 → 基础颜色 + 是否为自动模式
            Dim bgKeywords As String() = {"背景3", "背景2", "背景", "按钮"}
            ' The keyword, base colour and auto-flag arrays are parallel and indexed together. 背景3
            ' and 背景 both start from sysBack, but only 背景3 uses auto mode.
            Dim bgBaseColors As Long() = {sysBack, backAdjust, sysBack, btnBack}
            Dim bgIsAuto As Boolean() = {True, False, False, False}

            ' 对每个关键字检查是否有加浓/减淡指令
            For i As Integer = 0 To bgKeywords.Length - 1
                ' In Like, # matches a single digit and the trailing * allows more text, so
                ' "背景加浓12" matches. "背景加浓" with no digit does not match, so the Tag is ignored.
                If tagLower Like "*" & bgKeywords(i) & "加浓#*" OrElse
                   tagLower Like "*" & bgKeywords(i) & "减淡#*" Then
                    Dim level As Integer = ExtractTagLevel(tagLower, bgKeywords(i))
                    ' If the Tag holds both 减淡 and 加浓 for the same keyword, the direction is +1
                    ' (减淡). ExtractTagLevel, however, reads the number after 加浓, because it
                    ' searches for that first.
                    Dim direction As Integer = If(tagLower.Contains(bgKeywords(i) & "减淡"), 1, -1)
                    Dim newColor As Long = ComputeAdjustedColor(bgBaseColors(i), level, direction, bgIsAuto(i))
                    ' ComputeAdjustedColor returns -1 when it fails, so a failed computation
                    ' leaves the control untouched.
                    If newColor >= 0 Then
                        ' In MSForms, BackStyle 1 is opaque; without it, a transparent control
                        ' would not show the new BackColor.
                        ctrl.BackStyle = 1
                        ctrl.BackColor = newColor
                    End If
                    ' Only the first keyword in array order that matches is applied, even if the
                    ' Tag contains several instructions.
                    Exit For
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' 从 Tag 关键字后提取层级数字："背景加浓2"→2；"背景3减淡1"→1
    ''' 取不到有效数字时默认为3
    ''' </summary>
    ''' <param name="tagLower"></param>
    ''' <param name="bz"></param>
    ''' <returns></returns>
    Private Shared Function ExtractTagLevel(tagLower As String, bz As String) As Integer
        ' The 加浓 form is searched before the 减淡 form; the first occurrence of that text in the Tag
        ' decides where the digits are read from.
        Dim searchStr As String = bz & "加浓"
        Dim idx As Integer = tagLower.IndexOf(searchStr)
        If idx < 0 Then
            searchStr = bz & "减淡"
            idx = tagLower.IndexOf(searchStr)
        End If
        ' Callers only arrive here after a Like match, so this not-found default of 3 is a
        ' fallback.
        If idx < 0 Then Return 3

        Dim numStr As String = ""
        ' Digits and dots are collected up to the first other character. For "背景2加浓3色" this yields
        ' "3".
        For i As Integer = idx + searchStr.Length To tagLower.Length - 1
            If Char.IsDigit(tagLower(i)) OrElse tagLower(i) = "."c Then
                numStr &= tagLower(i)
            Else
                Exit For
            End If
        Next

        Dim level As Integer
        ' Zero or non-integer text falls back to 3. For example, "背景加浓0" gives 0, which is
        ' rejected, and "背景加浓1.5" gives "1.5", which fails Integer parsing; both return 3.
        If Integer.TryParse(numStr, level) AndAlso level > 0 Then Return level
        Return 3
    End Function

    ''' <summary>
    ''' 根据颜色类型和方向计算调整后的颜色
    ''' </summary>
    ''' <param name="baseColor"></param>
    ''' <param name="level"></param>
    ''' <param name="direction"></param>
    ''' <param name="isAuto"></param>
    ''' <returns></returns>
    Private Function ComputeAdjustedColor(baseColor As Long, level As Integer, direction As Integer, isAuto As Boolean) As Long
        Try
            If isAuto Then
                ' Sums the low, middle and high bytes of the colour, so the total ranges from 0 to
                ' 765. Bits above the low 24 are ignored.
                Dim total As Integer = CInt(baseColor And &HFF) + CInt((baseColor \ 256) And &HFF) + CInt((baseColor \ 65536) And &HFF)
                ' Auto mode ignores the requested direction at the extremes. White (&HFFFFFF,
                ' total 765) always gets -level, and a total below 400 always gets +level; only
                ' totals from 400 to 700 follow direction.
                If total > 700 Then
                    ' CInt throws for values outside the Integer range, and that exception ends in
                    ' the Catch below.
                    Return AdjustColor(CInt(baseColor), -level)
                ElseIf total < 400 Then
                    Return AdjustColor(CInt(baseColor), level)
                Else
                    Return AdjustColor(CInt(baseColor), direction * level)
                End If
            Else
                Return AdjustColor(CInt(baseColor), direction * level)
            End If
        Catch
            ' -1 is the failure signal that ApplyColorByTagKeyword checks before assigning the
            ' colour.
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' 检测 Tag 是否含按钮组（自制按钮组/自制按钮）关键字
    ''' </summary>
    Private Shared Function isButtonGroupTag(tagLower As String) As Boolean
        ' Because "自制按钮组" contains "自制按钮", any Tag containing 自制按钮 qualifies. This is the same
        ' test as the isButtonGroup flag in ApplyColorToControl.
        Return tagLower.Contains("自制按钮组") OrElse tagLower.Contains("自制按钮")
    End Function

    ''' <summary>
    ''' 切换系统默认颜色（按序号循环，供 VBA 调用）
    ''' </summary>
    ''' <param name="direction">1=正序（下一个），-1=逆序（上一个）</param>
    ''' <returns>当前颜色名称（如 "组5"）</returns>
    Public Function SwitchSystemColor(Optional ByVal direction As Integer = 1) As String Implements IThemeManager.SwitchSystemColor
        EnsureReady()
        ' Finds the position of the current back colour in the preset order. If several presets
        ' share a value, the first one in order is used.
        Dim idx As Integer = -1
        For i As Integer = 0 To SystemColorOrder.Length - 1
            If SystemColorPresets(SystemColorOrder(i)) = _systemBackColor Then
                idx = i
                Exit For
            End If
        Next
        ' 如果未找到，默认从最后一个开始
        If idx < 0 Then idx = SystemColorOrder.Length - 1

        Dim nextIdx As Integer
        If direction > 0 Then
            nextIdx = (idx + 1) Mod SystemColorOrder.Length
        Else
            ' Adding the length keeps the operand non-negative before Mod. For example, idx 0
            ' stepping backwards gives Length - 1.
            nextIdx = (idx - 1 + SystemColorOrder.Length) Mod SystemColorOrder.Length
        End If

        Dim nextName As String = SystemColorOrder(nextIdx)
        ' The chosen preset name is applied through SetSystemColor, which also updates the fore
        ' colour.
        SetSystemColor(nextName)
        ' 系统颜色改变时自动刷新所有框架控件，使TAG标记控件立即响应
        ApplySystemColors(1)
        ' Returns the preset name, not the numeric colour.
        Return nextName
    End Function

    ''' <summary>
    ''' 设置系统主题颜色
    ''' </summary>
    ''' <param name="colorNameOrValue">预设组名或颜色值</param>
    ''' <returns>是否设置成功</returns>
    Public Function SetSystemColor(ByVal colorNameOrValue As Object) As Boolean Implements IThemeManager.SetSystemColor
        EnsureReady()
        Try
            ' A string is tried first as a preset name and then as a numeric text. A string that
            ' is neither returns False without changing the current colour.
            If TypeOf colorNameOrValue Is String Then
                Dim colorName As String = CStr(colorNameOrValue)
                If SystemColorPresets.ContainsKey(colorName) Then
                    _systemBackColor = SystemColorPresets(colorName)
                Else
                    Dim parsed As Long
                    If Long.TryParse(colorName, parsed) Then
                        _systemBackColor = parsed
                    Else
                        Return False
                    End If
                End If
            Else
                ' Non-string values are converted with CLng; a value that cannot be converted
                ' throws and ends in the Catch, which returns False.
                _systemBackColor = CLng(colorNameOrValue)
            End If
            ' The fore colour is always derived from the new back colour with a step of -4, so the
            ' two fields stay in step.
            _systemForeColor = AdjustColor(CInt(_systemBackColor), -4)
            ' 系统颜色改变时自动刷新所有框架控件，使TAG标记控件立即响应
            ApplySystemColors(1)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 获取当前系统颜色名称（判断当前颜色属于哪个预设组）
    ''' </summary>
    ''' <returns>预设组名，不属于任何预设时为"自定义"</returns>
    Public Function GetSystemColorName() As String Implements IThemeManager.GetSystemColorName
        EnsureReady()
        ' Returns the first preset whose value equals the current colour, in the collection's
        ' enumeration order.
        For Each pair As KeyValuePair(Of String, Long) In SystemColorPresets
            If pair.Value = _systemBackColor Then
                Return pair.Key
            End If
        Next
        ' "自定义" is returned for any colour that was set numerically and matches no preset.
        Return "自定义"
    End Function

    ''' <summary>
    ''' 获取当前系统颜色值
    ''' </summary>
    Public Function GetSystemColor() As Integer Implements IThemeManager.GetSystemColor
        EnsureReady()
        Return CInt(_systemBackColor)
    End Function

    ''' <summary>
    ''' 获取颜色数组（按序号访问各种颜色），[12] 为数组元素说明
    ''' </summary>
    Public Function GetColorArray(Optional ByVal backColor As Integer = 16115419, Optional ByVal borderColor As Integer = -1) As Object Implements IThemeManager.GetColorArray
        ' -1 is a sentinel meaning "derive the border", which is the back colour adjusted by -3.
        If borderColor = -1 Then borderColor = AdjustColor(backColor, -3)
        ' colors(12) declares 13 elements, indexes 0 to 12. An Object array reaches VBA as a
        ' Variant array.
        Dim colors(12) As Object
        colors(0) = backColor
        colors(1) = borderColor
        colors(2) = AdjustColor(backColor, 4)
        ' Index 3 is a fixed constant, independent of backColor.
        colors(3) = 7895160
        colors(4) = AdjustColor(backColor, 2)
        colors(5) = AdjustColor(backColor, -2)
        colors(6) = AdjustColor(backColor, -15)
        colors(7) = AdjustColor(backColor, -5)
        colors(8) = AdjustColor(backColor, -2)
        colors(9) = AdjustColor(borderColor, -2)
        colors(10) = AdjustColor(backColor, 5)
        colors(11) = AdjustColor(backColor, -10)
        ' Index 12 is not a colour but the text that describes the meaning of each index.
        colors(12) = "数组元素说明：系统背景色0边框色1_自制按钮背景色2字体色3" & vbLf & "_系统背景色减淡三4加深二5加深三十6加深一十7加深四8_边框色加深二9_系统背景色减淡八10_加深二十11_帮助12"
        Return colors
    End Function

    ''' <summary>
    ''' 从状态值中提取显示文本（去掉开头的 √□○● 标记）
    ''' </summary>
    Private Shared Function ExtractDisplayText(ByVal val As String) As String
        ' Needs at least two characters after trimming: one status mark plus text. For example,
        ' "√" returns "" and "√ 顶部" returns "顶部".
        If String.IsNullOrEmpty(val) Then Return ""
        val = val.Trim()
        If val.Length < 2 Then Return ""
        ' Text without a leading √, □, ○ or ● mark returns "", so "顶部" on its own is not treated
        ' as a display value.
        If "√□○●".IndexOf(val(0)) >= 0 Then
            Dim rest As String = val.Substring(1)
            If rest.Length > 0 AndAlso rest(0) = " "c Then rest = rest.Substring(1)
            Return rest.Trim()
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' 判断显示文本是否为已知的色卡/位置/风格/开关项
    ''' </summary>
    Private Shared Function IsKnownItem(ByVal displayText As String) As Boolean
        ' Matching is case-insensitive and checks the card, position, style and switch lists in
        ' turn, stopping at the first hit.
        If String.IsNullOrEmpty(displayText) Then Return False
        For Each item As String In CardItems
            If item.Equals(displayText, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        For Each item As String In PositionItems
            If item.Equals(displayText, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        For Each item As String In StyleItems
            If item.Equals(displayText, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        For Each item As String In SwitchItems
            If item.Equals(displayText, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' 主题状态文本的默认值
    ''' </summary>
    Private Shared Function GetDefaultStateText() As String
        Dim parts As New List(Of String)()
        ' Builds one entry per card group, 组1 to 组12; CardColorPresets must contain every one of
        ' these keys, or the lookup throws.
        For n As Integer = 1 To 12
            Dim key As String = "组" & n
            Dim mark As String = If(n = 1, "□", "□")
            Dim colors As Long() = CardColorPresets(key)
            ' Each entry has the form "组n:□;c0;c1", using the first two colours of that group's
            ' preset.
            parts.Add(key & ":" & mark & ";" & colors(0).ToString() & ";" & colors(1).ToString())
        Next
        parts.Add("随窗体:√")
        parts.Add("顶部:□")
        parts.Add("底部:□")
        parts.Add("左部:√")
        parts.Add("右部:□")
        parts.Add("标签:□")
        parts.Add("按钮:□")
        parts.Add("扁平:√")
        parts.Add("显示窗体边框线:√")
        parts.Add("关闭动效:□")
        ' The default system background is stored as a "__sysback" entry at the end of the state
        ' text.
        parts.Add("__sysback:16115419")
        ' The entries are joined with "|", giving "组1:□;…|组2:□;…|…|__sysback:16115419".
        Return String.Join("|", parts)
    End Function

#End Region

End Class

End Namespace
