Namespace CDPWebSocket
Partial Public Class CDPWebSocket
    Implements ICDPWebSocket

    ''' <summary>解除填单模板工作表保护所用的口令。</summary>
    Private Const SW_FILL_UNPROTECT_PWD As String = "LW"

    ''' <summary>
    ''' 写表前按 spec 对应工作表的保护状态自检，必要时静音解除保护。
    ''' 查不到工作表/未受保护(ProtectContents=False)→快速返回；受保护→Unprotect(SW_FILL_UNPROTECT_PWD)。
    ''' 解除失败记 DebugLog 但不抛。
    ''' </summary>
    ''' <param name="xh">已激活的 ExcelHelper</param>
    ''' <param name="spec">单项 fill 的 vbSheetName 部分（如 "表体数据"/"表体数据!A1"），本方法只看工作表名段</param>
    Private Sub SwFillEnsureUnprotect(xh As ExcelHelper.ExcelHelper, spec As String)
        Try
            ' Only the part before the first "!" names the sheet, so "表体数据!A1" and "表体数据" both
            ' look up 表体数据; a name that is blank after trimming also returns early.
            If xh Is Nothing OrElse String.IsNullOrEmpty(spec) Then Return
            Dim sn As String = spec.Split("!"c)(0).Trim()
            If sn = "" Then Return
            Dim app As Object = Nothing
            Try : app = xh.GetApplication("excel") : Catch : End Try
            If app Is Nothing Then
                DebugLog("[SwFillEnsureUnprotect] 无法获取 Excel Application，跳过保护检测")
                Return
            End If
            Dim target As Object = Nothing
            Dim fuzzy As Object = Nothing
            ' The inner Exit For only leaves the sheet loop, so the check after it is what stops
            ' scanning further workbooks once an exact match is found.
            For Each wb In app.Workbooks
                Dim sheets = wb.Worksheets
                For i As Integer = 1 To sheets.Count
                    Dim cand = sheets.Item(i)
                    Dim cname As String = cand.Name
                    ' A sheet matches on an exact name, a VB Like pattern (so *, ?, # and [ ] in
                    ' sn act as wildcards) or a substring, so "表体" also matches "表体数据". An exact
                    ' match wins; otherwise the first other match in workbook and sheet order is used.
                    If String.Equals(cname, sn, StringComparison.OrdinalIgnoreCase) Then
                        target = cand : Exit For
                    ElseIf fuzzy Is Nothing AndAlso (cname Like sn OrElse cname.IndexOf(sn, StringComparison.OrdinalIgnoreCase) >= 0) Then
                        fuzzy = cand
                    End If
                Next
                If target IsNot Nothing Then Exit For
            Next
            ' fuzzy is only a fallback; for example, sn "表体" with no exact sheet of that name
            ' picks the first sheet containing it, such as 表体数据.
            If target Is Nothing Then target = fuzzy
            If target Is Nothing Then Return
            ' The cache is keyed by the found sheet's workbook (full name) and the sheet name, so a
            ' same-named sheet in another workbook is still checked.
            Dim key As String = CStr(target.Parent.FullName) & "!" & sn
            ' The lock is released between this lookup and the Add calls below, so the protection
            ' check and Unprotect themselves run outside the lock.
            SyncLock _swFillUnprotCache
                If _swFillUnprotCache.Contains(key) Then Return
            End SyncLock
            Dim prot As Boolean = False
            ' A ProtectContents read that throws leaves prot False, so the sheet is treated as
            ' unprotected and cached as such.
            Try : prot = CBool(target.ProtectContents) : Catch : End Try
            If Not prot Then
                SyncLock _swFillUnprotCache
                    _swFillUnprotCache.Add(key)     ' 已无保护，下次直接跳过
                End SyncLock
                Return
            End If
            ' 静音解除受保护工作表（用固定已知口令）
            Try
                ' The key is cached only after Unprotect returns; a throw, such as a password
                ' mismatch, goes to the Catch below instead.
                target.Unprotect(SW_FILL_UNPROTECT_PWD)
                SyncLock _swFillUnprotCache
                    _swFillUnprotCache.Add(key)
                End SyncLock
                DebugLog($"[SwFillEnsureUnprotect] 已用口令解除工作表[{sn}]保护")
            Catch ue As Exception
                DebugLog($"[SwFillEnsureUnprotect] 解除[{sn}]保护失败（口令不符或受限?）: {ue.Message}")
                ' 记录解除失败的工作表
                SyncLock _swFillUnprotCache
                    ' The "::failed" key is never matched by the lookup above, so a sheet that
                    ' failed to unprotect is tried again on the next call.
                    If Not _swFillUnprotCache.Contains(key) Then _swFillUnprotCache.Add(key & "::failed")
                End SyncLock
            End Try
        Catch ex As Exception
            ' Any other failure, such as a COM error while walking workbooks, is logged and not
            ' rethrown.
            DebugLog($"[SwFillEnsureUnprotect] 异常: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Fill 写入完成后静音保存工作簿。
    ''' 目标工作簿按 fillSpecs 首个非"-"且含"!"的 vbSheetName 工作表段(sn)在所有工作簿解析，回退 ActiveWorkbook。
    ''' DisplayAlerts 临时关闭并在 Finally 恢复，避免弹窗。
    ''' Save 失败仅记 DebugLog 不抛（返回 False），不影响已完成的写入结果。
    ''' </summary>
    ''' <returns>True=已执行保存；False=无目标工作簿或出错</returns>
    Private Function SwFillAutoSaveWorkbook(xh As ExcelHelper.ExcelHelper, fillSpecs As String()) As Boolean
        Try
            If xh Is Nothing Then Return False
            Dim app As Object = Nothing
            Try : app = xh.GetApplication("excel") : Catch : End Try
            If app Is Nothing Then
                DebugLog("[SwFillAutoSaveWorkbook] 无法获取 Excel Application")
                Return False
            End If
            ' 目标工作簿：取 fillSpecs 首个非"-"的工作表段(sn)，在所有工作簿按 sn 解析；解析不到则回退 ActiveWorkbook
            Dim target As Object = Nothing
            ' Specs are tried in order, and the first whose sheet name resolves picks the
            ' workbook; e.g. {"-", "表体数据!A1", "合并导出数据!A1"} skips "-" and saves the workbook
            ' holding 表体数据. Unlike SwFillEnsureUnprotect, a spec without "!" is skipped here.
            For Each spec In fillSpecs
                If spec Is Nothing OrElse spec = "-" OrElse Not spec.Contains("!") Then Continue For
                Dim sn As String = spec.Split("!"c)(0).Trim()
                If sn = "" Then Continue For
                ' The match yields the containing workbook rather than the sheet, and fuzzy is
                ' reset per spec, so a wildcard or substring hit only counts for the spec that
                ' produced it.
                Dim fuzzy As Object = Nothing
                Try
                    For Each wb In app.Workbooks
                        Dim sheets = wb.Worksheets
                        For i As Integer = 1 To sheets.Count
                            Dim cand = sheets.Item(i)
                            Dim cname As String = cand.Name
                            If String.Equals(cname, sn, StringComparison.OrdinalIgnoreCase) Then
                                target = wb : Exit For
                            ElseIf fuzzy Is Nothing AndAlso (cname Like sn OrElse cname.IndexOf(sn, StringComparison.OrdinalIgnoreCase) >= 0) Then
                                fuzzy = wb
                            End If
                        Next
                        If target IsNot Nothing Then Exit For
                    Next
                Catch : End Try
                If target Is Nothing Then target = fuzzy
                If target IsNot Nothing Then Exit For
            Next
            If target Is Nothing Then
                ' When no spec resolves, whichever workbook is active gets saved.
                Try : target = app.ActiveWorkbook : Catch : End Try
            End If
            If target Is Nothing Then Return False
            ' 临时禁用 Excel 弹窗，保存后恢复
            Dim prevDA As Object = True
            Try : prevDA = app.DisplayAlerts : app.DisplayAlerts = False : Catch : End Try
            Try
                ' A failed Save returns False, but the data already written stays in the open
                ' workbook.
                target.Save()                                ' 静音保存
                Return True
            Catch ex As Exception
                DebugLog($"[SwFillAutoSaveWorkbook] 保存失败: {ex.Message}")
                Return False
            Finally
                ' Runs after both the success and the failure return, so DisplayAlerts gets its
                ' prior value back either way.
                Try : app.DisplayAlerts = prevDA : Catch : End Try
            End Try
        Catch ex As Exception
            DebugLog($"[SwFillAutoSaveWorkbook] 异常: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' 遍历 3 段 fill 写表（段="-" 跳过；SwFillEnsureUnprotect 保护自检后写入，再统一行高）。
    ''' </summary>
    ''' <param name="xh">已激活的 ExcelHelper</param>
    ''' <param name="detailResult">导出的 Result，从中按段取行集写入</param>
    ''' <param name="fillSpecs">第一段/第二段/第三段的 vbSheetName，段可为 "-"</param>
    ''' <returns>失败描述；成功返回 ""</returns>
    Private Function SwTraverseFillSheet(xh As ExcelHelper.ExcelHelper, detailResult As DictionaryCOM.DictionaryCOM, fillSpecs As String()) As String
        Try
            If xh Is Nothing OrElse detailResult Is Nothing Then Return "填表组件未初始化"
            ' kinds and kindNames line up by index with fillSpecs: 0 header, 1 body, 2 merge.
            ' fillSpecs must hold at least three entries, or the index error is caught below and
            ' reported as 填表异常.
            Dim kinds As String() = {"header2D", "body2D", "merge2D"}
            Dim kindNames As String() = {"表头", "表体", "合并"}
            For k As Integer = 0 To 2
                Dim spec As String = fillSpecs(k)
                If spec = "-" Then Continue For
                ' Errors from the unprotect check are ignored, so the write is still attempted.
                Try : SwFillEnsureUnprotect(xh, spec) : Catch : End Try
                Dim rows As Object = Nothing
                ' A missing key in detailResult leaves rows Nothing, and that segment is skipped,
                ' not treated as an error.
                Try : rows = detailResult(kinds(k)) : Catch : End Try
                If rows Is Nothing Then Continue For
                ' The first failed write returns at once, so later segments are not written.
                If Not xh.WriteDataToCell(rows, spec, False, False, True) Then
                    Return kindNames(k) & "写入失败(请检查目标表[" & spec & "]是否存在)"
                End If
                ' Row heights use the bare sheet name, and errors there are ignored because the
                ' data is already written.
                Try : SwFillNormalizeRowHeight(xh, spec.Split("!"c)(0).Trim(), rows, Nothing) : Catch : End Try
            Next
            Return ""
        Catch ex As Exception
            Return "填表异常: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' 按工作表名取列数阈值："表头数据"=80、"表体数据"=46、"合并导出数据"=120，其他=0（无法判别）。
    ''' </summary>
    Private Shared Function SwFillColThreshold(sheetName As String) As Integer
        ' If(sheetName, "") turns Nothing into "", which falls through to 0; other names are
        ' trimmed and must match exactly.
        Select Case If(sheetName, "").Trim()
            Case "表头数据" : Return 80
            Case "表体数据" : Return 46
            Case "合并导出数据" : Return 120
            Case Else : Return 0
        End Select
    End Function

    ''' <summary>
    ''' 取单个工作表首行"末非空列列号"经阈值判别业务类型："dec"=列数达阈值、"invt"=未达阈值、""=无法判别。
    ''' </summary>
    Private Shared Function SwFillSheetKindByCols(ws As Object) As String
        Try
            ' -4159 is Excel's xlToLeft, so this moves left from row 1's last column to the last
            ' non-empty cell and reads its column number; an empty row gives 1.
            Dim nc As Integer = ws.Cells(1, ws.Columns.Count).End(-4159).Column
            Dim th As Integer = SwFillColThreshold(CStr(ws.Name))
            ' Unknown sheets (threshold 0) and rows with at most one used column give "". For
            ' example, 表体数据 with last column 50 gives "dec" because 50 >= 46, and with 30 it gives
            ' "invt".
            If th = 0 OrElse nc <= 1 Then Return ""
            Return If(nc >= th, "dec", "invt")
        Catch : Return "" : End Try
    End Function

    ''' <summary>
    ''' 解析 fill 目标工作簿（按 sheetName）：仅 1 簿含该表直接取；多簿同名时先查缓存的业务类型，
    ''' 无命中则对每簿的该表按列数判别并缓存（key=工作簿名）。
    ''' 返回 Workbook 对象；异常或未命中返回 Nothing。
    ''' </summary>
    Private Function SwFillResolveTargetWb(xh As ExcelHelper.ExcelHelper, sheetName As String, bizKind As String) As Object
        Try
            Dim app As Object = Nothing
            Try : app = xh.GetApplication("excel") : Catch : End Try
            If app Is Nothing OrElse sheetName = "" Then Return Nothing
            Dim cand As New List(Of Object)()
            ' Each workbook is added at most once, since the sheet loop exits on the first
            ' case-insensitive exact match; no wildcard or substring matching is used here.
            For Each wb In app.Workbooks
                For i As Integer = 1 To wb.Worksheets.Count
                    Dim ws = wb.Worksheets.Item(i)
                    If String.Equals(CStr(ws.Name), sheetName, StringComparison.OrdinalIgnoreCase) Then
                        cand.Add(wb) : Exit For
                    End If
                Next
            Next
            If cand.Count = 0 Then Return Nothing
            If cand.Count = 1 Then Return cand(0)       ' 仅 1 簿含该表，不必判别
            ' 多簿同名：先查缓存，再逐簿按列数判别
            For Each c In cand
                Dim ct As String = Nothing
                ' Cached kinds for all candidates are checked before any columns are counted; the
                ' key is the workbook's Name, not its FullName.
                If _swFillWbKindCache.TryGetValue(CStr(c.Name), ct) AndAlso ct = bizKind Then Return c
            Next
            For Each c In cand
                Dim sheet As Object = Nothing
                For i As Integer = 1 To c.Worksheets.Count
                    Dim ws = c.Worksheets.Item(i)
                    If String.Equals(CStr(ws.Name), sheetName, StringComparison.OrdinalIgnoreCase) Then
                        sheet = ws : Exit For
                    End If
                Next
                ' A workbook whose kind cannot be told is skipped and left out of the cache.
                Dim k As String = SwFillSheetKindByCols(sheet)
                If k = "" Then Continue For
                ' Every classified workbook is cached, even one of the other kind, so a later call
                ' asking for that kind can hit the cache.
                _swFillWbKindCache(CStr(c.Name)) = k
                If k = bizKind Then Return c
            Next
            ' Reached when every candidate is cached or classified as another kind, or cannot be
            ' classified.
            DebugLog($"[SwFillResolveTargetWb] [{sheetName}] 多簿同名且列数判别均未命中 {bizKind}")
            Return Nothing
        Catch ex As Exception
            DebugLog($"[SwFillResolveTargetWb] 异常: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 在指定目标工作簿内按工作表名定位，检测 ProtectContents，受保护则 Unprotect(SW_FILL_UNPROTECT_PWD)。
    ''' 解除失败记 DebugLog 但不抛。
    ''' </summary>
    ''' <param name="wb">目标工作簿 Workbook 对象，Nothing 则直接返回</param>
    ''' <param name="sheetName">目标工作表名</param>
    Private Sub SwFillEnsureUnprotectInWb(wb As Object, sheetName As String)
        Try
            ' Nothing is cached here, so each call reads ProtectContents again.
            If wb Is Nothing OrElse sheetName = "" Then Return
            Dim target As Object = Nothing
            For i As Integer = 1 To wb.Worksheets.Count
                Dim cand = wb.Worksheets.Item(i)
                If String.Equals(CStr(cand.Name), sheetName, StringComparison.OrdinalIgnoreCase) Then
                    target = cand : Exit For
                End If
            Next
            If target Is Nothing Then Return
            Dim prot As Boolean = False
            ' A failed ProtectContents read counts as unprotected, and the method returns without
            ' trying Unprotect.
            Try : prot = CBool(target.ProtectContents) : Catch : End Try
            If Not prot Then Return
            Try
                ' A failure here is logged with the workbook and sheet names and then swallowed.
                target.Unprotect(SW_FILL_UNPROTECT_PWD)
                DebugLog($"[SwFillEnsureUnprotectInWb] 已解除[{CStr(wb.Name)}!{sheetName}]保护")
            Catch ue As Exception
                DebugLog($"[SwFillEnsureUnprotectInWb] 解除[{CStr(wb.Name)}!{sheetName}]保护失败（口令不符或受限?）: {ue.Message}")
            End Try
        Catch ex As Exception
            DebugLog($"[SwFillEnsureUnprotectInWb] 异常: {ex.Message}")
        End Try
    End Sub

End Class
End Namespace
