' Exposes worksheet lookups that return the first or last column, chosen rows, or a single cell of
' a sheet's data area, plus helpers that ask a workbook macro for a user form or control. Each
' range lookup follows the same path: ResolveTargetSheet picks the sheet, GetDataBounds supplies
' the first and last data row and column, the request is turned into absolute sheet coordinates or
' an A1-style address, and the sheet COM object is released before the result is wrapped. Any
' failure, including a thrown exception, yields a RangeCOM wrapping Nothing instead of an error.
Imports VelreDex.RangeCOM
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop

Namespace ExcelHelper

    Partial Public Class ExcelHelper
        Implements IExcelHelper


        ' ============================================================
        '  公开 API
        ' ============================================================

        ''' <summary>指定工作表数据区的首列。</summary>
        Public Function RngFirstCol(Optional ByVal wb As String = "",
                                    Optional ByVal sht As String = "",
                                    Optional ByVal anchorRange As Object = "excel") As RangeCOM.RangeCOM Implements IExcelHelper.RngFirstCol
            Try

                ' A Nothing sheet means no target could be resolved, so nothing needs releasing
                ' yet.
                Dim target As Object = ResolveTargetSheet(wb, sht, anchorRange)
                If target Is Nothing Then Return New RangeCOM.RangeCOM(Nothing)

                Dim firstRow As Integer, firstCol As Integer, lastRow As Integer, lastCol As Integer
                ' Once the sheet is resolved, every early exit releases it so the COM reference is
                ' not held after the method returns.
                If Not GetDataBounds(target, firstRow, firstCol, lastRow, lastCol) Then
                    ReleaseComObject(target)
                    Return New RangeCOM.RangeCOM(Nothing)
                End If

                ' The column is limited to the data rows, not the whole sheet column: with data
                ' bounds B3:E10 this builds "B3:B10".
                Dim firstColAddr As String = ColumnIndexToLetter(firstCol) & firstRow & ":" & ColumnIndexToLetter(firstCol) & lastRow
                Dim result As Object = target.Range(firstColAddr)
                ' The sheet is released only after Range has returned its own object, which the
                ' wrapper then holds.
                ReleaseComObject(target)
                Return New RangeCOM.RangeCOM(result)

            Catch ex As Exception
            End Try
            ' Reached only when an exception was swallowed by the empty Catch, so callers must
            ' test the wrapped value rather than expect an error.
            Return New RangeCOM.RangeCOM(Nothing)
        End Function

        ''' <summary>指定工作表数据区的末列。</summary>
        Public Function RngLastCol(Optional ByVal wb As String = "",
                                   Optional ByVal sht As String = "",
                                   Optional ByVal anchorRange As Object = "excel") As RangeCOM.RangeCOM Implements IExcelHelper.RngLastCol
            Try
                Dim target As Object = ResolveTargetSheet(wb, sht, anchorRange)
                If target Is Nothing Then Return New RangeCOM.RangeCOM(Nothing)

                Dim firstRow As Integer, firstCol As Integer, lastRow As Integer, lastCol As Integer
                If Not GetDataBounds(target, firstRow, firstCol, lastRow, lastCol) Then
                    ReleaseComObject(target)
                    Return New RangeCOM.RangeCOM(Nothing)
                End If

                ' Same shape as RngFirstCol but on the right edge: with data bounds B3:E10 this
                ' builds "E3:E10".
                Dim lastColAddr As String = ColumnIndexToLetter(lastCol) & firstRow & ":" & ColumnIndexToLetter(lastCol) & lastRow
                Dim result As Object = target.Range(lastColAddr)
                ReleaseComObject(target)
                Return New RangeCOM.RangeCOM(result)

            Catch ex As Exception
            End Try
            Return New RangeCOM.RangeCOM(Nothing)
        End Function

        ''' <summary>
        ''' Returns whole data-area rows, spanning firstCol to lastCol, picked by "first", "last", a
        ''' slice string such as "2:4,-1", or a 1-based integer counted from the first data row.
        ''' </summary>
        Public Function RngRow(ByVal rowSpec As Object,
                               Optional ByVal wb As String = "",
                               Optional ByVal sht As String = "",
                               Optional ByVal anchorRange As Object = "excel") As RangeCOM.RangeCOM Implements IExcelHelper.RngRow
            Try
                Dim target As Object = ResolveTargetSheet(wb, sht, anchorRange)
                If target Is Nothing Then Return New RangeCOM.RangeCOM(Nothing)


                Dim firstRow As Integer, firstCol As Integer, lastRow As Integer, lastCol As Integer
                If Not GetDataBounds(target, firstRow, firstCol, lastRow, lastCol) Then
                    ReleaseComObject(target)
                    Return New RangeCOM.RangeCOM(Nothing)
                End If

                Dim targetRows As List(Of Integer)

                If TypeOf rowSpec Is String Then
                    ' Keywords are matched case-insensitively after trimming; any other text,
                    ' including a plain number such as "3", goes through the slice parser.
                    Dim s As String = CStr(rowSpec).Trim().ToLower()
                    Select Case s
                        Case "first"
                            targetRows = New List(Of Integer) From {firstRow}
                        Case "last"
                            targetRows = New List(Of Integer) From {lastRow}
                        Case Else
                            targetRows = ParseSliceRows(s, firstRow, lastRow)
                    End Select
                ElseIf TypeOf rowSpec Is Integer OrElse TypeOf rowSpec Is Long OrElse TypeOf rowSpec Is Short Then
                    Dim nth As Integer = CInt(rowSpec)
                    ' The integer is relative to the data area: with firstRow 3, a value of 2
                    ' gives sheet row 4. Zero, negatives and values past the last data row are
                    ' rejected instead of clamped.
                    Dim absRow As Integer = firstRow + nth - 1
                    If absRow < firstRow OrElse absRow > lastRow Then
                        ReleaseComObject(target)
                        Return New RangeCOM.RangeCOM(Nothing)
                    End If
                    targetRows = New List(Of Integer) From {absRow}
                Else
                    ReleaseComObject(target)
                    Return New RangeCOM.RangeCOM(Nothing)
                End If

                ' An empty list arises when every slice token was out of range or unparseable.
                If targetRows.Count = 0 Then
                    ReleaseComObject(target)
                    Return New RangeCOM.RangeCOM(Nothing)
                End If


                ' The merge step receives ascending rows whichever branch built the list, and each
                ' returned segment is read as a start row and an end row.
                targetRows.Sort()
                Dim contiguous As List(Of Integer()) = MergeContiguous(targetRows)

                Dim addressParts As New List(Of String)
                For Each seg As Integer() In contiguous
                    ' Each segment is clamped to the data rows again, and a segment left with
                    ' start past end is dropped rather than producing a reversed address.
                    Dim segStart As Integer = Math.Max(seg(0), firstRow)
                    Dim segEnd As Integer = Math.Min(seg(1), lastRow)
                    If segStart > segEnd Then Continue For
                    addressParts.Add(ColumnIndexToLetter(firstCol) & segStart & ":" & ColumnIndexToLetter(lastCol) & segEnd)
                Next

                If addressParts.Count = 0 Then
                    ReleaseComObject(target)
                    Return New RangeCOM.RangeCOM(Nothing)
                End If

                ' ---- 拼接地址并取回 ----
                Dim address As String = String.Join(",", addressParts.ToArray())
                Dim result As Object = Nothing
                ' The inner Try/Finally releases the sheet even when Range rejects the address;
                ' the outer Catch then swallows that error.
                Try
                    result = target.Range(address)
                Finally
                    ReleaseComObject(target)
                End Try
                Return New RangeCOM.RangeCOM(result)

            Catch ex As Exception
            End Try
            Return New RangeCOM.RangeCOM(Nothing)
        End Function


        ''' <summary>
        ''' Unlike the other lookups, the workbook and sheet default to fixed non-empty names, and
        ''' all work is passed to RngData with the final flag set to True.
        ''' </summary>
        Public Function RngCol(Optional colSpec As Object = Nothing,
                               Optional startRow As Object = 1,
                               Optional includeHeader As Boolean = False,
                               Optional wb As String = "自动化助手",
                               Optional sht As String = "合并导出数据",
                               Optional anchorRange As Object = "excel") As RangeCOM.RangeCOM Implements IExcelHelper.RngCol
            Return RngData(wb, sht, colSpec, startRow, includeHeader, anchorRange, True)
        End Function

        ''' <summary>
        ''' Row and column specs may each be "first", "last", a numeric string or an integer, all
        ''' counted from 1 at the data area's edge; the cell is returned only if it lies inside the
        ''' data bounds.
        ''' </summary>
        Public Function RngCell(ByVal rowSpec As Object,
                                ByVal colSpec As Object,
                                Optional wb As String = "",
                                Optional sht As String = "",
                                Optional anchorRange As Object = "excel") As RangeCOM.RangeCOM Implements IExcelHelper.RngCell

            Try

                ' ---- 解析目标工作表 ----
                Dim target As Object = ResolveTargetSheet(wb, sht, anchorRange)
                If target Is Nothing Then Return New RangeCOM.RangeCOM(Nothing)

                Dim firstRow As Integer, firstCol As Integer, lastRow As Integer, lastCol As Integer
                If Not GetDataBounds(target, firstRow, firstCol, lastRow, lastCol) Then
                    ReleaseComObject(target)
                    Return New RangeCOM.RangeCOM(Nothing)
                End If

                ' ---- 解析行 ----
                Dim absRow As Integer
                If TypeOf rowSpec Is String Then
                    Dim s As String = CStr(rowSpec).Trim().ToLower()
                    If s = "first" Then
                        absRow = firstRow
                    ElseIf s = "last" Then
                        absRow = lastRow
                    Else
                        Dim rowNth As Integer
                        ' A numeric string is treated like an integer spec: with firstRow 3, "1"
                        ' resolves to sheet row 3.
                        If Int32.TryParse(s, rowNth) Then
                            absRow = firstRow + rowNth - 1
                        Else
                            ReleaseComObject(target)
                            Return New RangeCOM.RangeCOM(Nothing)
                        End If
                    End If
                ElseIf TypeOf rowSpec Is Integer OrElse TypeOf rowSpec Is Long OrElse TypeOf rowSpec Is Short Then
                    absRow = firstRow + CInt(rowSpec) - 1
                Else
                    ReleaseComObject(target)
                    Return New RangeCOM.RangeCOM(Nothing)
                End If

                ' ---- 解析列 ----
                Dim absCol As Integer
                If TypeOf colSpec Is String Then
                    Dim s As String = CStr(colSpec).Trim().ToLower()
                    If s = "first" Then
                        absCol = firstCol
                    ElseIf s = "last" Then
                        absCol = lastCol
                    Else
                        ' Non-numeric text is passed to ParseColumnReference untrimmed and its
                        ' result is used as an absolute sheet column, not an offset from firstCol.
                        ' A numeric string then overrides it: with firstCol 2, "3" gives column 4.
                        Dim colStr As String = CStr(colSpec)
                        Dim nth As Integer
                        absCol = ParseColumnReference(colStr)
                        If Int32.TryParse(s, nth) Then
                            absCol = firstCol + nth - 1
                        End If
                    End If
                ElseIf TypeOf colSpec Is Integer OrElse TypeOf colSpec Is Long OrElse TypeOf colSpec Is Short Then
                    absCol = firstCol + CInt(colSpec) - 1
                Else
                    ReleaseComObject(target)
                    Return New RangeCOM.RangeCOM(Nothing)
                End If

                ' ---- 范围校验 ----
                If absRow < firstRow OrElse absRow > lastRow OrElse
               absCol < firstCol OrElse absCol > lastCol Then
                    ReleaseComObject(target)
                    Return New RangeCOM.RangeCOM(Nothing)
                End If

                ' Cells takes absolute sheet coordinates, which is why both specs were converted
                ' from relative positions above.
                Dim result As Object = target.Cells(absRow, absCol)
                ReleaseComObject(target)
                Return New RangeCOM.RangeCOM(result)

            Catch ex As Exception
            End Try
            Return New RangeCOM.RangeCOM(Nothing)
        End Function

        ' ============================================================
        '  行范围解析
        ' ============================================================

        Private Function ParseSliceRows(ByVal spec As String, ByVal firstRow As Integer, ByVal lastRow As Integer) As List(Of Integer)
            ' Builds the sorted, duplicate-free list of absolute sheet rows named by a
            ' comma-separated slice spec; empty or null input yields an empty list.
            Dim result As New List(Of Integer)
            If String.IsNullOrEmpty(spec) Then Return result

            ' Positions inside the spec are 1-based within the data rows; dataRowCount bounds them
            ' and anchors negative tokens.
            Dim dataRowCount As Integer = lastRow - firstRow + 1
            Dim segments As String() = spec.Split(","c)

            For Each seg As String In segments
                seg = seg.Trim()
                If String.IsNullOrEmpty(seg) Then Continue For

                If seg.Contains(":") Then
                    ' Only the first two parts are read, so any third part in "1:3:5" is ignored;
                    ' a missing start means 1 and a missing end means the last data row.
                    Dim parts As String() = seg.Split(":"c)
                    Dim relStart As Integer = 1
                    Dim relEnd As Integer = dataRowCount

                    If parts.Length >= 1 AndAlso parts(0).Trim() <> "" Then
                        relStart = ResolveRowToken(parts(0).Trim(), dataRowCount)
                    End If
                    If parts.Length >= 2 AndAlso parts(1).Trim() <> "" Then
                        Dim endToken As String = parts(1).Trim()
                        Dim resolvedEnd As Integer = ResolveRowToken(endToken, dataRowCount)
                        ' A negative end excludes the row it names, while a positive end includes
                        ' it: with 10 data rows, ":-1" ends at relative row 9, but ":10" ends at
                        ' 10.
                        If endToken.StartsWith("-") Then
                            relEnd = resolvedEnd - 1
                        Else
                            relEnd = resolvedEnd
                        End If
                    End If

                    ' Clamping keeps slices in range instead of rejecting them; an unparseable
                    ' start resolves to 0 and is raised to 1, while an unparseable end gives 0 and
                    ' the segment is skipped.
                    relStart = Math.Max(1, relStart)
                    relEnd = Math.Min(dataRowCount, relEnd)
                    If relEnd < relStart Then Continue For

                    For r As Integer = relStart To relEnd
                        Dim absRow As Integer = firstRow + r - 1
                        ' The bounds check is repeated after converting to absolute rows, and
                        ' Contains drops rows already added by an overlapping segment.
                        If absRow >= firstRow AndAlso absRow <= lastRow AndAlso Not result.Contains(absRow) Then
                            result.Add(absRow)
                        End If
                    Next
                Else
                    ' A single token is not clamped: with firstRow 3 and 10 data rows, "-2"
                    ' resolves to 9 and sheet row 11, while 0, an unparseable token or anything
                    ' past 10 is dropped.
                    Dim resolved As Integer = ResolveRowToken(seg, dataRowCount)
                    Dim absRow As Integer = firstRow + resolved - 1
                    If absRow >= firstRow AndAlso absRow <= lastRow AndAlso Not result.Contains(absRow) Then
                        result.Add(absRow)
                    End If
                End If
            Next

            result.Sort()
            Return result
        End Function

        ''' <summary>
        ''' Converts one slice token to a relative row; non-integers give 0, which callers treat as
        ''' out of range.
        ''' </summary>
        Private Function ResolveRowToken(ByVal s As String, ByVal maxRel As Integer) As Integer
            Dim val As Integer
            If Not Int32.TryParse(s, val) Then Return 0
            ' A negative value counts back from the end: with maxRel 10, -1 gives 10 and -3 gives
            ' 8. A value below -maxRel still ends up at 0 or less.
            If val < 0 Then val = maxRel + val + 1
            Return val
        End Function

        ' ============================================================
        '  窗体 / 控件
        ' ============================================================

        Public Function GetUserForm(ByVal formName As String, Optional ByVal vbaFunc As String = "GetUserForm", Optional ByVal wb As String = "", Optional ByVal anchorRange As Object = "excel") As Object Implements IExcelHelper.GetUserForm
            ' Runs a workbook macro that is expected to return the named user form; errors from
            ' RunVBA are swallowed and Nothing is returned.
            Try
                Dim fullFunc As String = vbaFunc
                ' When a workbook is named, the macro name is qualified in Excel's 'Book'!Macro
                ' form so the macro is run in that workbook.
                If Not String.IsNullOrEmpty(wb) Then fullFunc = "'" & wb & "'!" & vbaFunc
                Return RunVBA(fullFunc, formName, anchorRange)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        Public Function GetUserControl(ByVal formName As String, ByVal controlName As String, Optional ByVal vbaFunc As String = "GetUserControl", Optional ByVal wb As String = "", Optional ByVal anchorRange As Object = "excel") As Object Implements IExcelHelper.GetUserControl
            Try
                Dim fullFunc As String = vbaFunc
                If Not String.IsNullOrEmpty(wb) Then fullFunc = "'" & wb & "'!" & vbaFunc
                ' The form and control names are passed as a two-element argument array, in that
                ' order, for the macro to look up the control.
                Return RunVBA(fullFunc, New Object() {formName, controlName}, anchorRange)
            Catch ex As Exception
            End Try
            Return Nothing
        End Function


    End Class

End Namespace
