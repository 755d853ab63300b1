' Keeps the saved business parameter boxes consistent across the form. Parameter text is handled
' as lines of "title：value", where a value may end in a bracketed "(A|B|C)" cycle tail listing its
' single- or multi-choice options. BizCycleTailText finds that tail, and the tail helpers and line
' rewriters all build on it. The text is normalised to trimmed CRLF lines before it is stored. The
' current box (txtBizIn) and the per-family archives in the ConfigStore "参数框" section are kept in
' step by the global channel setter, the archive migration and the save routine.
Partial Public Class FormMain
    Inherits Form


    ' 把当前参数框和各业务参数模板存档里的"通道："行同步设置为所选通道。
    Private Sub BizApplyGlobalChannel(chan As String)
        ' Counts each text that actually changed: at most one for the current box, plus one per
        ' family archive. The count is reported in the status line.
        Dim affected As Integer = 0
        ' The current box and the archives sit in separate Try blocks, so a failure in one still
        ' lets the other run. Errors are silently dropped.
        Try
            If txtBizIn IsNot Nothing Then
                ' insertIfMissing is False here, so a box with no channel line is left as it is.
                Dim res = BizSetChannelLine(txtBizIn.Text, chan, False)
                If res <> txtBizIn.Text Then
                    txtBizIn.Text = res
                    affected += 1
                End If
            End If
        Catch
        End Try
        Try
            If lbBiz IsNot Nothing Then
                ' Several list entries can map to one family. Tracking the families already seen
                ' stops the same archive from being rewritten twice.
                Dim seen As New List(Of String)
                For Each itm In lbBiz.Items
                    Dim nm As String = CStr(itm)
                    ' Entries starting with "──" are separator rows, not business names.
                    If String.IsNullOrEmpty(nm) OrElse nm.StartsWith("──") Then Continue For
                    Dim fam = BizParamFamily(nm)
                    If fam = "" OrElse seen.Contains(fam) Then Continue For
                    seen.Add(fam)
                    ' 只处理本就含「通道」行的模板族
                    Dim tpl = BizParamTemplate(fam)
                    If Not tpl.Contains("通道：") AndAlso Not tpl.Contains("通道:") Then Continue For
                    Dim saved = ConfigStore.GetString("参数框", fam, "")
                    If saved = "" Then saved = tpl
                    ' The archive case passes True, so a channel line is inserted if the saved
                    ' text lacks one.
                    Dim updated = BizSetChannelLine(saved, chan, True)
                    If updated <> saved Then
                        ConfigStore.SetValue("参数框", fam, updated)
                        affected += 1
                    End If
                Next
            End If
        Catch
        End Try
        SetBizStatus("全局通道设置：【" & chan & "】已应用到 " & affected & " 处（当前参数框+各族存档，下次打开仍生效）", False)
    End Sub

    ' 把参数文本里所有"通道"行的值（忽略尾巴）同步为 chan，保留每行本身的单/多选尾巴。
    ' insertIfMissing=True 且该文本没有通道行时，在首行插入 "通道：chan"。统一 CRLF。
    Private Function BizSetChannelLine(ByVal text As String, ByVal chan As String, ByVal insertIfMissing As Boolean) As String
        ' Null or empty input comes back unchanged and nothing is inserted, even when
        ' insertIfMissing is True.
        If String.IsNullOrEmpty(text) Then Return text
        Dim lines As New List(Of String)
        Dim has As Boolean = False
        ' CR, LF and CRLF all become LF before splitting. Blank lines are dropped, so the output
        ' can differ from the input even when no channel line changes.
        For Each ln In text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf)
            Dim t = ln.Trim()
            If t = "" Then
                Continue For
            End If
            ' A full-width colon is preferred, with an ASCII colon as the fallback. ci > 0
            ' requires a non-empty title before the colon.
            Dim ci = t.IndexOf("："c)
            If ci < 0 Then ci = t.IndexOf(":"c)
            If ci > 0 AndAlso t.Substring(0, ci).Trim() = "通道" Then
                ' Example: "通道：Edge （Chrome|内嵌浏览器）" with chan "Chrome" gives the tail "
                ' （Chrome|内嵌浏览器）". The line becomes "通道：Chrome （Chrome|内嵌浏览器）".
                Dim tail = BizCycleTailText(t.Substring(ci + 1))
                lines.Add("通道：" & chan & tail)
                has = True
            Else
                lines.Add(t)
            End If
        Next
        If Not has Then
            ' Returning the original text here, rather than the joined lines, leaves the caller's
            ' text untouched. BizApplyGlobalChannel relies on this for its changed-text check.
            If Not insertIfMissing Then Return text
            lines.Insert(0, "通道：" & chan & " （Chrome|内嵌浏览器）")
        End If
        Return String.Join(vbCrLf, lines.ToArray())
    End Function

    ' 去掉参数行头部的中文标题（"获取内容：X" → "X"），保留用户值和单/多选尾巴。
    Private Function StripParamTitle(ByVal line As String, ByVal title As String) As String
        Dim s = If(line, "").Trim()
        ' The line must be strictly longer than the title and start with it, ignoring case.
        ' Otherwise the trimmed line is returned. Example: "获取内容：X" with title "获取内容" gives "X".
        If s.Length <= title.Length OrElse Not s.Substring(0, title.Length).Equals(title, StringComparison.OrdinalIgnoreCase) Then Return s
        Dim r = s.Substring(title.Length).Trim()
        If r.StartsWith("：") Then r = r.Substring(1).Trim()
        If r.StartsWith(":") Then r = r.Substring(1).Trim()
        Return r
    End Function

    ' 把参数文本里的"获取内容"行取出到 valOut（剥掉单/多选尾巴），
    ' 返回去掉该行及空行后的文本。
    Private Function StripGetContentLine(ByVal text As String, ByRef valOut As String) As String
        valOut = ""
        If String.IsNullOrEmpty(text) Then Return text
        Dim out As New List(Of String)
        For Each ln In text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf)
            Dim t = ln.Trim()
            If t.StartsWith("获取内容", StringComparison.Ordinal) Then
                ' 4 is the length of the "获取内容" prefix. If several such lines exist, the last one
                ' with a non-empty value wins.
                Dim v = t.Substring(4).Trim()
                If v.StartsWith("：") Then v = v.Substring(1).Trim()
                If v.StartsWith(":") Then v = v.Substring(1).Trim()
                If v <> "" Then valOut = BizCleanCycleTail(v)
            Else
                ' Blank lines are dropped along with the extracted line.
                If t <> "" Then out.Add(t)
            End If
        Next
        Return String.Join(vbCrLf, out.ToArray())
    End Function

    ''' <summary>取参数行末的"循环尾巴" "(A|B|C)"（结尾是 "（..|..）" 的括号组）；非单/多选行返回空串。</summary>
    Private Function BizCycleTailText(ByVal value As String) As String
        Dim s = If(value, "").Trim()
        ' A tail needs at least an opening and a closing bracket.
        If s.Length < 2 Then Return ""
        Dim lastCh = s(s.Length - 1)
        If lastCh <> ")"c AndAlso lastCh <> ChrW(65289) Then Return ""
        ' The later of the ASCII or full-width opening bracket is taken, so only the last bracket
        ' group is considered.
        Dim openPos = Math.Max(s.LastIndexOf("("c), s.LastIndexOf("（"c))
        If openPos < 0 Then Return ""
        Dim inner = s.Substring(openPos + 1, s.Length - openPos - 2)
        If inner.Length = 0 Then Return ""
        For Each c In inner
            ' Nested brackets inside the group mean this is not a cycle tail.
            If c = "("c OrElse c = ")"c OrElse c = "（"c OrElse c = ChrW(65289) Then Return ""
        Next
        ' There must be at least one separator. Full-width "｜" counts as "|", so "(A)" alone does
        ' not qualify.
        If inner.Replace("｜", "|").IndexOf("|"c) < 0 Then Return ""
        Dim cut = openPos
        ' Spaces before the bracket are walked back over, of either kind checked here. The
        ' returned tail therefore includes them, and BizCleanCycleTail can cut them off by length.
        Do While cut > 0 AndAlso (s(cut - 1) = " "c OrElse s(cut - 1) = ChrW(12288))
            cut -= 1
        Loop
        Return s.Substring(cut)
    End Function

    ''' <summary>剥掉参数行末的"循环尾巴"，返回纯参数值（用于编辑框显示）。</summary>
    Private Function BizCleanCycleTail(ByVal value As String) As String
        Dim s = If(value, "").Trim()
        Dim tail = BizCycleTailText(s)
        If tail = "" Then Return s
        ' Example: "Chrome （A|B）" gives the tail " （A|B）" (length 6). That leaves "Chrome".
        Return s.Substring(0, s.Length - tail.Length).Trim()
    End Function

    ''' <summary>取循环尾巴 tail（形如 "(A|B|C)"）的环项列表（按出现顺序；可含空项 ""）。</summary>
    Private Function BizCycleRingItems(ByVal tail As String) As String()
        ' Expects a tail returned by BizCycleTailText, which ends in a closing bracket. Empty
        ' items survive the split: "(1||)" gives "1", "", "".
        Dim openPos = Math.Max(tail.LastIndexOf("("c), tail.LastIndexOf("（"c))
        Dim inner = tail.Substring(openPos + 1, tail.Length - openPos - 2)
        Return inner.Replace("｜", "|").Split("|"c)
    End Function

    ' 把单/多选行尾巴里的空项（连续的 "|"，如 "1||"）规范化为 "空" 作占位，省得用户手动一一补。
    ' 非单/多选行原样保留，空行去掉。
    Private Function BizNormalizeCycleTails(ByVal text As String) As String
        If String.IsNullOrEmpty(text) Then Return text
        Dim out As New List(Of String)
        For Each ln In text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf)
            Dim t = ln.Trim()
            If t = "" Then
                Continue For
            End If
            Dim tail = BizCycleTailText(t)
            If tail = "" Then
                out.Add(t)
                Continue For
            End If
            Dim items = BizCycleRingItems(tail)
            For k = 0 To items.Length - 1
                ' Example: "x (1||)" is rewritten as "x （1|空|空）". The tail is always re-emitted
                ' with full-width brackets and a single space.
                If items(k) = "" Then items(k) = "空"
            Next
            out.Add(BizCleanCycleTail(t) & " （" & String.Join("|", items) & "）")
        Next
        Return String.Join(vbCrLf, out.ToArray())
    End Function

    ' 把值为空的"通道："行补成"通道：Chrome"，其余行原样保留。
    ' 幂等：已有值则不变。
    Private Function UpgradeChannelLine(ByVal text As String) As String
        Dim lines As New List(Of String)
        For Each ln In text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf)
            Dim t = ln.Trim()
            ' Only a channel line with an empty value, either colon form, is filled in. Other
            ' lines, blank ones included, are kept untrimmed.
            If t = "通道：" OrElse t = "通道:" Then
                lines.Add("通道：Chrome")
                Continue For
            End If
            lines.Add(ln)
        Next
        Return String.Join(vbCrLf, lines.ToArray())
    End Function

    ' 把"版块序号/网址：N"/"版块/网址：N" 统一为"版块序号/网址：N"并带统一尾巴，使用值保留（空值为 1）。
    ' 幂等：已有尾巴先剥掉再追加。
    Private Function UpgradeModuleSelLine(ByVal text As String) As String
        ' Both the new and the old titles are matched, in both colon forms. Each is rewritten to
        ' the new title with a full-width colon.
        Dim titles As String() = {"版块序号/网址：", "版块序号/网址:", "版块/网址：", "版块/网址:"}
        Dim lines As New List(Of String)
        For Each ln In text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf)
            Dim t = ln.Trim()
            Dim isUS = False
            For Each h In titles
                If t.StartsWith(h, StringComparison.Ordinal) Then
                    isUS = True
                    Dim val = t.Substring(h.Length).Trim()
                    ' An explanatory suffix starting with "1=货物申报" is cut off in either bracket
                    ' form. Any cycle tail is then stripped as well. Example: "版块/网址： 3 （1=货物申报…）"
                    ' becomes "版块序号/网址：3" plus SW_MODULE_RING_TAIL.
                    Dim ti = val.IndexOf("（1=货物申报", StringComparison.Ordinal)
                    If ti < 0 Then ti = val.IndexOf("(1=货物申报", StringComparison.Ordinal)
                    If ti >= 0 Then val = val.Substring(0, ti).Trim()
                    val = BizCleanCycleTail(val)
                    lines.Add("版块序号/网址：" & If(val = "", "1", val) & SW_MODULE_RING_TAIL)
                    Exit For
                End If
            Next
            ' Lines that do not match keep their original spacing.
            If Not isUS Then lines.Add(ln)
        Next
        Return String.Join(vbCrLf, lines.ToArray())
    End Function

    ' 各业务模板的分组标题（行首前缀）。

    ' 判断该行是否以某个业务模板标题开头。
    Private Function IsBizTemplateTitle(ByVal line As String) As Boolean
        Dim t = If(line, "").Trim()
        For Each h In BizTemplateTitles
            ' The line matches on a trimmed prefix against each entry of BizTemplateTitles.
            If t.StartsWith(h) Then Return True
        Next
        Return False
    End Function

    ''' <summary>把配置里参数框存档归一化为当前约定格式，幂等。
    ''' 不改通道。迁移后主动写回。</summary>
    Private Function NormalizeBizParamArchive(ByVal fam As String, ByVal saved As String) As String
        If String.IsNullOrEmpty(saved) Then Return saved
        Try
            ' Each case writes its migrated text back to ConfigStore at once. Already-migrated
            ' text fails its guard and is left alone, which makes repeat calls do nothing.
            Select Case fam
                Case "批量导出"
                    If Not saved.Contains("填表模式：") Then
                        saved = "填表模式：" & saved.Trim()
                        ConfigStore.SetValue("参数框", fam, saved)
                    End If
                Case "下载报关单"
                    ' Old archives held a bare value. Batch-fill text clears the archive, a .pdf
                    ' path becomes a watermark PDF line, and anything else becomes the document
                    ' type.
                    If Not saved.Contains("单据类型：") AndAlso Not saved.Contains("水印PDF：") Then
                        Dim v = saved.Trim()
                        If v.Contains("批量填表") OrElse v.Contains("统一填表") Then
                            saved = ""
                        ElseIf v.ToLower().EndsWith(".pdf") Then
                            saved = "水印PDF：" & v
                        Else
                            saved = "单据类型：" & v
                        End If
                        ConfigStore.SetValue("参数框", fam, saved)
                    End If
                    ' This rename runs after the bare-value migration, so a freshly migrated
                    ' archive also gets the new key.
                    If saved.Contains("保存路径：") Then
                        saved = saved.Replace("保存路径：", "保存目录：")
                        ConfigStore.SetValue("参数框", fam, saved)
                    End If
                Case "报关单编号清单"
                    If saved.Contains("获取内容") Then
                        Dim getv As String = ""
                        saved = StripGetContentLine(saved, getv)
                        ' The extracted content is kept under its own key, "报关单编号清单.获取内容", so the
                        ' family archive no longer carries it.
                        If getv <> "" Then ConfigStore.SetValue("参数框", "报关单编号清单.获取内容", getv)
                        ConfigStore.SetValue("参数框", fam, saved)
                    End If
            End Select
        Catch
        End Try
        ' If an exception occurs midway, the text as changed up to that point is returned.
        Return saved
    End Function

    ' 把业务参数框内容写入配置 [参数框] 节
    Private Sub SaveBizParamBox()
        Try
            ' Nothing is saved when no business is selected or the family cannot be resolved.
            If _curBizName = "" OrElse txtBizIn Is Nothing Then Return
            Dim fam = BizParamFamily(_curBizName)
            If fam = "" Then Return
            ' 把业务参数框内容剥杂后存档（登录去掉卡口令行、转关测试模式存模板、编号清单另存获取内容）
            Dim out = txtBizIn.Text
            If fam = "登录" Then
                Dim srcLines = txtBizIn.Lines
                Dim keep As New List(Of String)
                If srcLines IsNot Nothing Then
                    For Each l In srcLines
                        Dim t = l.Trim()
                        If t = "" Then Continue For
                        Dim ci = t.IndexOf("："c)
                        If ci < 0 Then ci = t.IndexOf(":"c)
                        ' Login lines whose title before the colon is "卡口令" are never archived.
                        ' Blank lines are also dropped.
                        If ci > 0 AndAlso t.Substring(0, ci).Trim() = "卡口令" Then Continue For
                        keep.Add(t)
                    Next
                End If
                out = String.Join(vbCrLf, keep.ToArray())
            End If
            If fam = "转关单数据导入" Then
                Dim srcLines = txtBizIn.Lines
                If srcLines IsNot Nothing Then
                    For Each l In srcLines
                        If l.StartsWith("关区") AndAlso
                                BizCleanCycleTail(StripParamTitle(StripParamTitle(l, "关区模式："), "关区：")) = "测试模式" Then
                            out = BizParamTemplate(fam)
                            Exit For
                        End If
                    Next
                End If
            End If
            If fam = "报关单编号清单" Then
                Dim getContent As String = ""
                ' This runs on the possibly replaced out, not on the box text. The content line is
                ' split off into its own key, matching NormalizeBizParamArchive.
                out = StripGetContentLine(out, getContent)
                If getContent <> "" Then
                    ConfigStore.SetValue("参数框", "报关单编号清单.获取内容", getContent)
                End If
            End If
            ConfigStore.SetValue("参数框", fam, out)
        Catch
        End Try
    End Sub


End Class
