' Hover helpers for form controls. Predicates classify a control by reading its type name, Tag
' text, parent chain and geometry through the HoverSafe* wrappers, and each one catches exceptions
' so that a failed lookup returns False or an empty string instead of raising. The shared
' _hoverColors array is filled by HoverRefreshColorCache from GetColorArray plus the selected card
' colors, and the light-yellow check, border color, color card, filter-stats border and tooltip
' code all index into it. Call the refresh before those. HoverShowTooltip writes the tip text into
' the cached tip labels, taking a name prefix from HoverBuildTooltipPrefix and sizing the height
' with HoverGetByteLength.
Namespace ThemeManager
Partial Public Class ThemeManager
    Implements IThemeManager

#Region "样式初始化 - Theme__Hover"

    ' ========== 控件悬停功能区 ==========

#Region "悬停判定函数"
    ''' <summary>内嵌控件是否为旋转按钮组（位置/高度关系判定）</summary>
    Private Function HoverIsRotateButtonGroup(ctrl As Object) As Boolean
        If ctrl Is Nothing Then Return False
        Try
            Dim ctrlType As String = HoverSafeTypeName(ctrl)
            ' A SpinButton counts as a group when it sits at Left 0 and Top at most 2, and its
            ' bottom lies within 2 of its Frame parent's bottom. For example, a frame of height 30
            ' with spin top 1 and height 28 gives 30-28-1=1, which is below 2, so the result is
            ' True.
            If ctrlType = "SpinButton" Then
                Dim _par = HoverSafeGetProp(ctrl, "Parent")
                If _par IsNot Nothing AndAlso HoverSafeTypeName(_par) = "Frame" Then
                    Dim ctrlLeft As Single = HoverSafeGetFloat(ctrl, "Left")
                    Dim ctrlTop As Single = HoverSafeGetFloat(ctrl, "Top")
                    Dim ctrlHeight As Single = HoverSafeGetFloat(ctrl, "Height")
                    Dim frameHeight As Single = HoverSafeGetFloat(_par, "Height")
                    If ctrlLeft = 0 AndAlso ctrlTop <= 2 AndAlso frameHeight - ctrlHeight - ctrlTop < 2 Then Return True
                End If
            ElseIf ctrlType = "Frame" Then
                ' A Frame counts when it holds a direct SpinButton child at the top-left corner.
                ' Here the bottom test compares the frame to its own parent, not the spin to the
                ' frame.
                Dim _ctrls = HoverSafeGetProp(ctrl, "Controls")
                If _ctrls IsNot Nothing Then
                    Dim cnt As Integer = HoverSafeCount(_ctrls)
                    ' Frames with more than four children are rejected before any child is
                    ' scanned.
                    If cnt > 4 Then Return False
                    Dim _par = HoverSafeGetProp(ctrl, "Parent")
                    Dim formHeight As Single = 0
                    Dim frameHeight As Single = HoverSafeGetFloat(ctrl, "Height")
                    Dim frameRawTop As Single = HoverSafeGetFloat(ctrl, "Top")
                    ' Without a parent, formHeight stays 0, so the bottom test becomes
                    ' -(frameHeight+frameRawTop) < 2, which holds for non-negative sizes.
                    If _par IsNot Nothing Then formHeight = HoverSafeGetFloat(_par, "Height")
                    For i As Integer = 0 To cnt - 1
                        Dim _c = HoverSafeItem(_ctrls, i)
                        If _c IsNot Nothing AndAlso HoverSafeTypeName(_c) = "SpinButton" Then
                            Dim spParName As String = HoverSafeGetName(HoverSafeGetProp(_c, "Parent"))
                            ' A child counts only when its parent's name equals this frame's name.
                            ' Names are compared, not object references.
                            If spParName = HoverSafeGetName(ctrl) Then
                                Dim spLeft As Single = HoverSafeGetFloat(_c, "Left")
                                Dim spTop As Single = HoverSafeGetFloat(_c, "Top")
                                If spLeft = 0 AndAlso spTop <= 2 AndAlso formHeight - frameHeight - frameRawTop < 2 Then Return True
                            End If
                        End If
                    Next
                End If
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A Label counts when its Tag contains "checkbox" in any letter case and its Caption starts
    ''' with one of two specific character codes.
    ''' </summary>
    Private Function HoverIsCheckboxLabel(ctrl As Object) As Boolean
        If ctrl Is Nothing Then Return False
        Try
            If HoverSafeTypeName(ctrl) <> "Label" Then Return False
            Dim tag As String = HoverSafeGetStr(ctrl, "Tag")
            If tag.ToLower().Contains("checkbox") Then
                Dim caption As String = HoverSafeGetStr(ctrl, "Caption")
                If caption.Length > 0 AndAlso (AscW(caption(0)) = 9633 OrElse AscW(caption(0)) = 8730) Then Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same test as the checkbox label, but for a TextBox, so the first character of Value is
    ''' checked instead of Caption.
    ''' </summary>
    Private Function HoverIsCheckboxTextBox(ctrl As Object) As Boolean
        If ctrl Is Nothing Then Return False
        Try
            If HoverSafeTypeName(ctrl) <> "TextBox" Then Return False
            Dim tag As String = HoverSafeGetStr(ctrl, "Tag")
            If tag.ToLower().Contains("checkbox") Then
                Dim val As String = HoverSafeGetStr(ctrl, "Value")
                If val.Length > 0 AndAlso (AscW(val(0)) = 9633 OrElse AscW(val(0)) = 8730) Then Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A Label counts when its Tag contains "optionbutton" and its Caption starts with one of two
    ''' other specific character codes.
    ''' </summary>
    Private Function HoverIsOptionButtonLabel(ctrl As Object) As Boolean
        If ctrl Is Nothing Then Return False
        Try
            If HoverSafeTypeName(ctrl) <> "Label" Then Return False
            Dim tag As String = HoverSafeGetStr(ctrl, "Tag")
            If tag.ToLower().Contains("optionbutton") Then
                Dim caption As String = HoverSafeGetStr(ctrl, "Caption")
                If caption.Length > 0 AndAlso (AscW(caption(0)) = 9675 OrElse AscW(caption(0)) = 9679) Then Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the parent's Tag is examined. The label's own Tag and Caption play no part.
    ''' </summary>
    Private Function HoverIsMultiPageLabel(ctrl As Object) As Boolean
        If ctrl Is Nothing Then Return False
        Try
            If HoverSafeTypeName(ctrl) <> "Label" Then Return False
            Dim _par = HoverSafeGetProp(ctrl, "Parent")
            If _par IsNot Nothing Then
                Dim parTag As String = HoverSafeGetStr(_par, "Tag")
                If parTag.ToLower().Contains("multipage") Then Return True
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The first cached hover color is compared with two fixed color values. A missing or empty
    ''' cache returns False.
    ''' </summary>
    Private Function HoverIsLightYellow() As Boolean
        Try
            If _hoverColors Is Nothing OrElse _hoverColors.Length = 0 Then Return False
            Return CInt(_hoverColors(0)) = 15793662 OrElse CInt(_hoverColors(0)) = 16448250
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True as soon as one child has Top ≤ 0 and Left ≤ 0 and is at least as tall as the
    ''' frame. With frame height 50, a child at (0,0) with height 50 matches, while height 49 is
    ''' skipped.
    ''' </summary>
    Private Function HoverIsFormatFrame(ctrl As Object) As Boolean
        If ctrl Is Nothing Then Return False
        Try
            If HoverSafeTypeName(ctrl) <> "Frame" Then Return False
            Dim frameHeight As Single = HoverSafeGetFloat(ctrl, "Height")
            Dim _childs = HoverSafeGetProp(ctrl, "Controls")
            If _childs Is Nothing Then Return False
            Dim ccn As Integer = HoverSafeCount(_childs)
            For i As Integer = 0 To ccn - 1
                Dim _c = HoverSafeItem(_childs, i)
                If _c Is Nothing Then Continue For
                Dim cti As Single = HoverSafeGetFloat(_c, "Top")
                Dim ctl As Single = HoverSafeGetFloat(_c, "Left")
                Dim cth As Single = HoverSafeGetFloat(_c, "Height")
                If cti > 0 OrElse ctl > 0 OrElse cth < frameHeight Then Continue For
                Return True
            Next
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>筛选统计组件的悬停边线（mode 1 高亮，mode 2 恢复）</summary>
    Private Function HoverIsFilterStatsComponent(ctrl As Object, mode As Integer) As Boolean
        If ctrl Is Nothing Then Return False
        Try
            ' Only the cached form with one specific name qualifies. On any other form the result
            ' is False and no color is touched.
            Dim _form = _cache.GetForm()
            Dim formName As String = HoverSafeGetName(_form)
            If formName <> "昕熙报关自动化助手" Then Return False
            Dim _par = HoverSafeGetProp(ctrl, "Parent")
            If _par IsNot Nothing Then
                Dim parName As String = HoverSafeGetName(_par)
                ' A control placed directly on that form is excluded, even though its parent is
                ' checked next.
                If parName = "昕熙报关自动化助手" Then Return False
                Dim parTag As String = HoverSafeGetStr(_par, "Tag")
                ' The parent's Tag is checked first, then the grandparent's. In both cases the
                ' border that changes belongs to the child of the tagged container. Mode 1 uses
                ' hover color 7, and mode 2 copies the container's BackColor so the border blends
                ' in. Any other mode returns True without changing anything.
                If parTag.Contains("自动化助手筛选统计组件") Then
                    If mode = 1 Then
                        HoverSafeSet(ctrl, "BorderColor", CInt(_hoverColors(7)))
                    ElseIf mode = 2 Then
                        HoverSafeSet(ctrl, "BorderColor", HoverSafeGetProp(_par, "BackColor"))
                    End If
                    Return True
                End If
                Dim _gp = HoverSafeGetProp(_par, "Parent")
                If _gp IsNot Nothing Then
                    Dim gpTag As String = HoverSafeGetStr(_gp, "Tag")
                    If gpTag.Contains("自动化助手筛选统计组件") Then
                        If mode = 1 Then
                            HoverSafeSet(_par, "BorderColor", CInt(_hoverColors(7)))
                        ElseIf mode = 2 Then
                            HoverSafeSet(_par, "BorderColor", HoverSafeGetProp(_gp, "BackColor"))
                        End If
                        Return True
                    End If
                End If
            End If
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The list is comma-separated and each entry is trimmed. Mode 1 requires the trimmed text to
    ''' equal an entry, and any other mode checks whether the text contains an entry. Flag 1 makes
    ''' the comparison ignore case. An empty entry, as in "a,,b", matches any text in contains mode
    ''' because IndexOf of an empty string returns 0.
    ''' </summary>
    Private Function HoverIsTextInList(text As String, list As String, Optional mode As Integer = 0, Optional flag As Integer = 0) As Boolean
        If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(list) Then Return False
        Try
            Dim parts = list.Split(","c)
            Dim cmp As StringComparison = If(flag = 1, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            For Each part In parts
                Dim t = part.Trim()
                If mode = 1 Then
                    If String.Equals(text.Trim(), t, cmp) Then Return True
                Else
                    If text.IndexOf(t, cmp) >= 0 Then Return True
                End If
            Next
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the control's name in _mainFrame's Controls collection. It tries Item(name) first
    ''' and then a property with that name. If both fail, c stays Nothing and the result is False. A
    ''' control elsewhere with the same name also counts.
    ''' </summary>
    Private Function HoverIsThemeFrameControl(ctrl As Object) As Boolean
        If ctrl Is Nothing OrElse _mainFrame Is Nothing Then Return False
        Try
            Dim name As String = HoverSafeGetName(ctrl)
            If String.IsNullOrEmpty(name) Then Return False
            Dim _childCols = HoverSafeGetProp(_mainFrame, "Controls")
            If _childCols Is Nothing Then Return False
            Dim c As Object = Nothing
            Try
                c = CallByName(_childCols, "Item", CallType.Get, name)
            Catch
                Try
                    c = CallByName(_childCols, name, CallType.Get)
                Catch
                End Try
            End Try
            Return c IsNot Nothing
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ReDim without Preserve sizes the cache to the returned array, then copies every element.
    ''' Indices 2 and 3 are then replaced by the selected card back and fore colors when these are
    ''' non-zero. If GetColorArray returns something other than an array, the old cache is kept.
    ''' There is no Try here, so conversion failures reach the caller.
    ''' </summary>
    Private Sub HoverRefreshColorCache()
        Dim arr_obj = GetColorArray(CInt(_systemBackColor), -1)
        If TypeOf arr_obj Is Array Then
            Dim arr As Array = CType(arr_obj, Array)
            ReDim _hoverColors(arr.Length - 1)
            For i As Integer = 0 To arr.Length - 1
                _hoverColors(i) = arr.GetValue(i)
            Next
            Dim cardBack = GetSelectedCardColor("back")
            Dim cardFore = GetSelectedCardColor("fore")
            If cardBack IsNot Nothing AndAlso CInt(cardBack) <> 0 Then _hoverColors(2) = CInt(cardBack)
            If cardFore IsNot Nothing AndAlso CInt(cardFore) <> 0 Then _hoverColors(3) = CInt(cardFore)
        End If
    End Sub

    ''' <summary>悬停边线颜色：浅黄色用更深档，普通色用更浅档</summary>
    Private Function HoverGetBorderColor() As Integer
        ' Reads the _hoverIsLightYellow field, not HoverIsLightYellow(), so that field must be
        ' kept in step with the cache. The adjustment step is -3 for light yellow and -2
        ' otherwise.
        If _hoverIsLightYellow Then
            Return AdjustColor(CInt(_hoverColors(0)), -3)
        Else
            Return AdjustColor(CInt(_hoverColors(0)), -2)
        End If
    End Function

    ''' <summary>获取色卡颜色参数</summary>
    Private Function HoverGetColorCard() As Object()
        ' Returns {back, fore, background}. Selected card colors win, and a Nothing or zero card
        ' color falls back to cache index 2 or 3. The background is the back color adjusted by -10
        ' when the "色卡" option is "随窗体", and by -15 otherwise.
        Try
            Dim customBack As Integer = 0
            Dim customFore As Integer = 0
            Dim cardB = GetSelectedCardColor("back")
            Dim cardF = GetSelectedCardColor("fore")
            If cardB IsNot Nothing Then customBack = CInt(cardB)
            If cardF IsNot Nothing Then customFore = CInt(cardF)
            If customBack = 0 Then customBack = CInt(_hoverColors(2))
            If customFore = 0 Then customFore = CInt(_hoverColors(3))
            Dim bgColor As Integer = customBack
            If GetChecked("色卡") = "随窗体" Then
                bgColor = AdjustColor(customBack, -10)
            Else
                bgColor = AdjustColor(customBack, -15)
            End If
            Return New Object() {customBack, customFore, bgColor}
        Catch
            ' On failure, the background equals the back color without any adjustment.
            Return New Object() {CInt(_hoverColors(2)), CInt(_hoverColors(3)), CInt(_hoverColors(2))}
        End Try
    End Function

#End Region

#Region "悬停事件"
    Private Sub HoverShowTooltip(ctrl As Object, mode As Integer, text As String)
        Try
            ' 获取提示标签缓存
            Dim cacheData = _cache.GetByTag("提示语标签", 1, False)
            ' If there are no cached tip labels, nothing happens in either mode.
            If cacheData Is Nothing Then Exit Sub
            Dim cacheItems As New List(Of Object)
            For i As Integer = 0 To HoverSafeCount(cacheData) - 1
                cacheItems.Add(HoverSafeItem(cacheData, i))
            Next
            If cacheItems.Count = 0 Then Exit Sub
            If mode = 2 Then
                ' 恢复高亮（背景加浓/背景减淡的标签保持不变）
                For Each Cache As Object In cacheItems
                    Dim cacheTag = HoverSafeGetStr(Cache, "Tag")
                    ' Labels whose Tag marks them as 背景加浓 or 背景减淡 keep their own background. All
                    ' other labels return to hover color 0.
                    If Not cacheTag.Contains("背景加浓") AndAlso Not cacheTag.Contains("背景减淡") Then HoverSafeSet(Cache, "BackColor", CInt(_hoverColors(0)))
                Next
            ElseIf mode = 1 Then
                ' 悬停模式
                Dim ParPart As String = HoverSafeGetStr(ctrl, "Tag")
                Dim ParValue As String = text
                ' With no text passed in, the tip is the part of the Tag after the first "提示语：",
                ' up to any second occurrence. For example, "x提示语：保存文件" gives "保存文件".
                If String.IsNullOrEmpty(text) AndAlso ParPart.Contains("提示语：") Then
                    Dim tipParts = ParPart.Split(New String() {"提示语："}, StringSplitOptions.None)
                    If tipParts.Length > 1 Then ParValue = tipParts(1)
                Else
                    ' Text that starts with "尾" is appended to the Tag's tip with two spaces. For
                    ' example, tip "保存" and text "尾(Ctrl+S)" give "保存  (Ctrl+S)". Any other text
                    ' is used as given.
                    If text IsNot Nothing AndAlso text.StartsWith("尾") Then
                        Dim prefix As String = ""
                        If ParPart.Contains("提示语：") Then
                            Dim parts = ParPart.Split(New String() {"提示语："}, StringSplitOptions.None)
                            If parts.Length > 1 Then prefix = parts(1)
                        End If
                        ParValue = prefix & "  " & text.Substring(1)
                    End If
                End If
                For Each Cache As Object In cacheItems
                    Dim cacheTag = HoverSafeGetStr(Cache, "Tag")
                    If Not cacheTag.Contains("背景加浓") AndAlso Not cacheTag.Contains("背景减淡") Then HoverSafeSet(Cache, "BackColor", CInt(_hoverColors(0)))
                    ' Every cached label gets the same fore color and, below, the same caption.
                    HoverSafeSet(Cache, "ForeColor", AdjustColor(&H808080, 10))
                    If ParValue <> "" Then
                        HoverSafeSet(Cache, "BorderStyle", 1)
                        HoverSafeSet(Cache, "BorderColor", AdjustColor(CInt(_hoverColors(0)), -3))
                        ' 构建提示名称前缀（取 Tag 中 "提示名称：" 之后直到 "；" 之间的值）
                        Dim tipPrefix As String = HoverBuildTooltipPrefix(ctrl)
                        Dim ParPV As String = tipPrefix & ParValue
                        HoverSafeSet(Cache, "Caption", ParPV)
                        HoverSafeSet(Cache, "TextAlign", 1)
                        ' 按汉字约2、字母约1、符号数字约1的原则计算行数
                        Dim ctrlWidth As Single = HoverSafeGetFloat(Cache, "Width")
                        Dim totalBytes As Integer = HoverGetByteLength(ParPV)
                        If ctrlWidth > 0 Then
                            ' Estimates the line count as ceil((bytes+1)/width×4.52). For example,
                            ' width 200 and 99 bytes give 2.26, which rounds up to 3 lines, so the
                            ' height becomes 42 at 14 per line. A width of zero or less leaves the
                            ' height unchanged.
                            Dim lineCount As Integer = CInt(Math.Ceiling((totalBytes + 1) / ctrlWidth * 4.52))
                            If lineCount < 1 Then lineCount = 1
                            HoverSafeSet(Cache, "Height", CSng(14 * lineCount))
                        End If
                        HoverSafeSet(Cache, "Visible", True)
                    Else
                        ' An empty tip only resets the background here. The label is not hidden by
                        ' this call.
                        HoverSafeSet(Cache, "BackColor", CInt(_hoverColors(0)))
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>从控件 Tag 中提取 "提示名称：" 之后直到 "；" 之间的值，构建提示名称前缀</summary>
    Private Function HoverBuildTooltipPrefix(ctrl As Object) As String
        ' An explicit "提示名称：" in the Tag takes priority. Its value runs up to the first full-width
        ' "；", is trimmed and wrapped in quotes with no trailing label. For example, "提示名称：导出；其他"
        ' gives "导出" in quotes.
        Try
            Dim ctrlTag As String = HoverSafeGetStr(ctrl, "Tag")
            If ctrlTag.Contains("提示名称：") Then
                Dim parts = ctrlTag.Split(New String() {"提示名称："}, StringSplitOptions.None)
                If parts.Length > 1 Then
                    Dim val As String = parts(1).Split(New Char() {"；"c})(0).Trim()
                    Return $"""{val}"""
                End If
            End If
            Dim ct As String = HoverSafeTypeName(ctrl)
            If ct = "Label" Then
                Dim ctrlCaption As String = HoverSafeGetStr(ctrl, "Caption")
                ' Labels are checked against button tags (including HoverIsCustomButton), then
                ' page-header tags, then a leading □ or √ mark. In contains mode, a Tag only needs
                ' to include one of the listed words.
                If HoverIsTextInList(ctrlTag, "自制按钮组,单一功能按钮") OrElse HoverIsCustomButton(ctrl) Then
                    Return $"""{ctrlCaption}""按钮："
                ElseIf HoverIsTextInList(ctrlTag, "自制主多页头部控件,自制子多页头部控件") Then
                    Return $"""{ctrlCaption}""分页标签："
                Else
                    If ctrlCaption.StartsWith("□") OrElse ctrlCaption.StartsWith("√") Then
                        ' The first two characters, the mark and the one after it, are dropped.
                        ' For example, "√ 自动保存" gives "自动保存" quoted plus 选项：. Captions of length
                        ' two or less give an empty quoted name.
                        Dim caption_value As String = If(ctrlCaption.Length > 2, ctrlCaption.Substring(2), "")
                        Return $"""{caption_value}""选项："
                    Else
                        Return ""
                    End If
                End If
            ElseIf ct = "TextBox" Then
                Dim ctrlValue As String = HoverSafeGetStr(ctrl, "Value")
                ' The TextBox branch follows the Label branch using Value, except that
                ' HoverIsCustomButton is not consulted.
                If HoverIsTextInList(ctrlTag, "自制按钮组,单一功能按钮") Then
                    Return $"""{ctrlValue}""按钮："
                ElseIf HoverIsTextInList(ctrlTag, "自制主多页头部控件,自制子多页头部控件") Then
                    Return $"""{ctrlValue}""分页标签："
                Else
                    If ctrlValue.StartsWith("□") OrElse ctrlValue.StartsWith("√") Then
                        Dim value_value As String = If(ctrlValue.Length > 2, ctrlValue.Substring(2), "")
                        Return $"""{value_value}""选项："
                    Else
                        Return ""
                    End If
                End If
            Else
                ' Controls that are neither Label nor TextBox and have no explicit tip name get no
                ' prefix.
                Return ""
            End If
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>按汉字约2、字母约1、符号数字约1计算字节长度</summary>
    Private Function HoverGetByteLength(text As String) As Integer
        ' Each UTF-16 unit above 127 counts as 2 and every other unit as 1. For example, "保存AB"
        ' gives 2+2+1+1=6. A surrogate pair counts as 4.
        If String.IsNullOrEmpty(text) Then Return 0
        Dim bytes As Integer = 0
        For Each c As Char In text
            If AscW(c) > 127 Then
                bytes += 2
            Else
                bytes += 1
            End If
        Next
        Return bytes
    End Function
#End Region
#End Region

End Class
End Namespace
