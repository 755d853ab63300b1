' Lays out the sub-header frames of the cached form and keeps ordered lists of header and
' sub-header controls. ApplySubHeaderLayout reads each frame's Tag to find a bound control on the
' form. It turns that control into a drop-down list and takes the caption of its selected item. It
' marks the matching child control with a leading "·" and packs the visible children left to
' right. GetHeaderControls and GetSubHeaderControls cache their sorted control lists in
' _headerCtrlOrder and _subHeaderCtrlOrder, so the order is computed once and reused on later
' calls.
Namespace ThemeManager

Partial Public Class ThemeManager
    Implements IThemeManager

    ' 获取表头控件列表
    Private Function GetHeaderControls() As List(Of Object)
        ' The list is built only on the first call. Controls that are hidden at that moment are
        ' left out for good, and later changes to visibility are not seen. If _headerFrame is
        ' Nothing, an empty list is cached and returned from then on.
        If _headerCtrlOrder Is Nothing Then
            _headerCtrlOrder = New List(Of Object)
            
            If _headerFrame IsNot Nothing Then
                Try
                    For Each ctrl In _headerFrame.Controls
                        If ctrl Is Nothing Then Continue For
                        
                        Try
                            ' TypeName gives the runtime class name, so only controls whose type
                            ' name is exactly one of these three strings are kept.
                            Dim ctrlType As String = TypeName(ctrl)
                            
                            ' 只处理Label、TextBox、ComboBox
                            If ctrlType <> "Label" AndAlso ctrlType <> "TextBox" AndAlso ctrlType <> "ComboBox" Then
                                Continue For
                            End If
                            
                            ' 只添加Visible为True的控件，直接添加引用
                            Dim visible As Boolean = True
                            Try
                                ' Visibility is read late-bound, so a control without a readable
                                ' Visible property counts as visible.
                                Dim vis = CallByName(ctrl, "Visible", VbGet)
                                If vis IsNot Nothing Then visible = CBool(vis)
                            Catch
                            End Try
                            
                            If Not visible Then
                                ' 不排序隐藏的表头控件
                                Dim name As String = ""
                                Try
                                    name = CStr(ctrl.Name)
                                Catch
                                End Try
                                Continue For
                            End If

                            _headerCtrlOrder.Add(ctrl)
                        Catch
                        End Try
                    Next

                Catch ex As Exception
                End Try
                
                ' 按Top位置排序
                Try
                    ' Sorts by Top, ascending, so the list runs top to bottom. A control whose Top
                    ' cannot be read sorts as if its Top were 0.
                    _headerCtrlOrder.Sort(Function(a, b)
                        Dim topA As Single = 0
                        Dim topB As Single = 0
                        Try
                            topA = CSng(a.Top)
                        Catch
                        End Try
                        Try
                            topB = CSng(b.Top)
                        Catch
                        End Try

                        Return topA.CompareTo(topB)
                    End Function)

                Catch ex As Exception
                End Try
            End If
        End If
        Return _headerCtrlOrder
    End Function

    ' 判断是否为WPS
    Private Function IsWPS() As Boolean
        Try
            ' Any failure, either getting the application or inside the host check, makes this
            ' return False.
            Dim app = _eh.GetApplication("excel")
            If app Is Nothing Then Return False

            Dim host As String = ""
            Try
                host = Global.VelreDex.ExcelHelper.ExcelHelper.DetectAppHost(app, "")
            Catch
            End Try

            ' True only when DetectAppHost returns exactly "wps". An empty or failed detection
            ' gives False.
            Return host = "wps"
        Catch
            Return False
        End Try
    End Function

    ' 应用子表头布局
    Public Function ApplySubHeaderLayout() As Boolean Implements IThemeManager.ApplySubHeaderLayout
        ' EnsureReady runs before the frame list and form are read, so they are checked after
        ' setup.
        EnsureReady()

        ' With no sub-header frames or no form, nothing is laid out and False is returned.
        ' Otherwise True is returned even if single frames fail, because each frame's errors are
        ' swallowed by its own Try.
        If _subHeaderFrames Is Nothing OrElse _subHeaderFrames.Count = 0 Then Return False

        Try
            Dim form = _cache.GetForm()
            If form Is Nothing Then Return False

            For Each sf In _subHeaderFrames
                Try
                    ' 获取绑定控件名称
                    Dim boundName As String = ""
                    Try
                        ' A Tag that cannot be turned into a string, or an empty one, means the
                        ' frame has no bound control and is skipped.
                        boundName = CStr(sf.Tag)
                    Catch
                        Continue For
                    End Try

                    If String.IsNullOrEmpty(boundName) Then Continue For

                    ' 解析绑定控件的类型和值
                    Dim parts = boundName.Split("；"c)
                    If parts.Length = 0 Then Continue For
                    Dim contrlName As String = parts(0).Trim()
                    Dim bindingCtrl As Object = Nothing
                    Try
                        bindingCtrl = form.Controls(contrlName)
                    Catch
                        Continue For
                    End Try
                    If bindingCtrl Is Nothing Then Continue For

                    ' 设置绑定控件为Dropdown样式（只读模式）
                    Try
                        bindingCtrl.Style = 2 ' fmStyleDropDownList
                    Catch
                    End Try

                    ' 获取该Frame的所有子控件
                    Dim subHeaderCtrls As List(Of Object) = GetSubHeaderControls(sf)

                    ' 显示子表头Frame
                    Try
                        sf.Visible = True
                    Catch
                    End Try

                    ' 在layout前，获取当前选中的值
                    Dim selectedValue As String = ""
                    Try
                        ' The selected item's caption, with every "·" removed, is what the
                        ' children are matched against. If nothing is selected or it has no
                        ' caption, selectedValue stays empty.
                        Dim selectedItem = Nothing
                        Try
                            selectedItem = bindingCtrl.SelectedItem
                        Catch
                        End Try

                        If selectedItem IsNot Nothing Then
                            Dim itemCaption As String = ""
                            Try
                                itemCaption = CStr(selectedItem.Caption)
                            Catch
                            End Try

                            If Not String.IsNullOrEmpty(itemCaption) Then
                                selectedValue = itemCaption.Replace("·", "")

                            End If
                        End If

                    Catch
                    End Try
                    ' 找到对应的子控件并设置值，同时选中匹配的控件
                    For Each ctrl In sf.Controls
                        ' This loop goes over all children in the frame's own order, hidden ones
                        ' included, so the marking is reset even on children that are not laid
                        ' out.
                        If ctrl Is Nothing Then Continue For

                        Try
                            Dim ctrlType As String = TypeName(ctrl)

                            ' 只处理Label、TextBox、ComboBox
                            If ctrlType <> "Label" AndAlso ctrlType <> "TextBox" AndAlso ctrlType <> "ComboBox" Then
                                Continue For
                            End If

                            ' 获取控件值
                            Dim value As String = ""
                            Try
                                ' The text is read from Caption first. If that property read
                                ' fails, Value is tried, then Text. If all three fail, the value
                                ' stays empty.
                                value = CStr(CallByName(ctrl, "Caption", VbGet))
                            Catch
                                Try
                                    value = CStr(CallByName(ctrl, "Value", VbGet))
                                Catch
                                    Try
                                        value = CStr(CallByName(ctrl, "Text", VbGet))
                                    Catch
                                    End Try
                                End Try
                            End Try

                            ' 跳过“缩 放”子控件
                            Dim clearName As String = value.Replace("·", "")
                            If clearName = "缩 放" Then Continue For

                            ' 如果匹配，添加·字符并加粗
                            If clearName = selectedValue Then
                                Dim newValue As String = "·" & selectedValue
                                If ctrlType = "Label" Then
                                    Try
                                        ctrl.Caption = newValue
                                    Catch
                                    End Try
                                    Try
                                        ctrl.Font.Bold = True
                                    Catch
                                    End Try
                                ElseIf ctrlType = "TextBox" Then
                                    Try
                                        ctrl.Value = newValue
                                    Catch
                                    End Try
                                ElseIf ctrlType = "ComboBox" Then
                                    Try
                                        ctrl.Text = newValue
                                    Catch
                                    End Try
                                End If
                            Else
                                ' 不匹配的子控件
                                If ctrlType = "Label" Then
                                    Try
                                        ctrl.Caption = clearName
                                    Catch
                                    End Try
                                    Try
                                        ctrl.Font.Bold = False
                                    Catch
                                    End Try
                                ElseIf ctrlType = "TextBox" Then
                                    Try
                                        ctrl.Value = clearName
                                    Catch
                                    End Try
                                ElseIf ctrlType = "ComboBox" Then
                                    Try
                                        ctrl.Text = clearName
                                    Catch
                                    End Try
                                End If

                            End If

                        Catch
                        End Try
                    Next

                    ' 重新排列子控件
                    Dim leftPos As Single = 4.0F ' Frame左边框宽度
                    
                    ' Children are placed in their cached left-to-right order on one row at Top 2,
                    ' each starting where the last ended. For example, widths 30 and 40 give Left
                    ' 4 and 34, and leftPos ends at 74.
                    For Each subCtrl In subHeaderCtrls
                        Try
                            subCtrl.Top = 2 ' Frame上边框高度

                            subCtrl.Left = leftPos
                            ' The width is worked out after the text update above, so an added "·"
                            ' is part of the measured width. If a step in this Try fails, leftPos
                            ' is not advanced for that child.
                            Dim width As Single = CalcSubHeaderWidth(subCtrl)
                            subCtrl.Width = width
                            leftPos += width
                        Catch
                        End Try
                    Next
                Catch
                End Try
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' 获取子表头控件列表
    Private Function GetSubHeaderControls(fm As Object) As List(Of Object)
        ' The full, sorted child list is cached once per frame object. The Visible and "缩 放"
        ' filters below run on every call, so they follow the current state while the order does
        ' not.
        If Not _subHeaderCtrlOrder.ContainsKey(fm) Then
            Dim ctrls As New List(Of Object)
            If fm IsNot Nothing Then
                Try
                    For Each ctrl In fm.Controls
                        If ctrl Is Nothing Then Continue For

                        Try
                            Dim ctrlType As String = TypeName(ctrl)

                            ' 只处理Label、TextBox、ComboBox
                            If ctrlType <> "Label" AndAlso ctrlType <> "TextBox" AndAlso ctrlType <> "ComboBox" Then
                                Continue For
                            End If

                            ctrls.Add(ctrl)
                        Catch
                        End Try
                    Next

                Catch ex As Exception
                End Try

                ' 按Left位置排序
                Try
                    ' Sorts ascending by Left, with unreadable Left values taken as 0. Because
                    ' ApplySubHeaderLayout keeps this order when it repositions children, the
                    ' cached order stays consistent with the layout.
                    ctrls.Sort(Function(a, b)
                        Dim leftA As Single = 0
                        Dim leftB As Single = 0
                        Try
                            leftA = CSng(a.Left)
                        Catch
                        End Try
                        Try
                            leftB = CSng(b.Left)
                        Catch
                        End Try

                        Return leftA.CompareTo(leftB)
                    End Function)
                Catch ex As Exception
                End Try
            End If
            ' An empty list is stored when the frame is Nothing or its Controls cannot be
            ' enumerated. That frame then yields no children on later calls.
            _subHeaderCtrlOrder(fm) = ctrls
        End If
       
        ' 只添加Visible为True的控件
        Dim filteredCtrls As New List(Of Object)
        ' A new list is returned each call, so callers may change it without touching the cache.
        For Each ctrl In _subHeaderCtrlOrder(fm)
            Try
                Dim visible As Boolean = True
                Try
                    Dim vis = CallByName(ctrl, "Visible", VbGet)
                    If vis IsNot Nothing Then visible = CBool(vis)
                Catch
                End Try
                
                If visible Then
                    Dim value As String = ""
                    Try
                        ' Same Caption, then Value, then Text fallback as in ApplySubHeaderLayout,
                        ' so both places decide which child is the "缩 放" one the same way.
                        value = CStr(CallByName(ctrl, "Caption", VbGet))
                    Catch
                        Try
                            value = CStr(CallByName(ctrl, "Value", VbGet))
                        Catch
                            Try
                                value = CStr(CallByName(ctrl, "Text", VbGet))
                            Catch
                            End Try
                        End Try
                    End Try
                    
                    ' 跳过“缩 放”子控件
                    Dim clearName As String = value.Replace("·", "")
                    If clearName = "缩 放" Then Continue For
                    filteredCtrls.Add(ctrl)
                End If
            Catch
            End Try
        Next

        Return filteredCtrls
    End Function

End Class

End Namespace
