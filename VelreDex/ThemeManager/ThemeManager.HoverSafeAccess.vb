' Gives ThemeManager's hover code late-bound access to form controls, with most errors swallowed.
' The getters read properties through CallByName and fall back to an empty string, zero, Nothing
' or a caller default. HoverSafeSet writes properties and records each failure in
' _hoverDiagnostic. Higher-level helpers build on these: finding a control by name, expanding
' placeholder text in Tag, and matching a parent Frame's height and border to a control near its
' top. FreezeRedraw keeps a nesting count in _freezeCount and stops the cached form's window from
' redrawing only on the outermost call.
Imports Newtonsoft.Json
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Drawing

Imports VelreDex.CommandBarFunctions
Imports VelreDex.ControlPropertyManager
Imports VelreDex.FormControlCache

Namespace ThemeManager
Partial Public Class ThemeManager
    Implements IThemeManager

    ''' <summary>
    ''' Declared with Integer parameters, so wParam and lParam pass as 32-bit values.
    ''' </summary>
    ''' <summary>
    ''' Splits a list of control-type abbreviations and expands the short ones. "//", ";",
    ''' full-width ";" and "、" all count as commas. Blank entries are dropped. Entries of 6 or more
    ''' characters, and the full names label and frame, are kept as-is in lower case. For
    ''' example, "CH; la" gives "checkbox" and "label".
    ''' </summary>
    Private Function HoverParseControlAbbreviations(strInput As String) As List(Of String)
        ' An empty or null input gives an empty list rather than Nothing, so callers can loop over
        ' the result directly.
        Dim lstOut As New List(Of String)
        If String.IsNullOrEmpty(strInput) Then Return lstOut

        Try
            Dim strConfig As String = strInput.Replace("//", ",").Replace("；", ",").Replace(";", ",").Replace("、", ",")
            Dim arySplit As String() = strConfig.Split(","c)
            For Each itm As String In arySplit
                Dim ab As String = itm.Trim.ToLower()
                If ab = "" Then Continue For
                ' Both "label" and "frame" have 5 letters, so without this exemption "label" would
                ' reach the "la" branch and become "labelbel".
                If ab.Length < 6 AndAlso ab <> "label" AndAlso ab <> "frame" Then
                    ' The tests run in order and stop at the first hit, so each two-letter key
                    ' comes before the single letter it contains. "co" yields "commandbutton" only
                    ' because it is tested ahead of "c", and "la" is tested ahead of "l". Replace
                    ' swaps the key inside the entry, so "m" becomes "multipage".
                    If ab.Contains("ch") Then
                        ab = ab.Replace("ch", "checkbox")
                    ElseIf ab.Contains("co") Then
                        ab = ab.Replace("co", "commandbutton")
                    ElseIf ab.Contains("c") Then
                        ab = ab.Replace("c", "combobox")
                    ElseIf ab.Contains("f") Then
                        ab = ab.Replace("f", "frame")
                    ElseIf ab.Contains("la") Then
                        ab = ab.Replace("la", "label")
                    ElseIf ab.Contains("l") Then
                        ab = ab.Replace("l", "listbox")
                    ElseIf ab.Contains("m") Then
                        ab = ab.Replace("m", "multipage")
                    ElseIf ab.Contains("o") Then
                        ab = ab.Replace("o", "optionbutton")
                    ElseIf ab.Contains("t") Then
                        ab = ab.Replace("t", "textbox")
                    End If
                End If
                ' Entries that match no key, such as "x", are still added unchanged.
                lstOut.Add(ab)
            Next
        Catch
        End Try

        ' If an exception occurs partway through, the entries collected so far are returned.
        Return lstOut
    End Function
    ''' <summary>
    ''' Tries four ways in turn to find a control by name in a form's Controls object, each guarded
    ''' so that a failure just moves on. It reads the name as a property, then calls Item(name),
    ''' then reads the name with its first letter upper-cased. Last, it scans Item(0) to Count-1 and
    ''' compares Name without regard to case. Returns Nothing when none of these succeeds.
    ''' </summary>
    Private Function HoverTryGetFormControl(formControls As Object, name As String) As Object
        Dim ctrl As Object = Nothing
        Try
            ctrl = CallByName(formControls, name, CallType.Get)
        Catch
        End Try
        If ctrl Is Nothing Then
            Try
                ctrl = CallByName(formControls, "Item", CallType.Get, name)
            Catch
            End Try
        End If
        ' The length check keeps name(0) from failing on an empty name; for example, "textBox1" is
        ' retried as "TextBox1".
        If ctrl Is Nothing AndAlso name.Length > 0 Then
            Dim capitalized As String = Char.ToUpper(name(0)) & name.Substring(1)
            Try
                ctrl = CallByName(formControls, capitalized, CallType.Get)
            Catch
            End Try
        End If
        If ctrl Is Nothing Then
            Try
                Dim cnt As Integer = HoverSafeCount(formControls)
                ' With a Count of 0, or a failed Count read, the loop runs zero times and ctrl
                ' stays Nothing.
                For i As Integer = 0 To cnt - 1
                    Dim item As Object = HoverSafeItem(formControls, i)
                    If item IsNot Nothing AndAlso String.Equals(HoverSafeGetName(item), name, StringComparison.OrdinalIgnoreCase) Then
                        ctrl = item
                        Exit For
                    End If
                Next
            Catch
            End Try
        End If
        Return ctrl
    End Function
    ''' <summary>
    ''' Expands a bracketed placeholder in the control's Tag into a longer hint text and writes the
    ''' Tag back. Only the first placeholder found, in the order below, is expanded per call.
    ''' Because the marker is replaced, a second call on the same control finds nothing to do.
    ''' </summary>
    Private Sub HoverProcessTagKeywords(ctrl As Object)
        Try
            Dim strTag As String = HoverSafeGetStr(ctrl, "Tag")
            ' Curly opening and closing quotes are built from their code points and wrap quoted
            ' terms in the hint text; strQuote is a plain double quote.
            Dim strLeft As String = ChrW(&H201C)
            Dim strRight As String = ChrW(&H201D)
            Dim strQuote As String = """"
            If strTag.Contains("[筛选模式提示语]") Then
                Dim strVarTip As String = "筛选数据操作时的文本匹配模式，在所选模式尾部用半角逗号连接数字序号，实现多模式重复处理，与筛选参数框换行录入(或用\n分隔)的文本一一对应。" & strLeft & "正则匹配" & strRight & "模式，支持中文关键字编写；，" & strLeft & "函数表达式" & strRight & "模式用工作表函数写判断式，" & strLeft & "{0}" & strRight & " 表示引用被筛选项的完整字符串；，" & strLeft & "报关自动化助手" & strRight & "程序窗体的" & strLeft & "填制规范" & strRight & "分页可查看简易语法说明。"
                strTag = strTag.Replace("[筛选模式提示语]", strVarTip)
                HoverSafeSet(ctrl, "Tag", strTag)
            ElseIf strTag.Contains("[筛选参数提示语]") Then
                Dim strVarTip As String = "录入筛选参数，可换行录入(或用\n分隔)多组筛选参数，与" & strLeft & "筛选模式" & strRight & "框尾部用半角逗号连接的数字序号一一对应，实现多条件叠加处理。其中精确、模糊及首尾匹配模式也可录入多条件，用逗号分隔表示" & strQuote & "或" & strQuote & "关系，用分号分隔表示" & strQuote & "与" & strQuote & "关系。本组列表如果选择了多个字段，则用竖杠分隔多个筛选条件，与字段名称对应。双击清空"
                strTag = strTag.Replace("[筛选参数提示语]", strVarTip)
                HoverSafeSet(ctrl, "Tag", strTag)
            ElseIf strTag.Contains("[列表框提示语]") Then
                Dim strVarTip As String = "可使用列表框右键菜单及通用快捷键。快捷键为纯键盘操作，不需打开右键菜单；右键菜单功能中，需结合辅助键的鼠标点击，必须先按住辅助键再打开右键菜单，菜单打开后就可以松开辅助键了"
                strTag = strTag.Replace("[列表框提示语]", strVarTip)
                HoverSafeSet(ctrl, "Tag", strTag)
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Copies the border color of Frame175 onto Frame233 on the cached form. If either frame or the
    ''' property can't be read, the error is swallowed and nothing changes.
    ''' </summary>
    Private Sub HoverRestoreFrame233Border()
        Try
            Dim form As Object = _cache.GetForm()
            Dim f175 As Object = CallByName(form, "Frame175", CallType.Get)
            Dim f233 As Object = CallByName(form, "Frame233", CallType.Get)
            If f175 IsNot Nothing AndAlso f233 IsNot Nothing Then
                HoverSafeSet(f233, "BorderColor", CallByName(f175, "BorderColor", CallType.Get))
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' When a TextBox sits less than 4 units from the top of a Frame, the frame follows it and
    ''' takes the box's BorderColor. It also takes the box's Height, unless the box's Tag is empty
    ''' or carries the multi-column-list marker. A marker in the frame's own Tag opts the frame out
    ''' entirely.
    ''' </summary>
    Private Sub HoverSyncParentFrame(ctrl As Object)
        Try
            Dim parent As Object = HoverSafeGetProp(ctrl, "Parent")
            If parent Is Nothing Then Return
            Dim ctrlType As String = HoverSafeTypeName(ctrl)
            Dim ctrlTop As Single = HoverSafeGetFloat(ctrl, "Top")
            ' TypeName gives the late-bound class name, so the checks compare exactly against
            ' "Frame" and "TextBox", case included.
            If HoverSafeTypeName(parent) = "Frame" AndAlso ctrlType = "TextBox" AndAlso ctrlTop < 4.0F Then
                Dim strParentTag As String = HoverSafeGetStr(parent, "Tag")
                If strParentTag.Contains("非配套父框架") Then Return
                Dim strTag As String = HoverSafeGetStr(ctrl, "Tag")
                If Not strTag.Contains("多列列表") AndAlso strTag <> "" Then
                    HoverSafeSet(parent, "Height", HoverSafeGetFloat(ctrl, "Height"))
                End If
                HoverSafeSet(parent, "BorderColor", HoverSafeGetProp(ctrl, "BorderColor"))
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Variant of HoverSyncParentFrame that accepts any control type. Height is copied only when
    ''' the control's Tag has the multi-select combo marker. After the frame takes the control's
    ''' border color, the control's own border is set to its BackColor.
    ''' </summary>
    Private Sub HoverSyncParentFrameFlash(ctrl As Object)
        Try
            Dim parent As Object = HoverSafeGetProp(ctrl, "Parent")
            If parent Is Nothing Then Return
            Dim ctrlTop As Single = HoverSafeGetFloat(ctrl, "Top")
            If HoverSafeTypeName(parent) = "Frame" AndAlso ctrlTop < 4.0F Then
                Dim strParentTag As String = HoverSafeGetStr(parent, "Tag")
                If strParentTag.Contains("非配套父框架") Then Return
                Dim strTag As String = HoverSafeGetStr(ctrl, "Tag")
                If strTag.Contains("多选复合框") Then
                    HoverSafeSet(parent, "Height", HoverSafeGetFloat(ctrl, "Height"))
                End If
                ' The parent is set first, so it receives the control's border color from before
                ' the next line changes it; swapping the two lines would give the parent the
                ' BackColor instead.
                HoverSafeSet(parent, "BorderColor", HoverSafeGetProp(ctrl, "BorderColor"))
                HoverSafeSet(ctrl, "BorderColor", HoverSafeGetProp(ctrl, "BackColor"))
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' The HoverSafe getters share one pattern: Nothing or any failure yields a fixed fallback.
    ''' Because of this, a missing property can't be told apart from one that really holds "", 0,
    ''' 0.0 or Nothing.
    ''' </summary>
    Private Function HoverSafeTypeName(ctrl As Object) As String
        If ctrl Is Nothing Then Return ""
        Try
            Return TypeName(ctrl)
        Catch
            Return ""
        End Try
    End Function
    Private Function HoverSafeGetName(ctrl As Object) As String
        If ctrl Is Nothing Then Return ""
        Try
            Return CStr(CallByName(ctrl, "Name", CallType.Get))
        Catch
            Return ""
        End Try
    End Function
    Private Function HoverSafeGetStr(ctrl As Object, propName As String) As String
        If ctrl Is Nothing Then Return ""
        Try
            Return CStr(CallByName(ctrl, propName, CallType.Get))
        Catch
            Return ""
        End Try
    End Function
    Private Function HoverSafeGetInt(ctrl As Object, propName As String) As Integer
        If ctrl Is Nothing Then Return 0
        Try
            Return CInt(CallByName(ctrl, propName, CallType.Get))
        Catch
            Return 0
        End Try
    End Function
    Private Function HoverSafeGetFloat(ctrl As Object, propName As String) As Single
        If ctrl Is Nothing Then Return 0.0F
        Try
            Return CSng(CallByName(ctrl, propName, CallType.Get))
        Catch
            Return 0.0F
        End Try
    End Function
    ''' <summary>
    ''' The caller picks the fallback, since False can be a meaningful value for flags such as
    ''' Visible.
    ''' </summary>
    Private Function HoverSafeGetBool(ctrl As Object, propName As String, defaultValue As Boolean) As Boolean
        If ctrl Is Nothing Then Return defaultValue
        Try
            Return CBool(CallByName(ctrl, propName, CallType.Get))
        Catch
            Return defaultValue
        End Try
    End Function
    Private Function HoverSafeGetProp(ctrl As Object, propName As String) As Object
        If ctrl Is Nothing Then Return Nothing
        Try
            Return CallByName(ctrl, propName, CallType.Get)
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Common property names are assigned through late binding on ctrl directly; any other name
    ''' goes through CallByName with CallType.Set. A failure is not rethrown. Instead it overwrites
    ''' _hoverDiagnostic with the property name, the control's Name, the exception type and the
    ''' message, so only the latest failure is kept.
    ''' </summary>
    Private Sub HoverSafeSet(ctrl As Object, propName As String, value As Object)
        If ctrl Is Nothing Then Return
        Try
            Select Case propName
                Case "BackColor"
                    ctrl.BackColor = value
                Case "BorderColor"
                    ctrl.BorderColor = value
                Case "BorderStyle"
                    ctrl.BorderStyle = value
                Case "ForeColor"
                    ctrl.ForeColor = value
                Case "BackStyle"
                    ctrl.BackStyle = value
                Case "Caption"
                    ctrl.Caption = value
                Case "Tag"
                    ctrl.Tag = value
                Case "Top"
                    ctrl.Top = value
                Case "Left"
                    ctrl.Left = value
                Case "Width"
                    ctrl.Width = value
                Case "Height"
                    ctrl.Height = value
                Case "Visible"
                    ctrl.Visible = value
                Case "TextAlign"
                    ctrl.TextAlign = value
                Case "SpecialEffect"
                    ctrl.SpecialEffect = value
                Case "SelStart"
                    ctrl.SelStart = value
                Case "TopIndex"
                    ctrl.TopIndex = value
                Case "Value"
                    ctrl.Value = value
                Case Else
                    CallByName(ctrl, propName, CallType.Set, value)
            End Select
        Catch ex As Exception
            _hoverDiagnostic = $"设置{propName}失败({HoverSafeGetName(ctrl)}): {ex.GetType().Name}: {ex.Message}"
        End Try
    End Sub
    ''' <summary>
    ''' Sets Bold or Italic on the control's Font; any other propName does nothing, and errors are
    ''' swallowed.
    ''' </summary>
    Private Sub HoverSafeSetFontProp(ctrl As Object, propName As String, value As Boolean)
        If ctrl Is Nothing Then Return
        Try
            If propName = "Bold" Then
                ctrl.Font.Bold = value
            ElseIf propName = "Italic" Then
                ctrl.Font.Italic = value
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Reads the indexed List property with index as its argument; an out-of-range index gives "".
    ''' </summary>
    Private Function HoverSafeGetListItem(ctrl As Object, index As Integer) As String
        If ctrl Is Nothing Then Return ""
        Try
            Return CStr(CallByName(ctrl, "List", CallType.Get, index))
        Catch
            Return ""
        End Try
    End Function
    Private Function HoverSafeCount(obj As Object) As Integer
        If obj Is Nothing Then Return 0
        Try
            Return CInt(CallByName(obj, "Count", CallType.Get))
        Catch
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Passes index as the argument of Item; HoverTryGetFormControl calls it with 0 to Count-1.
    ''' </summary>
    Private Function HoverSafeItem(obj As Object, index As Integer) As Object
        If obj Is Nothing Then Return Nothing
        Try
            Return CallByName(obj, "Item", CallType.Get, index)
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Suspends painting of the cached form, with nesting. Only the outermost call sends
    ''' WM_SETREDRAW with wParam 0 and records the window handle and form; inner calls only raise
    ''' _freezeCount.
    ''' </summary>
    Private Sub FreezeRedraw()
        If _freezeCount = 0 Then
            Dim form As Object = _cache.GetForm()
            If form IsNot Nothing Then
                Dim h As IntPtr = IntPtr.Zero
                Try
                    ' Hwnd is read late-bound and converted with CInt; if it can't be read, h
                    ' stays zero.
                    h = New IntPtr(CInt(form.Hwnd))
                Catch
                End Try
                ' With no handle the count is left at 0, so nesting is not recorded and the next
                ' call tries again to freeze.
                If h <> IntPtr.Zero Then
                    SendMessage(h, WM_SETREDRAW, 0, 0)
                    _freezeHwnd = h
                    _freezeForm = form
                    _freezeCount = 1
                End If
            End If
        Else
            _freezeCount += 1
        End If
    End Sub
End Class
End Namespace
