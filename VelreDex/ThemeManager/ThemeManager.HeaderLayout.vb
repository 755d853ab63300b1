' Switches a multi-page control between tab, button and flat styles, and in flat mode places a
' frame of header buttons along the side that its tab orientation names. ApplyStyle reads the
' chosen style option and does one of two things: it sets the multi-page style with a darkened
' background and hides the frame, or it shows the frame and calls ApplyHeaderLayout.
' ApplyHeaderLayout reaches every control late-bound. It first marks the button whose caption
' matches the selected page with a leading "·", then arranges all buttons in a row or column. Row
' layouts size each button through CalcHeaderWidth, so marking must come before layout for the
' marker and bold text to count in the width.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports VelreDex.ThemeManager
Imports VelreDex.FormControlCache ' 添加窗体控件缓存命名空间

Namespace ThemeManager

Partial Public Class ThemeManager
    Implements IThemeManager

    ' 窗体控件缓存实例（与登录页面共享同一实例）

    ' 主页面控件缓存

    ' 系统色（原始背景色）

    ' 应用样式（标签/按钮/扁平）
    Public Function ApplyStyle() As Boolean Implements IThemeManager.ApplyStyle
        ' Called before the null check below, so whatever it prepares is in place when
        ' _mainMultiPage is tested.
        EnsureReady()

        ' 标签：标签模式，隐藏头部按钮
        ' 按钮：按钮模式，隐藏头部按钮
        ' 扁平：显示头部按钮并动态布局

        If _mainMultiPage Is Nothing Then Return False

        Try
            Dim style = GetChecked("风格")
            ' An empty or missing style choice falls back to the tab style instead of failing.
            If String.IsNullOrEmpty(style) Then style = "标签"

            ' Only three style names are recognised; any other value, or any exception while
            ' applying one, returns False.
            Select Case style
                Case "标签"
                    ' 切换为标签模式
                    _mainMultiPage.Style = 0

                    ' 切换为暗灰色
                    Try
                        ' Derived from the saved original background rather than the current one,
                        ' so repeated calls do not keep shifting the color.
                        _mainMultiPage.BackColor = AdjustColor(_systemBackColor, -6)
                    Catch
                    End Try

                    If _headerFrame IsNot Nothing Then
                        _headerFrame.Visible = False   ' 隐藏，不用头部按钮
                    End If

                Case "按钮"
                    ' 切换为按钮模式
                    _mainMultiPage.Style = 1

                    ' 切换为暗灰色
                    Try
                        _mainMultiPage.BackColor = AdjustColor(_systemBackColor, -6)
                    Catch
                    End Try

                    If _headerFrame IsNot Nothing Then
                        _headerFrame.Visible = False   ' 隐藏
                    End If

                Case "扁平"
                    ' 扁平模式：头部按钮显示，位置根据标签方向动态适配
                    If _headerFrame IsNot Nothing Then
                        _headerFrame.Visible = True   ' 显示
                        ' Flat mode leaves Style and BackColor as they were, and still returns
                        ' True when there is no header frame.
                        ApplyHeaderLayout()          ' 动态设置位置和大小
                    End If

                Case Else
                    Return False
            End Select

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' 头部模式：根据标签方向动态设置头部按钮的位置和大小，并修正标题
    Private Sub ApplyHeaderLayout()
        ' Does nothing unless both the frame and the multi-page exist; every later failure is
        ' swallowed, so a half-finished layout can remain.
        If _headerFrame Is Nothing OrElse _mainMultiPage Is Nothing Then Return

        Try
            ' The form is only read for the frame height in left orientation, but a missing form
            ' aborts the whole layout.
            Dim form As Object = _cache.GetForm()
            If form Is Nothing Then Return

            Dim mp As Object = _mainMultiPage

            ' 获取头部按钮
            Dim headerCtrls As List(Of Object) = GetHeaderControls()

            ' 确保头部按钮可见
            Try
                _headerFrame.Visible = True
            Catch
            End Try

            Dim hf As Object = _headerFrame

            ' 获取标签方向 (0=上, 1=下, 2=左, 3=右)
            Dim orientation As Integer = 0
            Try
                ' If the orientation cannot be read it stays 0 and the top layout is used.
                orientation = mp.TabOrientation
            Catch
            End Try

            ' With no header controls nothing is marked or moved, although the frame has already
            ' been made visible.
            If headerCtrls.Count = 0 Then Return

            ' 存储当前选中的标签名（用于标题匹配，去掉·）
            Dim currentTabName As String = ""
            Try
                Dim selItem As Object = Nothing
                Try
                    selItem = mp.SelectedItem
                Catch
                End Try
                If selItem IsNot Nothing Then
                    Dim rawCaption As String = ""
                    Try
                        rawCaption = CStr(selItem.Caption)
                    Catch
                    End Try
                    If Not String.IsNullOrEmpty(rawCaption) Then
                        ' Stripping the marker lets a page caption that carries "·" still match
                        ' the plain header captions.
                        currentTabName = rawCaption.Replace("·", "")
                    End If
                End If
            Catch
            End Try

            ' 遍历按钮，排除"缩 放"，选中的标签加上·标记
            For Each ctrl In headerCtrls
                Try
                    Dim ctrlType As String = TypeName(ctrl)
                    ' 获取按钮标题：Label 用 Caption，TextBox 用 Value
                    Dim rawCaption As String = ""
                    Try
                        ' Falls back from Caption to Value to Text; if none can be read,
                        ' rawCaption stays empty and only matches an empty tab name.
                        rawCaption = CStr(CallByName(ctrl, "Caption", CallType.Get))
                    Catch
                        ' 如果没有 Caption（如 TextBox），尝试用 Value
                        Try
                            rawCaption = CStr(CallByName(ctrl, "Value", CallType.Get))
                        Catch
                            Try
                                rawCaption = CStr(CallByName(ctrl, "Text", CallType.Get))
                            Catch
                            End Try
                        End Try
                    End Try

                    ' 去掉已有的·用于比较
                    Dim plainCaption As String = rawCaption.Replace("·", "")

                    ' The zoom button is excluded from marking only; the layout loops below still
                    ' position it.
                    If plainCaption = "缩 放" Then
                        ' 跳过"缩 放"按钮
                        Continue For
                    End If

                    ' 选中的标签加·标记
                    If plainCaption = currentTabName Then
                        ' The marker is added to the stripped name, so re-running never stacks
                        ' markers: "·A" is compared as "A" and written back as "·A".
                        Dim markedCaption As String = "·" & currentTabName
                        ' Only Label, TextBox and ComboBox captions are rewritten; other control
                        ' types keep their text.
                        If ctrlType = "Label" Then
                            Try
                                ctrl.Caption = markedCaption
                            Catch
                            End Try
                            Try
                                ' Only labels get bold for the selected page, and the branch below
                                ' clears bold on every other label.
                                ctrl.Font.Bold = True
                            Catch
                            End Try
                        ElseIf ctrlType = "TextBox" Then
                            Try
                                ctrl.Value = markedCaption
                            Catch
                            End Try
                        ElseIf ctrlType = "ComboBox" Then
                            Try
                                ctrl.Text = markedCaption
                            Catch
                            End Try
                        End If
                    Else
                        ' 非选中标签恢复原样（不加·）
                        If ctrlType = "Label" Then
                            Try
                                ctrl.Caption = plainCaption
                            Catch
                            End Try
                            Try
                                ctrl.Font.Bold = False
                            Catch
                            End Try
                        ElseIf ctrlType = "TextBox" Then
                            Try
                                ctrl.Value = plainCaption
                            Catch
                            End Try
                        ElseIf ctrlType = "ComboBox" Then
                            Try
                                ctrl.Text = plainCaption
                            Catch
                            End Try
                        End If
                    End If
                Catch
                End Try
            Next

            ' Orientation values outside 0 to 3 leave the frame and the buttons where they were.
            Select Case orientation
                Case 2
                    ' 左标签：头部在最左边一列
                    hf.Top = 0
                    hf.Left = 0
                    ' The frame is 58 wide and each button 56, leaving 2 units to spare.
                    hf.Width = 58
                    Try
                        hf.Height = CSng(form.Height)
                    Catch
                    End Try
                    mp.Left = -2

                    ' 纵向排列按钮，固定宽度
                    Dim yPos As Single = 6
                    ' Buttons stack from 6 with a gap of 5, so three buttons of height 16 get tops
                    ' 6, 27 and 48.
                    For Each ctrl In headerCtrls
                        ctrl.Top = yPos
                        ctrl.Left = 0
                        ctrl.Width = 56
                        yPos += CSng(ctrl.Height) + 5
                    Next

                Case 0
                    ' 上标签：头部在最上面一行，按内容自适应宽度
                    hf.Top = 0
                    hf.Left = 0
                    Try
                        hf.Width = CSng(mp.Width)
                    Catch
                    End Try
                    hf.Height = 22
                    mp.Top = 0

                    ' 横向排列按钮，宽度根据内容自适应
                    Dim xPos As Single = 6
                    ' Buttons sit edge to edge from 6 with no gap: widths 36 and 48 give lefts 6,
                    ' 42 and 90.
                    For Each ctrl In headerCtrls
                        ' Height is fixed at 16 in the top layout only; the bottom layout keeps
                        ' each button's own height.
                        ctrl.Height = 16
                        ctrl.Left = xPos
                        ctrl.Top = 4
                        ' Measured after the marking loop, so the "·" and bold text of the
                        ' selected button widen it.
                        Dim autoWidth As Single = CalcHeaderWidth(ctrl)
                        ctrl.Width = autoWidth
                        xPos = xPos + autoWidth
                    Next

                Case 1
                    ' 下标签：头部在下面一行（TOP=MultiPage.Height - 23），按内容自适应宽度
                    Try
                        ' The 22-high frame ends one unit above the multi-page bottom; a
                        ' multi-page height of 300 gives Top 277.
                        hf.Top = CSng(mp.Height) - 23
                    Catch
                    End Try
                    hf.Left = 0
                    Try
                        hf.Width = CSng(mp.Width)
                    Catch
                    End Try
                    hf.Height = 22
                    ' 横向排列按钮，宽度根据内容自适应
                    Dim xPos As Single = 6
                    For Each ctrl In headerCtrls
                        ctrl.Left = xPos
                        ctrl.Top = 2
                        Dim autoWidth As Single = CalcHeaderWidth(ctrl)
                        ctrl.Width = autoWidth
                        xPos = xPos + autoWidth
                    Next

                Case 3
                    ' 右标签：头部靠右，纵向排列
                    hf.Top = 0
                    Try
                        ' The frame's right edge sits 2 units inside the multi-page width; a width
                        ' of 400 gives Left 340.
                        hf.Left = CSng(mp.Width) - 58 - 2
                    Catch
                    End Try
                    hf.Width = 58
                    Try
                        hf.Height = CSng(mp.Height)
                    Catch
                    End Try
                    ' Same vertical stacking as the left layout, with tops starting at 6 and a gap
                    ' of 5.
                    Dim yPos As Single = 6
                    For Each ctrl In headerCtrls
                        ctrl.Top = yPos
                        ctrl.Left = 0
                        ctrl.Width = 56
                        yPos += CSng(ctrl.Height) + 5
                    Next
            End Select

        Catch ex As Exception
        End Try
    End Sub

    ' 根据按钮内容自动计算头部按钮宽度
    ' 规则：3字及以下=36, 4字=48, 5字及以上=56, 带·标记的略窄
    ' 如果实际文本宽度超过默认值，自动增大以防止文字被裁切
    Private Function CalcHeaderWidth(ctrl As Object) As Single
        ' Returned unchanged if anything throws before the length table runs, for example when the
        ' caption comes back as Nothing and Contains fails.
        Dim w As Single = 48 ' 默认4字宽度

        Try
            Dim caption As String = ""
            Try
                ' Uses the same Caption, Value, Text fallback order as the marking loop, so both
                ' read the same text.
                caption = CallByName(ctrl, "Caption", CallType.Get)
            Catch
                Try
                    caption = CallByName(ctrl, "Value", CallType.Get)
                Catch
                    Try
                        caption = CallByName(ctrl, "Text", CallType.Get)
                    Catch
                    End Try
                End Try
            End Try

            Dim hasCheckmark As Boolean = caption.Contains("·")
            ' Length counts the "·" marker, so "·设置" has length 3 and gets 36.
            Dim textLen As Integer = caption.Length

            ' 根据字数设置宽度
            If textLen < 4 Then
                w = 36   ' 1-3个字
            ElseIf textLen = 4 Then
                ' A marked caption gets 2 less than an unmarked one of the same length.
                w = If(hasCheckmark, 46, 48)   ' 4个字
            Else
                w = If(hasCheckmark, 54, 56)   ' 5个字及以上
            End If

            ' 尝试获取按钮的实际字体，根据实际文本宽度动态调整（防止裁切）
            Try
                ' Used whenever the control's font properties cannot be read.
                Dim fontName As String = "宋体"
                Dim fontSize As Single = 9
                Dim fontBold As Boolean = False

                Try
                    fontName = CallByName(ctrl.Font, "Name", CallType.Get)
                Catch
                End Try
                Try
                    fontSize = CallByName(ctrl.Font, "Size", CallType.Get)
                Catch
                End Try
                Try
                    fontBold = CallByName(ctrl.Font, "Bold", CallType.Get)
                Catch
                End Try

                ' Guards against a zero or negative size, which Font would reject.
                If fontSize <= 0 Then fontSize = 9

                ' 使用 GenericTypographic 格式测量文本像素宽度，转为磅
                ' GenericTypographic 不带 TextPadding，与按钮文本的 DrawText 渲染方式一致
                If Not String.IsNullOrEmpty(caption) Then
                    Using fnt As New System.Drawing.Font(fontName, fontSize, If(fontBold, System.Drawing.FontStyle.Bold, System.Drawing.FontStyle.Regular))
                        ' A handle of zero gives graphics for the screen, so DpiX is the screen's
                        ' horizontal resolution.
                        Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(System.IntPtr.Zero)
                            Dim measuredPx As Single = g.MeasureString(caption, fnt, Integer.MaxValue, System.Drawing.StringFormat.GenericTypographic).Width
                            ' Converts pixels to points. At 96 DPI, 40 px becomes 30 pt; adding 8,
                            ' plus 4 when marked or bold, gives 42. That replaces a table width of
                            ' 36 but not one of 48.
                            Dim measuredPt As Single = measuredPx * 72.0F / g.DpiX
                            ' 文本宽度 + 8pt边距（左右各4pt，足够防裁切）
                            Dim requiredW As Single = measuredPt + 8
                            ' 如果带标记或为粗体，额外加宽
                            If hasCheckmark OrElse fontBold Then
                                requiredW += 4
                            End If
                            ' Measurement can only widen the table width, never narrow it.
                            If requiredW > w Then
                                w = requiredW
                            End If
                        End Using
                    End Using
                End If
            Catch
            End Try

        Catch
        End Try

        Return w
    End Function


End Class

End Namespace
