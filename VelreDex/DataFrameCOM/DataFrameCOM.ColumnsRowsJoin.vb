' Provides column slicing, renaming, insertion and removal, row insertion and appending, index
' joins and row filtering for a frame. The frame is stored as a row-by-column object grid (_data),
' with a parallel column-name list (_columns) and a row-label list (_index). Each method fills a
' freshly allocated grid and returns a new DataFrameCOM, and this instance's grid, names and
' labels are left unchanged. DropColumn and DropColumnAt hand back this same instance when the
' column is not there. Column expressions flow from ColSlice through ParseColExpr and
' ResolveColToken (with LetterToColIndex for letters) into SubSetByColumns, and Filter reuses
' ResolveColToken. Append, AppendRows and AppendArray extend the origin-position list
' _originIndex, while the other builders pass Nothing for it.
Imports System.Text.RegularExpressions
Imports VelreDex.ListCOM

Namespace DataFrameCOM
    Partial Public Class DataFrameCOM
        Implements IDataFrameCOM

#Region "列切片方法"
        ''' <summary>
        ''' 按列表达式切片，支持单列、多列、区间（如 "A:C"、"B"、"1:3"）
        ''' </summary>
        ''' <param name="columnsExpr">列表达式，支持列号、列字母或列名</param>
        ''' <returns>切片后的新DataFrameCOM</returns>
        Public Function ColSlice(columnsExpr As String) As IDataFrameCOM Implements IDataFrameCOM.ColSlice
            ' A null or empty expression, or a frame without columns, gives a new empty frame
            ' rather than an error.
            If String.IsNullOrEmpty(columnsExpr) Then Return New DataFrameCOM()
            If Me.ColumnCount = 0 Then Return New DataFrameCOM()

            Dim indices As List(Of Integer) = ParseColExpr(columnsExpr)
            ' ParseColExpr silently drops tokens it cannot resolve, so an expression made only of
            ' unknown names arrives here with no indices.
            If indices.Count = 0 Then Return New DataFrameCOM()

            ' 列号去重但保留首次出现顺序
            Dim seen As New HashSet(Of Integer)()
            ' Ranges can overlap: "A:C,B" parses to 0,1,2,1, and the HashSet keeps first
            ' occurrences, giving 0,1,2, so no column is copied twice.
            Dim uniqueIndices As New List(Of Integer)()
            For Each idx In indices
                If seen.Add(idx) Then uniqueIndices.Add(idx)
            Next

            Return SubSetByColumns(uniqueIndices)
        End Function

        ''' <summary>
        ''' Splits on commas, then treats each token as either a colon range or a single column.
        ''' Invalid pieces are skipped instead of throwing, and the list keeps expression order and
        ''' may contain repeats.
        ''' </summary>
        Private Function ParseColExpr(expr As String) As List(Of Integer)
            Dim result As New List(Of Integer)()
            Dim tokens = expr.Split(","c)

            For Each rawToken In tokens
                Dim token = rawToken.Trim()
                If String.IsNullOrEmpty(token) Then Continue For

                If token.Contains(":") Then
                    ' 区间 "A:C" 或 "1:3"
                    Dim parts = token.Split(":"c)
                    Dim startText = parts(0).Trim()
                    ' A missing right side such as "B:" gives empty end text, which resolves to
                    ' the last column; with five columns "B:" expands to 1,2,3,4. Text after a
                    ' second colon is ignored.
                    Dim endText = If(parts.Length > 1, parts(1).Trim(), "")

                    ' The defaults 0 and ColumnCount - 1 make open ends mean the first and last
                    ' column, so ":C" covers 0..2.
                    Dim startIdx = ResolveColToken(startText, 0)
                    Dim endIdx = ResolveColToken(endText, Me.ColumnCount - 1)

                    If startIdx < 0 OrElse endIdx < 0 Then Continue For
                    ' A reversed range such as "C:A" is dropped, not swapped; ColRange swaps its
                    ' ends instead.
                    If startIdx > endIdx Then Continue For

                    For i = startIdx To endIdx
                        result.Add(i)
                    Next
                Else
                    ' 单列或列名
                    Dim idx = ResolveColToken(token, -1)
                    If idx >= 0 Then result.Add(idx)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' The order matters. Anything Integer.TryParse accepts is a 0-based position, and anything
        ''' made only of letters is a spreadsheet-style letter. Only the rest is looked up by name,
        ''' so names like "2024" or "ID" are never matched by name here. Returns -1 when nothing
        ''' fits.
        ''' </summary>
        Private Function ResolveColToken(token As String, defaultValue As Integer) As Integer
            If String.IsNullOrEmpty(token) Then Return defaultValue

            Dim num As Integer
            If Integer.TryParse(token, num) Then
                ' Negative numbers count from the end: with 5 columns, "-1" becomes 4 and "-5"
                ' becomes 0, while "-6" becomes -1 and is rejected below.
                If num < 0 Then num = Me.ColumnCount + num
                If num >= 0 AndAlso num < Me.ColumnCount Then
                    Return num
                End If
                Return -1
            End If

            If Regex.IsMatch(token, "^[A-Za-z]+$") Then
                Dim letterIdx = LetterToColIndex(token.ToUpper())
                If letterIdx >= 0 AndAlso letterIdx < Me.ColumnCount Then Return letterIdx
                Return -1
            End If

            Return GetColumnIndex(token)
        End Function

        ''' <summary>
        ''' Works as bijective base 26: "AB" runs 0*26+1 = 1, then 1*26+2 = 28, and subtracting 1
        ''' gives 0-based 27. "A" gives 0 and "Z" gives 25. Expects upper-case letters, which the
        ''' caller supplies via ToUpper.
        ''' </summary>
        Private Function LetterToColIndex(letter As String) As Integer
            Dim n As Integer = 0
            For i = 0 To letter.Length - 1
                n = n * 26 + (AscW(letter(i)) - AscW("A"c) + 1)
            Next
            Return n - 1
        End Function
        ''' <summary>
        ''' Accepts only names resolved by GetColumnIndex, not numbers or letters as ColSlice does,
        ''' and throws when either end is missing. It then builds the inclusive name list handed to
        ''' Cols.
        ''' </summary>
        Public Function ColRange(startColumn As String, endColumn As String) As DataFrameCOM Implements IDataFrameCOM.ColRange
            Dim startIndex As Integer = Me.GetColumnIndex(startColumn)
            Dim endIndex As Integer = Me.GetColumnIndex(endColumn)

            If startIndex < 0 Then
                Throw New ArgumentException($"起始列不存在: {startColumn}")
            End If
            If endIndex < 0 Then
                Throw New ArgumentException($"结束列不存在: {endColumn}")
            End If

            ' Ends given in reverse are swapped, so ColRange("D","B") selects the same columns as
            ' ColRange("B","D").
            If startIndex > endIndex Then
                Dim temp = startIndex
                startIndex = endIndex
                endIndex = temp
            End If

            Dim columns As New ListCOM.ListCOM()
            For colIdx As Integer = startIndex To endIndex
                columns.Add(Me._columns(colIdx))
            Next

            Return Me.Cols(columns)
        End Function

        Public Function DropColumnAt(colIndex As Integer) As IDataFrameCOM Implements IDataFrameCOM.DropColumnAt
            If Me.ColumnCount = 0 Then Return New DataFrameCOM()
            ' An out-of-range position returns this same instance, not a copy, so the result can
            ' be the very object it was called on.
            If colIndex < 0 OrElse colIndex >= Me.ColumnCount Then
                Return Me
            End If

            Dim newColCount As Integer = Me.ColumnCount - 1
            ' Dropping the only column leaves nothing to hold, so a new empty frame is returned
            ' instead of a zero-width grid.
            If newColCount <= 0 Then Return New DataFrameCOM()

            Dim newData(Me.RowCount - 1, newColCount - 1) As Object
            Dim newColumns As New ListCOM.ListCOM()

            Dim newColIdx As Integer = 0
            ' i walks source columns while newColIdx walks destination columns, so every column
            ' after the skipped one shifts left by one. For example, dropping 1 of 0..3 copies
            ' 0→0, 2→1, 3→2.
            For i As Integer = 0 To Me.ColumnCount - 1
                If i = colIndex Then Continue For
                newColumns.Add(Me._columns(i))
                For r As Integer = 0 To Me.RowCount - 1
                    newData(r, newColIdx) = Me._data(r, i)
                Next
                newColIdx += 1
            Next

            ' Row labels are cloned so the new frame's index is a separate list, and the origin
            ' argument is passed as Nothing.
            Return New DataFrameCOM(newData, newColumns, Me._index.Clone(), Nothing)
        End Function


        ''' <summary>
        ''' 按列索引提取列子集
        ''' </summary>
        Private Function SubSetByColumns(colIndices As List(Of Integer)) As IDataFrameCOM
            ' Entries must already be valid positions, which ColSlice guarantees. Output column
            ' order follows colIndices, so "C,A" reorders the columns.
            If colIndices.Count = 0 Then Return New DataFrameCOM()

            Dim newData(Me.RowCount - 1, colIndices.Count - 1) As Object
            Dim newColumns As New ListCOM.ListCOM()
            Dim newIndex = Me._index.Clone()

            For colOrder As Integer = 0 To colIndices.Count - 1
                Dim colIdx As Integer = colIndices(colOrder)
                newColumns.Add(Me._columns(colIdx))
                For r As Integer = 0 To Me.RowCount - 1
                    newData(r, colOrder) = Me._data(r, colIdx)
                Next
            Next

            Return New DataFrameCOM(newData, newColumns, newIndex, Nothing)
        End Function

        ''' <summary>
        ''' 检查是否存在指定列名
        ''' </summary>
        ''' <param name="columnName">列名</param>
        Public Function HasColumn(columnName As String) As Boolean Implements IDataFrameCOM.HasColumn
            Return Me.GetColumnIndex(columnName) >= 0
        End Function


        ''' <summary>
        ''' 重命名列
        ''' </summary>
        ''' <param name="oldName">旧列名</param>
        ''' <param name="newName">新列名</param>
        Public Function RenameColumn(oldName As String, newName As String) As DataFrameCOM Implements IDataFrameCOM.RenameColumn
            Dim colIdx As Integer = Me.GetColumnIndex(oldName)
            If colIdx < 0 Then
                Throw New ArgumentException($"列不存在: {oldName}")
            End If

            ' Renaming a column to its own name is allowed; only a clash with a different existing
            ' column throws.
            If oldName <> newName AndAlso Me.GetColumnIndex(newName) >= 0 Then
                Throw New ArgumentException($"新列名已存在: {newName}")
            End If

            ' The name list is cloned before SetValue so the rename shows only in the returned
            ' frame.
            Dim newColumns As ListCOM.ListCOM = Me._columns.Clone()
            newColumns.SetValue(colIdx, newName)

            ' Array.Clone gives a new grid of the same shape holding the same cell references.
            Return New DataFrameCOM(CType(Me._data.Clone(), Object(,)), newColumns, Me._index.Clone(), Nothing)
        End Function


        ''' <summary>
        ''' 设置列名列表
        ''' </summary>
        ''' <param name="columns">新的列名列表（ListCOM或数组）</param>
        Public Function SetColumns(columns As Object) As DataFrameCOM Implements IDataFrameCOM.SetColumns
            ' A frame without columns ignores the supplied names and returns an empty frame, so no
            ' count check happens in that case.
            If Me.ColumnCount = 0 Then Return New DataFrameCOM()

            Dim colList As ListCOM.ListCOM = ConvertToListCOM(columns)

            ' The number of names must equal the column count exactly.
            If colList.Count <> Me.ColumnCount Then
                Throw New ArgumentException($"列名数量({colList.Count})与数据列数({Me.ColumnCount})不匹配")
            End If

            Dim newColumns As New ListCOM.ListCOM()
            For i As Integer = 0 To colList.Count - 1
                Dim value As Object = colList(i)
                ' Nothing entries get a positional placeholder (a missing third name becomes
                ' "Col2"). Other values are stored as their ToString text.
                newColumns.Add(If(value Is Nothing, "Col" & CStr(i), value.ToString()))
            Next

            Return New DataFrameCOM(CType(Me._data.Clone(), Object(,)), newColumns, Me._index.Clone(), Nothing)
        End Function


        ''' <summary>
        ''' 删除指定列
        ''' </summary>
        ''' <param name="columnName">列名</param>
        Public Function DropColumn(columnName As String) As DataFrameCOM Implements IDataFrameCOM.DropColumn
            ' Uses the same copy loop as DropColumnAt but locates the column by name. An unknown
            ' name returns this instance rather than throwing.
            Dim colIdx As Integer = Me.GetColumnIndex(columnName)
            If colIdx < 0 Then Return Me

            Dim newColCount As Integer = Me.ColumnCount - 1
            If newColCount <= 0 Then Return New DataFrameCOM()

            Dim newData(Me.RowCount - 1, newColCount - 1) As Object
            Dim newColumns As New ListCOM.ListCOM()

            Dim newColIdx As Integer = 0
            For i As Integer = 0 To Me.ColumnCount - 1
                If i = colIdx Then Continue For
                newColumns.Add(Me._columns(i))
                For r As Integer = 0 To Me.RowCount - 1
                    newData(r, newColIdx) = Me._data(r, i)
                Next
                newColIdx += 1
            Next

            Return New DataFrameCOM(newData, newColumns, Me._index.Clone(), Nothing)
        End Function

        ''' <summary>
        ''' 在指定列旁边插入新列
        ''' </summary>
        ''' <param name="newColumnName">新列名</param>
        ''' <param name="values">列数据</param>
        ''' <param name="anchorColumn">参照列名</param>
        ''' <param name="insertBefore">是否插入到参照列前面</param>
        Public Function InsertColumn(newColumnName As String, values As Object, anchorColumn As String, Optional insertBefore As Boolean = False) As DataFrameCOM Implements IDataFrameCOM.InsertColumn
            ' Checked first, so a duplicate name is reported even when the anchor is also missing.
            If Me.HasColumn(newColumnName) Then
                Throw New ArgumentException($"列名已存在: {newColumnName}")
            End If

            Dim anchorIdx As Integer = Me.GetColumnIndex(anchorColumn)
            If anchorIdx < 0 Then
                Throw New ArgumentException($"参照列不存在: {anchorColumn}")
            End If

            ' Inserting before takes the anchor's own position and pushes the anchor right;
            ' inserting after goes one past it. With the anchor at 2, this gives 2 or 3.
            Dim insertIdx As Integer = If(insertBefore, anchorIdx, anchorIdx + 1)

            Dim newColCount As Integer = Me.ColumnCount + 1
            Dim newData(Me.RowCount - 1, newColCount - 1) As Object
            Dim newColumns As New ListCOM.ListCOM()

            Dim colList As ListCOM.ListCOM = ConvertToListCOM(values)

            Dim srcColIdx As Integer = 0
            ' srcColIdx does not advance on the inserted position, so each source column after it
            ' lands one place further right.
            For i As Integer = 0 To newColCount - 1
                If i = insertIdx Then
                    newColumns.Add(newColumnName)
                    For r As Integer = 0 To Me.RowCount - 1
                        ' Short value lists are padded by repeating their last element: 4 rows
                        ' with {10,20} give 10,20,20,20. An empty list fills Nothing, and values
                        ' beyond the row count are ignored.
                        If r < colList.Count Then
                            newData(r, i) = colList(r)
                        ElseIf colList.Count > 0 Then
                            newData(r, i) = colList(colList.Count - 1)
                        Else
                            newData(r, i) = Nothing
                        End If
                    Next
                Else
                    newColumns.Add(Me._columns(srcColIdx))
                    For r As Integer = 0 To Me.RowCount - 1
                        newData(r, i) = Me._data(r, srcColIdx)
                    Next
                    srcColIdx += 1
                End If
            Next

            Return New DataFrameCOM(newData, newColumns, Me._index.Clone(), Nothing)
        End Function


        ''' <summary>
        ''' 在指定位置插入行
        ''' </summary>
        ''' <param name="rowIndex">插入位置（0-based）</param>
        ''' <param name="values">行数据</param>
        Public Function InsertRow(rowIndex As Integer, values As Object) As DataFrameCOM Implements IDataFrameCOM.InsertRow
            ' RowCount itself is valid and appends after the last row. The bounds check runs
            ' before the empty-column shortcut, so a bad position throws even on an empty frame.
            If rowIndex < 0 OrElse rowIndex > Me.RowCount Then
                Throw New IndexOutOfRangeException($"插入位置越界: {rowIndex} (有效范围: 0-{Me.RowCount})")
            End If

            If Me.ColumnCount = 0 Then Return New DataFrameCOM()

            Dim newRowCount As Integer = Me.RowCount + 1
            Dim newData(newRowCount - 1, Me.ColumnCount - 1) As Object

            Dim rowData(Me.ColumnCount - 1) As Object

            ' A DictionaryCOM is matched to columns by name, using each column's text as the key.
            Dim dict As DictionaryCOM.DictionaryCOM = TryCast(values, DictionaryCOM.DictionaryCOM)
            If dict IsNot Nothing Then
                For colIdx As Integer = 0 To Me.ColumnCount - 1
                    Dim colName As String = Me._columns(colIdx).ToString()
                    ' Any exception while reading a key, such as a column absent from the
                    ' dictionary, leaves that cell Nothing, so partial dictionaries are accepted.
                    Try
                        rowData(colIdx) = dict(colName)
                    Catch ex As Exception
                        rowData(colIdx) = Nothing
                    End Try
                Next
            Else
                Dim colList As ListCOM.ListCOM = ConvertToListCOM(values)
                For colIdx As Integer = 0 To Me.ColumnCount - 1
                    ' Positional input shorter than the column count is padded with Nothing, and
                    ' extra items are dropped.
                    rowData(colIdx) = If(colIdx < colList.Count, colList(colIdx), Nothing)
                Next
            End If

            ' Copies in three phases: earlier rows keep their place, the new row goes at rowIndex,
            ' and the rest move down one. With 3 rows and rowIndex 1, source rows 0,1,2 land at
            ' 0,2,3.
            For r As Integer = 0 To rowIndex - 1
                For c As Integer = 0 To Me.ColumnCount - 1
                    newData(r, c) = Me._data(r, c)
                Next
            Next

            For c As Integer = 0 To Me.ColumnCount - 1
                newData(rowIndex, c) = rowData(c)
            Next

            For r As Integer = rowIndex To Me.RowCount - 1
                For c As Integer = 0 To Me.ColumnCount - 1
                    newData(r + 1, c) = Me._data(r, c)
                Next
            Next

            ' The index is rebuilt as 0..RowCount, so existing row labels are replaced by plain
            ' positions.
            Dim newIndex As New ListCOM.ListCOM()
            For i As Integer = 0 To newRowCount - 1
                newIndex.Add(i)
            Next

            Return New DataFrameCOM(newData, Me._columns.Clone(), newIndex, Nothing)
        End Function


        ''' <summary>
        ''' 追加另一个DataFrameCOM的行
        ''' </summary>
        ''' <param name="other">要追加的DataFrameCOM</param>
        Public Function Append(other As DataFrameCOM) As DataFrameCOM Implements IDataFrameCOM.Append
            If other Is Nothing Then Return Me.Clone()

            If other Is Nothing Then
                Throw New ArgumentException("Append仅支持DataFrameCOM实例间的合并")
            End If

            If other.RowCount = 0 Then Return Me.Clone()

            Dim newRowCount As Integer = Me.RowCount + other.RowCount
            ' Width follows this frame only; other's columns are matched by name below.
            Dim newData(newRowCount - 1, Me.ColumnCount - 1) As Object

            For r As Integer = 0 To Me.RowCount - 1
                For c As Integer = 0 To Me.ColumnCount - 1
                    newData(r, c) = Me._data(r, c)
                Next
            Next

            Dim otherColMap As New Dictionary(Of String, Integer)()
            For c As Integer = 0 To other.ColumnCount - 1
                ' If other has two columns with the same text, the later one overwrites the
                ' earlier, so its values are the ones appended.
                otherColMap(other._columns(c).ToString()) = c
            Next

            For r As Integer = 0 To other.RowCount - 1
                For c As Integer = 0 To Me.ColumnCount - 1
                    Dim colName As String = Me._columns(c).ToString()
                    ' Columns missing from other become Nothing, and columns only in other are
                    ' dropped. For example, if this has A,B and other has B,C, appended rows get A
                    ' = Nothing and B from other.
                    If otherColMap.ContainsKey(colName) Then
                        newData(Me.RowCount + r, c) = other._data(r, otherColMap(colName))
                    Else
                        newData(Me.RowCount + r, c) = Nothing
                    End If
                Next
            Next

            ' Other's labels are appended unchanged, so the combined index may hold duplicates.
            Dim newIndex As ListCOM.ListCOM = Me._index.Clone()
            For i As Integer = 0 To other._index.Count - 1
                newIndex.Add(other._index(i))
            Next

            ' Origin entries for the new rows are their positions in the combined grid, RowCount +
            ' r.
            Dim newOrigin As List(Of Integer) = New List(Of Integer)(Me._originIndex)
            For r As Integer = 0 To other.RowCount - 1
                newOrigin.Add(Me.RowCount + r)
            Next

            Return New DataFrameCOM(newData, Me._columns.Clone(), newIndex, newOrigin)
        End Function


        ''' <summary>
        ''' 按索引列左连接(Left Join)或内连接(Inner Join)合并两个DataFrameCOM
        ''' </summary>
        Public Function Join(other As DataFrameCOM, Optional how As String = "left", Optional suffix As String = "_2") As DataFrameCOM Implements IDataFrameCOM.Join
            If other Is Nothing Then Return Me.Clone()

            If other Is Nothing Then
                Throw New ArgumentException("Join仅支持DataFrameCOM实例间的合并")
            End If

            If other.RowCount = 0 Then Return Me.Clone()

            ' how is trimmed and lower-cased, so " Inner " is accepted; any other word throws.
            Dim joinType As String = how.Trim().ToLower()
            If joinType <> "left" AndAlso joinType <> "inner" Then
                Throw New ArgumentException("Join参数how仅支持left或inner")
            End If

            ' Labels are compared as strings via ToString, so the number 1 and the text "1" match.
            ' For duplicate labels in other only the first row is kept, so each left row joins at
            ' most one right row.
            Dim otherIndexMap As New Dictionary(Of String, Integer)()
            For r As Integer = 0 To other.RowCount - 1
                Dim idxKey As String = other._index(r).ToString()
                If Not otherIndexMap.ContainsKey(idxKey) Then
                    otherIndexMap.Add(idxKey, r)
                End If
            Next

            Dim resultIndexKeys As New List(Of String)()
            Dim leftRowMap As New List(Of Integer)()
            Dim rightRowMap As New List(Of Integer)()

            ' A left join keeps every row of this frame in order, recording -1 where other has no
            ' match. An inner join keeps only rows whose label exists in other.
            If joinType = "left" Then
                For r As Integer = 0 To Me.RowCount - 1
                    Dim idxKey As String = Me._index(r).ToString()
                    resultIndexKeys.Add(idxKey)
                    leftRowMap.Add(r)
                    rightRowMap.Add(If(otherIndexMap.ContainsKey(idxKey), otherIndexMap(idxKey), -1))
                Next
            Else
                For r As Integer = 0 To Me.RowCount - 1
                    Dim idxKey As String = Me._index(r).ToString()
                    If otherIndexMap.ContainsKey(idxKey) Then
                        resultIndexKeys.Add(idxKey)
                        leftRowMap.Add(r)
                        rightRowMap.Add(otherIndexMap(idxKey))
                    End If
                Next
            End If

            ' An inner join with no common labels, or a left side with no rows, returns an empty
            ' frame.
            If resultIndexKeys.Count = 0 Then Return New DataFrameCOM()

            Dim newColumns As New ListCOM.ListCOM()
            Dim usedColNames As New Dictionary(Of String, Integer)()

            ' Left names are reserved first and stay unchanged, so only right-side names get
            ' suffixes.
            For c As Integer = 0 To Me.ColumnCount - 1
                Dim colName = Me._columns(c).ToString()
                newColumns.Add(colName)
                usedColNames.Add(colName, c)
            Next

            For c As Integer = 0 To other.ColumnCount - 1
                Dim colName = other._columns(c).ToString()
                Dim finalName = colName
                ' The suffix is appended repeatedly until the name is free. With "_2", right "Val"
                ' becomes "Val_2", or "Val_2_2" if that is also taken.
                While usedColNames.ContainsKey(finalName)
                    finalName = finalName & suffix
                End While
                newColumns.Add(finalName)
                usedColNames.Add(finalName, c)
            Next

            Dim newRowCount As Integer = resultIndexKeys.Count
            Dim newColCount As Integer = newColumns.Count
            Dim newData(newRowCount - 1, newColCount - 1) As Object

            ' Left cells fill columns 0..ColumnCount-1 and right cells follow at ColumnCount + c.
            ' A -1 right row leaves its right-hand cells Nothing.
            For r As Integer = 0 To newRowCount - 1
                For c As Integer = 0 To Me.ColumnCount - 1
                    newData(r, c) = Me._data(leftRowMap(r), c)
                Next
                Dim rightRow As Integer = rightRowMap(r)
                For c As Integer = 0 To other.ColumnCount - 1
                    If rightRow >= 0 Then
                        newData(r, Me.ColumnCount + c) = other._data(rightRow, c)
                    Else
                        newData(r, Me.ColumnCount + c) = Nothing
                    End If
                Next
            Next

            ' The result's index holds the string keys, not the original label objects.
            Dim newIndex As New ListCOM.ListCOM()
            For Each idxKey In resultIndexKeys
                newIndex.Add(idxKey)
            Next

            Return New DataFrameCOM(newData, newColumns, newIndex, Nothing)
        End Function


        ''' <summary>
        ''' 按行追加（支持多行）
        ''' </summary>
        ''' <param name="rows">嵌套ListCOM，每行为ListCOM</param>
        Public Function AppendRows(rows As Object) As DataFrameCOM Implements IDataFrameCOM.AppendRows
            If rows Is Nothing Then Return Me.Clone()

            Dim rowList As New List(Of ListCOM.ListCOM)

            ' A ListCOM counts as many rows when its first item is itself a ListCOM, otherwise as
            ' one flat row. So {1,2,3} appends one row and {{1,2},{3,4}} appends two.
            Dim l1 As ListCOM.ListCOM = TryCast(rows, ListCOM.ListCOM)
            If l1 IsNot Nothing Then
                If l1.Count = 0 Then Return Me.Clone()
                Dim firstItem As Object = l1(0)
                If TypeOf firstItem Is ListCOM.ListCOM Then
                    For r As Integer = 0 To l1.Count - 1
                        Dim subRow As ListCOM.ListCOM = TryCast(l1(r), ListCOM.ListCOM)
                        ' In nested form, items that are not ListCOM are skipped without error.
                        If subRow IsNot Nothing Then rowList.Add(subRow)
                    Next
                Else
                    rowList.Add(l1)
                End If
            Else
                ' Any other input must convert through ConvertToZeroBased2DArray, and each array
                ' row becomes a ListCOM. A Nothing result raises an error.
                Dim arr As Object(,) = ConvertToZeroBased2DArray(rows)
                If arr IsNot Nothing Then
                    For r As Integer = 0 To arr.GetLength(0) - 1
                        Dim lc As New ListCOM.ListCOM()
                        For c As Integer = 0 To arr.GetLength(1) - 1
                            lc.Add(arr(r, c))
                        Next
                        rowList.Add(lc)
                    Next
                Else
                    Throw New ArgumentException("AppendRows: 仅支持ListCOM套ListCOM或二维数组")
                End If
            End If

            If rowList.Count = 0 Then Return Me.Clone()

            Dim newRowCount As Integer = Me.RowCount + rowList.Count
            Dim newData(newRowCount - 1, Me.ColumnCount - 1) As Object

            For r As Integer = 0 To Me.RowCount - 1
                For c As Integer = 0 To Me.ColumnCount - 1
                    newData(r, c) = Me._data(r, c)
                Next
            Next

            For r As Integer = 0 To rowList.Count - 1
                Dim rowLC As ListCOM.ListCOM = rowList(r)
                For c As Integer = 0 To Me.ColumnCount - 1
                    ' Values are positional: short rows are padded with Nothing, and long rows are
                    ' cut at this frame's width.
                    newData(Me.RowCount + r, c) = If(c < rowLC.Count, rowLC(c), Nothing)
                Next
            Next

            ' New rows are labelled with their positions in the combined grid, so appending two
            ' rows to a five-row frame adds labels 5 and 6.
            Dim newIndex As ListCOM.ListCOM = Me._index.Clone()
            For i As Integer = 0 To rowList.Count - 1
                newIndex.Add(Me.RowCount + i)
            Next

            Dim newOrigin As List(Of Integer) = New List(Of Integer)(Me._originIndex)
            For r As Integer = 0 To rowList.Count - 1
                newOrigin.Add(Me.RowCount + r)
            Next

            Return New DataFrameCOM(newData, Me._columns.Clone(), newIndex, newOrigin)
        End Function

        ''' <summary>
        ''' 按二维数组追加行
        ''' </summary>
        ''' <param name="data">二维数组</param>
        ''' <param name="hasHeader">是否跳过第一行</param>
        Public Function AppendArray(data As Object, Optional hasHeader As Boolean = False) As DataFrameCOM Implements IDataFrameCOM.AppendArray
            If data Is Nothing Then Return Me.Clone()

            Dim arr As Object(,) = ConvertToZeroBased2DArray(data)
            If arr Is Nothing Then
                Throw New ArgumentException("AppendArray: 无法解析为二维数组")
            End If

            ' An array with no rows or no columns appends nothing and returns a copy.
            If arr.GetLength(0) = 0 OrElse arr.GetLength(1) = 0 Then Return Me.Clone()

            Dim totalRows As Integer = arr.GetLength(0)
            Dim totalCols As Integer = arr.GetLength(1)

            Dim startRow As Integer = 0
            Dim appendCount As Integer = totalRows

            ' With a header the first array row is skipped, so a one-row array with hasHeader
            ' returns a copy.
            If hasHeader Then
                startRow = 1
                appendCount = totalRows - 1
                If appendCount <= 0 Then Return Me.Clone()
            End If

            Dim newRowCount As Integer = Me.RowCount + appendCount
            Dim newData(newRowCount - 1, Me.ColumnCount - 1) As Object

            For r As Integer = 0 To Me.RowCount - 1
                For c As Integer = 0 To Me.ColumnCount - 1
                    newData(r, c) = Me._data(r, c)
                Next
            Next

            For r As Integer = 0 To appendCount - 1
                For c As Integer = 0 To Me.ColumnCount - 1
                    ' Columns match by position only: array columns beyond this frame's width are
                    ' ignored and missing ones become Nothing.
                    newData(Me.RowCount + r, c) = If(c < totalCols, arr(startRow + r, c), Nothing)
                Next
            Next

            Dim newIndex As ListCOM.ListCOM = Me._index.Clone()
            For i As Integer = 0 To appendCount - 1
                newIndex.Add(Me.RowCount + i)
            Next

            Dim newOrigin As List(Of Integer) = New List(Of Integer)(Me._originIndex)
            For r As Integer = 0 To appendCount - 1
                newOrigin.Add(Me.RowCount + r)
            Next

            Return New DataFrameCOM(newData, Me._columns.Clone(), newIndex, newOrigin)
        End Function


        ''' <summary>
        ''' 按列条件筛选行
        ''' </summary>
        ''' <param name="columnName">列名</param>
        ''' <param name="op">操作符：支持 "=", "&lt;&gt;", "&lt;", "&lt;=", "&gt;", "&gt;=", "max", "min" 等</param>
        ''' <param name="value">筛选值（max/min时可传N）</param>
        ''' <param name="takeNot">是否取反（排除满足条件的行）</param>
        Public Function Filter(columnName As String, op As String, value As Object, Optional takeNot As Boolean = False) As DataFrameCOM Implements IDataFrameCOM.Filter
            ' Resolving through ResolveColToken lets the column be given as a number, negative
            ' position, letter or name, unlike ColRange.
            Dim colIdx As Integer = ResolveColToken(columnName, -1)
            If colIdx < 0 Then
                Throw New ArgumentException($"筛选失败: 列不存在 {columnName}")
            End If

            Dim stdOp As String = NormalizeOp(op)

            ' For a normalized max or min, value is read as a count N and ranking replaces
            ' comparison.
            If stdOp = "max" OrElse stdOp = "min" Then
                Return FilterTopN(colIdx, stdOp, value)
            End If

            Dim matchIndices As New List(Of Integer)
            For r As Integer = 0 To Me.RowCount - 1
                Dim matches As Boolean = CompareValues(Me._data(r, colIdx), op, value)
                ' takeNot keeps exactly the rows the condition rejects. Kept rows stay in source
                ' order.
                Dim include As Boolean = If(takeNot, Not matches, matches)
                If include Then matchIndices.Add(r)
            Next

            Return SubSetByRows(matchIndices)
        End Function

        ''' <summary>
        ''' 处理max/min筛选（返回N个最大值/最小值行）
        ''' </summary>
        Private Function FilterTopN(colIdx As Integer, stdOp As String, value As Object) As DataFrameCOM
            ' N comes from value's text, and Nothing, non-integer, zero or negative input yields
            ' an empty frame.
            Dim n As Integer = 0
            If value IsNot Nothing Then Integer.TryParse(value.ToString(), n)
            If n <= 0 Then Return New DataFrameCOM()

            ' 收集数值和行索引
            Dim validValues As New List(Of Tuple(Of Double, Integer))
            For r As Integer = 0 To Me.RowCount - 1
                Dim cell As Object = Me._data(r, colIdx)
                ' Nothing and DBNull cells are skipped, as are cells whose text does not parse as
                ' a Double, so those rows never appear in the result.
                If cell Is Nothing OrElse IsDBNull(cell) Then Continue For
                Dim dblVal As Double
                If Double.TryParse(CellToTextShared(cell), dblVal) Then
                    validValues.Add(Tuple.Create(dblVal, r))
                End If
            Next

            If validValues.Count = 0 Then Return New DataFrameCOM()

            ' 排序
            If stdOp = "max" Then
                ' Comparing b to a sorts descending for max, and min sorts ascending. List.Sort is
                ' not stable, so the order among equal values is not fixed.
                validValues.Sort(Function(a, b) b.Item1.CompareTo(a.Item1))
            Else
                validValues.Sort(Function(a, b) a.Item1.CompareTo(b.Item1))
            End If

            ' 取前N个行索引
            Dim selectedRows As New List(Of Integer)
            ' When there are fewer valid values than N, all of them are returned. With cells 5, 9,
            ' "x", 7 and max N = 2, the rows holding 9 and 7 are chosen; N = 5 would give three
            ' rows.
            For i As Integer = 0 To Math.Min(n, validValues.Count) - 1
                selectedRows.Add(validValues(i).Item2)
            Next

            ' Rows are passed in ranked order, not source order.
            Return SubSetByRows(selectedRows)
        End Function


#End Region
    End Class
End Namespace
