' Finds form controls by type, caption, value, tag, name and a combined show filter, and fills
' list boxes from loosely typed data. FindEx resolves its scope either to a container object or to
' a form obtained through _eh.GetUserForm. ScanFormPath or ScanContainersAndMerge then choose the
' containers to search, and FindFromContainerEx walks each one with a stack, using
' PushChildControls to descend into Frame, Page, MultiPage and TabStrip children.
' GetCheckedCaptions builds on CtrlOp to join marked Label captions, and SetListBoxList relies on
' CollectListRows to flatten strings, arrays, lists, dictionaries and worksheet ranges into one
' column. Most failures are swallowed and turned into empty lists, empty strings or -1.
Option Strict Off
Imports System.Text

Namespace FormControlCache

    Partial Public Class FormControlCache
        Implements IFormControlCache

        ' ================================================================
        '  内部工具：安全压入子控件栈
        ' ================================================================

        Private Sub PushChildControls(ctrl As Object, ctrlType As String, stack As Stack(Of Object))
            ' Any exception, such as a member the control lacks, ends pushing for this control
            ' only. Collections pushed before the error stay on the stack, so a MultiPage can
            ' contribute some pages and not others.
            Try
                ' Only these four types are descended into; any other control type pushes nothing,
                ' so recursion stops at it. Empty collections are never pushed, so the caller's
                ' loop does not pop useless entries.
                If ctrlType = "Frame" OrElse ctrlType = "Page" Then
                    Dim kids = ctrl.Controls
                    If kids IsNot Nothing AndAlso CIntSafe(kids.Count) > 0 Then stack.Push(kids)
                ElseIf ctrlType = "MultiPage" Then
                    Dim pages = ctrl.Pages
                    If pages IsNot Nothing Then
                        ' Each page contributes its own collection, so a MultiPage with three
                        ' non-empty pages pushes three entries.
                        For Each pg In pages
                            If pg IsNot Nothing Then
                                Dim kids = pg.Controls
                                If kids IsNot Nothing AndAlso CIntSafe(kids.Count) > 0 Then stack.Push(kids)
                            End If
                        Next
                    End If
                ElseIf ctrlType = "TabStrip" Then
                    Dim tabs = ctrl.Tabs
                    If tabs IsNot Nothing Then
                        For Each tb In tabs
                            If tb IsNot Nothing Then
                                Dim kids = tb.Controls
                                If kids IsNot Nothing AndAlso CIntSafe(kids.Count) > 0 Then stack.Push(kids)
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                ' 忽略单个容器的异常
            End Try
        End Sub

        ' ================================================================
        '  FindEx — 支持 form: 路径前缀
        ' ================================================================

        ''' <summary>
        ''' 按多种条件查找控件，支持容器定位。
        ''' </summary>
        ''' <param name="scope">查找范围：
        '''     省略 / ""     → 当前窗体
        '''     "form:名称"   → 指定名称的窗体
        '''     其他字符串    → 作为窗体名；找不到窗体时作为容器路径
        '''     直接对象      → 在该对象内部动态扫描
        ''' </param>
        Public Function FindEx(Optional scope As Object = Nothing, Optional container_ As String = "", Optional recursive As Boolean = False, Optional type_ As String = "", Optional caption_ As String = "", Optional value_ As String = "", Optional tag_ As String = "", Optional name_ As String = "", Optional show_ As String = "", Optional matchMode As Integer = 5, Optional returnFirst As Boolean = False) As ListCOM.ListCOM Implements IFormControlCache.FindEx


            ' ---- 分支1：直接对象 → 动态扫描 ----
            If scope IsNot Nothing AndAlso TypeOf scope IsNot String Then
                ' Objects whose type is not in the direct-search set, such as a form, go through
                ' ScanFormPath, which tries the container cache before dynamic lookup.
                Dim scopeType = GetTypeNameSafe(scope)
                ' Frame/MultiPage/TabStrip/Page/Tab 或无法识别的对象 → 直接在其内部搜索
                If Not (scopeType <> "Frame" AndAlso scopeType <> "MultiPage" AndAlso scopeType <> "TabStrip" AndAlso scopeType <> "Page") OrElse
                   scopeType = "Tab" OrElse String.IsNullOrEmpty(scopeType) Then
                    ' Reached for Frame, MultiPage, TabStrip, Page and Tab objects, and for
                    ' objects whose type name comes back empty. With no container path, the
                    ' object's own children are searched. With a path, matching containers are
                    ' first collected beneath the object.
                    If String.IsNullOrEmpty(container_) Then
                        Return FindFromContainerEx(scope, recursive, type_, caption_, value_, tag_, name_, show_, matchMode, returnFirst)
                    Else
                        Dim containers As List(Of Object) = CollectMatchingContainers(scope, container_)
                        Return ScanContainersAndMerge(containers, recursive, type_, caption_, value_, tag_, name_, show_, matchMode, returnFirst)
                    End If

                Else
                    ' 其他对象 → 按窗体路径扫描
                    Return ScanFormPath(scope, container_, recursive, type_, caption_, value_, tag_, name_, show_, matchMode, returnFirst)
                End If
            End If

            ' ---- 分支2：scope 为 Null/空/字符串 → 先定位窗体 ----

            Dim userform As Object = Nothing
            ' A Nothing scope and an empty string both lead to the default form lookup below.
            Dim scopeStr As String = If(scope Is Nothing, "", CStr(scope))
            Dim explicitContainer As String = ""

            ' 解析窗体名：获取对应的 UserForm
            ' "form" / ""  → _eh.GetUserForm("", ...)     → 当前活动任务窗体
            ' "form:ж"     → _eh.GetUserForm("ж", ...)  → 指定名窗体
            ' "ж"          → _eh.GetUserForm("ж", ...)  → 回退（向后兼容）
            If scopeStr = "" Then
                Try
                    ' An empty name asks _eh for the current form; an exception is treated as no
                    ' form found.
                    userform = _eh.GetUserForm("", "GetUserForm", "", "excel")
                Catch
                End Try
            Else
                Dim formName = scopeStr
                ' The prefix is stripped case-insensitively, so "FORM:Main" and "form:Main" both
                ' look up "Main". Plain "form" without a colon is passed on unchanged as a name.
                If formName.StartsWith("form:", StringComparison.OrdinalIgnoreCase) Then
                    formName = formName.Substring(5)
                End If
                Try
                    userform = _eh.GetUserForm(formName, "GetUserForm", "", "excel")
                Catch
                End Try
            End If

            ' 非 "form:" 前缀的名称找不到窗体时回退到默认窗体（scope 退化处理）
            If userform Is Nothing AndAlso scopeStr <> "" AndAlso Not scopeStr.StartsWith("form:", StringComparison.OrdinalIgnoreCase) Then
                ' Only names without the form: prefix fall back, so "form:Missing" ends with an
                ' empty result. On fallback the whole scope string replaces any container_ the
                ' caller gave, and "Options" becomes a container path on the default form.
                Try
                    userform = _eh.GetUserForm("", "GetUserForm", "", "excel")
                Catch
                End Try
                If userform IsNot Nothing Then
                    ' 退化时，原 scope 作为容器传入
                    container_ = scopeStr
                End If
            End If

            ' No form at all yields an empty list rather than Nothing, matching the other failure
            ' paths.
            If userform Is Nothing Then Return New ListCOM.ListCOM()

            ' 原始值含 ":" 且不是 "form:" 前缀，
            ' 说明是扩展的容器前缀（如 "Frame:名称"），需传递作为 container_
            If userform IsNot Nothing AndAlso scopeStr.IndexOf(":"c) > 0 AndAlso Not scopeStr.StartsWith("form:", StringComparison.OrdinalIgnoreCase) Then
                ' A colon after the first character marks a typed container path such as
                ' "Frame:Search". It overrides the caller's container_ even when a form was found
                ' under that name. A colon at index 0 does not count.
                container_ = scopeStr
            End If

            Return ScanFormPath(userform, container_, recursive, type_, caption_, value_, tag_, name_, show_, matchMode, returnFirst)
        End Function

        ''' <summary>
        ''' 取容器内带勾选标记的 Label 标题，去掉标记后以 "|" 连接。
        ''' </summary>
        Public Function GetCheckedCaptions(containerPattern As Object, Optional tagFilter As String = "下载单据类型", Optional mark As String = "√", Optional live As Boolean = True) As String Implements IFormControlCache.GetCheckedCaptions
            Try
                Dim target As Object = containerPattern
                ' Non-string patterns, such as a control object, reach CtrlOp unchanged.
                If TypeOf containerPattern Is String Then
                    Dim pattern As String = CStr(containerPattern).Trim()
                    If pattern = "" Then pattern = "form"
                    ' A bare name is treated as a frame name: "Options" becomes "frame:Options",
                    ' while "form", "form:..." and "frame:..." pass through. These prefix checks
                    ' are case-sensitive, unlike the ones in FindEx.
                    If Not pattern.StartsWith("frame:") AndAlso Not pattern.StartsWith("form:") AndAlso pattern <> "form" Then pattern = "frame:" & pattern
                    target = pattern
                End If
                ' Requests the Caption of Label controls, handing the mark, tagFilter and live to
                ' CtrlOp. Any result other than a ListCOM is treated as no matches.
                Dim res As Object = CtrlOp(target, "Caption", Nothing, False, 1, False, "Label", mark, "", tagFilter, "", "", live)
                Dim captions As ListCOM.ListCOM = TryCast(res, ListCOM.ListCOM)
                If captions Is Nothing OrElse captions.Count = 0 Then Return ""
                Dim sb As New StringBuilder()
                For i As Integer = 0 To captions.Count - 1
                    Dim text As String = ""
                    If captions(i) IsNot Nothing Then text = CStr(captions(i))
                    ' Example: captions "√ Orders" and "Invoices√ " become "Orders" and
                    ' "Invoices", joined as "Orders|Invoices". Captions that are empty after
                    ' removal are skipped, so no "||" appears.
                    If mark <> "" Then text = text.Replace(mark, "")
                    text = text.Trim()
                    If text <> "" Then
                        If sb.Length > 0 Then sb.Append("|")
                        sb.Append(text)
                    End If
                Next
                Return sb.ToString()
            Catch ex As Exception
                ' Any exception, including one from CtrlOp, gives an empty string, the same as no
                ' matches.
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 把数据写入 ListBox 的 List（单列），返回行数；失败返回 -1。
        ''' </summary>
        Public Function SetListBoxList(lb As Object, Optional data As Object = Nothing) As Integer Implements IFormControlCache.SetListBoxList
            Try
                If lb Is Nothing Then Return -1
                Dim rows As New List(Of Object)()
                ' CollectListRows returns False only for arrays of rank three or more, and that is
                ' reported as -1 rather than as partial data.
                If Not CollectListRows(data, rows) Then Return -1
                If rows.Count = 0 Then
                    Try
                        ' An error from Clear is ignored and 0 is still returned, so empty input
                        ' reports zero rows.
                        lb.Clear()
                    Catch
                    End Try
                    Return 0
                End If
                ' A zero-based rows-by-one array is assigned to List in one step; for three rows
                ' arr spans (0..2, 0). Nothing and DBNull entries become empty strings.
                Dim arr(rows.Count - 1, 0) As Object
                For i As Integer = 0 To rows.Count - 1
                    If rows(i) Is Nothing OrElse rows(i) Is DBNull.Value Then
                        arr(i, 0) = ""
                    Else
                        arr(i, 0) = rows(i)
                    End If
                Next
                ' Late-bound assignment; if the object has no settable List, the exception is
                ' caught and -1 returned.
                lb.List = arr
                Return rows.Count
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>
        ''' 把各种数据源展开为行列表；不支持的数组维数返回 False。
        ''' </summary>
        Private Function CollectListRows(data As Object, rows As List(Of Object)) As Boolean
            ' Nothing and DBNull add no rows but count as success, which leads SetListBoxList to
            ' clear the box.
            If data Is Nothing OrElse data Is DBNull.Value Then Return True

            ' Strings are handled before the IEnumerable check, which would otherwise enumerate
            ' them one character at a time.
            If TypeOf data Is String Then
                Dim text As String = CStr(data)
                If text = "" Then Return True
                ' Full-width bars are normalized first. A bar anywhere makes it the only
                ' separator: "a |b||c" gives "a ", "b" and "c", with empty parts dropped but
                ' spaces kept.
                text = text.Replace("｜", "|")
                Dim parts As String()
                If text.Contains("|") Then
                    parts = text.Split("|"c)
                    For Each part As String In parts
                        If part <> "" Then rows.Add(part)
                    Next
                Else
                    ' Without a bar, commas (full-width ones normalized) separate the parts and
                    ' each part is trimmed: "a, b ,,c" gives "a", "b" and "c".
                    text = text.Replace("，", ",")
                    parts = text.Split(","c)
                    For Each part As String In parts
                        Dim trimmed As String = part.Trim()
                        If trimmed <> "" Then rows.Add(trimmed)
                    Next
                End If
                Return True
            End If

            If TypeOf data Is Array Then
                Dim arr As Array = DirectCast(data, Array)
                If arr.Rank = 1 Then
                    ' Bounds are read from the array, so one-based arrays such as worksheet range
                    ' values are covered. Nothing elements are kept as rows.
                    Dim lo As Integer = arr.GetLowerBound(0)
                    Dim hi As Integer = arr.GetUpperBound(0)
                    For i As Integer = lo To hi
                        rows.Add(arr.GetValue(i))
                    Next
                    Return True
                ElseIf arr.Rank = 2 Then
                    Dim rowLo As Integer = arr.GetLowerBound(0)
                    Dim rowHi As Integer = arr.GetUpperBound(0)
                    Dim colLo As Integer = arr.GetLowerBound(1)
                    Dim colHi As Integer = arr.GetUpperBound(1)
                    ' A single column is read down and a single row across; a 1x1 array takes the
                    ' first branch and gives one row. Wider blocks keep only the first column, so
                    ' a 3x2 block gives three rows from column colLo.
                    If colHi = colLo Then
                        For i As Integer = rowLo To rowHi
                            rows.Add(arr.GetValue(i, colLo))
                        Next
                    ElseIf rowHi = rowLo Then
                        For j As Integer = colLo To colHi
                            rows.Add(arr.GetValue(rowLo, j))
                        Next
                    Else
                        For i As Integer = rowLo To rowHi
                            rows.Add(arr.GetValue(i, colLo))
                        Next
                    End If
                    Return True
                Else
                    ' Ranks of three and above are rejected.
                    Return False
                End If
            End If

            Dim lst As ListCOM.ListCOM = TryCast(data, ListCOM.ListCOM)
            If lst IsNot Nothing Then
                ' ListCOM is indexed from zero here, and every item is added in order.
                For i As Integer = 0 To lst.Count - 1
                    rows.Add(lst(i))
                Next
                Return True
            End If

            Dim dic As DictionaryCOM.DictionaryCOM = TryCast(data, DictionaryCOM.DictionaryCOM)
            If dic IsNot Nothing Then
                ' Dictionary values, not keys, become the rows, and the items result is flattened
                ' through the same rules.
                Dim items As Object = dic.Items(False)
                Return CollectListRows(items, rows)
            End If

            Dim tn As String = ""
            Try
                ' A TypeName failure leaves tn empty, which sends the object to the single-row
                ' branch unless it is enumerable.
                tn = TypeName(data)
            Catch
            End Try

            ' A worksheet Range or a Scripting.Dictionary enumerates its cells or keys, so both are
            ' read below through Value and Items instead.
            If TypeOf data Is IEnumerable AndAlso tn <> "Range" AndAlso tn <> "Dictionary" Then
                For Each item As Object In DirectCast(data, IEnumerable)
                    rows.Add(item)
                Next
                Return True
            End If

            If tn = "Range" Then
                Try
                    ' A multi-cell Range yields a 2D array from Value, while a single cell yields
                    ' a scalar that becomes one row. Errors add nothing but still report success.
                    Return CollectListRows(data.Value, rows)
                Catch
                    Return True
                End Try
            ElseIf tn = "Dictionary" Then
                Try
                    ' Dictionary items are flattened through the same rules as arrays; an error
                    ' adds nothing but still reports success.
                    Return CollectListRows(data.Items, rows)
                Catch
                    Return True
                End Try
            ElseIf tn = "Collection" Then
                Try
                    Dim cnt As Integer = CInt(data.Count)
                    ' Collection items are read one-based. An error keeps the rows read so far and
                    ' still returns True.
                    For i As Integer = 1 To cnt
                        rows.Add(data.Item(i))
                    Next
                Catch
                End Try
                Return True
            Else
                ' Any other value, such as a number or a date, becomes one row as it is.
                rows.Add(data)
                Return True
            End If
        End Function

        ''' <summary>
        ''' 在窗体内按容器路径扫描：先从容器缓存解析，失败时动态查找容器。
        ''' </summary>
        Private Function ScanFormPath(formObj As Object, container_ As String, recursive As Boolean,
            type_ As String, caption_ As String, value_ As String,
            tag_ As String, name_ As String, show_ As String,
            matchMode As Integer, returnFirst As Boolean) As ListCOM.ListCOM
            ' An empty path searches the whole form.
            If String.IsNullOrEmpty(container_) Then
                Return FindFromContainerEx(formObj, recursive, type_, caption_, value_, tag_, name_, show_, matchMode, returnFirst)
            End If
            ' The cache is tried first, and dynamic lookup runs only when the cache resolves
            ' nothing. If neither finds a container, the result is empty instead of falling back
            ' to the whole form.
            Dim containers As List(Of Object) = TryResolveContainersFromCache(formObj, container_)
            If containers.Count = 0 Then containers = CollectMatchingContainers(formObj, container_)
            If containers.Count = 0 Then Return New ListCOM.ListCOM()
            Return ScanContainersAndMerge(containers, recursive, type_, caption_, value_, tag_, name_, show_, matchMode, returnFirst)
        End Function

        ''' <summary>
        ''' 在所有匹配的容器中扫描并合并到一个结果集
        ''' </summary>
        Private Function ScanContainersAndMerge(containers As List(Of Object), recursive As Boolean,
            type_ As String, caption_ As String, value_ As String,
            tag_ As String, name_ As String, show_ As String,
            matchMode As Integer, returnFirst As Boolean) As ListCOM.ListCOM
            Dim list As New ListCOM.ListCOM()
            ' Containers are scanned in list order and results appended without removing
            ' duplicates. Overlapping containers searched with recursive can report a control
            ' twice, since each scan keeps its own visited set.
            For Each ct In containers
                Dim found As ListCOM.ListCOM = FindFromContainerEx(ct, recursive, type_, caption_, value_, tag_, name_, show_, matchMode, returnFirst)
                If found IsNot Nothing Then
                    Dim fc = found.Count
                    For i = 1 To fc
                        ' found is zero-based, hence i - 1. With returnFirst, merging stops once
                        ' the list holds one control.
                        If returnFirst AndAlso list.Count > 0 Then Return list
                        list.Add(found.Item(i - 1))
                    Next
                End If
                If returnFirst AndAlso list.Count > 0 Then Return list
            Next
            Return list
        End Function

        ''' <summary>
        ''' 在指定容器内搜索匹配的控件（不含容器自身），基于栈遍历，
        ''' 不做缓存查询，不向上越过容器边界。
        ''' </summary>
        Private Function FindFromContainerEx(container As Object,
                Optional recursive As Boolean = False,
                Optional type_ As String = "",
                Optional caption_ As String = "",
                Optional value_ As String = "",
                Optional tag_ As String = "",
                Optional name_ As String = "",
                Optional show_ As String = "",
                Optional matchMode As Integer = 5,
                Optional returnFirst As Boolean = False) As ListCOM.ListCOM

            Dim result As New ListCOM.ListCOM()
            If container Is Nothing Then Return result

            ' needMatch is False only when all six filters are empty; in that case every reachable
            ' control is returned.
            Dim needMatch As Boolean = Not (String.IsNullOrEmpty(type_) AndAlso String.IsNullOrEmpty(caption_) AndAlso
                String.IsNullOrEmpty(value_) AndAlso String.IsNullOrEmpty(tag_) AndAlso String.IsNullOrEmpty(name_)) OrElse
                Not String.IsNullOrEmpty(show_)
            Try
                ' Visited ids keep a control reached through two collections from being added
                ' twice within one scan.
                Dim visited As New HashSet(Of Integer)()
                ' Despite its name this is a LIFO stack, so traversal is depth-first and the most
                ' recently pushed collection is read first. Result order follows that.
                Dim queue As New Stack(Of Object)()
                Dim ctrlType As String = GetTypeNameSafe(container)
                ' A MultiPage or TabStrip root has its page or tab collections pushed instead of
                ' its own Controls. Any other root uses Controls, and a root without it raises an
                ' exception that the outer Catch turns into an empty result.
                If ctrlType = "MultiPage" OrElse ctrlType = "TabStrip" Then
                    PushChildControls(container, ctrlType, queue)
                Else
                    Dim containerChildren = container.Controls
                    If containerChildren IsNot Nothing AndAlso CIntSafe(containerChildren.Count) > 0 Then queue.Push(containerChildren)
                End If
                Do While queue.Count > 0
                    Dim childColl = TryCast(queue.Pop(), System.Collections.IEnumerable)
                    If childColl Is Nothing Then Continue Do
                    For Each child In childColl
                        If child Is Nothing Then Continue For
                        Dim ctrlUid = GetControlUniqueId(child)
                        ' Controls whose id comes back 0 are skipped entirely, neither matched nor
                        ' descended into.
                        If ctrlUid = 0 Then Continue For
                        If Not visited.Add(ctrlUid) Then Continue For
                        Dim ctrlType2 = GetTypeNameSafe(child)
                        ' Name is read unguarded. An exception here, or anywhere outside the inner
                        ' Try blocks, ends the whole scan and returns the matches found so far.
                        Dim ctrlName = CStrSafe(child.Name)
                        Dim ctrlCaption As String = ""
                        ' Caption and Tag are read in their own Try blocks, so controls lacking
                        ' them compare as empty strings.
                        Try : ctrlCaption = CStrSafe(child.Caption) : Catch : End Try
                        Dim ctrlTag As String = ""
                        Try : ctrlTag = CStrSafe(child.Tag) : Catch : End Try
                        Dim ctrlValue As String = GetControlValue(child, ctrlType2)
                        ' Children are pushed before the filters, so with recursive on a Frame or
                        ' page that fails them is still searched.
                        If recursive Then
                            PushChildControls(child, ctrlType2, queue)
                        End If
                        If needMatch Then
                            ' Type is matched with mode 0 while the other filters use matchMode,
                            ' and every filter given must pass. show_ passes if the caption, value
                            ' or tag matches it.
                            If type_ <> "" AndAlso Not MatchMultiPattern(ctrlType2, type_, 0) Then Continue For
                            If caption_ <> "" AndAlso Not MatchMultiPattern(ctrlCaption, caption_, matchMode) Then Continue For
                            If value_ <> "" AndAlso Not MatchMultiPattern(ctrlValue, value_, matchMode) Then Continue For
                            If tag_ <> "" AndAlso Not MatchMultiPattern(ctrlTag, tag_, matchMode) Then Continue For
                            If name_ <> "" AndAlso Not MatchMultiPattern(ctrlName, name_, matchMode) Then Continue For
                            If show_ <> "" AndAlso Not MatchMultiPattern(ctrlCaption, show_, matchMode) AndAlso Not MatchMultiPattern(ctrlValue, show_, matchMode) AndAlso Not MatchMultiPattern(ctrlTag, show_, matchMode) Then Continue For
                        End If
                        result.Add(child)
                        ' With returnFirst the first match returns at once, leaving the rest
                        ' unscanned.
                        If returnFirst Then Return result
                    Next
                Loop
            Catch ex As Exception
            End Try
            Return result
        End Function

    End Class

End Namespace
