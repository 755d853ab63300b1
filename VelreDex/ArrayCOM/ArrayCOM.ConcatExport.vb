' Joins two-dimensional Object arrays side by side or stacked, and writes array data into a
' worksheet of a running Excel-compatible application. The list-based join methods keep only
' non-empty two-dimensional elements, require them to share a row (or column) count, and copy each
' into a new zero-based result at a running offset. ExportArrayToExcel first turns its input into
' an Object(,), using the two private converters for ListCOM input. It can then transpose the
' array, and it resolves the start cell to an anchor range and its sheet. Last, it checks the
' sheet's limits and assigns the array to the resized anchor's Value.
Imports System.Runtime.InteropServices
Imports VelreDex.BaseCOM
Namespace ArrayCOM
Partial Public Class ArrayCOM
    Implements IArrayCOM

    ''' <summary>
    ''' 将ListCOM中的数组横向拼接为单个二维数组
    ''' </summary>
    ''' <param name="list">ListCOM对象，元素可为二维数组（行数必须一致）</param>
    ''' <param name="横向扩展">预留参数，暂未使用（支持按标题横向补空）</param>
    ''' <returns>拼接后的二维数组，失败/空数据返回Nothing</returns>
    Public Function ConcatList2DArrayHorizontal(list As VelreDex.ListCOM.ListCOM, Optional 横向扩展 As String = "") As Object(,) Implements IArrayCOM.ConcatList2DArrayHorizontal
        ' Any exception inside this block makes the whole call return Nothing. For example, if an
        ' element is an Array that CType cannot turn into Object(,), such as a one-dimensional
        ' array, the call fails instead of skipping that element.
        Try
            ' 1. 基础合法性校验
            If list Is Nothing OrElse list.Count = 0 Then
                Return Nothing
            End If

            Dim listCount As Integer = list.Count
            Dim validArrays As New List(Of Object(,))() ' 存储合法二维数组
            ' -1 means no row count is set yet. The first non-empty array sets it, and every later
            ' array must match it.
            Dim targetRowCount As Integer = -1 ' 目标行数（第一个合法数组的行数）

            ' 2. 遍历ListCOM，筛选合法二维数组并校验行数一致性
            For i As Integer = 0 To listCount - 1
                Dim element As Object = list(i)
                ' 类型校验：必须是数组
                If element Is Nothing OrElse Not TypeOf element Is Array Then
                    Continue For
                End If

                Dim arr As Object(,) = CType(element, Object(,))
                Dim rowCount As Integer = arr.GetLength(0)
                Dim colCount As Integer = arr.GetLength(1)

                ' 空数组校验
                If rowCount = 0 OrElse colCount = 0 Then
                    ' Arrays with zero rows or zero columns are skipped without setting the target
                    ' row count, so an empty first element does not fix the expected height.
                    Continue For
                End If

                ' 记录目标行数（第一个合法数组）
                If targetRowCount = -1 Then
                    ' A single mismatch in row count aborts the whole join. Partial results are
                    ' never returned.
                    targetRowCount = rowCount
                ElseIf rowCount <> targetRowCount Then
                    ' 行数不一致，返回null
                    Return Nothing
                End If

                validArrays.Add(arr)
            Next

            ' 3. 无合法数组返回null
            If validArrays.Count = 0 Then
                Return Nothing
            ElseIf validArrays.Count = 1 Then
                ' With one usable array there is nothing to join, so a shallow clone is returned.
                ' The clone keeps that array's own bounds, while the multi-array path always
                ' produces a zero-based result.
                Return CType(validArrays(0).Clone(), Object(,))
            End If

            ' 4. 计算拼接后的总列数
            Dim totalColCount As Integer = 0
            For Each arr In validArrays
                totalColCount += arr.GetLength(1)
            Next

            ' The height is taken from the first array and the width is the sum of all widths. For
            ' example, inputs of 3x2 and 3x4 give a result indexed (0..2, 0..5).
            Dim resultArray(targetRowCount - 1, totalColCount - 1) As Object
            Dim currentColOffset As Integer = 0 ' 当前拼接列的偏移量

            For Each arr In validArrays
                Dim colCount As Integer = arr.GetLength(1)
                If colCount <= 0 Then Continue For

                For row As Integer = 0 To targetRowCount - 1
                    For col As Integer = 0 To colCount - 1
                        ' Source indexes are shifted by each array's lower bounds, so arrays that
                        ' are not zero-based still land at zero-based positions. Column c of the
                        ' second array in the 3x2 + 3x4 example goes to result column 2 + c.
                        resultArray(row, currentColOffset + col) = arr(arr.GetLowerBound(0) + row, arr.GetLowerBound(1) + col)
                    Next
                Next

                currentColOffset += colCount
            Next

            Return resultArray

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' 将两个行数一致的二维数组横向拼接
    ''' </summary>
    ''' <param name="arrayLeft">左侧二维数组（基准）</param>
    ''' <param name="arrayRight">右侧二维数组（需行数与左侧一致）</param>
    ''' <param name="横向扩展">预留参数，暂未使用（支持按标题横向补空）</param>
    ''' <returns>拼接后的二维数组，行数不一致/有Nothing返回Nothing</returns>
    Public Function Concat2DArrayHorizontal(arrayLeft As Object(,), arrayRight As Object(,), Optional 横向扩展 As String = "") As Object(,) Implements IArrayCOM.Concat2DArrayHorizontal
        ' 1. 基础合法性校验
        If arrayLeft Is Nothing OrElse arrayRight Is Nothing Then
            ' Only the row counts must match; the two sides may have different widths. This method
            ' has no Try block, so exceptions from Array.Copy reach the caller.
            Return Nothing
        End If

        Dim rowCount As Integer = arrayLeft.GetLength(0)
        If rowCount <> arrayRight.GetLength(0) Then
            ' Rows are compared with GetLength, so arrays of equal height but different lower
            ' bounds still pass this check.
            Return Nothing
        End If

        ' 2. 获取列数
        Dim leftColCount As Integer = arrayLeft.GetLength(1)
        Dim rightColCount As Integer = arrayRight.GetLength(1)

        ' 3. 初始化结果数组（行数不变，列数=左+右）
        Dim resultArray(rowCount - 1, leftColCount + rightColCount - 1) As Object

        ' 4. 横向拼接：左侧数组在前，右侧数组追加

        For rowIdx As Integer = 0 To rowCount - 1
            ' Array.Copy treats a two-dimensional array as one row-major run. Row r of the left
            ' array starts at flat index r * leftColCount, and the result row starts at r *
            ' (leftColCount + rightColCount). For 2x3 and 2x2 inputs, row 1 copies left elements
            ' 3..5 to result 5..7, and right elements 2..3 to result 8..9.
            Array.Copy(arrayLeft, arrayLeft.GetLowerBound(0) + rowIdx * leftColCount, resultArray, rowIdx * (leftColCount + rightColCount), leftColCount)
            Array.Copy(arrayRight, arrayRight.GetLowerBound(0) + rowIdx * rightColCount, resultArray, rowIdx * (leftColCount + rightColCount) + leftColCount, rightColCount)
        Next

        Return resultArray
    End Function
    ''' <summary>
    ''' 将ListCOM中的数组纵向拼接为单个二维数组
    ''' </summary>
    ''' <param name="list">ListCOM对象，元素可为二维数组（列数必须一致）</param>
    ''' <param name="纵向扩展">预留参数，暂未使用（支持按ID/时间戳纵向补全）</param>
    ''' <returns>拼接后的二维数组，失败/空数据返回Nothing</returns>
    Public Function ConcatList2DArrayVertical(list As VelreDex.ListCOM.ListCOM, Optional 纵向扩展 As String = "") As Object(,) Implements IArrayCOM.ConcatList2DArrayVertical
        Try
            ' 1. 基础合法性校验
            If list Is Nothing OrElse list.Count = 0 Then
                Return Nothing
            End If

            Dim listCount As Integer = list.Count
            Dim validArrays As New List(Of Object(,))() ' 存储合法二维数组
            ' Same sentinel scheme as the horizontal join, but for column count. The first
            ' non-empty array sets the width all others must have.
            Dim targetColCount As Integer = -1 ' 目标列数（第一个合法数组的列数）

            ' 2. 遍历ListCOM，筛选合法二维数组并校验列数一致性
            For i As Integer = 0 To listCount - 1
                Dim element As Object = list(i)
                ' 类型校验：必须是数组
                If element Is Nothing OrElse Not TypeOf element Is Array Then
                    Continue For
                End If

                Dim arr As Object(,) = CType(element, Object(,))
                Dim rowCount As Integer = arr.GetLength(0)
                Dim colCount As Integer = arr.GetLength(1)

                ' 空数组校验
                If rowCount = 0 OrElse colCount = 0 Then
                    Continue For
                End If

                ' 记录目标列数（第一个合法数组）
                If targetColCount = -1 Then
                    ' A later array of a different width ends the call with Nothing. Arrays of the
                    ' same width but different heights are accepted.
                    targetColCount = colCount
                ElseIf colCount <> targetColCount Then
                    ' 列数不一致，返回null
                    Return Nothing
                End If

                validArrays.Add(arr)
            Next

            ' 3. 无合法数组返回null
            If validArrays.Count = 0 Then
                Return Nothing
            ElseIf validArrays.Count = 1 Then
                ' One usable array is returned as a shallow clone with its original bounds.
                Return CType(validArrays(0).Clone(), Object(,))
            End If

            ' 4. 计算拼接后的总行数
            Dim totalRowCount As Integer = 0
            For Each arr In validArrays
                totalRowCount += arr.GetLength(0)
            Next

            ' 5. 初始化结果数组（行数=总行数，列数=目标列数）
            Dim resultArray(totalRowCount - 1, targetColCount - 1) As Object
            ' Counts rows already written. It is multiplied by the shared width to get the flat
            ' destination index.
            Dim currentRowOffset As Integer = 0 ' 当前拼接行的偏移量

            ' 6. 纵向拼接：依次复制每个数组
            For Each arr In validArrays
                Dim rowCount As Integer = arr.GetLength(0)
                If rowCount <= 0 Then Continue For

                ' All arrays share one width and are stored row-major, so each array is one
                ' contiguous block that can be moved with a single Array.Copy. For inputs of 2x3
                ' then 4x3, the second copy moves 12 elements to flat index 6, which is result row
                ' 2.
                Array.Copy(arr, arr.GetLowerBound(0), resultArray, currentRowOffset * targetColCount, rowCount * targetColCount)

                currentRowOffset += rowCount
            Next

            Return resultArray

        Catch ex As Exception
            ' 全局异常捕获
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 将任意数组数据导出到Excel，输入必须通过判断，不通过不能导出
    ''' </summary>
    ''' <param name="arrayData">待导出的COM二维数组</param>
    ''' <param name="startCell">写入起始单元格，支持两种类型：1. String：标准Excel地址（如"A1"、"Sheet1!A1"）；2. Range对象</param>
    ''' <param name="clearRange">是否清空目标区域，true则清空后写入，false则不清空直接写入</param>
    ''' <param name="transpose">是否转置数据：true则行列互换后写入，false按原样写入（默认）</param>
    ''' <returns>true=导出成功，false=参数非法或超出最大行/列</returns>
    Public Function ExportArrayToExcel(arrayData As Object, startCell As Object, Optional clearRange As Boolean = False, Optional transpose As Boolean = False) As Boolean Implements IArrayCOM.ExportArrayToExcel
        ' The limit check below throws an ArgumentException, and it, like every other exception in
        ' this method, ends as False.
        Try
            '------------------基础合法性校验------------------
            If arrayData Is Nothing OrElse startCell Is Nothing Then
                Return False
            End If

            '转换为二维数组
            Dim arrayToProcess(,) As Object = Nothing
            ' For ListCOM input, only the first item picks the converter. If it is a
            ' one-dimensional array, every item is read as an array-or-single-value row.
            ' Otherwise, nested ListCOM items are also spread across columns.
            If TypeOf arrayData Is VelreDex.ListCOM.ListCOM Then
                Dim listData As VelreDex.ListCOM.ListCOM = CType(arrayData, VelreDex.ListCOM.ListCOM)
                If listData.Count = 0 Then
                    Return False
                End If
                Dim firstItem As Object = listData(0)
                Dim firstArray As Array = TryCast(firstItem, Array)
                If firstArray IsNot Nothing AndAlso firstArray.Rank = 1 Then
                    arrayToProcess = ConvertListComOfArraysToArray2D(listData)
                Else
                    arrayToProcess = ConvertListComToArray2D(listData)
                End If
                If arrayToProcess Is Nothing Then
                    Return False
                End If
            Else
                ' An Object(,) is used as is, without copying. Any other rank-2 array, for example
                ' a typed or non-zero-based one, is copied value by value into a new zero-based
                ' Object(,). Arrays of any other rank give False.
                arrayToProcess = TryCast(arrayData, Object(,))
                If arrayToProcess Is Nothing Then
                    Dim genArray As Array = TryCast(arrayData, Array)
                    If genArray Is Nothing OrElse genArray.Rank <> 2 Then
                        Return False
                    End If
                    Dim row0 As Integer = genArray.GetLength(0)
                    Dim col0 As Integer = genArray.GetLength(1)
                    arrayToProcess = New Object(row0 - 1, col0 - 1) {}
                    For row As Integer = 0 To row0 - 1
                        For col As Integer = 0 To col0 - 1
                            arrayToProcess(row, col) = genArray.GetValue(genArray.GetLowerBound(0) + row, genArray.GetLowerBound(1) + col)
                        Next
                    Next
                End If
            End If

            '先用原始数组计算行列数（转置后行列反转）
            Dim row_count As Integer = arrayToProcess.GetLength(0)
            ' The shape is read before transposing, because the transpose loop needs the source
            ' dimensions.
            Dim col_count As Integer = arrayToProcess.GetLength(1)

            ' An array with no rows or no columns is rejected, since Resize needs at least one
            ' cell in each direction.
            If row_count = 0 OrElse col_count = 0 Then
                Console.WriteLine($"[X1诊断] 数组尺寸为0: {row_count}行×{col_count}列")
                Return False
            End If

            '转置处理
            Dim arrayToWrite(,) As Object = arrayToProcess
            ' Cell (r, c) moves to (c, r), so a 3x2 array is written as 2x3.
            If transpose Then
                Dim transposedArray(col_count - 1, row_count - 1) As Object
                For row As Integer = 0 To row_count - 1
                    For col As Integer = 0 To col_count - 1
                        transposedArray(col, row) = arrayToProcess(row, col)
                    Next
                Next
                arrayToWrite = transposedArray
                ' 同步更新：转置后行列数反转
                Dim tempRow As Integer = row_count
                ' The counts are swapped so that the limit check and Resize use the shape actually
                ' written.
                row_count = col_count
                col_count = tempRow
            End If

            '------------------初始化统一定位变量------------------
            Dim parentSource As Object = Nothing  ' 定位父对象（Worksheet）
            ' anchorSource supplies the top-left cell and parentSource the sheet.
            ' hasExplicitParent means both came from a resolved spec or a Range-like object.
            ' isSpecResolved is set only when a string spec resolved.
            Dim anchorSource As Object = Nothing  ' 定位锚（Range：startCell或其父对象）
            Dim hasExplicitParent As Boolean = False ' 是否显式解析到父对象
            Dim isSpecResolved As Boolean = False

            ' A string spec is first resolved through RangeCOM.PickRange. Its internal range
            ' becomes the anchor and that range's Worksheet the parent.
            If TypeOf startCell Is String Then
                Dim spec As String = CStr(startCell).Trim()
                If spec <> "" Then
                    Dim explicitRange As VelreDex.RangeCOM.RangeCOM = Nothing
                    Try
                        Dim tp As New VelreDex.RangeCOM.RangeCOM
                        ' Exceptions from PickRange are logged and treated as an unresolved spec,
                        ' so control reaches the ActiveSheet path below.
                        explicitRange = tp.PickRange(spec, Nothing, "", "", False, False, Nothing, "same", "", Nothing)
                    Catch ex2 As Exception
                        Console.WriteLine($"[X1诊断] PickRange 异常: {ex2.Message} (spec={spec})")
                        explicitRange = Nothing
                    End Try
                    If Not explicitRange Is Nothing Then
                        Dim internalExp As Object = Nothing
                        Try
                            internalExp = explicitRange.GetInternalRange()
                        Catch innerEx As Exception
                            Console.WriteLine($"[X1诊断] GetInternalRange 异常: {innerEx.Message} (spec={spec})")
                        End Try
                        If Not internalExp Is Nothing Then
                            anchorSource = internalExp
                            parentSource = internalExp.Worksheet
                            hasExplicitParent = True
                            isSpecResolved = True
                        Else
                            ' A range object that yields no internal range gets a second try, but
                            ' only for specs containing '!'. The running application is looked up
                            ' as Excel.Application, then ET.Application, then Ket.Application.
                            Console.WriteLine($"[X1诊断] spec 物化失败 (spec={spec}, 区域为空={explicitRange.IsEmptyRange()})")
                            ' 兜底：按"工作表!地址"直接解析
                            If spec.Contains("!") Then
                                Try
                                    Dim fallbackApp As Object = Nothing
                                    Try
                                        fallbackApp = ExcelHelper.ExcelHelper.GetActiveObject("Excel.Application")
                                    Catch
                                    End Try
                                    If fallbackApp Is Nothing Then
                                        Try
                                            fallbackApp = GetObject(, "ET.Application")
                                        Catch
                                        End Try
                                    End If
                                    If fallbackApp Is Nothing Then
                                        Try
                                            fallbackApp = GetObject(, "Ket.Application")
                                        Catch
                                        End Try
                                    End If
                                    If fallbackApp IsNot Nothing Then
                                        ' The spec is split at the last '!', a leading "[...]"
                                        ' workbook part is removed from the sheet name, and
                                        ' anything from '@' on is dropped from the address. For
                                        ' example, "[Book1.xlsx]Sheet1!B2@x" gives sheet "Sheet1"
                                        ' and address "B2".
                                        Dim bangIdx As Integer = spec.LastIndexOf("!"c)
                                        Dim sheetName As String = spec.Substring(0, bangIdx).Trim()
                                        If sheetName.StartsWith("[") AndAlso sheetName.Contains("]") Then
                                            sheetName = sheetName.Substring(sheetName.IndexOf("]"c) + 1)
                                        End If
                                        Dim rangeAddr As String = spec.Substring(bangIdx + 1)
                                        Dim atIdx As Integer = rangeAddr.IndexOf("@"c)
                                        If atIdx >= 0 Then
                                            rangeAddr = rangeAddr.Substring(0, atIdx)
                                        End If
                                        Dim fallbackSheet As Object = fallbackApp.Worksheets(sheetName)
                                        anchorSource = fallbackSheet.Range(rangeAddr)
                                        parentSource = fallbackSheet
                                        hasExplicitParent = True
                                        isSpecResolved = True
                                        Console.WriteLine($"[X1诊断] spec 兜底直解成功: {sheetName}!{rangeAddr}")
                                    End If
                                Catch ex3 As Exception
                                    Console.WriteLine($"[X1诊断] spec 兜底直解失败: {ex3.Message}")
                                End Try
                            End If
                        End If
                    Else
                        ' With no resolved spec, both flags stay False, so the string is later
                        ' handled by the ActiveSheet path.
                        Console.WriteLine($"[X1诊断] PickRange 返回Nothing (spec={spec})")
                    End If
                End If
            End If
            ' 3.2 处理startCell是Range对象的情况
            If Not isSpecResolved AndAlso Not TypeOf startCell Is String Then
                ' Any non-string startCell with a non-null Parent becomes the anchor, with that
                ' Parent as the sheet. If reading Parent throws, the object falls through to the
                ' string-address path, where CStr is applied to it.
                Try
                    If startCell.Parent IsNot Nothing Then
                        hasExplicitParent = True
                        anchorSource = startCell
                        parentSource = startCell.Parent
                    End If
                Catch ex As Exception
                    Console.WriteLine($"[X1诊断] 检测Range对象异常: {ex.Message}")
                    hasExplicitParent = False
                End Try
            End If

            ' 3.3 校验父对象的Application是否存在
            If hasExplicitParent Then
                Try
                    ' A sheet that no longer reports an Application cannot be written to, so the
                    ' export stops here.
                    If parentSource.Application Is Nothing Then
                        Return False  ' 已脱离应用程序，直接返回失败
                    End If
                Catch ex As Exception
                    Console.WriteLine($"[X1诊断] 检测Application对象异常: {ex.Message}")
                    Return False
                End Try
            ElseIf Not isSpecResolved Then
                ' 处理String地址的情况，兼容360的ET/Ket.Application（向后兼容：无!地址时直接写入ActiveSheet）
                Dim excelAddress As String = CStr(startCell)
                Dim excelApp As Object = Nothing
                Try
                    ' The ET, Ket, Wps and Kwps ProgIDs are tried only when the Excel lookup
                    ' throws, and the first non-null object wins. If the lookup returns Nothing
                    ' without throwing, the method returns False.
                    excelApp = ExcelHelper.ExcelHelper.GetActiveObject("Excel.Application") ' 获取Excel应用程序对象
                Catch ex As Exception
                    Console.WriteLine($"[X1诊断] GetObject(Excel.Application) 失败: {ex.Message}")
                    Dim progIds As String() = {"ET.Application", "Ket.Application", "Wps.Application", "Kwps.Application"}
                    For Each pid As String In progIds
                        Try
                            excelApp = GetObject(, pid)
                            If Not excelApp Is Nothing Then Exit For
                        Catch ex2 As Exception
                        End Try
                    Next
                End Try
                If excelApp Is Nothing Then Return False
                ' ActiveSheet is the default parent. An address with '!' switches to the named
                ' sheet, and if that sheet lookup fails, the whole address string is passed to
                ' ActiveSheet.Range.
                parentSource = excelApp.ActiveSheet

                If excelAddress.Contains("!") Then
                    Dim lastBangIdx As Integer = excelAddress.LastIndexOf("!"c)
                    Dim parentSheetName As String = excelAddress.Substring(0, lastBangIdx).Trim()
                    If parentSheetName.StartsWith("[") AndAlso parentSheetName.Contains("]") Then
                        parentSheetName = parentSheetName.Substring(parentSheetName.IndexOf("]"c) + 1)
                    End If
                    Dim rangeInSheet As String = excelAddress.Substring(lastBangIdx + 1)
                    Try
                        Dim targetSheet As Object = excelApp.Worksheets(parentSheetName)
                        anchorSource = targetSheet.Range(rangeInSheet)
                        parentSource = targetSheet
                    Catch ex As Exception
                        anchorSource = parentSource.Range(excelAddress)
                    End Try
                Else
                    anchorSource = parentSource.Range(excelAddress)
                End If
            End If

            '------------------动态获取Excel的实际行列上限------------------
            Dim maxRow As Integer = 1048576
            ' The defaults are the 1048576 x 16384 grid. Version strings starting with "10." or
            ' "11." switch to 65536 x 256. If the version cannot be read, the defaults stay.
            Dim maxCol As Integer = 16384
            Try
                Dim excelVersion As String = CStr(parentSource.Application.Version)
                If excelVersion.StartsWith("11.") OrElse excelVersion.StartsWith("10.") Then
                    maxRow = 65536
                    maxCol = 256
                End If
            Catch ex As Exception

            End Try

            '------------------统一的越界检查（兼容所有情况）------------------
            Dim startRow As Integer = anchorSource.Row
            Dim startCol As Integer = anchorSource.Column

            ' The last written cell must fit inside the grid. For example, starting at row 1048570
            ' with 10 rows reaches row 1048579, which is over the limit, so the throw is caught
            ' below and the method returns False.
            If (startRow + row_count - 1 > maxRow) OrElse (startCol + col_count - 1 > maxCol) Then
                Throw New ArgumentException($"超出表格最大限制({maxRow}行×{maxCol}列)")
            End If

            '------------------统一定位范围创建------------------
            If anchorSource Is Nothing Then
                Return False
            End If

            ' Resize builds a block of exactly the array's shape from the anchor's top-left cell.
            ' A larger start range therefore adds only its corner.
            Dim targetRange = anchorSource.Resize(row_count, col_count)

            '清空目标区域（基于定位范围）
            If clearRange Then
                ' Only the block about to be written is cleared, and only before the write.
                targetRange.ClearContents()
            End If

            '直接写入二维数组
            targetRange.Value = arrayToWrite
            ' The whole array is written through one Value assignment.
            Return True

        Catch ex As Exception
            ' 全局异常捕获
            Return False
        End Try
    End Function


    ''' <summary>
    ''' （辅助函数）将List(Of Array)转换为二维数组（适配不同元素类型）
    ''' </summary>
    Private Function ConvertListComOfArraysToArray2D(listData As VelreDex.ListCOM.ListCOM) As Object(,)
        ' Each list item becomes one row. A one-dimensional array spreads across columns, and any
        ' other value, including Nothing or a two-dimensional array, fills a single cell. The
        ' width is the longest row, and shorter rows keep Nothing in their trailing cells. For
        ' example, items {1,2,3}, "x", {4} give a 3x3 result.
        If listData Is Nothing OrElse listData.Count = 0 Then Return Nothing

        Dim rowCount As Integer = listData.Count
        Dim maxColCount As Integer = 0

        Dim arrayList As New List(Of Array)(rowCount)

        For i As Integer = 0 To rowCount - 1
            Dim itemData As Object = listData(i)
            Dim currentArray As Array = TryCast(itemData, Array)

            If currentArray IsNot Nothing AndAlso currentArray.Rank = 1 Then
                If currentArray.Length > maxColCount Then
                    maxColCount = currentArray.Length
                End If
                arrayList.Add(currentArray)
            Else
                Dim singleItemArray() As Object = {itemData}
                If singleItemArray.Length > maxColCount Then
                    maxColCount = singleItemArray.Length
                End If
                arrayList.Add(singleItemArray)
            End If
        Next

        ' Zero width happens only when every item is an empty one-dimensional array.
        If maxColCount = 0 Then Return Nothing
        Dim resultArray(rowCount - 1, maxColCount - 1) As Object

        For i As Integer = 0 To rowCount - 1
            Dim currentRowArray As Array = arrayList(i)
            Dim copyLength As Integer = Math.Min(currentRowArray.Length, maxColCount)
            If copyLength > 0 Then
                For j As Integer = 0 To copyLength - 1
                    ' Reading through GetLowerBound lets arrays that are not zero-based start at
                    ' column 0.
                    resultArray(i, j) = currentRowArray.GetValue(currentRowArray.GetLowerBound(0) + j)
                Next
            End If
        Next

        Return resultArray
    End Function

    ''' <summary>
    ''' （辅助函数）将ListCOM转换为二维数组（保留原逻辑兼容）
    ''' </summary>
    Private Function ConvertListComToArray2D(listData As VelreDex.ListCOM.ListCOM) As Object(,)
        ' Nested ListCOM items and one-dimensional arrays spread across columns, and other values
        ' fill one cell. Arrays of any other rank are left out, so their row disappears.
        If listData Is Nothing OrElse listData.Count = 0 Then Return Nothing
        Dim rowCount As Integer = listData.Count
        Dim maxColCount As Integer = 0
        Dim arrayList As New List(Of Object())
        For i As Integer = 0 To rowCount - 1
            Dim itemData As Object = listData(i)
            Dim currentArray As Object() = Nothing
            Dim currentColCount As Integer = 0
            If TypeOf itemData Is VelreDex.ListCOM.ListCOM Then
                Dim nestedList = CType(itemData, VelreDex.ListCOM.ListCOM)
                currentColCount = nestedList.Count
                currentArray = New Object(currentColCount - 1) {}
                For j As Integer = 0 To currentColCount - 1
                    currentArray(j) = nestedList(j)
                Next
            ElseIf TypeOf itemData Is Array Then
                Dim currentArr As Array = CType(itemData, Array)
                If currentArr.Rank = 1 Then
                    currentColCount = currentArr.Length
                    currentArray = New Object(currentColCount - 1) {}
                    ' Copying a typed array into an Object() boxes value-type elements.
                    Array.Copy(currentArr, currentArray, currentColCount)
                Else
                    Continue For
                End If
            Else
                currentColCount = 1
                currentArray = {itemData}
            End If
            If currentColCount > maxColCount Then maxColCount = currentColCount
            arrayList.Add(currentArray)
        Next
        If maxColCount = 0 Then Return Nothing
        ' The row count comes from arrayList rather than the list size, because skipped items
        ' produce no row. For example, three items with a two-dimensional middle one give two
        ' rows.
        Dim resultArray(arrayList.Count - 1, maxColCount - 1) As Object
        For i As Integer = 0 To arrayList.Count - 1
            Dim arr = arrayList(i)
            For j As Integer = 0 To arr.Length - 1
                resultArray(i, j) = arr(j)
            Next
        Next
        Return resultArray
    End Function

End Class
End Namespace
