' Holds the private search helpers for the Find operations on a worksheet range wrapper, reached
' through late-bound COM calls. CollectMatchPositions, FindFirstCell and FindLastCell each share
' the same setup: resolve the requested columns and rows to 1-based offsets inside the range, read
' the whole range's values once through GetMergedValue, then test cells from that in-memory array
' rather than calling COM per cell. Matches are stored as absolute sheet {row, column} pairs.
' BuildDictResult and BuildRangeListResult turn those pairs into list results, and
' CreateCellFromAbsolute wraps one absolute coordinate as a new single-cell range.
Imports System.Runtime.InteropServices

Namespace RangeCOM
    Partial Public Class RangeCOM
        Implements IRangeCOM

#Region "Find - COM 内部实现"

        ''' <summary>
        ''' 判断 Range 是否为单元格（COM 兜底）
        ''' </summary>
        Private Function IsSingleCell(rangeObj As Object) As Boolean

            ' The cheapest test comes first: if Count can be read and is not Nothing, it decides
            ' the answer. If it throws or yields Nothing, the Rows/Columns check below is tried.
            Try
                Dim countObj As Object = CallByName(rangeObj, "Count", CallType.Get)
                If countObj IsNot Nothing Then Return Convert.ToInt32(countObj) <= 1
            Catch
            End Try

            ' Both Rows.Count and Columns.Count must equal 1. For a 1x3 range this gives False.
            Try
                Dim rowsCount As Object = CallByName(rangeObj, "Rows", CallType.Get)
                Dim columnsCount As Object = CallByName(rangeObj, "Columns", CallType.Get)
                If rowsCount IsNot Nothing AndAlso columnsCount IsNot Nothing Then
                    Dim rc = Convert.ToInt32(CallByName(rowsCount, "Count", CallType.Get))
                    Dim cc = Convert.ToInt32(CallByName(columnsCount, "Count", CallType.Get))
                    Return (rc = 1 AndAlso cc = 1)
                End If
            Catch

            End Try

            ' Reached only when neither COM probe produced an answer, so an unreadable object
            ' counts as a single cell.
            Return True
        End Function

        ''' <summary>
        ''' 扫描所有单元格，收集匹配位置（内部方法，高性能快速模式）
        ''' </summary>
        Private Sub CollectMatchPositions(rc As RangeCOM, what As String, searchCols As Object, searchRows As Object, matchMode As String,
                                                      ignoreCase As Boolean, absoluteCoords As Boolean, maxCount As Integer, ByRef matchPositions As List(Of Integer()))
            ' Returns with matchPositions untouched if the range has no rows or no columns. The
            ' list is appended to and never cleared, so any entries already in it are kept.
            Dim totalRows As Integer = rc.GetRowCount()
            Dim totalCols As Integer = rc.GetColumnCount()
            If totalRows = 0 OrElse totalCols = 0 Then Return

            ' 解析 searchCols（Nothing = 全列）
            Dim columns As New List(Of Integer)()
            ' The columns are relative to the range (1 = its first column). Explicit specs are
            ' filtered to 1..totalCols and de-duplicated, and they keep the order the resolver
            ' gave. That order becomes the scan order.
            If searchCols Is Nothing Then
                For c As Integer = 1 To totalCols
                    columns.Add(c)
                Next
            Else
                Dim headerCache As Dictionary(Of String, Integer) = Nothing
                ' The header cache is loaded only when the spec needs a header-name lookup. This
                ' avoids reading the header row for purely numeric column specs.
                If NeedsHeaderLookup(searchCols) Then headerCache = rc.LoadHeaderCache()
                Dim resolvedCols As List(Of Integer) = ResolveColumnsCore(searchCols, totalCols, headerCache)
                For Each c As Integer In resolvedCols
                    If c >= 1 AndAlso c <= totalCols AndAlso Not columns.Contains(c) Then
                        columns.Add(c)
                    End If
                Next
            End If
            ' If every resolved column fell outside the range or was a duplicate, nothing is
            ' scanned.
            If columns.Count = 0 Then Return

            ' 解析 searchRows（Nothing = 全部行）
            Dim rows As New List(Of Integer)()
            If searchRows Is Nothing Then
                For r As Integer = 1 To totalRows
                    rows.Add(r)
                Next
            Else
                ' Row specs get the same range filter and first-occurrence de-duplication as
                ' columns. Entries are added with a linear Contains, so order is preserved rather
                ' than sorted.
                Dim resolvedRows As List(Of Integer) = ParseRowSpec(searchRows, totalRows)
                For Each r As Integer In resolvedRows
                    If r >= 1 AndAlso r <= totalRows AndAlso Not rows.Contains(r) Then
                        rows.Add(r)
                    End If
                Next
            End If
            If rows.Count = 0 Then Return

            ' All values are fetched in one COM read. A Nothing result means there is nothing to
            ' scan.
            Dim vals As Object = rc.GetMergedValue(False)
            If vals Is Nothing Then Return

            Dim firstRow As Integer = rc.GetRangeFirstRow()
            Dim firstCol As Integer = rc.GetRangeFirstColumn()
            Dim arr2D As Array = TryCast(vals, Array)

            ' A non-array value is treated as a one-cell range. It is reported at the range's
            ' top-left corner once the row and column lists are non-empty, without checking which
            ' offsets they contain.
            If arr2D Is Nothing Then
                If IsCellMatch(vals, what, matchMode, ignoreCase) Then
                    matchPositions.Add(New Integer() {firstRow, firstCol})
                End If
                Return
            End If

            ' The array's lower bounds are read instead of assumed. A relative offset maps to
            ' index lb + rel - 1, so with lower bound 1, relRow 2 reads index 2.
            Dim lb0 As Integer = arr2D.GetLowerBound(0)
            Dim lb1 As Integer = arr2D.GetLowerBound(1)

            ' The operator is normalized once, outside the loops. Only the fast path uses it; the
            ' slow path receives the raw matchMode.
            Dim normalizedOp As String = DataFrameCOM.DataFrameCOM.NormalizeOp(matchMode)

            ' 预判是否有 What 关键词约束
            Dim hasWhatConstraint As Boolean = Not String.IsNullOrEmpty(what)

            ' 只遍历搜索范围内的单元格
            For Each relRow As Integer In rows
                For Each relCol As Integer In columns
                    Dim cellVal As Object = arr2D.GetValue(lb0 + relRow - 1, lb1 + relCol - 1)
                    Dim matched As Boolean
                    ' 有 What 关键词时使用快速匹配
                    If hasWhatConstraint Then
                        ' A non-empty what goes through IsCellMatchFast with the pre-normalized
                        ' operator. A null or empty what falls back to IsCellMatch.
                        matched = IsCellMatchFast(cellVal, what, normalizedOp, ignoreCase)
                    Else
                        matched = IsCellMatch(cellVal, what, matchMode, ignoreCase)
                    End If
                    If matched Then
                        ' This stores absolute coordinates. For a range starting at C5 (row 5,
                        ' column 3), relRow 2 and relCol 4 give {6, 6}.
                        matchPositions.Add({firstRow + relRow - 1, firstCol + relCol - 1})
                        ' 已收集够 maxCount 个匹配则立即退出，不再扫描后续
                        If maxCount > 0 AndAlso matchPositions.Count >= maxCount Then Return
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' 按行顺序返回第一个（最小行，同行最小列）匹配的单元格
        ''' </summary>
        Private Function FindFirstCell(rc As RangeCOM, what As String, searchCols As Object, searchRows As Object, matchMode As String,
                                               ignoreCase As Boolean, absoluteCoords As Boolean) As RangeCOM
            ' Uses the same setup as CollectMatchPositions, but stops at the first hit. "First"
            ' means first in the resolved row order, then column order. That is ascending only
            ' when the specs resolve in ascending order, and always so when they are Nothing.
            Dim totalRows As Integer = rc.GetRowCount()
            Dim totalCols As Integer = rc.GetColumnCount()
            If totalRows = 0 OrElse totalCols = 0 Then Return Nothing

            ' 解析 searchCols（Nothing = 全列）
            Dim columns As New List(Of Integer)()
            If searchCols Is Nothing Then
                For c As Integer = 1 To totalCols
                    columns.Add(c)
                Next
            Else
                Dim headerCache As Dictionary(Of String, Integer) = Nothing
                If NeedsHeaderLookup(searchCols) Then headerCache = rc.LoadHeaderCache()
                Dim resolvedCols As List(Of Integer) = ResolveColumnsCore(searchCols, totalCols, headerCache)
                For Each c As Integer In resolvedCols
                    If c >= 1 AndAlso c <= totalCols AndAlso Not columns.Contains(c) Then
                        columns.Add(c)
                    End If
                Next
            End If
            If columns.Count = 0 Then Return Nothing

            ' 解析 searchRows（Nothing = 全部行）
            Dim rows As New List(Of Integer)()
            If searchRows Is Nothing Then
                For r As Integer = 1 To totalRows
                    rows.Add(r)
                Next
            Else
                Dim resolvedRows As List(Of Integer) = ParseRowSpec(searchRows, totalRows)
                For Each r As Integer In resolvedRows
                    If r >= 1 AndAlso r <= totalRows AndAlso Not rows.Contains(r) Then
                        rows.Add(r)
                    End If
                Next
            End If
            If rows.Count = 0 Then Return Nothing

            ' Every early exit and the no-match case return Nothing. A match can still yield a
            ' wrapper around Nothing if building the cell fails.
            Dim vals As Object = rc.GetMergedValue(False)
            If vals Is Nothing Then Return Nothing

            Dim firstRow As Integer = rc.GetRangeFirstRow()
            Dim firstCol As Integer = rc.GetRangeFirstColumn()
            Dim arr2D As Array = TryCast(vals, Array)

            If arr2D Is Nothing Then
                If IsCellMatch(vals, what, matchMode, ignoreCase) Then
                    ' The one-cell case returns the range's top-left cell when it matches.
                    Return CreateCellFromAbsolute(firstRow, firstCol)
                Else
                    Return Nothing
                End If
            End If

            Dim lb0 As Integer = arr2D.GetLowerBound(0)
            Dim lb1 As Integer = arr2D.GetLowerBound(1)

            Dim normalizedOp As String = DataFrameCOM.DataFrameCOM.NormalizeOp(matchMode)
            Dim hasWhatConstraint As Boolean = Not String.IsNullOrEmpty(what)

            For Each relRow As Integer In rows
                For Each relCol As Integer In columns
                    Dim cellVal As Object = arr2D.GetValue(lb0 + relRow - 1, lb1 + relCol - 1)
                    Dim matched As Boolean
                    If hasWhatConstraint Then
                        matched = IsCellMatchFast(cellVal, what, normalizedOp, ignoreCase)
                    Else
                        matched = IsCellMatch(cellVal, what, matchMode, ignoreCase)
                    End If
                    If matched Then
                        ' The first match ends both loops at once. No later cell is read.
                        Return CreateCellFromAbsolute(firstRow + relRow - 1, firstCol + relCol - 1)
                    End If
                Next
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' 按行倒序返回最后一个（最大行，同行最大列）匹配的单元格
        ''' </summary>
        Private Function FindLastCell(rc As RangeCOM, what As String, searchCols As Object, searchRows As Object, matchMode As String,
                                               ignoreCase As Boolean, absoluteCoords As Boolean) As RangeCOM
            ' Mirrors FindFirstCell but walks the resolved lists backwards. "Last" therefore means
            ' last in resolved row order, then last column within that row.
            Dim totalRows As Integer = rc.GetRowCount()
            Dim totalCols As Integer = rc.GetColumnCount()
            If totalRows = 0 OrElse totalCols = 0 Then Return Nothing

            ' 解析 searchCols（Nothing = 全列）
            Dim columns As New List(Of Integer)()
            If searchCols Is Nothing Then
                For c As Integer = 1 To totalCols
                    columns.Add(c)
                Next
            Else
                Dim headerCache As Dictionary(Of String, Integer) = Nothing
                If NeedsHeaderLookup(searchCols) Then headerCache = rc.LoadHeaderCache()
                Dim resolvedCols As List(Of Integer) = ResolveColumnsCore(searchCols, totalCols, headerCache)
                For Each c As Integer In resolvedCols
                    If c >= 1 AndAlso c <= totalCols AndAlso Not columns.Contains(c) Then
                        columns.Add(c)
                    End If
                Next
            End If
            If columns.Count = 0 Then Return Nothing

            ' 解析 searchRows（Nothing = 全部行）
            Dim rows As New List(Of Integer)()
            If searchRows Is Nothing Then
                For r As Integer = 1 To totalRows
                    rows.Add(r)
                Next
            Else
                Dim resolvedRows As List(Of Integer) = ParseRowSpec(searchRows, totalRows)
                For Each r As Integer In resolvedRows
                    If r >= 1 AndAlso r <= totalRows AndAlso Not rows.Contains(r) Then
                        rows.Add(r)
                    End If
                Next
            End If
            If rows.Count = 0 Then Return Nothing

            Dim vals As Object = rc.GetMergedValue(False)
            If vals Is Nothing Then Return Nothing

            Dim firstRow As Integer = rc.GetRangeFirstRow()
            Dim firstCol As Integer = rc.GetRangeFirstColumn()
            Dim arr2D As Array = TryCast(vals, Array)

            If arr2D Is Nothing Then
                If IsCellMatch(vals, what, matchMode, ignoreCase) Then
                    Return CreateCellFromAbsolute(firstRow, firstCol)
                Else
                    Return Nothing
                End If
            End If

            Dim lb0 As Integer = arr2D.GetLowerBound(0)
            Dim lb1 As Integer = arr2D.GetLowerBound(1)

            ' 倒序遍历：行从后往前，列也从后往前
            Dim reversedRows As New List(Of Integer)(rows)
            reversedRows.Reverse()
            Dim reversedCols As New List(Of Integer)(columns)
            reversedCols.Reverse()

            Dim normalizedOp As String = DataFrameCOM.DataFrameCOM.NormalizeOp(matchMode)
            Dim hasWhatConstraint As Boolean = Not String.IsNullOrEmpty(what)

            For Each relRow As Integer In reversedRows
                For Each relCol As Integer In reversedCols
                    Dim cellVal As Object = arr2D.GetValue(lb0 + relRow - 1, lb1 + relCol - 1)
                    Dim matched As Boolean
                    If hasWhatConstraint Then
                        matched = IsCellMatchFast(cellVal, what, normalizedOp, ignoreCase)
                    Else
                        matched = IsCellMatch(cellVal, what, matchMode, ignoreCase)
                    End If
                    If matched Then
                        ' The first hit in reverse order is the last one in forward order. For
                        ' example, with matches at offsets (2,1) and (4,3), (4,3) is returned.
                        Return CreateCellFromAbsolute(firstRow + relRow - 1, firstCol + relCol - 1)
                    End If
                Next
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' 创建新的单元格 Range 对象（内部使用，返回 RangeCOM）
        ''' </summary>
        Private Function CreateCellFromAbsolute(absRow As Integer, absCol As Integer) As RangeCOM
            ' The cell is built from this instance's _range parent, not from the rc argument. The
            ' absolute coordinates are only meaningful on that sheet.
            Try
                Dim parentWs As Object = Nothing
                Try
                    parentWs = _range.Parent
                Catch
                    ' A failed Parent lookup returns an empty wrapper rather than Nothing. Callers
                    ' see a non-Nothing object even here.
                    Return New RangeCOM(Nothing)
                End Try

                If parentWs Is Nothing Then Return New RangeCOM(Nothing)

                ' The parent is released right after the cell is taken from it. Ownership of
                ' cellRange passes to the new RangeCOM.
                Dim cellRange As Object = parentWs.Cells(absRow, absCol)
                ReleaseComObjectInternal(parentWs)

                Return New RangeCOM(cellRange)
            Catch ex As Exception
                Console.WriteLine("[RangeCOM.CreateCellFromAbsolute] 异常: " & ex.Message)
                Return New RangeCOM(Nothing)
            End Try
        End Function

        ''' <summary>
        ''' 从坐标列表构建 Dictionary 结果（内部方法，返回 object）
        ''' </summary>
        Private Function BuildDictResult(matchPositions As List(Of Integer()), baseRange As Object, absoluteCoords As Boolean) As Object
            ' The results are built as a list of dictionaries, one per match, each with the keys
            ' Row, Column, Value and Address, in matchPositions order.
            Dim resultList As New ListCOM.ListCOM()

            ' The base stays 1 when absoluteCoords is set, or when Row/Column cannot be read. In
            ' either case the positions are reported unchanged.
            Dim baseRow As Integer = 1
            Dim baseCol As Integer = 1
            If Not absoluteCoords Then
                Try
                    baseRow = baseRange.Row
                    baseCol = baseRange.Column
                Catch
                End Try
            End If

            Dim refWorksheet As Object = Nothing
            Try
                refWorksheet = baseRange.Worksheet
            Catch
            End Try

            For Each pos As Integer() In matchPositions
                Dim item As New DictionaryCOM.DictionaryCOM()
                ' In relative mode, a match at {7, 4} with the base at row 5, column 3 becomes Row
                ' 3, Column 2.
                Dim rowNum As Integer = If(absoluteCoords, pos(0), pos(0) - baseRow + 1)
                Dim colNum As Integer = If(absoluteCoords, pos(1), pos(1) - baseCol + 1)
                item.Add("Row", rowNum, False)
                item.Add("Column", colNum, False)
                ' 取 Value
                Dim cellVal As Object = ""
                Try
                    ' Value is read again from the worksheet per cell, not from the scan array. If
                    ' the worksheet lookup failed, this throws and Value stays "".
                    Dim rng As Object = refWorksheet.Cells(pos(0), pos(1))
                    cellVal = rng.Value
                    ' Each cell's COM object is released once its Value is copied out.
                    ReleaseComObjectInternal(rng)
                Catch
                End Try
                ' Nothing and DBNull are both stored as an empty string.
                item.Add("Value", If(cellVal IsNot Nothing AndAlso Not IsDBNull(cellVal), cellVal, ""), False)
                ' Address always uses absolute coordinates, even in relative mode. For {7, 4} it
                ' is the column letter from ColumnIndexToLetter for 4, followed by "7".
                item.Add("Address", ColumnIndexToLetter(pos(1)) & pos(0).ToString(), False)
                resultList.Add(item)
            Next

            ' Released after the loop because every iteration reuses the same worksheet reference.
            ReleaseComObjectInternal(refWorksheet)

            ' 返回 ListCOM 对象
            Return resultList
        End Function

        ''' <summary>
        ''' Wraps each matched position as a RangeCOM, in matchPositions order. If the worksheet
        ''' cannot be obtained, an empty list is returned.
        ''' </summary>
        Private Function BuildRangeListResult(matchPositions As List(Of Integer()), baseRange As Object) As Object
            Dim resultList As New ListCOM.ListCOM()

            Dim refWorksheet As Object = Nothing
            Try
                refWorksheet = baseRange.Worksheet
            Catch
                Return resultList
            End Try

            For Each pos As Integer() In matchPositions
                ' A cell that fails to resolve is skipped silently, so the list can be shorter
                ' than matchPositions. The cell objects that succeed are owned by their wrappers
                ' and are not released here.
                Try
                    Dim cellRange As Object = refWorksheet.Cells(pos(0), pos(1))
                    resultList.Add(New RangeCOM(cellRange))
                Catch
                End Try
            Next

            ' Only the shared worksheet reference is released, and any failure while releasing it
            ' is ignored.
            Try
                ReleaseComObjectInternal(refWorksheet)
            Catch
            End Try

            Return resultList
        End Function

#End Region

    End Class
End Namespace
