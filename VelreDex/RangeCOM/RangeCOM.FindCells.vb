' Finds cells whose text matches a search value inside an Excel range wrapper, and turns several
' kinds of anchor into the range to search. FindCells checks that a range and search text exist.
' In first/last mode it stops at one hit, searching area by area through
' FindFirstCell/FindLastCell; otherwise it gathers every match position into one list and hands it
' to a Build*Result method chosen by returnMode. FindCell runs ResolveAnchorToRange to get a
' search range and an optional column restriction, then calls FindCells on that range.
' TryCrossSheetFlexPick reads "[book]sheet!spec" text against another sheet, using
' SheetNameMatches to check the resolved sheet name. Areas collections and resolved sheet objects
' are released on each exit path.
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

Namespace RangeCOM

    Partial Public Class RangeCOM

        ''' <summary>
        ''' returnMode sets the result shape. "first"/"last" return a RangeCOM. "dict", "range" and
        ''' "union" return the matching Build*Result output, and any other value is built as "dict".
        ''' On failure, "dict" and "range" give an empty ListCOM and every other mode gives an empty
        ''' RangeCOM, so callers never receive Nothing.
        ''' </summary>
        Public Function FindCells(what As String, Optional searchCols As Object = Nothing, Optional searchRows As Object = Nothing, Optional matchMode As String = "contains", Optional ignoreCase As Boolean = True, Optional absoluteCoords As Boolean = False, Optional maxCount As Integer = 0, Optional returnMode As String = "first") As Object Implements IRangeCOM.FindCells
            ' Case and surrounding spaces are ignored, so " First " selects first mode, and a
            ' blank value falls back to "first".
            Dim rm As String = returnMode.Trim().ToLower()
            If rm = "" Then rm = "first"

            ' When no range is held yet, EnsureRange gets a chance to obtain one; only if that
            ' fails is the mode-shaped empty result returned.
            If _range Is Nothing Then
                If Not EnsureRange() Then
                    If rm = "dict" OrElse rm = "range" Then
                        Return New ListCOM.ListCOM()
                    Else
                        Return New RangeCOM(Nothing)
                    End If
                End If
            End If

            ' A null or empty search value matches nothing, so the empty result is returned before
            ' any COM call.
            If String.IsNullOrEmpty(what) Then
                If rm = "dict" OrElse rm = "range" Then
                    Return New ListCOM.ListCOM()
                Else
                    Return New RangeCOM(Nothing)
                End If
            End If

            Try
                ' More than one area means a non-contiguous range; in that case each area is
                ' searched through its own temporary wrapper instead of through Me.
                Dim areaCount As Integer = GetAreaCount()

                '========================================================
                ' first/last 模式：找到一个就返回
                ' dict/range/union 模式：收集所有匹配
                '========================================================
                If rm = "first" Then
                    '--- first 模式 ---
                    If areaCount > 1 Then
                        ' The Areas collection is fetched once and released on both exits: the
                        ' early return on a hit and the fall-through after the loop.
                        Dim areasColl As Object = _range.Areas
                        Dim cnt As Integer = areaCount
                        For ai As Integer = 1 To cnt
                            Dim oneArea As Object = areasColl.Item(ai)
                            Dim subRc As New RangeCOM(oneArea)
                            ' The temporary wrapper is disposed as soon as its search returns,
                            ' whether or not it found anything.
                            Dim found As RangeCOM = FindFirstCell(subRc, what, searchCols, searchRows, matchMode, ignoreCase, absoluteCoords)
                            subRc.Dispose()
                            ' Areas are visited from 1 upward and the loop returns at the first
                            ' non-empty hit. For example, with A1:A5 and C1:C5 both matching, the
                            ' hit from A1:A5 is returned.
                            If found IsNot Nothing AndAlso Not found.IsEmptyRange() Then
                                Try : ReleaseComObjectInternal(areasColl) : Catch : End Try
                                Return found
                            End If
                        Next
                        Try : ReleaseComObjectInternal(areasColl) : Catch : End Try
                        ' No area produced a hit, so an empty wrapper is returned rather than
                        ' Nothing.
                        Return New RangeCOM(Nothing)
                    End If

                    Dim result As RangeCOM = FindFirstCell(Me, what, searchCols, searchRows, matchMode, ignoreCase, absoluteCoords)
                    ' A Nothing from FindFirstCell is turned into an empty RangeCOM, keeping the
                    ' never-Nothing contract.
                    Return If(result, New RangeCOM(Nothing))

                ElseIf rm = "last" Then
                    '--- last 模式 ---
                    If areaCount > 1 Then
                        Dim areasColl As Object = _range.Areas
                        Dim cnt As Integer = areaCount
                        '逆序遍历区域
                        For ai As Integer = cnt To 1 Step -1
                            Dim oneArea As Object = areasColl.Item(ai)
                            Dim subRc As New RangeCOM(oneArea)
                            Dim found As RangeCOM = FindLastCell(subRc, what, searchCols, searchRows, matchMode, ignoreCase, absoluteCoords)
                            subRc.Dispose()
                            If found IsNot Nothing AndAlso Not found.IsEmptyRange() Then
                                Try : ReleaseComObjectInternal(areasColl) : Catch : End Try
                                Return found
                            End If
                        Next
                        Try : ReleaseComObjectInternal(areasColl) : Catch : End Try
                        Return New RangeCOM(Nothing)
                    End If

                    ' Single-area last search runs on Me directly; a Nothing result becomes an
                    ' empty RangeCOM below.
                    Dim result As RangeCOM = FindLastCell(Me, what, searchCols, searchRows, matchMode, ignoreCase, absoluteCoords)
                    Return If(result, New RangeCOM(Nothing))

                Else
                    '--- dict / range / union 模式（或默认 dict） ---
                    Dim allPositions As New List(Of Integer())()
                    ' Holds the per-area wrappers created while positions are collected from a
                    ' multi-area range.
                    Dim areaRangeComs As New List(Of RangeCOM)()

                    If areaCount > 1 Then
                        Dim areasColl As Object = _range.Areas
                        For ai As Integer = 1 To areaCount
                            Dim oneArea As Object = areasColl.Item(ai)
                            Dim subRc As New RangeCOM(oneArea)
                            areaRangeComs.Add(subRc)
                            ' Every area appends into the same allPositions list, so positions
                            ' from all areas end up in one result.
                            CollectMatchPositions(subRc, what, searchCols, searchRows, matchMode, ignoreCase, absoluteCoords, maxCount, allPositions)
                            ' maxCount 0 means no cap. With maxCount 3 and three positions already
                            ' collected from area 1, the remaining areas are not scanned.
                            If maxCount > 0 AndAlso allPositions.Count >= maxCount Then Exit For
                        Next
                        Try : ReleaseComObjectInternal(areasColl) : Catch : End Try
                    Else
                        CollectMatchPositions(Me, what, searchCols, searchRows, matchMode, ignoreCase, absoluteCoords, maxCount, allPositions)
                    End If

                    If rm = "dict" Then
                        ' Each builder receives the parent _range rather than a per-area wrapper,
                        ' so positions from every area are interpreted against one range.
                        Return BuildDictResult(allPositions, _range, absoluteCoords)
                    ElseIf rm = "range" Then
                        Return BuildRangeListResult(allPositions, _range)
                    ElseIf rm = "union" Then
                        Return BuildUnionResult(allPositions, _range)
                    Else
                        ' Any unrecognised mode, such as "all", is built the same way as "dict".
                        Return BuildDictResult(allPositions, _range, absoluteCoords)
                    End If
                End If

            Catch ex As Exception
                ' Errors are only logged to the console; the caller gets the empty result for its
                ' mode, never an exception.
                Console.WriteLine("[RangeCOM.FindCells] 异常: " & ex.Message)
                If rm = "dict" OrElse rm = "range" Then
                    Return New ListCOM.ListCOM()
                Else
                    Return New RangeCOM(Nothing)
                End If
            End Try
        End Function

        '==================== FindCell（统一包装入口）====================
        ' 解析 anchor 后交由 FindCells 搜索并返回结果
        '==================================================================
        '   anchorCell: 锚定单元格（字符串/RangeCOM/Nothing=全范围）
        '   colSpec:    列限定（字符串列号或RangeCOM列范围）
        Public Function FindCell(what As String, Optional anchorCell As Object = Nothing, Optional colSpec As Object = Nothing,
                                 Optional matchMode As String = "contains", Optional ignoreCase As Boolean = True,
                                 Optional returnMode As String = "first") As Object Implements IRangeCOM.FindCell
            Try
                Dim anchorRc As RangeCOM = Nothing
                Dim resolvedColSpec As Object = colSpec
                ' ResolveAnchorToRange can replace resolvedColSpec when the caller passed none and
                ' the anchor text carries a non-A1 suffix such as "Sheet1!C".
                ResolveAnchorToRange(anchorCell, anchorRc, resolvedColSpec)
                ' An anchor that cannot be resolved ends the search with the mode-shaped empty
                ' result, because FindCells is never reached.
                If anchorRc Is Nothing OrElse anchorRc.IsEmptyRange() Then
                    Dim rm As String = returnMode.Trim().ToLower()
                    If rm = "dict" OrElse rm = "range" Then Return New ListCOM.ListCOM()
                    Return New RangeCOM(Nothing)
                End If
                ' Only the column restriction is passed on; searchRows, absoluteCoords and
                ' maxCount keep the FindCells defaults.
                Return anchorRc.FindCells(what, searchCols:=resolvedColSpec, matchMode:=matchMode, ignoreCase:=ignoreCase, returnMode:=returnMode)
            Catch ex As Exception
                Console.WriteLine("[RangeCOM.FindCell] 异常: " & ex.Message)
                Dim rm2 As String = returnMode.Trim().ToLower()
                If rm2 = "dict" OrElse rm2 = "range" Then Return New ListCOM.ListCOM()
                Return New RangeCOM(Nothing)
            End Try
        End Function

        ''' <summary>
        ''' 判断从 GetQueryNames 返回的 actual 是否与请求的 requested 工作表名一致。
        ''' 三级匹配：精确 → Like（? 和 * 通配符）→ 包含。
        ''' </summary>
        Private Function SheetNameMatches(requested As String, actual As String) As Boolean
            ' An empty name on either side never matches. In the Like tier, # matches one digit
            ' and [..] a character list, so a requested name containing those characters is read
            ' as a pattern.
            If String.IsNullOrEmpty(requested) OrElse String.IsNullOrEmpty(actual) Then Return False
            '1以文本相等忽略大小写
            If String.Equals(actual, requested, StringComparison.OrdinalIgnoreCase) Then Return True
            '2Like 通配符（? 和 *）
            If actual Like requested Then Return True
            '3包含（实得表名含请求片段）
            If actual.IndexOf(requested, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            ' Reached only when all three tiers miss; for example, requested "Data" against
            ' "RawData1" already succeeded in the containment tier, while "Sales" against "Cost"
            ' ends here.
            Return False
        End Function

        ''' <summary>
        ''' FindCells 的跨表柔性子路径分发：尝试将 "[工作簿]表名!定位片段" 解释为
        ''' 目标工作簿目标表的柔性定位并返回 RangeCOM。
        ''' 覆盖场景：宠物Excel!C列 / 宠物Excel!3:10 / 宠物Excel!ABC123:XYZ789 等
        ''' 带后缀且 arg 非空（spec 不以"查"开头）时本方法返回 Nothing，
        ''' 以指示"无法在此处裁定，交由上层"。
        ''' </summary>
        Private Function TryCrossSheetFlexPick(s As String, ByVal arg As Object, includeHeader As Boolean, rMode As Integer) As RangeCOM
            ' Three outcomes: a filled RangeCOM on success; an empty RangeCOM when the target is
            ' definitely absent (guard miss, selection keywords); Nothing when the decision is
            ' left to the caller or an error occurred.
            Try
                ' LastIndexOf splits on the final '!'. A value of 0 or less means there is no '!'
                ' or the text starts with it, and both are rejected.
                Dim sepIdx As Integer = s.LastIndexOf("!"c)
                If sepIdx <= 0 Then Return Nothing
                Dim sheetPart As String = s.Substring(0, sepIdx).Trim()
                Dim rangeSpec As String = s.Substring(sepIdx + 1).Trim()
                If sheetPart = "" Then Return Nothing

                Dim wbStr As String = ""
                Dim shName As String = sheetPart
                ' "[Book1]Sheet2!B:C" yields wbStr "Book1", shName "Sheet2" and rangeSpec "B:C".
                ' Without a closing bracket, the whole sheet part, including "[", stays as the
                ' sheet name.
                If sheetPart.StartsWith("[") Then
                    Dim cb As Integer = sheetPart.IndexOf("]"c)
                    If cb > 0 Then
                        wbStr = sheetPart.Substring(1, cb - 1)
                        shName = sheetPart.Substring(cb + 1).Trim()
                    End If
                End If
                If shName = "" Then Return Nothing

                '数字序号的表跳过表名守卫
                Dim shNumber As Integer
                ' A purely numeric sheet name such as "2" skips the name guard entirely.
                If Not Integer.TryParse(shName, shNumber) Then
                    '表名必须在目标簿中可解析（用户已明确指定跨表）
                    Dim rsCrossGuard As Object = Nothing
                    Try
                        ' When the first lookup returns Nothing, it is retried once after a 500 ms
                        ' pause.
                        rsCrossGuard = ResolveSheet("excel", wbStr, shName)
                        If rsCrossGuard Is Nothing Then
                            System.Threading.Thread.Sleep(500)
                            rsCrossGuard = ResolveSheet("excel", wbStr, shName)
                        End If
                        Dim crossHit As Boolean = False, crossMatchedName As String = ""
                        If rsCrossGuard IsNot Nothing Then
                            Try
                                ' If reading Name throws, crossHit stays False and the guard
                                ' treats the sheet as not found.
                                crossMatchedName = rsCrossGuard.Name
                                crossHit = SheetNameMatches(shName, crossMatchedName)
                            Catch
                            End Try
                        End If
                        If crossHit AndAlso Not String.Equals(crossMatchedName, shName, StringComparison.OrdinalIgnoreCase) Then
                            Console.WriteLine($"[TryCrossSheetFlexPick] 表名模糊命中: 请求'{shName}' 实得'{crossMatchedName}'（wb='{wbStr}'）")
                        End If
                        ' A guard miss is reported as a definitive empty range, unlike the Nothing
                        ' returns that defer to the caller.
                        If Not crossHit Then
                            Console.WriteLine($"[TryCrossSheetFlexPick] 错表守卫: 目标表 '{shName}' 三级匹配无命中（精确/Like/包含，wb='{wbStr}'），跨表 spec 返回空")
                            Return New RangeCOM(Nothing)
                        End If
                    Finally
                        ' The guard's sheet object is released on every path; later branches
                        ' resolve the sheet again on their own.
                        If rsCrossGuard IsNot Nothing Then
                            Try : ReleaseComObjectInternal(rsCrossGuard) : Catch : End Try
                        End If
                    End Try
                End If

                '空 rangeSpec：表引用无后缀
                If rangeSpec = "" Then
                    '传入 arg 时按列引用处理
                    Dim emptyArg As String = ""
                    ' arg is consumed here and cleared, so its text is read once as a column
                    ' reference for a suffix-less sheet reference.
                    If arg IsNot Nothing Then
                        emptyArg = Trim(CStr(arg))
                        arg = Nothing
                    End If
                    If emptyArg = "" Then
                        Dim rmEmptyHdr As String = ""
                        ' rMode 1 maps to "first", 2 to "last", and any other value to "", which
                        ' is passed to PickRange as the return mode.
                        If rMode = 1 Then rmEmptyHdr = "first"
                        If rMode = 2 Then rmEmptyHdr = "last"
                        Console.WriteLine($"[TryCrossSheetFlexPick] 空后缀: {shName}! → 整表")
                        ' An empty spec handed to PickRange selects the whole target sheet.
                        Return PickRange("", Nothing, wbStr, shName, includeHeader, False, Nothing, "same", rmEmptyHdr, False)
                    Else
                        Console.WriteLine($"[TryCrossSheetFlexPick] 空后缀+arg: {shName}! → 列引用={emptyArg}")
                        ' The target sheet's data range is built first, and the arg text (for
                        ' example "C") picks columns from it.
                        Dim rcBaseAW As RangeCOM = FromDataRange(1, 1, "excel", wbStr, shName, 0, 0)
                        If rcBaseAW Is Nothing OrElse rcBaseAW.IsEmptyRange() Then Return New RangeCOM(Nothing)
                        Dim colResAW As RangeCOM = rcBaseAW.GetColumns(emptyArg, "", "")
                        Return If(colResAW, New RangeCOM(Nothing))
                    End If
                End If

                '带具体后缀：非 null arg 会自循环匹配 → 由上层处理
                If arg IsNot Nothing AndAlso Not rangeSpec.StartsWith("查") Then Return Nothing

                '非 null arg 且 spec 以"查"开头时继续向下处理（A1 / 专属分支）
                Dim isA1Spec As Boolean = Regex.IsMatch(rangeSpec, "^[A-Za-z]+[0-9]+$")
                Dim isA1RangeSpec As Boolean = False
                ' Both the ASCII and the full-width colon count as separators, so "F7：F11" is
                ' recognised as an A1 range just like "F7:F11".
                Dim partsSpec() As String = rangeSpec.Split(New Char() {":"c, "："c})
                If partsSpec.Length = 2 AndAlso Regex.IsMatch(partsSpec(0).Trim(), "^[A-Za-z]+[0-9]+$") AndAlso Regex.IsMatch(partsSpec(1).Trim(), "^[A-Za-z]+[0-9]+$") Then
                    isA1RangeSpec = True
                End If

                '--- A1直解分支 ---
                '单个A1地址（F7）或A1区间（F7:F11）的跨表调用直接 sheet.Range() 解析。
                If isA1Spec OrElse isA1RangeSpec Then
                    ' The full-width colon is normalised so sheet.Range receives a standard
                    ' address.
                    Dim normSpec As String = rangeSpec.Replace("："c, ":"c)
                    Dim rsA1 As Object = Nothing
                    Try
                        rsA1 = ResolveSheet("excel", wbStr, shName)
                        If rsA1 Is Nothing Then
                            System.Threading.Thread.Sleep(500)
                            rsA1 = ResolveSheet("excel", wbStr, shName)
                        End If
                        If rsA1 IsNot Nothing Then
                            Dim a1ShName As String = rsA1.Name
                            ' A name mismatch triggers one more lookup after 300 ms; if the name
                            ' still fails all three tiers, Nothing is returned.
                            If Not SheetNameMatches(shName, a1ShName) Then
                                '表名不匹配时释放后重试
                                Console.WriteLine($"[TryCrossSheetFlexPick] A1直解表名不匹配(三级): 请求'{shName}' 实得'{a1ShName}'，重试")
                                ReleaseComObjectInternal(rsA1)
                                rsA1 = Nothing
                                System.Threading.Thread.Sleep(300)
                                rsA1 = ResolveSheet("excel", wbStr, shName)
                                If rsA1 IsNot Nothing Then a1ShName = rsA1.Name
                                If rsA1 Is Nothing OrElse Not SheetNameMatches(shName, a1ShName) Then
                                    Console.WriteLine($"[TryCrossSheetFlexPick] A1直解失败: 目标表 '{shName}' 不可达（实得: {a1ShName}）")
                                    If rsA1 IsNot Nothing Then
                                        Try : ReleaseComObjectInternal(rsA1) : Catch : End Try
                                    End If
                                    Return Nothing
                                End If
                            End If
                            If Not String.Equals(a1ShName, shName, StringComparison.OrdinalIgnoreCase) Then
                                Console.WriteLine($"[TryCrossSheetFlexPick] A1直解模糊命中: 请求'{shName}' 实得'{a1ShName}'")
                            End If
                        Else
                            Console.WriteLine($"[TryCrossSheetFlexPick] A1直解失败: 找不到工作表 '{shName}' (wb='{wbStr}')")
                            Return Nothing
                        End If
                        ' The Range object goes into the returned wrapper, while the sheet object
                        ' itself is released in the Finally block.
                        Dim rngObj As Object = rsA1.Range(normSpec)
                        Console.WriteLine($"[TryCrossSheetFlexPick] A1直解命中: {shName}!{normSpec}")
                        Return New RangeCOM(rngObj)
                    Catch ex As Exception
                        Console.WriteLine($"[TryCrossSheetFlexPick] A1直解异常: {ex.Message} (spec={s})")
                        ' Any COM error in the A1 branch returns Nothing, deferring the decision
                        ' to the caller.
                        Return Nothing
                    Finally
                        If rsA1 IsNot Nothing Then
                            Try : ReleaseComObjectInternal(rsA1) : Catch : End Try
                        End If
                    End Try
                End If

                Dim low As String = rangeSpec.ToLowerInvariant()
                ' Selection and host keywords have no meaning for another sheet, so they give a
                ' definitive empty result.
                If low = "active" OrElse low = "selection" OrElse low = "选择" OrElse low = "选择行" OrElse low = "selrow" OrElse low = "选择列" OrElse low = "selcol" OrElse low = "excel" OrElse low = "wps" Then Return New RangeCOM(Nothing)

                ' Every later branch works relative to the target sheet's data range. When that
                ' range is unavailable, Nothing defers to the caller.
                Dim rcBase As RangeCOM = FromDataRange(1, 1, "excel", wbStr, shName, 0, 0)
                If rcBase Is Nothing OrElse rcBase.IsEmptyRange() Then Return Nothing

                ' Text made only of digits, '-', ':' and ',' (for example "3:10" or "2,5") is a
                ' row spec; a header row may then be added according to includeHeader.
                If Regex.IsMatch(rangeSpec, "^[-\d:,]+$") Then
                    Dim rowsRes As RangeCOM = rcBase.GetRows(rangeSpec, "", "")
                    If rowsRes Is Nothing OrElse rowsRes.IsEmptyRange() Then Return New RangeCOM(Nothing)
                    Return rcBase.ApplyIncludeHeaderIfNeeded(rowsRes, includeHeader)
                End If

                ' One to three letters, optionally followed by a second group, is a column spec
                ' such as "C" or "B:D"; "ABC123" fails this test.
                If Regex.IsMatch(rangeSpec, "^[A-Za-z]{1,3}(:[A-Za-z]{1,3})?$") Then
                    Return rcBase.GetColumns(rangeSpec, "", "")
                End If

                Dim rmEmpty As String = ""
                If rMode = 1 Then rmEmpty = "first"
                If rMode = 2 Then rmEmpty = "last"
                ' Any remaining spec goes to PickRange together with arg and the mapped return
                ' mode; a Nothing result becomes an empty RangeCOM.
                Dim res As RangeCOM = rcBase.PickRange(rangeSpec, arg, wbStr, shName, includeHeader, False, Nothing, "same", rmEmpty, False)
                Return If(res, New RangeCOM(Nothing))
            Catch ex As Exception
                ' Errors are logged, and Nothing is returned so the caller can still try its own
                ' handling.
                Console.WriteLine("[TryCrossSheetFlexPick] 异常: " & ex.Message)
                Return Nothing
            End Try
        End Function

        '将 anchor（Nothing/字符串/RangeCOM/COM Range）解析为搜索范围，必要时补充列限定
        Private Sub ResolveAnchorToRange(anchor As Object, ByRef rc As RangeCOM, ByRef colSpec As Object)
            ' A missing anchor and empty anchor text both give the same default Excel data range.
            If anchor Is Nothing Then
                rc = FromDataRange(1, 1, "excel", "", "", 0, 0)
            ElseIf TypeOf anchor Is String Then
                Dim anchorStr As String = CStr(anchor).Trim()
                If String.IsNullOrEmpty(anchorStr) Then
                    rc = FromDataRange(1, 1, "excel", "", "", 0, 0)
                ElseIf anchorStr.Equals("excel", StringComparison.OrdinalIgnoreCase) OrElse anchorStr.Equals("wps", StringComparison.OrdinalIgnoreCase) Then
                    rc = FromDataRange(1, 1, anchorStr, "", "", 0, 0)
                Else
                    Dim sepIdx As Integer = anchorStr.LastIndexOf("!"c)
                    If sepIdx >= 0 Then
                        Dim sheetPart As String = anchorStr.Substring(0, sepIdx)
                        Dim rangeSpec As String = anchorStr.Substring(sepIdx + 1)
                        Dim wbStr As String = ""
                        Dim shName As String = sheetPart
                        If sheetPart.StartsWith("[") Then
                            Dim cb As Integer = sheetPart.IndexOf("]"c)
                            If cb > 0 Then
                                wbStr = sheetPart.Substring(1, cb - 1)
                                shName = sheetPart.Substring(cb + 1)
                            End If
                        End If
                        ' A colon suffix made of two A1 cells is opened as an address from the
                        ' full anchor text. Any other colon suffix, such as "Sheet1!B:D", becomes
                        ' the column restriction ("B:D") and the sheet's data range is searched.
                        If rangeSpec.Contains(":") OrElse rangeSpec.Contains("：") Then
                            Dim parts() As String = rangeSpec.Split(New Char() {":"c, "："c})
                            Dim isA1Range As Boolean = True
                            If parts.Length = 2 Then
                                If Not Regex.IsMatch(parts(0).Trim(), "^[A-Za-z]+[0-9]+$") OrElse Not Regex.IsMatch(parts(1).Trim(), "^[A-Za-z]+[0-9]+$") Then isA1Range = False
                            Else
                                isA1Range = False
                            End If
                            If isA1Range Then
                                ' The full anchor text, sheet part included, is passed to
                                ' FromAddress; wbStr and shName are not passed separately here.
                                rc = FromAddress(anchorStr, "excel", "", "")
                            Else
                                If colSpec Is Nothing Then colSpec = rangeSpec
                                rc = FromDataRange(1, 1, "excel", wbStr, shName, 0, 0)
                            End If
                        ElseIf Regex.IsMatch(rangeSpec, "^[A-Za-z]+[0-9]+$") Then
                            rc = FromAddress(anchorStr, "excel", "", "")
                        Else
                            ' A non-empty non-A1 suffix such as "C" becomes the column restriction
                            ' only when the caller gave none; an explicit colSpec always wins.
                            If colSpec Is Nothing AndAlso rangeSpec <> "" Then colSpec = rangeSpec
                            rc = FromDataRange(1, 1, "excel", wbStr, shName, 0, 0)
                        End If
                    ElseIf anchorStr.Contains(":") Then
                        ' Without '!', colon text such as "A1:C10" opens as an address. Text that
                        ' also contains a comma gives Nothing, so FindCell returns an empty
                        ' result.
                        If anchorStr.Contains(",") Then
                            rc = Nothing
                        Else
                            rc = FromAddress(anchorStr, "excel", "", "")
                        End If
                    Else
                        ' Text with neither '!' nor ':', such as "B5", resolves to Nothing.
                        rc = Nothing
                    End If
                End If
            ElseIf TypeOf anchor Is RangeCOM Then
                Dim anchorRc As RangeCOM = DirectCast(anchor, RangeCOM)
                ' An empty wrapper falls back to the same default data range as a missing anchor.
                If anchorRc.IsEmptyRange() Then
                    rc = FromDataRange(1, 1, "excel", "", "", 0, 0)
                Else
                    Dim innerRange As Object = anchorRc.GetInternalRange()
                    ' A single-cell anchor is passed as the source argument of FromDataRange,
                    ' instead of being searched as a one-cell range.
                    If IsSingleCell(innerRange) Then
                        rc = FromDataRange(1, 1, innerRange, "", "", 0, 0)
                    Else
                        ' A multi-cell anchor is searched as it is, through its own wrapper, so this
                        ' instance keeps its range.
                        rc = New RangeCOM(innerRange)
                    End If
                End If
            Else
                ' A raw COM range follows the same rule: a single cell goes through FromDataRange,
                ' and anything larger is wrapped and searched as it is.
                If IsSingleCell(anchor) Then
                    rc = FromDataRange(1, 1, anchor, "", "", 0, 0)
                Else
                    rc = New RangeCOM(anchor)
                End If
            End If
        End Sub

    End Class
End Namespace
