' Reads and changes theme state for UI controls that are reached through late binding. The
' snapshot methods copy _state, the checked items and the per-card colors into DictionaryCOM and
' ListCOM structures. Card colors resolve in a fixed order: the live _mainFrame for the card 随窗体,
' then the overrides in _colors, then CardColorPresets. SetCardColor and ApplyPresetColors write
' to _colors and push the values onto the matching controls in _ctrlMap. ApplySystemColors derives
' lighter and darker shades through AdjustColor's HSL round trip and paints cached controls of ten
' listed types while redraw is frozen.
Option Explicit On
Namespace ThemeManager
Partial Public Class ThemeManager
    Implements IThemeManager

    ''' <summary>
    ''' Returns a separate DictionaryCOM copy of every key/value pair in _state, so callers can read
    ''' it without touching the live dictionary.
    ''' </summary>
    Public Function GetState() As DictionaryCOM.DictionaryCOM Implements IThemeManager.GetState
        EnsureReady()
        Dim result As New DictionaryCOM.DictionaryCOM()
        For Each kv As KeyValuePair(Of String, Boolean) In _state
            result.Add(kv.Key, kv.Value, False)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Gathers the checked items, two switches, the sizes of _state and _ctrlMap, and the _ctrlMap
    ''' keys joined with commas, for inspecting the manager's current setup.
    ''' </summary>
    Public Function GetDebugInfo() As DictionaryCOM.DictionaryCOM Implements IThemeManager.GetDebugInfo
        EnsureReady()
        Dim result As New DictionaryCOM.DictionaryCOM()
        result.Add("色卡选中", GetChecked("色卡"), False)
        result.Add("位置选中", GetChecked("位置"), False)
        result.Add("风格选中", GetChecked("风格"), False)
        result.Add("边框线", GetSwitch("显示窗体边框线"), False)
        result.Add("关闭动效", GetSwitch("关闭动效"), False)
        result.Add("state数量", _state.Count, False)
        result.Add("ctrlMap数量", _ctrlMap.Count, False)
        Dim keys As New List(Of String)()
        For Each kv As KeyValuePair(Of String, Object) In _ctrlMap
            keys.Add(kv.Key)
        Next
        result.Add("ctrlMap键", String.Join(",", keys), False)
        result.Add("主框架存在", _mainFrame IsNot Nothing, False)
        Return result
    End Function

    ''' <summary>
    ''' Copies each preset into _colors and recolors the mapped control. The arrays are cloned
    ''' because SetCardColor writes into the stored _colors array in place; sharing the preset array
    ''' would let a later edit change CardColorPresets itself.
    ''' </summary>
    Public Function ApplyPresetColors() As Boolean Implements IThemeManager.ApplyPresetColors
        Try
            For Each kv As KeyValuePair(Of String, Long()) In CardColorPresets
                _colors(kv.Key) = CType(kv.Value.Clone(), Long())
                Dim ctrl As Object = Nothing
                ' A card that has no mapped control still gets its colors stored. A control that
                ' rejects a property only skips its own assignment, and the loop goes on to the
                ' next preset.
                If _ctrlMap.TryGetValue(kv.Key, ctrl) AndAlso ctrl IsNot Nothing Then
                    Try
                        ' Index 0 of each pair is the background and index 1 is the foreground,
                        ' the same layout that SetCardColor and GetCardColor use.
                        ctrl.BackColor = kv.Value(0)
                        ctrl.ForeColor = kv.Value(1)
                    Catch ex As Exception
                    End Try
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a nested report with the checked item of each group, two switch flags, and four lists
    ''' (cards, positions, styles, switches). Each list entry holds a name and its checked state,
    ''' and card entries also hold their colors.
    ''' </summary>
    Public Function GetThemeInfo() As DictionaryCOM.DictionaryCOM Implements IThemeManager.GetThemeInfo
        EnsureReady()
        Dim result As New DictionaryCOM.DictionaryCOM()
        result.Add("色卡选中", GetChecked("色卡"), False)
        result.Add("位置选中", GetChecked("位置"), False)
        result.Add("风格选中", GetChecked("风格"), False)
        result.Add("显示窗体边框线", GetSwitch("显示窗体边框线"), False)
        result.Add("关闭动效", GetSwitch("关闭动效"), False)

        Dim cardList As New ListCOM.ListCOM()
        For Each cardName As String In CardItems
            Dim entry As New DictionaryCOM.DictionaryCOM()
            entry.Add("名称", cardName, False)
            entry.Add("勾选", GetSwitch(cardName), False)
            Dim backValue As Object = Nothing
            Dim foreValue As Object = Nothing
            ' The 随窗体 card has no stored pair; it shows the main frame's live colors. Each read
            ' has its own Try, so a failing BackColor still lets ForeColor be read. Both stay
            ' Nothing when there is no frame.
            If cardName.Equals("随窗体", StringComparison.OrdinalIgnoreCase) Then
                If _mainFrame IsNot Nothing Then
                    Try
                        backValue = _mainFrame.BackColor
                    Catch ex As Exception
                    End Try
                    Try
                        foreValue = _mainFrame.ForeColor
                    Catch ex As Exception
                    End Try
                End If
            Else
                ' Same precedence as GetCardColor: a user override in _colors wins over the
                ' preset. A card found in neither adds Nothing for both colors.
                If _colors.ContainsKey(cardName) Then
                    backValue = _colors(cardName)(0)
                    foreValue = _colors(cardName)(1)
                ElseIf CardColorPresets.ContainsKey(cardName) Then
                    backValue = CardColorPresets(cardName)(0)
                    foreValue = CardColorPresets(cardName)(1)
                End If
            End If
            entry.Add("背景色", backValue, False)
            entry.Add("字体色", foreValue, False)
            cardList.Add(entry)
        Next
        result.Add("色卡组", cardList, False)

        Dim positionList As New ListCOM.ListCOM()
        For Each positionName As String In PositionItems
            Dim entry As New DictionaryCOM.DictionaryCOM()
            entry.Add("名称", positionName, False)
            entry.Add("勾选", GetSwitch(positionName), False)
            positionList.Add(entry)
        Next
        result.Add("位置组", positionList, False)

        Dim styleList As New ListCOM.ListCOM()
        For Each styleName As String In StyleItems
            Dim entry As New DictionaryCOM.DictionaryCOM()
            entry.Add("名称", styleName, False)
            entry.Add("勾选", GetSwitch(styleName), False)
            styleList.Add(entry)
        Next
        result.Add("风格组", styleList, False)

        Dim switchList As New ListCOM.ListCOM()
        For Each switchName As String In SwitchItems
            Dim entry As New DictionaryCOM.DictionaryCOM()
            entry.Add("名称", switchName, False)
            entry.Add("勾选", GetSwitch(switchName), False)
            switchList.Add(entry)
        Next
        result.Add("开关组", switchList, False)
        Return result
    End Function

    ''' <summary>
    ''' Changes one color of a named card and reports whether it was accepted. The name must match
    ''' an entry in CardItems, ignoring case, and colorType must be "back" or "fore"; anything else
    ''' returns False.
    ''' </summary>
    Public Function SetCardColor(cardName As String, Optional colorType As String = "back", Optional color As Object = Nothing) As Boolean Implements IThemeManager.SetCardColor
        EnsureReady()
        If String.IsNullOrEmpty(cardName) Then Return False
        Dim found As Boolean = False
        For Each item As String In CardItems
            If item.Equals(cardName, StringComparison.OrdinalIgnoreCase) Then
                found = True
                Exit For
            End If
        Next
        If Not found Then Return False

        Dim value As Long = 0
        Try
            ' An omitted color is Nothing, which CLng turns into 0. A value that cannot be
            ' converted, such as a non-numeric string, is logged and rejected before any state
            ' changes.
            value = CLng(color)
        Catch ex As Exception
            Console.WriteLine(String.Format("[SetCardColor] CLng({0}={1}) 失败: {2}", If(color?.GetType().Name, "Nothing"), color, ex.Message))
            Return False
        End Try

        ' For 随窗体 the color goes straight onto the main frame and nothing is kept in _colors. A
        ' property failure is logged and falls through to return False.
        If cardName.Equals("随窗体", StringComparison.OrdinalIgnoreCase) Then
            If _mainFrame Is Nothing Then Return False
            Try
                If colorType.Equals("back", StringComparison.OrdinalIgnoreCase) Then
                    _mainFrame.BackColor = value
                    Return True
                End If
                If colorType.Equals("fore", StringComparison.OrdinalIgnoreCase) Then
                    _mainFrame.ForeColor = value
                    Return True
                End If
            Catch ex As Exception
                Console.WriteLine(String.Format("[SetCardColor] 随窗体: {0}", ex.Message))
            End Try
            Return False
        Else
            ' A card with no override yet gets a new two-slot pair whose other slot starts at 0.
            ' Setting "back" to 255 on a new card therefore stores {255, 0}.
            Dim pair As Long() = Nothing
            If _colors.ContainsKey(cardName) Then
                pair = _colors(cardName)
            Else
                pair = New Long(1) {}
            End If
            If colorType.Equals("back", StringComparison.OrdinalIgnoreCase) Then
                pair(0) = value
            ElseIf colorType.Equals("fore", StringComparison.OrdinalIgnoreCase) Then
                pair(1) = value
            Else
                ' An unknown colorType returns here, before anything is written, so _colors and
                ' the control stay unchanged.
                Return False
            End If
            _colors(cardName) = pair
            Dim ctrl As Object = Nothing
            If _ctrlMap.TryGetValue(cardName, ctrl) AndAlso ctrl IsNot Nothing Then
                Try
                    If colorType.Equals("back", StringComparison.OrdinalIgnoreCase) Then
                        ctrl.BackColor = value
                    ElseIf colorType.Equals("fore", StringComparison.OrdinalIgnoreCase) Then
                        ctrl.ForeColor = value
                    End If
                Catch ex As Exception
                    Console.WriteLine(String.Format("[SetCardColor] {0} BackColor={1}: {2}", cardName, value, ex.Message))
                End Try
            Else
                Console.WriteLine(String.Format("[SetCardColor] {0} 控件不在 _ctrlMap 或为 Nothing", cardName))
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Looks up one card color using the same name check as SetCardColor. Returns Nothing for an
    ''' unknown card, a missing frame, an unknown colorType, or a card with neither an override nor
    ''' a preset.
    ''' </summary>
    Public Function GetCardColor(cardName As String, Optional colorType As String = "back") As Object Implements IThemeManager.GetCardColor
        EnsureReady()
        If String.IsNullOrEmpty(cardName) Then Return Nothing
        Dim found As Boolean = False
        For Each item As String In CardItems
            If item.Equals(cardName, StringComparison.OrdinalIgnoreCase) Then
                found = True
                Exit For
            End If
        Next
        If Not found Then Return Nothing

        If cardName.Equals("随窗体", StringComparison.OrdinalIgnoreCase) Then
            If _mainFrame Is Nothing Then Return Nothing
            Try
                If colorType.Equals("back", StringComparison.OrdinalIgnoreCase) Then Return _mainFrame.BackColor
                If colorType.Equals("fore", StringComparison.OrdinalIgnoreCase) Then Return _mainFrame.ForeColor
            Catch ex As Exception
            End Try
            Return Nothing
        Else
            ' When an override exists but colorType is neither "back" nor "fore", control falls
            ' through to the preset check, which also matches nothing and ends at Nothing.
            If _colors.ContainsKey(cardName) Then
                Dim pair As Long() = _colors(cardName)
                If colorType.Equals("back", StringComparison.OrdinalIgnoreCase) Then Return pair(0)
                If colorType.Equals("fore", StringComparison.OrdinalIgnoreCase) Then Return pair(1)
            End If
            If CardColorPresets.ContainsKey(cardName) Then
                If colorType.Equals("back", StringComparison.OrdinalIgnoreCase) Then Return CardColorPresets(cardName)(0)
                If colorType.Equals("fore", StringComparison.OrdinalIgnoreCase) Then Return CardColorPresets(cardName)(1)
            End If
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Shifts a color's lightness by level percent. Red is taken from the lowest byte and blue from
    ''' the third byte, and the result is packed the same way. Example: 255 (pure red) gives H=0,
    ''' S=1, L=0.5; level 3 raises L to 0.53, which gives p=0.06 and q=1, so the output is R=255,
    ''' G=15, B=15, packed as 987135.
    ''' </summary>
    Public Function AdjustColor(baseColor As Integer, Optional level As Integer = 3) As Integer Implements IThemeManager.AdjustColor
        Dim red As Integer = baseColor And 255
        Dim green As Integer = (baseColor >> 8) And 255
        Dim blue As Integer = (baseColor >> 16) And 255
        Dim hue As Double, saturation As Double, lightness As Double
        RgbToHsl(red, green, blue, hue, saturation, lightness)
        lightness += level / 100.0
        ' Lightness is clamped to 0..1 so that a large level saturates to black or white and does
        ' not produce out-of-range channels.
        If lightness < 0.0 Then lightness = 0.0
        If lightness > 1.0 Then lightness = 1.0
        Dim newRed As Integer, newGreen As Integer, newBlue As Integer
        HslToRgb(hue, saturation, lightness, newRed, newGreen, newBlue)
        Return newRed Or (newGreen << 8) Or (newBlue << 16)
    End Function

    ''' <summary>
    ''' Converts 0..255 channels to HSL with every value in 0..1; the hue is in turns, not degrees.
    ''' Gray input, where max equals min, gives zero hue and zero saturation, which keeps the
    ''' division by delta from running.
    ''' </summary>
    Private Shared Sub RgbToHsl(r As Integer, g As Integer, b As Integer, ByRef h As Double, ByRef s As Double, ByRef l As Double)
        Dim rf As Double = r / 255.0
        Dim gf As Double = g / 255.0
        Dim bf As Double = b / 255.0
        Dim maxValue As Double = Math.Max(rf, Math.Max(gf, bf))
        Dim minValue As Double = Math.Min(rf, Math.Min(gf, bf))
        l = (maxValue + minValue) / 2.0
        If maxValue = minValue Then
            h = 0.0
            s = 0.0
        Else
            Dim delta As Double = maxValue - minValue
            If l > 0.5 Then
                s = delta / (2.0 - maxValue - minValue)
            Else
                s = delta / (maxValue + minValue)
            End If
            If maxValue = rf Then
                h = (gf - bf) / delta
                ' With red as the maximum, (g-b)/delta is negative when blue exceeds green. Adding
                ' 6 moves it into 0..6 before the division by 6.
                If gf < bf Then h = h + 6.0
            ElseIf maxValue = gf Then
                h = (bf - rf) / delta + 2.0
            Else
                h = (rf - gf) / delta + 4.0
            End If
            h = h / 6.0
        End If
    End Sub

    ''' <summary>
    ''' Converts HSL back to channels. With zero saturation all three channels equal L*255.
    ''' Otherwise each channel samples HueToRgb at a hue offset by a third of a turn. The results
    ''' are clamped to 0..255 after CInt rounding.
    ''' </summary>
    Private Shared Sub HslToRgb(h As Double, s As Double, l As Double, ByRef r As Integer, ByRef g As Integer, ByRef b As Integer)
        If s = 0.0 Then
            r = CInt(l * 255.0)
            g = r
            b = r
        Else
            Dim q As Double = If(l < 0.5, l * (1.0 + s), l + s - l * s)
            Dim p As Double = 2.0 * l - q
            r = CInt(HueToRgb(p, q, h + 1.0 / 3.0) * 255.0)
            g = CInt(HueToRgb(p, q, h) * 255.0)
            b = CInt(HueToRgb(p, q, h - 1.0 / 3.0) * 255.0)
        End If
        If r < 0 Then
            r = 0
        ElseIf r > 255 Then
            r = 255
        End If
        If g < 0 Then
            g = 0
        ElseIf g > 255 Then
            g = 255
        End If
        If b < 0 Then
            b = 0
        ElseIf b > 255 Then
            b = 255
        End If
    End Sub

    ''' <summary>
    ''' Evaluates the piecewise HSL channel curve at t, which is first wrapped into 0..1. The curve
    ''' rises from p to q over the first sixth, holds at q until 0.5, falls back to p by two thirds,
    ''' and stays at p after that.
    ''' </summary>
    Private Shared Function HueToRgb(p As Double, q As Double, t As Double) As Double
        If t < 0.0 Then t += 1
        If t > 1.0 Then t -= 1
        If t < 1.0 / 6.0 Then
            Return p + (q - p) * 6.0 * t
        ElseIf t < 0.5 Then
            Return q
        ElseIf t < 2.0 / 3.0 Then
            Return p + (q - p) * (2.0 / 3.0 - t) * 6.0
        Else
            Return p
        End If
    End Function

    ''' <summary>
    ''' Recolors cached controls from the system base colors. Mode 11 touches only controls whose
    ''' tag contains 自制按钮 or 自制按钮组. Mode 1 also sets the form background. Returns False on any
    ''' unhandled error.
    ''' </summary>
    Public Function ApplySystemColors(Optional mode As Integer = 1) As Boolean Implements IThemeManager.ApplySystemColors
        EnsureReady()
        Try
            ' The state is synced from the controls first, so that GetChecked reads the current
            ' checked card. Redraw is frozen for the whole pass, and the Finally below unfreezes
            ' it on both success and failure.
            SyncStateFromControls()
            FreezeRedraw()
            Try
                Dim baseBack As Long = _systemBackColor
                Dim baseFore As Long = _systemForeColor
                ' CInt throws on a stored color above the Integer range; the outer Catch then
                ' returns False after redraw has been restored.
                Dim lighterBack As Long = AdjustColor(CInt(baseBack), 2)
                Dim darkerBack As Long = AdjustColor(CInt(baseBack), -2)
                ' The edge shades step back by 2 from the lighter and darker backs. Highlight and
                ' shadow therefore sit near the base and one step darker than darkerBack.
                Dim lighterEdge As Long = AdjustColor(CInt(lighterBack), -2)
                Dim darkerEdge As Long = AdjustColor(CInt(darkerBack), -2)
                Dim shadowColor As Long = darkerEdge
                Dim highlightColor As Long = lighterEdge
                Dim cardBack As Long = baseBack
                Dim cardFore As Long = baseFore
                Dim checkedCard As String = GetChecked("色卡")
                ' With no checked card, the frame-following card is assumed, which uses a slightly
                ' darker base background and the fixed foreground constant.
                If String.IsNullOrEmpty(checkedCard) Then checkedCard = "随窗体"
                Dim typeNames As String()
                If checkedCard.Equals("随窗体", StringComparison.OrdinalIgnoreCase) Then
                    cardBack = AdjustColor(CInt(baseBack), -1)
                    cardFore = 7895160L
                Else
                    ' Other cards take GetCardColor's resolved override or preset, and keep the
                    ' base colors for a side that resolves to Nothing.
                    Dim backValue As Object = GetCardColor(checkedCard, "back")
                    Dim foreValue As Object = GetCardColor(checkedCard, "fore")
                    If backValue IsNot Nothing Then cardBack = CLng(backValue)
                    If foreValue IsNot Nothing Then cardFore = CLng(foreValue)
                End If
                typeNames = New String() {"Frame", "Label", "TextBox", "ListBox", "ComboBox", "CheckBox", "CommandButton", "OptionButton", "SpinButton", "MultiPage"}
                For Each typeName As String In typeNames
                    Dim controls As ListCOM.ListCOM = _cache.GetByType(typeName, 0, False)
                    For idx As Integer = 0 To controls.Count - 1
                        Dim ctrl As Object = controls(idx)
                        If ctrl Is Nothing Then Continue For
                        ' Tag and Caption are read inside their own Try blocks because not every
                        ' control type exposes both. A missing or Nothing value becomes an empty
                        ' string, so the Contains checks below never see Nothing.
                        Dim tag As String = ""
                        Try
                            tag = CStr(ctrl.Tag)
                        Catch ex As Exception
                        End Try
                        If tag Is Nothing Then tag = ""
                        Dim tagLower As String = tag.ToLower()
                        Dim caption As String = ""
                        Try
                            caption = CStr(ctrl.Caption)
                        Catch ex As Exception
                        End Try
                        If caption Is Nothing Then caption = ""
                        If mode = 11 Then
                            If Not tagLower.Contains("自制按钮组") AndAlso Not tagLower.Contains("自制按钮") Then
                                Continue For
                            End If
                        End If
                        ' Tag markers opt a control out of individual color changes: 不变背景色 for the
                        ' background, 不变边框色 for the border and 不变字体色 for the font color. Each is
                        ' checked separately.
                        Dim changeBack As Boolean = Not tagLower.Contains("不变背景色")
                        Dim changeBorder As Boolean = Not tagLower.Contains("不变边框色")
                        Dim changeFore As Boolean = Not tagLower.Contains("不变字体色")
                        Dim ctrlHeight As Double = 0.0
                        Dim ctrlWidth As Double = 0.0
                        Try
                            ctrlHeight = CDbl(ctrl.Height)
                        Catch ex As Exception
                        End Try
                        Try
                            ctrlWidth = CDbl(ctrl.Width)
                        Catch ex As Exception
                        End Try
                        Try
                            ' The error from each control is swallowed, so one control that fails
                            ' does not stop the others from being painted.
                            ApplyColorToControl(ctrl, typeName, tagLower, caption, changeBack, changeBorder, changeFore, ctrlHeight, ctrlWidth, baseBack, baseFore, lighterBack, darkerBack, shadowColor, highlightColor, cardBack, cardFore)
                        Catch ex As Exception
                        End Try
                    Next
                Next
                ' Only mode 1 repaints the form itself. Mode 11, which is limited to the button
                ' tags, leaves the form background as it is.
                If mode = 1 Then
                    Dim form As Object = _cache.GetForm()
                    If form IsNot Nothing Then
                        Try
                            form.BackColor = baseBack
                        Catch ex As Exception
                        End Try
                    End If
                End If
                Return True
            Finally
                UnfreezeRedraw()
            End Try
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
End Namespace
