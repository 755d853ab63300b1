' Finds a worksheet COM object by first getting a spreadsheet application instance, then a
' workbook, then a sheet within it. The application is taken from the anchor object's Application,
' or its Parent's, then from ExcelHelper's anchored app, and finally from a running instance
' looked up by ProgID. Workbook and sheet names are each matched in three passes: exact, then Like
' pattern, then substring. If no match is found, the active workbook or sheet is used.
' Intermediate COM objects that are not returned go to ReleaseComObjectInternal, and the caller
' receives the sheet or Nothing.
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Management
Imports iTextSharp.text.pdf
Imports iTextSharp.text

Namespace RangeCOM
    ''' <summary>
    ''' RangeCOM 部分类 - 工作簿/工作表定位
    ''' </summary>
    Partial Public Class RangeCOM
        Implements IRangeCOM

        ''' <summary>
        ''' anchorRange does two jobs: a COM object is the handle used to reach its application,
        ''' while a string only sets the ProgID search order. An empty wb or sht means the active
        ''' workbook or active sheet.
        ''' </summary>
        Private Function ResolveSheet(Optional anchorRange As Object = "excel",
                                       Optional ByVal wb As String = "",
                                       Optional ByVal sht As String = "") As Object
            Dim app As Object = Nothing
            ' isApp is set only for an instance obtained here by ProgID lookup, and the Finally
            ' block releases app only in that case.
            Dim isApp As Boolean = False

            ' 优先从句柄链获取（最精准，不会误命中宿主）
            If anchorRange IsNot Nothing AndAlso Not TypeOf anchorRange Is String Then
                ' Late-bound Application access can throw on objects that lack it; the error is
                ' swallowed so the Parent route can still be tried.
                Try
                    app = anchorRange.Application
                Catch
                End Try
                If app Is Nothing Then
                    Try
                        ' Parent is released as soon as its Application has been read, since only
                        ' the application is kept.
                        Dim p = anchorRange.Parent
                        If p IsNot Nothing Then
                            app = p.Application
                            ReleaseComObjectInternal(p)
                        End If
                    Catch
                    End Try
                End If
            End If
            If app Is Nothing Then
                Dim appFromHelper As Object = Nothing
                If ExcelHelper.ExcelHelper.TryGetAnchoredApp(appFromHelper) Then app = appFromHelper
            End If

            If app Is Nothing Then
                Dim progIds As String()
                ' TryCast gives Nothing for a COM anchor, so only a string equal to "wps"
                ' (ignoring case and surrounding spaces) puts ET.Application first.
                If If(TryCast(anchorRange, String), "").Trim().ToLower() = "wps" Then
                    progIds = {"ET.Application", "Ket.Application", "KWPS.Application", "Excel.Application"}
                Else
                    progIds = {"Excel.Application", "ET.Application", "Ket.Application", "KWPS.Application"}
                End If
                For Each progId In progIds
                    Try
                        ' The first ProgID that yields a running instance wins; failed lookups are
                        ' ignored and the next ID is tried.
                        app = ExcelHelper.ExcelHelper.GetActiveObject(progId)
                        If app IsNot Nothing Then
                            isApp = True
                            Exit For
                        End If
                    Catch
                    End Try
                Next
            End If

            If app Is Nothing Then
                Console.WriteLine($"[ResolveSheet] 无法获取 Excel/WPS 实例 (wb='{wb}', sht='{sht}')")
                Return Nothing
            End If

            Try
                Dim targetWb As Object = Nothing
                If wb <> "" Then
                    Dim wbs = app.Workbooks
                    If wbs IsNot Nothing Then
                        ' Count is read once and reused by all three passes; the collection is
                        ' indexed from 1.
                        Dim wbCount As Integer = wbs.Count
                        ' 第一轮精准：完全匹配文件名（不含路径，不区分大小写）
                        For i As Integer = 1 To wbCount
                            Dim w = wbs.Item(i)
                            If w IsNot Nothing Then
                                Dim wName As String = w.Name
                                If String.Equals(wName, wb, StringComparison.OrdinalIgnoreCase) Then
                                    ' A match stays unreleased because it becomes the target
                                    ' workbook; each rejected item is released right after its
                                    ' name is checked.
                                    targetWb = w : Exit For
                                Else
                                    ReleaseComObjectInternal(w)
                                End If
                            End If
                        Next
                        ' 第二轮：按 Name 的 Like 模糊匹配（支持通配符）
                        If targetWb Is Nothing Then
                            For i As Integer = 1 To wbCount
                                Dim w = wbs.Item(i)
                                If w IsNot Nothing Then
                                    Dim wName As String = w.Name
                                    ' Like supports wildcards such as "Report*.xlsx". Unlike the
                                    ' first pass, its case sensitivity follows the file's Option
                                    ' Compare setting.
                                    If wName Like wb Then
                                        targetWb = w : Exit For
                                    Else
                                        ReleaseComObjectInternal(w)
                                    End If
                                End If
                            Next
                        End If
                        ' 第三轮兜底：文件名包含匹配
                        If targetWb Is Nothing Then
                            For i As Integer = 1 To wbCount
                                Dim w = wbs.Item(i)
                                If w IsNot Nothing Then
                                    Dim wName As String = w.Name
                                    ' Substring fallback: wb "sales" matches "Q1_Sales.xlsx", and
                                    ' the lowest-indexed match wins when several qualify.
                                    If wName.IndexOf(wb, StringComparison.OrdinalIgnoreCase) >= 0 Then
                                        targetWb = w : Exit For
                                    Else
                                        ReleaseComObjectInternal(w)
                                    End If
                                End If
                            Next
                        End If
                        ' Released only after the passes, because all three walk the same
                        ' collection.
                        ReleaseComObjectInternal(wbs)
                    End If
                End If

                ' wb 未命中时，跨实例搜索
                If targetWb Is Nothing AndAlso wb <> "" Then
                    ' Other running instances are searched only when a name was given and this
                    ' instance had no match. Each workbook is tested against all three rules in
                    ' one condition, so an earlier substring hit beats a later exact match.
                    Dim appCandidates As String() = {"ET.Application", "Ket.Application", "KWPS.Application", "Excel.Application"}
                    For Each appId In appCandidates
                        Dim anotherApp As Object = Nothing
                        Try
                            anotherApp = ExcelHelper.ExcelHelper.GetActiveObject(appId)
                            ' A ProgID with no running instance throws into the empty Catch, and
                            ' the loop moves on to the next ID.
                            Dim otherWbs = anotherApp.Workbooks
                            Dim otherCount As Integer = otherWbs.Count
                            For i2 As Integer = 1 To otherCount
                                Dim w2 = otherWbs.Item(i2)
                                Dim wName2 As String = w2.Name
                                If String.Equals(wName2, wb, StringComparison.OrdinalIgnoreCase) OrElse wName2 Like wb OrElse wName2.IndexOf(wb, StringComparison.OrdinalIgnoreCase) >= 0 Then
                                    targetWb = w2
                                    Exit For
                                Else
                                    ReleaseComObjectInternal(w2)
                                End If
                            Next
                            ReleaseComObjectInternal(otherWbs)
                            If targetWb IsNot Nothing Then Exit For
                        Catch
                        Finally
                            If anotherApp IsNot Nothing Then ReleaseComObjectInternal(anotherApp)
                        End Try
                    Next
                End If

                ' With no wb, or no match in any instance, the first instance's active workbook is
                ' used.
                If targetWb Is Nothing Then targetWb = app.ActiveWorkbook
                If targetWb Is Nothing Then
                    Console.WriteLine($"[ResolveSheet] 工作簿定位失败 (wb='{wb}'，ActiveWorkbook 也为空)")
                    Return Nothing
                End If

                ' 工作表按序号定位
                Dim targetSht As Object = Nothing
                Dim idx As Integer
                ' An integer sht counts as a 1-based index only when it is positive and below
                ' MIRROR_DEFER_THRESHOLD. For example, "3" picks the third worksheet if at least
                ' three exist; otherwise targetSht stays Nothing. Zero, negatives and values at or
                ' above the threshold fall through to name matching.
                If Integer.TryParse(sht, idx) AndAlso idx > 0 AndAlso idx < MIRROR_DEFER_THRESHOLD Then
                    Dim shts = targetWb.Worksheets
                    If shts IsNot Nothing Then
                        Dim shtCount As Integer = shts.Count
                        If idx <= shtCount Then
                            targetSht = shts.Item(idx)
                        End If
                        ReleaseComObjectInternal(shts)
                    End If
                ElseIf sht <> "" Then
                    ' 按名定位：三轮匹配
                    Dim shts = targetWb.Worksheets
                    If shts IsNot Nothing Then
                        Dim shtCount As Integer = shts.Count
                        ' 第一轮精准：完全名称匹配（不区分大小写）
                        For i As Integer = 1 To shtCount
                            Dim s = shts.Item(i)
                            If s IsNot Nothing Then
                                Dim sName As String = s.Name
                                ' Same three-pass order as the workbook search, with each pass
                                ' releasing the sheets it rejects.
                                If String.Equals(sName, sht, StringComparison.OrdinalIgnoreCase) Then
                                    targetSht = s : Exit For
                                Else
                                    ReleaseComObjectInternal(s)
                                End If
                            End If
                        Next
                        ' 第二轮：Like模糊匹配（支持通配符"Sheet*"）
                        If targetSht Is Nothing Then
                            For i As Integer = 1 To shtCount
                                Dim s = shts.Item(i)
                                If s IsNot Nothing Then
                                    Dim sName As String = s.Name
                                    ' A pattern such as "Sheet*" matches "Sheet2" here.
                                    If sName Like sht Then
                                        targetSht = s : Exit For
                                    Else
                                        ReleaseComObjectInternal(s)
                                    End If
                                End If
                            Next
                        End If
                        ' 第三轮兜底：子字符串包含匹配
                        If targetSht Is Nothing Then
                            For i As Integer = 1 To shtCount
                                Dim s = shts.Item(i)
                                If s IsNot Nothing Then
                                    Dim sName As String = s.Name
                                    ' Last pass, ordinal and case-insensitive: "data" finds
                                    ' "RawData".
                                    If sName.IndexOf(sht, StringComparison.OrdinalIgnoreCase) >= 0 Then
                                        targetSht = s : Exit For
                                    Else
                                        ReleaseComObjectInternal(s)
                                    End If
                                End If
                            Next
                        End If
                        ReleaseComObjectInternal(shts)
                    End If
                End If

                ' 多表环境下，sht指定工作表未命中，ActiveSheet可能已错，先记录下来
                If targetSht Is Nothing Then
                    ' The active sheet covers an empty sht, an out-of-range index and an unmatched
                    ' name. A warning is logged whenever sht was non-empty, including an
                    ' out-of-range index.
                    targetSht = targetWb.ActiveSheet
                    If sht <> "" Then
                        Console.WriteLine($"[ResolveSheet] 警告: 工作表 '{sht}' 未命中，已回退活动表（跨表寻址有落错表风险）")
                    End If
                End If

                ' Only the sheet goes back to the caller; the workbook is released here and the
                ' sheet is not.
                ReleaseComObjectInternal(targetWb)
                Return targetSht
            Finally
                ' Runs on every exit from the Try, including the early return when no workbook is
                ' found.
                If isApp Then ReleaseComObjectInternal(app)
            End Try
        End Function

    End Class
End Namespace
