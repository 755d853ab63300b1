' Supports a cached view of a late-bound form whose controls are reached only through dynamic
' member calls, with every property read wrapped so that a dead or unsuitable control yields an
' empty or default value instead of an exception. The form's Tag names its head MultiPage, and the
' header controls whose text matches the selected page get a leading "·" while the others lose
' theirs. Cache liveness is judged by touching a few stored live references. The text helpers try
' Caption, then Value, then Text, and the width helpers turn header text into a fixed label width.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports VelreDex.ComNotification

Namespace FormControlCache
    Partial Public Class FormControlCache
        Implements IFormControlCache

        ''' <summary>
        ''' Looks the MultiPage up in the name index first and only falls back to the parent's
        ''' Controls collection when the index has no live object under that name.
        ''' </summary>
        Private Function ResolveHeadMultiPage(fm As Object) As Object
            If fm Is Nothing Then Return Nothing

            ' Tag 第一段是 MultiPage 的控件名
            Dim mpName As String = ""
            Try
                ' Only the part before the first full-width "；" is used, so a Tag "MP1；more" gives
                ' "MP1"; a missing or empty Tag leaves "" and returns Nothing.
                mpName = CStrSafe(fm.Tag).Split("；"c)(0).Trim()
            Catch
            End Try
            If mpName = "" Then Return Nothing

            ' The cache must be built before _nameIndex is read.
            EnsureCache()
            Dim info As ControlInfo = Nothing
            If _nameIndex.TryGetValue(mpName, info) AndAlso info.ControlObject IsNot Nothing Then
                Return info.ControlObject
            End If

            Try
                Return fm.Parent.Controls.Item(mpName)
            Catch
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Returns 0 without touching any header when no page is selected or the selected page has
        ''' the reserved caption "缩 放".
        ''' </summary>
        Private Function SubApplyDotMark(fm As Object, mp As Object, useBold As Boolean) As Integer
            Dim n As Integer = 0
            Dim pageCaption As String = SafePageCaption(mp)
            If pageCaption = "" OrElse pageCaption = "缩 放" Then Return 0

            For Each ctrl As Object In fm.Controls
                Try
                    Dim ctrlTypeName As String = GetTypeNameSafe(ctrl)
                    Dim headText As String = GetHeadText(ctrl)
                    ' Headers reading "缩 放", with or without dots, are left exactly as they are.
                    If StripDot(headText) = "缩 放" Then Continue For
                    If StripDot(headText) = pageCaption Then
                        ' Setting the text from the stripped caption keeps exactly one leading
                        ' dot, even if the header was already marked.
                        SetHeadText(ctrl, "·" & pageCaption)
                        If useBold AndAlso ctrlTypeName = "Label" Then ctrl.Font.Bold = True
                    Else
                        ' Only writes when a dot is present, so unmarked headers are not
                        ' reassigned.
                        If StripDot(headText) <> headText Then SetHeadText(ctrl, StripDot(headText))
                        If useBold AndAlso ctrlTypeName = "Label" Then ctrl.Font.Bold = False
                    End If
                    ' Counts every header handled, both marked and unmarked. A control whose
                    ' property access throws is not counted.
                    n += 1
                Catch
                End Try
            Next
            Return n
        End Function

        Private Function SafePageCaption(mp As Object) As String
            Try
                ' The MultiPage Value is the selected page index; a negative value means no page
                ' is selected.
                Dim pageIdx As Integer = CIntSafe(mp.Value)
                If pageIdx < 0 Then Return ""
                Dim page As Object = mp.Pages.Item(pageIdx)
                Return StripDot(CStrSafe(page.Caption))
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Returns the dot-free caption of the first page that MatchMultiPattern accepts against
        ''' the text, or "" when none match or the page walk throws.
        ''' </summary>
        Private Function FindPageCaption(mp As Object, text As String) As String
            Try
                Dim pages As Object = mp.Pages
                For i As Integer = 0 To CIntSafe(pages.Count) - 1
                    Dim caption As String
                    Dim page As Object = pages.Item(i)
                    caption = StripDot(CStrSafe(page.Caption))
                    If MatchMultiPattern(caption, text, 1) Then Return caption
                Next
            Catch
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' Removes every "·", not only a leading one, and maps Nothing or "" to "".
        ''' </summary>
        Private Function StripDot(displayText As String) As String
            If String.IsNullOrEmpty(displayText) Then Return ""
            Return displayText.Replace("·", "")
        End Function

        ''' <summary>
        ''' One snapshot record per cached control; only ControlObject stays live, and the other
        ''' fields hold values copied when the cache was built.
        ''' </summary>
        Private Class ControlInfo
            Public ControlObject As Object ' 活引用（非属性，不导出）
            Public Name As String = ""
            Public TypeName As String = ""
            Public Caption As String = ""
            Public Tag As String = ""
            Public Value As String = ""
            Public CtrlId As Integer
            Public ParentName As String = ""    ' 父控件 Name
            Public ParentType As String = ""    ' 父控件 TypeName
            Public ParentId As Integer          ' 父控件 CtrlId
            Public BackColor As Long = 0        ' 背景色 RGB → Long
            Public ForeColor As Long = 0        ' 前景色 RGB → Long
            Public Left As Single = 0           ' 屏幕绝对位置X
            Public Top As Single = 0            ' 屏幕绝对位置Y
            Public Width As Single = 0          ' 宽度
            Public Height As Single = 0         ' 高度
            Public FontName As String = ""      ' 字体名称
            Public FontSize As Single = 0       ' 字体大小
            Public FontBold As Boolean = False  ' 是否粗体
            Public Visible As Boolean = True    ' 是否可见
            Public DisplayValue As String = ""  ' Display对象的Value值（如"90%"）
        End Class

        Private Function IsCacheAlive() As Boolean
            ' Checking the count first also keeps the sample indexes below valid.
            If _flatList.Count = 0 Then Return False
            If _cachedForm Is Nothing Then Return False

            Try
                If CIntSafe(_cachedForm.Controls.Count) <= 0 Then Return False
            Catch ex As Exception
                Return False
            End Try

            ' 抽查首、中、尾三个控件的活引用
            Dim cnt As Integer = _flatList.Count
            Dim samples(2) As Integer
            samples(0) = 0
            ' With 5 entries the samples are 0, 2 and 4; with a single entry all three are 0.
            samples(1) = cnt \ 2
            samples(2) = cnt - 1
            For Each k As Integer In samples
                Dim info As ControlInfo = _flatList(k)
                If info.ControlObject Is Nothing Then Return False
                Try
                    ' Reading Name on a control whose object has gone away throws, and that marks
                    ' the whole cache as stale.
                    Dim n As String = CStrSafe(info.ControlObject.Name)
                Catch ex As Exception
                    Return False
                End Try
            Next

            Return True
        End Function

        Private Function GetHeadText(ctrl As Object) As String
            Dim result As String = ""
            ' Page / Label / CommandButton / ComboBox / Display 等都是 .Caption
            Try
                ' An empty Caption falls through to Value rather than being returned.
                result = CStrSafe(ctrl.Caption)
                If result <> "" Then Return result
            Catch ex As Exception
            End Try
            ' CheckBox / TextBox 是 .Value
            Try
                result = CStrSafe(ctrl.Value)
                If result <> "" Then Return result
            Catch ex As Exception
            End Try
            ' Image 等少数控件可能用 Text
            Try
                Return CStrSafe(ctrl.Text)
            Catch ex As Exception
            End Try
            Return ""
        End Function

        ''' <summary>
        ''' The first property assignment that does not throw wins, in the same Caption, Value, Text
        ''' order used for reading.
        ''' </summary>
        Private Sub SetHeadText(ctrl As Object, s As String)
            Try
                ctrl.Caption = s
                Return
            Catch ex As Exception

            End Try
            Try
                ctrl.Value = s
                Return
            Catch ex As Exception

            End Try
            Try
                ctrl.Text = s
            Catch ex As Exception

            End Try
        End Sub

        Private Function CSngSafe(value As Object) As Single
            If value Is Nothing Then Return 0
            Try
                ' Any value that Convert.ToSingle rejects gives 0.
                Return Convert.ToSingle(value)
            Catch
                Return 0
            End Try
        End Function


        ''' <summary>
        ''' Width depends on the dot-free length and grows no further past four characters: "·ABCD"
        ''' gives 46, "ABCD" gives 48, and any longer text gives 54 or 56.
        ''' </summary>
        Private Function HeadLabelWidth(displayText As String) As Single
            Dim sk As String = StripDot(displayText)
            Dim hasDot As Boolean = displayText.Contains("·")

            Select Case sk.Length
                Case Is < 4 : Return 36
                Case 4 : Return If(hasDot, 46, 48)
                Case Else : Return If(hasDot, 54, 56)
            End Select
        End Function

        ''' <summary>品字型子标题宽度：<4→36，有点42，无点44，每多1字+8</summary>
        Private Function SubHeadWidth(displayText As String) As Single
            Dim sk As String = StripDot(displayText)
            Dim hasDot As Boolean = displayText.Contains("·")
            ' The dot is excluded from the length, so "·AB" counts as 2 characters and gets 36.
            Dim charCount As Integer = sk.Length

            If charCount < 4 Then
                Return 36
            End If

            ' Each character past the fourth adds 8. For example, five characters with a dot give
            ' 42 + 8 = 50, and four characters without a dot give 44.
            Dim extra As Integer = (sk.Length - 4) * 8
            Return If(hasDot, 42 + extra, 44 + extra)
        End Function

    End Class
End Namespace
