' Removes repeated exports of the same ticket (unified number) from a header sheet and two
' row-segmented detail sheets, and returns counts, code lists and a text summary. Header codes
' seen twice or more get a plan per code, which content checks can downgrade to flag-only. Codes
' repeated only in the detail sheets are added when their segments match. After a
' protection/filter/merge precheck of every sheet to be touched, header rows are sorted by a
' temporary key so that rows to delete form one block at the end, and that block is deleted.
' Detail segments are then deleted by helpers, and the ticket-number column is realigned to the
' new header order. Counters and lists filled inside the Try are packaged into the result after
' the Finally, including when a step aborts.
Option Strict Off  ' 允许使用 Late Binding（晚期绑定）操作 Excel 对象

Imports System.Runtime.InteropServices  ' 用于 COM 互操作支持
Imports VelreDex.DictionaryCOM  ' DictionaryCOM 返回类型

Namespace ExcelHelper
Partial Public Class ExcelHelper
    Implements IExcelHelper  ' 实现接口

    ''' <summary>
    ''' 去重导出表（DeduplicateDeclarationSheets）
    ''' 功能：删除表头、表体、合并数据三张表中重复导出的票。以表头[统一编号]出现次数≥2 为重复票，
    ''' 表体/合并按统一编号切段，校验通过才删除非保留段。
    ''' 机制：
    '''   1) 表头统一编号出现≥2 次者为重复票，按 keepDup 保留首段（"first"）或末段（"last"）；
    '''   2) verifyContent=True 时逐段校验表头/表体/合并：缺段、段数不符或段内容不一致则降级保留全部段（仅标色），
    '''      forceDel=True 时仍删除非保留段；ignoreCols 指定不参与段内容校验的列名；
    '''   3) 表头未重复而表体/合并多段且段内容一致的票（明细独有重复）一并去重；
    '''   4) 动表前预检保护/筛选/合并单元格，不通过则中止、不做修改；
    '''   5) 表头按临时键排序后统一删除多余行并重写序号列；表体/合并删段后修正 CS 列（表体：票序号）；
    '''   6) 未检出重复时提示，不做任何修改。
    ''' 返回值：DictionaryCOM
    '''  模式、检出重复票数、明细独有去重票数、实际删除票数、降级保留票数、
    '''  表头_删除行数、表头_标色行数、表体_删除行数、表体_标色行数、
    '''  合并_删除行数、合并_标色行数、被删编号、被删编号串、降级编号、差异票明细、CS修正行数、CS清空行数、
    '''  剪贴板写入、警告、总览（多行字串）、info、耗时ms
    ''' </summary>
    Public Function DeduplicateDeclarationSheets(Optional keepDup As String = "first", Optional verifyContent As Boolean = False, Optional forceDel As Boolean = False, Optional ignoreCols As Object = Nothing, Optional wb As String = "报关自动化助手", Optional shtHeader As String = "表头数据", Optional shtBody As String = "表体数据", Optional shtMerged As String = "合并导出数据", Optional anchorRange As Object = "excel", Optional extraColor As Object = Nothing, Optional toClipboard As Boolean = False) As DictionaryCOM.DictionaryCOM Implements IExcelHelper.DeduplicateDeclarationSheets
        Dim result As New DictionaryCOM.DictionaryCOM()
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Dim warnList As New List(Of String)
        Dim appObj As Object = Nothing
        Dim wsHdr As Object = Nothing, wsDtl As Object = Nothing, wsMrg As Object = Nothing
        ' savedScreen and savedEvents default to True, so a failed read restores True. pausedApp
        ' is set only when both settings were actually switched off, and only then does the
        ' Finally write them back.
        Dim savedScreen As Boolean = True, savedEvents As Boolean = True, pausedApp As Boolean = False

        ' 标色背景色：由调用方传入的 extraColor 解析
        Dim colorBg As Integer = SD_ResolveColor(extraColor)

        ' A Nothing argument becomes "first", and case and spaces are ignored (" Last " gives
        ' "last"). An empty string stays empty and is rejected by the check below.
        Dim keepMode As String = (If(keepDup, "first")).Trim().ToLower()
        Dim errMsg As String = "", clipW As String = "", clipped As Boolean = False
        ' 统计变量
        Dim dupKeyCount As Integer = 0
        ' The *Del counters are set while the sort keys are built, before any row is deleted. If a
        ' later step throws, they report planned rows, as the warning added near the end states.
        Dim hdrDel As Integer = 0, bodyDel As Integer = 0, mrgDel As Integer = 0, hdrFlag As Integer = 0, bodyFlag As Integer = 0, mrgFlag As Integer = 0, hdrKeep As Integer = 0, bodyKeep As Integer = 0, mrgKeep As Integer = 0
        Dim csFixCnt As Integer = 0, csClearCnt As Integer = 0 ' CS 修正/清空行计数
        Dim delCodes As New List(Of String), dgCodes As New List(Of String), diffTickets As New List(Of String), detailOnlyCodes As New List(Of String)
        ' Maps each code still in the header to its 1-based data-row position after dedup; the CS
        ' realignment reads it.
        Dim keepMap As New Dictionary(Of String, Integer)
        Try ' 主逻辑，错误则记入警告、仍返回已收集结果
            ' Validation failures throw inside the Try, so the message reaches errMsg and the
            ' returned dictionary instead of escaping to the caller.
            If keepMode <> "first" AndAlso keepMode <> "last" Then
                errMsg = $"keepDup 参数仅支持 ""first""（保留首段）/ ""last""（保留末段），当前：{keepDup}，已中止" : Throw New Exception(errMsg)
            End If
            ' This is only a warning. Without verification no plan is downgraded and every
            ' multi-segment detail code is accepted, so all non-kept segments are deleted.
            If Not verifyContent Then warnList.Add("verifyContent=False：已跳过段内容校验，段内容有差异也将直接删除（不推荐）")

            ' The column names collected here are turned into per-sheet column index sets by
            ' SD_BuildExcludeCols, once per sheet.
            Dim cmpSkipSet As HashSet(Of String) = SD_ParseIgnoreCols(ignoreCols) ' 跳过段内容校验的列名集合

            ' 解析三张表（工作表名参数化）
            wsHdr = ResolveSheetByName(anchorRange, wb, shtHeader)
            ' Only the header sheet is required. A missing body or merged sheet only warns and
            ' leaves hasD/hasM False, so that sheet is skipped in every later step.
            If wsHdr Is Nothing Then errMsg = $"未找到工作表[{shtHeader}]（wb={wb}，传空串=活动工作簿），已中止" : Throw New Exception(errMsg)
            wsDtl = ResolveSheetByName(anchorRange, wb, shtBody)
            If wsDtl Is Nothing Then warnList.Add($"未找到工作表[{shtBody}]，已跳过")
            wsMrg = ResolveSheetByName(anchorRange, wb, shtMerged)
            If wsMrg Is Nothing Then warnList.Add($"未找到工作表[{shtMerged}]，已跳过")

            ' 关闭 Excel 屏幕刷新与事件，加速
            appObj = wsHdr.Application
            ' Each COM read and write is wrapped separately, so a host that rejects one setting
            ' does not stop the run.
            Try : savedScreen = CBool(appObj.ScreenUpdating) : Catch : End Try
            Try : savedEvents = CBool(appObj.EnableEvents) : Catch : End Try
            Try
                appObj.ScreenUpdating = False : appObj.EnableEvents = False : pausedApp = True
            Catch : End Try

            ' 表头数据区边界
            Dim rh As Integer, ch As Integer, eh As Integer, kh As Integer
            ' Data starts at row rh+1 and ends at eh, and ch..kh bound the columns compared per
            ' segment. A sheet without data stops the run before anything changes.
            If Not GetDataBounds(wsHdr, rh, ch, eh, kh) Then errMsg = $"工作表[{shtHeader}]无数据，已中止" : Throw New Exception(errMsg)
            Dim headerCols As Dictionary(Of String, Integer) = BuildHeaderCacheFromSheet(wsHdr, rh, ch, kh)
            Dim colOrderH As Integer = SD_FindCol(headerCols, "统一编号", ch)
            Dim colSeqH As Integer = SD_FindCol(headerCols, "序号", ch)
            Dim colAuxH As Integer = SD_FindCol(headerCols, "辅助编号", ch)
            If colOrderH = 0 Then errMsg = $"[{shtHeader}] 未找到[统一编号]标题列，已中止" : Throw New Exception(errMsg)
            ' Example: rh=1, eh=10 gives startRowH=2 and dataCount=9.
            Dim startRowH As Integer = rh + 1, dataCount As Integer = eh - startRowH + 1

            Dim orderArr As Array = SD_ReadColumn(wsHdr, colOrderH, startRowH, eh)
            Dim hdrOrderStr As New List(Of String)
            Dim orderSeen As New Dictionary(Of String, Integer)
            Dim orderRows As New Dictionary(Of String, List(Of Integer))
            ' hdrOrderStr gets one entry per row, blanks included, so index ri-1 stays aligned
            ' with row position for key building and for the fallback keepMap. orderRows keeps
            ' 1-based positions in row order.
            For ri As Integer = 1 To dataCount
                Dim ko As String = SD_NormId(SD_ArrGet(orderArr, ri, 1))
                hdrOrderStr.Add(ko)
                ' Blank codes are never counted as duplicates; they later receive an M key and are
                ' flagged.
                If ko <> "" Then
                    If orderSeen.ContainsKey(ko) Then orderSeen(ko) += 1 Else orderSeen.Add(ko, 1)
                    If Not orderRows.ContainsKey(ko) Then orderRows(ko) = New List(Of Integer)
                    orderRows(ko).Add(ri)
                End If
            Next
            For Each okv As KeyValuePair(Of String, Integer) In orderSeen
                ' Counts distinct codes, not extra rows: a code appearing three times adds 1.
                If okv.Value >= 2 Then dupKeyCount += 1
            Next
            Dim exclSetH As HashSet(Of Integer) = SD_BuildExcludeCols(wsHdr, rh, ch, kh, cmpSkipSet)

            ' 表体/合并：分段扫描
            Dim hasD As Boolean = False, hasM As Boolean = False
            ' Each segment is an Integer() whose elements 0 and 1 are its start and end. They are
            ' read together with the sheet's first data row, s1 or s2.
            Dim detailSegs As Dictionary(Of String, List(Of Integer())) = Nothing
            Dim exclSetD As HashSet(Of Integer) = Nothing
            Dim mergedSegs As Dictionary(Of String, List(Of Integer())) = Nothing
            Dim exclSetM As HashSet(Of Integer) = Nothing
            Dim rb1 As Integer = 0, cb1 As Integer = 0, eb1 As Integer = 0, kb1 As Integer = 0
            Dim s1 As Integer = 0, c1 As Integer = 0, dOrder As Integer = 0, dItem As Integer = 0, dSeq As Integer = 0, dBdhm As Integer = 0, dAux As Integer = 0
            Dim rb2 As Integer = 0, cb2 As Integer = 0, eb2 As Integer = 0, kb2 As Integer = 0
            Dim s2 As Integer = 0, c2 As Integer = 0, mOrder As Integer = 0, mItem As Integer = 0, mSeq As Integer = 0, mBdhm As Integer = 0, mAux As Integer = 0
            ' A sheet that exists but has no data bounds is treated like a missing one, with no
            ' warning.
            If wsDtl IsNot Nothing AndAlso GetDataBounds(wsDtl, rb1, cb1, eb1, kb1) Then
                Dim hdrD As Dictionary(Of String, Integer) = BuildHeaderCacheFromSheet(wsDtl, rb1, cb1, kb1)
                dOrder = SD_FindCol(hdrD, "统一编号", cb1)
                dItem = SD_FindCol(hdrD, "项号", cb1)
                ' Unlike a missing sheet, a sheet with data but without these columns aborts the
                ' whole run, because segments are cut by code and item number.
                If dOrder = 0 OrElse dItem = 0 Then errMsg = $"[{shtBody}] 未找到[统一编号]或[项号]标题列，无法安全切段，已中止" : Throw New Exception(errMsg)
                dSeq = SD_FindCol(hdrD, "序号", cb1)
                dBdhm = SD_FindCol(hdrD, "表体：票序号", cb1)
                dAux = SD_FindCol(hdrD, "辅助编号", cb1)
                s1 = rb1 + 1 : c1 = eb1 - s1 + 1
                ' c1 > 0 requires at least one data row; a sheet holding only the title row leaves
                ' hasD False.
                If c1 > 0 Then
                    detailSegs = SD_ScanDetailSegs(wsDtl, shtBody, dOrder, dItem, s1, eb1, warnList)
                    exclSetD = SD_BuildExcludeCols(wsDtl, rb1, cb1, kb1, cmpSkipSet)
                    hasD = True
                End If
            End If
            ' The merged sheet is scanned exactly like the body sheet, with its own bounds,
            ' columns and exclusion set.
            If wsMrg IsNot Nothing AndAlso GetDataBounds(wsMrg, rb2, cb2, eb2, kb2) Then
                Dim hdrM As Dictionary(Of String, Integer) = BuildHeaderCacheFromSheet(wsMrg, rb2, cb2, kb2)
                mOrder = SD_FindCol(hdrM, "统一编号", cb2)
                mItem = SD_FindCol(hdrM, "项号", cb2)
                If mOrder = 0 OrElse mItem = 0 Then errMsg = $"[{shtMerged}] 未找到[统一编号]或[项号]标题列，无法安全切段，已中止" : Throw New Exception(errMsg)
                mSeq = SD_FindCol(hdrM, "序号", cb2)
                mBdhm = SD_FindCol(hdrM, "表体：票序号", cb2)
                mAux = SD_FindCol(hdrM, "辅助编号", cb2)
                s2 = rb2 + 1 : c2 = eb2 - s2 + 1
                If c2 > 0 Then
                    mergedSegs = SD_ScanDetailSegs(wsMrg, shtMerged, mOrder, mItem, s2, eb2, warnList)
                    exclSetM = SD_BuildExcludeCols(wsMrg, rb2, cb2, kb2, cmpSkipSet)
                    hasM = True
                End If
            End If

            ' 重复票：表头统一编号出现≥2 次者建去重计划；verifyContent 时校验各段，不一致则降级保留（forceDel 时仍删除）
            Dim plans As New Dictionary(Of String, SD_DedupPlan)
            If dupKeyCount > 0 Then
                For Each orkv In orderSeen
                    If orkv.Value < 2 Then Continue For
                    Dim codeK As String = orkv.Key
                    Dim hSegN As Integer = orkv.Value
                    ' KeepSeg is 1-based in the header row order. With "last" and a code appearing
                    ' 3 times, KeepSeg is 3.
                    Dim keepSeg As Integer = If(keepMode = "first", 1, hSegN)
                    Dim plan As New SD_DedupPlan With {.SegCount = hSegN, .KeepSeg = keepSeg}
                    plans.Add(codeK, plan)
                    ' Without verification the plan stays non-downgraded, which means its extra
                    ' segments will be deleted.
                    If Not verifyContent Then Continue For
                    Dim diffs As New List(Of String)
                    ' 表头：各段与保留段比对
                    Dim hdrRowsOK As List(Of Integer) = orderRows(codeK)
                    ' A header segment is a single row, so start and end are the same position.
                    ' Every other occurrence is compared with the kept one.
                    Dim hdrKeepArrOK As Array = SD_ReadSegArray(wsHdr, startRowH, hdrRowsOK(plan.KeepSeg - 1), hdrRowsOK(plan.KeepSeg - 1), ch, kh)
                    For ki0 As Integer = 0 To hdrRowsOK.Count - 1
                        If ki0 = plan.KeepSeg - 1 Then Continue For
                        If Not SD_CompareSegArrays(hdrKeepArrOK, SD_ReadSegArray(wsHdr, startRowH, hdrRowsOK(ki0), hdrRowsOK(ki0), ch, kh), exclSetH) Then diffs.Add($"表头第{ki0 + 1}段与保留段不一致")
                    Next
                    ' 表体：段数须与表头一致，各段与首段一致
                    Dim detCode As List(Of Integer()) = Nothing
                    If detailSegs IsNot Nothing Then detailSegs.TryGetValue(codeK, detCode)
                    ' A missing ticket counts as a difference. If the body sheet is absent
                    ' altogether, every header duplicate is downgraded under verifyContent unless
                    ' forceDel is set.
                    If detCode Is Nothing Then
                        diffs.Add("表体无此票")
                    ElseIf detCode.Count <> plan.SegCount Then
                        diffs.Add($"表体{detCode.Count}段 ≠ 表头{plan.SegCount}段")
                    Else
                        ' Detail segments are compared with the first segment rather than the kept
                        ' one. Equality on the compared columns still implies that the kept
                        ' segment matches the rest.
                        Dim dBase As Array = SD_ReadSegArray(wsDtl, s1, detCode(0)(0), detCode(0)(1), cb1, kb1)
                        For bi As Integer = 1 To detCode.Count - 1
                            If Not SD_CompareSegArrays(dBase, SD_ReadSegArray(wsDtl, s1, detCode(bi)(0), detCode(bi)(1), cb1, kb1), exclSetD) Then diffs.Add($"表体第{bi + 1}段与首段不一致")
                        Next
                    End If
                    ' 合并：段数须与表头一致，各段与首段一致
                    Dim mrgCode As List(Of Integer()) = Nothing
                    If mergedSegs IsNot Nothing Then mergedSegs.TryGetValue(codeK, mrgCode)
                    If mrgCode Is Nothing Then
                        diffs.Add("合并无此票")
                    ElseIf mrgCode.Count <> plan.SegCount Then
                        diffs.Add($"合并{mrgCode.Count}段 ≠ 表头{plan.SegCount}段")
                    Else
                        Dim mBase As Array = SD_ReadSegArray(wsMrg, s2, mrgCode(0)(0), mrgCode(0)(1), cb2, kb2)
                        For bi As Integer = 1 To mrgCode.Count - 1
                            If Not SD_CompareSegArrays(mBase, SD_ReadSegArray(wsMrg, s2, mrgCode(bi)(0), mrgCode(bi)(1), cb2, kb2), exclSetM) Then diffs.Add($"合并第{bi + 1}段与首段不一致")
                        Next
                    End If
                    ' Adds a separate note when body and merged disagree in segment count, in
                    ' addition to their checks against the header.
                    If detCode IsNot Nothing AndAlso mrgCode IsNot Nothing AndAlso detCode.Count <> mrgCode.Count Then diffs.Add($"表体{detCode.Count}段 ≠ 合并{mrgCode.Count}段")
                    ' With forceDel the difference is only logged and the plan stays deletable.
                    ' Otherwise Downgraded makes every occurrence get an M key, so rows are
                    ' flagged and none are deleted.
                    If diffs.Count > 0 Then
                        If forceDel Then
                            diffTickets.Add($"[{codeK}] 段内容存在差异（{String.Join("；", diffs.ToArray())}）| 处理：forceDel=True 强制删除非保留段")
                        Else
                            plan.Downgraded = True
                            dgCodes.Add(codeK)
                            diffTickets.Add($"[{codeK}] 表头{plan.SegCount}段 保留第{plan.KeepSeg}段 | {String.Join("；", diffs.ToArray())} | 处理：降级保留全部段（仅标色）")
                        End If
                    End If
                Next
            End If

            ' 明细独有重复：表头未重复而表体/合并有多段的票，段内容一致才纳入去重
            If hasD Then
                ' This loop runs only when hasD is True, which guarantees detailSegs was built.
                ' Codes already planned from header duplicates are skipped.
                For Each kvd In detailSegs
                    If kvd.Value.Count < 2 Then Continue For
                    If plans.ContainsKey(kvd.Key) Then Continue For
                    If orderSeen.ContainsKey(kvd.Key) AndAlso orderSeen(kvd.Key) >= 2 Then Continue For
                    Dim mCnt As Integer = 0
                    ' mCnt is 0 when the merged sheet lacks the code and 1 for a single segment.
                    ' Neither blocks dedup, which then rests on the body segments.
                    If hasM AndAlso mergedSegs.ContainsKey(kvd.Key) Then mCnt = mergedSegs(kvd.Key).Count
                    ' 合并也为多段时，段数须与表体一致
                    If mCnt > 1 AndAlso mCnt <> kvd.Value.Count Then
                        warnList.Add($"[{kvd.Key}] 表体{kvd.Value.Count}段 ≠ 合并{mCnt}段（表头未重复），疑似数据异常，未去重，请人工核对") : Continue For
                    End If
                    Dim dOk As Boolean = True
                    If verifyContent Then
                        Dim dBase3 As Array = SD_ReadSegArray(wsDtl, s1, kvd.Value(0)(0), kvd.Value(0)(1), cb1, kb1)
                        For bi As Integer = 1 To kvd.Value.Count - 1
                            If Not SD_CompareSegArrays(dBase3, SD_ReadSegArray(wsDtl, s1, kvd.Value(bi)(0), kvd.Value(bi)(1), cb1, kb1), exclSetD) Then dOk = False : Exit For
                        Next
                        If dOk AndAlso mCnt > 1 Then
                            Dim mBase3 As Array = SD_ReadSegArray(wsMrg, s2, mergedSegs(kvd.Key)(0)(0), mergedSegs(kvd.Key)(0)(1), cb2, kb2)
                            For bi As Integer = 1 To mergedSegs(kvd.Key).Count - 1
                                If Not SD_CompareSegArrays(mBase3, SD_ReadSegArray(wsMrg, s2, mergedSegs(kvd.Key)(bi)(0), mergedSegs(kvd.Key)(bi)(1), cb2, kb2), exclSetM) Then dOk = False : Exit For
                            Next
                        End If
                    End If
                    ' DetailOnly plans always get an A key in the header, so the header row is
                    ' kept while only the detail sheets lose segments.
                    If dOk Then plans.Add(kvd.Key, New SD_DedupPlan With {.SegCount = kvd.Value.Count, .DetailOnly = True}) : detailOnlyCodes.Add(kvd.Key) Else warnList.Add($"[{kvd.Key}] 表体存在 {kvd.Value.Count} 段且段内容不一致（疑似同票被误切分而非重复导出），为防误删未去重，请人工核对")
                Next
            End If
            If hasM Then
                ' Codes with two or more body segments are skipped here whether the body loop
                ' accepted or rejected them, so a rejected code is not re-added from the merged
                ' sheet.
                For Each kvm In mergedSegs
                    If kvm.Value.Count < 2 Then Continue For
                    If plans.ContainsKey(kvm.Key) Then Continue For
                    If orderSeen.ContainsKey(kvm.Key) AndAlso orderSeen(kvm.Key) >= 2 Then Continue For
                    If hasD AndAlso detailSegs.ContainsKey(kvm.Key) AndAlso detailSegs(kvm.Key).Count >= 2 Then Continue For
                    Dim mMergedOnly As Boolean = True
                    If verifyContent Then
                        Dim mBase2 As Array = SD_ReadSegArray(wsMrg, s2, kvm.Value(0)(0), kvm.Value(0)(1), cb2, kb2)
                        For bi As Integer = 1 To kvm.Value.Count - 1
                            If Not SD_CompareSegArrays(mBase2, SD_ReadSegArray(wsMrg, s2, kvm.Value(bi)(0), kvm.Value(bi)(1), cb2, kb2), exclSetM) Then mMergedOnly = False : Exit For
                        Next
                    End If
                    If mMergedOnly Then
                        ' 段内容一致：纳入去重
                        plans.Add(kvm.Key, New SD_DedupPlan With {.SegCount = kvm.Value.Count, .DetailOnly = True}) : detailOnlyCodes.Add(kvm.Key)
                    Else
                        warnList.Add($"[{kvm.Key}] 合并存在 {kvm.Value.Count} 段且段内容不一致（疑似同票被误切分而非重复导出），为防误删未去重，请人工核对")
                    End If
                Next
            End If
            If detailOnlyCodes.Count > 0 Then warnList.Add($"检出 {detailOnlyCodes.Count} 票明细独有重复（表头未重复而表体/合并多段），段内容一致，已纳入去重")
            ' 既无表头重复票也无明细独有重复：不修改
            If dupKeyCount = 0 AndAlso detailOnlyCodes.Count = 0 Then warnList.Add("未检出重复导出票（表头及表体/合并均无重复段），未做任何修改")

            ' 动表前预检：保护/筛选/合并单元格任一不通过即中止，未做任何修改（仅明细独有重复时不查表头）
            If dupKeyCount > 0 OrElse detailOnlyCodes.Count > 0 Then
                ' All prechecks finish before the first write, so a failure leaves every sheet
                ' unchanged. The header is checked only when header duplicates exist, because it
                ' is otherwise not modified.
                If dupKeyCount > 0 AndAlso Not SD_PrecheckSheet(wsHdr, rh, ch, eh, kh, shtHeader, warnList) Then errMsg = $"[{shtHeader}] 预检未通过（保护/筛选/合并单元格），未做任何修改，已中止" : Throw New Exception(errMsg)
                If hasD AndAlso Not SD_PrecheckSheet(wsDtl, rb1, cb1, eb1, kb1, shtBody, warnList) Then errMsg = $"[{shtBody}] 预检未通过（保护/筛选/合并单元格），未做任何修改，已中止" : Throw New Exception(errMsg)
                If hasM AndAlso Not SD_PrecheckSheet(wsMrg, rb2, cb2, eb2, kb2, shtMerged, warnList) Then errMsg = $"[{shtMerged}] 预检未通过（保护/筛选/合并单元格），未做任何修改，已中止" : Throw New Exception(errMsg)
            End If
            ' 有重复票或明细独有重复才动表
            If dupKeyCount > 0 OrElse detailOnlyCodes.Count > 0 Then

                ' Keeps the full row count when the header is not touched, which is the case when
                ' only detail-only duplicates exist.
                Dim arrMoveEnd As Integer = dataCount ' 表头删除后剩余的数据行数
                If dupKeyCount > 0 Then
                    ' These per-row order values are zero-padded to 9 digits in the keys, so
                    ' string order matches numeric order (12 becomes "000000012"). Rows within
                    ' each class therefore keep their relative order after the sort.
                    Dim prefixMapH As Integer() = SD_ReadAuxOrder(wsHdr, colAuxH, startRowH, eh)
                    ' 表头逐行生成临时排序键：非保留的重复段标 Z（待删），降级票与空编号标 M（标色），其余标 A
                    Dim hdrAll As Array = System.Array.CreateInstance(GetType(Object), New Integer() {dataCount, 1}, New Integer() {1, 1})
                    Dim seenMarkH As New Dictionary(Of String, Integer)
                    For mi As Integer = 1 To dataCount
                        Dim codeH As String = hdrOrderStr(mi - 1)
                        Dim hKey As String
                        If codeH = "" Then
                            hKey = "M" & prefixMapH(mi).ToString("D9") : hdrFlag += 1
                        Else
                            ' nth counts occurrences in row order, the same order orderRows used,
                            ' so it lines up with the KeepSeg numbering.
                            Dim nth As Integer = 1
                            If seenMarkH.ContainsKey(codeH) Then
                                seenMarkH(codeH) += 1 : nth = seenMarkH(codeH)
                            Else
                                seenMarkH.Add(codeH, 1)
                            End If
                            Dim pl As SD_DedupPlan = Nothing
                            Dim isCol As Boolean = plans.TryGetValue(codeH, pl)
                            ' Example: a code in rows 3, 7 and 9 with "last" has KeepSeg 3, so
                            ' rows 3 and 7 get Z and row 9 gets A.
                            If isCol AndAlso Not pl.Downgraded AndAlso Not pl.DetailOnly AndAlso nth <> pl.KeepSeg Then
                                hKey = "Z" & prefixMapH(mi).ToString("D9") : hdrDel += 1
                            ElseIf isCol AndAlso pl.Downgraded Then
                                hKey = "M" & prefixMapH(mi).ToString("D9") : hdrFlag += 1
                            Else
                                hKey = "A" & prefixMapH(mi).ToString("D9") : hdrKeep += 1
                            End If
                        End If
                        ' 临时键：前缀+辅助顺序，供排序
                        SD_ArrSet(hdrAll, mi, 1, hKey & "0001000001" & prefixMapH(mi).ToString("D7"))
                    Next
                    ' A Nothing result means the sort failed. The run then aborts before any
                    ' colouring or deletion.
                    Dim hdrArr2 As Array = SD_SortByTempKey(wsHdr, rh, startRowH, eh, ch, kh, hdrAll, colAuxH > 0, False, shtHeader, warnList)
                    If hdrArr2 Is Nothing Then errMsg = $"[{shtHeader}] 去重排序执行失败，已中止" : Throw New Exception(errMsg)
                    ' Checks the sorted keys against the three counts gathered above. If the
                    ' blocks do not line up, nothing is deleted, but the sort has already been
                    ' applied.
                    If Not SD_VerifyDedupKeys(hdrArr2, hdrKeep, hdrFlag, hdrDel, shtHeader, warnList) Then errMsg = $"[{shtHeader}] 去重验证未通过（块结构异常），为防误删已中止删除；表头已排序未删除，请核查后重跑" : Throw New Exception(errMsg)
                    ' 表头标色
                    SD_MarkDedupExtraBlock(wsHdr, startRowH, dataCount, hdrKeep, hdrFlag, colorBg)
                    ' 统一删除排在末尾的标 Z 行
                    If hdrDel > 0 Then
                        ' Example: startRowH=2, dataCount=9, hdrDel=2 deletes rows 9 to 10. One
                        ' block delete after sorting avoids rows shifting under a row-by-row loop.
                        Dim delStartH As Integer = startRowH + dataCount - hdrDel
                        Dim delRng As Object = wsHdr.Range(wsHdr.Cells(delStartH, 1), wsHdr.Cells(startRowH + dataCount - 1, 1))
                        delRng.EntireRow.Delete()
                        ReleaseComObject(delRng)
                    End If

                    arrMoveEnd = dataCount - hdrDel
                    ' 重写序号列为 1..n
                    If colSeqH > 0 AndAlso arrMoveEnd > 0 Then
                        ' Writes numbers 1..n as doubles over the remaining rows, so the sequence
                        ' follows the sorted order.
                        Dim seqArr As Array = System.Array.CreateInstance(GetType(Object), New Integer() {arrMoveEnd, 1}, New Integer() {1, 1})
                        For si As Integer = 1 To arrMoveEnd
                            SD_ArrSet(seqArr, si, 1, CDbl(si))
                        Next
                        SD_WriteArray(wsHdr, colSeqH, startRowH, startRowH + arrMoveEnd - 1, seqArr, warnList)
                    End If
                End If

                ' 由表头建保留编号 → 票序号（行次）映射，供表体/合并删段及 CS 列修正
                If dupKeyCount > 0 Then
                    ' Codes are re-read after the sort and delete, and the first occurrence wins.
                    ' For a downgraded code, its first row in the M block is used.
                    Dim arrHdrSeq As Array = SD_ReadColumn(wsHdr, colOrderH, startRowH, startRowH + arrMoveEnd - 1)
                    For row As Integer = 1 To arrMoveEnd
                        Dim code As String = SD_NormId(SD_ArrGet(arrHdrSeq, row, 1))
                        If code <> "" AndAlso Not keepMap.ContainsKey(code) Then keepMap.Add(code, row)
                    Next
                Else
                    ' 表头无重复：按表头原顺序建映射
                    For row As Integer = 1 To dataCount
                        Dim code As String = hdrOrderStr(row - 1)
                        If code <> "" AndAlso Not keepMap.ContainsKey(code) Then keepMap.Add(code, row)
                    Next
                End If

                ' Passed to the detail helper together with the plans; it is built from the header
                ' codes that remain.
                Dim keepCodes As New HashSet(Of String)(keepMap.Keys)
                If hasD Then
                    Dim dKeepN As Integer = 0, dFlagN As Integer = 0, dDelN As Integer = 0
                    ' keepMode is passed as a Boolean (True for "first"). The three counters come
                    ' back through the arguments.
                    Call SD_DedupDetailSheet(wsDtl, shtBody, plans, keepCodes, keepMode = "first", rb1, cb1, eb1, kb1, dOrder, dItem, dSeq, dAux, colorBg, warnList, dKeepN, dFlagN, dDelN)
                    bodyKeep = dKeepN
                    bodyFlag = dFlagN
                    bodyDel = dDelN
                End If
                If hasM Then
                    Dim mKeepN As Integer = 0, mFlagN As Integer = 0, mDelN As Integer = 0
                    Call SD_DedupDetailSheet(wsMrg, shtMerged, plans, keepCodes, keepMode = "first", rb2, cb2, eb2, kb2, mOrder, mItem, mSeq, mAux, colorBg, warnList, mKeepN, mFlagN, mDelN)
                    mrgKeep = mKeepN
                    mrgFlag = mFlagN
                    mrgDel = mDelN
                End If

                ' CS 修正：保留段明细的 CS 列跟随表头新序号（计入 CS修正行数/CS清空行数）
                Dim fixN As Integer = 0, clrN As Integer = 0
                If hasD Then
                    ' The last row shrinks by the rows just deleted. Example: s1=2, c1=100,
                    ' bodyDel=10 gives row 91.
                    Call SD_FixTicketNoAfterDedup(wsDtl, shtBody, dOrder, dItem, dBdhm, s1, s1 + c1 - bodyDel - 1, keepMap, warnList, fixN, clrN)
                    csFixCnt += fixN : csClearCnt += clrN
                End If
                If hasM Then
                    Call SD_FixTicketNoAfterDedup(wsMrg, shtMerged, mOrder, mItem, mBdhm, s2, s2 + c2 - mrgDel - 1, keepMap, warnList, fixN, clrN)
                    csFixCnt += fixN : csClearCnt += clrN
                End If

                ' 被删编号：未降级的计划票
                For Each kvp As KeyValuePair(Of String, SD_DedupPlan) In plans
                    ' Deleted codes include detail-only plans and forceDel plans; only downgraded
                    ' codes are left out.
                    If Not kvp.Value.Downgraded Then delCodes.Add(kvp.Key)
                Next
            End If

            ' Built outside the modifying branch. When nothing was deleted it is empty and the
            ' clipboard is not touched.
            clipW = String.Join(vbCrLf, delCodes.ToArray())
            If toClipboard AndAlso clipW <> "" Then clipped = SD_SetClipboardText(clipW)
        Catch ex As Exception
            ' For the validation throws above this is the same text as errMsg. For unexpected COM
            ' errors it is the system message.
            errMsg = ex.Message
        Finally
            ' 强制还原 Excel 设置
            Try
                ' Restoring in Finally means an abort does not leave Excel with screen updating or
                ' events switched off.
                If pausedApp AndAlso appObj IsNot Nothing Then
                    appObj.ScreenUpdating = savedScreen : appObj.EnableEvents = savedEvents
                End If
            Catch : End Try
            ReleaseComObject(appObj) : ReleaseComObject(wsHdr) : ReleaseComObject(wsDtl) : ReleaseComObject(wsMrg)
        End Try

        ' 生成 DictionaryCOM（保证即使异常也返回已收集内容）
        Try
            ' Results are added after the Finally, so a run that aborted still reports every
            ' counter and list gathered before the error.
            If Not result.ContainsKey("模式") Then result.Add("模式", If(keepMode = "first", "去重-保留首段", "去重-保留末段"))
            result.Add("检出重复票数", dupKeyCount)
            result.Add("明细独有去重票数", detailOnlyCodes.Count)
            result.Add("实际删除票数", delCodes.Count)
            result.Add("降级保留票数", dgCodes.Count)
            result.Add("表头_删除行数", hdrDel) : result.Add("表头_标色行数", hdrFlag)
            result.Add("表体_删除行数", bodyDel) : result.Add("表体_标色行数", bodyFlag)
            result.Add("合并_删除行数", mrgDel) : result.Add("合并_标色行数", mrgFlag)
            result.Add("被删编号", SD_ToListCom(delCodes))
            result.Add("被删编号串", clipW)
            result.Add("降级编号", SD_ToListCom(dgCodes))
            result.Add("差异票明细", SD_ToListCom(diffTickets))
            result.Add("CS修正行数", csFixCnt) : result.Add("CS清空行数", csClearCnt)
            result.Add("剪贴板写入", clipped)
            ' Added before the warnings are joined, so it appears in both 警告 and the summary.
            If dgCodes.Count > 0 AndAlso Not forceDel Then warnList.Add($"有 {dgCodes.Count} 票段内容存在差异，已降级保留全部段（仅标色），明细见[差异票明细]")
            If errMsg <> "" Then warnList.Add("注：本次运行因错误中止，各表[删除行数]为计划值，实际未执行任何删除；中止前已完成的排序为无害重排（未删行）")
            If errMsg <> "" Then warnList.Add($"★ 错误中止：{errMsg}")
            Dim warnStr As String = String.Join(vbCrLf, warnList.ToArray())
            ' The 警告 key is present only when at least one warning exists.
            If warnStr <> "" Then result.Add("警告", warnStr)
            ' 构建「总览」：多行文本摘要
            Dim sb As New System.Text.StringBuilder()
            sb.AppendLine("========== 去重总览 ==========")
            sb.AppendLine($"保留策略：{If(keepMode = "first", "保留首段", "保留末段")}（verifyContent:{verifyContent}, forceDel:{forceDel}）")
            sb.AppendLine($"检出重复票数：{dupKeyCount}")
            sb.AppendLine($"明细独有去重票数：{detailOnlyCodes.Count}（表头未重复、仅明细表重复，内容一致方删除）")
            sb.AppendLine($"实际删除票数：{delCodes.Count}（降级保留：{dgCodes.Count}）{If(errMsg <> "", " ——本次已中止，实际未删除", "")}")
            sb.AppendLine($"表头_删除行数：{hdrDel} (多余标色:{hdrFlag}, 保留行:{hdrKeep})")
            sb.AppendLine($"表体_删除行数：{bodyDel} (多余标色:{bodyFlag}, 保留行:{bodyKeep})")
            sb.AppendLine($"合并_删除行数：{mrgDel} (多余标色:{mrgFlag}, 保留行:{mrgKeep})")
            sb.AppendLine($"CS列修正：已修正 {csFixCnt} 行，清空 {csClearCnt} 行")
            If diffTickets.Count > 0 Then sb.AppendLine($"差异票：{diffTickets.Count} 票（明细见[差异票明细]）")
            If warnStr <> "" Then sb.AppendLine("---------------- 警告/错误 ----------------") : sb.Append(warnStr) : sb.AppendLine() Else sb.AppendLine("警告/错误：无")
            sb.Append($"耗时：{sw.ElapsedMilliseconds} ms")
            result.Add("总览", sb.ToString())
            ' Holds the same text as 总览.
            result.Add("info", sb.ToString()) ' 等同总览
        Catch : End Try
        ' Kept outside the summary block, so the timing is still added if that block throws
        ' partway and its Catch swallows the error.
        Try : result.Add("耗时ms", sw.ElapsedMilliseconds) : Catch : End Try
        Return result
    End Function

End Class
End Namespace
