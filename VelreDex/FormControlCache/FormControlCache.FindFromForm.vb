' Finds controls on a user form and exports a cached snapshot of every control's properties.
' FindFromForm turns its argument into a form object, then either hands the whole form to
' FindFromContainer or first walks the nested containers with a stack. The walk collects the
' Frame, MultiPage, TabStrip and Page controls whose name and caption match, and concatenates
' FindFromContainer's results for each one. EnsureCache must run before the cached fields are
' read: it adopts a shared instance's index fields or builds them, then rechecks their health at
' most every two seconds. GetStats, Clear and BuildDicEle read or reset those same fields.
Namespace FormControlCache
Partial Public Class FormControlCache
    Implements IFormControlCache

    ''' <summary>
    ''' 从窗体中查找控件（通过构建全局缓存然后快速筛选）
    ''' </summary>
    ''' <param name="form">窗体对象或窗体名称</param>
    ''' <param name="containerName">容器名称（可选，如名Frame），用于筛选特定容器内的控件</param>
    ''' <param name="containerCaption">容器标题（可选，如标题Frame），用于筛选特定容器内的控件，支持通配符</param>
    ''' <param name="recursive">是否递归搜索容器内的控件，默认False</param>
    ''' <param name="typeName">控件类型名称，支持贪婪通配符，如"CheckBox|ComboBox"、"CheckBox#" "Text||"办事机构|AutoLabel"</param>
    ''' <param name="captionPattern">Caption匹配模式，支持贪婪通配符，如"密码#"</param>
    ''' <param name="valuePattern">Value匹配模式，支持贪婪通配符</param>
    ''' <param name="tagPattern">Tag匹配模式，支持贪婪通配符，如"Notice通知框"</param>
    ''' <param name="namePattern">Name匹配模式，多个用竖杠隔开，支持贪婪通配符</param>
    ''' <param name="matchMode">匹配模式: 4=等于, 5=包含, 6=开头匹配(可为空则全部匹配)</param>
    ''' <param name="returnFirst">是否返回第一个匹配项，默认False，可加速获取第一个控件</param>
    ''' <returns>ListCOM对象，包含匹配的控件</returns>
    Public Function FindFromForm(Optional form As Object = Nothing,
                                  Optional containerName As String = "",
                                  Optional containerCaption As String = "",
                                  Optional recursive As Boolean = False,
                                  Optional typeName As String = "",
                                  Optional captionPattern As String = "",
                                  Optional valuePattern As String = "",
                                  Optional tagPattern As String = "",
                                  Optional namePattern As String = "",
                                  Optional matchMode As Integer = 5,
                                  Optional returnFirst As Boolean = False) As ListCOM.ListCOM Implements IFormControlCache.FindFromForm

        Dim result As New ListCOM.ListCOM()

        Dim actualForm As Object = form
        ' A missing form or an empty string means the form is fetched by GetUserForm with an empty
        ' name. A non-empty string is passed as the form name, and any other object is used as the
        ' form itself. Any exception from the lookup returns the empty list.
        If form Is Nothing OrElse (TypeOf form Is String AndAlso String.IsNullOrEmpty(CStr(form))) Then
            Try
                actualForm = _eh.GetUserForm("", "GetUserForm", "", "excel")
            Catch ex As Exception
                Return result
            End Try
        ElseIf TypeOf form Is String Then
            Try
                actualForm = _eh.GetUserForm(CStr(form), "GetUserForm", "", "excel")
            Catch ex As Exception
                Return result
            End Try
        End If

        If actualForm Is Nothing Then Return result

        ' With neither container filter set, the container walk is skipped and the whole form is
        ' searched in one call.
        Dim hasContainerFilter As Boolean = Not String.IsNullOrEmpty(containerName) OrElse Not String.IsNullOrEmpty(containerCaption)
        If Not hasContainerFilter Then
            Return FindFromContainer(actualForm, recursive, typeName, captionPattern, valuePattern, tagPattern, namePattern, matchMode, returnFirst)
        End If

        ' The stack holds control collections still to be scanned. processedContainerIds stops a
        ' control reached through two collections from being tested or descended twice.
        Dim matchingContainers As New List(Of Object)
        Dim processedContainerIds As New HashSet(Of Integer)
        Dim pendingScan As New Stack(Of Object)

        Dim formControls = actualForm.Controls
        ' CIntSafe turns a missing or unconvertible Count into 0, so such collections are never
        ' pushed.
        If formControls IsNot Nothing AndAlso CIntSafe(formControls.Count) > 0 Then
            pendingScan.Push(formControls)
        End If

        Dim formTypeName As String = GetTypeNameSafe(actualForm)
        ' When the object passed is itself a MultiPage, its Pages collection is pushed too, so the
        ' Page objects become container candidates. For a TabStrip, only each tab's controls are
        ' pushed, so tabs themselves are never candidates.
        If formTypeName = "MultiPage" Then
            Dim pages = actualForm.Pages
            If pages IsNot Nothing Then
                pendingScan.Push(pages)
                For Each pg In pages
                    If pg IsNot Nothing Then
                        Dim pgCtrls = pg.Controls
                        If pgCtrls IsNot Nothing AndAlso CIntSafe(pgCtrls.Count) > 0 Then
                            pendingScan.Push(pgCtrls)
                        End If
                    End If
                Next
            End If
        ElseIf formTypeName = "TabStrip" Then
            Dim tabs = actualForm.Tabs
            If tabs IsNot Nothing Then
                For Each t In tabs
                    If t IsNot Nothing Then
                        Dim tCtrls = t.Controls
                        If tCtrls IsNot Nothing AndAlso CIntSafe(tCtrls.Count) > 0 Then
                            pendingScan.Push(tCtrls)
                        End If
                    End If
                Next
            End If
        End If

        ' Because a stack is used, the walk is depth-first and last-pushed collections come out
        ' first. This order fixes the order of matchingContainers, and so the result order and
        ' which item returnFirst yields.
        While pendingScan.Count > 0
            Dim collection = pendingScan.Pop()

            Dim enumerable As System.Collections.IEnumerable = TryCast(collection, System.Collections.IEnumerable)
            If enumerable Is Nothing Then
                Continue While
            End If

            For Each ctrl In enumerable
                If ctrl Is Nothing Then Continue For

                Dim ctrlUniqueId As Integer = GetControlUniqueId(ctrl)
                ' An id of 0 is skipped outright, and HashSet.Add returns False for an id already
                ' seen. A Page's controls are pushed once via the MultiPage branch and again when
                ' the Page itself is visited, and this check keeps them from being handled twice.
                If ctrlUniqueId = 0 OrElse Not processedContainerIds.Add(ctrlUniqueId) Then
                    Continue For
                End If

                Dim ctrlTypeName As String = GetTypeNameSafe(ctrl)

                ' Only these four types can match a container filter. The descent below runs for
                ' container types whether or not they matched, so a matching Frame inside a
                ' non-matching Frame is still found.
                If ctrlTypeName = "Frame" OrElse ctrlTypeName = "MultiPage" OrElse ctrlTypeName = "TabStrip" OrElse ctrlTypeName = "Page" Then
                    Dim nameMatch As Boolean = True
                    If Not String.IsNullOrEmpty(containerName) Then
                        Dim frameName As String = CStrSafe(ctrl.Name)
                        nameMatch = MatchMultiPattern(frameName, containerName, matchMode)
                    End If

                    Dim captionMatch As Boolean = True
                    If Not String.IsNullOrEmpty(containerCaption) Then
                        Dim actualCaption As String = ""
                        ' The Caption read is guarded. If it fails, an empty caption is tested
                        ' against the pattern instead of aborting the walk.
                        Try
                            actualCaption = CStrSafe(ctrl.Caption)
                        Catch
                        End Try
                        captionMatch = MatchMultiPattern(actualCaption, containerCaption, matchMode)
                    End If

                    ' An empty filter counts as matched, so a container needs to pass only the
                    ' filters that were given.
                    If nameMatch AndAlso captionMatch Then
                        matchingContainers.Add(ctrl)
                    End If
                End If

                If ctrlTypeName = "Frame" OrElse ctrlTypeName = "Page" Then
                    Dim frameControls = ctrl.Controls
                    If frameControls IsNot Nothing AndAlso CIntSafe(frameControls.Count) > 0 Then
                        pendingScan.Push(frameControls)
                    End If

                ElseIf ctrlTypeName = "MultiPage" Then
                    Dim pages = ctrl.Pages
                    If pages IsNot Nothing Then
                        pendingScan.Push(pages)
                        For Each pg In pages
                            If pg IsNot Nothing Then
                                Dim pgCtrls = pg.Controls
                                If pgCtrls IsNot Nothing AndAlso CIntSafe(pgCtrls.Count) > 0 Then
                                    pendingScan.Push(pgCtrls)
                                End If
                            End If
                        Next
                    End If

                ElseIf ctrlTypeName = "TabStrip" Then
                    Dim tabs = ctrl.Tabs
                    If tabs IsNot Nothing Then
                        For Each t In tabs
                            If t IsNot Nothing Then
                                Dim tCtrls = t.Controls
                                If tCtrls IsNot Nothing AndAlso CIntSafe(tCtrls.Count) > 0 Then
                                    pendingScan.Push(tCtrls)
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End While

        ' When no container matches the filters, the result is empty even if matching controls
        ' exist elsewhere on the form.
        If matchingContainers.Count = 0 Then
            Return result
        End If

        For Each containerObj In matchingContainers
            Dim containerResult As ListCOM.ListCOM = FindFromContainer(containerObj, recursive, typeName, captionPattern, valuePattern, tagPattern, namePattern, matchMode, returnFirst)
            If containerResult IsNot Nothing Then
                Dim cnt As Integer = containerResult.Count
                ' ListCOM is read zero-based here. For example, cnt = 3 reads items 0, 1 and 2.
                For i As Integer = 1 To cnt
                    Dim item = containerResult(i - 1)
                    ' With returnFirst, the first item is added and the next iteration or the
                    ' check after the loop returns. The result therefore holds at most one
                    ' control.
                    If returnFirst AndAlso result.Count > 0 Then
                        Return result
                    End If

                    result.Add(item)
                Next
                If returnFirst AndAlso result.Count > 0 Then
                    Return result
                End If
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' 确保缓存已构建（接入场景自动重建和共享缓存复用）
    ''' 单独接入 FormControlCache 时自动运行，按 ExcelHelper 确保缓存存在的模式。
    ''' </summary>
    ''' <returns>成功返回 True</returns>
    Private Function EnsureCache() As Boolean
        '=== 首次访问：尝试复用共享实例的缓存 ===
        If _flatList.Count = 0 Then
            ' Runs only while this instance's flat list is empty. Under the lock, it adopts every
            ' index field from a different shared instance that already has entries, and nothing
            ' is built.
            SyncLock _sharedLock
                '如果已有其他实例构建了缓存，直接复用它的索引结构
                If _sharedInstance IsNot Nothing AndAlso Not Object.ReferenceEquals(_sharedInstance, Me) AndAlso _sharedInstance._flatList.Count > 0 Then
                    _flatList = _sharedInstance._flatList
                    _ctrlIdIndex = _sharedInstance._ctrlIdIndex
                    _typeIndex = _sharedInstance._typeIndex
                    _captionIndex = _sharedInstance._captionIndex
                    _valueIndex = _sharedInstance._valueIndex
                    _tagIndex = _sharedInstance._tagIndex
                    _nameIndex = _sharedInstance._nameIndex
                    _processedControlIds = _sharedInstance._processedControlIds
                    _cachedForm = _sharedInstance._cachedForm
                    Return True
                End If
            End SyncLock
            '没有可复用的缓存，正常构建
            Return BuildCache(Nothing)
        End If

        '=== 健康检查：检测窗体控件数是否变化 ===
        If (DateTime.Now - _lastHealthCheck).TotalSeconds >= 2 Then
            _lastHealthCheck = DateTime.Now
            Me._cacheHealthCheckedCount += 1
            If Not IsCacheAlive() Then
                Me._cacheAutoRebuildCount += 1
                ' Resetting to MinValue makes the very next call run the check again right after
                ' the rebuild.
                _lastHealthCheck = DateTime.MinValue
                Return BuildCache(Nothing)
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' 获取缓存统计快照
    ''' </summary>
    ''' <returns>DictionaryCOM对象，包含缓存各项统计数据</returns>
    Public Function GetStats() As DictionaryCOM.DictionaryCOM Implements IFormControlCache.GetStats
        Dim result As New DictionaryCOM.DictionaryCOM()

        ' GetStats does not call EnsureCache, so it reports whatever the fields hold now,
        ' including all zeros before any build.
        result.Add("TotalCount", _flatList.Count, False)
        result.Add("TypeCount", _typeIndex.Count, False)
        result.Add("CaptionCount", _captionIndex.Count, False)
        result.Add("ValueCount", _valueIndex.Count, False)
        result.Add("TagCount", _tagIndex.Count, False)
        result.Add("NameCount", _nameIndex.Count, False)
        result.Add("ProcessedIDs", _processedControlIds.Count, False)

        Dim d As New ListCOM.ListCOM()
        ' Types are listed by descending control count, each as a dictionary with TypeName and
        ' Count.
        For Each kv As KeyValuePair(Of String, List(Of ControlInfo)) In _typeIndex.OrderByDescending(Function(x) x.Value.Count)
            Dim t As New DictionaryCOM.DictionaryCOM()
            t.Add("TypeName", kv.Key, False)
            t.Add("Count", kv.Value.Count, False)
            d.Add(t)
        Next
        result.Add("TypeDetails", d, False)

        Return result
    End Function

    ''' <summary>
    ''' 清理所有缓存数据，释放内存
    ''' </summary>
    Public Sub Clear() Implements IFormControlCache.Clear
        _flatList.Clear()
        _typeIndex.Clear()
        _captionIndex.Clear()
        _valueIndex.Clear()
        _tagIndex.Clear()
        _nameIndex.Clear()
        _processedControlIds.Clear()
        _ctrlIdIndex.Clear()
        _cachedForm = Nothing

        '=== 同步清理共享实例 ===
        SyncLock _sharedLock
            ' The shared slot is released only when this instance holds it, so clearing another
            ' instance leaves the shared cache in place.
            If Object.ReferenceEquals(_sharedInstance, Me) Then
                _sharedInstance = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Nothing, or a value that Convert.ToString rejects, becomes an empty string.
    ''' </summary>
    Private Function CStrSafe(value As Object) As String
        If value Is Nothing Then Return ""
        Try
            Return Convert.ToString(value)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Nothing, or a value that cannot be converted to Int32, becomes 0. Callers treat that the
    ''' same as an empty collection.
    ''' </summary>
    Private Function CIntSafe(value As Object) As Integer
        If value Is Nothing Then Return 0
        Try
            Return Convert.ToInt32(value)
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' 构建控件属性字典
    ''' </summary>
    ''' <param name="delimiter">分隔符</param>
    ''' <returns>DictionaryCOM对象，包含各控件的属性行、窗体对象和属性数组</returns>
    Public Function BuildDicEle(Optional delimiter As String = "|") As DictionaryCOM.DictionaryCOM Implements IFormControlCache.BuildDicEle

        '1.记录要求的结构

        Dim re As DictionaryCOM.DictionaryCOM = New DictionaryCOM.DictionaryCOM()

        '2.确保缓存已构建（接入场景自动重建）
        If Not EnsureCache() Then Return re

        '3.存储窗体对象
        Dim formObj As Object = _cachedForm
        '4.记录总控件数
        Dim listCount As Integer = _flatList.Count

        ' With no cached controls, only the uf and fm keys are returned, without any arrays.
        If listCount = 0 Then
            '5.若总控件数为0
            '6.记录键值uf=窗体对象
            re.Add("uf", formObj, False)
            '7.记录键值fm=窗体对象
            re.Add("fm", formObj, False)
            '8.结束本程序，返回结果
            Return re
        End If

        '定义标题数组
        Dim headers() As String = {"1名称", "2背景色", "3字体色", "4caption", "5value", "6left", "7top", "8width", "9height", "10字体名称", "11字体字号", "12字体加粗", "13tag", "14visible", "15显示值"}
        ' VB array bounds are inclusive, so dataArr has listCount + 1 rows: row 0 holds the
        ' headers and row N + 1 holds control N. For example, 10 controls give 11 rows by 15
        ' columns.
        Dim dataArr(listCount, 14) As Object
        Dim arr1(listCount - 1) As Object

        '构建 BuildDicEle_5 需要的结构: 行1=标题, 行2..n+1=控件数据
        Dim srcRows As Integer = Math.Min(listCount, 4) '最多取4个一维控件
        Dim arr5(srcRows, 14) As Object

        For c As Integer = 0 To 14
            dataArr(0, c) = headers(c)
            arr5(0, c) = headers(c)
        Next

        '9.对总控件数循环，循环变量：N
        For N As Integer = 0 To listCount - 1

            '10.存储控件对象
            Dim ctrlInfo As ControlInfo = _flatList(N)

            ' The fifteen fields follow the header order exactly, and the same row feeds the
            ' joined line, dataArr and arr5.
            Dim rowArr(14) As String
            rowArr(0) = ctrlInfo.Name
            rowArr(1) = CStr(ctrlInfo.BackColor)
            rowArr(2) = CStr(ctrlInfo.ForeColor)
            rowArr(3) = ctrlInfo.Caption
            rowArr(4) = ctrlInfo.Value
            rowArr(5) = CStr(ctrlInfo.Left)
            rowArr(6) = CStr(ctrlInfo.Top)
            rowArr(7) = CStr(ctrlInfo.Width)
            rowArr(8) = CStr(ctrlInfo.Height)
            rowArr(9) = ctrlInfo.FontName
            rowArr(10) = CStr(ctrlInfo.FontSize)
            rowArr(11) = CStr(ctrlInfo.FontBold)
            rowArr(12) = ctrlInfo.Tag
            rowArr(13) = CStr(ctrlInfo.Visible)
            rowArr(14) = ctrlInfo.DisplayValue

            ' 11. 记录键名为名称的键值
            Dim line As String = String.Join(delimiter, rowArr)

            ' Each control's joined line is stored under its own name, and arr1 keeps the lines in
            ' flat-list order.
            re.Add(ctrlInfo.Name, line, False)
            arr1(N) = line

            For c As Integer = 0 To 14
                dataArr(N + 1, c) = rowArr(c)
                ' Only rows for N = 0 to srcRows - 1 are copied into arr5, matching its size.
                If N < srcRows Then
                    arr5(N + 1, c) = rowArr(c)
                End If
            Next

            ' A control whose tag contains this marker is added under the key notice as the
            ' control object itself, not as its text line.
            If ctrlInfo.Tag.Contains("Notice通知框") Then
                ' 12. 记录键 notice = 控件对象
                re.Add("notice", ctrlInfo.ControlObject, False)
            End If
        Next

        '13.记录键值uf=窗体对象
        re.Add("uf", formObj, False)
        '14.记录键值fm=窗体对象
        re.Add("fm", formObj, False)
        ' arr holds the full header-plus-data table, arr1 the joined lines, and key 5 the
        ' truncated table.
        re.Add("arr", dataArr, False)
        re.Add("arr1", arr1, False)
        re.Add("5", arr5, False)

        '15.结束本程序，返回结果
        Return re
    End Function
End Class
End Namespace
