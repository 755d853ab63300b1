' Keeps theme options (single-choice groups and on/off items) as an item-to-checked dictionary
' `_state`, a per-item back/fore color pair dictionary `_colors`, and a map `_ctrlMap` from item
' name to the form control that shows it. Init scans the form's controls through `_cache`. Load
' parses a "|"-separated state text and Save writes one back. EnsureReady runs Init and Load from
' the storage cell on the first public query. Controls show each item as "√ name" or "□ name":
' SyncControlValues writes memory to controls, and SyncStateFromControls reads controls back, so
' most queries call it before reading `_state`.
Namespace ThemeManager
Partial Public Class ThemeManager
    Implements IThemeManager
#Region "Win32 API 声明"

#End Region

#Region "组与项目定义"

#End Region

#Region "成员变量"

    '冻结重绘状态（支持嵌套计数，确保子页操作不会提前解冻父窗体重绘）
#End Region

#Region "内部方法定义"

    '解冻窗体重绘（支持嵌套，确保多层操作都完成后才解冻）
    Private Sub UnfreezeRedraw()
        ' The count guard means extra unfreeze calls leave the count at zero instead of going
        ' negative; with two nested freezes the first call only drops 2 to 1, and the second drops
        ' it to 0 and resumes drawing.
        If _freezeCount > 0 Then
            _freezeCount -= 1
            If _freezeCount = 0 Then
                '如果是最后一层（最外层），则进行解冻动作
                SendMessage(_freezeHwnd, WM_SETREDRAW, 1, 0)

                '触发一次重绘，确保显示
                Try
                    ' A failing Repaint is swallowed so the handle and form references below are
                    ' still cleared.
                    _freezeForm.Repaint()
                Catch
                End Try

                ' A zero handle and empty form mark that no freeze is active.
                _freezeHwnd = IntPtr.Zero
                _freezeForm = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs its work once per instance. Load also sets `_initialized`, so if Load is called
    ''' directly before any query, this exits at once and does not call Init.
    ''' </summary>
    Private Sub EnsureReady()
        If _initialized Then Exit Sub
        Init()
        ' With no storage cell set yet, InitStorage is asked for one with fixed arguments; if that
        ' still yields nothing, the state stays as Init left it.
        If _storageCell Is Nothing Then
            InitStorage("数据源", "主题设置", "")
        End If
        If _storageCell IsNot Nothing Then
            '从存储格单元读取状态文本，为空或解析失败则使用默认状态
            Dim text As String = ""
            ' A failing read leaves `text` empty, which sends it down the default-state path
            ' below.
            Try
                Dim v As Object = _storageCell.Value
                If v IsNot Nothing Then text = CStr(v)
            Catch
            End Try

            ' Writing the default text back to the cell means later starts read the same state
            ' instead of regenerating it.
            If String.IsNullOrEmpty(text) Then
                text = GetDefaultStateText()
                _storageCell.Value = text
                '默认状态也需要应用预设颜色到内存和控件，否则颜色为空
                ApplyPresetColors()
            End If

            ' Load clears and rebuilds `_state` and `_colors` from the text, then fills in any
            ' missing card colors from the presets.
            Load(text)

            '将状态同步到控件文本（√/□ + 显示文本），保证 Repaint 可见
            For Each kvp In _ctrlMap
                If kvp.Value Is Nothing Then Continue For
                Dim name As String = kvp.Key
                Dim isChecked As Boolean = _state.ContainsKey(name) AndAlso _state(name)
                Dim checkMark As String = If(isChecked, "√", "□")
                Try
                    kvp.Value.Value = checkMark & " " & name
                Catch
                End Try
            Next
        End If
        ' Set last so the steps above run fully before later calls skip them.
        _initialized = True
    End Sub


#End Region

#Region "IThemeManager 接口实现"

#Region "端口"

#Region "初始化"

    ''' <summary>
    ''' Returns True unless an exception escapes; most sub-steps swallow their own errors, so True
    ''' does not mean every control was found. An omitted anchorCell keeps the one from an earlier
    ''' call.
    ''' </summary>
    Public Function Init(Optional form As Object = Nothing,
                    Optional mainFrameTag As String = "自制主题框架",
                    Optional anchorCell As Object = Nothing) As Boolean Implements IThemeManager.Init
        If anchorCell IsNot Nothing Then _anchorCell = anchorCell
        Try
            ' An explicit form rebuilds the cache; otherwise the cached form is reused, and the
            ' cache is built from Nothing only when it holds no form yet.
            If form IsNot Nothing Then
                _cache.BuildCache(form)
            ElseIf _cache.GetForm() Is Nothing Then
                _cache.BuildCache(Nothing)
            End If
            _mainFrame = Nothing
            If Not String.IsNullOrEmpty(mainFrameTag) Then
                ' Lookup order: the given tag with mode 1, then the same tag with mode 5, then the
                ' default tag "自制主题框架" with mode 1.
                _mainFrame = _cache.GetControlByTag(mainFrameTag, 1)
                If _mainFrame Is Nothing Then _mainFrame = _cache.GetControlByTag(mainFrameTag, 5)
                If _mainFrame Is Nothing Then _mainFrame = _cache.GetControlByTag("自制主题框架", 1)
            End If

            '清空主控件映射
            _ctrlMap.Clear()

            '获取主框架范围内的所有控件
            Dim allCtrls As ListCOM.ListCOM
            ' Item controls are searched only inside the main frame, found by its Name. If that
            ' container yields no controls, or there is no frame, the whole form's control list is
            ' used.
            If _mainFrame IsNot Nothing Then
                Dim frameName As String = ""
                Try
                    frameName = CStr(_mainFrame.Name)
                Catch
                End Try
                allCtrls = _cache.GetByContainer(frameName, True, 0)
                If allCtrls.Count = 0 Then allCtrls = _cache.GetAllControls()
            Else
                allCtrls = _cache.GetAllControls()
            End If

            '遍历控件池，提取所有已知主控件项目
            '设计逻辑：
            '  1. 组规则只需"组排他"——同组的选项单选联动即可。
            '  2. 控件池只需"已知项目"——只要控件上的文本属于已知项目（来自某个组），就录入映射。
            '  3. 全局项（如"语播显示"，不属于任何组）也应被录入，避免 ToggleSwitch 失败。
            Dim ctrlCount As Integer = 0
            ' Each control's text comes from Value, or from Text if Value cannot be read. Controls
            ' with neither, or with empty text or display text, are skipped.
            For i As Integer = 0 To allCtrls.Count - 1
                Dim obj As Object = allCtrls(i)
                If obj Is Nothing Then Continue For

                Dim valStr As String = ""
                Try
                    valStr = CStr(obj.Value)
                Catch
                    Try
                        valStr = CStr(obj.Text)
                    Catch
                        Continue For
                    End Try
                End Try
                If String.IsNullOrEmpty(valStr) Then Continue For

                Dim itemDisplay As String = ExtractDisplayText(valStr)
                If String.IsNullOrEmpty(itemDisplay) Then Continue For

                '仅验证项目名属于已知集合（与已定义的某个组有关）
                If IsKnownItem(itemDisplay) Then
                    ' If two controls show the same item, the later one in the list replaces the
                    ' earlier one in the map.
                    _ctrlMap(itemDisplay) = obj
                    ctrlCount += 1
                End If
            Next

            '查找主多页和头/尾部容器
            _mainMultiPage = _cache.GetControlByTag("主多页", 1)
            '验证 _mainMultiPage 确实是 MultiPage 控件，不是主题框架本身
            If _mainMultiPage IsNot Nothing Then
                Try
                    ' A tagged control whose TypeName is not MultiPage is dropped, so the lookup
                    ' by control type below is tried instead.
                    Dim mpType As String = TypeName(_mainMultiPage)
                    If mpType <> "MultiPage" Then
                        _mainMultiPage = Nothing
                    End If
                Catch
                End Try
            End If
            '如果未找到，尝试直接按控件类型查找（支持词条 "MultiPage"）
            If _mainMultiPage Is Nothing Then
                _mainMultiPage = _cache.GetControlByType("MultiPage", 0)
            End If
            _headerFrame = _cache.GetControlByTag("自制主多页头部框架", 1)
            '验证 _headerFrame 确实是 Frame 控件
            If _headerFrame IsNot Nothing Then
                Try
                    Dim hfType As String = TypeName(_headerFrame)
                    If hfType <> "Frame" Then
                        _headerFrame = Nothing
                    End If
                Catch
                End Try
            End If

            '主多页 Tag 初始化：如果 Tag 格式不符，写入默认值
            If _mainMultiPage IsNot Nothing Then
                Dim tagStr As String = ""
                Try : tagStr = CStr(_mainMultiPage.Tag) : Catch : End Try
                ' A Tag without ":" is replaced by a default built from the form size. A 600 by
                ' 400 form gives "顶:600x400;底:600x400;左:600x400"; forms not wider than 100 or not
                ' taller than 30 are left untouched.
                If String.IsNullOrEmpty(tagStr) OrElse Not tagStr.Contains(":") Then
                    '从 _cache 获取窗体尺寸计算顶/底/左默认值
                    Dim frm As Object = _cache.GetForm()
                    If frm IsNot Nothing Then
                        Try
                            Dim fw As Single = CSng(frm.Width)
                            Dim fh As Single = CSng(frm.Height)
                            If fw > 100 AndAlso fh > 30 Then
                                Dim wh As String = CStr(fw) & "x" & CStr(fh)
                                _mainMultiPage.Tag = "顶:" & wh & ";底:" & wh & ";左:" & wh
                            End If
                        Catch
                        End Try
                    End If
                End If
            End If
            ' Rebuilt on every Init; only controls tagged 自制子多页头部 whose TypeName is Frame are
            ' kept.
            _subHeaderFrames = New List(Of Object)()
            Dim subHeaders As ListCOM.ListCOM = _cache.GetByTag("自制子多页头部", 1, False)
            If subHeaders IsNot Nothing AndAlso subHeaders.Count > 0 Then
                For i As Integer = 0 To subHeaders.Count - 1
                    Dim obj As Object = subHeaders(i)
                    If obj Is Nothing Then Continue For
                    Try
                        Dim otype As String = TypeName(obj)
                        If otype = "Frame" Then _subHeaderFrames.Add(obj)
                    Catch
                    End Try
                Next
            End If

            '重置头/子头框架内的有序控件列表缓存
            _headerCtrlOrder = Nothing
            _subHeaderCtrlOrder.Clear()
            If _headerFrame IsNot Nothing Then
                '获取头部控件
                GetHeaderControls()
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Each "|"-separated entry reads "name:state", optionally followed by ";back;fore". Both
    ''' dictionaries are cleared first, so empty text returns True with no state at all, and an
    ''' exception partway through returns False with only the entries parsed so far.
    ''' </summary>
    Public Function Load(text As String) As Boolean Implements IThemeManager.Load
        _state.Clear()
        _colors.Clear()
        _initialized = True

        If String.IsNullOrEmpty(text) Then Return True

        Try
            Dim items = text.Split("|"c)
            For Each item In items
                If String.IsNullOrEmpty(item) Then Continue For

                Dim parts = item.Split(";"c)
                Dim nameState As String = parts(0)

                Dim colonIdx As Integer = nameState.IndexOf(":"c)
                ' Entries without a colon carry no state and are ignored.
                If colonIdx < 0 Then Continue For

                Dim name As String = nameState.Substring(0, colonIdx)
                Dim stateStr As String = nameState.Substring(colonIdx + 1)

                '系统底色级特殊键
                If name.Equals("__sysback", StringComparison.OrdinalIgnoreCase) Then
                    Dim sb As Long
                    If Long.TryParse(stateStr, sb) Then
                        _systemBackColor = sb
                        _systemForeColor = AdjustColor(CInt(_systemBackColor), -4)
                    End If
                    Continue For
                End If

                '解析多编码：新格式 "状态符 项目名"（如 "√ 深海蓝"），将转为 "状态符 显示名" 一起读取
                Dim stateSymbol As String = ""
                Dim itemName As String = ""
                ' New format: the state starts with one of √□○●, and the rest is the item name, or
                ' the text before the colon when the rest is empty. "深海蓝:√" gives item 深海蓝; "x:●
                ' 深海蓝" gives item 深海蓝 with the ● symbol.
                If stateStr.Length > 0 AndAlso "√□○●".IndexOf(stateStr(0)) >= 0 Then
                    stateSymbol = stateStr(0).ToString()
                    Dim rest = stateStr.Substring(1).Trim()
                    '状态符后为空时，项目名取冒号前的名称
                    If String.IsNullOrEmpty(rest) Then
                        itemName = name.Trim()
                    Else
                        itemName = rest
                    End If
                Else
                    '旧格式 兼容：stateStr 本身含 √/□ 字符
                    If stateStr.Contains("√") Then
                        stateSymbol = "√"
                        itemName = stateStr.Replace("√", "").Trim()
                    ElseIf stateStr.Contains("□") Then
                        stateSymbol = "□"
                        itemName = stateStr.Replace("□", "").Trim()
                    End If
                End If

                '验证 itemName
                If String.IsNullOrEmpty(itemName) Then Continue For
                If Not IsKnownItem(itemName) Then Continue For

                '解析后，将状态写入内存
                _state(itemName) = (stateSymbol = "√" OrElse stateSymbol = "●")

                ' A color pair is kept only for items that have a card preset and only when both
                ' numbers parse; other items get the preset colors in the loop below.
                If parts.Length >= 3 AndAlso CardColorPresets.ContainsKey(itemName) Then
                    Dim c1, c2 As Long
                    If Long.TryParse(parts(1), c1) AndAlso Long.TryParse(parts(2), c2) Then
                        _colors(itemName) = {c1, c2}
                    End If
                End If
            Next

            '从主题文本载入后，确保所有管理项目都有颜色条目
            '（如果颜色文本解析未完成，则使用预设颜色初始化）
            For Each itemName In CardItems
                If Not itemName.Equals("随窗体", StringComparison.OrdinalIgnoreCase) Then
                    If Not _colors.ContainsKey(itemName) AndAlso CardColorPresets.ContainsKey(itemName) Then
                        _colors(itemName) = CType(CardColorPresets(itemName).Clone(), Long())
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Control state is pulled in first, then each item becomes "name:√" or "name:□", plus
    ''' ";back;fore" when it has colors. Only √/□ are written, so an item loaded as ● comes back as
    ''' √. Example: 深海蓝 checked with colors 1 and 2 gives "深海蓝:√;1;2|__sysback:N".
    ''' </summary>
    Public Function Save() As String Implements IThemeManager.Save
        '从控件值中同步最新状态
        SyncStateFromControls()

        '遍历内存中的状态，逐项生成状态条目
        Dim parts As New List(Of String)()

        For Each kvp In _state
            Dim stateSymbol As String = If(kvp.Value, "√", "□")
            Dim item As String = kvp.Key & ":" & stateSymbol

            If _colors.ContainsKey(kvp.Key) Then
                Dim c() = _colors(kvp.Key)
                item &= ";" & c(0).ToString() & ";" & c(1).ToString()
            End If

            parts.Add(item)
        Next

        ' Always appended last, so Load's "__sysback" branch can restore the system colors.
        parts.Add("__sysback:" & _systemBackColor.ToString())

        Return String.Join("|", parts)
    End Function

#Region "状态/子对象 获取/创建 级端口"

    ''' <summary>
    ''' Returns the first checked item in the group's defined order, or "" for an unknown group or a
    ''' group with nothing checked.
    ''' </summary>
    Public Function GetChecked(groupName As String) As String Implements IThemeManager.GetChecked
        EnsureReady()
        SyncStateFromControls()
        If Not GroupDefs.ContainsKey(groupName) Then Return ""
        Dim items() As String = GroupDefs(groupName)
        For Each _item In items
            If _state.ContainsKey(_item) AndAlso _state(_item) Then Return _item
        Next
        Return ""
    End Function

    ''' <summary>
    ''' If the checked item has no mapped control, this returns Nothing at once instead of looking
    ''' at later items.
    ''' </summary>
    Public Function GetCheckedControl(groupName As String) As Object Implements IThemeManager.GetCheckedControl
        EnsureReady()
        SyncStateFromControls()
        If Not GroupDefs.ContainsKey(groupName) Then Return Nothing
        Dim items() As String = GroupDefs(groupName)
        For Each _item In items
            If _state.ContainsKey(_item) AndAlso _state(_item) Then
                If _ctrlMap.ContainsKey(_item) AndAlso _ctrlMap(_item) IsNot Nothing Then
                    Return _ctrlMap(_item)
                End If
                Return Nothing
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' "框架" as either argument returns the main frame. With a group, only that group's items are
    ''' matched; without one, the whole control map is searched. Both matches ignore case.
    ''' </summary>
    Public Function GetControl(displayText As String, Optional groupName As String = "") As Object Implements IThemeManager.GetControl
        EnsureReady()
        If String.IsNullOrEmpty(displayText) Then Return Nothing
        If displayText = "框架" OrElse groupName = "框架" Then Return _mainFrame
        If Not String.IsNullOrEmpty(groupName) Then
            If Not GroupDefs.ContainsKey(groupName) Then Return Nothing
            Dim groupItems() As String = GroupDefs(groupName)
            For i As Integer = 0 To groupItems.Length - 1
                If groupItems(i).Equals(displayText, StringComparison.OrdinalIgnoreCase) Then
                    If _ctrlMap.ContainsKey(groupItems(i)) AndAlso _ctrlMap(groupItems(i)) IsNot Nothing Then
                        Return _ctrlMap(groupItems(i))
                    End If
                    Exit For
                End If
            Next
            Return Nothing
        End If

        For Each kvp In _ctrlMap
            If kvp.Key.Equals(displayText, StringComparison.OrdinalIgnoreCase) Then
                If kvp.Value IsNot Nothing Then Return kvp.Value
                Exit For
            End If
        Next
        Return Nothing
    End Function


#End Region

#Region "状态读写 原子接口"

    ''' <summary>
    ''' Unknown or never-set items read as False.
    ''' </summary>
    Public Function GetSwitch(item As String) As Boolean Implements IThemeManager.GetSwitch
        EnsureReady()
        SyncStateFromControls()
        If _state.ContainsKey(item) Then Return _state(item)
        Return False
    End Function

    Public Function ToggleRadio(Optional groupName As String = "", Optional item As String = "") As Boolean Implements IThemeManager.ToggleRadio
        EnsureReady()
        '未指定组名时，按项目名反查它属于哪个组
        If String.IsNullOrEmpty(groupName) Then
            ' Only these three groups are searched, in this order, and the first group that lists
            ' the item wins; an item in none of them returns False.
            Dim searchGroups() As String = {"色卡", "位置", "风格"}
            For Each _g In searchGroups
                If Not GroupDefs.ContainsKey(_g) Then Continue For
                Dim groupItems() As String = GroupDefs(_g)
                For Each _item In groupItems
                    If _item.Equals(item, StringComparison.OrdinalIgnoreCase) Then
                        groupName = _g
                        Exit For
                    End If
                Next
                If groupName <> "" Then Exit For
            Next
            If String.IsNullOrEmpty(groupName) Then Return False
        End If

        If Not GroupDefs.ContainsKey(groupName) Then Return False
        If Not IsKnownItem(item) Then Return False

        Try
            Dim groupItems() As String = GroupDefs(groupName)
            ' Every item of the group is rewritten, so exactly the matching item becomes True. A
            ' known item from another group leaves this whole group False.
            For Each i In groupItems
                _state(i) = i.Equals(item, StringComparison.OrdinalIgnoreCase)
            Next
            ' Controls are redrawn before layout is reapplied, and only the 位置 and 风格 groups
            ' trigger a layout step.
            SyncControlValues()

            Select Case groupName
                Case "位置" : ApplyPosition()
                Case "风格" : ApplyStyle()
            End Select

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' An item with no entry counts as off, so the first toggle turns it on. This works from
    ''' `_state` as it stands without reading controls first, and it returns the new state, or False
    ''' on failure.
    ''' </summary>
    Public Function ToggleSwitch(item As String) As Boolean Implements IThemeManager.ToggleSwitch
        EnsureReady()
        If Not IsKnownItem(item) Then Return False
        Try
            If Not _state.ContainsKey(item) Then
                _state(item) = True
            Else
                _state(item) = Not _state(item)
            End If
            SyncControlValues()
            Return _state(item)
        Catch ex As Exception
            Return False
        End Try
    End Function


#End Region

#Region "业务侧单选组的简单封装"

    ''' <summary>
    ''' Steps cyclically through CardItems. Any direction that is not positive steps backward; with
    ''' 4 cards, forward from index 3 gives 0, and backward from 0 gives (0-1+4) Mod 4 = 3.
    ''' </summary>
    Public Function SwitchCard(Optional direction As Integer = 1) As String Implements IThemeManager.SwitchCard
        EnsureReady()
        Dim current As String = GetChecked("色卡")
        ' With no card checked, the walk starts from 随窗体.
        If String.IsNullOrEmpty(current) Then current = "随窗体"

        Dim idx As Integer = -1
        For i As Integer = 0 To CardItems.Length - 1
            If CardItems(i).Equals(current, StringComparison.OrdinalIgnoreCase) Then
                idx = i
                Exit For
            End If
        Next

        ' A current card missing from CardItems is treated as the last one, so a forward step
        ' wraps to the first.
        If idx < 0 Then idx = CardItems.Length - 1

        Dim nextIdx As Integer
        If direction > 0 Then
            nextIdx = (idx + 1) Mod CardItems.Length
        Else
            nextIdx = (idx - 1 + CardItems.Length) Mod CardItems.Length
        End If

        Dim nextCard As String = CardItems(nextIdx)
        ToggleRadio("色卡", nextCard)
        Return nextCard
    End Function

    ''' <summary>
    ''' Colors are read live from the control, or from the main frame for 随窗体, not from `_colors`. A
    ''' colorType other than back or fore returns Nothing.
    ''' </summary>
    Public Function GetSelectedCardColor(Optional colorType As String = "back") As Object Implements IThemeManager.GetSelectedCardColor
        EnsureReady()
        Dim card As String = GetChecked("色卡")
        If String.IsNullOrEmpty(card) Then Return Nothing

        If card.Equals("随窗体", StringComparison.OrdinalIgnoreCase) Then

            If _mainFrame Is Nothing Then Return Nothing
            Try
                If colorType.Equals("back", StringComparison.OrdinalIgnoreCase) Then
                    Return _mainFrame.BackColor
                ElseIf colorType.Equals("fore", StringComparison.OrdinalIgnoreCase) Then
                    Return _mainFrame.ForeColor
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End If

        Dim ctrl As Object = Nothing
        If _ctrlMap.TryGetValue(card, ctrl) AndAlso ctrl IsNot Nothing Then
            Try
                If colorType.Equals("back", StringComparison.OrdinalIgnoreCase) Then
                    Return ctrl.BackColor
                ElseIf colorType.Equals("fore", StringComparison.OrdinalIgnoreCase) Then
                    Return ctrl.ForeColor
                End If
            Catch ex As Exception
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The color must convert to Long, or this returns False. For 随窗体 only the main frame is
    ''' painted and `_colors` is untouched; for other cards both `_colors` and the control are
    ''' updated.
    ''' </summary>
    Public Function SetSelectedCardColor(Optional colorType As String = "back", Optional color As Object = Nothing) As Boolean Implements IThemeManager.SetSelectedCardColor
        EnsureReady()
        Dim card As String = GetChecked("色卡")
        If String.IsNullOrEmpty(card) Then Return False

        Dim colorValue As Long = 0
        Try
            colorValue = CLng(color)
        Catch
            Return False
        End Try

        If card.Equals("随窗体", StringComparison.OrdinalIgnoreCase) Then

            If _mainFrame Is Nothing Then Return False
            Try
                If colorType.Equals("back", StringComparison.OrdinalIgnoreCase) Then
                    _mainFrame.BackColor = color
                    Return True
                ElseIf colorType.Equals("fore", StringComparison.OrdinalIgnoreCase) Then
                    _mainFrame.ForeColor = color
                    Return True
                End If
            Catch ex As Exception
            End Try
            Return False
        End If

        Dim existing As Long() = Nothing
        If _colors.ContainsKey(card) Then
            existing = _colors(card)
        Else

            ' A new pair starts at zero, so the slot not being set stays 0 until set.
            existing = New Long(1) {}
        End If

        If colorType.Equals("back", StringComparison.OrdinalIgnoreCase) Then
            existing(0) = colorValue
        ElseIf colorType.Equals("fore", StringComparison.OrdinalIgnoreCase) Then
            existing(1) = colorValue
        Else
            Return False
        End If
        ' `existing` is the array already held in `_colors`, or the new one, so this store also
        ' covers the new-pair case.
        _colors(card) = existing

        Dim ctrl As Object = Nothing
        If _ctrlMap.TryGetValue(card, ctrl) AndAlso ctrl IsNot Nothing Then
            Try
                If colorType.Equals("back", StringComparison.OrdinalIgnoreCase) Then
                    ctrl.BackColor = color
                ElseIf colorType.Equals("fore", StringComparison.OrdinalIgnoreCase) Then
                    ctrl.ForeColor = color
                End If
            Catch ex As Exception
            End Try
        End If
        ' Returns True even if painting the control failed, because the stored color was already
        ' updated.
        Return True
    End Function

#End Region

#Region "脚手架辅助方法"

    ''' <summary>
    ''' A control whose Value cannot be written is skipped; the method still returns True.
    ''' </summary>
    Public Function SyncControlValues() As Boolean Implements IThemeManager.SyncControlValues
        EnsureReady()
        Try
            Dim syncCount As Integer = 0
            For Each kvp In _ctrlMap
                If kvp.Value Is Nothing Then Continue For

                Dim itemName As String = kvp.Key
                Dim isChecked As Boolean = _state.ContainsKey(itemName) AndAlso _state(itemName)
                Dim checkMark As String = If(isChecked, "√", "□")

                Try
                    kvp.Value.Value = checkMark & " " & itemName
                    syncCount += 1
                Catch ex As Exception
                End Try
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Does not call EnsureReady, so before initialization `_ctrlMap` may be empty and nothing is
    ''' read.
    ''' </summary>
    Public Function SyncStateFromControls() As Boolean Implements IThemeManager.SyncStateFromControls
        Try
            For Each kvp In _ctrlMap
                If kvp.Value Is Nothing Then Continue For

                Dim item As String = kvp.Key

                Try
                    Dim val As String = CStr(kvp.Value.Value)
                    ' Text starting with neither symbol leaves that item's state unchanged.
                    If val.StartsWith("√") Then
                        _state(item) = True
                    ElseIf val.StartsWith("□") Then
                        _state(item) = False
                    End If
                Catch
                End Try

                ' Colors are read back only for items that already have a pair; the control's
                ' colors overwrite that array in place.
                If _colors.ContainsKey(item) Then
                    Try
                        Dim bc As Object = kvp.Value.BackColor
                        Dim fc As Object = kvp.Value.ForeColor
                        Dim c As Long() = _colors(item)
                        If bc IsNot Nothing Then c(0) = CLng(bc)
                        If fc IsNot Nothing Then c(1) = CLng(fc)
                        _colors(item) = c
                    Catch
                    End Try
                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region

#End Region

#End Region
End Class
End Namespace
