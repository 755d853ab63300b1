' Builds a filtered two-dimensional result from a list of source rows and a set of columns, and
' looks up open workbooks and worksheets through the COM Application object.
' PickIntersectionByArray parses the row list, may extend it with ExpandRowListIfNeeded, reads
' those rows in one batch, and then copies the chosen columns into a new 1-based array. It can
' also add a header row and a column of original row numbers. The lookup methods first call
' ResolveApp, then walk Workbooks and then Worksheets. Each COM reference they open is released in
' a Finally, except the one object handed back, and the Application itself is released only when
' ResolveApp marks it as owned.
Imports System.Runtime.InteropServices
Imports VelreDex.ListCOM

Namespace RangeCOM
    Partial Public Class RangeCOM
        Implements IRangeCOM

#Region "私有成员：Excel 对象"
#End Region

        ' ===========================================================================
        ' Pick 函数内的辅助方法（仅 RangeCOM.Pick 使用）
        ' ===========================================================================

#Region "二维数组求交 - 内置行过滤（仅副作用 2 使用）"

        ''' <summary>
        ''' [副作用 2 专用] 按 rowList 批量读取并过滤整行数据，在一个二维数组中直接完成
        ''' 行过滤 + 求交 + 可选表头 + 可选序号列，避免产生中间 RangeCOM。
        ''' 输出行顺序完全跟随 rowList 的顺序。
        ''' </summary>
        ''' <param name="rowSpec">行范围字符串</param>
        ''' <param name="colSpec">列范围字符串</param>
        ''' <param name="includeHeader">是否包含表头</param>
        ''' <param name="addRowIndex">是否添加序号列</param>
        ''' <param name="rMode">判断列模式</param>
        ''' <param name="expandJudge">判断列扩展</param>
        ''' <param name="expandMode">扩展模式</param>
        ''' <param name="origFirstRow">源起始行（用于序号列写原行号）</param>
        ''' <param name="origRowCount">源总行数（用于解析行范围）</param>
        ''' <returns>过滤求交后的二维数组；失败返回 Nothing</returns>
        Private Function PickIntersectionByArray(rowSpec As String, colSpec As String,
                                                 includeHeader As Boolean, addRowIndex As Boolean,
                                                 rMode As Integer, expandJudge As Object,
                                                 expandMode As String,
                                                 origFirstRow As Integer, origRowCount As Integer) As Object
            ' Any exception in the steps below is logged to the console and turns into a Nothing
            ' result, so callers never receive a partly filled array.
            Try
                ' ① 解析边界定义行列表
                Dim rowList As List(Of Integer) = ParseRowIndexList(rowSpec, origRowCount)
                ' An empty parsed row list ends here with Nothing, not with an empty array.
                If rowList.Count = 0 Then Return Nothing

                ' ② 扩展边界行列表（如果启用了扩展）
                rowList = ExpandRowListIfNeeded(rowList, expandJudge, expandMode, rMode)
                ' ExpandRowListIfNeeded returns the input list when no expansion applies, so this
                ' only stops when the list it gives back is Nothing or empty.
                If rowList Is Nothing OrElse rowList.Count = 0 Then Return Nothing

                ' ③ 批量读取所需的所有行数据（一次范围调用）
                Dim allColCount As Integer = 0
                ' allColCount starts at 0. The bounds check in the copy loop uses whatever value
                ' it holds after this read, so with 0 no data cell is copied.
                Dim arr As Array = ReadRowsByIndex(rowList, allColCount)
                If arr Is Nothing Then Return Nothing

                ' The lower bounds are read instead of assumed, so the index arithmetic below
                ' works whatever base the read array uses. Row idx of arr is taken to hold source
                ' row rowList(idx).
                Dim arrLBound0 As Integer = arr.GetLowerBound(0)   ' 行起始索引（通常为 1）
                Dim arrLBound1 As Integer = arr.GetLowerBound(1)   ' 列起始索引（通常为 1）
                Dim intersectRowCount As Integer = rowList.Count     ' 交集行数 = rowList 长度

                ' ④ 解析列范围（支持表头定位 + 多段）
                Dim colHeaderCache As Dictionary(Of String, Integer) = Nothing
                ' The header cache is only loaded when the column spec needs header lookup, so
                ' plain numeric column specs avoid the extra read.
                If NeedsHeaderLookup(colSpec) Then
                    colHeaderCache = LoadHeaderCache()
                End If
                ' colList holds 1-based column numbers within the read rows. It is mapped to arr
                ' through arrLBound1 + column - 1.
                Dim colList As List(Of Integer) = ResolveColumnsCore(colSpec, allColCount, colHeaderCache)
                If colList Is Nothing OrElse colList.Count = 0 Then Return Nothing

                Dim colCnt As Integer = colList.Count

                ' ⑤ 判断 includeHeader 是否实际可行
                Dim firstMinRow As Integer = rowList(0)
                ' The minimum is searched instead of taking the first element, because output
                ' order follows rowList and the list need not be sorted.
                For i As Integer = 1 To rowList.Count - 1
                    If rowList(i) < firstMinRow Then firstMinRow = rowList(i)
                Next

                ' A header is added only when no selected row is row 1, so the header row is never
                ' repeated. For example, rows {4,2} give a minimum of 2 and add a header, while
                ' {3,1,5} give 1 and add none.
                Dim doIncludeHeader As Boolean = (includeHeader AndAlso firstMinRow > 1)
                Dim headerOffset As Integer = If(doIncludeHeader, 1, 0)

                ' ⑥ 构建输出二维数组
                Dim outColCount As Integer = If(addRowIndex, colCnt + 1, colCnt)
                ' Both dimensions start at 1. For example, 4 rows and 3 columns with a header and
                ' a row index column give a 5 by 4 array.
                Dim result As Array = Array.CreateInstance(GetType(Object),
                    {intersectRowCount + headerOffset, outColCount}, {1, 1})

                ' ⑦ 写入表头行（r=1）
                If doIncludeHeader Then
                    ' The header is read from source row 1 of this range. If the read value is not
                    ' an array, the header row keeps empty cells.
                    Dim hdrObj As Object = GetRows(1, "", "").GetValue2(Nothing, False)
                    If TypeOf hdrObj Is Array Then
                        Dim hdrArr As Array = CType(hdrObj, Array)
                        Dim hdrLB0 As Integer = hdrArr.GetLowerBound(0)
                        Dim hdrLB1 As Integer = hdrArr.GetLowerBound(1)
                        Dim hdrColCnt As Integer = hdrArr.GetLength(1)
                        For ci As Integer = 0 To colCnt - 1
                            Dim tc As Integer = colList(ci)
                            ' Header columns outside the read header width are skipped and left
                            ' empty rather than raising an index error.
                            If tc >= 1 AndAlso tc <= hdrColCnt Then
                                result.SetValue(hdrArr.GetValue(hdrLB0, hdrLB1 + tc - 1), 1, ci + 1)
                            End If
                        Next
                    End If
                End If

                ' ⑧ 按 rowList 顺序写入数据行
                For idx As Integer = 0 To intersectRowCount - 1
                    ' idx 是在交集数组中的 0-based 索引
                    For c As Integer = 0 To colCnt - 1
                        ' Columns outside 1..allColCount leave their result cell as Nothing, so a
                        ' bad column number empties one column instead of failing the whole pick.
                        Dim targetCol As Integer = colList(c)
                        If targetCol >= 1 AndAlso targetCol <= allColCount Then
                            ' arr 中的行号 = arrLBound0 + idx
                            result.SetValue(arr.GetValue(arrLBound0 + idx, arrLBound1 + targetCol - 1),
                                            idx + 1 + headerOffset, c + 1)
                        End If
                    Next
                Next

                ' ⑨ 如果需要序号列，写原行号
                If addRowIndex Then
                    ' The extra last column holds the absolute row number. For example, with
                    ' origFirstRow 5 and a rowList entry of 3, it writes 5 + 3 - 1 = 7, so rowList
                    ' values are 1-based offsets within the source.
                    For idx As Integer = 0 To intersectRowCount - 1
                        result.SetValue(origFirstRow + rowList(idx) - 1,
                                        idx + 1 + headerOffset, colCnt + 1)
                    Next
                End If

                Return result

            Catch ex As Exception
                ' Only the message is logged. The stack trace is dropped.
                Console.WriteLine("[PickIntersectionByArray] 异常: " & ex.Message)
                Return Nothing
            End Try
        End Function

#End Region

#Region "通用工具方法（包含尾部扩展、二维数组过滤等）"

        ''' <summary>
        ''' 如果指定了判断列和扩展模式，则扩展 rowList（追加到最后）
        ''' </summary>
        Private Function ExpandRowListIfNeeded(rowList As List(Of Integer),
                                               expandJudge As Object,
                                               expandMode As String,
                                               rMode As Integer) As List(Of Integer)
            ' Without a judge column, the same list instance comes back unchanged.
            If expandJudge Is Nothing Then Return rowList
            If rowList Is Nothing OrElse rowList.Count = 0 Then Return rowList

            Try
                ' If the judge column values cannot be read, there is nothing to compare, so the
                ' unexpanded list is kept.
                Dim judgeVals() As String = ReadJudgeColumnValues(expandJudge)
                If judgeVals Is Nothing Then Return rowList

                ' NormalizeJudgeMode yields an empty string for any mode it does not accept. That
                ' case is reported and treated as no expansion, not as an error.
                Dim mode As String = NormalizeJudgeMode(expandMode)
                If mode = "" Then
                    Console.WriteLine("[RangeCOM.Pick] 不支持的判断模式: " & expandMode & "，支持 same/blank/nonempty/sequence")
                    Return rowList
                End If

                ' The current total row count is passed so ExpandRowsCore has an upper limit for
                ' the rows it may add.
                Dim total As Integer = GetRowCount()
                Dim expanded As List(Of Integer) = ExpandRowsCore(rowList, judgeVals, total, mode, rMode)

                ' An empty expansion result, or any exception on the way, falls back to the
                ' original rowList, so a failed expansion never removes rows.
                If expanded.Count > 0 Then Return expanded

            Catch ex As Exception
                Console.WriteLine("[RangeCOM.ExpandRowListIfNeeded] 异常: " & ex.Message)
            End Try

            Return rowList
        End Function

#End Region


#Region "IRangeCOM 接口补充：Workbook/Worksheet 查找（检索命令原始值）"

        ''' <summary>获取当前 Range 所在的 Worksheet COM 对象</summary>
        Public Function GetWorksheet() As Object Implements IRangeCOM.GetWorksheet
            ' Without a valid range, Nothing is returned before any COM call is made.
            If Not EnsureRange() Then Return Nothing
            Try
                ' A Range's Parent is its worksheet. The helpers below release this reference
                ' after use, so callers of this method are expected to do the same.
                Return _range.Parent
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Reaches the workbook as the worksheet's Parent. The worksheet is released before
        ''' returning, and the workbook reference is passed to the caller.
        ''' </summary>
        Public Function GetWorkbook() As Object Implements IRangeCOM.GetWorkbook
            If Not EnsureRange() Then Return Nothing
            Try
                Dim ws As Object = GetWorksheet()
                If ws Is Nothing Then Return Nothing
                Dim wb As Object = ws.Parent
                ReleaseComObjectInternal(ws)
                Return wb
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Any failure, including a missing range, gives an empty string rather than Nothing.
        ''' </summary>
        Public Function GetWorksheetName() As String Implements IRangeCOM.GetWorksheetName
            If Not EnsureRange() Then Return ""
            Try
                Dim ws As Object = GetWorksheet()
                If ws Is Nothing Then Return ""
                ' The name is copied into a .NET string first, so the worksheet can be released
                ' before returning.
                Dim name As String = CStr(ws.Name)
                ReleaseComObjectInternal(ws)
                Return name
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Walks range to worksheet to workbook, releasing each COM object as soon as its next step
        ''' or name has been read. Failures give an empty string.
        ''' </summary>
        Public Function GetWorkbookName() As String Implements IRangeCOM.GetWorkbookName
            If Not EnsureRange() Then Return ""
            Try
                Dim ws As Object = GetWorksheet()
                If ws Is Nothing Then Return ""
                Dim wb As Object = ws.Parent
                ReleaseComObjectInternal(ws)
                If wb Is Nothing Then Return ""
                Dim name As String = CStr(wb.Name)
                ReleaseComObjectInternal(wb)
                Return name
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' An exact match compares names case-insensitively. A non-exact match uses the VB Like
        ''' operator, whose case handling follows Option Compare. A name without * or ? is wrapped
        ''' as *name*, so "report" becomes "*report*" and matches "Q1 report.xlsx". The first match
        ''' in collection order is returned.
        ''' </summary>
        Public Function FindWorkbook(name As String,
                                     Optional exactMatch As Boolean = True,
                                     Optional anchorRange As Object = "excel") As Object Implements IRangeCOM.FindWorkbook
            ' A blank name returns before any Application object is acquired, so nothing needs
            ' releasing.
            If String.IsNullOrWhiteSpace(name) Then Return Nothing
            Dim app As Object = Nothing
            Dim appOwned As Boolean = False
            ' appOwned records whether this call obtained the Application itself and so must
            ' release it in the outer Finally.
            If Not ResolveApp(anchorRange, app, appOwned) Then Return Nothing
            Try
                Dim wbs As Object = app.Workbooks
                If wbs Is Nothing Then Return Nothing
                Try
                    Dim cnt As Integer = CInt(wbs.Count)
                    For i As Integer = 1 To cnt
                        ' COM collections here are indexed from 1 to Count.
                        Dim wb As Object = wbs.Item(i)
                        If wb Is Nothing Then Continue For
                        ' found stays False for every workbook that does not match, so the Finally
                        ' releases it. The matching one is kept alive for the caller, because the
                        ' Finally also runs on the Return inside the Try.
                        Dim found As Boolean = False
                        Try
                            Dim wbName As String = wb.Name
                            Dim matched As Boolean = False
                            If exactMatch Then
                                matched = String.Equals(wbName, name, StringComparison.OrdinalIgnoreCase)
                            Else
                                Dim pattern As String = name
                                If Not name.Contains("*") AndAlso Not name.Contains("?") Then
                                    pattern = "*" & name & "*"
                                End If
                                matched = wbName Like pattern
                            End If
                            If matched Then
                                found = True
                                Return wb
                            End If
                        Finally
                            If Not found AndAlso wb IsNot Nothing Then
                                ReleaseComObjectInternal(wb)
                            End If
                        End Try
                    Next
                Finally
                    ' The Workbooks collection is released on every exit path, including the early
                    ' Return of a match.
                    If wbs IsNot Nothing Then ReleaseComObjectInternal(wbs)
                End Try
                Return Nothing
            Finally
                ' An Application taken from the anchor or from the anchored helper is not released
                ' here, since appOwned is False for those.
                If appOwned AndAlso app IsNot Nothing Then
                    ReleaseComObjectInternal(app)
                End If
            End Try
        End Function

        ''' <summary>
        ''' wbName limits the search to workbooks whose name equals it ignoring case, or matches it
        ''' as a Like pattern without automatic wildcards. An empty wbName searches every open
        ''' workbook, and the first matching sheet across them is returned.
        ''' </summary>
        Public Function FindWorksheet(name As String,
                                      Optional exactMatch As Boolean = True,
                                      Optional wbName As String = "",
                                      Optional anchorRange As Object = "excel") As Object Implements IRangeCOM.FindWorksheet
            If String.IsNullOrWhiteSpace(name) Then Return Nothing
            Dim app As Object = Nothing
            Dim appOwned As Boolean = False
            If Not ResolveApp(anchorRange, app, appOwned) Then Return Nothing
            Try
                Dim wbs As Object = app.Workbooks
                If wbs Is Nothing Then Return Nothing
                Try
                    Dim wbCnt As Integer = CInt(wbs.Count)
                    For wi As Integer = 1 To wbCnt
                        Dim wb As Object = wbs.Item(wi)
                        If wb Is Nothing Then Continue For
                        Try
                            Dim curWbName As String = wb.Name
                            If wbName <> "" Then
                                Dim wbMatch As Boolean = False
                                If String.Equals(wbName, curWbName, StringComparison.OrdinalIgnoreCase) Then
                                    wbMatch = True
                                ElseIf curWbName Like wbName Then
                                    wbMatch = True
                                End If
                                If Not wbMatch Then
                                    ' Continue For inside the Try still runs the Finally, so a
                                    ' skipped workbook is released.
                                    Continue For
                                End If
                            End If
                            Dim wsses As Object = wb.Worksheets
                            ' A workbook without a Worksheets collection is skipped. Its Finally
                            ' still releases the workbook.
                            If wsses Is Nothing Then Continue For
                            Try
                                Dim wsCnt As Integer = CInt(wsses.Count)
                                For si As Integer = 1 To wsCnt
                                    Dim ws As Object = wsses.Item(si)
                                    If ws Is Nothing Then Continue For
                                    ' As in FindWorkbook, only the matching worksheet escapes the
                                    ' release, because it is the object handed back.
                                    Dim found As Boolean = False
                                    Try
                                        Dim wsN As String = ws.Name
                                        Dim matched As Boolean = False
                                        If exactMatch Then
                                            matched = String.Equals(wsN, name, StringComparison.OrdinalIgnoreCase)
                                        Else
                                            Dim pattern As String = name
                                            If Not name.Contains("*") AndAlso Not name.Contains("?") Then
                                                pattern = "*" & name & "*"
                                            End If
                                            matched = wsN Like pattern
                                        End If
                                        If matched Then
                                            found = True
                                            Return ws
                                        End If
                                    Finally
                                        If Not found AndAlso ws IsNot Nothing Then
                                            ReleaseComObjectInternal(ws)
                                        End If
                                    End Try
                                Next
                            Finally
                                If wsses IsNot Nothing Then ReleaseComObjectInternal(wsses)
                            End Try
                        Finally
                            ' The parent workbook is released unconditionally, since only the
                            ' worksheet is returned to the caller.
                            If wb IsNot Nothing Then ReleaseComObjectInternal(wb)
                        End Try
                    Next
                Finally
                    If wbs IsNot Nothing Then ReleaseComObjectInternal(wbs)
                End Try
                Return Nothing
            Finally
                If appOwned AndAlso app IsNot Nothing Then
                    ReleaseComObjectInternal(app)
                End If
            End Try
        End Function

        ''' <summary>
        ''' Always returns a ListCOM, which is empty when no Application can be resolved. A
        ''' non-empty filter is a Like pattern with no automatic wrapping, for example "*.xlsx".
        ''' </summary>
        Public Function ListWorkbookNames(Optional filter As String = "",
                                          Optional anchorRange As Object = "excel") As ListCOM.ListCOM Implements IRangeCOM.ListWorkbookNames
            Dim result As New ListCOM.ListCOM()
            Dim app As Object = Nothing
            Dim appOwned As Boolean = False
            If Not ResolveApp(anchorRange, app, appOwned) Then Return result
            Try
                Dim wbs As Object = app.Workbooks
                If wbs Is Nothing Then Return result
                Try
                    Dim cnt As Integer = CInt(wbs.Count)
                    For i As Integer = 1 To cnt
                        Dim wb As Object = wbs.Item(i)
                        If wb Is Nothing Then Continue For
                        Try
                            Dim wbName As String = wb.Name
                            ' An empty filter lists every workbook name.
                            If filter = "" OrElse wbName Like filter Then
                                result.Add(wbName)
                            End If
                        Finally
                            If wb IsNot Nothing Then ReleaseComObjectInternal(wb)
                        End Try
                    Next
                Finally
                    If wbs IsNot Nothing Then ReleaseComObjectInternal(wbs)
                End Try
            Finally
                If appOwned AndAlso app IsNot Nothing Then
                    ReleaseComObjectInternal(app)
                End If
            End Try
            Return result
        End Function

        ''' <summary>
        ''' Entries are written as "[Book]Sheet". The filter is tested against both the full entry
        ''' and the bare sheet name, so "Sheet*" keeps "[A.xlsx]Sheet1". The workbook filter behaves
        ''' as in FindWorksheet.
        ''' </summary>
        Public Function ListWorksheetNames(Optional filter As String = "",
                                           Optional wbName As String = "",
                                           Optional anchorRange As Object = "excel") As ListCOM.ListCOM Implements IRangeCOM.ListWorksheetNames
            Dim result As New ListCOM.ListCOM()
            Dim app As Object = Nothing
            Dim appOwned As Boolean = False
            If Not ResolveApp(anchorRange, app, appOwned) Then Return result
            Try
                Dim wbs As Object = app.Workbooks
                If wbs Is Nothing Then Return result
                Try
                    Dim cnt As Integer = CInt(wbs.Count)
                    For i As Integer = 1 To cnt
                        Dim wb As Object = wbs.Item(i)
                        If wb Is Nothing Then Continue For
                        Try
                            Dim wbN As String = wb.Name
                            If wbName <> "" Then
                                Dim wbMatch As Boolean = False
                                If String.Equals(wbName, wbN, StringComparison.OrdinalIgnoreCase) Then
                                    wbMatch = True
                                ElseIf wbN Like wbName Then
                                    wbMatch = True
                                End If
                                If Not wbMatch Then
                                    ' Skipping via Continue For still releases the workbook in the
                                    ' Finally below.
                                    Continue For
                                End If
                            End If
                            Dim wsses As Object = wb.Worksheets
                            If wsses Is Nothing Then Continue For
                            Try
                                Dim wsCnt As Integer = CInt(wsses.Count)
                                For s As Integer = 1 To wsCnt
                                    Dim ws As Object = wsses.Item(s)
                                    If ws Is Nothing Then Continue For
                                    Try
                                        Dim wsName As String = ws.Name
                                        Dim fullName As String = "[" & wbN & "]" & wsName
                                        ' The bare sheet name is also tried so a filter need not
                                        ' mention the workbook.
                                        If filter = "" OrElse fullName Like filter OrElse wsName Like filter Then
                                            result.Add(fullName)
                                        End If
                                    Finally
                                        If ws IsNot Nothing Then ReleaseComObjectInternal(ws)
                                    End Try
                                Next
                            Finally
                                If wsses IsNot Nothing Then ReleaseComObjectInternal(wsses)
                            End Try
                        Finally
                            If wb IsNot Nothing Then ReleaseComObjectInternal(wb)
                        End Try
                    Next
                Finally
                    If wbs IsNot Nothing Then ReleaseComObjectInternal(wbs)
                End Try
            Finally
                If appOwned AndAlso app IsNot Nothing Then
                    ReleaseComObjectInternal(app)
                End If
            End Try
            Return result
        End Function

        ''' <summary>
        ''' 解析 Application 对象：优先取锚点 Range 的 Application，其次取已锚定的程序，最后按进程类型获取运行中的实例
        ''' </summary>
        Private Function ResolveApp(anchorRange As Object, ByRef app As Object, ByRef appOwned As Boolean) As Boolean
            ' The outputs are reset first, so on failure callers see Nothing and an unowned
            ' Application.
            app = Nothing
            appOwned = False
            ' A non-string anchor is treated as a COM object to read its Application from. A
            ' string anchor only selects which ProgIDs to try.
            If anchorRange IsNot Nothing AndAlso Not TypeOf anchorRange Is String Then
                Try
                    ' Errors are swallowed so the next source can be tried.
                    app = anchorRange.Application
                Catch ex As Exception
                End Try
                If app Is Nothing Then
                    Try
                        ' Fallback through the anchor's Parent. The parent is released once its
                        ' Application has been read.
                        Dim parentObj As Object = anchorRange.Parent
                        If parentObj IsNot Nothing Then
                            app = parentObj.Application
                            ReleaseComObjectInternal(parentObj)
                        End If
                    Catch ex As Exception
                    End Try
                End If
            End If
            If app Is Nothing Then
                Dim anchoredApp As Object = Nothing
                ' An anchored Application takes priority over any running instance. It returns at
                ' once with appOwned False, so no caller releases it.
                If ExcelHelper.ExcelHelper.TryGetAnchoredApp(anchoredApp) Then
                    app = anchoredApp
                    Return True
                End If
                Dim appKind As String = "excel"
                ' The string anchor is trimmed and lower-cased. "wps" tries the three other
                ' ProgIDs before Excel.Application, and any other string, including the default
                ' "excel", tries Excel.Application first.
                If anchorRange IsNot Nothing AndAlso TypeOf anchorRange Is String Then appKind = CStr(anchorRange).Trim().ToLower()
                Dim progIds() As String = If(appKind = "wps",
                    New String() {"ET.Application", "Ket.Application", "KWPS.Application", "Excel.Application"},
                    New String() {"Excel.Application", "ET.Application", "Ket.Application", "KWPS.Application"})
                For Each progId As String In progIds
                    Try
                        ' Attaches to an already running instance for each ProgID in turn. A
                        ' failure moves on to the next ProgID.
                        app = ExcelHelper.ExcelHelper.GetActiveObject(progId)
                        If app IsNot Nothing Then
                            ' Only an Application obtained here is owned, so the calling method
                            ' releases it when done.
                            appOwned = True
                            Exit For
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
            ' True exactly when some source produced an Application object.
            Return app IsNot Nothing
        End Function

#End Region
    End Class
End Namespace
