' Finds worksheets in running spreadsheet application instances through COM and tests single-cell
' text rules against them. ResolveSheetFromAnchor first gets an application instance from the
' anchor object, then from the anchored context, then by polling program IDs. It then picks a
' workbook and a worksheet by exact, Like and substring name matches in turn, falling back to the
' active one. The rule helpers form a chain: ParseCellRule splits the rule, GetCellTextForRule and
' CellValueToText read trimmed cell text, CellRuleHit compares it, and ScanSheetsWithCellRule runs
' that chain over a workbook's sheets. A returned sheet is left for the caller to release.
Namespace ExcelHelper
Partial Public Class ExcelHelper
    Implements IExcelHelper

    ''' <summary>
    ''' Returns a worksheet COM object that the caller must release, or Nothing when no application
    ''' instance is reachable or no workbook can be found; the resolve labels and start ticks only
    ''' feed the log line at the end.
    ''' </summary>
    Private Function ResolveSheetFromAnchor(resolvedAnchor As Object, anchorRange As Object, Optional wb As String = "", Optional sht As String = "") As Object
        ' 先取锚点所在的 App 实例，再在该实例中定位工作簿/工作表
        Dim resolveApp As String = "未取得"
        Dim resolveWb As String = "未解析"
        Dim resolveSht As String = "未解析"
        ' Ticks are 100-nanosecond units, so dividing the elapsed ticks by 10000 in the log gives
        ' milliseconds, e.g. 25,000,000 ticks is 2500 ms.
        Dim t0 As Long = DateTime.Now.Ticks
        Dim app As Object = Nothing
        ' Set only when this method obtained the instance itself by polling, so the Finally block
        ' releases that instance and leaves anchor-derived or context-supplied instances alone.
        Dim ownApp As Boolean = False

        ' 第1步：取锚点对象所在的 App
        If resolvedAnchor IsNot Nothing Then
            ' Any COM failure while walking up from the anchor is swallowed so that resolution
            ' falls through to the next source.
            Try
                Dim anchorSheet As Object = GetParentSheet(resolvedAnchor)
                If anchorSheet IsNot Nothing Then
                    Dim appb As Object = anchorSheet.Parent
                    If appb IsNot Nothing Then
                        app = appb.Application
                        resolveApp = "锚点对象"
                        ReleaseComObject(appb)
                    End If
                    ReleaseComObject(anchorSheet)
                End If
            Catch
            End Try
        End If

        ' 第1.5步：锚点对象拿不到就退回 AppContext 已锚定的实例
        If app Is Nothing Then
            Dim vCtxApp As Object = Nothing
            If TryGetAnchoredApp(vCtxApp) Then
                app = vCtxApp
                resolveApp = "AppContext锚定"
            End If
        End If

        ' 第2步：最后兜底 —— 前台轮询 GetActiveObject
        If app Is Nothing Then
            ' anchorRange is read as text here: "wps" (any case, surrounding spaces ignored) puts
            ' the ET, Ket and KWPS program IDs ahead of Excel; any other value tries Excel first.
            Dim vAppNames As String() = If(CStr(anchorRange).Trim().ToLower() = "wps",
                   New String() {"ET.Application", "Ket.Application", "KWPS.Application", "Excel.Application"},
                   New String() {"Excel.Application", "ET.Application", "Ket.Application", "KWPS.Application"})
            For Each appName In vAppNames
                Try
                    ' A program ID with no running instance throws, which the empty Catch turns
                    ' into trying the next ID.
                    app = GetActiveObject(appName)
                    If app IsNot Nothing Then
                        resolveApp = "轮询:" & appName
                        ownApp = True
                        Exit For
                    End If
                Catch
                End Try
            Next
        End If
        ' With no instance from any of the three sources there is nothing to search, so the method
        ' returns Nothing.
        If app Is Nothing Then Return Nothing

        Try
            '=====在目标 app 实例下定位 Workbook=====
            Dim wbObj As Object = Nothing
            ' An empty workbook name skips all name matching and goes straight to the
            ' active-workbook fallback.
            If wb <> "" Then
                ' 第A步：遍历 app.Workbooks 逐个 Item 逐个取 Name 比较。
                Dim workbooks As Object = app.Workbooks
                If workbooks IsNot Nothing Then
                    Dim cnt As Integer = workbooks.Count
                    For i As Integer = 1 To cnt
                        ' Every item that does not match is released at once; only the chosen
                        ' workbook keeps its reference.
                        Dim vItem As Object = workbooks.Item(i)
                        If vItem Is Nothing Then Continue For
                        Dim itemName As String = vItem.Name
                        If String.Equals(itemName, wb, StringComparison.OrdinalIgnoreCase) Then
                            wbObj = vItem
                            Exit For
                        Else
                            ReleaseComObject(vItem)
                        End If
                    Next i
                    ' 第B步：第一趟未命中，启用 Like 通配符匹配
                    If wbObj Is Nothing Then
                        For i As Integer = 1 To cnt
                            Dim vItem As Object = workbooks.Item(i)
                            If vItem Is Nothing Then Continue For
                            Dim itemName As String = vItem.Name
                            ' Like treats * ? # and [ ] in the requested name as patterns, so
                            ' "Report*" can match "Report_2.xlsx" once the exact pass has failed.
                            If itemName Like wb Then
                                wbObj = vItem
                                Exit For
                            Else
                                ReleaseComObject(vItem)
                            End If
                        Next i
                    End If
                    ' 第C步：第二趟未命中，检查 Name 是否包含 wb 字符串
                    If wbObj Is Nothing Then
                        For i As Integer = 1 To cnt
                            Dim vItem As Object = workbooks.Item(i)
                            If vItem Is Nothing Then Continue For
                            Dim itemName As String = vItem.Name
                            ' Last in-instance pass: a case-insensitive substring test, so "sales"
                            ' matches "Q1 Sales.xlsx".
                            If itemName.IndexOf(wb, StringComparison.OrdinalIgnoreCase) >= 0 Then
                                wbObj = vItem
                                Exit For
                            Else
                                ReleaseComObject(vItem)
                            End If
                        Next i
                    End If
                    ReleaseComObject(workbooks)
                End If
            End If
            ' 在 app 里没找到目标簿(wb非空)时，按实例类型轮询其它实例跨实例查找
            ' (GetActiveObject 只读取已运行的实例，不激活)。
            If wbObj Is Nothing AndAlso wb <> "" Then
                ' Searches other running instances in a fixed order regardless of the wps hint;
                ' for each workbook the exact, Like and substring tests are combined, so the first
                ' workbook meeting any of them wins rather than exact matches taking priority.
                Dim vCrossNames As String() = {"ET.Application", "Ket.Application", "KWPS.Application", "Excel.Application"}
                For Each cName In vCrossNames
                    Dim vCrossApp As Object = Nothing
                    Try
                        vCrossApp = GetActiveObject(cName)
                        Dim vWorkbooks As Object = vCrossApp.Workbooks
                        Dim vCn As Integer = vWorkbooks.Count
                        For vi As Integer = 1 To vCn
                            Dim vItem As Object = vWorkbooks.Item(vi)
                            Dim vNm As String = vItem.Name
                            If String.Equals(vNm, wb, StringComparison.OrdinalIgnoreCase) OrElse vNm Like wb OrElse vNm.IndexOf(wb, StringComparison.OrdinalIgnoreCase) >= 0 Then
                                wbObj = vItem
                                resolveWb = "跨实例:" & cName
                                Exit For
                            Else
                                ReleaseComObject(vItem)
                            End If
                        Next vi
                        ReleaseComObject(vWorkbooks)
                        If wbObj IsNot Nothing Then Exit For
                    Catch
                    Finally
                        ' The cross instance is released whether or not a workbook was found; a
                        ' found workbook keeps its own reference in wbObj.
                        ReleaseComObject(vCrossApp)
                    End Try
                Next cName
            End If
            ' 第D步：仍未找到(或 wb 为空的无名调用)，直接取当前活动工作簿
            If wbObj Is Nothing Then
                wbObj = app.ActiveWorkbook
                ' The log label tells an unnamed call apart from a named request that matched
                ' nothing, since both end on the active workbook.
                resolveWb = If(wb = "", "活动簿(无名调用)", "★活动簿回退(有名未命中)")
            End If
            If wbObj Is Nothing Then Return Nothing

            Dim sheet As Object = Nothing
            Dim shtIndex As Integer
            ' 1. 检测工作表索引是否是数字且大于 0
            If Integer.TryParse(sht, shtIndex) AndAlso shtIndex > 0 AndAlso shtIndex < 30 Then
                Dim ws = wbObj.Worksheets
                If ws IsNot Nothing Then
                    Dim sheetCount As Integer = ws.Count
                    ' A position past the last sheet leaves sheet as Nothing, so the active-sheet
                    ' fallback below applies.
                    If shtIndex <= sheetCount Then
                        sheet = ws.Item(shtIndex)
                    End If
                    ' 释放 Sheets 集合 COM 引用
                    ReleaseComObject(ws)
                End If
            Else
                ' 有表名时才获取 Worksheets 集合并遍历
                If sht <> "" Then
                    Dim ws = wbObj.Worksheets
                    If ws IsNot Nothing Then
                        Dim sheetCount As Integer = ws.Count
                        ' 第1步：精确匹配 Worksheet Name
                        For i As Integer = 1 To sheetCount
                            Dim vItem As Object = ws.Item(i)
                            If vItem Is Nothing Then Continue For
                            Dim itemName As String = vItem.Name
                            ' Sheet names go through the same exact, then Like, then substring
                            ' order as workbook names, and each pass runs only if the previous one
                            ' found nothing.
                            If String.Equals(itemName, sht, StringComparison.OrdinalIgnoreCase) Then
                                sheet = vItem
                                Exit For
                            Else
                                ReleaseComObject(vItem)
                            End If
                        Next i
                        ' 第2步：启用 Like 通配符匹配
                        If sheet Is Nothing Then
                            For i As Integer = 1 To sheetCount
                                Dim vItem As Object = ws.Item(i)
                                If vItem Is Nothing Then Continue For
                                Dim itemName As String = vItem.Name
                                If itemName Like sht Then
                                    sheet = vItem
                                    Exit For
                                Else
                                    ReleaseComObject(vItem)
                                End If
                            Next i
                        End If
                        ' 第3步：包含匹配
                        If sheet Is Nothing Then
                            For i As Integer = 1 To sheetCount
                                Dim vItem As Object = ws.Item(i)
                                If vItem Is Nothing Then Continue For
                                Dim itemName As String = vItem.Name
                                If itemName.IndexOf(sht, StringComparison.OrdinalIgnoreCase) >= 0 Then
                                    sheet = vItem
                                    Exit For
                                Else
                                    ReleaseComObject(vItem)
                                End If
                            Next i
                        End If
                        ' 释放 Sheets 集合 COM 引用
                        ReleaseComObject(ws)
                    End If
                End If
            End If
            If sheet Is Nothing Then
                ' Reached for an empty name, an out-of-range position or an unmatched name; the
                ' label distinguishes the unnamed case from the missed one.
                sheet = wbObj.ActiveSheet
                resolveSht = If(sht = "", "活动表(无名调用)", "★活动表回退(有名未命中)")
            End If

            Try
                ' Wrapped in its own Try so that a failure reading a Name for logging cannot stop
                ' the sheet from being returned.
                WriteLog("[EH解析] " & ((DateTime.Now.Ticks - t0) \ 10000) & "ms " &
                    "app=" & resolveApp & " " &
                    "wb请求'" & wb & "'→实得'" & CStr(wbObj.Name) & "'(" & resolveWb & ") " &
                    "sht请求'" & sht & "'→实得'" & CStr(sheet.Name) & "'(" & resolveSht & ")")
            Catch
            End Try

            ' 释放 WorkbookObject COM 引用
            ReleaseComObject(wbObj)

            ' Only the workbook reference is released before this; the sheet's reference passes to
            ' the caller.
            Return sheet
        Finally
            ' Runs on every exit from the Try, including the early Return Nothing when no workbook
            ' is found.
            If ownApp Then ReleaseComObject(app)
        End Try
    End Function

    ' 单元格规则解析: 形如 "A1=2416042" / "B2<>空" / "C3<>正式"。
    ' 既无 '<>' 也无 '=' 时返回 False。
    Private Function ParseCellRule(ByVal cellRule As String, ByRef cellAddr As String, ByRef expected As String, ByRef notMatch As Boolean) As Boolean
        cellAddr = ""
        expected = ""
        ' The ByRef outputs are reset first, so callers see empty values whenever the method
        ' returns False.
        notMatch = False
        If cellRule Is Nothing Then Return False
        Dim r As String = cellRule.Trim()
        If r = "" Then Return False
        Dim pNe As Integer = r.IndexOf("<>")
        Dim pEq As Integer = r.IndexOf("="c)
        If pNe >= 0 AndAlso (pEq < 0 OrElse pNe < pEq) Then
            ' 格式1: "A1<>正式"
            notMatch = True
            cellAddr = r.Substring(0, pNe).Trim()
            expected = r.Substring(pNe + 2).Trim()
        ElseIf pEq >= 0 Then
            ' 格式2: "A1=2416042"
            notMatch = False
            cellAddr = r.Substring(0, pEq).Trim()
            expected = r.Substring(pEq + 1).Trim()
        Else
            Return False
        End If
        ' A rule with nothing before the operator, such as "=5", parses but still returns False.
        Return cellAddr <> ""
    End Function

    ''' <summary>
    ''' Pass 0 is exact and case-insensitive, pass 1 uses Like, and any higher pass is a
    ''' case-insensitive substring test, mirroring the three name passes in ResolveSheetFromAnchor.
    ''' </summary>
    Private Function NamePassMatch(ByVal name As String, ByVal pattern As String, ByVal pass As Integer) As Boolean
        Select Case pass
            Case 0 : Return String.Equals(name, pattern, StringComparison.OrdinalIgnoreCase)
            Case 1 : Return name Like pattern
            Case Else : Return name.IndexOf(pattern, StringComparison.OrdinalIgnoreCase) >= 0
        End Select
    End Function

    ''' <summary>
    ''' Any failure, such as an address the sheet rejects, yields an empty string, so a "&lt;&gt;"
    ''' rule with a non-empty expected value counts as a hit on an unreadable cell.
    ''' </summary>
    Private Function GetCellTextForRule(ByVal sht As Object, ByVal cellAddr As String) As String
        Dim cellObj As Object = Nothing
        Try
            cellObj = sht.Range(cellAddr)
            If cellObj Is Nothing Then Return ""
            ' 用 .Value 读取单元格值
            Return CellValueToText(cellObj.Value)
        Catch
            Return ""
        Finally
            If cellObj IsNot Nothing Then ReleaseComObject(cellObj)
        End Try
    End Function

    ' 安全将单元格 Value 转为文本 (数组取首个元素)。
    Private Function CellValueToText(ByVal v As Object) As String
        Try
            If v Is Nothing Then Return ""
            If TypeOf v Is System.Reflection.Missing Then Return ""
            If IsArray(v) Then
                Dim arr As Array = CType(v, Array)
                If arr.Length = 0 Then Return ""
                If arr.Rank >= 2 Then
                    ' A multi-cell address returns a two-dimensional array, and the top-left value
                    ' is read through the lower bounds, whatever base the array uses.
                    Return CStr(arr.GetValue(arr.GetLowerBound(0), arr.GetLowerBound(1))).Trim()
                End If
                Return CStr(arr.GetValue(arr.GetLowerBound(0))).Trim()
            End If
            Return CStr(v).Trim()
        Catch
            ' Values that CStr cannot convert become empty text rather than raising.
            Return ""
        End Try
    End Function

    Private Function CellRuleHit(ByVal cellText As String, ByVal expected As String, ByVal notMatch As Boolean) As Boolean
        Dim eq As Boolean
        ' Only * or ? switch on Like matching, e.g. "24*" matches "2416042"; otherwise the
        ' comparison is exact and ignores case.
        If expected.IndexOf("*"c) >= 0 OrElse expected.IndexOf("?"c) >= 0 Then
            eq = cellText Like expected
        Else
            eq = String.Equals(cellText, expected, StringComparison.OrdinalIgnoreCase)
        End If
        ' A not-match rule inverts the result, so "B2<>" with an empty expected value hits
        ' whenever the cell has any text.
        Return If(notMatch, Not eq, eq)
    End Function

    ''' <summary>
    ''' Returns the first sheet whose name and cell both satisfy the rule, which the caller must
    ''' then release, or Nothing.
    ''' </summary>
    Private Function ScanSheetsWithCellRule(ByVal wbObj As Object, ByVal sht As String, ByVal cellAddr As String, ByVal expected As String, ByVal notMatch As Boolean) As Object
        Dim wsObj As Object = wbObj.Worksheets
        If wsObj Is Nothing Then Return Nothing
        Dim count As Integer = wsObj.Count
        If count <= 0 Then
            ReleaseComObject(wsObj)
            Return Nothing
        End If

        ' sht 是纯数字, 直接按索引取表
        Dim idx As Integer
        ' Same 1 to 29 position rule as ResolveSheetFromAnchor; the cell test applies to that one
        ' sheet only, and a position past the sheet count returns Nothing.
        If Integer.TryParse(sht, idx) AndAlso idx > 0 AndAlso idx < 30 Then
            If idx > count Then
                ReleaseComObject(wsObj)
                Return Nothing
            End If
            Dim shtObj As Object = wsObj.Item(idx)
            Dim cText As String = GetCellTextForRule(shtObj, cellAddr)
            ReleaseComObject(wsObj)
            If CellRuleHit(cText, expected, notMatch) Then
                Return shtObj
            End If
            ReleaseComObject(shtObj)
            Return Nothing
        End If

        ' 三遍匹配 sht 名: 空串则一遍; 否则精确→Like→包含
        Dim passes As Integer = If(String.IsNullOrEmpty(sht), 0, 2)
        For pass As Integer = 0 To passes
            For i As Integer = 1 To count
                Dim shtObj As Object = wsObj.Item(i)
                Dim name As String = shtObj.Name
                ' A sheet whose name matches but whose cell fails may be read again in a later
                ' pass, with the same result.
                If Not String.IsNullOrEmpty(sht) AndAlso Not NamePassMatch(name, sht, pass) Then
                    ReleaseComObject(shtObj)
                    Continue For
                End If
                Dim cText As String = GetCellTextForRule(shtObj, cellAddr)
                If CellRuleHit(cText, expected, notMatch) Then
                    ' The collection is released before returning, while the matching sheet's
                    ' reference is handed to the caller.
                    ReleaseComObject(wsObj)
                    Return shtObj
                End If
                ReleaseComObject(shtObj)
            Next
        Next
        ReleaseComObject(wsObj)
        Return Nothing
    End Function

End Class
End Namespace
