' Reads the host spreadsheet application's current selection and builds ranges from an anchor,
' wrapping the results in RangeCOM or ListCOM. GetSelection walks from the anchor to its parent
' sheet, then to the sheet's Parent, then to Application, then to Selection. The area, array and
' list helpers each call it again with the same anchor instead of sharing one selection object.
' GetRowRange and SpecialCells pick a target sheet either by workbook or sheet name or from the
' anchor's parent sheet, then build an address or search it. Intermediate COM objects are released
' with ReleaseComObject once the wanted child has been read. Failures generally end in an empty
' RangeCOM, Nothing or an empty list rather than an exception.
Imports System.Runtime.InteropServices

Namespace ExcelHelper
    Partial Public Class ExcelHelper

        ''' <summary>
        ''' 获取当前选择的区域。
        ''' </summary>
        ''' <param name="anchorRange">指定连接的锚点，可选：
        ''' <list type="table">
        ''' <item>"excel": 优先使用活动工作簿的活动工作表的选择。</item>
        ''' <item>"wps": 优先使用WPS表格（ET.Application）的选择.</item>
        ''' <item>传入Range: 将该Range的父工作表用作锚点。</item>
        ''' <item>传入Nothing: 返回空的RangeCOM。</item>
        ''' </list></param>
        ''' <returns>RangeCOM对象（包含Excel.Range对象），若无选择则返回空的单元格(包含NULL，无行号内容)。</returns>
        ''' <remarks>
        ''' <para>工作原理：</para>
        ''' <para>VBA在Excel中获取选择区域的典型方式是：</para>
        ''' <code>Set rngSelect = Excel.Application.Selection</code>
        ''' <para>通过锚点所在工作表的 Application，我们可以在非VBA环境中（如VBScript、WPS或其他执行环境）实现类似功能。</para>
        ''' </remarks>
        Public Overloads Function GetSelection(
                            Optional ByVal anchorRange As Object = "excel") As RangeCOM.RangeCOM Implements IExcelHelper.GetSelection
            '优先选择当前工作表的锚点
            Dim result As RangeCOM.RangeCOM
            ' A Nothing anchor never reaches the host and yields an empty RangeCOM, as does each
            ' failed step below.
            If anchorRange Is Nothing Then
                result = New RangeCOM.RangeCOM(Nothing)
            ElseIf TypeOf anchorRange Is String Then
                ' A string anchor is resolved to a COM object that this method owns, so each exit
                ' path below releases it. The object branch further down receives the caller's own
                ' object and does not release it.
                Dim anchorObj As Object = ResolveAnchorRange(anchorRange)
                If anchorObj Is Nothing Then Return New RangeCOM.RangeCOM(Nothing)
                Try
                    Dim anchorSheet As Object = GetParentSheet(anchorObj)
                    If anchorSheet Is Nothing Then
                        ReleaseComObject(anchorObj)
                        Return New RangeCOM.RangeCOM(Nothing)
                    End If
                    ' The sheet's Parent is its workbook, whose Application is the host instance
                    ' holding the anchor, so the selection is read from that same instance.
                    Dim anchorParent As Object = anchorSheet.Parent
                    If anchorParent Is Nothing Then
                        ReleaseComObject(anchorSheet)
                        ReleaseComObject(anchorObj)
                        Return New RangeCOM.RangeCOM(Nothing)
                    End If
                    Dim anchorApp As Object = anchorParent.Application
                    If anchorApp Is Nothing Then
                        ReleaseComObject(anchorParent)
                        ReleaseComObject(anchorSheet)
                        ReleaseComObject(anchorObj)
                        Return New RangeCOM.RangeCOM(Nothing)
                    End If
                    ' Intermediates are released child-first only after Selection has been read.
                    ' The selection object itself is handed to RangeCOM and is not released.
                    Dim anchorSelection As Object = anchorApp.Selection
                    ReleaseComObject(anchorApp)
                    ReleaseComObject(anchorParent)
                    ReleaseComObject(anchorSheet)
                    ReleaseComObject(anchorObj)
                    Return New RangeCOM.RangeCOM(anchorSelection)
                Catch ex As Exception
                    ReleaseComObject(anchorObj)
                    Return New RangeCOM.RangeCOM(Nothing)
                End Try
            Else
                Try
                    ' ExtractRange runs first so that GetParentSheet sees the underlying range.
                    ' The reassignment only changes the local parameter.
                    anchorRange = ExtractRange(anchorRange)
                    Dim anchorSheet As Object = GetParentSheet(anchorRange)
                    If anchorSheet IsNot Nothing Then
                        ' 如果提供了锚点, 尝试从 anchor 的 application 获取原生 Selection 对象
                        Dim anchorParent As Object = anchorSheet.Parent
                        If anchorParent Is Nothing Then
                            ReleaseComObject(anchorSheet)
                            Return New RangeCOM.RangeCOM(Nothing)
                        End If
                        Dim anchorApp As Object = anchorParent.Application
                        If anchorApp Is Nothing Then
                            ReleaseComObject(anchorParent)
                            ReleaseComObject(anchorSheet)
                            Return New RangeCOM.RangeCOM(Nothing)
                        End If
                        Dim anchorSelection As Object = anchorApp.Selection
                        ReleaseComObject(anchorApp)
                        ReleaseComObject(anchorParent)
                        ReleaseComObject(anchorSheet)
                        Return New RangeCOM.RangeCOM(anchorSelection)
                    End If
                Catch ex As Exception
                End Try
                ' Reached when the anchor has no parent sheet or when any step threw. The
                ' exception is swallowed.
                result = New RangeCOM.RangeCOM(Nothing)
            End If
            Return result
        End Function

        ''' <summary>
        ''' 获取当前选择区域对应单元格的值数组
        ''' </summary>
        ''' <param name="anchorRange">连接</param>
        ''' <param name="columns"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overloads Function GetSelection2DArray(
                                         Optional ByVal anchorRange As Object = "excel",
                                         Optional ByVal columns As Object = Nothing) As Object Implements IExcelHelper.GetSelection2DArray
            Try
                ' The result's shape depends on the area count. A single area returns To2DArray's
                ' own result, while a multi-area selection returns a flat one-dimensional Object()
                ' of all cells.
                Dim selectionRange As RangeCOM.RangeCOM = GetSelection(anchorRange)
                If selectionRange Is Nothing OrElse selectionRange.IsEmptyRange Then Return Nothing
                ' GetSelectionAreaCount and GetSelectionAreas each call GetSelection again with
                ' the same anchor, so the selection is read from the host up to three times in
                ' this method.
                Dim areaCount As Integer = GetSelectionAreaCount(anchorRange)
                If areaCount <= 1 Then
                    Return selectionRange.To2DArray(columns)
                End If
                Dim merged As New List(Of Object)
                Dim areas As ListCOM.ListCOM = GetSelectionAreas(anchorRange)
                If areas Is Nothing Then Return selectionRange.To2DArray(columns)
                If areas Is Nothing Then Return selectionRange.To2DArray(columns)
                ' Areas that are Nothing, are not RangeCOM, are empty, or throw while being read
                ' are skipped. The flat result can therefore be shorter than the selection's cell
                ' count.
                For Each areaObj In CType(areas, IEnumerable)
                    If areaObj Is Nothing Then Continue For
                    Try
                        Dim areaRange As RangeCOM.RangeCOM = TryCast(areaObj, RangeCOM.RangeCOM)
                        If areaRange IsNot Nothing AndAlso Not areaRange.IsEmptyRange Then
                            Dim value As Object = areaRange.To2DArray(columns)
                            If Not TypeOf value Is Array Then value = New Object(,) {{value}} ' a one-cell area's plain value counts as 1x1
                            If TypeOf value Is Object(,) Then
                                Dim arr As Object(,) = CType(value, Object(,))
                                ' Each area is flattened row by row and areas are appended in
                                ' order. For areas A1:B2 and D1:D2 the list is A1, B1, A2, B2, D1,
                                ' D2. Arrays that are neither Object(,) nor Object() are dropped.
                                For r As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                                    For c As Integer = arr.GetLowerBound(1) To arr.GetUpperBound(1)
                                        merged.Add(arr(r, c))
                                    Next c
                                Next r
                            ElseIf TypeOf value Is Object() Then
                                ' A one-dimensional Object() from To2DArray is appended element by
                                ' element in its own order.
                                merged.AddRange(CType(value, Object()))
                            End If
                        End If
                    Catch ex As Exception
                        ' 忽略单个区域的获取失败
                    End Try
                Next
                ' If every area is skipped the result is an empty array, not Nothing. Only the
                ' outer Catch or the early selection test gives Nothing on this path.
                Return merged.ToArray()
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 获取当前选择区域的区域数组
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>若连接无效或无选择，返回空列表。返回他引用</remarks>
        Public Overloads Function GetSelectionListCOM(Optional ByVal anchorRange As Object = "excel") As ListCOM.ListCOM Implements IExcelHelper.GetSelectionListCOM
            ' combined is created before the Try, so an empty selection and every caught failure
            ' return an empty ListCOM instead of Nothing.
            Dim combined As New ListCOM.ListCOM
            Try
                Dim selectionRange As RangeCOM.RangeCOM = GetSelection(anchorRange)
                If selectionRange Is Nothing OrElse selectionRange.IsEmptyRange Then Return combined
                Dim areaCount As Integer = GetSelectionAreaCount(anchorRange)
                If areaCount <= 1 Then
                    ' For one area the list comes straight from RangeCOM.ToListCOM. For several
                    ' areas, each area's items are appended to combined in area order, and failing
                    ' areas are skipped.
                    Return selectionRange.ToListCOM
                End If
                Dim areas As ListCOM.ListCOM = GetSelectionAreas(anchorRange)
                If areas Is Nothing Then Return selectionRange.ToListCOM
                If areas Is Nothing Then Return selectionRange.ToListCOM
                For Each areaObj In CType(areas, IEnumerable)
                    If areaObj Is Nothing Then Continue For
                    Try
                        Dim areaRange As RangeCOM.RangeCOM = TryCast(areaObj, RangeCOM.RangeCOM)
                        If areaRange IsNot Nothing AndAlso Not areaRange.IsEmptyRange Then
                            Dim areaList As ListCOM.ListCOM = areaRange.ToListCOM
                            If areaList IsNot Nothing Then
                                For Each item In CType(areaList, IEnumerable)
                                    combined.Add(item)
                                Next item
                            End If
                        End If
                    Catch ex As Exception
                        ' 忽略单个区域的获取失败
                    End Try
                Next
                Return combined
            Catch ex As Exception
                Return combined
            End Try
        End Function

        ''' <summary>
        ''' 获取当前选择区域的范围数。
        ''' </summary>
        ''' <returns>若连接无效、无选择或不含 Areas，返回 0。</returns>
        ''' <remarks>若连接有效并含多区域选择, 则返回区域数, 否则返回1。</remarks>
        Public Overloads Function GetSelectionAreaCount(Optional ByVal anchorRange As Object = "excel") As Integer Implements IExcelHelper.GetSelectionAreaCount
            Try
                Dim selectionRange As RangeCOM.RangeCOM = GetSelection(anchorRange)
                ' An empty selection and any exception both give 0. Callers that test "<= 1"
                ' therefore send 0 and 1 down the same single-area path.
                If selectionRange Is Nothing OrElse selectionRange.IsEmptyRange Then Return 0
                Return GetRangeAreaCountInternal(selectionRange)
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' 获取所有多区域 (Areas) 的内部实现。
        ''' </summary>
        ''' <returns>区域列表。若连接无效、无选择或不含 Areas，返回空列表。</returns>
        ''' <remarks>返回为引用而非属性, 如果要真实值需要自行展具，如a.To2DArray(0)。</remarks>
        Public Overloads Function GetSelectionAreas(Optional ByVal anchorRange As Object = "excel") As ListCOM.ListCOM Implements IExcelHelper.GetSelectionAreas
            Dim areas As New ListCOM.ListCOM
            Try
                Dim selectionRange As RangeCOM.RangeCOM = GetSelection(anchorRange)
                If selectionRange Is Nothing OrElse selectionRange.IsEmptyRange Then Return areas
                ' GetRangeAreasInternal does the split into areas. This wrapper only supplies the
                ' selection and maps an empty or failing input to an empty ListCOM.
                Return GetRangeAreasInternal(selectionRange)
            Catch ex As Exception
                Return areas
            End Try
        End Function

        ''' <summary>
        ''' 从当前会话的辅助函数。
        ''' </summary>
        ''' <param name="progId"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetSelectionFromApplication(ByVal progId As String) As Object
            ' appObj is declared outside the Try so that the outer Catch can release it if a later
            ' step throws.
            Dim appObj As Object = Nothing
            Try
                appObj = GetActiveObject(progId)
                If appObj Is Nothing Then Return Nothing
                ' Excel: Application.Selection
                Try
                    ' Three fallbacks are tried in order: Selection, then ActiveSheet.UsedRange,
                    ' then ActiveSheet.Range("A1"). The first non-Nothing object wins, and a
                    ' failure in one step is swallowed before the next is tried.
                    Dim sel = appObj.Selection
                    If sel IsNot Nothing Then
                        ' On success the application is released but the returned child is not, so
                        ' the caller owns it.
                        ReleaseComObject(appObj)
                        Return sel
                    End If
                Catch
                End Try
                ' WPS/ET: ActiveSheet.UsedRange 更稳妥
                Try
                    Dim sheet = appObj.ActiveSheet
                    If sheet IsNot Nothing Then
                        Dim used = sheet.UsedRange
                        ' The sheet is released as soon as UsedRange has been read, before that
                        ' result is checked.
                        ReleaseComObject(sheet)
                        If used IsNot Nothing Then
                            ReleaseComObject(appObj)
                            Return used
                        End If
                    End If
                Catch
                End Try
                ' ActiveSheet.Range("A1")
                Try
                    Dim sheet = appObj.ActiveSheet
                    If sheet IsNot Nothing Then
                        Dim a1 = sheet.Range("A1")
                        ReleaseComObject(sheet)
                        If a1 IsNot Nothing Then
                            ReleaseComObject(appObj)
                            Return a1
                        End If
                    End If
                Catch
                End Try
                ' Reached when all three fallbacks gave Nothing or threw. The application is
                ' released and Nothing is returned.
                Try : ReleaseComObject(appObj) : Catch : End Try
                Return Nothing
            Catch
                If appObj IsNot Nothing Then
                    Try : ReleaseComObject(appObj) : Catch : End Try
                End If
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 获取某一行的范围
        ''' </summary>
        ''' <param name="anchorRange"></param>
        ''' <param name="rowIndex">可以int型也可以为string行号字符串，如："1,5" 表示第1行和第5行；"1:5" 表示第1~5行，可以包含重复开头会进行合并连接，但不会删除空行</param>
        ''' <param name="返回整行"></param>
        ''' <returns></returns>
        ''' <remarks>将行拆分为连续的多个块分别处理</remarks>
        Public Function GetRowRange(Optional ByVal anchorRange As Object = "excel",
                                Optional ByVal rowIndex As Object = 1,
                                Optional ByVal 返回整行 As Boolean = False,
                                Optional ByVal wb As String = "",
                                Optional ByVal sht As String = "") As RangeCOM.RangeCOM Implements IExcelHelper.GetRowRange
            ' Parsing happens before the Try, so an exception from ParseRowReference is not caught
            ' here. An invalid or empty reference gives an empty list and thus an empty RangeCOM.
            Dim rowNumbers As List(Of Integer) = ParseRowReference(rowIndex)
            If rowNumbers.Count = 0 Then
                Return New RangeCOM.RangeCOM(Nothing)
            End If

            Dim targetSheet As Object = Nothing
            Try
                ' A workbook or sheet name takes precedence over the anchor's own sheet.
                If (Not String.IsNullOrEmpty(wb)) OrElse (Not String.IsNullOrEmpty(sht)) Then
                    targetSheet = ResolveSheetByName(anchorRange, wb, sht)
                Else
                    ' Without a workbook or sheet name the sheet comes from the anchor, and the
                    ' anchor, unless it is the caller's own, is released once its parent sheet is held.
                    Dim anchorObj As Object = ResolveAnchorRange(ExtractRange(anchorRange))
                    If anchorObj IsNot Nothing Then
                        targetSheet = GetParentSheet(anchorObj)
                        ReleaseResolvedAnchor(anchorObj, anchorRange)
                    End If
                End If
                If targetSheet Is Nothing Then Return New RangeCOM.RangeCOM(Nothing)
                ' Sorting before MergeContiguous lets out-of-order input such as "5,1:3" become
                ' rows 1, 2, 3, 5. MergeContiguous then yields blocks whose start and end are read
                ' below as r(0) and r(1).
                rowNumbers.Sort()
                Dim ranges As List(Of Integer()) = MergeContiguous(rowNumbers)
                If 返回整行 Then
                    Dim rowExprs As New List(Of String)
                    For Each r In ranges
                        rowExprs.Add(r(0) & ":" & r(1))
                    Next
                    ' Whole-row mode builds one multi-area address such as "1:3,5:5" and needs no
                    ' data bounds.
                    Dim result As Object = targetSheet.Range(String.Join(",", rowExprs.ToArray()))
                    ReleaseComObject(targetSheet)
                    Return New RangeCOM.RangeCOM(result)
                End If
                Dim firstRow, firstCol, lastRow, lastCol As Integer
                ' GetDataBounds fills the four bounds by reference. If it fails, the sheet is
                ' released and an empty RangeCOM is returned.
                If Not GetDataBounds(targetSheet, firstRow, firstCol, lastRow, lastCol) Then
                    ReleaseComObject(targetSheet)
                    Return New RangeCOM.RangeCOM(Nothing)
                End If
                Dim firstColLetter As String = ColumnIndexToLetter(firstCol)
                Dim lastColLetter As String = ColumnIndexToLetter(lastCol)
                Dim addrs As New List(Of String)
                For Each r In ranges
                    ' Example: blocks {1,3} and {5,5} with data columns lettered B to F give
                    ' "B1:F3,B5:F5". Only the columns are bounded; row numbers beyond lastRow are
                    ' kept as given.
                    addrs.Add(firstColLetter & r(0) & ":" & lastColLetter & r(1))
                Next
                Dim m_Range As Object = targetSheet.Range(String.Join(",", addrs.ToArray()))
                ReleaseComObject(targetSheet)
                Return New RangeCOM.RangeCOM(m_Range)
            Catch
                If targetSheet IsNot Nothing Then
                    Try : ReleaseComObject(targetSheet) : Catch : End Try
                End If
                Return New RangeCOM.RangeCOM(Nothing)
            End Try
        End Function

        ''' <summary>
        ''' 获取所有匹配单元格的范围
        ''' </summary>
        ''' <param name="anchorRange">锚点，可为"excel" "et"或需要选择的表格或行/列号或范围</param>
        ''' <param name="type">
        ''' 可选常量值  名称                 描述
        ''' -4172           xlCellTypeAllFormatConditions   包含应用了格式的任何单元格。
        ''' -4174           xlCellTypeAllValidation     包含数据有效性的所有单元格。
        ''' 4               xlCellTypeBlanks    所有空白单元格。
        ''' -4144           xlCellTypeComments  包含注释的所有单元格。
        ''' 2               xlCellTypeConstants     所有包含常量的单元格。
        ''' -4123           xlCellTypeFormulas  包含公式的所有单元格。
        ''' 11              xlCellTypeLastCell  已用区域中的最后一个单元格。
        ''' -4173           xlCellTypeSameFormatConditions  与选定单元格格式相同的所有单元格。
        ''' -4175           xlCellTypeSameValidation    包含相同的数据有效性的所有单元格。
        ''' 12              xlCellTypeVisible   所有可见单元格。
        ''' </param>
        ''' <param name="value">可选常量值  名称       描述
        ''' 1       xlNumbers   单元格中保存有效的数值。
        ''' 2       xlTextValues    单元格中保存有效的文本值。
        ''' 4       xlLogical   单元格中保存有效的逻辑值。
        ''' 16      xlErrors    单元格中的错误值。
        ''' </param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SpecialCells(Optional ByVal anchorRange As Object = "excel", Optional ByVal type As Integer = 2, Optional ByVal value As Integer = Nothing, Optional ByVal wb As String = "", Optional ByVal sht As String = "") As RangeCOM.RangeCOM Implements IExcelHelper.SpecialCells
            Try
                Dim targetRange As Object = Nothing

                Dim targetSheet As Object = Nothing
                ' With a workbook or sheet name, the search covers that sheet's UsedRange and
                ' ignores the anchor's own extent.
                If (Not String.IsNullOrEmpty(wb)) OrElse (Not String.IsNullOrEmpty(sht)) Then
                    targetSheet = ResolveSheetByName(anchorRange, wb, sht)
                    If targetSheet Is Nothing Then Return New RangeCOM.RangeCOM(Nothing)
                    targetRange = targetSheet.UsedRange
                Else
                    Dim anchorObj As Object = ResolveAnchorRange(ExtractRange(anchorRange))
                    If anchorObj Is Nothing Then Return New RangeCOM.RangeCOM(Nothing)
                    targetSheet = GetParentSheet(anchorObj)
                    ' When the resolved anchor is an Array, the search falls back to its parent
                    ' sheet's UsedRange. Otherwise the anchor itself is searched.
                    If TypeOf anchorObj Is Array Then
                        If targetSheet Is Nothing Then Return New RangeCOM.RangeCOM(Nothing)
                        targetRange = targetSheet.UsedRange
                        ReleaseComObject(anchorObj)
                    Else
                        ' The anchor is used directly as the search range and is not released by
                        ' this method.
                        targetRange = anchorObj
                    End If
                End If
                If targetRange Is Nothing Then
                    If targetSheet IsNot Nothing Then
                        ReleaseComObject(targetSheet)
                    End If
                    Return New RangeCOM.RangeCOM(Nothing)
                End If
                Dim result As Object

                ' Value is an Integer, so its default Nothing is 0 and this test means value is
                ' nonzero. The second argument is passed only when type is 2 or -4123; for any other
                ' type a given value is ignored.
                If (type = 2 OrElse type = -4123) AndAlso value <> Nothing Then
                    result = targetRange.SpecialCells(type, value)
                Else
                    ' When no cells match, Excel's SpecialCells raises an error, which the Catch
                    ' below turns into an empty RangeCOM.
                    result = targetRange.SpecialCells(type)
                End If
                ' The sheet is released after the search. The result is passed into RangeCOM
                ' without being released.
                If targetSheet IsNot Nothing Then
                    ReleaseComObject(targetSheet)
                End If
                Return New RangeCOM.RangeCOM(result)
            Catch ex As Exception
                Return New RangeCOM.RangeCOM(Nothing)
            End Try
        End Function

        ''' <summary>
        ''' 解析行号引用，支持整数或如 "1,5"、"1:5" 的字符串
        ''' </summary>
        ''' <param name="rowRef"></param>
        ''' <returns>行号列表，无效时返回空列表</returns>
        Private Function ParseRowReference(ByVal rowRef As Object) As List(Of Integer)
            Dim rows As New List(Of Integer)
            ' Nothing, non-integer types such as Double, and unparsable text all give an empty
            ' list rather than an error.
            If rowRef Is Nothing Then
                Return rows
            ElseIf TypeOf rowRef Is Integer OrElse TypeOf rowRef Is Long OrElse TypeOf rowRef Is Short Then
                ' CInt on a Long outside the Integer range throws OverflowException, which this
                ' method does not catch.
                Dim rowNum As Integer = CInt(rowRef)
                ' Row numbers below 1 are dropped, so 0 or a negative integer gives an empty list.
                If rowNum >= 1 Then rows.Add(rowNum)
                Return rows
            Else
                If TypeOf rowRef Is String Then
                    Dim text As String = CStr(rowRef).Trim()
                    If String.IsNullOrEmpty(text) Then Return rows
                    Dim parsedRow As Integer
                    ' A whole-integer string such as " 7 " is taken as one row before any
                    ' splitting.
                    If Integer.TryParse(text, parsedRow) Then
                        If parsedRow >= 1 Then rows.Add(parsedRow)
                        Return rows
                    End If
                    Dim parts As String() = text.Split(","c)
                    For Each part As String In parts
                        part = part.Trim()
                        ' Empty pieces, such as those from "1,,5" or a trailing comma, are
                        ' skipped.
                        If String.IsNullOrEmpty(part) Then
                        ElseIf part.Contains(":") Then
                            Dim bounds As String() = part.Split(":"c)
                            ' Only "a:b" with exactly one colon counts. A piece like "1:2:3", or
                            ' one with non-numeric bounds, is dropped silently.
                            If bounds.Length = 2 Then
                                Dim startRow, endRow As Integer
                                If Integer.TryParse(bounds(0).Trim(), startRow) AndAlso Integer.TryParse(bounds(1).Trim(), endRow) Then
                                    ' The start is clamped to 1 and the end is inclusive, and an
                                    ' end below the clamped start adds nothing. Example: "0:3, 7,
                                    ' 2:1" gives 1, 2, 3, 7.
                                    For rowNo As Integer = Math.Max(startRow, 1) To endRow
                                        rows.Add(rowNo)
                                    Next
                                End If
                            End If
                        Else
                            If Integer.TryParse(part, parsedRow) AndAlso parsedRow >= 1 Then rows.Add(parsedRow)
                        End If
                    Next
                End If
                ' Duplicates are kept, so "1:3,2" returns 1, 2, 3, 2. Sorting and merging are left
                ' to the caller.
                Return rows
            End If
        End Function

    End Class
End Namespace
