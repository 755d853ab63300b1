' Locates workbooks and host applications among the spreadsheet instances returned by
' SD_CollectApps, and builds the fixed four-sheet layout of a declaration workbook.
' FindOpenWorkbookByPath and FindBestAppViaWindows each take a fresh instance list and choose from
' it; SD_StartNewApp attaches to or launches an instance by ProgID. SD_BuildDeclarationSheets
' renames or adds sheets, then on each one calls SD_ApplyTextFormatAE, SD_WriteSheetHeaders and
' SD_ApplyColumnWidths in that order, deletes extra sheets and reorders the rest. The shared
' static tables fix sheet names and order, column widths and hidden columns, all keyed by sheet
' name.
Imports System.Globalization
Imports System.Runtime.InteropServices

Namespace ExcelHelper
    Partial Public Class ExcelHelper
        Implements IExcelHelper

        ''' <summary>
        ''' The array order is the final tab order: the build step renames, deletes beyond this
        ''' count, and moves sheets to match these positions.
        ''' </summary>
        Private Shared ReadOnly SD_RequiredSheets As String() = {"表头数据", "表体数据", "合并导出数据", "快速登记本"}
        ' Column widths and hidden columns per sheet ("A:12,B:8.5"); none are configured, so sheets keep Excel's widths.
        Private Shared ReadOnly SD_ColWidthTpl As New Dictionary(Of String, String)
        ''' <summary>
        ''' Used instead of SD_ColWidthTpl when mode is "核注清单"; while empty, SD_ApplyColumnWidths
        ''' leaves every sheet in that mode unchanged.
        ''' </summary>
        Private Shared ReadOnly SD_ColWidthTplInvt As New Dictionary(Of String, String)
        ''' <summary>
        ''' Consulted only after a non-empty width spec is found for the sheet, so with empty width
        ''' tables no column is ever hidden.
        ''' </summary>
        Private Shared ReadOnly SD_HiddenColsTpl As New Dictionary(Of String, String())

        ''' <summary>在所有已运行的 Excel 实例中找到打开了目标文件的 Workbook 对象。
        ''' 优先返回非只读的那一份；只找到只读的则返回只读的那一份。</summary>
        Public Shared Function FindOpenWorkbookByPath(ByVal fullPath As String, Optional ByRef instCount As Integer = 0) As Object
            ' 返回 fullPath 已在某个打开的 Excel 实例内的 Workbook 对象。instCount 回传可访问的实例数，便于上游诊断。
            instCount = 0 : If String.IsNullOrEmpty(fullPath) Then Return Nothing
            Dim writableMatch As Object = Nothing
            Dim readOnlyFallback As Object = Nothing
            Dim apps As List(Of Object) = SD_CollectApps()
            OWB_Log("找簿收集：真实例=" & apps.Count)
            For ai As Integer = 0 To apps.Count - 1
                Dim app As Object = apps(ai)
                Dim wbs As Object = Nothing
                Try
                    wbs = app.Workbooks
                    ' Counts only instances whose Workbooks collection could be read, so instCount
                    ' can be lower than the number of collected apps.
                    instCount += 1
                    Dim n As Integer = wbs.Count
                    ' COM collections are 1-based, hence 1 To Count.
                    For i As Integer = 1 To n
                        Dim wbTest As Object = wbs.Item(i)
                        Dim hit As Boolean = False
                        Try
                            Dim nm As String = Convert.ToString(wbTest.FullName)
                            ' A case-insensitive string comparison with no path normalization, so
                            ' the same file written as a relative path or with other separators
                            ' does not match.
                            If String.Compare(nm, fullPath, StringComparison.OrdinalIgnoreCase) = 0 Then
                                Dim isRO As Boolean = False
                                Try : isRO = wbTest.ReadOnly : Catch : End Try
                                ' writableMatch holds the first writable match and readOnlyFallback
                                ' the first read-only match.
                                If Not isRO AndAlso writableMatch Is Nothing Then
                                    writableMatch = wbTest : hit = True
                                ElseIf readOnlyFallback Is Nothing Then
                                    readOnlyFallback = wbTest : hit = True
                                End If
                            End If
                        Finally
                            ' Every workbook that is not kept as a candidate is released at once,
                            ' so only the returned objects hold live references.
                            If Not hit Then ReleaseComObject(wbTest)
                        End Try
                        ' A writable match ends the search: it stops this inner loop here and the
                        ' outer loop below.
                        If writableMatch IsNot Nothing Then Exit For
                    Next
                Catch
                    ' 单实例 Workbooks.Count 或 COM 调用异常，跳过、试下一位
                Finally
                    ' The Finally releases the collection even when Count or Item throws partway
                    ' through one instance.
                    ReleaseComObject(wbs)
                End Try
                If writableMatch IsNot Nothing Then Exit For
            Next
            ' Example: read-only copy in instance 1, writable copy in instance 2, so the
            ' instance-2 workbook is returned; with only read-only copies the first one found is
            ' returned.
            Return If(writableMatch IsNot Nothing, writableMatch, readOnlyFallback)
        End Function

        ''' <summary>分三档挑出最合适的 Excel 实例：
        ''' 1) Visible=True 且有工作簿；
        ''' 2) 任意可见实例（无工作簿也行）；
        ''' 3) 任意有工作簿的实例。
        ''' 都没有则返回 Nothing。</summary>
        Public Shared Function FindBestAppViaWindows() As Object
            Dim apps As List(Of Object) = SD_CollectApps()
            ' These lists run parallel to apps by index; a failed Visible or Workbooks.Count read
            ' records False or 0, so that instance fails the matching tiers instead of aborting
            ' the scan.
            Dim vis As New List(Of Boolean) : Dim wbc As New List(Of Integer)
            For ai As Integer = 0 To apps.Count - 1
                Dim visible As Boolean = False : Dim wbCount As Integer = 0
                Try : visible = apps(ai).Visible : Catch : End Try
                Try : wbCount = apps(ai).Workbooks.Count : Catch : End Try
                vis.Add(visible) : wbc.Add(wbCount)
            Next
            OWB_Log("三档梯收集：真实例=" & apps.Count & " 明细=" & String.Join("/", Array.ConvertAll(wbc.ToArray(), Function(Z As Integer) Z.ToString())))
            ' Example: A is visible with 0 workbooks and B is hidden with 2, so tier 1 finds
            ' nothing and tier 2 returns A before tier 3 could pick B.
            For tier As Integer = 1 To 3
                For ai As Integer = 0 To apps.Count - 1
                    Dim ok As Boolean = False
                    If tier = 1 Then
                        ok = vis(ai) AndAlso wbc(ai) > 0
                    ElseIf tier = 2 Then
                        ok = vis(ai)
                    Else
                        ok = wbc(ai) > 0
                    End If
                    If ok Then Return apps(ai)
                Next
            Next
            Return Nothing
        End Function

#Region "Sas：报关单/核注清单建簿共用层"

        ''' <summary>把 titles 作为表头一次写入 ws 的第 1 行。</summary>
        Private Sub SD_WriteSheetHeaders(ws As Object, titles As String())
            Dim n As Integer = titles.Length
            ' A 1-by-n array with lower bounds of 1 matches the shape Range.Value2 expects, so the
            ' whole row is written in a single COM call.
            Dim arr As Array = Array.CreateInstance(GetType(Object), New Integer() {1, n}, New Integer() {1, 1})
            Dim rg As Object
            For i As Integer = 0 To n - 1 : arr.SetValue(titles(i), 1, i + 1) : Next
            rg = Nothing
            Try
                rg = ws.Range(ws.Cells(1, 1), ws.Cells(1, n))
                rg.Value2 = arr
            Finally
                ReleaseComObject(rg)
            End Try
        End Sub

        ''' <summary>给 sheet 的 A:E 预设文本格式（防长编号丢前导 0）；报关单的表头数据/合并导出数据再加 C:D、J、L、U、Y、AD、AF 列，表体数据加 C 列；合并导出数据再加 BH 列。</summary>
        Private Sub SD_ApplyTextFormatAE(ws As Object, sheetName As String, mode As String)
            ' Every sheet in every mode gets A:E as text, whatever else is added.
            Dim ranges As New List(Of String) : ranges.Add("A:E")
            If String.Equals(mode, "报关单", StringComparison.Ordinal) Then
                Select Case sheetName
                    Case "表头数据", "合并导出数据" : ranges.Add("C:D") : ranges.Add("J:J") : ranges.Add("L:L") : ranges.Add("U:U") : ranges.Add("Y:Y") : ranges.Add("AD:AD") : ranges.Add("AF:AF")
                    Case "表体数据" : ranges.Add("C:C")
                End Select
            End If
            ' BH is added for the merged-export sheet whatever the mode, unlike the mode-specific
            ' columns above.
            Select Case sheetName
                Case "合并导出数据" : ranges.Add("BH:BH")
            End Select
            For Each rg As String In ranges
                Dim cRg As Object = Nothing
                ' "@" is the text number format; a failure on one column is swallowed so the
                ' remaining ranges are still formatted.
                Try : cRg = ws.Columns(rg) : cRg.NumberFormatLocal = "@" : Catch ex As Exception : Finally : ReleaseComObject(cRg) : End Try
            Next
        End Sub

        ''' <summary>按 mode 选列宽表（报关单/核注清单）给 sheet 设列宽，再按 SD_HiddenColsTpl 隐藏指定列；其他 mode 不处理。</summary>
        Private Sub SD_ApplyColumnWidths(ws As Object, sheetName As String, mode As String)
            Dim tpl As Dictionary(Of String, String) = Nothing
            If String.Equals(mode, "报关单", StringComparison.Ordinal) Then
                tpl = SD_ColWidthTpl
            ElseIf String.Equals(mode, "核注清单", StringComparison.Ordinal) Then
                tpl = SD_ColWidthTplInvt
            Else
                Exit Sub
            End If
            Dim spec As String = Nothing
            ' A missing or empty spec leaves the sub here, before the hidden-column step as well.
            If Not tpl.TryGetValue(sheetName, spec) OrElse String.IsNullOrEmpty(spec) Then Exit Sub
            For Each part As String In spec.Split(","c)
                ' Items without exactly one colon are skipped, for example "A" or "A:1:2".
                Dim kv As String() = part.Split(":"c) : If kv.Length <> 2 Then Continue For
                Dim colName As String = kv(0).Trim, w As Double = 0.0
                ' Invariant culture makes "8.5" parse the same under any locale; example:
                ' "A:12,B:8.5,C:x,D:0" sets A and B, and skips C (unparseable) and D (not
                ' positive).
                If Not (colName <> "" AndAlso Double.TryParse(kv(1).Trim, NumberStyles.Float, CultureInfo.InvariantCulture, w)) OrElse w <= 0 Then Continue For
                Dim col As Object = Nothing
                Try : col = ws.Columns(colName) : col.ColumnWidth = w : Catch ex As Exception : Finally : ReleaseComObject(col) : End Try
            Next
            Dim hid As String() = Nothing
            If SD_HiddenColsTpl.TryGetValue(sheetName, hid) AndAlso hid IsNot Nothing Then
                For Each c As String In hid
                    If String.IsNullOrEmpty(c) Then Continue For
                    Dim col As Object = Nothing
                    Try : col = ws.Columns(c) : col.Hidden = True : Catch ex As Exception : Finally : ReleaseComObject(col) : End Try
                Next
            End If
        End Sub

        ''' <summary>建/裁好 wb 的必要 sheet：按 SD_RequiredSheets 定序，已有的依序改名、少的用 Add 补，并写好文本格式 + 表头 + 列宽；
        ''' 多余的 sheet 删掉，最后按 SD_RequiredSheets 的顺序挪位。</summary>
        Private Sub SD_BuildDeclarationSheets(wb As Object, mode As String)
            Dim sheets As Object = Nothing
            Try
                ' have is read once before any Add, so positions up to have reuse existing sheets
                ' and later positions get new ones.
                sheets = wb.Worksheets : Dim have As Integer = sheets.Count
                For si As Integer = 0 To SD_RequiredSheets.Length - 1
                    Dim s As Object = Nothing
                    ' Example: a one-sheet workbook has its sheet renamed to the first required
                    ' name, and three sheets are added for the rest; the late-bound Add takes no
                    ' arguments.
                    If si < have Then s = sheets.Item(si + 1) Else s = sheets.GetType.InvokeMember("Add", Reflection.BindingFlags.InvokeMethod, Nothing, sheets, New Object() {})
                    Try
                        ' Text format is set before the headers are written, because Excel stores
                        ' values typed into text-formatted cells as text.
                        s.Name = SD_RequiredSheets(si) : SD_ApplyTextFormatAE(s, SD_RequiredSheets(si), mode)
                        SD_WriteSheetHeaders(s, SD_GetSheetHeaders(SD_RequiredSheets(si), mode)) : SD_ApplyColumnWidths(s, SD_RequiredSheets(si), mode)
                    Finally : ReleaseComObject(s)
                    End Try
                Next
                Dim n As Integer = sheets.Count
                ' Walking down from the last index deletes everything past the required count
                ' without shifting the indices still to be visited.
                For i As Integer = n To SD_RequiredSheets.Length + 1 Step -1
                    Dim x As Object = sheets.Item(i)
                    Try : x.Delete() : Finally : ReleaseComObject(x) : End Try
                Next
                For si As Integer = 0 To SD_RequiredSheets.Length - 1
                    Dim s As Object = Nothing, a2 As Object = Nothing
                    Try
                        ' Sheets are fetched by name because Add may not place new sheets at the
                        ' end; Move(a2) puts the sheet before whatever currently sits at its
                        ' target position.
                        s = sheets.Item(SD_RequiredSheets(si))
                        If s.Index <> (si + 1) Then a2 = sheets.Item(si + 1) : s.Move(a2)
                    Catch ex As Exception : Finally : ReleaseComObject(a2) : ReleaseComObject(s)
                    End Try
                Next
            Finally : ReleaseComObject(sheets)
            End Try
        End Sub

        Private Function SD_StartNewApp() As Object
            ' 先按各 ProgID 用 Marshal.GetActiveObject 挂已有实例；都没有才起新实例。
            Dim progIds As String() = {"Excel.Application", "ET.Application", "Ket.Application", "KWPS.Application"}
            For Each nm As String In progIds
                Try
                    ' The ProgIDs are tried in array order, and the first running instance found
                    ' is reused and made visible.
                    Dim app As Object = GetActiveObject(nm)
                    If app IsNot Nothing Then
                        Try : app.Visible = True : Catch : End Try
                        SD_Log("SD_StartNewApp 挂现役实例 " & nm & "（单进程律）")
                        Return app
                    End If
                Catch
                End Try
            Next
            ' 无已有实例，才按序起新：Excel > ET(WPS) > Ket(WPS) > KWPS(WPS)
            For Each nm As String In progIds
                Try
                    Dim t As Type = Type.GetTypeFromProgID(nm)
                    ' A ProgID that is not registered gives Nothing here and is skipped.
                    If t Is Nothing Then Continue For
                    Dim app As Object = Activator.CreateInstance(t)
                    If app IsNot Nothing Then
                        Try : app.Visible = True : Catch : End Try
                        Return app
                    End If
                Catch ex As Exception
                End Try
            Next
            ' Nothing is returned only when no ProgID could be attached to or created.
            Return Nothing
        End Function

#End Region

    End Class
End Namespace
