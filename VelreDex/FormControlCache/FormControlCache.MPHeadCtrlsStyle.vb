' Locates the custom main multipage header frame and lays it out, either from the caller or from
' the first cached match. It also lays out every sub-multipage header and reports on the health of
' the control cache. MPHead_Ctrls and the two styling methods share the same path: find the header
' frame, pass it to ResolveHeadMultiPage, then use ResolveOrientKey to pick a layout side. Results
' go back as DictionaryCOM maps with fixed string keys. Any exception is swallowed, and the method
' then returns an empty dictionary or a count of 0.
Imports VelreDex.ListCOM
Imports VelreDex.DictionaryCOM

Namespace FormControlCache
    Partial Public Class FormControlCache
        Implements IFormControlCache

        ' ══════════════════════════════════════════════
        ' MPHead_Ctrls：按描述查找头部子控件组
        ' ── 说明：
        '   例: MPHead_Ctrls(fm_Head, "MP页头:切换成网：") - 返回头部控件组，并附带匹配到的控件(ctrl_match)
        '   若没写描述，默认返回所有头部控件组
        '   也可用于查找按钮、标签、文本框和checkbox等其他类型控件
        ' ── 完成日期: 2026-5-9
        ' ══════════════════════════════════════════════
        Public Function MPHead_Ctrls(Optional fmHead As Object = Nothing, Optional ctrlDesc As String = "") As DictionaryCOM.DictionaryCOM Implements IFormControlCache.MPHead_Ctrls
            Try
                ' ① 确定 fm_Head：未传则从缓存自动查找
                Dim fh As Object = fmHead
                ' When no frame is passed, the first cached control of the main header kind is
                ' used, so callers may omit the argument when only one main header exists.
                If fh Is Nothing Then
                    Dim heads = FindFromCache("", "", "", "自制主多页头部框架", "", "", 1, True)
                    If heads.Count > 0 Then fh = heads(0)
                End If
                ' Returning an empty dictionary rather than Nothing lets callers test Count
                ' without a null check.
                If fh Is Nothing Then Return New DictionaryCOM.DictionaryCOM()

                ' ② 解析 mp_Head 并通过共用子方法构建结果
                Dim mp = ResolveHeadMultiPage(fh)

                Dim result = BuildHeadCtrls(fh, mp)

                ' ③ 按 ctrlDesc 过滤具体控件
                ' 描述格式："容器描述:控件描述"；首段若为头部容器前缀(如 "MP页头")，则整个描述作为控件描述
                If ctrlDesc <> "" Then
                    Dim matchCtrl As Object = Nothing
                    ' Only the ASCII colon is a separator. A full-width colon stays inside the
                    ' control description.
                    Dim colonIdx As Integer = ctrlDesc.IndexOf(":"c)
                    ' The text before the colon becomes a container name only when the colon is
                    ' not at index 0 and that text, trimmed and lowercased, is not in
                    ' HeadContainerPrefixes. For example, "X:Y" with X not in the set searches
                    ' container "X" for "Y". A listed prefix or a leading colon sends the whole
                    ' string as the control description.
                    If colonIdx > 0 AndAlso Not HeadContainerPrefixes.Contains(ctrlDesc.Substring(0, colonIdx).Trim().ToLower()) Then
                        FindHeadCtrlBySpec(fh, ctrlDesc.Substring(0, colonIdx).Trim(), ctrlDesc.Substring(colonIdx + 1).Trim(), matchCtrl)
                    Else
                        FindHeadCtrlBySpec(fh, "", ctrlDesc, matchCtrl)
                    End If
                    ' matchCtrl is read after the search call, and "ctrl_match" is added only when
                    ' it is no longer Nothing. Otherwise the dictionary holds just the grouped
                    ' header controls.
                    If matchCtrl IsNot Nothing Then result.Add("ctrl_match", matchCtrl, False)
                End If

                Return result

            Catch ex As Exception
                ' Any failure in lookup, grouping or matching gives an empty dictionary, the same
                ' as when no frame is found.
                Return New DictionaryCOM.DictionaryCOM()
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════
        '  缓存自检与健康报告
        '  用于诊断缓存是否指向已失效的窗体
        ' ══════════════════════════════════════════════════════════════

        ''' <summary>获取缓存健康报告：缓存数、窗体与采样控件存活情况、自动重建次数</summary>
        ''' <remarks>在缓存疑似失效时调用，诊断根源</remarks>
        Public Function GetCacheHealth() As DictionaryCOM.DictionaryCOM Implements IFormControlCache.GetCacheHealth
            Dim result As New DictionaryCOM.DictionaryCOM()
            ' These counters are copied before any liveness check, so they appear even when the
            ' cache is empty.
            result.Add("CacheCount", _flatList.Count, False)
            result.Add("AutoRebuildCount", _cacheAutoRebuildCount, False)
            result.Add("HealthCheckedCount", _cacheHealthCheckedCount, False)
            result.Add("LastHeadFailReason", _lastHeadFailReason, False)

            ' ── 逐项检测 ──
            If _flatList.Count = 0 OrElse _cachedForm Is Nothing Then
                result.Add("FormAlive", "False", False)
                result.Add("SampleAlive", 0, False)
                ' "Empty" means nothing is cached. "True" means entries exist but no form
                ' reference is held.
                result.Add("IsStale", If(_flatList.Count > 0, "True", "Empty"), False)
                Return result
            End If

            Dim formAlive As Boolean = True
            Dim sampleAliveCount As Integer = 0
            Try
                ' Reading Controls.Count through the cached form is the liveness probe. An
                ' exception or a count of zero marks the form as not alive.
                Dim cnt As Integer = CIntSafe(_cachedForm.Controls.Count)
                If cnt <= 0 Then formAlive = False
            Catch
                formAlive = False
            End Try

            ' 首/中/尾三点采样测试，仅读取控件名称
            Dim total As Integer = _flatList.Count
            ' The first, middle and last entries are sampled. With a single entry the points are
            ' {0,0,0}, so one control is read three times. With two entries they are {0,1,1}.
            Dim samplePoints As Integer() = {0, total \ 2, total - 1}
            For Each si As Integer In samplePoints
                Dim inf As ControlInfo = _flatList(si)
                ' An entry with no control object is skipped and not counted, which by itself
                ' pushes the result to stale.
                If inf.ControlObject Is Nothing Then Continue For
                Try
                    ' A successful read of Name counts as alive. An exception from a released
                    ' control is swallowed and leaves the count unchanged.
                    Dim nm As String = CStrSafe(inf.ControlObject.Name)
                    sampleAliveCount += 1
                Catch
                End Try
            Next

            result.Add("FormAlive", If(formAlive, "True", "False"), False)
            result.Add("SampleAlive", sampleAliveCount, False)
            ' The cache is reported stale unless the form is alive and all three sample reads
            ' succeeded.
            result.Add("IsStale", If(Not formAlive OrElse sampleAliveCount <> 3, "True", "False"), False)
            Return result
        End Function

        ' ══════════════════════════════════════════════════════════════
        '  头部容器前缀：描述首段若为其中之一(小写比较)，不作为容器部分解释
        ' ══════════════════════════════════════════════════════════════

        ' ══════════════════════════════════════════════════════════════
        '  共用子方法：MP 页头控件分类构建
        '  分离出：页头框架、多页控件、缩放控件、默认控件、切换控件组、所有头部控件、各子多页头部
        ' ══════════════════════════════════════════════════════════════
        Private Function BuildHeadCtrls(fm As Object, mp As Object) As DictionaryCOM.DictionaryCOM
            Dim result As New DictionaryCOM.DictionaryCOM()
            Try
                result.Add("fm_Head", fm, False)
                If mp IsNot Nothing Then
                    result.Add("mp_Head", mp, False)
                    ' orient, pageIndex and pageCaption need the multipage, so they are added only
                    ' when mp was resolved.
                    result.Add("orient", ResolveOrientKey(fm, mp), False)
                    result.Add("pageIndex", CIntSafe(mp.Value), False)
                    ' 页名称
                    result.Add("pageCaption", SafePageCaption(mp), False)
                End If

                Dim ctrlZoom As Object = Nothing
                Dim ctrlDefault As Object = Nothing
                Dim headCtrls As New ListCOM.ListCOM()   ' 所有头部控件
                Dim switchCtrls As New ListCOM.ListCOM()     ' 切换控件（排除缩放）
                For Each ctrl As Object In fm.Controls
                    headCtrls.Add(ctrl)   ' 所有头部控件
                    ' The zoom control is picked by its header text after StripDot. The text must
                    ' equal "缩 放" exactly, including the inner space.
                    If StripDot(GetHeadText(ctrl)) = "缩 放" Then
                        ' Only the first zoom control is kept. A later control with the same text
                        ' ends up in headCtrls only, not in switchCtrls.
                        If ctrlZoom Is Nothing Then ctrlZoom = ctrl
                    Else
                        switchCtrls.Add(ctrl)
                        ' The default control is the first non-zoom control in the frame's
                        ' Controls order.
                        If ctrlDefault Is Nothing Then ctrlDefault = ctrl
                    End If
                Next

                If ctrlZoom IsNot Nothing Then result.Add("ctrl_zoom", ctrlZoom, False)
                If ctrlDefault IsNot Nothing Then result.Add("ctrl_default", ctrlDefault, False)
                result.Add("switchCtrls", switchCtrls, False)
                result.Add("headCtrls", headCtrls, False)

                ' 各子多页头部
                result.Add("subHeads", FindFromCache("", "", "", "自制子多页头部", "", "", 1, False), False)

            Catch ex As Exception
            End Try
            Return result
        End Function

        ' ══════════════════════════════════════════════════════════════
        '  共用子方法：头部切换结果字典构建
        ' ══════════════════════════════════════════════════════════════
        Private Function NewHeadResult(zoomState As String, matched As Boolean, pageIndex As Integer, pageCaption As String, formW As Single, formH As Single, headCount As Integer, Optional failReason As String = "") As DictionaryCOM.DictionaryCOM
            Dim result As New DictionaryCOM.DictionaryCOM()
            result.Add("zoomState", zoomState, False)
            result.Add("matched", matched, False)
            result.Add("pageIndex", pageIndex, False)
            result.Add("pageCaption", pageCaption, False)
            result.Add("formWidth", formW, False)
            result.Add("formHeight", formH, False)
            result.Add("headCount", headCount, False)
            ' failReason is added only when it is non-empty, so callers must check whether the key
            ' exists before reading it.
            If failReason <> "" Then result.Add("failReason", failReason, False)
            Return result
        End Function

        ' ══════════════════════════════════════════════════════════════
        '  共用子方法：排列方向判定（主/子头部共用）
        '  框架宽<高 按 Left 判定左/右；否则按 Top 判定顶/底
        ' ══════════════════════════════════════════════════════════════
        Private Function ResolveOrientKey(fm As Object, mp As Object) As String
            Dim frmW As Single = CSngSafe(fm.Width)
            Dim frmH As Single = CSngSafe(fm.Height)
            Dim mpW As Single = CSngSafe(mp.Width)
            Dim mpH As Single = CSngSafe(mp.Height)
            ' A multipage with zero or negative width or height cannot be compared against, so it
            ' falls back to the top layout.
            If mpW <= 0 OrElse mpH <= 0 Then Return "顶"
            ' A frame taller than it is wide counts as vertical. For example, a frame 58 wide and
            ' 300 tall with Left 10, inside a multipage 400 wide, gives 10 < 200, so the result is
            ' "左".
            If frmW < frmH Then Return If(CSngSafe(fm.Left) < (mpW / 2), "左", "右")
            ' A frame that is square or wider than tall is horizontal. Its Top is compared with
            ' half the multipage height to choose "顶" or "底".
            Return If(CSngSafe(fm.Top) < (mpH / 2), "顶", "底")
        End Function

        ' ══════════════════════════════════════════════════════════════
        '  共用子方法：从 mp_Head.Tag 解析子栏目目标宽高
        '  规格段："顶:228X22;底:228×18"（冒号前是方向，后是目标宽X高）
        ' ══════════════════════════════════════════════════════════════
        Private Function ParseOrientSize(mpTag As Object, orientKey As String) As Single()
            Dim tag As String = CStrSafe(mpTag)
            If tag = "" OrElse orientKey = "" Then Return Nothing
            ' Full-width semicolons are normalised to ASCII first, so either kind can separate the
            ' segments.
            Dim segs As String() = tag.Replace("；", ";").Split(";"c)
            For Each seg As String In segs
                If String.IsNullOrEmpty(seg) Then Continue For
                Dim colonIdx As Integer = seg.IndexOf(":"c)
                If colonIdx <= 0 Then Continue For
                If seg.Substring(0, colonIdx).Trim() <> orientKey Then Continue For
                ' Upper-case X and the multiplication sign become lower-case x. For example,
                ' "底:228×18" with key "底" gives "228x18" and then {228,18}.
                Dim sizeStr As String = seg.Substring(colonIdx + 1).Replace("X", "x").Replace("×", "x")
                Dim xIdx As Integer = sizeStr.IndexOf("x"c)
                ' A segment with no size part, an x at index 0, an unparsable number or a
                ' non-positive number is skipped, and the search continues with the next segment.
                If xIdx <= 0 Then Continue For
                Dim tw As Single = 0.0F
                Dim th As Single = 0.0F
                If Single.TryParse(sizeStr.Substring(0, xIdx).Trim(), tw) AndAlso
                   Single.TryParse(sizeStr.Substring(xIdx + 1).Trim(), th) AndAlso
                   tw > 0 AndAlso th > 0 Then
                    Return {tw, th}
                End If
            Next
            ' Nothing means no segment matched the orientation with a valid positive size.
            Return Nothing
        End Function

        ' ══════════════════════════════════════════════════════════════
        '  MPHead_Style_Main：主多页头部控件重排
        '  按排列方向调整框架与子控件布局
        '  左/右：框架宽58，子控件自 Top=6 起纵向排列，间隔5，宽56
        '  顶/底：框架高22，子控件自 Left=6 起横向排列，宽度按标题计算
        ' ══════════════════════════════════════════════════════════════
        Public Function MPHead_Style_Main(Optional fmHead As Object = Nothing) As Integer Implements IFormControlCache.MPHead_Style_Main
            Try
                Dim fh As Object = fmHead
                If fh Is Nothing Then
                    Dim heads = FindFromCache("", "", "", "自制主多页头部框架", "", "", 1, True)
                    If heads.Count > 0 Then fh = heads(0)
                End If
                If fh Is Nothing Then Return 0

                Dim mp = ResolveHeadMultiPage(fh)
                If mp Is Nothing Then Return 0

                ' Only the left layout reads the frame's parent, whose height it uses for the
                ' frame.
                Dim parent As Object = fh.Parent
                Dim ht As Single = 6.0F       ' 左/右排列时：起始Top = 6
                Dim hw As Single = 6.0F       ' 顶/底排列时：起始Left = 6
                Dim count As Integer = 0

                ' An orientation key outside the four cases moves nothing, and the method returns
                ' 0.
                Select Case ResolveOrientKey(fh, mp)
                    Case "左"
                        fh.Top = 0 : fh.Left = 0
                        fh.Width = 58
                        fh.Height = CSngSafe(parent.Height)
                        mp.Left = -2
                        For Each ctrl In fh.Controls
                            ctrl.Top = ht : ctrl.Left = 0
                            ' Each vertical control is placed 5 units below the previous one. With
                            ' heights of 18, the tops are 6, 29 and 52.
                            ht += CSngSafe(ctrl.Height) + 5
                            ' A control whose text contains "验证检测" gets ForeColor 0 in every
                            ' layout.
                            If GetHeadText(ctrl).Contains("验证检测") Then ctrl.ForeColor = 0
                            ctrl.Width = 56
                            count += 1
                        Next

                    Case "顶"
                        fh.Top = 0 : fh.Left = 0
                        fh.Width = CSngSafe(mp.Width)
                        fh.Height = 22
                        mp.Top = 0
                        For Each ctrl In fh.Controls
                            ctrl.Height = 16
                            ctrl.Left = hw
                            ctrl.Top = 4
                            ' Horizontal controls sit edge to edge with no gap. Widths of 40 and
                            ' 52 give lefts of 6 and 46, and the next control starts at 98.
                            ctrl.Width = HeadLabelWidth(GetHeadText(ctrl))
                            If GetHeadText(ctrl).Contains("验证检测") Then ctrl.ForeColor = 0
                            hw += CSngSafe(ctrl.Width)
                            count += 1
                        Next

                    Case "底"
                        ' The 22-high frame is placed 23 above the multipage's bottom edge,
                        ' leaving one unit of space below it.
                        fh.Top = CSngSafe(mp.Height) - 23
                        fh.Left = 0
                        fh.Width = CSngSafe(mp.Width)
                        fh.Height = 22
                        For Each ctrl In fh.Controls
                            ctrl.Left = hw
                            ctrl.Top = 2
                            ctrl.Width = HeadLabelWidth(GetHeadText(ctrl))
                            If GetHeadText(ctrl).Contains("验证检测") Then ctrl.ForeColor = 0
                            hw += CSngSafe(ctrl.Width)
                            count += 1
                        Next

                    Case "右"
                        fh.Top = 0
                        ' The frame is 58 wide and placed 2 units in from the multipage's right
                        ' edge. Its children are laid out the same way as in the left case.
                        fh.Left = CSngSafe(mp.Width) - 58 - 2
                        fh.Width = 58
                        fh.Height = CSngSafe(mp.Height)
                        For Each ctrl In fh.Controls
                            ctrl.Top = ht : ctrl.Left = 0
                            ht += CSngSafe(ctrl.Height) + 5
                            If GetHeadText(ctrl).Contains("验证检测") Then ctrl.ForeColor = 0
                            ctrl.Width = 56
                            count += 1
                        Next
                End Select

                ' The return value is the number of child controls repositioned, not a success
                ' flag.
                Return count
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ' ══════════════════════════════════════════════════════════════
        '  MPHead_Style_Sub：批量设置所有子多页头部的样式与子控件排列
        ' ══════════════════════════════════════════════════════════════
        Public Function MPHead_Style_Sub() As Integer Implements IFormControlCache.MPHead_Style_Sub
            Dim itemCount As Integer = 0
            Try
                ' The cache is ensured before the sub-header lookup, unlike in MPHead_Style_Main.
                EnsureCache()
                Dim subHeads As ListCOM.ListCOM = FindFromCache("", "", "", "自制子多页头部", "", "", 1, False)
                Dim cnt As Integer = subHeads.Count - 1
                For i As Integer = 0 To cnt
                    Dim sfrm As Object = subHeads.Item(i)
                    Dim smp As Object = ResolveHeadMultiPage(sfrm)
                    If smp Is Nothing Then Continue For

                    ' The style assignment has its own Try, so a multipage that rejects it is
                    ' still laid out and counted.
                    Try
                        smp.Style = 2  '  1= 标签 ，2=  fmMultiPageStyleNone，
                    Catch
                    End Try

                    ' 子控件横向排列
                    Dim w As Single = 4.0F
                    ' Sub-header controls start at Left 4 and sit edge to edge, each with the
                    ' width that SubHeadWidth gives for its header text.
                    For Each ctrl In sfrm.Controls
                        ctrl.Top = 2
                        ctrl.Left = w
                        ctrl.Width = SubHeadWidth(GetHeadText(ctrl))
                        w += CSngSafe(ctrl.Width)
                    Next

                    SubApplyDotMark(sfrm, smp, False)

                    ' Only headers that resolved a multipage are counted. If an exception escapes,
                    ' the outer Catch returns the count reached so far.
                    itemCount += 1
                Next
            Catch ex As Exception
            End Try
            Return itemCount
        End Function

    End Class
End Namespace
