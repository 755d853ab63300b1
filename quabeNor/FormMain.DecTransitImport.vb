' Imports declaration and transit data from the output grid (column headers in lvBizOut, row
' values in _outRows) into the web declaration workflows. Each command first reads its settings
' from txtBizIn as "key：value" lines, accepting a full-width or an ASCII colon. It then copies the
' selected rows, or every row when none is selected, into 2-D arrays and passes them to
' BusinessRunner. BusinessRunner answers either with "ok:"/"error:" strings or with status
' dictionaries, which are reported through SetBizStatus, Log and message boxes. Transit generation
' and the standalone upload command both end in TransitUploadCore. Closure objects carry state
' into SafeInvoke so that work runs on the UI thread.
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM

Partial Public Class FormMain
    Inherits Form

    ''' <summary>
    ''' Imports declaration header data, body data, or the bonded inventory body from the output
    ''' rows. The output type must be one of the three declaration output types. The import mode
    ''' starts as header-only and may be changed by the input settings and by which column ranges
    ''' are found.
    ''' </summary>
    Private Sub Biz_DecImport(Optional useEmbed As Boolean = False)
        ' The embedded-browser gate is checked only when the embedded browser was requested.
        If useEmbed AndAlso Not BizEmbedGate() Then Return
        If _outRows.Count = 0 OrElse (_outBizType <> "报关单合并" AndAlso _outBizType <> "报关单表头" AndAlso _outBizType <> "报关单表体") Then
            SetBizStatus("数据输出区没有报关单数据——请先执行【获取报关单数据】（获取内容切 表头/表体/合并），或右键【从单元格区域导入选择行】（表头数据/表体数据/合并导出数据三表）再导入", True)
            Return
        End If

        Dim mode As String = "表头"
        Dim bodyRepeat As Boolean = False
        Dim partPrefix As String = ""
        Dim partStart As String = "001"
        Dim useDecSeq As Boolean = False
        Dim dangerFlag As String = ""
        Dim ieFlag As String = ""
        ' CRLF and bare CR are both turned into LF first, so input with any line ending splits
        ' into the same lines.
        Dim lines As String() = txtBizIn.Text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(New Char() {ControlChars.Lf})
        For Each rawLine As String In lines
            Dim line As String = rawLine.Trim()
            If line = "" Then Continue For
            Dim key As String = line
            Dim value As String = ""
            ' The full-width colon is looked for first and the ASCII colon only if there is none.
            ' A line with no colon keeps the whole line as its key and an empty value, so it can
            ' match a key without changing anything.
            Dim sepPos As Integer = line.IndexOf("："c)
            If sepPos < 0 Then sepPos = line.IndexOf(":"c)
            If sepPos >= 0 Then
                key = line.Substring(0, sepPos).Trim()
                value = BizCleanCycleTail(line.Substring(sepPos + 1))
            End If
            ' Keys are matched by substring and the first matching branch wins. Inside the mode
            ' branch, a value containing 核注 beats all others. For example, "表头和表体" gives 全部, while
            ' "表体" alone gives 表体.
            If key.Contains("导入内容") Then
                If value.Contains("核注") Then
                    mode = "核注表体"
                ElseIf value.Contains("全部") OrElse value.Contains("都") OrElse (value.Contains("表头") AndAlso value.Contains("表体")) Then
                    mode = "全部"
                ElseIf value.Contains("表体") Then
                    mode = "表体"
                ElseIf value.Contains("表头") Then
                    mode = "表头"
                End If
            ElseIf key.Contains("表体模式") Then
                ' Any value containing 重 turns on repeat mode. The flag is passed on inverted (Not
                ' bodyRepeat) to both import calls.
                If value.Contains("重") Then bodyRepeat = True
            ElseIf key.Contains("料号前段") Then
                partPrefix = value
            ElseIf key.Contains("料号起始值") Then
                partStart = value.Trim()
            ElseIf key.Contains("报关单商品序号") Then
                ' Matching is by substring, so "10" also turns this on because it contains "1".
                useDecSeq = value.Contains("是") OrElse value.Contains("1") OrElse value.Contains("开") OrElse value.Contains("True")
            ElseIf key.Contains("危化品标志") Then
                dangerFlag = value
            ElseIf key.Contains("进出口") Then
                ' A value containing E or 出 gives "E", any other non-blank value gives "I", and a
                ' blank value leaves the flag unchanged.
                If value.Contains("E") OrElse value.Contains("出") Then
                    ieFlag = "E"
                ElseIf value.Trim() <> "" Then
                    ieFlag = "I"
                End If
            End If
        Next

        ' Selected row indexes come back in ascending order. If nothing is selected, every output
        ' row is used in its stored order.
        Dim rows As List(Of Integer) = OutSelectedRowsAsc()
        If rows.Count = 0 Then
            rows = New List(Of Integer)()
            For idx As Integer = 0 To _outRows.Count - 1
                rows.Add(idx)
            Next
        End If

        Dim headStart As Integer = -1
        Dim headEnd As Integer = -1
        Dim bodyStart As Integer = -1
        Dim bodyEnd As Integer = -1
        Dim unifiedCol As Integer = -1
        ' Each range boundary is the first column whose header matches exactly. Because of the
        ' ElseIf chain, one column can set at most one boundary.
        For col As Integer = 0 To lvBizOut.Columns.Count - 1
            Dim colText As String = lvBizOut.Columns(col).Text
            If colText = "申报地海关" AndAlso headStart < 0 Then
                headStart = col
            ElseIf colText = "跨境电商海外仓" AndAlso headEnd < 0 Then
                headEnd = col
            ElseIf bodyStart < 0 AndAlso colText = "商品编号" Then
                bodyStart = col
            ElseIf bodyEnd < 0 AndAlso colText = "优惠贸易协定享惠" Then
                bodyEnd = col
            ElseIf colText = "统一编号" AndAlso unifiedCol < 0 Then
                unifiedCol = col
            End If
        Next

        Dim autoNote As String = ""
        Dim hasHead As Boolean = headStart >= 0 AndAlso headEnd >= headStart
        Dim hasBody As Boolean = bodyStart >= 0 AndAlso bodyEnd >= bodyStart
        ' If only the header range exists, any mode other than header or inventory is forced to
        ' header. For example, 全部 on a header-only grid becomes 表头; the body case works the same
        ' way. Inventory mode is never switched.
        If hasHead AndAlso Not hasBody AndAlso mode <> "表头" AndAlso mode <> "核注表体" Then
            mode = "表头"
            autoNote = "检测到表头数据表，已自动按表头模式导入"
            Log("[业务] 导入报关单数据：" & autoNote, True)
        ElseIf hasBody AndAlso Not hasHead AndAlso mode <> "表体" AndAlso mode <> "核注表体" Then
            mode = "表体"
            autoNote = "检测到表体数据表，已自动按表体模式导入"
            Log("[业务] 导入报关单数据：" & autoNote, True)
        End If

        ' These checks run after the automatic switch. Every mode except body-only needs the
        ' header range, and every mode except header-only, including inventory mode, needs the
        ' body range.
        If mode <> "表体" AndAlso mode <> "核注表体" AndAlso (headStart < 0 OrElse headEnd < headStart) Then
            SetBizStatus("输出区列结构与合并数据不符（未定位到表头列 申报地海关~跨境电商海外仓），请重新获取合并数据", True)
            Return
        End If
        If mode <> "表头" AndAlso (bodyStart < 0 OrElse bodyEnd < bodyStart) Then
            SetBizStatus("输出区列结构与合并数据不符（未定位到表体列 商品编号~优惠贸易协定享惠），请重新获取合并数据", True)
            Return
        End If

        Dim firstNo As String = ""
        If mode <> "表体" Then
            Dim firstRow As String() = _outRows(rows(0))
            ' The first selected row's unified number is used in status texts and in the
            ' multi-ticket prompt.
            firstNo = OutColAt(firstRow, unifiedCol)
            ' Row values go into a HashSet, so repeated numbers count once and all blank numbers
            ' count as one value. Two or more distinct values mean several tickets, and the user
            ' must confirm that the header comes from the first row.
            If unifiedCol >= 0 AndAlso mode <> "核注表体" Then
                Dim noSet As New HashSet(Of String)()
                For Each rowIdx As Integer In rows
                    noSet.Add(OutColAt(_outRows(rowIdx), unifiedCol))
                Next
                If noSet.Count > 1 Then
                    Dim answer As DialogResult = MessageBox.Show("所选数据包含 " & CStr(noSet.Count) & " 票（首票 " & If(firstNo = "", "（统一编号为空）", firstNo) & "）。" & vbCrLf & "表头将以第一条数据的表头为准导入。" & vbCrLf & vbCrLf & "是 = 继续导入（表头用第一条数据）    否 = 退出，重新选择行", "【导入报关单数据】", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    If answer <> DialogResult.Yes Then
                        SetBizStatus("已取消导入——请在输出区重新选择行后再执行", False)
                        Return
                    End If
                End If
            End If
        End If

        If mode = "核注表体" Then
            Dim ieCol As Integer = -1
            For col As Integer = 0 To lvBizOut.Columns.Count - 1
                If lvBizOut.Columns(col).Text = "进出口标识" Then
                    ieCol = col
                    Exit For
                End If
            Next
            ' Blank direction values are ignored. If two or more non-blank directions are found,
            ' the user must confirm before continuing.
            If ieCol >= 0 Then
                Dim ieSet As New HashSet(Of String)()
                For Each rowIdx As Integer In rows
                    Dim ieText As String = OutColAt(_outRows(rowIdx), ieCol).Trim()
                    If ieText <> "" Then ieSet.Add(ieText)
                Next
                If ieSet.Count > 1 Then
                    Dim answer As DialogResult = MessageBox.Show("所选数据包含进出口方向不同的 " & CStr(ieSet.Count) & " 种标识（" & String.Join("、", ieSet) & "）。" & vbCrLf & "核注表体的征免方式将全部按第一条数据的进出口方向设置。" & vbCrLf & vbCrLf & "是 = 继续导入    否 = 退出，重新选择行", "【导入报关单数据】", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    If answer <> DialogResult.Yes Then
                        SetBizStatus("已取消导入——请重新选择进出口方向一致的行", False)
                        Return
                    End If
                End If
            End If
        End If

        Dim headData As Object = Nothing
        Dim bodyData As Object = Nothing
        Dim decBodyData As Object = Nothing
        ' The header array has two rows: row 0 holds the column titles and row 1 holds the values
        ' from the first selected row only. VB bounds are inclusive, so headStart 3 and headEnd 7
        ' give headLast 4 and five columns.
        If mode <> "表体" AndAlso headStart >= 0 AndAlso headEnd >= headStart Then
            Dim headLast As Integer = headEnd - headStart
            Dim head(1, headLast) As String
            For k As Integer = 0 To headLast
                head(0, k) = lvBizOut.Columns(headStart + k).Text
                head(1, k) = OutColAt(_outRows(rows(0)), headStart + k)
            Next
            headData = head
        End If

        If mode = "核注表体" Then
            ' The inventory range starts at the first 备案序号 column found left of the body range. If
            ' there is none, it starts at bodyStart.
            Dim invtStart As Integer = bodyStart
            For col As Integer = 0 To lvBizOut.Columns.Count - 1
                If lvBizOut.Columns(col).Text = "备案序号" AndAlso col < bodyStart Then
                    invtStart = col
                    Exit For
                End If
            Next
            Dim invtIeCol As Integer = -1
            For col As Integer = 0 To lvBizOut.Columns.Count - 1
                If lvBizOut.Columns(col).Text = "进出口标识" Then
                    invtIeCol = col
                    Exit For
                End If
            Next
            Dim invtLast As Integer = bodyEnd - invtStart
            Dim ieOffset As Integer
            ' The direction column is put in front as column 0 only when it lies left of the
            ' copied range. When it lies inside the range it is copied in place, and when it lies
            ' past bodyEnd it is not copied at all.
            If invtIeCol < 0 OrElse invtIeCol >= invtStart Then
                ieOffset = 0
            Else
                ieOffset = 1
            End If
            ' Row 0 holds the titles and rows 1..n hold the data. Example: 2 rows, invtStart 10,
            ' bodyEnd 14, direction at column 5 gives invtLast 4 and ieOffset 1, so the array is 3
            ' × 6.
            Dim invt(rows.Count, invtLast + ieOffset) As String
            For k As Integer = 0 To invtLast
                invt(0, k + ieOffset) = lvBizOut.Columns(invtStart + k).Text
            Next
            If ieOffset = 1 Then invt(0, 0) = "进出口标识"
            For rowNo As Integer = 0 To rows.Count - 1
                Dim rowData As String() = _outRows(rows(rowNo))
                If ieOffset = 1 Then invt(rowNo + 1, 0) = OutColAt(rowData, invtIeCol)
                For k As Integer = 0 To invtLast
                    invt(rowNo + 1, k + ieOffset) = OutColAt(rowData, invtStart + k)
                Next
            Next
            bodyData = invt
            ' A plain declaration body array is also built here so that the fallback import below
            ' has data.
            If bodyStart >= 0 AndAlso bodyEnd >= bodyStart Then
                Dim decLast As Integer = bodyEnd - bodyStart
                Dim decBody(rows.Count, decLast) As String
                For k As Integer = 0 To decLast
                    decBody(0, k) = lvBizOut.Columns(bodyStart + k).Text
                Next
                For rowNo As Integer = 0 To rows.Count - 1
                    Dim rowData As String() = _outRows(rows(rowNo))
                    For k As Integer = 0 To decLast
                        decBody(rowNo + 1, k) = OutColAt(rowData, bodyStart + k)
                    Next
                Next
                decBodyData = decBody
            End If
        ElseIf mode <> "表头" Then
            Dim bodyLast As Integer = bodyEnd - bodyStart
            Dim body(rows.Count, bodyLast) As String
            For k As Integer = 0 To bodyLast
                body(0, k) = lvBizOut.Columns(bodyStart + k).Text
            Next
            For rowNo As Integer = 0 To rows.Count - 1
                Dim rowData As String() = _outRows(rows(rowNo))
                For k As Integer = 0 To bodyLast
                    body(rowNo + 1, k) = OutColAt(rowData, bodyStart + k)
                Next
            Next
            bodyData = body
        End If

        Dim fellBack As Boolean = False
        Dim result As String
        ' If the inventory import fails with the "page may not be the inventory detail page"
        ' message, the same rows are imported as declaration data. That retry uses the header
        ' array and the declaration body array instead.
        If mode = "核注表体" Then
            SetBizStatus(If(useEmbed, "正在内嵌浏览器导入核注表体", "正在导入核注表体") & If(firstNo <> "", "（首票 " & firstNo & "）", "") & "…", False)
            result = BusinessRunner.SwInvtImportFromOut(bodyData, Not bodyRepeat, partPrefix, partStart, useDecSeq, dangerFlag, ieFlag, useEmbed)
            If result.StartsWith("error:", StringComparison.OrdinalIgnoreCase) AndAlso result.Contains("当前页面可能不是核注清单详情") AndAlso decBodyData IsNot Nothing Then
                fellBack = True
                Log("[业务] 核注表体导入页面不符，自动降级按报关单数据导入", True)
                autoNote = "当前页面非核注清单编辑页，已自动按报关单数据导入"
                SetBizStatus(If(useEmbed, "正在内嵌浏览器导入报关单数据", "正在导入报关单数据") & If(firstNo <> "", "（首票 " & firstNo & "）", "") & "…", False)
                result = BusinessRunner.SwDecImportFromOut(headData, decBodyData, Not bodyRepeat, useEmbed)
            End If
        Else
            SetBizStatus(If(useEmbed, "正在内嵌浏览器导入报关单数据", "正在导入报关单数据") & If(firstNo <> "", "（首票 " & firstNo & "）", "") & "…", False)
            result = BusinessRunner.SwDecImportFromOut(headData, bodyData, Not bodyRepeat, useEmbed)
        End If

        Dim noteText As String = If(autoNote <> "", "（" & autoNote & "）", "")
        ' The action name in the log follows the call that actually produced the result, so a
        ' fallback is logged as a declaration import.
        Dim actionName As String = If(mode = "核注表体" AndAlso Not fellBack, "导入核注表体", "导入报关单数据")
        ' Three characters are cut to drop "ok:". On failure, six characters are cut only when the
        ' text starts with "error:"; any other text is shown whole.
        If result.StartsWith("ok:", StringComparison.OrdinalIgnoreCase) Then
            Log("[业务] " & actionName & "完成：" & result.Substring(3), True)
            SetBizStatus("导入完成：" & result.Substring(3) & noteText, False)
        Else
            Log("[业务] " & actionName & "失败：" & result, True)
            SetBizStatus("导入失败：" & result.Substring(If(result.StartsWith("error:", StringComparison.OrdinalIgnoreCase), 6, 0)) & noteText, True)
        End If
    End Sub

    ''' <summary>
    ''' Puts the message into a closure object and runs its Run method through SafeInvoke, so
    ''' diagnostics can be sent from any thread.
    ''' </summary>
    Public Sub BizOutDiag(msg As String)
        Dim state As New BizOutDiagClosure()
        state.owner = Me
        state.msg = msg
        SafeInvoke(New Action(AddressOf state.Run))
    End Sub

    Private Function LooksLikeDecNo(s As String) As Boolean
        s = If(s, "").Trim()
        If s = "" Then
            Return True
        ElseIf s.Length <> 18 Then
            Return False
        Else
            Dim first As Char = s(0)
            If first = "I"c OrElse first = "E"c Then
                For k As Integer = 1 To 17
                    If Not Char.IsDigit(s(k)) Then Return False
                Next
                Return True
            Else
                For k As Integer = 0 To 17
                    If Not Char.IsDigit(s(k)) Then Return False
                Next
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Generates a transit import template from the output grid, uploads an existing template, or
    ''' does both, depending on the stage setting. The stage is read first because it decides which
    ''' preconditions apply.
    ''' </summary>
    Private Sub Biz_TransitImport(Optional useEmbed As Boolean = False)
        Dim stage As String = "仅生成模版"
        Try
            For Each rawLine As String In txtBizIn.Text.Replace(vbCr, "").Split(New Char() {ControlChars.Lf})
                Dim line As String = rawLine.Trim()
                Dim sepPos As Integer = line.IndexOf("："c)
                If sepPos < 0 Then sepPos = line.IndexOf(":"c)
                ' Only a key that is exactly 执行环节 is accepted, and the first such line wins. Any
                ' exception during the scan leaves the default stage unchanged.
                If sepPos > 0 AndAlso line.Substring(0, sepPos).Trim() = "执行环节" Then
                    stage = BizCleanCycleTail(line.Substring(sepPos + 1).Trim())
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
        ' Any stage text other than the three known values falls back to generating only.
        If stage <> "仅生成模版" AndAlso stage <> "仅上传模版" AndAlso stage <> "两者均做" Then stage = "仅生成模版"
        ' The embedded-browser gate matters only when an upload will happen, so generate-only runs
        ' without it.
        If useEmbed AndAlso stage <> "仅生成模版" AndAlso Not BizEmbedGate() Then Return

        If stage <> "仅上传模版" Then
            If _outRows.Count = 0 OrElse lvBizOut.Columns.Count = 0 Then
                SetBizStatus("数据输出区没有数据——请先执行【获取报关单数据】（获取内容=合并数据）或从表格导入数据，再执行导入转关单数据", True)
                Return
            End If
            ' Output that is not of the merged type is still accepted if any column carries a
            ' declaration identifier.
            If _outBizType <> "报关单合并" Then
                Dim hasDecCol As Boolean = False
                For Each header As ColumnHeader In lvBizOut.Columns
                    Dim headerText As String = header.Text.Trim()
                    If headerText = "统一编号" OrElse headerText = "进出口标识" OrElse headerText = "报关单号" OrElse headerText = "海关编号" Then hasDecCol = True
                Next
                If Not hasDecCol Then
                    SetBizStatus("数据输出区不是报关单合并数据——请先执行【获取报关单数据】（获取内容=合并数据）或导入合并导出数据表格，再执行导入转关单数据", True)
                    Return
                End If
            End If
        End If

        Dim settings As New DictionaryCOM()
        Dim lines As String() = txtBizIn.Text.Replace(vbCr, "").Split(New Char() {ControlChars.Lf})
        For Each rawLine As String In lines
            Dim line As String = rawLine.Trim()
            If line = "" Then Continue For
            Dim sepPos As Integer = line.IndexOf("："c)
            If sepPos < 0 Then sepPos = line.IndexOf(":"c)
            If sepPos <= 0 Then Continue For
            Dim key As String = line.Substring(0, sepPos).Trim()
            Dim value As String = BizCleanCycleTail(line.Substring(sepPos + 1).Trim())
            ' Every line with a non-empty key and a non-empty value is passed on as a setting, not
            ' just the keys this method reads itself.
            If key <> "" AndAlso value <> "" Then settings(key) = value
        Next

        Dim rows As List(Of Integer) = OutSelectedRowsAsc()
        If rows.Count = 0 Then
            rows = New List(Of Integer)()
            For idx As Integer = 0 To _outRows.Count - 1
                rows.Add(idx)
            Next
        End If

        Dim colCount As Integer = lvBizOut.Columns.Count
        Dim rowCount As Integer = rows.Count + 1
        ' The Object array is 1-based in both dimensions: row 1 holds the headers and data starts
        ' at row 2. Three selected rows and 10 columns give bounds 1..4 × 1..10. Cells past a
        ' short row's length stay Nothing.
        Dim grid As Array = Array.CreateInstance(GetType(Object), New Integer() {rowCount, colCount}, New Integer() {1, 1})
        For col As Integer = 1 To colCount
            grid(1, col) = lvBizOut.Columns(col - 1).Text
        Next
        For rowNo As Integer = 0 To rows.Count - 1
            Dim rowData As String() = _outRows(rows(rowNo))
            For col As Integer = 1 To colCount
                If col - 1 < rowData.Length Then grid(rowNo + 2, col) = rowData(col - 1)
            Next
        Next

        ' For upload only, the save-path setting must name a template file. A blank value uses the
        ' default template path, and any other path must end in .xlsx or .xls (case-insensitive,
        ' through ToLower).
        If stage = "仅上传模版" Then
            Dim tplPath As String = Convert.ToString(settings("保存路径")).Trim()
            If tplPath = "" OrElse tplPath = "C:\.torvevel\单一窗口平台转关单数据导入模板（2007版）.xlsx" Then
                tplPath = "C:\.torvevel\单一窗口平台转关单数据导入模板（2007版）.xlsx"
            ElseIf Not tplPath.ToLower().EndsWith(".xlsx") AndAlso Not tplPath.ToLower().EndsWith(".xls") Then
                SetBizStatus("仅上传模版时【保存路径：】须填具体模版文件（.xlsx 结尾）——填目录无法定位文件", True)
                Return
            End If
            TransitUploadCore("2", tplPath, useEmbed)
        Else
            SetBizStatus("正在生成转关导入模版（" & CStr(rows.Count) & " 行）…", False)
            Dim outcome As DictionaryCOM = BusinessRunner.SwTransitImportFromOut(grid, settings)
            Dim status As String = Convert.ToString(outcome("status"))
            ' An error status that mentions authorization is replaced by a fixed authorization
            ' message. Any other error status is shown as it is.
            If status.StartsWith("error") Then
                If status.Contains("授权") Then
                    SetBizStatus("授权未通过：本功能需【转关录入软件】授权使用，请联系软件提供方获取授权", True)
                Else
                    SetBizStatus(status, True)
                End If
            Else
                ' The vote count stays 0 when the ticket count is missing or not numeric, and that
                ' 0 is still recorded.
                Dim votes As Integer = 0
                Integer.TryParse(Convert.ToString(outcome("票数")), votes)
                BusinessRunner.RecordBizVotes("转关录入软件", "小助理转关", votes)
                Dim outPath As String = Convert.ToString(outcome("outputPath"))
                SetBizStatus("转关导入模版已生成（票 " & CStr(votes) & "）：" & outPath, False)
                If stage = "两者均做" Then
                    ' The freshly generated file is uploaded straight away. The message box uses
                    ' the information icon only when the upload result starts with "ok".
                    Dim uploadResult As String = TransitUploadCore("2", outPath, useEmbed)
                    Dim message As String = "转关导入模版已生成（票 " & CStr(votes) & "）：" & vbCrLf & outPath & vbCrLf & vbCrLf & uploadResult
                    MessageBox.Show(message, "【导入转关单数据】执行环节=两者均做", MessageBoxButtons.OK, If(uploadResult.StartsWith("ok"), MessageBoxIcon.Information, MessageBoxIcon.Warning))
                Else
                    Dim message As String = "转关导入模版已写入：" & vbCrLf & outPath & vbCrLf & vbCrLf & "票数 " & CStr(votes) & "（提运单 " & Convert.ToString(outcome("提运单数")) & "）" & vbCrLf & "请打开单一窗口【转关录入】页面导入该模版文件。"
                    ' Assembly warnings are added to the message only when the result holds a
                    ' non-empty list.
                    Dim warnings As ListCOM = TryCast(outcome("警告"), ListCOM)
                    If warnings IsNot Nothing AndAlso warnings.Count > 0 Then
                        Dim sb As New System.Text.StringBuilder()
                        For Each item As Object In warnings
                            sb.AppendLine(Convert.ToString(item))
                        Next
                        message = message & vbCrLf & vbCrLf & "组装警告（" & CStr(warnings.Count) & " 条）：" & vbCrLf & sb.ToString()
                    End If
                    MessageBox.Show(message, "【导入转关单数据】", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uploads a template file on its own. It reads the module selection (default "2"), the
    ''' template path and the channel from the input. A channel containing 内嵌 forces the embedded
    ''' browser even if the caller passed False.
    ''' </summary>
    Private Sub Biz_TransitUpload(Optional useEmbed As Boolean = False)
        Dim moduleSel As String = "2"
        Dim tplPath As String = ""
        Dim channel As String = ""
        Try
            Dim lines As String() = txtBizIn.Text.Replace(vbCr, "").Split(New Char() {ControlChars.Lf})
            For Each rawLine As String In lines
                Dim line As String = rawLine.Trim()
                If line = "" Then Continue For
                Dim sepPos As Integer = line.IndexOf("："c)
                If sepPos < 0 Then sepPos = line.IndexOf(":"c)
                If sepPos <= 0 Then Continue For
                Dim key As String = line.Substring(0, sepPos).Trim()
                Dim value As String = BizCleanCycleTail(line.Substring(sepPos + 1).Trim())
                If key.Contains("版块序号") OrElse key.Contains("版块/网址") Then
                    moduleSel = value
                ElseIf key.Contains("模版文件路径") Then
                    tplPath = value
                ElseIf key = "通道" Then
                    channel = value
                End If
            Next
        Catch ex As Exception
        End Try
        ' A blank template path falls back to the same default template used by the upload-only
        ' stage.
        If tplPath.Trim() = "" Then tplPath = "C:\.torvevel\单一窗口平台转关单数据导入模板（2007版）.xlsx"
        If channel.IndexOf("内嵌", StringComparison.Ordinal) >= 0 Then useEmbed = True
        Dim result As String = TransitUploadCore(moduleSel, tplPath, useEmbed)
        ' TransitUploadCore has already reported the status, so only an authorization failure gets
        ' the extra fixed message here.
        If Not result.StartsWith("ok") AndAlso Not result.StartsWith("warn") Then
            If result.Contains("授权") Then SetBizStatus("授权未通过：本功能需【转关录入软件】授权使用，请联系软件提供方获取授权", True)
        End If
    End Sub

    ''' <summary>
    ''' Runs the upload and turns its status dictionary into a prefixed string: "ok:" with the new
    ''' unified number, "warn:" with the status text, or the raw error status. Biz_TransitImport
    ''' checks the "ok" prefix when choosing its message icon.
    ''' </summary>
    Private Function TransitUploadCore(moduleSel As String, tplPath As String, useEmbed As Boolean) As String
        SetBizStatus("正在上传转关导入模版（版块 " & moduleSel & If(useEmbed, "，内嵌浏览器", "，Chrome") & "）…", False)
        Dim outcome As DictionaryCOM = BusinessRunner.SwTransitUploadRun(moduleSel, tplPath, useEmbed)
        Dim status As String = Convert.ToString(outcome("status"))
        ' A successful status without a unified number is downgraded to a warning, because the
        ' outcome cannot be confirmed.
        If status.StartsWith("ok") Then
            Dim unifiedNo As String = Convert.ToString(outcome("统一编号"))
            If unifiedNo <> "" Then
                Try
                    ' A clipboard failure does not fail the upload; the status just leaves out the
                    ' note about the clipboard.
                    My.Computer.Clipboard.SetText(unifiedNo)
                    SetBizStatus("转关模版上传成功（统一编号 " & unifiedNo & "，已复制到剪贴板）", False)
                Catch ex As Exception
                    SetBizStatus("转关模版上传成功（统一编号 " & unifiedNo & "）", False)
                End Try
                Return "ok:自动上传成功，新转关单统一编号=" & unifiedNo
            Else
                SetBizStatus("转关模版上传完成（结果待核）——以弹窗原文为准", True)
                Return "warn:自动上传完成但未见统一编号——以弹窗原文为准"
            End If
        ElseIf status.StartsWith("warn") Then
            SetBizStatus(status, True)
            Return "warn:" & status
        Else
            SetBizStatus(status, True)
            Return status
        End If
    End Function

    ''' <summary>
    ''' Stores the fetch result and display parameters in a closure. The closure's Run is queued on
    ''' the UI thread only when CheckCdpDicStatus accepts the dictionary status, so a rejected fetch
    ''' returns without touching the grid.
    ''' </summary>
    Private Sub OutDecAfterFetch(dic As DictionaryCOM, dataKey As String, titles As String(), what As String, no As String)
        Dim state As New OutDecAfterFetchClosure()
        state.owner = Me
        state.dic = dic
        state.dataKey = dataKey
        state.titles = titles
        state.what = what
        If Not CheckCdpDicStatus(state.dic, state.what, True) Then Return
        RunOnUi(New Action(AddressOf state.Run))
    End Sub

    ''' <summary>
    ''' Sends the action through SafeInvoke, so callers on other threads can update controls.
    ''' </summary>
    Private Sub RunOnUi(act As Action)
        SafeInvoke(act)
    End Sub

    ''' <summary>
    ''' Runs the work synchronously on the calling thread and returns only after it finishes.
    ''' </summary>
    Private Sub RunEmbedBackground(work As Action)
        work.Invoke()
    End Sub

End Class
