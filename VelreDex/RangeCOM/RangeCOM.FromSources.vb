' Builds new RangeCOM wrappers around spreadsheet ranges, found in one of five ways: by row and
' column references, by offset from the currently wrapped range, from an application's current
' selection, from a sheet's data bounds, or from an address string. Row references go through
' ResolveRowNumber, which turns negative values into counts back from the sheet's last row, and
' column references go through ParseColumnReference. Sheets come from ResolveAnchorToSheet or,
' when a workbook or sheet name is known, from ResolveSheet. Each public method catches its own
' exceptions, logs them to the console and returns a RangeCOM wrapping Nothing, so callers check
' the wrapper instead of catching. Intermediate COM objects such as sheets and corner cells are
' passed to ReleaseComObjectInternal once the final range has been taken from them, while the
' resulting range goes into the new wrapper.
Imports System.Runtime.InteropServices

Namespace RangeCOM
Partial Public Class RangeCOM
    Implements IRangeCOM

    '建立一个内部Range对象，用于保存当前Range，下同（这东西不能放到首位，必须放到原来的位置，因为VB在初始化全局变量时会顺序进行，有引用未初始化的对象时会报错，将Range置于后面会造成无法初始化）



    ''' <summary>
    ''' 内部方法：将行引用解析为数字行号
    ''' 支持：正数(1, 5)、字符串行号("1", "5")、负数倒数(-1, -2)、字符串倒数("-1", "-2")
    ''' </summary>
    ''' <param name="rowRef">行引用（数字或字符串）</param>
    ''' <param name="maxRow">工作表最大行数（用于计算负数行号）</param>
    ''' <returns>正整数行号，解析失败返回0</returns>
    Private Shared Function ResolveRowNumber(rowRef As Object, maxRow As Integer) As Integer
        ' Zero is the shared failure value, and every caller treats any result below 1 as
        ' unresolved.
        If rowRef Is Nothing Then Return 0

        ' 1. 如果是整数类型（Integer/Long/Short）
        If TypeOf rowRef Is Integer OrElse TypeOf rowRef Is Long OrElse TypeOf rowRef Is Short Then
            ' CInt on a Long outside the Integer range throws here, and the public callers' Try
            ' blocks turn that into an empty wrapper.
            Dim num As Integer = CInt(rowRef)
            ' Negative values count back from the sheet end: with maxRow 1048576, -1 gives 1048576
            ' and -2 gives 1048575, while zero is rejected. A negative value larger than maxRow
            ' yields zero or less, which callers also reject.
            If num > 0 Then
                Return num
            ElseIf num < 0 Then
                ' 倒数行
                Return maxRow + num + 1
            Else
                Return 0
            End If
        End If

        ' 2. 其他类型按字符串处理
        Dim rowStr As String = ""
        Try
            ' Trimming lets " 5 " parse as 5, and a failing ToString is reported as 0 rather than
            ' thrown.
            rowStr = rowRef.ToString().Trim()
        Catch
            Return 0
        End Try

        Dim num1 As Integer

        ' This uses the same mapping as the integer branch, so "-1" with maxRow 100 gives 100.
        ' "0", empty text and non-numeric text such as "A" all reach the final Return 0.
        If Integer.TryParse(rowStr, num1) Then
            If num1 > 0 Then
                ' 2a. 纯正数字符串 1, 5, 10
                Return num1
            ElseIf num1 < 0 Then
                ' 2b. 负数字符串 -1, -2
                Return maxRow + num1 + 1
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' 按行号和列引用获取区域
    ''' 支持字符串行号、负数倒数行号，列支持"A:C"形式的列范围
    ''' </summary>
    ''' <param name="startRow">起始行号（支持数字或字符串，负数表示倒数行）</param>
    ''' <param name="startColumn">起始列（支持列索引、列字母，或"A:C"形式的列范围）</param>
    ''' <param name="endRow">结束行号，默认为0表示与起始行相同</param>
    ''' <param name="endColumn">结束列，默认为0表示与起始列相同</param>
    ''' <param name="anchorRange">锚点区域，用于确定工作表（可选，默认"excel"）</param>
    ''' <returns>返回RangeCOM包装对象，失败返回New RangeCOM(Nothing)</returns>
    Public Function FromRange(startRow As Object, startColumn As Object, Optional endRow As Object = 0, Optional endColumn As Object = 0, Optional anchorRange As Object = "excel") As RangeCOM Implements IRangeCOM.FromRange
        ' Only the two start references are required; the end references default to the start
        ' values.
        If startRow Is Nothing OrElse startColumn Is Nothing Then
            Return New RangeCOM(Nothing)
        End If

        Try
            ' The sheet is resolved before any row is parsed because its row count is needed to
            ' turn negative rows into real row numbers.
            Dim targetSheet As Object = ResolveAnchorToSheet(anchorRange)
            If targetSheet Is Nothing Then
                Return New RangeCOM(Nothing)
            End If

            ' 获取工作表的行数（用于负数索引计算）
            Dim sheetRowCount As Integer = CInt(targetSheet.Rows.Count)

            Dim actualStartRow As Integer = ResolveRowNumber(startRow, sheetRowCount)
            ' An unresolvable start row aborts the call, whereas an unresolvable end row below
            ' quietly falls back to the start row.
            If actualStartRow < 1 Then
                ReleaseComObjectInternal(targetSheet)
                Return New RangeCOM(Nothing)
            End If

            Dim actualEndRow As Integer
            ' Nothing and a boxed Integer 0 both mean "same as start". A Long 0 or the string "0"
            ' goes to ResolveRowNumber instead, gets 0 and falls back to the start row, so the
            ' result is the same.
            If endRow Is Nothing Then
                actualEndRow = actualStartRow
            ElseIf TypeOf endRow Is Integer AndAlso CInt(endRow) = 0 Then
                actualEndRow = actualStartRow
            Else
                actualEndRow = ResolveRowNumber(endRow, sheetRowCount)
                If actualEndRow < 1 Then actualEndRow = actualStartRow
            End If

            Dim actualStartCol As Integer
            Dim actualEndCol As Integer

            Dim colStr As String = ""
            Try
                ' If startColumn cannot be turned into text, colStr stays empty and the
                ' single-column branch below passes the original object to ParseColumnReference.
                colStr = startColumn.ToString().Trim()
            Catch
            End Try

            ' With a span such as "A:C", both column ends come from this string and the endColumn
            ' argument is ignored.
            If colStr.Contains(":") Then
                ' 列范围形式，如"A:C"
                Dim colParts As String() = colStr.Split(":"c)
                ' "A:B:C" splits into three parts and is rejected, after the sheet is released.
                If colParts.Length <> 2 Then
                    ReleaseComObjectInternal(targetSheet)
                    Return New RangeCOM(Nothing)
                End If
                actualStartCol = ParseColumnReference(colParts(0).Trim())
                actualEndCol = ParseColumnReference(colParts(1).Trim())
            Else
                actualStartCol = ParseColumnReference(startColumn)
                If endColumn Is Nothing Then
                    actualEndCol = actualStartCol
                ElseIf TypeOf endColumn Is Integer AndAlso CInt(endColumn) = 0 Then
                    actualEndCol = actualStartCol
                Else
                    actualEndCol = ParseColumnReference(endColumn)
                    If actualEndCol < 1 Then actualEndCol = actualStartCol
                End If
            End If

            ' In the "A:C" form a bad end column fails the whole call. In the other form, a bad
            ' endColumn has already fallen back to the start column, so only a bad start column
            ' fails here.
            If actualStartCol < 1 OrElse actualEndCol < 1 Then
                ReleaseComObjectInternal(targetSheet)
                Return New RangeCOM(Nothing)
            End If

            ' 确保 startRow <= endRow 和 startCol <= endCol
            Dim temp As Integer
            ' Reversed bounds are normalised: on a 100-row sheet, start row -1 and end row 5
            ' resolve to 100 and 5, then swap to rows 5 through 100.
            If actualStartRow > actualEndRow Then
                temp = actualStartRow
                actualStartRow = actualEndRow
                actualEndRow = temp
            End If
            If actualStartCol > actualEndCol Then
                temp = actualStartCol
                actualStartCol = actualEndCol
                actualEndCol = temp
            End If

            ' The range is built from two corner cells rather than from an address string, so no
            ' column-letter conversion is needed. The corners and the sheet are released
            ' afterwards because only the range object is returned.
            Dim startCell As Object = targetSheet.Cells(actualStartRow, actualStartCol)
            Dim endCell As Object = targetSheet.Cells(actualEndRow, actualEndCol)
            Dim resultRange As Object = targetSheet.Range(startCell, endCell)

            ReleaseComObjectInternal(startCell)
            ReleaseComObjectInternal(endCell)
            ReleaseComObjectInternal(targetSheet)

            Return New RangeCOM(resultRange)

        Catch ex As Exception
            Console.WriteLine($"[RangeCOM.FromRange] 异常: {ex.Message}")
            Return New RangeCOM(Nothing)
        End Try
    End Function

    ''' <summary>
    ''' 创建相对当前区域偏移并调整大小后的新区域
    ''' </summary>
    ''' <param name="rowOffset">行偏移量</param>
    ''' <param name="columnOffset">列偏移量</param>
    ''' <param name="rowSize">显式指定行数，为0或负数则使用原区域行数。</param>
    ''' <param name="columnSize">显式指定列数，为0或负数则使用原区域列数。</param>
    ''' <returns>返回偏移后的新区域，失败返回New RangeCOM(Nothing)</returns>
    Public Function CreateOffset(rowOffset As Integer, columnOffset As Integer, Optional rowSize As Integer = 0, Optional columnSize As Integer = 0) As RangeCOM Implements IRangeCOM.CreateOffset
        ' A wrapper around Nothing can only produce another empty wrapper.
        If _range Is Nothing Then
            Return New RangeCOM(Nothing)
        End If

        Try
            ' Offset keeps the original size, and the Resize call below sets the final size.
            Dim offsetRange As Object = _range.Offset(rowOffset, columnOffset)
            If offsetRange Is Nothing Then Return New RangeCOM(Nothing)

            ' 确定行数和列数
            Dim newRowSize As Integer = rowSize
            Dim newColumnSize As Integer = columnSize

            ' Non-positive sizes take the current range's own dimensions. A 3-row by 2-column
            ' range offset by (1, 0) with default sizes becomes the same 3-by-2 block one row
            ' lower, while rowSize 5 would make it 5 by 2.
            If newRowSize <= 0 Then
                newRowSize = Me.GetRowCount()
            End If
            If newColumnSize <= 0 Then
                newColumnSize = Me.GetColumnCount()
            End If

            Dim resizedRange As Object = offsetRange.Resize(newRowSize, newColumnSize)
            ' Only the intermediate offset range is released; the resized range is passed into the
            ' returned wrapper.
            ReleaseComObjectInternal(offsetRange)

            Return New RangeCOM(resizedRange)

        Catch ex As Exception
            Console.WriteLine($"[RangeCOM.CreateOffset] 异常: {ex.Message}")
            Return New RangeCOM(Nothing)
        End Try
    End Function

    ''' <summary>
    ''' 获取Selection区域（Ctrl+A选中的区域）
    ''' 自动关联当前选中的工作簿
    ''' </summary>
    ''' <returns>返回Selection作为RangeCOM</returns>
    Public Function FromSelection(Optional anchorRange As Object = "excel") As RangeCOM Implements IRangeCOM.FromSelection
        ' Three sources are tried in order: the Application reachable from a non-string anchor,
        ' then the application anchored in ExcelHelper, then running applications looked up by
        ' ProgID.
        Try
            ' 基准：用户选中的地方就是基准窗口。先尝试直接从 anchorRange 获取 Application。
            ' anchorRange 可能直接是 Application 对象、Window 对象，或包含 Application 属性
            Dim anchor As Object = anchorRange

            ' 若 anchorRange 是 RangeCOM 包装，先提取内部 Range
            If anchor IsNot Nothing AndAlso TypeOf anchor Is RangeCOM Then
                ' A wrapped anchor is unwrapped so that its Application or Parent can be read
                ' directly.
                anchor = DirectCast(anchor, RangeCOM).GetInternalRange()
            End If

            ' 将 anchor 向上解析为 Application 对象（可能是 Application、Window、Range 等）
            If anchor IsNot Nothing AndAlso Not TypeOf anchor Is String Then
                Dim appObj As Object = Nothing
                Try
                    appObj = anchor.Application
                Catch
                End Try

                ' 未能直接取得 Application 时，尝试读取 Parent 的 Application
                If appObj Is Nothing Then
                    ' If the anchor has no usable Application property, its Parent is tried
                    ' instead, and any failure here is ignored.
                    Try
                        Dim parent As Object = anchor.Parent
                        If parent IsNot Nothing Then
                            appObj = parent.Application
                            ReleaseComObjectInternal(parent)
                        End If
                    Catch
                    End Try
                End If

                If appObj IsNot Nothing Then
                    Dim selectionRange As Object = appObj.Selection
                    ' If the Application has no Selection, control falls through to the later
                    ' sources. appType then stays empty because the anchor is not a string.
                    ReleaseComObjectInternal(appObj)
                    If selectionRange IsNot Nothing Then
                        Return New RangeCOM(selectionRange)
                    End If
                End If
            End If

            ' 回退：基于 anchorRange 字符串判断应用类型并从系统获取活动应用
            Dim appType As String = ""
            ' Only a string anchor sets appType; any other anchor, including Nothing, leads to the
            ' Excel-first order below.
            If anchor IsNot Nothing AndAlso TypeOf anchor Is String Then
                appType = CStr(anchor).Trim().ToLower()
            End If

            ' 【已有基准窗口时，优先复用用户所在的工作簿 Application】
            Dim boundApp As Object = Nothing
            ' When an anchored application exists, it is the only source used. A missing or
            ' failing Selection returns an empty wrapper without trying the ProgID list.
            If ExcelHelper.ExcelHelper.TryGetAnchoredApp(boundApp) Then
                Try
                    Dim selectionRange As Object = boundApp.Selection
                    If selectionRange IsNot Nothing Then
                        Return New RangeCOM(selectionRange)
                    End If
                Catch
                End Try

                Return New RangeCOM(Nothing)
            End If

            ' 【尝试获取活动应用】
            Dim progIds As New List(Of String)
            ' "wps" in any case, with surrounding spaces ignored, puts the ET, Ket and KWPS
            ' ProgIDs first. Every other value puts Excel.Application first, and all four are
            ' tried in either order.
            If appType = "wps" Then
                progIds.AddRange({"ET.Application", "Ket.Application", "KWPS.Application", "Excel.Application"})
            Else
                progIds.AddRange({"Excel.Application", "ET.Application", "Ket.Application", "KWPS.Application"})
            End If

            For Each progId In progIds
                Try
                    ' A failure for one ProgID, whether from the lookup or from reading Selection,
                    ' is swallowed so the loop moves on to the next ProgID.
                    Dim app As Object = ExcelHelper.ExcelHelper.GetActiveObject(progId)
                    If app IsNot Nothing Then
                        Dim selectionRange As Object = app.Selection
                        ReleaseComObjectInternal(app)
                        If selectionRange IsNot Nothing Then
                            Return New RangeCOM(selectionRange)
                        End If
                    End If
                Catch
                    ' 尝试下一个应用
                End Try
            Next

            Return New RangeCOM(Nothing)

        Catch ex As Exception
            Console.WriteLine($"[RangeCOM.FromSelection] 异常: {ex.Message}")
            Return New RangeCOM(Nothing)
        End Try
    End Function

    ''' <summary>
    ''' 从数据区域获取COM Range对象（无表头检查）
    ''' 支持灵活的起始和结束行、列参数
    ''' </summary>
    ''' <param name="startRow">起始行号（支持数字或字符串如"1", "6"）</param>
    ''' <param name="startCol">起始列（支持Integer索引、列字母、列号字符串、负数索引）</param>
    ''' <param name="anchorRange">锚点区域，用于确定工作表（可选，默认"excel"使用ExcelHelper.Range作为基准窗口）</param>
    ''' <param name="wb">工作簿名称（可选）</param>
    ''' <param name="sht">工作表名称（可选）</param>
    ''' <param name="endRow">结束行号，默认为0表示数据末行（支持数字或字符串）</param>
    ''' <param name="endCol">结束列，默认为0表示数据末列（支持Integer索引、列字母、列号字符串、负数索引）</param>
    ''' <returns>返回RangeCOM包装对象，失败返回New RangeCOM(Nothing)</returns>
    Public Function FromDataRange(Optional startRow As Object = 1, Optional startCol As Object = 1, Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "", Optional endRow As Object = 0, Optional endCol As Object = 0) As RangeCOM Implements IRangeCOM.FromDataRange
        Try
            Dim targetSheet As Object
            ' Explicit wb or sht arguments take precedence over the anchor, which is searched for
            ' names only when both are empty.
            If wb = "" AndAlso sht = "" Then
                ' 检查anchorRange是否包含工作簿信息（如 "[汇总单.xlsx]Sheet1!B3"）
                Dim anchorStr As String = ""
                If TypeOf anchorRange Is String Then
                    anchorStr = CStr(anchorRange).Trim()
                End If

                ' "[Book.xlsx]Sheet1!B3" gives workbook "Book.xlsx" and sheet "Sheet1", and
                ' "Sheet1!B3" gives only the sheet. The cell part after "!" is discarded.
                If anchorStr.StartsWith("[") OrElse anchorStr.Contains("!") Then
                    ' anchorRange包含工作簿/工作表信息，需要解析
                    Dim wbName As String = ""
                    Dim shtName As String = ""

                    Dim remaining As String = anchorStr
                    Dim closeBracketIndex As Integer = remaining.IndexOf("]")
                    ' Without a closing bracket, the whole string stays in remaining and is
                    ' searched for the sheet name.
                    If closeBracketIndex > 0 Then
                        wbName = remaining.Substring(1, closeBracketIndex - 1)
                        remaining = remaining.Substring(closeBracketIndex + 1)
                    End If

                    Dim excIndex As Integer = remaining.IndexOf("!")
                    ' Index 0, a string beginning with "!", does not count as a sheet separator,
                    ' so the whole remainder becomes the sheet name.
                    If excIndex > 0 Then
                        shtName = remaining.Substring(0, excIndex)
                    Else
                        shtName = remaining
                    End If

                    ' 使用解析出的工作簿和工作表
                    targetSheet = ResolveSheet(anchorRange, wbName, shtName)
                Else
                    ' anchorRange不包含工作簿信息，使用默认的基准窗口
                    targetSheet = ResolveAnchorToSheet(anchorRange)
                End If
            Else
                ' 使用传入的wb和sht参数
                targetSheet = ResolveSheet(anchorRange, wb, sht)
            End If

            If targetSheet Is Nothing Then
                Return New RangeCOM(Nothing)
            End If

            ' 获取工作表的行数（用于负数索引计算）
            Dim sheetRowCount As Integer = CInt(targetSheet.Rows.Count)

            ' 【关键】使用独立的GetDataBoundsInternal方法来获取数据范围，确保不依赖锚点
            ' 先计算数据边界，使用targetSheet而不是anchorRange
            Dim dataStartRow As Integer = 0
            Dim dataStartCol As Integer = 0
            Dim dataEndRow As Integer = 0
            Dim dataEndCol As Integer = 0

            ' The bounds are read from the resolved sheet rather than the anchor. Only the
            ' returned end row and end column are used below, and on failure the sheet is released
            ' and an empty wrapper is returned.
            If Not GetDataBoundsInternal(targetSheet, dataStartRow, dataStartCol, dataEndRow, dataEndCol) Then
                ReleaseComObjectInternal(targetSheet)
                Return New RangeCOM(Nothing)
            End If

            ' 【支持字符串行号和负数索引】现在数据范围已确定，开始计算用户参数
            Dim actualStartRow As Integer = ResolveRowNumber(startRow, sheetRowCount)
            ' Unlike FromRange, an unresolvable start row or column is clamped to 1 instead of
            ' failing the call.
            If actualStartRow < 1 Then actualStartRow = 1

            Dim actualStartCol As Integer = ParseColumnReference(startCol)
            If actualStartCol < 1 Then actualStartCol = 1

            Dim actualEndRow As Integer
            ' A defaulted end row, meaning Nothing or Integer 0, becomes the data's last row. An
            ' unresolvable explicit end also falls back to it.
            If endRow Is Nothing Then
                actualEndRow = dataEndRow
            ElseIf TypeOf endRow Is Integer AndAlso CInt(endRow) = 0 Then
                actualEndRow = dataEndRow
            Else
                actualEndRow = ResolveRowNumber(endRow, sheetRowCount)
                If actualEndRow < 1 Then actualEndRow = dataEndRow
            End If

            Dim actualEndCol As Integer
            If endCol Is Nothing Then
                actualEndCol = dataEndCol
            ElseIf TypeOf endCol Is Integer AndAlso CInt(endCol) = 0 Then
                actualEndCol = dataEndCol
            Else
                actualEndCol = ParseColumnReference(endCol)
                If actualEndCol < 1 Then actualEndCol = dataEndCol
            End If

            ' 【检查数据范围完整性】修复dataEndRow/dataEndCol < dataStartRow/dataStartCol的情况
            If dataEndRow < actualStartRow Then
                dataEndRow = actualStartRow
            End If
            If dataEndCol < actualStartCol Then
                dataEndCol = actualStartCol
            End If

            ' 【改进】确定是否明确指定了endRow/endCol（而不是使用默认值）
            Dim isEndRowExplicit As Boolean = (endRow IsNot Nothing AndAlso (Not (TypeOf endRow Is Integer AndAlso CInt(endRow) = 0)))
            Dim isEndColExplicit As Boolean = (endCol IsNot Nothing AndAlso (Not (TypeOf endCol Is Integer AndAlso CInt(endCol) = 0)))

            ' 如果endRow/endCol大于dataEndRow/dataEndCol，进行性能优化
            If Not isEndRowExplicit Then
                ' 未明确指定endRow，使用dataEndRow作为上限
                actualEndRow = dataEndRow
            End If
            ' Defaulted ends are reset to the possibly raised data bounds, which produces the
            ' single row or column when the start lies past the data. Explicit ends keep their
            ' value even when it lies beyond the data.
            If Not isEndColExplicit Then
                ' 未明确指定endCol，使用dataEndCol作为上限
                actualEndCol = dataEndCol
            End If

            ' 使用自定义比较确保 startRow <= endRow 和 startCol <= endCol
            Dim temp As Integer
            ' After the reset above, a swap is only needed when an explicit end lies before the
            ' start.
            If actualStartRow > actualEndRow Then
                temp = actualStartRow
                actualStartRow = actualEndRow
                actualEndRow = temp
            End If
            If actualStartCol > actualEndCol Then
                temp = actualStartCol
                actualStartCol = actualEndCol
                actualEndCol = temp
            End If

            ' 转换列索引为列号字母
            Dim startColLetter As String = ColumnIndexToLetter(actualStartCol)
            ' The address is assembled from ColumnIndexToLetter's letters and the row numbers, so
            ' columns 2 to 4 and rows 3 to 10 produce an A1-style address ending in 3 and 10.
            Dim endColLetter As String = ColumnIndexToLetter(actualEndCol)

            ' 构建区域地址（如A1:C5）
            Dim rangeAddress As String = startColLetter & actualStartRow & ":" & endColLetter & actualEndRow

            ' 从目标工作表获取Range（不使用锚点的Range）
            Dim dataRange As Object = targetSheet.Range(rangeAddress)

            ' The sheet is released only after the range has been obtained from it.
            ReleaseComObjectInternal(targetSheet)

            ' 返回RangeCOM包装
            Return New RangeCOM(dataRange)

        Catch ex As Exception
            Console.WriteLine($"[RangeCOM.FromDataRange] 异常: {ex.Message}")
            Return New RangeCOM(Nothing)
        End Try
    End Function

    ''' <summary>
    ''' 获取指定地址的Range对象
    ''' 支持在地址中指定工作簿和工作表（如"[工作簿.xlsx]Sheet1!A1:B2"），不支持负数行号
    ''' </summary>
    ''' <param name="address">地址字符串（如"A1:B2", "A:A", "1:2"等）</param>
    ''' <param name="anchorRange">锚点区域，用于定位工作表（可选，默认"excel"使用ExcelHelper.Range作为基准窗口）</param>
    ''' <param name="wb">工作簿名称（可选，可在地址中指定）</param>
    ''' <param name="sht">工作表名称（可选，可在地址中指定）</param>
    ''' <returns>返回RangeCOM包装对象，失败返回New RangeCOM(Nothing)</returns>
    Public Function FromAddress(address As String, Optional anchorRange As Object = "excel", Optional wb As String = "", Optional sht As String = "") As RangeCOM Implements IRangeCOM.FromAddress
        ' A Nothing or empty address is rejected before any sheet lookup.
        If String.IsNullOrEmpty(address) Then
            Return New RangeCOM(Nothing)
        End If

        Try
            Dim cleanAddress As String = address.Trim()
            Dim workbookName As String = wb
            Dim sheetName As String = sht

            ' ✅ 检查地址中是否包含工作簿前缀 [workbook]
            If cleanAddress.StartsWith("[") Then
                Dim closeIndex = cleanAddress.IndexOf("]")
                If closeIndex > 0 Then
                    workbookName = cleanAddress.Substring(1, closeIndex - 1)
                    cleanAddress = cleanAddress.Substring(closeIndex + 1)
                End If
            End If

            ' ✅ 检查地址中是否包含工作表前缀 Sheet!
            Dim excIndex = cleanAddress.IndexOf("!")
            ' A leading "!" at index 0 is not treated as a sheet prefix and stays in the address.
            If excIndex > 0 Then
                sheetName = cleanAddress.Substring(0, excIndex)
                cleanAddress = cleanAddress.Substring(excIndex + 1)
            End If

            ' ✅ 如果未得到工作簿或工作表信息，则尝试从anchorRange中解析
            If workbookName = "" AndAlso sheetName = "" AndAlso TypeOf anchorRange Is String Then
                Dim anchorStr = CStr(anchorRange).Trim()
                ' 如果anchorRange包含工作簿信息（如"[workbook]Sheet1"）
                If anchorStr.StartsWith("[") OrElse anchorStr.Contains("!") Then
                    Dim tempAnchor = anchorStr

                    ' 提取工作簿名称
                    Dim closeIndex = tempAnchor.IndexOf("]")
                    If closeIndex > 0 Then
                        workbookName = tempAnchor.Substring(1, closeIndex - 1)
                        tempAnchor = tempAnchor.Substring(closeIndex + 1)
                    End If

                    ' 提取工作表名称
                    Dim excIndex2 = tempAnchor.IndexOf("!")
                    If excIndex2 > 0 Then
                        sheetName = tempAnchor.Substring(0, excIndex2)
                    Else
                        sheetName = tempAnchor
                    End If
                End If
            End If

            ' 检查地址是否包含负数行号（-1, -10等）
            If ContainsNegativeRowSpec(cleanAddress) Then
                Return New RangeCOM(Nothing)
            End If

            ' 使用ResolveSheet查找工作表
            Dim targetSheet As Object = ResolveSheet(anchorRange, workbookName, sheetName)

            If targetSheet Is Nothing Then
                Return New RangeCOM(Nothing)
            End If

            ' 从目标工作表获取Range
            Dim targetRange As Object = targetSheet.Range(cleanAddress)

            ReleaseComObjectInternal(targetSheet)

            ' 返回RangeCOM包装
            Return New RangeCOM(targetRange)

        Catch ex As Exception
            Console.WriteLine($"[RangeCOM.FromAddress] 异常: {ex.Message}")
            Return New RangeCOM(Nothing)
        End Try
    End Function

    ''' <summary>
    ''' 内部方法：检查地址中是否包含负数行号（如"-1", "-10"）
    ''' </summary>
    ''' <param name="addr">地址字符串（可用逗号分隔多个区域）</param>
    ''' <returns>包含负数行号返回True</returns>
    Private Shared Function ContainsNegativeRowSpec(addr As String) As Boolean
        ' Nothing and the empty string count as having no negative row.
        If String.IsNullOrEmpty(addr) Then
            Return False
        End If

        ' Splitting first on commas and then on colons checks every end of every area, so both
        ' "A1:-1" and "A1,-3:5" are flagged.
        For Each areaPart As String In addr.Split(","c)
            For Each token As String In areaPart.Split(":"c)
                Dim trimmed As String = token.Trim()
                ' A token counts only if it is a minus sign followed solely by digits, checked
                ' after trimming. "-10" matches, while "-" alone, "-A1" and "A-1" do not.
                If trimmed.Length >= 2 AndAlso trimmed(0) = "-"c Then
                    Dim allDigits As Boolean = True
                    For i As Integer = 1 To trimmed.Length - 1
                        If Not Char.IsDigit(trimmed(i)) Then
                            allDigits = False
                            Exit For
                        End If
                    Next
                    If allDigits Then Return True
                End If
            Next
        Next

        Return False
    End Function

End Class
End Namespace
