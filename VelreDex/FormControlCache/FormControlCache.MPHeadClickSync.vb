' Resolves and switches the main multi-page header of a UserForm. MPHead_Click turns a control, a
' "form:" spec, a prefixed spec or a bare name into a header Frame and control through
' ResolveHeadCtrl, then either toggles the parent's size for the "缩 放" caption or selects the
' MultiPage page whose caption matches, returning a result dictionary. MPHead_Sync locates the
' same header Frame, reapplies styles and dot marks, and counts the style steps applied.
' CollectMatchingContainers walks a form's whole control tree for containers matching a
' "type:pattern" spec. It serves as the fallback when the cache lookup finds nothing. Failures are
' recorded in the shared _lastHeadFailReason field, which ResolveHeadCtrl clears on each call.
Imports System.Runtime.InteropServices
Imports VelreDex.ListCOM
Imports VelreDex.DictionaryCOM
Imports System.Net.Http
Imports VelreDex.Notify
Imports VelreDex.ComputerInfo

Namespace FormControlCache
Partial Public Class FormControlCache
    Implements IFormControlCache


    ' 头部查询前缀白名单，命中前缀则直搜 Form

    ''' <summary>
    ''' 根据容器前缀规格从指定 Form 中收集匹配的容器控件列表
    ''' </summary>
    ''' <param name="formObj">目标 UserForm 对象</param>
    ''' <param name="containerSpec">容器规格：类型前缀:匹配模式</param>
    Private Function CollectMatchingContainers(formObj As Object, containerSpec As String) As List(Of Object)
        ' Walks the control tree depth-first with an explicit stack of control collections, so
        ' deep nesting cannot overflow the call stack; matchedIds is shared with
        ' IsContainerCandidate so each control is examined at most once.
        Dim collected As New List(Of Object)()
        Dim matchedIds As New HashSet(Of Integer)
        ' A colon at index 0 does not count, so ":abc" is treated as having no type prefix and an
        ' empty pattern, which accepts every container.
        Dim hasSub As Boolean = containerSpec.IndexOf(":"c) > 0
        Dim searchType As String = ""
        Dim pattern As String = ""
        If hasSub Then
            ' For "frame:总" the type is "frame" and the pattern "总"; the type test later ignores
            ' case.
            searchType = containerSpec.Substring(0, containerSpec.IndexOf(":"c)).Trim.ToLower
            pattern = containerSpec.Substring(containerSpec.IndexOf(":"c) + 1)
            ' A spec such as "Frame:" with nothing after the colon yields an empty list rather
            ' than matching every frame.
            If pattern = "" Then Return collected
        End If
        Dim containerTypes As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From
            {"Frame", "MultiPage", "TabStrip", "Page", "Tab"}
        Dim isHit As Func(Of Object, String, Boolean) =
            Function(item As Object, assumeType As String) As Boolean
                Return ContainerMatchByType(assumeType, searchType, pattern, item)
            End Function
        Dim stack As New Stack(Of Object)()
        Dim topControls = formObj.Controls
        If topControls IsNot Nothing AndAlso CIntSafe(topControls.Count) > 0 Then
            ' The form's Controls collection itself is pushed; the loop below enumerates it, so an
            ' empty or missing collection leaves only the page handling to run.
            stack.Push(topControls)   ' 直接推入原始集合
        End If
        Dim formType As String = GetTypeNameSafe(formObj)
        ' When the starting object is itself a MultiPage or TabStrip, its pages or tabs are not in
        ' Controls, so they are checked and their children pushed here.
        If formType = "MultiPage" OrElse formType = "TabStrip" Then
            Try
                Dim pagesOrTabs = If(formType = "MultiPage", formObj.Pages, formObj.Tabs)
                For Each pv As Object In pagesOrTabs
                    ' Pages are judged as type "Page" unless their own type name is a known
                    ' container type.
                    If pv IsNot Nothing AndAlso IsContainerCandidate(pv, "Page", containerTypes, matchedIds, isHit) Then
                        collected.Add(pv)
                    End If
                    PushChildControls(pv, GetTypeNameSafe(pv), stack)
                Next
            Catch : End Try
        End If
        While stack.Count > 0
            Dim subItems As IEnumerable = TryCast(stack.Pop(), IEnumerable)
            If subItems Is Nothing Then Continue While
            For Each ItemObj In subItems
                Dim subItem As Object = ItemObj
                If subItem Is Nothing Then Continue For
                Dim currentId As Integer = GetControlUniqueId(subItem)
                ' Controls whose id is 0 are skipped, as are ids already seen, so a control
                ' reached by two paths is tested once.
                If currentId = 0 OrElse Not matchedIds.Add(currentId) Then Continue For
                Dim currentType As String = GetTypeNameSafe(subItem)
                If containerTypes.Contains(currentType) Then
                    If isHit(subItem, currentType) Then collected.Add(subItem)
                End If
                ' Nested MultiPage or TabStrip pages get the same treatment as at the top level
                ' before the control's own children are pushed.
                If currentType = "MultiPage" OrElse currentType = "TabStrip" Then
                    Try
                        Dim pagesOrTabs = If(currentType = "MultiPage", subItem.Pages, subItem.Tabs)
                        For Each pv As Object In pagesOrTabs
                            If pv IsNot Nothing AndAlso IsContainerCandidate(pv, "Page", containerTypes, matchedIds, isHit) Then
                                collected.Add(pv)
                            End If
                            PushChildControls(pv, GetTypeNameSafe(pv), stack)
                        Next
                    Catch : End Try
                End If
                PushChildControls(subItem, currentType, stack)
            Next
        End While
        ' Order follows discovery, so callers taking item 0 get the first hit found, not
        ' necessarily the shallowest.
        Return collected
    End Function

    ''' <summary>容器命中判断：类型前缀（空则任意容器）相符，且 Caption/Tag/Name 任一按模式 5 命中 pattern</summary>
    Private Function ContainerMatchByType(itemType As String, searchType As String, pattern As String, item As Object) As Boolean
        ' An empty searchType accepts any type; otherwise a case-insensitive equality is required,
        ' e.g. "frame" accepts an item of type "Frame".
        If searchType <> "" AndAlso Not String.Equals(itemType, searchType, StringComparison.OrdinalIgnoreCase) Then Return False
        For Each prop In {"Caption", "Tag", "Name"}
            Dim text As String = ""
            Try
                ' Properties are read late-bound; one that throws or is missing counts as empty
                ' text and is skipped.
                text = CStrSafe(CallByName(item, prop, CallType.Get))
            Catch
            End Try
            If text <> "" AndAlso MatchMultiPattern(text, pattern, 5) Then Return True
        Next
        ' Reached only when no property matched; an empty pattern then accepts the container, a
        ' non-empty one rejects it.
        Return pattern = ""
    End Function

    ''' <summary>页/页签候选判断：去重后按实际类型（不在容器类型内时用 assumeType）判定是否命中</summary>
    Private Function IsContainerCandidate(item As Object, assumeType As String, containerTypes As HashSet(Of String),
                                          matchedIds As HashSet(Of Integer), isHit As Func(Of Object, String, Boolean)) As Boolean
        Dim itemId As Integer = GetControlUniqueId(item)
        ' The id is recorded even when the item does not match, so the stack walk will not test
        ' that page again.
        If itemId = 0 OrElse Not matchedIds.Add(itemId) Then Return False
        Dim itemType As String = GetTypeNameSafe(item)
        If itemType = "" OrElse Not containerTypes.Contains(itemType) Then itemType = assumeType
        Return isHit(item, itemType)
    End Function

    ' ------------------------------------------------------------
    ' 多页头切换 - 单例头部
    ' 对齐：MPHead_Click(ctrl,text)。ctrl可空/控件/"form:xxx"；
    '       text非空→按页签Caption匹配跳转；返回结果字典（动作"缩"/"放"/"false"）
    ' 章节：§大方法-24
    ' ------------------------------------------------------------
    Public Function MPHead_Click(Optional ctrl As Object = Nothing, Optional text As String = "") As DictionaryCOM.DictionaryCOM Implements IFormControlCache.MPHead_Click

        ' These defaults form the failure result; they are overwritten only on the zoom path or
        ' when a page caption matches.
        Dim flagFound As Boolean = False
        Dim idxFound As Integer = -1
        Dim capFound As String = ""
        Dim dotMarked As Integer = 0
        Dim zoomAction As String = "false"
        Dim resolvedWidth As Single = 0
        Dim resolvedHeight As Single = 0

        Try
            Dim fm As Object = Nothing
            ' ResolveHeadCtrl may replace ctrl (ByRef) with the actual control chosen from a
            ' string spec, so ctrl is checked again after it returns.
            If Not ResolveHeadCtrl(ctrl, fm) OrElse fm Is Nothing OrElse ctrl Is Nothing Then
                Return NewHeadResult("false", False, -1, "", 0, 0, 0, _lastHeadFailReason)
            End If

            Dim fmMP As Object = ResolveHeadMultiPage(fm)
            If fmMP Is Nothing Then
                _lastHeadFailReason = "multiPageNotFound"
                Return NewHeadResult("false", False, -1, "", 0, 0, 0, "multiPageNotFound")
            End If

            ' The caption from the clicked control is the default target; a non-empty text
            ' overrides it only when FindPageCaption returns a non-empty caption.
            Dim capRaw As String = StripDot(GetHeadText(ctrl))
            If text <> "" Then
                Dim fromText As String = FindPageCaption(fmMP, text)
                If fromText <> "" Then capRaw = fromText
            End If

            ' The "缩 放" caption toggles the parent's size instead of switching pages; the returned
            ' page index and caption describe the page that stays current.
            If capRaw = "缩 放" Then
                Dim btnPar As Object = fm.Parent
                ' Height above 60 counts as expanded: e.g. height 300 shrinks to 128 by 50 with
                ' action "缩", while height 50 takes the "放" branch.
                If CSngSafe(btnPar.Height) > 60 Then
                    btnPar.Width = 128
                    btnPar.Height = 50
                    zoomAction = "缩"
                Else
                    zoomAction = "放"
                    ' The restored size comes from the MultiPage's Tag for the current orientation
                    ' key; when none parses, the size is left unchanged while the action is still
                    ' "放".
                    Dim zSize As Single() = ParseOrientSize(fmMP.Tag, ResolveOrientKey(fm, fmMP))
                    If zSize IsNot Nothing Then
                        btnPar.Width = zSize(0)
                        btnPar.Height = zSize(1)
                    End If
                End If
                resolvedWidth = CSngSafe(btnPar.Width)
                resolvedHeight = CSngSafe(btnPar.Height)
                Dim zoomResult = NewHeadResult(zoomAction, True, CIntSafe(fmMP.Value), SafePageCaption(fmMP), resolvedWidth, resolvedHeight, 0, "")
                zoomResult.Add("ctrls", BuildHeadCtrls(fm, fmMP), False)
                Return zoomResult
            End If

            Dim pgs = fmMP.Pages
            Dim iPage As Integer
            ' Captions are compared after StripDot on both sides, so a page marked with a dot
            ' still matches its plain caption; the first match wins and setting Value switches to
            ' that page.
            For iPage = 0 To CIntSafe(pgs.Count) - 1
                Dim tab = pgs.Item(iPage)
                Dim curCap As String = StripDot(CStrSafe(tab.Caption))
                If curCap = capRaw Then
                    fmMP.Value = iPage
                    idxFound = iPage
                    capFound = capRaw
                    flagFound = True
                    Exit For
                End If
            Next

            If flagFound Then
                ' Dot marks are reapplied after the switch so they reflect the newly selected
                ' page; the returned count goes into the result.
                dotMarked = SubApplyDotMark(fm, fmMP, True)
                resolvedWidth = CSngSafe(fm.Parent.Width)
                resolvedHeight = CSngSafe(fm.Parent.Height)
                Dim hitResult = NewHeadResult(zoomAction, flagFound, idxFound, capFound, resolvedWidth, resolvedHeight, dotMarked, "")
                If flagFound Then hitResult.Add("ctrls", BuildHeadCtrls(fm, fmMP), False)
                Return hitResult
            End If

            ' No page matched: the result keeps the current page and size, with a reason that
            ' embeds the searched caption for diagnosis.
            Return NewHeadResult("false", flagFound, CIntSafe(fmMP.Value), SafePageCaption(fmMP), CSngSafe(fm.Parent.Width), CSngSafe(fm.Parent.Height), 0, "noPageMatched:文本=[" & capRaw & "]")

        Catch ex As Exception
            ' Any exception yields a plain failure result with an empty reason, leaving
            ' _lastHeadFailReason as last set.
            Return NewHeadResult("false", False, -1, "", 0, 0, 0, "")
        End Try

    End Function

    ''' <summary>
    ''' 把调用方传入的 ctrl（空 / 控件 / "form:frmABC" / "page:主多页1.总－件数" 前缀规格 / 裸名）
    ''' 统一解析为主多页头部的 Frame 引用 fm 与实际命中的控件引用 ctrl。
    ''' 成功返回 True；失败时记录 _lastHeadFailReason。
    ''' 字符串形态 "form:xxx" 通过 EH 解析 UserForm；对象态由 Parent 推得 Frame 容器。
    ''' </summary>
    Private Function ResolveHeadCtrl(ByRef ctrl As Object, ByRef fm As Object) As Boolean
        ' Cleared first so a reason from an earlier call never leaks into a successful one.
        _lastHeadFailReason = ""

        ' 情形 a：已经是控件对象
        If ctrl IsNot Nothing AndAlso Not TypeOf ctrl Is String Then
            Dim ctrlType As String = GetTypeNameSafe(ctrl)

            ' Frame 容器：从 Frame 下钻主多页头
            If ctrlType = "Frame" Then
                ' A Frame is taken as the header itself, and the control inside it is chosen by
                ' PickHeadCtrl.
                fm = ctrl
                Return PickHeadCtrl(fm, ctrl)
            End If

            ' 非 Frame 控件（单页/显示型/输入型）：从 Parent 回溯到 Frame 容器
            fm = ctrl.Parent
            If fm Is Nothing Then
                _lastHeadFailReason = "ctrlParentNotFound"
                Return False
            End If
            Return True
        End If

        ' 情形 b：String，"form:xxx" / "page:xxx" / 裸名 / 空
        Dim fmSpec As String = If(ctrl Is Nothing, "", CStr(ctrl).Trim())
        Dim colonPos As Integer = fmSpec.IndexOf(":"c)
        Dim hdPrefix As String = ""
        If colonPos > 0 Then
            hdPrefix = fmSpec.Substring(0, colonPos).Trim().ToLower()
        End If

        ' form 前缀：GetUserForm 取出 UserForm 对象后在内部递归搜"自制主多页头部框架"
        If hdPrefix = "form" Then
            Dim resolvedFmObj As Object = Nothing
            ' The name is the text after the first five characters of the spec; a failing
            ' GetUserForm call is swallowed and reported as formNotFound.
            Try : resolvedFmObj = _eh.GetUserForm(fmSpec.Substring(5).Trim(), "GetUserForm", "", "excel") : Catch : End Try
            If resolvedFmObj Is Nothing Then
                _lastHeadFailReason = "formNotFound"
                Return False
            End If
            ' Only the first header frame found inside the named form is used.
            Dim hdFrames = FindFromContainerEx(resolvedFmObj, True, "", "", "", "自制主多页头部框架", "", 1, -1, False)
            If hdFrames.Count = 0 Then
                _lastHeadFailReason = "headFrameNotFound"
                Return False
            End If
            fm = hdFrames(0)
            Return PickHeadCtrl(fm, ctrl)
        End If

        ' 命中容器前缀时，从 Form 下搜匹配的容器作为头部 Frame
        If colonPos > 0 AndAlso HeadContainerPrefixes.Contains(hdPrefix) Then
            Dim hdFormObj As Object = _cachedForm
            If hdFormObj Is Nothing Then
                Try : hdFormObj = _eh.GetUserForm("", "GetUserForm", "", "excel") : Catch : End Try
            End If
            If hdFormObj Is Nothing Then
                _lastHeadFailReason = "formNotFound"
                Return False
            End If
            ' The cache is tried first, and the full tree walk in CollectMatchingContainers runs
            ' only when it returns nothing.
            Dim resolved As List(Of Object) = TryResolveContainersFromCache(hdFormObj, fmSpec)
            If resolved.Count = 0 Then resolved = CollectMatchingContainers(hdFormObj, fmSpec)
            If resolved.Count = 0 Then
                _lastHeadFailReason = "headFrameNotFound"
                Return False
            End If
            fm = resolved.Item(0)
            Return PickHeadCtrl(fm, ctrl)
        End If

        ' 没有容器前缀：缓存搜"自制主多页头部框架"；找到后按后续规格精确匹配
        Dim hdFound = FindFromCache("", "", "", "自制主多页头部框架", "", "", 1, True, False)
        If hdFound.Count = 0 Then
            _lastHeadFailReason = "headFrameNotFound"
            Return False
        End If
        fm = hdFound(0)
        ' Any other prefix becomes a comma-separated type filter: "TextBox,Label:总" looks for a
        ' TextBox or Label whose caption, value or tag matches "总".
        If colonPos > 0 Then
            If Not FindHeadCtrlBySpec(fm, hdPrefix, fmSpec.Substring(colonPos + 1).Trim(), ctrl) Then
                _lastHeadFailReason = "ctrlSpecNotMatched"
                Return False
            End If
            Return True
        End If
        If fmSpec <> "" Then
            ' A bare name has no type filter and is matched against caption, value or tag only.
            If Not FindHeadCtrlBySpec(fm, "", fmSpec, ctrl) Then
                _lastHeadFailReason = "ctrlSpecNotMatched"
                Return False
            End If
            Return True
        End If
        ' An empty spec falls back to the default pick within the cached header frame.
        Return PickHeadCtrl(fm, ctrl)
    End Function

    ''' <summary>name/controlspec 形态解析：typeName 限定首层控件类型（空串不限制），
    ''' pattern 为文本/值/Tag 三者任一命中的匹配模式</summary>
    Private Function FindHeadCtrlBySpec(fm As Object, typeName As String, pattern As String,
                                        ByRef ctrl As Object) As Boolean
        Dim typeList As String() = Nothing
        If typeName <> "" Then
            ' Types are trimmed, and empty entries are ignored during comparison, so "TextBox,
            ' ,Label" still filters on two types.
            typeList = typeName.Split(","c)
            For tIdx As Integer = 0 To typeList.Length - 1
                typeList(tIdx) = typeList(tIdx).Trim()
            Next
        End If
        For Each itm As Object In fm.Controls
            Try
                If typeList IsNot Nothing Then
                    Dim itmType As String = GetTypeNameSafe(itm)
                    Dim typeMatched As Boolean = False
                    For Each t As String In typeList
                        If t <> "" AndAlso String.Equals(itmType, t, StringComparison.OrdinalIgnoreCase) Then
                            typeMatched = True
                            Exit For
                        End If
                    Next
                    If Not typeMatched Then Continue For
                End If
                ' With an empty pattern the first control passing the type filter is returned.
                If pattern <> "" Then
                    Dim capS As String = ""
                    Dim valS As String = ""
                    Dim tagS As String = ""
                    ' Each property read is guarded separately, so a control lacking Value can
                    ' still match on Caption or Tag.
                    Try : capS = CStrSafe(itm.Caption) : Catch : End Try
                    Try : valS = CStrSafe(itm.Value) : Catch : End Try
                    Try : tagS = CStrSafe(itm.Tag) : Catch : End Try
                    If Not MatchMultiPattern(capS, pattern, 1) AndAlso
                       Not MatchMultiPattern(valS, pattern, 1) AndAlso
                       Not MatchMultiPattern(tagS, pattern, 1) Then Continue For
                End If
                ctrl = itm
                Return True
            Catch : End Try
        Next
        Return False
    End Function

    ''' <summary>无指定名时的默认选取逻辑：ActiveControl → 首个非"缩 放"控件；失败标记 activeControlFailed</summary>
    Private Function PickHeadCtrl(fm As Object, ByRef ctrl As Object) As Boolean
        Try
            ' ActiveControl is preferred; when it is Nothing or throws, the first control whose
            ' text is not the zoom caption is used.
            Dim actL As Object = fm.ActiveControl
            If actL IsNot Nothing Then
                ctrl = actL
                Return True
            End If
        Catch : End Try
        For Each itmFm As Object In fm.Controls
            If StripDot(GetHeadText(itmFm)) <> "缩 放" Then
                ctrl = itmFm
                Return True
            End If
        Next
        ' Reached only when the frame has no controls or all of them carry the "缩 放" caption.
        _lastHeadFailReason = "activeControlFailed"
        Return False
    End Function

    ' 多页头切换 - 单例头部
    ' 对齐：MPHead_Sync(fmHead, flatMode)。
    ' 架构：未传 fmHead 则从缓存查"自制主多页头部框架 Frame"；未找到返回 0。
    '       再 ResolveHeadMultiPage 找内层 MultiPage；flatMode 时统一套用头部样式。
    ' 章节：§大方法-24
    Public Function MPHead_Sync(Optional fmHead As Object = Nothing, Optional flatMode As Boolean = False) As Integer Implements IFormControlCache.MPHead_Sync

        ' The count is 0 when no header Frame or MultiPage is found, and otherwise counts the
        ' dot-mark step plus whatever MPHead_Style_Sub returns.
        Dim count As Integer = 0
        Try

            ' 1) 取 Frame 容器
            Dim fm As Object = fmHead
            If fm Is Nothing Then
                ' Without an explicit frame, the first cached header frame found is used, the same
                ' lookup ResolveHeadCtrl uses.
                Dim foundFm = FindFromCache("", "", "", "自制主多页头部框架", "", "", 1, True, False)
                If foundFm.Count > 0 Then fm = foundFm(0)
            End If
            If fm Is Nothing Then Return 0

            ' 2) 取内层 MultiPage（支持 Frame 及其子容器形态）
            Dim mp As Object = ResolveHeadMultiPage(fm)
            If mp Is Nothing Then Return 0

            ' 3) 可选：整体套用统一头部样式
            If flatMode Then MPHead_Style_Main(fm)

            ' 4) 应用页签点标记
            SubApplyDotMark(fm, mp, True)

            ' Counted as one step regardless of how many dot marks SubApplyDotMark applied.
            count += 1

            ' 5) 叠加子页统一样式
            count += MPHead_Style_Sub()

            Return count

        Catch ex As Exception
            ' An exception returns the count reached so far, so a failure inside MPHead_Style_Sub
            ' still reports the earlier step.
            Return count
        End Try
    End Function


End Class
End Namespace
