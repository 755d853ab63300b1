' Builds COM dictionaries and VBA-style arrays that describe the cached form's controls, for use
' by theme-editing and scanning scripts. BuildDicBasic finds the first cached control whose Tag
' contains "自制主题框架". It then reads that frame's direct children live through COM and sorts them
' into colour, style and position groups. BuildVbaGlobals walks the whole cached flat list to
' build an 18-column table, one joined string per control and the key controls found by Tag, then
' embeds BuildDicBasic's dictionary. GetControlPropertiesTable filters the same flat list into
' that table shape, and DiagnoseParentName compares cached parent data with the frame's live
' Controls collection. Each entry point calls EnsureCache first and returns an empty result when
' it fails.
Namespace FormControlCache
    Partial Public Class FormControlCache

#Region "快捷主题编辑"

        ''' <summary>
        ''' 构建基础字典：为快捷主题编辑功能提供窗体元素引用
        ''' 改写自 clsWorkbook.BuildDicBasic()，返回 COM 暴露的 DictionaryCOM
        ''' 
        ''' 返回键名：
        '''   "uf"        → 当前窗体对象本身
        '''   "fm"        → Tag含"自制主题框架"的控件
        '''   text 中以逗号分隔的 "键:值" 对
        '''   控件名      → "控件名|BackColor|ForeColor|Caption|Value|Left|Top|Width|Height|FontName|FontSize|FontBold"
        '''   Caption/Value（去除符号与空格后）→ 控件对象本身
        '''   "true"      → 长度为 5 的数组，各分类中处于选中状态的控件
        '''   "色卡"      → 含"随窗体"或以"组"开头的控件, array
        '''   "风格"      → 含"标签"/"按钮"/"扁平"的控件, array
        '''   "位置"      → 含"顶部"/"底部"/"左部"/"右部"的控件, array
        ''' </summary>
        Public Function BuildDicBasic(Optional text As String = "", Optional delimiter As String = "|") As VelreDex.DictionaryCOM.DictionaryCOM Implements IFormControlCache.BuildDicBasic
            Dim result As New VelreDex.DictionaryCOM.DictionaryCOM()
            ' On cache failure the dictionary has no keys at all, so callers cannot count on "uf",
            ' "fm" or the category keys being present.
            If Not EnsureCache() Then Return result

            Dim fm As Object = _cachedForm
            Dim fmParent As Object = Nothing
            ' The first match in _flatList order wins. If none matches, "fm" is stored as Nothing
            ' and the child walk is skipped, so "true" stays five empty slots and the three
            ' category arrays stay empty.
            For Each _e In _flatList
                If _e.Tag.Contains("自制主题框架") Then
                    fmParent = _e.ControlObject
                    Exit For
                End If
            Next

            result.Add("uf", fm, False)
            result.Add("fm", fmParent, False)

            ' Pairs are split on commas and need a colon after at least one character. For
            ' "a:1,b:2:3,:x,c", a→"1" and b→"2:3" are added, while ":x" (colon at 0) and "c" (no
            ' colon) are skipped. Values stay strings.
            If Not String.IsNullOrEmpty(text) Then
                For Each pair As String In text.Split(","c)
                    If String.IsNullOrEmpty(pair) Then Continue For
                    Dim pos As Integer = pair.IndexOf(":"c)
                    If pos > 0 Then
                        Dim k As String = pair.Substring(0, pos)
                        Dim val As String = pair.Substring(pos + 1)
                        result.Add(k, val, False)
                    End If
                Next
            End If

            ' ── 第一步：按索引遍历 fm 的直接子控件 Controls(i)
            '    优先从 _flatList 缓存中取 ControlInfo，缓存中没有则临时构建
            Dim sg As New List(Of Object)
            Dim ys As New List(Of Object)
            Dim wz As New List(Of Object)
            ' Five slots for the selected control per group: 0 colour, 1 style, 2 position, 3
            ' border-line option, 4 close-effect option. A later selected control in the same
            ' group overwrites an earlier one.
            Dim arrTrue(4) As Object

            If fmParent IsNot Nothing Then
                Try
                    ' This outer Try covers the whole walk. An exception outside the per-item Try
                    ' ends the walk quietly, keeps what was gathered so far and still lets the
                    ' output keys be added.
                    Dim fmControlsColl As Object = fmParent.Controls
                    If fmControlsColl IsNot Nothing Then
                        Dim ccCount As Integer = CIntSafe(fmControlsColl.Count)

                        ' Items are fetched by zero-based index. An item whose fetch throws or
                        ' returns Nothing is skipped rather than ending the loop.
                        For i = 0 To ccCount - 1
                            Dim v As Object = Nothing
                            Try
                                v = fmControlsColl.Item(i)
                            Catch
                            End Try
                            If v Is Nothing Then Continue For

                            ' Linear search of _flatList for each child, so the cost grows with
                            ' children times cache size.
                            Dim ctrlId = GetControlUniqueId(v)
                            Dim ci As ControlInfo = Nothing
                            For Each _e In _flatList
                                If _e.CtrlId = ctrlId Then
                                    ci = _e
                                    Exit For
                                End If
                            Next
                            ' A child missing from the cache gets a stand-alone ControlInfo with
                            ' only Name, TypeName, Caption and Tag set. Its colour, geometry and
                            ' font fields in the joined string keep whatever ControlInfo starts
                            ' with.
                            If ci Is Nothing Then
                                ci = New ControlInfo()
                                ci.ControlObject = v
                                ci.Name = CStrSafe(v.Name)
                                ci.TypeName = GetTypeNameSafe(v)
                                Try : ci.Caption = CStrSafe(v.Caption) : Catch : End Try
                                Try : ci.Tag = CStrSafe(v.Tag) : Catch : End Try
                            End If

                            ' The value is read live from the control, not taken from a cached
                            ' Value, so it reflects the current check state.
                            Dim vVal As String = GetControlValue(v, ci.TypeName)
                            ' Twelve fields in a fixed order, joined with the caller's delimiter
                            ' and stored under the control name. Scripts split this string by
                            ' position, so the order must not change.
                            Dim ctrlStr As String = String.Join(delimiter, New String() {
                                ci.Name, CStr(ci.BackColor), CStr(ci.ForeColor), ci.Caption, vVal,
                                CStr(ci.Left), CStr(ci.Top), CStr(ci.Width), CStr(ci.Height), ci.FontName, CStr(ci.FontSize), CStr(ci.FontBold)
                            })
                            result.Add(ci.Name, ctrlStr, False)

                            ' Caption is preferred, with the live value as fallback. For example,
                            ' caption "√ 顶部" becomes label "顶部". A caption of just "√" strips to
                            ' "", so the raw "√" is used instead.
                            Dim keyName = If(ci.Caption <> "", ci.Caption, vVal)
                            Dim label = keyName.Replace(vbCr, "").Replace(vbLf, "").Replace("√", "").Replace("□", "").Replace("○", "").Replace("●", "").Replace(" ", "")
                            If label = "" Then label = keyName
                            ' The check covers every key already present, including "uf", "fm",
                            ' text pairs and control names. The first control with a given label
                            ' keeps it, and a control whose caption and value are both empty gets
                            ' no label key.
                            If label <> "" AndAlso Not result.ContainsKey(label) Then
                                result.Add(label, CObj(v), False)
                            End If

                            ' Selected means the value contains "√" or equals "True" ignoring
                            ' case, which covers both check-mark captions and boolean checkbox
                            ' values.
                            Dim isT As Boolean = vVal.Contains("√") OrElse vVal.Equals("True", StringComparison.OrdinalIgnoreCase)
                            ' Only the first matching branch applies. A label starting with "组"
                            ' that also contains "顶部" goes to the colour group, and the border and
                            ' close-effect options join no list.
                            If label.Contains("随窗体") OrElse label.StartsWith("组") Then
                                sg.Add(v)
                                If isT Then arrTrue(0) = v
                            ElseIf label.Contains("标签") OrElse label.Contains("按钮") OrElse label.Contains("扁平") Then
                                ys.Add(v)
                                If isT Then arrTrue(1) = v
                            ElseIf label.Contains("顶部") OrElse label.Contains("底部") OrElse label.Contains("左部") OrElse label.Contains("右部") Then
                                wz.Add(v)
                                If isT Then arrTrue(2) = v
                            ElseIf label.Contains("显示窗体边框线") Then
                                If isT Then arrTrue(3) = v
                            ElseIf label.Contains("关闭动效") Then
                                If isT Then arrTrue(4) = v
                            End If
                        Next
                    End If
                Catch ex As Exception
                End Try
            End If

            ' ── 第二步：构建输出键
            result.Add("true", arrTrue, False)
            ' The lists become plain arrays so the COM/VBA side receives ordinary arrays.
            result.Add("色卡", sg.ToArray(), False)
            result.Add("风格", ys.ToArray(), False)
            result.Add("位置", wz.ToArray(), False)

            Return result
        End Function

#End Region

        ' ════════════════════════════════════════════════════════════════════
        ' GetControlPropertiesTable — 控件属性查询表（COM 暴露）
        ' ════════════════════════════════════════════════════════════════════

        ''' <summary>
        ''' 获取当前窗体控件的属性值数组（VBA 二维数组格式）
        ''' 
        ''' 返回 Object(n, 17)：
        '''   行0 = 属性名表头（18列）
        '''   行1~n = 匹配到的控件属性值，列对应：
        '''     0=Name, 1=TypeName, 2=BackColor, 3=ForeColor, 4=Caption,
        '''     5=Value, 6=Left, 7=Top, 8=Width, 9=Height,
        '''     10=FontName, 11=FontSize, 12=FontBold, 13=Tag,
        '''     14=Visible, 15=DisplayValue, 16=ParentName, 17=ParentType
        '''
        ''' 过滤条件：
        '''   namePattern: 控件名匹配 | typeName: 类型名过滤 | captionPattern: Caption
        '''   valuePattern: Value | tagPattern: Tag | matchMode: 匹配模式
        ''' </summary>
        Public Function GetControlPropertiesTable(
            Optional namePattern As String = "",
            Optional typeName As String = "",
            Optional captionPattern As String = "",
            Optional valuePattern As String = "",
            Optional tagPattern As String = "",
            Optional matchMode As Integer = 5) As Object Implements IFormControlCache.GetControlPropertiesTable

            ' On cache failure a single row of 18 cells is returned with no header text filled in.
            If Not EnsureCache() Then
                Dim empty(0, 17) As Object
                Return empty
            End If

            ' Filters combine with AND, and an empty pattern switches its filter off. The type
            ' filter is an exact case-insensitive match, while the other four go through
            ' MatchMultiPattern with the caller's matchMode.
            Dim candidates As New List(Of ControlInfo)
            For Each info In _flatList
                If typeName <> "" AndAlso Not String.Equals(info.TypeName, typeName, StringComparison.OrdinalIgnoreCase) Then Continue For
                If namePattern <> "" AndAlso Not MatchMultiPattern(info.Name, namePattern, matchMode) Then Continue For
                If captionPattern <> "" AndAlso Not MatchMultiPattern(info.Caption, captionPattern, matchMode) Then Continue For
                If valuePattern <> "" AndAlso Not MatchMultiPattern(info.Value, valuePattern, matchMode) Then Continue For
                If tagPattern <> "" AndAlso Not MatchMultiPattern(info.Tag, tagPattern, matchMode) Then Continue For
                candidates.Add(info)
            Next

            Dim cnt As Integer = candidates.Count
            ' VB bounds are upper indexes, so this is cnt+1 rows by 18 columns. For example, 3
            ' matches give rows 0..3, with row 0 as the header; zero matches give the header row
            ' only.
            Dim result(cnt, 17) As Object
            Dim atv() As String = {"Name", "TypeName", "BackColor", "ForeColor", "Caption", "Value", "Left", "Top", "Width", "Height", "FontName", "FontSize", "FontBold", "Tag", "Visible", "DisplayValue", "ParentName", "ParentType"}
            Dim cp As Integer = 0
            ' Fills header cells 0 through 17; the loop runs 18 times because the test comes after
            ' the increment.
            Do
                result(0, cp) = atv(cp)
                cp += 1
            Loop While cp <= 17

            ' Match i goes to row i+1, so rows keep _flatList order.
            For i = 0 To cnt - 1
                Dim info = candidates(i)
                result(i + 1, 0) = info.Name
                result(i + 1, 1) = info.TypeName
                result(i + 1, 2) = info.BackColor
                result(i + 1, 3) = info.ForeColor
                result(i + 1, 4) = info.Caption
                result(i + 1, 5) = info.Value
                result(i + 1, 6) = info.Left
                result(i + 1, 7) = info.Top
                result(i + 1, 8) = info.Width
                result(i + 1, 9) = info.Height
                result(i + 1, 10) = info.FontName
                result(i + 1, 11) = info.FontSize
                result(i + 1, 12) = info.FontBold
                result(i + 1, 13) = info.Tag
                result(i + 1, 14) = info.Visible
                result(i + 1, 15) = info.DisplayValue
                result(i + 1, 16) = info.ParentName
                result(i + 1, 17) = info.ParentType
            Next

            Return result
        End Function

        ' ════════════════════════════════════════════════════════════════════
        ' BuildVbaGlobals — 为 VBA 扫描代码提供 Excel 原生对象
        ' ════════════════════════════════════════════════════════════════════

        ''' <summary>
        ''' BuildVbaGlobals — 为 VBA 扫描代码提供所有需要的 Excel 原生对象。
        ''' 这样 VBA 不需要 GetObject("Me")，DLL 已经替 VBA "缠"好了。
        ''' </summary>
        Public Function BuildVbaGlobals(
            Optional text As String = "",
            Optional delimiter As String = "|") As VelreDex.DictionaryCOM.DictionaryCOM Implements IFormControlCache.BuildVbaGlobals

            Dim result As New VelreDex.DictionaryCOM.DictionaryCOM()
            ' On cache failure no keys are returned, including no dic_basic.
            If Not EnsureCache() Then Return result

            Dim fm As Object = _cachedForm
            ' All arrays below are sized from this count, and the loop indexes _flatList by the
            ' same positions.
            Dim ctrlCount As Integer = _flatList.Count

            ' --- 定位键控件（一次枚举搞定） ---
            Dim zz_fm_Basic As Object = Nothing    ' 色彩框架窗体(FM)
            Dim zz_fm_Head As Object = Nothing      ' 自制主多页头部框架
            Dim zz_fm_HeadTag As String = ""
            Dim 版标签oCbURL As Object = Nothing   ' 网址平台按钮
            Dim 提示语 As New List(Of Object)       ' "提示语标签"集合
            Dim noticeCtrl As Object = Nothing      ' Notice通知框

            ' --- 按 _flatList 索引顺序遍历
            Dim arr As String() = {"Name", "TypeName", "BackColor", "ForeColor", "Caption", "Value", "Left", "Top", "Width", "Height", "FontName", "FontSize", "FontBold", "Tag", "Visible", "DisplayValue", "ParentName", "ParentType"}

            ' One header row plus one row per cached control.
            Dim arrVBA(ctrlCount, 17) As Object             ' arr (二维，行0为表头)
            ' One joined string per control. With zero controls the bound is -1, which yields an
            ' empty array.
            Dim arr1(ctrlCount - 1) As Object                 ' arr1 (逐行拼接的一维数组)

            ' arr_dic = arr 的表头加前 maxCol 行
            Dim maxCol As Integer = System.Math.Min(ctrlCount, 4)
            ' A header plus the first min(count, 4) control rows. For example, 10 controls give
            ' rows 0..4, and 2 controls give rows 0..2.
            Dim arr_dic(maxCol, 17) As Object

            Dim s As Integer = 0
            Do
                arrVBA(0, s) = arr(s)
                arr_dic(0, s) = arr(s)
                s += 1
            Loop While s <= 17

            ' Each Tag test runs independently, so one control can fill several roles. Single
            ' roles keep their first match, while every "提示语标签" control is collected.
            For ci As Integer = 0 To ctrlCount - 1
                Dim info As ControlInfo = _flatList(ci)

                ' --- 判断分类属性（取首个匹配的控件） ---
                Dim itag As String = info.Tag

                ' zz_fm_Basic
                If zz_fm_Basic Is Nothing AndAlso itag.Contains("自制主题框架") Then
                    zz_fm_Basic = info.ControlObject
                End If

                ' zz_fm_Head
                If zz_fm_Head Is Nothing AndAlso itag.Contains("自制主多页头部框架") Then
                    zz_fm_Head = info.ControlObject
                    ' The whole Tag is kept, because its first segment names the control looked up
                    ' after the loop.
                    zz_fm_HeadTag = itag
                End If

                ' 版标签oCbURL
                If 版标签oCbURL Is Nothing AndAlso itag.Contains("单一窗口标准版及各地方版") Then
                    版标签oCbURL = info.ControlObject
                End If

                ' 提示语
                If itag.Contains("提示语标签") Then
                    提示语.Add(info.ControlObject)
                End If

                ' Notice通知框
                If noticeCtrl Is Nothing AndAlso itag.Contains("Notice通知框") Then
                    noticeCtrl = info.ControlObject
                End If

                ' --- 填充 arr 二维数组 ---
                arrVBA(ci + 1, 0) = info.Name
                arrVBA(ci + 1, 1) = info.TypeName
                arrVBA(ci + 1, 2) = info.BackColor
                arrVBA(ci + 1, 3) = info.ForeColor
                arrVBA(ci + 1, 4) = info.Caption
                arrVBA(ci + 1, 5) = info.Value
                arrVBA(ci + 1, 6) = info.Left
                arrVBA(ci + 1, 7) = info.Top
                arrVBA(ci + 1, 8) = info.Width
                arrVBA(ci + 1, 9) = info.Height
                arrVBA(ci + 1, 10) = info.FontName
                arrVBA(ci + 1, 11) = info.FontSize
                arrVBA(ci + 1, 12) = info.FontBold
                arrVBA(ci + 1, 13) = info.Tag
                arrVBA(ci + 1, 14) = info.Visible
                arrVBA(ci + 1, 15) = info.DisplayValue
                arrVBA(ci + 1, 16) = info.ParentName
                arrVBA(ci + 1, 17) = info.ParentType

                ' --- 填充 arr1 一维拼接数组 ---
                Dim combined As String = String.Join(delimiter, New String() {
                    info.Name, CStr(info.BackColor), CStr(info.ForeColor), info.Caption, info.Value,
                    CStr(info.Left), CStr(info.Top), CStr(info.Width), CStr(info.Height), info.FontName, CStr(info.FontSize), CStr(info.FontBold),
                    info.Tag, CStr(info.Visible), info.DisplayValue
                })
                ' Holds fifteen fields: the twelve of BuildDicBasic plus Tag, Visible and
                ' DisplayValue. Value comes from the cache here, not from a live read.
                arr1(ci) = combined

                ' --- arr_dic 复制前 maxCol 行 ---
                If ci < maxCol Then
                    ' Copies the just-filled row so arr_dic matches the top of arrVBA exactly.
                    For col = 0 To 17
                        arr_dic(ci + 1, col) = arrVBA(ci + 1, col)
                    Next
                End If
            Next

            ' --- 取 zz_fm_HeadTag 第一段作为控件名，定位 mp_Head ---
            Dim b_HeadTag As Object = Nothing
            If zz_fm_HeadTag <> "" Then
                ' Splits on the full-width semicolon "；" and trims the first segment. For example,
                ' Tag "mpHead；自制主多页头部框架" yields "mpHead". If the name is not in _nameIndex,
                ' mp_Head stays Nothing.
                Dim val As String = zz_fm_HeadTag.Split("；"c)(0).Trim
                If val <> "" Then
                    ' 从 _nameIndex 查找 Name=val 的控件
                    Dim found As ControlInfo = Nothing
                    If _nameIndex.TryGetValue(val, found) Then
                        b_HeadTag = found.ControlObject
                    End If
                End If
            End If

            ' --- 构造 dic_ele: 控件名 → arr1 拼接串 ---
            Dim dic_ele As New VelreDex.DictionaryCOM.DictionaryCOM()
            ' arr1(di) lines up with _flatList(di) because both were filled in the same order, so
            ' each name maps to its own joined string.
            For di = 0 To ctrlCount - 1
                Dim info As ControlInfo = _flatList(di)
                Dim s拼接 As String = CStr(arr1(di))
                dic_ele.Add(info.Name, s拼接, False)
            Next

            ' --- dic_ele 附加窗体与数组键 ---
            dic_ele.Add("uf", fm, False)                         ' 用户窗体
            ' Here "fm" is the form itself, whereas in dic_basic "fm" is the themed frame control.
            dic_ele.Add("fm", fm, False)                         ' 色彩框架窗体
            dic_ele.Add("arr", arrVBA, False)                    ' 二维数组: arr
            dic_ele.Add("arr1", arr1, False)                     ' 一维数组: arr1
            ' Stored under key "5"; it holds the header and up to the first four rows.
            dic_ele.Add("5", arr_dic, False)                     ' 二维数组: arr_dic
            ' Only "notice" is conditional; the other keys in this method are added even when they
            ' hold Nothing.
            If noticeCtrl IsNot Nothing Then dic_ele.Add("notice", noticeCtrl, False)

            ' BuildDicBasic runs EnsureCache again and reads the frame's children live, so its
            ' contents can differ from the cached rows above.
            Dim dic_basic As VelreDex.DictionaryCOM.DictionaryCOM = BuildDicBasic(text, delimiter)

            ' VBA Global 变量（COM 视角是统一的 key-value，VBA 端可以直接读取为 ctrl 对象）
            result.Add("fm_basic", zz_fm_Basic, False)              ' cbd 色彩框架窗体
            result.Add("fm_Head", zz_fm_Head, False)               ' cbh 自制主多页头部框架
            result.Add("mp_Head", b_HeadTag, False)                 ' cbmB 主多页CBM_sy_wdym_head
            result.Add("arr_提示语", 提示语.ToArray(), False)         ' For Each 提示语 In arr_提示语
            result.Add("oCbURL", 版标签oCbURL, False)
            result.Add("dic_basic", dic_basic, False)    ' BuildDicBasic 返回的完整字典
            result.Add("dic_ele", dic_ele, False)                       ' 控件名 → 拼接串，另含窗体与数组键

            Return result
        End Function

        ' ════════════════════════════════════════════════════════════════════
        ' DiagnoseParentName — 诊断：比较 ControlInfo.ParentName 与窗体直接子树
        ' ════════════════════════════════════════════════════════════════════

        ''' <summary>
        ''' 诊断：比较 ControlInfo.ParentName 与窗体直接子树的实际结果。
        ''' </summary>
        Public Function DiagnoseParentName() As VelreDex.DictionaryCOM.DictionaryCOM Implements IFormControlCache.DiagnoseParentName
            Dim result As New VelreDex.DictionaryCOM.DictionaryCOM()
            If Not EnsureCache() Then Return result

            Dim fmBasic As Object = Nothing
            Dim fmBasicName As String = ""
            Dim fmBasicId As Integer = 0
            Dim fmBasicTag As String = ""
            Dim fmBasicTypeName As String = ""
            ' Uses the same first-match rule as BuildDicBasic. With no match, the name stays ""
            ' and the id stays 0.
            For Each _e In _flatList
                If _e.Tag.Contains("自制主题框架") Then
                    fmBasic = _e.ControlObject
                    fmBasicName = _e.Name
                    fmBasicId = _e.CtrlId
                    fmBasicTag = _e.Tag
                    fmBasicTypeName = _e.TypeName
                    Exit For
                End If
            Next

            result.Add("fmBasicName", fmBasicName, False)
            result.Add("fmBasicCtrlId", fmBasicId, False)
            result.Add("fmBasicTypeName", fmBasicTypeName, False)
            result.Add("fmBasicTag", fmBasicTag, False)
            ' Stored as the strings "True"/"False" rather than a Boolean.
            result.Add("fmBasicIsNothing", If(fmBasic Is Nothing, "True", "False"), False)

            ' 方案A: 按 ParentName / ParentId 匹配直接子控件
            Dim matchByName = 0, matchById = 0
            Dim matchByNameList As New List(Of String)
            Dim matchByIdList As New List(Of String)
            For Each _e In _flatList
                ' Name matching ignores case. With no frame, fmBasicName is "", so this counts
                ' every control with an empty ParentName. The id test is guarded by fmBasicId <> 0
                ' so that case counts nothing.
                If String.Equals(_e.ParentName, fmBasicName, StringComparison.OrdinalIgnoreCase) Then
                    matchByName += 1
                    matchByNameList.Add(_e.Name & "(" & _e.TypeName & ")")
                End If
                If _e.ParentId = fmBasicId AndAlso fmBasicId <> 0 Then
                    matchById += 1
                    matchByIdList.Add(_e.Name & "(" & _e.TypeName & ")")
                End If
            Next
            result.Add("matchByParentName_count", matchByName, False)
            result.Add("matchByParentId_count", matchById, False)
            result.Add("matchByParentName_list", String.Join(", ", matchByNameList.ToArray()), False)
            result.Add("matchByParentId_list", String.Join(", ", matchByIdList.ToArray()), False)

            ' 方案B: 实际遍历 fmBasic.Controls（COM报错就是捕获异常）
            Dim comControlsCount As Integer = -1
            ' -1 is reported when the frame is missing or its Controls is Nothing; a COM exception
            ' adds its message under "comError".
            If fmBasic IsNot Nothing Then
                Try
                    Dim coc As Object = fmBasic.Controls
                    If coc IsNot Nothing Then
                        comControlsCount = CIntSafe(coc.Count)
                    End If
                Catch ex As Exception
                    result.Add("comError", ex.Message, False)
                End Try
            End If
            result.Add("comControlsCount", comControlsCount, False)

            ' FP-1: 检查色卡对象的子控件在 _flatList 中是否存在
            If fmBasic IsNot Nothing Then
                Try
                    ' Each live child is looked up by id in _ctrlIdIndex. Children whose cached
                    ' ParentName differs, tested with <> rather than scheme A's case-insensitive
                    ' Equals, are listed along with children absent from the cache.
                    Dim coc As Object = fmBasic.Controls
                    If coc IsNot Nothing Then
                        Dim cnt As Integer = CIntSafe(coc.Count)
                        Dim childFoundInCache As Integer = 0
                        Dim childNotFoundInCache As Integer = 0
                        Dim childParentErrors As New List(Of String)
                        For idx As Integer = 0 To cnt - 1
                            Dim child As Object = Nothing
                            Try
                                child = coc.Item(idx)
                            Catch
                            End Try
                            ' A failed or empty item fetch is skipped and counted in neither
                            ' total.
                            If child Is Nothing Then Continue For
                            Dim childId As Integer = GetControlUniqueId(child)
                            Dim ci As ControlInfo = Nothing
                            If _ctrlIdIndex.TryGetValue(childId, ci) Then
                                childFoundInCache += 1
                                If ci.ParentName <> fmBasicName Then
                                    childParentErrors.Add(ci.Name & "(CtrlId=" & CStr(childId) & ",Parent=" & If(ci.ParentName = "", "(空)", ci.ParentName) & ")")
                                End If
                            Else
                                childNotFoundInCache += 1
                                childParentErrors.Add("(CtrlId=" & CStr(childId) & "不在缓存中)")
                            End If
                        Next
                        result.Add("comChildrenInCache", childFoundInCache, False)
                        result.Add("comChildrenNotInCache", childNotFoundInCache, False)
                        result.Add("comChildrenWrongParent", String.Join("; ", childParentErrors.ToArray()), False)
                    End If
                Catch ex As Exception
                    result.Add("comChildDiagError", ex.Message, False)
                End Try
            End If

            ' 方案C: 统计所有不同的 ParentName 值
            Dim allVariants As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For Each _e In _flatList
                Dim pn As String = If(_e.ParentName = "", "(空=顶层)", _e.ParentName)
                If allVariants.ContainsKey(pn) Then
                    allVariants(pn) += 1
                Else
                    allVariants(pn) = 1
                End If
            Next
            Dim allVariantsList As New List(Of String)
            For Each kv In allVariants
                allVariantsList.Add(kv.Key & "=" & CStr(kv.Value) & "个")
            Next
            result.Add("allParentNames", String.Join(", ", allVariantsList.ToArray()), False)

            ' 色卡控件自身的 ParentName
            Dim fmBasicParent As String = ""
            Dim fmBasicParentType As String = ""
            ' Reports where the frame itself sits, to check whether it is nested one level deeper
            ' than expected.
            For Each _e In _flatList
                If _e.CtrlId = fmBasicId Then
                    fmBasicParent = _e.ParentName
                    fmBasicParentType = _e.ParentType
                    Exit For
                End If
            Next
            result.Add("fmBasicParentName", fmBasicParent, False)
            result.Add("fmBasicParentType", fmBasicParentType, False)
            ' The total lets the per-parent counts above be checked against the whole cache.
            result.Add("totalControls", _flatList.Count, False)

            Return result
        End Function

    End Class
End Namespace
