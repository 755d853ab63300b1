' Finds a running spreadsheet application and returns its workbooks and worksheets, optionally
' filtered by case-insensitive Like patterns on their names. GetApplication tries the anchor
' lookup first, then the anchored-app cache, then a list of ProgIDs whose order depends on the
' anchor string. GetWorkbooks, GetWorksheets and GetWorkbookNames all build on it. With no filter,
' the live COM collection is returned as is; with a filter, a ListCOM holds the matches and every
' non-matching item is released. Two helpers fold integer column lists into inclusive {start, end}
' runs.
Imports System.Runtime.InteropServices

Namespace ExcelHelper
    Partial Public Class ExcelHelper
    Implements IExcelHelper
    
    ''' <summary>
    ''' Makes one pass and grows the current run while the next value equals its end (a duplicate,
    ''' skipped) or its end plus one; any other value closes the run. Nothing is sorted here, so
    ''' only neighbouring entries merge. Example: 3,4,4,5,8,9,2 gives {3,5},{8,9},{2,2}.
    ''' </summary>
    Private Function MergeContiguous(sorted As List(Of Integer)) As List(Of Integer())
        Dim result As New List(Of Integer())
        If sorted.Count = 0 Then Return result

        Dim rangeStart = sorted(0)
        Dim rangeEnd = sorted(0)

        ' Starts at index 1 because element 0 already seeds the first run.
        For k = 1 To sorted.Count - 1
            ' 跳过重复列（WPS 同一列被多次重复时）
            If sorted(k) = rangeEnd Then
                Continue For
            ElseIf sorted(k) = rangeEnd + 1 Then
                rangeEnd = sorted(k)
            Else
                result.Add({rangeStart, rangeEnd})
                rangeStart = sorted(k)
                rangeEnd = sorted(k)
            End If
        Next

        ' The loop closes a run only when it meets a gap, so the last open run is added here. Any
        ' non-empty input therefore yields at least one pair.
        result.Add({rangeStart, rangeEnd})
        Return result
    End Function

    ''' <summary>
    ''' 将保序的列号列表合并为连续区间
    ''' SUBTOTAL/OFFSET 无法处理 min &gt; max，不可按定位顺序排序
    ''' </summary>
    ''' <param name="cols">保序的 1-based 列号列表（如 23,21,22,24,9...）</param>
    ''' <returns>连续区间列表，每个元素 {列起始, 列结束}</returns>
    Private Function MergeContiguousPreserveOrder(cols As List(Of Integer)) As List(Of Integer())
        ' Uses the same walk as MergeContiguous. Example 23,21,22,24,9 gives
        ' {23,23},{21,22},{24,24},{9,9}. A descending step such as 5 then 4 starts a new run, so
        ' every pair has start no greater than end.
        Dim result As New List(Of Integer())
        If cols.Count = 0 Then Return result

        Dim rangeStart = cols(0)
        Dim rangeEnd = cols(0)

        For i = 1 To cols.Count - 1
            ' 跳过重复列（WPS 同一列被多次重复时）
            If cols(i) = rangeEnd Then
                Continue For
            ElseIf cols(i) = rangeEnd + 1 Then
                rangeEnd = cols(i)
            Else
                result.Add({rangeStart, rangeEnd})
                rangeStart = cols(i)
                rangeEnd = cols(i)
            End If
        Next

        result.Add({rangeStart, rangeEnd})
        Return result
    End Function

    Public Function GetApplication(
    Optional ByVal anchorRange As Object = "excel") As Object Implements IExcelHelper.GetApplication
        Try
            ' 复用 GetAppFromAnchor（类型验证 + 缓存 + 持久化锚点）
            Dim fromAnchor = GetAppFromAnchor(anchorRange)
            If fromAnchor IsNot Nothing Then Return fromAnchor

            ' 持久化锚点未命中，尝试从缓存 TryGetAnchoredApp
            Dim cached As Object = Nothing
            If TryGetAnchoredApp(cached) Then Return cached

            ' 最终 fallback：按扫描顺序 Marshal.GetActiveObject 逐个尝试
            Dim wbName As String = ""
            ' Only a string anchor affects the order. A range object or any other type leaves
            ' wbName empty and gets the Excel-first order.
            If TypeOf anchorRange Is String Then wbName = CStr(anchorRange).Trim().ToLower()

            Dim appNames As New List(Of String)
            ' Matches only the exact text "wps" after trimming and lower-casing.
            If wbName = "wps" Then
                appNames.AddRange({"ET.Application", "Ket.Application", "KWPS.Application", "Excel.Application"})
            Else
                appNames.AddRange({"Excel.Application", "ET.Application", "Ket.Application", "KWPS.Application"})
            End If

            ' Guards against the same ProgID being tried twice; in the lists built above each name
            ' appears once.
            Dim triedExcel As New HashSet(Of String)
            For Each appName As String In appNames
                If triedExcel.Contains(appName) Then Continue For
                triedExcel.Add(appName)

                ' GetActiveObject throws when no instance is registered under that ProgID, so the
                ' failure is swallowed and the next name is tried.
                Try
                    Dim candApp = GetActiveObject(appName)
                    If candApp IsNot Nothing Then Return candApp
                Catch ex As Exception
                End Try
            Next
            Return Nothing

        Catch ex As Exception
            ' Any failure in the anchor or cache lookups gives Nothing instead of raising an
            ' exception to the caller.
            Return Nothing
        End Try
    End Function

    Public Function GetWorkbooks(
        Optional ByVal anchorRange As Object = "excel",
        Optional wb As String = "") As Object Implements IExcelHelper.GetWorkbooks
        Dim app As Object = Nothing
        Dim applicationsCollection As Object = Nothing

        Try
            app = GetApplication(anchorRange)
            If app Is Nothing Then Return Nothing

            applicationsCollection = app.Workbooks

            ' 无参数：返回完整集合
            If String.IsNullOrEmpty(wb) Then
                ' Clearing both locals keeps the Finally block from releasing them, so the
                ' returned collection stays usable for the caller.
                Dim result As Object = applicationsCollection
                applicationsCollection = Nothing ' 防止 Finally 释放
                app = Nothing
                Return result
            End If

            ' 有参数：过滤
            Dim filteredApps As New ListCOM.ListCOM()

            For Each wbApp As Object In applicationsCollection
                If wbApp Is Nothing Then Continue For

                Try
                    Dim wbName As String = CStr(wbApp.Name)

                    ' 支持通配符
                    If LCase(wbName) Like LCase(wb) Then
                        filteredApps.Add(wbApp)
                    Else
                        ReleaseComObject(wbApp)
                    End If
                Catch ex As Exception
                    If wbApp IsNot Nothing Then ReleaseComObject(wbApp)
                End Try
            Next

            ' Matching workbooks stay unreleased inside the list for the caller. The collection
            ' and app are released in Finally.
            Return filteredApps

        Catch ex As Exception
            Return Nothing
        Finally
            If applicationsCollection IsNot Nothing AndAlso Marshal.IsComObject(applicationsCollection) Then
                ReleaseComObject(applicationsCollection)
            End If

            If app IsNot Nothing AndAlso Marshal.IsComObject(app) Then
                ReleaseComObject(app)
            End If
        End Try
    End Function


    Public Function GetWorksheets(
        Optional ByVal anchorRange As Object = "excel",
        Optional wb As String = "",
        Optional sh As String = ""
    ) As Object Implements IExcelHelper.GetWorksheets

        Try
            ' With no workbook pattern, sheets come from the workbook that holds the anchor cell,
            ' not from every open workbook.
            If String.IsNullOrEmpty(wb) Then
                ' 当前工作簿的所有工作表
                Dim anchorCell = ResolveAnchorRange(anchorRange)
                If anchorCell Is Nothing Then Return Nothing

                Dim anchorSheet = GetParentSheet(anchorCell)
                ' The resolved anchor is released as soon as its sheet is known.
                ReleaseResolvedAnchor(anchorCell, anchorRange)
                If anchorSheet Is Nothing Then Return Nothing

                ' A worksheet's Parent is its workbook.
                Dim wbApp = anchorSheet.Parent

                ReleaseComObject(anchorSheet)
                If wbApp Is Nothing Then Return Nothing

                Dim sheetCollection = wbApp.Worksheets
                If String.IsNullOrEmpty(sh) Then
                    Dim retVal = sheetCollection
                    ' The collection is handed back to the caller, so only the workbook reference
                    ' is released.
                    sheetCollection = Nothing
                    ReleaseComObject(wbApp)
                    wbApp = Nothing
                    Return retVal
                End If

                Dim filteredSheets As New ListCOM.ListCOM()

                For Each wsSheet In sheetCollection
                    If wsSheet Is Nothing Then Continue For
                    Try
                        Dim shName As String = wsSheet.Name
                        ' 支持通配符和模糊匹配
                        If LCase(shName) Like LCase(sh) Then
                            filteredSheets.Add(wsSheet)
                        Else
                            ReleaseComObject(wsSheet)
                        End If
                    Catch ex As Exception
                        If wsSheet IsNot Nothing Then ReleaseComObject(wsSheet)
                    End Try
                Next

                ' Non-matching sheets were released inside the loop; the matches remain in
                ' filteredSheets.
                ReleaseComObject(sheetCollection)
                ReleaseComObject(wbApp)
                Return filteredSheets
            Else
                ' In this branch, sheets from every workbook that matches wb are gathered into one
                ' flat list.
                Dim app = GetApplication(anchorRange)
                If app Is Nothing Then Return Nothing

                Dim workbookCollection = app.Workbooks
                Dim filteredWorkbooks As New ListCOM.ListCOM()

                For Each wbFile In workbookCollection
                    If wbFile Is Nothing Then Continue For
                    Try
                        Dim wbName As String = wbFile.Name
                        ' 支持通配符和模糊匹配
                        If LCase(wbName) Like LCase(wb) Then
                            Dim wsSheets = wbFile.Worksheets
                            If String.IsNullOrEmpty(sh) Then
                                ' An empty sheet pattern adds every sheet of the matching
                                ' workbook.
                                For Each wsSheet In wsSheets
                                    If wsSheet IsNot Nothing Then filteredWorkbooks.Add(wsSheet)

                                Next
                            Else
                                For Each wsSheet In wsSheets
                                    If wsSheet Is Nothing Then Continue For
                                    Try
                                        Dim shName As String = wsSheet.Name
                                        ' 支持通配符和模糊匹配
                                        If LCase(shName) Like LCase(sh) Then
                                            filteredWorkbooks.Add(wsSheet)
                                        Else
                                            ReleaseComObject(wsSheet)
                                        End If
                                    Catch ex As Exception
                                        If wsSheet IsNot Nothing Then ReleaseComObject(wsSheet)
                                    End Try
                                Next

                            End If

                            ReleaseComObject(wsSheets)
                        End If
                    Catch ex As Exception
                    End Try
                    ' Each workbook is released after its sheets are taken, whether it matched or
                    ' not. Sheets placed in the list are not released.
                    ReleaseComObject(wbFile)
                Next

                ReleaseComObject(workbookCollection)
                ReleaseComObject(app)
                Return filteredWorkbooks
            End If

        Catch ex As Exception
            ' Any failure while resolving or enumerating gives Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns names rather than objects and never returns Nothing; on failure the list may be
    ''' empty or partly filled.
    ''' </summary>
    Public Function GetWorkbookNames(
        Optional ByVal anchorRange As Object = "excel",
        Optional wb As String = ""
    ) As ListCOM.ListCOM Implements IExcelHelper.GetWorkbookNames
        Dim wbsListCOM As New ListCOM.ListCOM
        Dim workbooks As Object = Nothing

        Try
            ' 获取目标工作簿集合对象
            workbooks = GetWorkbooks(anchorRange, wb)
            If workbooks Is Nothing Then Return wbsListCOM

            ' 尝试将返回值作为可枚举容器处理（实现了 IEnumerable 即可）
            Dim enumerable As IEnumerable = TryCast(workbooks, IEnumerable)
            ' A result that cannot be enumerated gives an empty list.
            If enumerable Is Nothing Then Return wbsListCOM

            For Each item As Object In enumerable
                If item Is Nothing Then Continue For
                Try
                    wbsListCOM.Add(CStr(item.Name))
                Catch
                Finally
                    ' Each item is released after its name is read, even when reading Name fails.
                    ReleaseComObject(item)
                End Try
            Next

            Return wbsListCOM
        Catch
            ' 出现异常时返回已有结果（可能为空）
            Return wbsListCOM
        Finally
            ' 释放集合对象
            If workbooks IsNot Nothing AndAlso Marshal.IsComObject(workbooks) Then
                ' The returned object is released only when it is itself a COM object.
                ReleaseComObject(workbooks)
            End If
        End Try
    End Function

    End Class
End Namespace
