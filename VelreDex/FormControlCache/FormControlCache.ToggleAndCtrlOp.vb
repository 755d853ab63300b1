' Reads and writes the checked state of check-style and option-style controls directly on the
' control objects. It also resolves control lists for a general query entry point. State comes
' from a Boolean `Value` property when there is one, otherwise from a leading marker character in
' the caption, value or text: √/□ for check, ●/○ for option. ToggleControl and ToggleControls link
' a control to a cached entry named by the part of its Tag before the full-width "；". They keep
' that entry's cached Value string and the target's marker text in step with the controls. CtrlOp
' first builds a control list, either live through FindEx or from the cache through FindFromCache
' plus a show filter. It then returns the list, its first control, or reads or writes one property
' across every control in it.
Namespace FormControlCache
Partial Public Class FormControlCache
    Implements IFormControlCache

    ' ====================================================================
    ' #region 智能勾选（不依赖缓存 Value，直接读写控件本身状态）
    ' 判断控件是否为 CheckBox/OptionButton，并获取/设置选中状态
    ' ====================================================================
    #Region "智能勾选"

    ''' <summary>智能勾选布尔值。控件的勾选状态不依赖缓存中记录的"是/否"值，
    ''' 每次操作都直接读取和设置控件相关属性，自行判断选中与否。</summary>
    Public Function ToggleControl(ctrl As Object, Optional value As Object = Nothing, Optional ctrlType As String = "") As Boolean Implements IFormControlCache.ToggleControl
        ' A missing control yields False and nothing is touched.
        If ctrl Is Nothing Then Return False
        ' With no type given, detection decides; an empty result means the control is not treated
        ' as a toggle, and the call returns False without changing anything.
        If String.IsNullOrEmpty(ctrlType) Then
            ctrlType = DetectToggleType(ctrl)
        End If
        If String.IsNullOrEmpty(ctrlType) Then Return False

        ' The starting state always comes from the control itself, never from the cached Value
        ' string.
        Dim currentState As Boolean = GetToggleStateInternal(ctrl, ctrlType)
        Dim targetState As Boolean
        ' Nothing or DBNull means flip, so current True gives target False. Any other value goes
        ' through CBoolSafe, where an unconvertible value such as "abc" becomes False.
        If value Is Nothing OrElse value Is DBNull.Value Then
            targetState = Not currentState
        Else
            targetState = CBoolSafe(value)
        End If

        ' ===== 同步更新缓存项（如果该控件在缓存中）=====
        Dim cachedItem As ControlInfo = Nothing
        ' The Tag prefix before the full-width "；" names a cache entry, so a Tag of "chkA；note"
        ' looks up "chkA". Any error while reading the Tag or the index is swallowed and leaves
        ' hasCachedItem False.
        Dim hasCachedItem As Boolean = False
        Try
            Dim ctrlTag As String = ctrl.Tag
            If Not String.IsNullOrEmpty(ctrlTag) Then
                Dim sepIdx As Integer = ctrlTag.IndexOf("；"c)
                ' sepIdx > 0 requires at least one character before the separator, so a Tag
                ' starting with "；" never links.
                If sepIdx > 0 Then
                    Dim tagName As String = ctrlTag.Substring(0, sepIdx).Trim()
                    If Not String.IsNullOrEmpty(tagName) Then
                        EnsureCache()
                        hasCachedItem = _nameIndex.TryGetValue(tagName, cachedItem)
                    End If
                End If
            End If
        Catch
        End Try

        ' ===== 按缓存值决定：如果缓存值与目标一致且控件实际状态不同，先纠正控件 =====
        If hasCachedItem AndAlso cachedItem IsNot Nothing AndAlso cachedItem.ControlObject IsNot Nothing Then
            ' The linked entry's cached string decides: "True"/"False" in any case, nonzero
            ' integers as True, anything else as False.
            Dim cachedVal As Boolean = ParseCachedBoolean(cachedItem.Value)
            ' 场景1：缓存值与目标一致，但控件当前状态不同（主循环故意绕过了控件操作）
            If cachedVal = targetState Then
                ' When the cache already holds the target, only the control is corrected and the
                ' cache is left as it is.
                If currentState <> targetState Then
                    ' 纠正控件实际状态
                    SetToggleStateInternal(ctrl, ctrlType, targetState)
                End If
                Return targetState
            Else
                ' 场景2：缓存值与目标不同 → 正常处理
                ' 将控件设为目标状态
                Try : cachedItem.ControlObject.Value = targetState : Catch : End Try
                ' By this point the linked entry's own control has been given the target Value,
                ' with failures ignored. Then ctrl itself is set, and the cache stores
                ' "True"/"False" so later ParseCachedBoolean reads agree.
                SetToggleStateInternal(ctrl, ctrlType, targetState)
                ' 更新缓存
                cachedItem.Value = targetState.ToString()
            End If
        Else
            ' 缓存中无此控件，纯控件操作
            If targetState = currentState Then Return targetState  ' 已经是目标状态，只需确认
            ' With no linked cache entry, only the control changes, and only when its state
            ' differs.
            SetToggleStateInternal(ctrl, ctrlType, targetState)
        End If

        ' The result is the intended state, not a fresh read of the control.
        Return targetState
    End Function

    ''' <summary>智能获取布尔值（不依赖缓存 Value）。</summary>
    Public Function GetToggleState(ctrl As Object, Optional ctrlType As String = "") As Boolean Implements IFormControlCache.GetToggleState
        If ctrl Is Nothing Then Return False
        If String.IsNullOrEmpty(ctrlType) Then
            ctrlType = DetectToggleType(ctrl)
        End If
        ' An unrecognized control reads as False, the same as an unchecked one.
        If String.IsNullOrEmpty(ctrlType) Then Return False
        Return GetToggleStateInternal(ctrl, ctrlType)
    End Function

    ''' <summary>判断控件是否为布尔勾选控件。返回 "check"/"option"/""。</summary>
    Private Function DetectToggleType(ctrl) As String
        ' 1. 直接按控件类型名判断
        Dim typeName As String = ""
        ' A runtime type named CheckBox or OptionButton, in any case, decides at once; a failure
        ' to read the type leaves the name empty and falls through to the marker test.
        Try : typeName = ctrl.GetType().Name : Catch : End Try
        If String.Equals(typeName, "CheckBox", StringComparison.OrdinalIgnoreCase) Then Return "check"
        If String.Equals(typeName, "OptionButton", StringComparison.OrdinalIgnoreCase) Then Return "option"

        ' 2. 按现有 Caption 首字符判断（支持自制控件）
        Dim txt As String = GetToggleText(ctrl)
        ' The first character of the first non-empty text is tested, so a caption of "○ Male"
        ' marks an option control.
        If txt.Length > 0 Then
            Select Case txt(0)
                Case "√"c, "□"c : Return "check"
                Case "●"c, "○"c : Return "option"
            End Select
        End If

        ' 3. 按 Tag 中的关键字判断
        Dim tagLower As String = ""
        ' Tag keywords are compared ignoring case, so "CheckBox" contains "check". Check keywords
        ' are tested first, so a Tag holding both "check" and "radio" yields "check".
        Try : tagLower = ctrl.Tag : Catch : End Try
        If tagLower Is Nothing Then tagLower = ""
        If tagLower.IndexOf("复选", StringComparison.OrdinalIgnoreCase) >= 0 _
            OrElse tagLower.IndexOf("check", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "check"
        If tagLower.IndexOf("选项", StringComparison.OrdinalIgnoreCase) >= 0 _
            OrElse tagLower.IndexOf("option", StringComparison.OrdinalIgnoreCase) >= 0 _
            OrElse tagLower.IndexOf("radio", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "option"

        ' Empty string is the agreed "not a toggle" result that callers test with IsNullOrEmpty.
        Return ""
    End Function

    ''' <summary>获取控件的文本内容（用于判断首字符或更新文本）。</summary>
    Private Function GetToggleText(ctrl) As String
        ' Caption, then Value, then Text are tried in that order, and the first non-empty one
        ' wins. A missing property, or a Nothing value whose Length throws, moves on to the next.
        Dim t As String
        Try
            t = ctrl.Caption
            If t.Length > 0 Then Return t
        Catch
        End Try
        Try
            t = ctrl.Value
            If t.Length > 0 Then Return t
        Catch
        End Try
        Try
            t = ctrl.Text
            If t.Length > 0 Then Return t
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>内部：获取控件实际勾选状态。使用控件自身 Value/Caption/Text 属性读写，
    ''' 不依赖缓存 Value。优先使用控件的 Value 属性布尔值，其次按首字符判断。</summary>
    Private Function GetToggleStateInternal(ctrl As Object, ctrlType As String) As Boolean
        ' 1. 优先读 .Value 属性（布尔值）
        Try
            ' A Boolean Value wins over any marker text; Null or string values fall through to the
            ' text test.
            Dim cb = ctrl.Value
            If TypeOf cb Is Boolean Then Return CBool(cb)
        Catch
        End Try
        ' 2. 按文本首字符判断
        Dim txt As String = GetToggleText(ctrl)
        ' The marker must match the type: "● Yes" as option gives True, but "√ Yes" as option
        ' gives False because only ● counts there.
        If txt.Length > 0 Then
            Select Case ctrlType
                Case "check" : Return txt(0) = "√"c
                Case "option" : Return txt(0) = "●"c
            End Select
        End If
        ' 3. 兜底返回 False
        Return False
    End Function

    ''' <summary>内部：设置控件勾选状态。优先设 .Value 属性（bool），其次改首字符。
    ''' 不设置缓存 Value，由外部调用方自行决定是否更新缓存。</summary>
    Private Sub SetToggleStateInternal(ctrl As Object, ctrlType As String, state As Boolean)
        ' 1. 优先设 .Value 布尔
        Try
            Dim cb = ctrl.Value
            ' Value is written only when it currently reads as Boolean, and then the text is left
            ' untouched.
            If TypeOf cb Is Boolean Then ctrl.Value = state : Return
        Catch
        End Try
        ' 2. 更新 Caption 首字符
        Dim newChar As Char
        ' An unknown type leaves the control unchanged.
        Select Case ctrlType
            Case "check" : newChar = If(state, "√"c, "□"c)
            Case "option" : newChar = If(state, "●"c, "○"c)
            Case Else : Return
        End Select
        Dim txt As String = GetToggleText(ctrl)
        ' A leading marker is replaced, otherwise the marker is put in front. For example, "□ Agree" becomes "√
        ' Agree", and empty text becomes the bare marker.
        Dim newTxt As String = If(txt.Length > 0 AndAlso "√□●○".IndexOf(txt(0)) >= 0, newChar & txt.Substring(1), newChar & txt)
        ' 尝试 Caption → Value → Text
        Try
            ' Caption is written first; if that throws, Value and then Text are tried. If all
            ' three fail, the control is silently left as it was.
            ctrl.Caption = newTxt
        Catch
            Try
                ctrl.Value = newTxt
            Catch
                Try
                    ctrl.Text = newTxt
                Catch
                End Try
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Convert.ToBoolean accepts Boolean, numeric values (nonzero is True) and the strings
    ''' "True"/"False". Other strings such as "1" or "yes" throw and give False, unlike
    ''' ParseCachedBoolean, which accepts "1".
    ''' </summary>
    Private Function CBoolSafe(value) As Boolean
        If value Is Nothing Then Return False
        Try
            Return Convert.ToBoolean(value)
        Catch
            Return False
        End Try
    End Function

    #End Region

    ' ====================================================================
    ' #region 批量智能勾选
    ' 遍历缓存中所有 CheckBox 和 OptionButton，按 Tag 分组
    ' ====================================================================
    #Region "批量智能勾选"

    ''' <summary>批量智能勾选布尔值。
    ''' 遍历缓存中所有 Tag 以"名称；"开头、且所指控件为 CheckBox/OptionButton 的控件，
    ''' 按关联控件的值同步目标控件的勾选状态。
    ''' 返回被操作的控件数量。</summary>
    Public Function ToggleControls(Optional value As Object = Nothing, Optional filterType As String = "") As Integer Implements IFormControlCache.ToggleControls
        ' Without a usable cache, nothing is touched and 0 is returned.
        If Not EnsureCache() Then Return 0

        ' Nothing or DBNull selects reset mode, which copies each linked control's real value onto
        ' its target; any other value selects set mode with targetBool.
        Dim isResetAll As Boolean = (value Is Nothing OrElse value Is DBNull.Value)
        Dim targetBool As Boolean = False
        If Not isResetAll Then targetBool = CBoolSafe(value)

        Dim affectedCount As Integer = 0

        ' Each cached item whose Tag names another cached item before "；" is a target. The named
        ' item, the linked one, supplies both the toggle type and the value.
        For Each item In _flatList
            Dim tag As String = item.Tag
            If String.IsNullOrEmpty(tag) Then Continue For

            Dim sepIdx As Integer = tag.IndexOf("；"c)
            If sepIdx <= 0 Then Continue For

            Dim otherName As String = tag.Substring(0, sepIdx).Trim()
            If String.IsNullOrEmpty(otherName) Then Continue For

            Dim otherItem As ControlInfo = Nothing
            If Not _nameIndex.TryGetValue(otherName, otherItem) Then Continue For
            ' An item whose Tag names itself is skipped.
            If item.CtrlId = otherItem.CtrlId Then Continue For

            ' 确定类型
            Dim ctrlType As String = ""
            ' The type comes from the linked item's TypeName, not the target's. A label tagged
            ' "chk1；" and linked to CheckBox chk1 therefore gets √/□ markers.
            If String.Equals(otherItem.TypeName, "CheckBox", StringComparison.OrdinalIgnoreCase) Then
                ctrlType = "check"
            ElseIf String.Equals(otherItem.TypeName, "OptionButton", StringComparison.OrdinalIgnoreCase) Then
                ctrlType = "option"
            Else
                Continue For
            End If

            ' filterType is compared exactly, case-sensitive, with "check" or "option".
            If Not String.IsNullOrEmpty(filterType) AndAlso ctrlType <> filterType Then Continue For

            Dim otherVal As Boolean = ParseCachedBoolean(otherItem.Value)

            If isResetAll Then
                ' ===== 【重置模式】：按关联控件的实际值同步目标控件 =====
                ' 将 otherVal 始终保持为控件真实状态，并写回缓存
                Try
                    ' In reset mode the linked control's live Value overrides the cached string,
                    ' and the result is written back to the cache. On any failure the parsed cache
                    ' value stays in use.
                    Dim ctrlValue = otherItem.ControlObject.Value
                    If TypeOf ctrlValue Is Boolean Then
                        otherVal = CBool(ctrlValue)
                    Else
                        otherVal = ParseCachedBoolean(CStrSafe(ctrlValue))
                    End If
                    otherItem.Value = otherVal.ToString()
                Catch
                End Try

                ' 读取目标控件当前实际勾选状态
                Dim ctrlState As Boolean = GetToggleStateInternal(item.ControlObject, ctrlType)
                ' A target already matching is skipped and not counted.
                If ctrlState = otherVal Then Continue For
                ' 纠正目标控件状态（不设置缓存）
                SetToggleStateInternal(item.ControlObject, ctrlType, otherVal)
                ' 同步更新缓存中目标控件的自制状态
                UpdateCachedToggleState(item, otherVal, ctrlType)
            Else
                ' ===== 【设置模式】：按目标值设置关联控件与目标控件 =====
                ' 如果缓存值已经等于目标，只检查目标控件的自制状态
                ' 如果缓存值与目标不同 → 设置关联控件并改缓存，再同步目标控件的自制状态

                If otherVal = targetBool Then
                    ' 缓存值已经是目标状态 → 检查目标控件自制状态是否也已正确
                    Dim targetState As Boolean = GetCachedSelfMadeState(item, ctrlType)
                    ' Here the target is judged by its cached marker text rather than the live
                    ' control, so a control changed outside the cache without its text changing is
                    ' not revisited.
                    If targetState = targetBool Then Continue For
                    ' 目标控件自制状态有偏差 → 直接设置控件自制状态（不设置缓存）
                    SetToggleStateInternal(item.ControlObject, ctrlType, targetBool)
                    ' 同步更新缓存中目标控件的自制状态
                    UpdateCachedToggleState(item, targetBool, ctrlType)
                Else
                    ' 缓存值与目标不同 → 同步 otherItem 控件状态（确保最终一致）
                    If otherItem.ControlObject IsNot Nothing Then
                        ' Set mode with the cache disagreeing: the linked control, the target
                        ' control, the linked cache string and the target's cached text all
                        ' receive targetBool.
                        Try : otherItem.ControlObject.Value = targetBool : Catch : End Try
                    End If
                    ' 同步目标控件自制状态（不设置缓存）
                    SetToggleStateInternal(item.ControlObject, ctrlType, targetBool)
                    otherItem.Value = targetBool.ToString()
                    ' 同步更新缓存中目标控件的自制状态
                    UpdateCachedToggleState(item, targetBool, ctrlType)
                End If
            End If

            ' Only targets that were actually changed are counted; every unchanged or unrelated
            ' item leaves the loop through Continue For earlier.
            affectedCount += 1
        Next

        Return affectedCount
    End Function

    ''' <summary>获取缓存中控件的自制勾选状态（不依赖控件实际状态）。</summary>
    Private Function GetCachedSelfMadeState(ci As ControlInfo, ctrlType As String) As Boolean
        ' The first non-empty of DisplayValue, Caption and Value is tested for the marker.
        Dim txt As String = ci.DisplayValue
        If String.IsNullOrEmpty(txt) Then txt = ci.Caption
        If String.IsNullOrEmpty(txt) Then txt = ci.Value
        If txt.Length = 0 Then Return False
        Select Case ctrlType
            Case "check" : Return txt(0) = "√"c
            Case "option" : Return txt(0) = "●"c
            Case Else : Return False
        End Select
    End Function

    ''' <summary>更新缓存中某个控件的自制勾选状态（Caption / Value / DisplayValue）。</summary>
    Private Sub UpdateCachedToggleState(ci As ControlInfo, state As Boolean, ctrlType As String)
        Dim newChar As Char
        Select Case ctrlType
            Case "check" : newChar = If(state, "√"c, "□"c)
            Case "option" : newChar = If(state, "●"c, "○"c)
            Case Else : Return
        End Select
        ' The first character of each non-empty cached text field is overwritten, so "□ Agree"
        ' becomes "√ Agree".
        If ci.Caption.Length > 0 Then
            ci.Caption = newChar & ci.Caption.Substring(1)
        End If
        ' A Value of exactly "True" or "False" holds a boolean and is left alone, because
        ' ParseCachedBoolean reads it elsewhere.
        If ci.Value.Length > 0 AndAlso ci.Value <> "True" AndAlso ci.Value <> "False" Then
            ci.Value = newChar & ci.Value.Substring(1)
        End If
        If ci.DisplayValue.Length > 0 Then
            ci.DisplayValue = newChar & ci.DisplayValue.Substring(1)
        End If
    End Sub

    ''' <summary>从缓存的 Value 字符串解析布尔值。</summary>
    Private Function ParseCachedBoolean(valueStr As String) As Boolean
        If String.IsNullOrEmpty(valueStr) Then Return False
        Dim b As Boolean, i As Integer
        ' Boolean.TryParse accepts "true"/"FALSE" in any case. Integers come next, so "0" gives
        ' False and "-1" gives True, while text such as "yes" falls to False.
        If Boolean.TryParse(valueStr, b) Then Return b
        If Integer.TryParse(valueStr, i) Then Return i <> 0
        Return False
    End Function

    #End Region

    ' ====================================================================
    ' #region 函数：CtrlOp — 1 容器查询 + 2 操作（list/first/属性参数）
    '
    '   语法：CtrlOp(container, op, propValue?, returnFirst?, matchMode?, recursive?,
    '                type_, caption_, value_, tag_, name_, show_, live)
    '
    '   1. container：默认"form"，表示驱动循环所在窗体自身。
    '      也可指定[:]容器描述符（如 "frame9:Tag"、"tab:Page3"）。
    '      Live 优先时才用 "form:窗体名"。
    '   2. op：操作方式
    '      list        — 返回 ListCOM 列表
    '      first       — 返回容器中第一个匹配的控件本身
    '      其他非空    — 读属性（op 为字段名，如 Left/Top/Caption），返回列表
    '   3. propValue：可选属性设置值。op 为字段名且 propValue 非 Nothing 时，
    '      将控件对应属性设为 propValue（批量操作）。
    '   4. returnFirst：是否只返回首个匹配控件（默认 False）。
    '   5. matchMode：匹配方式。5=文本包含（默认）。
    '   6. 其余参数（type_, caption_, value_, tag_, name_, show_, live）为查找条件
    ' ====================================================================
    #Region "CtrlOp"
    Public Function CtrlOp(Optional container As Object = "form", Optional op_ As String = "list", Optional propValue As Object = Nothing, Optional returnFirst As Boolean = False, Optional matchMode As Integer = 5, Optional recursive As Boolean = False, _
        Optional type_ As String = "", Optional caption_ As String = "", Optional value_ As String = "", Optional tag_ As String = "", Optional name_ As String = "", Optional show_ As String = "", Optional live As Boolean = False) As Object Implements IFormControlCache.CtrlOp

        ' Alias words map to "list" or "first"; anything else maps to "" and is later treated as a
        ' property name.
        Dim normalizedOp As String = NormalizeCtrlOp(op_)
        ' The control list is built before dispatch for every op, including property reads and
        ' writes.
        Dim ictrls As ListCOM.ListCOM = ResolveCtrlList(container, recursive, matchMode, returnFirst, type_, caption_, value_, tag_, name_, show_, live)

        ' ===== 2. 分发操作 =====
        Select Case normalizedOp
            Case "list"
                ' list 始终返回列表。如设了 returnFirst=True，只返回首个
                If returnFirst AndAlso ictrls.Count > 0 Then
                    Dim singleResult As New ListCOM.ListCOM()
                    singleResult.Add(ictrls(0))
                    Return singleResult
                End If
                Return ictrls

            Case "first"
                ' first 返回首个控件本身（不是列表），0 个为 Nothing
                If ictrls.Count = 0 Then Return Nothing
                Return ictrls(0)

            Case Else
                ' ===== 3. 属性操作 =====
                Dim propName As String = op_.Trim()
                If String.IsNullOrEmpty(propName) Then Return ictrls
                ' Nothing selects a read, so this call cannot be used to set a property to
                ' Nothing.
                If propValue IsNot Nothing Then
                    Return SetPropertyToList(ictrls, propName, propValue)
                Else
                    Return ExtractProperties(ictrls, propName)
                End If
        End Select
    End Function

    ''' <summary>尝试从缓存中快速解析容器名对应的嵌入容器控件对象。
    ''' 仅在缓存已就绪且缓存窗体与传入窗体一致时生效。
    ''' 列表为空表示无可用缓存加速。</summary>
    Private Function TryResolveContainersFromCache(formObj As Object, containerSpec As String) As List(Of Object)
        ' An empty result tells the caller that no cache-based lookup was possible.
        Dim containers As New List(Of Object)

        ' 缓存未就绪 → 回退
        If _flatList.Count = 0 OrElse formObj Is Nothing OrElse _cachedForm Is Nothing Then
            Return containers
        End If

        ' 缓存窗体必须与调用方窗体为同一个
        If _cachedForm IsNot formObj AndAlso GetControlUniqueId(_cachedForm) <> GetControlUniqueId(formObj) Then
            Return containers
        End If

        ' 解析容器名称列表（支持 ":" 描述符如 "frame9:Tag"）
        Dim containerNames As New List(Of String)
        ' A colon must come after at least one character to count as a descriptor; otherwise the
        ' whole spec is taken as one control name.
        If containerSpec.IndexOf(":"c) > 0 Then
            containerNames = ResolveContainerDescriptor(containerSpec)
        Else
            containerNames.Add(containerSpec)
        End If
        If containerNames.Count = 0 Then Return containers

        ' 嵌入容器类型集合
        Dim embedSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "Frame", "MultiPage", "TabStrip", "Page", "Tab"
        }

        ' 从 _nameIndex 直接匹配
        For Each cname In containerNames
            Dim cItem As ControlInfo = Nothing
            ' Only names found in _nameIndex whose type is one of the embedding container types
            ' are returned; any other match is ignored.
            If _nameIndex.TryGetValue(cname, cItem) AndAlso cItem.ControlObject IsNot Nothing Then
                If embedSet.Contains(cItem.TypeName) Then
                    containers.Add(cItem.ControlObject)
                End If
            End If
        Next

        Return containers
    End Function

    ''' <summary>核心方法：按实时/缓存方式获取控件列表（含容器解析 + 查找）。</summary>
    Private Function ResolveCtrlList(container As Object, recursive As Boolean, matchMode As Integer, returnFirst As Boolean, _
        type_ As String, caption_ As String, value_ As String, tag_ As String, name_ As String, show_ As String, live As Boolean) As ListCOM.ListCOM

        ' ===== 特殊场景：直接控件对象 → 跳过解析直接查找其 Controls =====
        If container IsNot Nothing AndAlso Not TypeOf container Is String Then
            Return FindEx(container, "", recursive, _
                type_, caption_, value_, tag_, name_, show_, matchMode, returnFirst)
        End If

        ' ===== 1. 解析容器（字符串描述符） =====
        Dim ctnrStr As String = ""
        If container IsNot Nothing Then ctnrStr = CStr(container)
        ' 空字符串或 "form" 视为不限定容器
        Dim isDefault As Boolean = (ctnrStr = "" OrElse String.Equals(ctnrStr, "form", StringComparison.OrdinalIgnoreCase))

        If live Then
            ' Live 优先：每次实时查找，无缓存加速
            Dim liveFormObj As Object = Nothing
            Dim liveContainerSpec As String = ""
            If Not isDefault Then
                ' "form:Name" passes the text after the colon as the form argument to FindEx; any
                ' other spec passes with a Nothing form.
                If ctnrStr.ToLower.StartsWith("form:") Then
                    liveFormObj = ctnrStr.Substring(5)
                Else
                    liveContainerSpec = ctnrStr
                End If
            End If
            Return FindEx(liveFormObj, liveContainerSpec, recursive, _
                type_, caption_, value_, tag_, name_, show_, matchMode, returnFirst)

        Else
            ' ===== 3. 缓存优先：返回控件快照 =====
            Dim isFirstQuery As Boolean = returnFirst
            ' 有 show_ 需要再过滤，第一遍不提前截断
            If show_ <> "" Then isFirstQuery = False
            If isDefault Then
                ' default 或 form: 不限定容器，传空字符串
                Dim result As ListCOM.ListCOM = FindFromCache(type_, caption_, value_, tag_, name_, _
                    "", matchMode, isFirstQuery, recursive)
                Return FilterListByShowCache(result, show_, matchMode, returnFirst)
            Else
                ' A descriptor becomes comma-joined container names, for example "Frame1,Frame2".
                ' When nothing matches, the result is an empty list rather than an unrestricted
                ' search.
                If ctnrStr.IndexOf(":"c) > 0 Then
                    Dim targetNames As List(Of String) = ResolveContainerDescriptor(ctnrStr)
                    If targetNames.Count = 0 Then Return New ListCOM.ListCOM()
                    ctnrStr = String.Join(",", targetNames)
                End If
                Return FilterListByShowCache(FindFromCache(type_, caption_, value_, tag_, name_, _
                    ctnrStr, matchMode, isFirstQuery, recursive), show_, matchMode, returnFirst)
            End If
        End If
    End Function

    ''' <summary>通过 ControlInfo 数据过滤列表（缓存模式）。
    ''' 使用 MatchMultiPattern 匹配 Caption/Value/Tag。</summary>
    Private Function FilterListByShowCache(list As ListCOM.ListCOM, showPattern As String, _
        matchMode As Integer, returnFirst As Boolean) As ListCOM.ListCOM
        Dim result As New ListCOM.ListCOM()
        ' A Nothing list gives an empty list, an empty pattern returns the input list unchanged,
        ' and an unusable cache gives an empty list.
        If list Is Nothing Then Return result
        If String.IsNullOrEmpty(showPattern) Then Return list

        If Not EnsureCache() Then Return result

        ' 将 ListCOM 中的控件对象映射到 ControlInfo 中获取文本
        Dim objToCtrlInfo As New Dictionary(Of Object, ControlInfo)()
        For Each item In _flatList
            If item.ControlObject IsNot Nothing Then
                objToCtrlInfo(item.ControlObject) = item
            End If
        Next

        For i As Integer = 0 To list.Count - 1
            Dim obj As Object = list(i)
            If obj Is Nothing Then Continue For
            Dim ci As ControlInfo = Nothing
            If Not objToCtrlInfo.TryGetValue(obj, ci) Then Continue For

            ' 检查 Caption/Value/Tag 是否匹配 show_ 模式
            Dim matchesShow As Boolean = False
            ' Caption or Value is tested first, then Tag; any one match keeps the control, and
            ' returnFirst stops at the first kept one.
            If MatchMultiPattern(ci.Caption, showPattern, matchMode) OrElse _
               MatchMultiPattern(ci.Value, showPattern, matchMode) Then
                matchesShow = True
            ElseIf MatchMultiPattern(ci.Tag, showPattern, matchMode) Then
                matchesShow = True
            End If

            If matchesShow Then
                result.Add(obj)
                If returnFirst Then Return result
            End If
        Next
        Return result
    End Function

    ''' <summary>通过容器描述符（如 "frame9:Tag", "form:fr"）解析为目标容器名称列表。
    ''' 冒号前为类型（可为空，空时只匹配容器控件），冒号后按 Caption/Tag 模糊匹配。</summary>
    Private Function ResolveContainerDescriptor(descriptor As String) As List(Of String)
        Dim result As New List(Of String)
        Dim ci = descriptor.IndexOf(":"c)
        ' A descriptor starting with ":" or having no colon yields no names.
        If ci <= 0 Then Return result

        ' The type prefix is trimmed and compared to TypeName ignoring case. A whitespace-only
        ' prefix becomes empty and limits matches to container types.
        Dim lhs As String = descriptor.Substring(0, ci).Trim().ToLower()
        Dim rhs As String = descriptor.Substring(ci + 1)
        If String.IsNullOrEmpty(rhs) Then Return result
        If Not EnsureCache() Then Return result

        Dim embedTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
            "Frame", "MultiPage", "Page", "Tab", "TabStrip"
        }

        For Each item In _flatList
            ' 类型前缀过滤
            If lhs <> "" AndAlso Not item.TypeName.Equals(lhs, StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If
            ' 无类型前缀 → 只匹配容器控件
            If lhs = "" AndAlso Not embedTypes.Contains(item.TypeName) Then
                Continue For
            End If

            ' Caption/Tag 模糊匹配
            Dim matched As Boolean = False
            If Not String.IsNullOrEmpty(item.Caption) Then
                ' Caption and Tag are always matched with mode 5, whatever matchMode the caller
                ' used elsewhere.
                matched = MatchMultiPattern(item.Caption, rhs, 5)
            End If
            If Not matched AndAlso Not String.IsNullOrEmpty(item.Tag) Then
                matched = MatchMultiPattern(item.Tag, rhs, 5)
            End If
            ' Only matched items with a non-empty Name are returned, since names are what later
            ' lookups use.
            If matched AndAlso Not String.IsNullOrEmpty(item.Name) Then
                result.Add(item.Name)
            End If
        Next
        Return result
    End Function
    #End Region

    ' ====================================================================
    ' #region 辅助：CtrlOp 操作归一化
    ' ====================================================================
    #Region "辅助常量"

    ''' <summary>将 CtrlOp 的 op_ 参数归一化为标准操作名。
    ''' 返回 "list" / "first" / 空字符串（非操作词）。
    ''' 列表动词 → list；首动词 → first；其余 → 空（视为属性名）。</summary>
    Private Shared Function NormalizeCtrlOp(op_ As String) As String
        ' A missing op means list.
        If String.IsNullOrEmpty(op_) Then Return "list"
        ' Aliases are compared after trimming and lowercasing, so " Find " means list and "Single"
        ' means first.
        Select Case op_.Trim().ToLower()
            Case "list", "列表", "query", "find", "搜索", "查"
                Return "list"
            Case "first", "firstitem", "single", "一个", "首个"
                Return "first"
            Case Else
                Return ""   ' 非操作词 → 属性名请求
        End Select
    End Function

    #End Region

End Class
End Namespace
