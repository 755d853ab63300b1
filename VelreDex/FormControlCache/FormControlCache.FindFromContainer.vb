' Answers control-lookup queries for a form in two ways. GetByContainer and FindFromCache read the
' flattened _flatList of ControlInfo records, which EnsureCache must make available first.
' FindFromContainer instead walks a live container through late-bound member access, which Option
' Strict Off allows. Cached queries link controls only through ParentName strings, and descendants
' are found breadth-first through a parent-name dictionary rebuilt on each call. Id sets keep any
' control from being added or expanded twice. Every query returns a ListCOM list, which is empty
' rather than Nothing when nothing qualifies.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Strings
Imports System.Runtime.InteropServices

Namespace FormControlCache

Partial Public Class FormControlCache
    Implements IFormControlCache

    ' 平坦化结果

    ' 缓存的窗体引用

    ''' <summary>获取构建缓存时绑定的窗体对象</summary>
    Public Function GetForm() As Object Implements IFormControlCache.GetForm
        ' Returns the stored reference directly, without calling EnsureCache first.
        Return _cachedForm
    End Function

    ''' <summary>
    ''' 获取所有属于指定容器的子控件（可选递归包含后代）
    ''' </summary>
    Public Function GetByContainer(containerName As String,
                                   Optional recursive As Boolean = False,
                                   Optional matchMode As Integer = 0) As ListCOM.ListCOM _
                                   Implements IFormControlCache.GetByContainer
        Dim result As New ListCOM.ListCOM()

        ' An empty container name or a failed cache build gives an empty list, so callers can
        ' iterate the result without a null check.
        If String.IsNullOrEmpty(containerName) OrElse Not EnsureCache() Then Return result

        ' 第一步：收集直接子控件（基于 ParentName 字段直接匹配）
        Dim directChildren As New List(Of ControlInfo)()
        For Each ctrl As ControlInfo In _flatList
            ' Only this first step uses the caller's matchMode; descendants found later are
            ' matched by exact, case-insensitive name through the dictionary.
            If MatchString(ctrl.ParentName, containerName, matchMode) Then
                directChildren.Add(ctrl)
            End If
        Next

        ' 非递归：直接返回
        If Not recursive Then
            ' Unlike the recursive path, this path does not de-duplicate by CtrlId, so each
            ' matching _flatList entry is returned as it stands.
            For Each ctrl As ControlInfo In directChildren
                result.Add(ctrl.ControlObject)
            Next
            Return result
        End If

        ' 第二步：递归模式下，用队列做 BFS

        ' 1. 构建父名 -> 子控件列表索引（忽略大小写）
        Dim parentNameMap As New Dictionary(Of String, List(Of ControlInfo))(StringComparer.OrdinalIgnoreCase)
        ' The index is rebuilt on every recursive call, at a cost of O(n). Controls with an empty
        ' ParentName are left out, so they can never be reached as anyone's child.
        For Each ctrl As ControlInfo In _flatList
            If Not String.IsNullOrEmpty(ctrl.ParentName) Then
                Dim children As List(Of ControlInfo) = Nothing
                If Not parentNameMap.TryGetValue(ctrl.ParentName, children) Then
                    children = New List(Of ControlInfo)()
                    parentNameMap(ctrl.ParentName) = children
                End If
                children.Add(ctrl)
            End If
        Next

        ' 2. 初始化队列、visited 集合和结果集
        Dim visited As New HashSet(Of Integer)()
        Dim queue As New Queue(Of ControlInfo)()

        ' 3. 将第一步找到的子控件入队
        For Each ctrl As ControlInfo In directChildren
            ' HashSet.Add returns False for an id already seen, so a control reached twice, or
            ' through names that loop back, is added and queued once. Direct children come first
            ' in _flatList order, then each deeper level.
            If visited.Add(ctrl.CtrlId) Then
                result.Add(ctrl.ControlObject)
                queue.Enqueue(ctrl)
            End If
        Next

        ' 4. BFS 展开
        While queue.Count > 0
            Dim current As ControlInfo = queue.Dequeue()

            ' 只展开有名称的控件（可作为 ParentName 被匹配）
            If current.Name = "" Then Continue While

            Dim children As List(Of ControlInfo) = Nothing
            ' Because the map uses OrdinalIgnoreCase, a control named "Frame1" expands the
            ' children whose ParentName is "frame1". Two controls that share a name expand the
            ' same list, and visited keeps their children from repeating.
            If Not parentNameMap.TryGetValue(current.Name, children) Then Continue While

            For Each child As ControlInfo In children
                If visited.Add(child.CtrlId) Then
                    result.Add(child.ControlObject)
                    queue.Enqueue(child)
                End If
            Next
        End While

        Return result
    End Function

    ''' <summary>
    ''' 从指定容器收集最新控件（实时查询，不依赖缓存）
    ''' </summary>
    Public Function FindFromContainer(container As Object,
                                      Optional recursive As Boolean = False,
                                      Optional typeName As String = "",
                                      Optional captionPattern As String = "",
                                      Optional valuePattern As String = "",
                                      Optional tagPattern As String = "",
                                      Optional namePattern As String = "",
                                      Optional matchMode As Integer = 5,
                                      Optional returnFirst As Boolean = False) As ListCOM.ListCOM _
                                     Implements IFormControlCache.FindFromContainer
        Dim result As New ListCOM.ListCOM()
        ' A Nothing container returns an empty list before any late-bound call is made.
        If container Is Nothing Then Return result

        ' Given the precedence, this is True when any one of the five patterns is non-empty. Each
        ' check below still tests its own pattern, so this flag only lets the whole block be
        ' skipped.
        Dim hasFilter As Boolean = Not (String.IsNullOrEmpty(typeName) AndAlso String.IsNullOrEmpty(captionPattern) AndAlso String.IsNullOrEmpty(valuePattern) AndAlso String.IsNullOrEmpty(tagPattern)) OrElse Not String.IsNullOrEmpty(namePattern)

        ' Any exception during the walk is caught here, and the controls already added are
        ' returned as they are.
        Try
            ' 迭代栈式遍历（避免重复递归函数调用开销）
            Dim visited As New HashSet(Of Integer)()
            ' The stack holds control collections, not controls, so the last collection pushed is
            ' scanned first. For a MultiPage, for example, the last page's controls come before
            ' the first page's.
            Dim stack As New Stack(Of Object)()
            ' MultiPage and TabStrip containers are seeded from the Controls of each page or tab
            ' rather than from a Controls member of their own.
            Dim containerTypeName As String = GetTypeNameSafe(container)

            ' 初始化包含控件的集合
            If containerTypeName = "MultiPage" Then
                Dim pages = container.Pages
                If pages IsNot Nothing Then
                    For Each p In pages
                        If p IsNot Nothing Then
                            Dim pCols = p.Controls
                            ' Collections that are Nothing or report a Count of zero or less are
                            ' never pushed.
                            If pCols IsNot Nothing AndAlso CIntSafe(pCols.Count) > 0 Then
                                stack.Push(pCols)
                            End If
                        End If
                    Next
                End If
            ElseIf containerTypeName = "TabStrip" Then
                Dim tabs = container.Tabs
                If tabs IsNot Nothing Then
                    For Each t In tabs
                        If t IsNot Nothing Then
                            Dim tCols = t.Controls
                            If tCols IsNot Nothing AndAlso CIntSafe(tCols.Count) > 0 Then
                                stack.Push(tCols)
                            End If
                        End If
                    Next
                End If
            Else
                Dim cols = container.Controls
                If cols IsNot Nothing AndAlso CIntSafe(cols.Count) > 0 Then
                    stack.Push(cols)
                End If
            End If

            While stack.Count > 0
                Dim collection As Object = stack.Pop()
                ' A collection that is not IEnumerable is skipped without error.
                Dim enumerable = TryCast(collection, System.Collections.IEnumerable)
                If enumerable Is Nothing Then Continue While

                For Each ctrl In enumerable
                    If ctrl Is Nothing Then Continue For

                    Dim ctrlId As Integer = GetControlUniqueId(ctrl)
                    ' An id of 0 is treated as unidentifiable, and such a control is neither
                    ' matched nor expanded. The visited set stops a control from being processed
                    ' twice when it is reachable through more than one collection.
                    If ctrlId = 0 OrElse Not visited.Add(ctrlId) Then Continue For

                    Dim ctrlTypeName As String = GetTypeNameSafe(ctrl)
                    ' Name is read without a local Try, so a failure here reaches the outer Catch
                    ' and ends the walk with the results gathered so far.
                    Dim ctrlName As String = CStrSafe(ctrl.Name)
                    Dim caption = ""
                    ' Caption and Tag reads are each guarded, so a control that lacks either
                    ' member gets an empty string for it.
                    Try : caption = CStrSafe(ctrl.Caption) : Catch : End Try
                    Dim tag = ""
                    Try : tag = CStrSafe(ctrl.Tag) : Catch : End Try
                    Dim value = GetControlValue(ctrl, ctrlTypeName)

                    ' 过滤
                    Dim matched As Boolean = True
                    If hasFilter Then
                        ' The filters combine with AND: any one that fails clears matched. Every
                        ' non-empty filter is still evaluated, because these lines do not
                        ' short-circuit one another.
                        If Not String.IsNullOrEmpty(typeName) AndAlso Not MatchMultiPattern(ctrlTypeName, typeName, matchMode) Then matched = False
                        If Not String.IsNullOrEmpty(captionPattern) AndAlso Not MatchMultiPattern(caption, captionPattern, matchMode) Then matched = False
                        If Not String.IsNullOrEmpty(valuePattern) AndAlso Not MatchMultiPattern(value, valuePattern, matchMode) Then matched = False
                        If Not String.IsNullOrEmpty(tagPattern) AndAlso Not MatchMultiPattern(tag, tagPattern, matchMode) Then matched = False
                        If Not String.IsNullOrEmpty(namePattern) AndAlso Not MatchMultiPattern(ctrlName, namePattern, matchMode) Then matched = False
                    End If

                    If matched Then
                        result.Add(ctrl)
                        ' With returnFirst, the list holds the first match in stack-traversal
                        ' order, and the rest of the walk is abandoned.
                        If returnFirst Then Return result
                    End If

                    ' Expansion does not depend on the match result, so a non-matching Frame still
                    ' has its children searched. Only Frame, Page, MultiPage and TabStrip are
                    ' expanded; children of any other type are not visited.
                    If recursive Then
                        If ctrlTypeName = "Frame" OrElse ctrlTypeName = "Page" Then
                            Dim ctrls = ctrl.Controls
                            If ctrls IsNot Nothing AndAlso CIntSafe(ctrls.Count) > 0 Then
                                stack.Push(ctrls)
                            End If
                        ElseIf ctrlTypeName = "MultiPage" Then
                            Dim pages = ctrl.Pages
                            If pages IsNot Nothing Then
                                For Each p In pages
                                    If p IsNot Nothing Then
                                        Dim pCols = p.Controls
                                        If pCols IsNot Nothing AndAlso CIntSafe(pCols.Count) > 0 Then
                                            stack.Push(pCols)
                                        End If
                                    End If
                                Next
                            End If
                        ElseIf ctrlTypeName = "TabStrip" Then
                            Dim tabs = ctrl.Tabs
                            If tabs IsNot Nothing Then
                                For Each t In tabs
                                    If t IsNot Nothing Then
                                        Dim tCols = t.Controls
                                        If tCols IsNot Nothing AndAlso CIntSafe(tCols.Count) > 0 Then
                                            stack.Push(tCols)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
            End While
        Catch ex As Exception
        End Try

        Return result
    End Function

    ''' <summary>
    ''' 从缓存中查找控件（过滤匹配，O(n) 遍历，无递归调用栈）
    ''' </summary>
    Public Function FindFromCache(Optional typeName As String = "",
                                   Optional captionPattern As String = "",
                                   Optional valuePattern As String = "",
                                   Optional tagPattern As String = "",
                                   Optional namePattern As String = "",
                                   Optional containerName As String = "",
                                   Optional matchMode As Integer = 5,
                                   Optional returnFirst As Boolean = False,
                                   Optional recursive As Boolean = False) As ListCOM.ListCOM Implements IFormControlCache.FindFromCache
        Dim result As New ListCOM.ListCOM()
        If Not EnsureCache() Then Return result

        ' Unlike FindFromContainer, a non-empty containerName counts as a filter here.
        Dim hasFilter As Boolean = Not (String.IsNullOrEmpty(typeName) AndAlso
                                         String.IsNullOrEmpty(captionPattern) AndAlso
                                         String.IsNullOrEmpty(valuePattern) AndAlso
                                         String.IsNullOrEmpty(tagPattern) AndAlso
                                         String.IsNullOrEmpty(namePattern)) OrElse
                                    Not String.IsNullOrEmpty(containerName)

        ' With no filter at all, every cached control is returned in _flatList order, or only the
        ' first one when returnFirst is set.
        If Not hasFilter Then
            ' 无任何过滤条件，返回全部
            For Each ctrl In _flatList
                result.Add(ctrl.ControlObject)
                If returnFirst Then Exit For
            Next
            Return result
        End If

        ' 有容器限定时，构建允许的 Id 集合
        Dim allowedIds As HashSet(Of Integer) = Nothing
        If Not String.IsNullOrEmpty(containerName) Then
            allowedIds = New HashSet(Of Integer)()

            ' 直接子控件集合
            Dim directChildren As New List(Of ControlInfo)()
            For Each ctrl As ControlInfo In _flatList
                ' The container name here, and typeName in the final loop, are matched with mode 0
                ' whatever matchMode is; only Caption, Value, Tag and Name use the caller's mode.
                If MatchMultiPattern(ctrl.ParentName, containerName, 0) Then
                    directChildren.Add(ctrl)
                    allowedIds.Add(ctrl.CtrlId)
                End If
            Next

            ' If nothing names this container as its parent, the result is empty, even in
            ' recursive mode.
            If allowedIds.Count = 0 Then Return result

            ' 递归模式下继续展开后代
            If recursive Then
                Dim parentNameMap As New Dictionary(Of String, List(Of ControlInfo))(StringComparer.OrdinalIgnoreCase)
                For Each ctrl As ControlInfo In _flatList
                    If Not String.IsNullOrEmpty(ctrl.ParentName) Then
                        Dim children As List(Of ControlInfo) = Nothing
                        If Not parentNameMap.TryGetValue(ctrl.ParentName, children) Then
                            children = New List(Of ControlInfo)()
                            parentNameMap(ctrl.ParentName) = children
                        End If
                        children.Add(ctrl)
                    End If
                Next

                ' No separate visited set is needed, because allowedIds already holds the direct
                ' children and returns False from Add for any id it has seen.
                Dim queue As New Queue(Of ControlInfo)()
                For Each ctrl As ControlInfo In directChildren
                    queue.Enqueue(ctrl)
                Next

                While queue.Count > 0
                    Dim current As ControlInfo = queue.Dequeue()
                    If current.Name = "" Then Continue While

                    Dim children As List(Of ControlInfo) = Nothing
                    If Not parentNameMap.TryGetValue(current.Name, children) Then Continue While

                    For Each child As ControlInfo In children
                        ' Each newly admitted descendant is queued once so that its own children
                        ' are admitted in turn.
                        If allowedIds.Add(child.CtrlId) Then
                            queue.Enqueue(child)
                        End If
                    Next
                End While
            End If
        End If

        ' 逐条过滤控件属性
        For Each ctrl As ControlInfo In _flatList
            ' 检查是否在容器范围内
            If allowedIds IsNot Nothing AndAlso Not allowedIds.Contains(ctrl.CtrlId) Then Continue For

            ' 检查类型匹配
            If Not String.IsNullOrEmpty(typeName) AndAlso Not MatchMultiPattern(ctrl.TypeName, typeName, 0) Then Continue For

            ' Caption
            If Not String.IsNullOrEmpty(captionPattern) AndAlso Not MatchMultiPattern(ctrl.Caption, captionPattern, matchMode) Then Continue For

            ' Value
            If Not String.IsNullOrEmpty(valuePattern) AndAlso Not MatchMultiPattern(ctrl.Value, valuePattern, matchMode) Then Continue For

            ' Tag
            If Not String.IsNullOrEmpty(tagPattern) AndAlso Not MatchMultiPattern(ctrl.Tag, tagPattern, matchMode) Then Continue For

            ' Name
            If Not String.IsNullOrEmpty(namePattern) AndAlso Not MatchMultiPattern(ctrl.Name, namePattern, matchMode) Then Continue For

            ' 匹配成功
            result.Add(ctrl.ControlObject)
            ' Results follow _flatList order, not breadth-first order, since allowedIds only
            ' decides membership. With returnFirst, the first cached control that passes every
            ' filter is the only result.
            If returnFirst Then Exit For
        Next

        Return result
    End Function

End Class

End Namespace
