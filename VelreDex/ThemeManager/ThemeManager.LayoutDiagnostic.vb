' Builds a plain-text report of the tab-header labels in the main multi-page header and in each
' sub multi-page header frame, next to the width each label would be sized to.
' HeaderLayoutDiagnostic walks the labels from GetHeaderControls and the frames in
' _subHeaderFrames, and passes each label to AppendDiagnosticLine. AppendDiagnosticLine reads the
' label's properties late-bound and asks CalcSubHeaderWidth or CalcHeaderWidth for a suggested
' width. Nearly every read has its own Try, so one missing property shows as "?" instead of ending
' the report. HoverSnap is a plain holder of label, parent and child-label style values.
Namespace ThemeManager
    Partial Public Class ThemeManager
        Implements IThemeManager

        ' ========== 子多页头部缓存（第二行） ==========
        ' Tag 含"自制子多页头部"的 Frame 框架列表

        ''' <summary>
        ''' 计算子多页标签的建议宽度（参考 CalcHeaderWidth，但字数不计 ·）
        ''' </summary>
        Private Function CalcSubHeaderWidth(ctrl As Object) As Single
            ' Returned as is if anything fails before the character-count rule below assigns a
            ' width.
            Dim minWidth As Single = 36.0F
            Try
                ' 获取标签文字
                Dim txt As String = ""
                ' Nested fallbacks: Caption is tried, then Value, then Text, and the first that
                ' reads wins; if all three fail, txt stays empty.
                Try : txt = CallByName(ctrl, "Caption", CallType.Get) : Catch
                Try : txt = CallByName(ctrl, "Value", CallType.Get) : Catch
                Try : txt = CallByName(ctrl, "Text", CallType.Get) : Catch : End Try : End Try : End Try

                ' The middle dot is left out of the character count, but its presence adds one
                ' effective character and picks a smaller base width.
                Dim cleanTxt As String = txt.Replace("·", "")
                Dim charCount As Integer = cleanTxt.Length
                Dim hasDot As Boolean = txt.Contains("·")

                ' Worked example: "ABC·D" gives 4 clean characters with a dot, so 5 effective,
                ' extra (5-3)*8=16 and width 42+16=58. "AB" is clamped to 4, giving 44+8=52.
                If charCount < 4 Then charCount = 4
                Dim effectiveChars As Integer = If(hasDot, charCount + 1, charCount)
                Dim extraWidth As Integer = (effectiveChars - 3) * 8
                If hasDot Then
                    minWidth = 42.0F + extraWidth
                Else
                    minWidth = 44.0F + extraWidth
                End If

                ' 获取字体信息测量文本宽度
                Try
                    Dim fontName As String = "宋体"
                    Dim fontSize As Single = 9.0F
                    Dim bold As Boolean = False
                    ' Each font property falls back to its default above when the control exposes
                    ' no such font member.
                    Try : fontName = CallByName(ctrl.Font, "Name", CallType.Get) : Catch : End Try
                    Try : fontSize = CSng(CallByName(ctrl.Font, "Size", CallType.Get)) : Catch : End Try
                    Try : bold = CBool(CallByName(ctrl.Font, "Bold", CallType.Get)) : Catch : End Try
                    ' A zero or negative size read from the control would make the Drawing.Font
                    ' constructor throw, so the default size is used instead.
                    If fontSize <= 0 Then fontSize = 9.0F

                    If Not String.IsNullOrEmpty(txt) Then
                        Using sf As New Drawing.Font(fontName, fontSize, If(bold, Drawing.FontStyle.Bold, Drawing.FontStyle.Regular))
                            ' Measures on a screen graphics context, then converts pixels to
                            ' points by 72/DpiX. At 96 DPI, 96 px becomes 72 pt.
                            Using g As Drawing.Graphics = Drawing.Graphics.FromHwnd(IntPtr.Zero)
                                Dim textWidthPx As Single = g.MeasureString(txt, sf, Integer.MaxValue, Drawing.StringFormat.GenericTypographic).Width
                                Dim textWidthPt As Single = textWidthPx * 72.0F / g.DpiX
                                ' Adds 8 pt of padding, and 4 more for a dot or bold text. The
                                ' measured width can only raise the rule-based width, never lower
                                ' it.
                                Dim needed As Single = textWidthPt + 8.0F
                                If hasDot OrElse bold Then needed += 4.0F
                                If needed > minWidth Then minWidth = needed
                            End Using
                        End Using
                    End If
                Catch
                End Try
            Catch
            End Try
            Return minWidth
        End Function

        ''' <summary>
        ''' 诊断：输出当前主多页头部与子多页头部所有标签的 名称/类型/Caption/字体/宽度/左边距
        ''' 用于客户端排查问题
        ''' </summary>
        Public Function HeaderLayoutDiagnostic() As String Implements IThemeManager.HeaderLayoutDiagnostic
            Dim sb As New System.Text.StringBuilder

            Try
                ' EnsureReady must run before the cache is read; with no form, only the message is
                ' returned and no section is written.
                EnsureReady()
                Dim frm As Object = _cache.GetForm()
                If frm Is Nothing Then Return "未找到窗体对象（请先 Init）"

                ' ==== 主多页头部 ====
                sb.Append("==== 主多页头部 ====" & vbCr)
                ' The main section has its own Try, so a failure there still lets the sub-header
                ' section be written.
                Try
                    Dim labels As List(Of Object) = GetHeaderControls()
                    sb.Append("标签数=" & labels.Count & vbCr)
                    For Each lbl As Object In labels
                        AppendDiagnosticLine(sb, lbl, False)
                    Next
                Catch ex As Exception
                    sb.Append("主头部读取异常: " & ex.GetType().Name & vbCr)
                End Try

                ' ==== 子多页头部 ====
                sb.Append("==== 子多页头部 ====" & vbCr)
                ' _subHeaderFrames is filled elsewhere; when it is empty or Nothing, a single
                ' explanatory line replaces the frame listing.
                If _subHeaderFrames Is Nothing OrElse _subHeaderFrames.Count = 0 Then
                    sb.Append("未找到子多页头部框架（Tag 含 自制子多页头部 的 Frame）" & vbCr)
                Else
                    For Each frame As Object In _subHeaderFrames
                        Try
                            Dim tagStr As String = ""
                            Try : tagStr = frame.Tag : Catch : End Try

                            ' 解析子多页名及当前选中页
                            Dim subName As String = ""
                            If Not String.IsNullOrEmpty(tagStr) Then
                                ' The Tag is split on the full-width semicolon "；", and its first
                                ' segment is taken as the sub multi-page control name on the form,
                                ' e.g. "MP1；x" gives "MP1".
                                Dim pts() As String = tagStr.Split("；"c)
                                If pts.Length > 0 Then subName = pts(0).Trim()
                            End If

                            Dim activePage As String = "?"
                            If subName <> "" Then
                                Try
                                    ' If the control is missing or has no selected item,
                                    ' activePage stays "?".
                                    Dim mp As Object = frm.Controls(subName)
                                    activePage = CallByName(mp.SelectedItem, "Caption", CallType.Get)
                                Catch
                                End Try
                            End If

                            ' Each frame has its own Try, so one failing frame adds an error line
                            ' and the loop moves on to the next.
                            Dim lbls As List(Of Object) = GetSubHeaderControls(frame)
                            sb.Append("【子框架 Tag=" & tagStr & "｜子多页=" & subName & "｜选中页=[" & activePage & "]｜标签数=" & lbls.Count & "】" & vbCr)
                            For Each lbl As Object In lbls
                                AppendDiagnosticLine(sb, lbl, True)
                            Next
                        Catch ex As Exception
                            sb.Append("子框架读取异常: " & ex.GetType().Name & vbCr)
                        End Try
                    Next
                End If

            Catch ex As Exception
                ' Unlike the per-section handlers, this one adds the exception message as well as
                ' its type name.
                sb.Append("诊断异常: " & ex.GetType().Name & ": " & ex.Message & vbCr)
            End Try

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Writes one pipe-separated line per label, choosing the sub-header or main-header width
        ''' rule by isSubHeader.
        ''' </summary>
        Private Sub AppendDiagnosticLine(sb As System.Text.StringBuilder, ctrl As Object, isSubHeader As Boolean)
            Try
                Dim nameStr As String = "?"
                Dim typeStr As String = "?"
                Dim capStr As String = "?"
                Try : nameStr = ctrl.Name : Catch : End Try
                Try : typeStr = TypeName(ctrl) : Catch : End Try
                Try : capStr = CallByName(ctrl, "Caption", CallType.Get) : Catch
                Try : capStr = CallByName(ctrl, "Value", CallType.Get) : Catch
                Try : capStr = CallByName(ctrl, "Text", CallType.Get) : Catch : End Try : End Try : End Try

                Dim fontName As String = "?"
                Dim fontSize As String = "?"
                Dim fontBold As String = "?"
                Dim widthVal As String = "?"
                Dim leftVal As String = "?"
                Try : fontName = CallByName(ctrl.Font, "Name", CallType.Get) : Catch : End Try
                ' Values are kept as their implicit string conversions, so a missing property
                ' shows as "?" rather than a default number.
                Try : fontSize = CallByName(ctrl.Font, "Size", CallType.Get) : Catch : End Try
                Try : fontBold = CallByName(ctrl.Font, "Bold", CallType.Get) : Catch : End Try
                Try : widthVal = CallByName(ctrl, "Width", CallType.Get) : Catch : End Try
                Try : leftVal = CallByName(ctrl, "Left", CallType.Get) : Catch : End Try

                ' 计算各算法的建议宽度
                Dim suggestedWidth As String = "?"
                Try
                    If isSubHeader Then
                        ' The Single result is stored as its string form; if the calculation
                        ' throws, "?" is kept.
                        suggestedWidth = CalcSubHeaderWidth(ctrl)
                    Else
                        suggestedWidth = CalcHeaderWidth(ctrl)
                    End If
                Catch : End Try

                ' The character count here is capStr.Length, which includes any dot, unlike
                ' CalcSubHeaderWidth. An unread caption gives length 1 from "?". If building the
                ' line throws, no line is added.
                sb.Append(nameStr & "|" & typeStr & "|[" & capStr & "]|" & fontName & "/" & fontSize & "/" & fontBold & "|字数" & capStr.Length & "|建议宽" & suggestedWidth & "|当前W" & widthVal & "|L" & leftVal & vbCr)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Holds a label's colours, border and alignment styles, position and font flags, plus its
        ''' parent's colours and height and an optional child label's top.
        ''' </summary>
        Private Class HoverSnap
            Public BackColor As Integer
            Public BorderColor As Integer
            Public ForeColor As Integer
            Public BorderStyle As Integer
            Public BackStyle As Integer
            Public SpecialEffect As Integer
            Public TextAlign As Integer
            Public Top As Single
            Public Height As Single
            Public Bold As Boolean
            Public Italic As Boolean
            Public HasParent As Boolean
            Public ParentBackColor As Integer
            Public ParentBorderColor As Integer
            Public ParentHeight As Single
            Public HasChildLabel As Boolean
            Public ChildLabelTop As Single
        End Class

    End Class

End Namespace
