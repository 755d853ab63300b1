' Flattens every control of an Excel UserForm, including those inside Frame, MultiPage and
' TabStrip containers, into _flatList and passes each entry to AddToIndices for lookup. BuildCache
' clears all state and resolves the form. It then walks the control collections with an explicit
' stack of (collection, parent ControlInfo) pairs, and ProcessContainerControls pushes each
' container's child collections onto that same stack. Controls are de-duplicated by an Integer id
' derived from their COM IUnknown pointer. Each property read is guarded on its own, so a failing
' property leaves a default instead of aborting the walk. A build that finds controls publishes
' the instance to the shared slot under a lock.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

Namespace FormControlCache

    ''' <summary>
    ''' 窗体/容器扁平化缓存 —— 将 UserForm 上的控件（含容器内部控件）扁平化为
    ''' List(Of ControlInfo)，构建 TypeName/Caption/Value/Tag/Name 索引。
    '''
    ''' 使用方式：
    '''   Dim cache As New FormControlCache()
    '''   cache.BuildCache(form)           ' 构建缓存（不传参则自动获取当前已打开的窗体）
    ''' </summary>
    ''' <remarks>
    ''' 容器安全原则：BuildCache 是全新构建（不叠加旧缓存），构建前自动清空。
    ''' ControlObject 为强引用，调用方不再使用控件时须执行 Clear 或置为 Nothing，
    ''' 否则可能导致容器(MultiPage/Frame/TabStrip)泄漏。
    ''' </remarks>
    <ComVisible(True)>
    <ClassInterface(ClassInterfaceType.None)>
    <Guid("B2C3D4E5-F6A7-8901-BCDE-F23456789012")>
    <ProgId("VelreDex.FormControlCache")>
    Partial Public Class FormControlCache
        Implements IFormControlCache

        Private _eh As New ExcelHelper.ExcelHelper()

        Private _flatList As List(Of ControlInfo) = New List(Of ControlInfo)()

        Private _ctrlIdIndex As Dictionary(Of Integer, ControlInfo) = New Dictionary(Of Integer, ControlInfo)()

        Private _lastHealthCheck As DateTime = DateTime.MinValue

        Private _cacheHealthCheckedCount As Integer = 0

        Private _cacheAutoRebuildCount As Integer = 0

        Private _lastHeadFailReason As String = ""

        ''' <summary>
        ''' Index keys are case-insensitive, so "textbox" and "TextBox" reach the same bucket; each
        ''' list-valued index holds every control sharing a key.
        ''' </summary>
        Private _typeIndex As New Dictionary(Of String, List(Of ControlInfo))(StringComparer.OrdinalIgnoreCase)

        Private _captionIndex As New Dictionary(Of String, List(Of ControlInfo))(StringComparer.OrdinalIgnoreCase)

        Private _valueIndex As New Dictionary(Of String, List(Of ControlInfo))(StringComparer.OrdinalIgnoreCase)

        Private _tagIndex As New Dictionary(Of String, List(Of ControlInfo))(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Maps a name to a single ControlInfo, unlike the list-valued indexes above.
        ''' </summary>
        Private _nameIndex As New Dictionary(Of String, ControlInfo)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Holds Integer ids from GetControlUniqueId widened to Long; a control reached through a
        ''' second collection is skipped, so it lands in _flatList once.
        ''' </summary>
        Private _processedControlIds As New HashSet(Of Long)()

        ''' <summary>
        ''' Set as soon as the form resolves and kept even when the build then returns False because
        ''' the form has no controls.
        ''' </summary>
        Private _cachedForm As Object

        Private _regexCache As New Dictionary(Of String, Regex)(StringComparer.OrdinalIgnoreCase)

        ' ==========================================================================
        '                     核心功能：构建缓存（flatten）
        ' ==========================================================================

        Private Shared _sharedInstance As FormControlCache = Nothing

        ''' <summary>
        ''' Guards writes to _sharedInstance, which each build that finds at least one control
        ''' replaces with its own instance.
        ''' </summary>
        Private Shared _sharedLock As New Object()

        ''' <summary>容器控件名前缀</summary>
        Private Shared ReadOnly HeadContainerPrefixes As String() = {
            "frame", "multipage", "page", "tab", "tabstrip", "form"
        }

        Public Function BuildCache(Optional form As Object = Nothing) As Boolean Implements IFormControlCache.BuildCache
            ' 先清空旧缓存（容器安全：避免旧控件残留）
            _flatList.Clear()
            ' Every index and the id set are reset with the list, so a rebuild never mixes entries
            ' from a previous form; without clearing _processedControlIds, re-walking the same
            ' form would skip every control.
            _typeIndex.Clear()
            _captionIndex.Clear()
            _valueIndex.Clear()
            _tagIndex.Clear()
            _nameIndex.Clear()
            _processedControlIds.Clear()
            _ctrlIdIndex.Clear()
            _cachedForm = Nothing

            '——获取窗体（使用局部变量，取得强引用）——
            Dim target As Object = form
            ' Nothing or an empty string means "look up the current form", a non-empty string is
            ' passed on as the form name, and any other object is taken as the form itself.
            If form Is Nothing OrElse (TypeOf form Is String AndAlso String.IsNullOrEmpty(CStr(form))) Then
                Try
                    target = _eh.GetUserForm("", "GetUserForm", "", "excel")
                Catch ex As Exception
                    ' A lookup failure is reported as False rather than propagated, leaving the
                    ' cache empty.
                    Return False
                End Try
            ElseIf TypeOf form Is String Then
                Try
                    target = _eh.GetUserForm(CStr(form), "GetUserForm", "", "excel")
                Catch ex As Exception
                    Return False
                End Try
            End If

            If target Is Nothing Then Return False

            ' 保存强引用
            _cachedForm = target

            ' Late-bound and outside any Try, so a target with no Controls member throws to the
            ' caller.
            Dim cc As Object = target.Controls
            If cc Is Nothing Then Return False
            Dim total As Integer = CIntSafe(cc.Count)
            ' An empty form returns False, but _cachedForm stays set.
            If total = 0 Then Return False

            '——DFS 遍历（栈）——
            Dim stack As New Stack(Of Tuple(Of Object, ControlInfo))()
            ' The root entry has no parent info, which tells the loop to read each top-level
            ' control's Parent instead. Because the stack is LIFO and containers push during the
            ' For Each, a whole collection is flattened before any child collection. For example,
            ' form controls Frame1 then MultiPage1 with pages P1 and P2 yield Frame1, MultiPage1,
            ' then P2's controls, P1's controls and finally Frame1's controls.
            stack.Push(Tuple.Create(cc, CType(Nothing, ControlInfo)))
            While stack.Count > 0
                Dim tup = stack.Pop()
                Dim curCollection As Object = tup.Item1
                Dim curParent As ControlInfo = tup.Item2

                ' A collection that is not IEnumerable is skipped silently rather than treated as
                ' an error.
                Dim enumerable = TryCast(curCollection, System.Collections.IEnumerable)
                If enumerable Is Nothing Then Continue While

                For Each oItem As Object In enumerable
                    If oItem Is Nothing Then Continue For

                    Dim ctrlId As Integer = GetControlUniqueId(oItem)
                    ' Id 0 marks a control whose IUnknown could not be obtained; such controls are
                    ' left out of the cache entirely.
                    If ctrlId = 0 Then Continue For
                    ' The first enumeration wins: a control seen earlier keeps the parent recorded
                    ' on that first visit.
                    If _processedControlIds.Contains(CLng(ctrlId)) Then Continue For
                    _processedControlIds.Add(CLng(ctrlId))

                    Dim ctrlTypeName As String = GetTypeNameSafe(oItem)

                    Dim caption As String = ""
                    ' Each property read sits in its own Try because control types expose
                    ' different members. A missing member leaves the declared default: a control
                    ' without Caption keeps "", and one without Visible counts as visible.
                    Try : caption = CStrSafe(oItem.Caption) : Catch : End Try
                    Dim tag As String = ""
                    Try : tag = CStrSafe(oItem.Tag) : Catch : End Try
                    Dim value As String = GetControlValue(oItem, ctrlTypeName)

                    Dim bgColor As Long = 0
                    Try : bgColor = CLng(oItem.BackColor) : Catch : End Try
                    Dim fgColor As Long = 0
                    Try : fgColor = CLng(oItem.ForeColor) : Catch : End Try
                    Dim left As Single = 0.0F
                    Try : left = CSng(oItem.Left) : Catch : End Try
                    Dim top As Single = 0.0F
                    Try : top = CSng(oItem.Top) : Catch : End Try
                    Dim width As Single = 0.0F
                    Try : width = CSng(oItem.Width) : Catch : End Try
                    Dim height As Single = 0.0F
                    Try : height = CSng(oItem.Height) : Catch : End Try

                    Dim fontName As String = ""
                    Dim fontSize As Single = 0.0F
                    Dim fontBold As Boolean = False
                    ' The outer Try covers controls with no Font member; the inner ones let a
                    ' partly readable font still fill the fields it can.
                    Try
                        Dim font As Object = oItem.Font
                        If font IsNot Nothing Then
                            Try : fontName = CStrSafe(font.Name) : Catch : End Try
                            Try : fontSize = CSng(font.Size) : Catch : End Try
                            Try : fontBold = CBool(font.Bold) : Catch : End Try
                        End If
                    Catch : End Try
                    Dim visible As Boolean = True
                    Try : visible = CBool(oItem.Visible) : Catch : End Try

                    ' A non-empty caption takes precedence: a Label captioned "Total" shows
                    ' "Total", while a TextBox with no caption and value "12" shows "12".
                    Dim displayValue As String = If(caption <> "", caption, value)
                    Dim directParentName As String = ""
                    Dim directParentType As String = ""
                    Dim directParentId As Integer = 0
                    ' Children of a Frame, page or tab carry the info pushed with their
                    ' collection. For MultiPage and TabStrip children, that info names the page or
                    ' tab with type "Page" or "Tab", not the MultiPage or TabStrip itself.
                    If curParent IsNot Nothing Then
                        directParentName = curParent.Name
                        directParentType = curParent.TypeName
                        directParentId = curParent.CtrlId
                    Else
                        ' Top-level controls take parent data from their COM Parent property, so
                        ' ParentId here is computed the same way as CtrlId.
                        Try
                            Dim oParent As Object = oItem.Parent
                            If oParent IsNot Nothing Then
                                directParentName = CStrSafe(oParent.Name)
                                directParentType = GetTypeNameSafe(oParent)
                                directParentId = GetControlUniqueId(oParent)
                            End If
                        Catch : End Try
                    End If

                    ' Name is read without a guard, so a control whose Name access throws ends the
                    ' whole build with an exception.
                    Dim item As New ControlInfo() With {
                        .ControlObject = oItem,
                        .Name = CStrSafe(oItem.Name),
                        .TypeName = ctrlTypeName,
                        .Caption = caption,
                        .Tag = tag,
                        .Value = value,
                        .CtrlId = ctrlId,
                        .ParentName = directParentName,
                        .ParentType = directParentType,
                        .ParentId = directParentId,
                        .BackColor = bgColor,
                        .ForeColor = fgColor,
                        .Left = left,
                        .Top = top,
                        .Width = width,
                        .Height = height,
                        .FontName = fontName,
                        .FontSize = fontSize,
                        .FontBold = fontBold,
                        .Visible = visible,
                        .DisplayValue = displayValue
                    }
                    _flatList.Add(item)
                    ' Indexing happens as each item is added, so the indexes fill in the same
                    ' order as _flatList.
                    AddToIndices(item)
                    ' Runs after the item exists so that a Frame can pass its own ControlInfo as
                    ' the parent for its children.
                    ProcessContainerControls(oItem, ctrlTypeName, stack, item)
                Next
            End While

            ' An empty build leaves the previous shared instance in place.
            If _flatList.Count > 0 Then
                SyncLock _sharedLock
                    _sharedInstance = Me
                End SyncLock
            End If

            Return _flatList.Count > 0
        End Function

        ''' <summary>检查容器控件，将子控件压入 DFS 栈</summary>
        Private Sub ProcessContainerControls(ctrl As Object, typeName As String, stack As Stack(Of Tuple(Of Object, ControlInfo)), parentInfo As ControlInfo)
            ' Any exception is swallowed, including a For Each over Nothing when Pages or Tabs is
            ' not enumerable; collections pushed before the failure stay on the stack.
            Try
                ' Type names are compared as exact strings against the result of GetTypeNameSafe.
                If typeName = "MultiPage" Then
                    Dim oPages As Object = ctrl.Pages
                    If oPages IsNot Nothing Then
                        ' Each non-empty page collection gets its own ControlInfo that serves only
                        ' as a parent label and is never added to _flatList or the indexes.
                        For Each oPage As Object In TryCast(oPages, System.Collections.IEnumerable)
                            If oPage Is Nothing Then Continue For
                            Dim oPgCtrl As Object = oPage.Controls
                            If oPgCtrl IsNot Nothing Then
                                Dim pgc As Integer = CIntSafe(oPgCtrl.Count)
                                If pgc > 0 Then
                                    Dim pgName As String = CStrSafe(oPage.Name)
                                    ' Falls back to the caption when the page has no name, so the
                                    ' parent label is filled whenever either value is set.
                                    If String.IsNullOrEmpty(pgName) Then
                                        Try : pgName = CStrSafe(oPage.Caption) : Catch : End Try
                                    End If
                                    Dim pageInfo As New ControlInfo() With {
                                        .Name = pgName,
                                        .TypeName = "Page",
                                        .CtrlId = GetControlUniqueId(oPage)
                                    }
                                    stack.Push(Tuple.Create(oPgCtrl, pageInfo))
                                End If
                            End If
                        Next
                    End If
                ElseIf typeName = "TabStrip" Then
                    ' Mirrors the MultiPage branch using Tabs, labelling the children with type
                    ' "Tab".
                    Dim oTabs As Object = ctrl.Tabs
                    If oTabs IsNot Nothing Then
                        For Each oTab As Object In TryCast(oTabs, System.Collections.IEnumerable)
                            If oTab Is Nothing Then Continue For
                            Dim oTabCtrl As Object = oTab.Controls
                            If oTabCtrl IsNot Nothing Then
                                Dim tc As Integer = CIntSafe(oTabCtrl.Count)
                                If tc > 0 Then
                                    Dim tabName As String = CStrSafe(oTab.Name)
                                    If String.IsNullOrEmpty(tabName) Then
                                        Try : tabName = CStrSafe(oTab.Caption) : Catch : End Try
                                    End If
                                    Dim tabInfo As New ControlInfo() With {
                                        .Name = tabName,
                                        .TypeName = "Tab",
                                        .CtrlId = GetControlUniqueId(oTab)
                                    }
                                    stack.Push(Tuple.Create(oTabCtrl, tabInfo))
                                End If
                            End If
                        Next
                    End If
                ElseIf typeName = "Frame" OrElse typeName = "Page" Then
                    ' Frame and Page children reuse this control's own ControlInfo as parent,
                    ' unlike the MultiPage and TabStrip branches, which build one per page or tab.
                    Dim oInnerCtrl As Object = ctrl.Controls
                    If oInnerCtrl IsNot Nothing Then
                        Dim ic As Integer = CIntSafe(oInnerCtrl.Count)
                        ' Empty containers push nothing, so the loop never pops a collection with
                        ' no items.
                        If ic > 0 Then
                            stack.Push(Tuple.Create(oInnerCtrl, parentInfo))
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>获取控件的唯一 ID（基于 IUnknown 指针，零开销）</summary>
        Private Function GetControlUniqueId(ctrl As Object) As Integer
            ' Returns 0 for Nothing or when no IUnknown can be obtained, which BuildCache uses as
            ' its skip signal.
            If ctrl Is Nothing Then Return 0
            Dim pUnk As IntPtr = IntPtr.Zero
            Try
                ' GetIUnknownForObject adds a reference, so the Finally releases it on both the
                ' success and failure paths; only the pointer value is kept.
                pUnk = Marshal.GetIUnknownForObject(ctrl)
                ' A 64-bit pointer is folded into Integer (its two halves XORed).
                Return pUnk.ToInt64().GetHashCode()
            Catch ex As Exception
                Return 0
            Finally
                If pUnk <> IntPtr.Zero Then Marshal.Release(pUnk)
            End Try
        End Function

        Private Function GetTypeNameSafe(ctrl As Object) As String
            ' Returns "" only for Nothing, which BuildCache never passes because it skips Nothing
            ' items first.
            If ctrl Is Nothing Then Return ""
            ' 先用 TypeName()；失败则读取控件的 TypeName 属性，再失败用 GetType().Name 保底
            Try
                ' For late-bound COM controls TypeName gives the COM class name, which is what
                ' ProcessContainerControls compares against.
                Return TypeName(ctrl)
            Catch ex As Exception
                Try
                    Return CStrSafe(ctrl.TypeName)
                Catch
                    Return ctrl.GetType().Name
                End Try
            End Try
        End Function

    End Class

End Namespace
