' Provides the data frame's cleaning, counting, grouping and reshaping operations. Each works on
' the shared 2D cell array _data and its _columns header list. Apart from Duplicated and
' ValueCounts, each operation returns a new DataFrameCOM and leaves the current one unchanged. For
' duplicate detection and grouping, two rows count as the same when BuildRowKey gives them the
' same key over the column indices from ResolveColumnIndices. Every public method first checks for
' a missing or empty cell array and then returns an empty result. ExpandColumnsExpr,
' ResolveColTokenInHeaders and ParseValueSet turn range, wildcard and list inputs into header
' names or string sets.
Option Strict On
Option Explicit On
Imports System.Collections.Generic
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Linq
Imports VelreDex.ListCOM
Imports VelreDex.DictionaryCOM
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Namespace DataFrameCOM
Partial Public Class DataFrameCOM
    Implements IDataFrameCOM

    ' ─────────────────────────────────────────
    ' 核心資料：二維 2D 陣列 [行, 列]
    ' ─────────────────────────────────────────

    Public Function Duplicated(Optional keyColumns As Object = Nothing) As ListCOM.ListCOM Implements IDataFrameCOM.Duplicated

        ' Collects the positions of rows that repeat an earlier row's key, and the first
        ' occurrence of each key is never included.
        Dim dups = New ListCOM.ListCOM()

        If _data Is Nothing OrElse RowCount = 0 Then Return dups

        Dim colIdxs = ResolveColumnIndices(keyColumns)

        ' Each key maps to every row that produced it, in ascending row order. Example: keys A, B,
        ' A, A give A→[0,2,3] and B→[1], so rows 2 and 3 are reported.
        Dim seen = New Dictionary(Of String, List(Of Integer))
        For r As Integer = 0 To RowCount - 1
            Dim key = BuildRowKey(r, colIdxs)
            If Not seen.ContainsKey(key) Then seen(key) = New List(Of Integer)
            seen(key).Add(r)
        Next

        ' Positions are appended key by key, so the result is grouped by key rather than sorted by
        ' row.
        For Each kvp As KeyValuePair(Of String, List(Of Integer)) In seen
            If kvp.Value.Count > 1 Then
                For i As Integer = 1 To kvp.Value.Count - 1
                    dups.Add(kvp.Value(i))
                Next
            End If
        Next

        Return dups

    End Function

    Public Function DropDuplicates(Optional keyColumns As Object = Nothing, Optional keep As String = "first") As DataFrameCOM Implements IDataFrameCOM.DropDuplicates

        If _data Is Nothing OrElse RowCount = 0 Then Return New DataFrameCOM()
        Dim colIdxs = ResolveColumnIndices(keyColumns)
        ' The mode is trimmed and lower-cased, so "First" and " LAST " both work. Any value other
        ' than first, last or none removes no rows.
        Dim keepMode = keep.Trim().ToLower()

        ' seenKey holds, for each key, the row currently treated as the one to keep.
        Dim seenKey = New Dictionary(Of String, Integer)
        Dim removeSet = New HashSet(Of Integer)

        For r As Integer = 0 To RowCount - 1
            Dim key = BuildRowKey(r, colIdxs)
            If seenKey.ContainsKey(key) Then
                Select Case keepMode
                    Case "first" : removeSet.Add(r)
                    ' For last, the previously kept row is dropped and the newer row takes its
                    ' place. For key A at rows 0, 2 and 3, this removes 0, then 2, and leaves 3.
                    Case "last" : removeSet.Add(seenKey(key)) : seenKey(key) = r
                    ' For none, every row of a repeated key is removed. The first row may be added
                    ' more than once, which the HashSet absorbs.
                    Case "none" : removeSet.Add(r) : removeSet.Add(seenKey(key))
                End Select
            Else
                seenKey(key) = r
            End If
        Next

        Dim keptRows = New List(Of Integer)
        For r As Integer = 0 To RowCount - 1
            If Not removeSet.Contains(r) Then keptRows.Add(r)
        Next

        ' keptRows is built in ascending order, so surviving rows keep their original order.
        Return SubSetByRows(keptRows)

    End Function

    Public Function FillNA(fillValue As Object, Optional columns As Object = Nothing) As DataFrameCOM Implements IDataFrameCOM.FillNA

        If _data Is Nothing OrElse RowCount = 0 Then Return New DataFrameCOM()
        Dim colIdxs = ResolveColumnIndices(columns)
        ' A Nothing fill value becomes an empty string, and the fill is always stored in its
        ' string form, so filling with 0 writes "0" rather than a number.
        Dim fillStr As String = If(fillValue Is Nothing, "", fillValue.ToString())
        ' Cells are written into a fresh array, so the current frame's cells stay unchanged. Cells
        ' outside the chosen columns are copied as they are.
        Dim newData(RowCount - 1, ColumnCount - 1) As Object

        For r As Integer = 0 To RowCount - 1
            For c As Integer = 0 To ColumnCount - 1
                Dim v = _data(r, c)
                If colIdxs.Contains(c) AndAlso IsNA(v) Then
                    newData(r, c) = fillStr
                Else
                    newData(r, c) = v
                End If
            Next
        Next

        Return New DataFrameCOM(newData, _columns.Clone(), _index.Clone(), Nothing)

    End Function

    Public Function Replace(oldValue As Object, newValue As Object, Optional columns As Object = Nothing) As DataFrameCOM Implements IDataFrameCOM.Replace

        If _data Is Nothing OrElse RowCount = 0 Then Return New DataFrameCOM()
        Dim colIdxs = ResolveColumnIndices(columns)
        ' Both values are compared as strings. With oldValue 5, cells holding 5 or "5" both match,
        ' and the replacement is written as a string.
        Dim oldStr As String = If(oldValue Is Nothing, "", oldValue.ToString())
        Dim newStr As String = If(newValue Is Nothing, "", newValue.ToString())
        Dim newData(RowCount - 1, ColumnCount - 1) As Object

        For r As Integer = 0 To RowCount - 1
            For c As Integer = 0 To ColumnCount - 1
                Dim v = _data(r, c)
                ' Nothing cells are skipped even when oldValue is Nothing, while a cell holding an
                ' empty string does match in that case.
                If colIdxs.Contains(c) AndAlso v IsNot Nothing AndAlso v.ToString() = oldStr Then
                    newData(r, c) = newStr
                Else
                    newData(r, c) = v
                End If
            Next
        Next

        Return New DataFrameCOM(newData, _columns.Clone(), _index.Clone(), Nothing)

    End Function

    Public Function ValueCounts(columnName As String) As DictionaryCOM.DictionaryCOM Implements IDataFrameCOM.ValueCounts

        Dim result = New DictionaryCOM.DictionaryCOM()

        If _data Is Nothing OrElse RowCount = 0 Then Return result
        ' An unknown column name gives an empty dictionary rather than an error.
        Dim ci = GetColumnIndex(columnName) : If ci < 0 Then Return result

        Dim counts = New Dictionary(Of String, Integer)
        For r As Integer = 0 To RowCount - 1
            Dim s = _data(r, ci)
            ' Nothing cells are counted under the empty-string key, together with cells that
            ' already hold an empty string.
            Dim key As String = If(s Is Nothing, "", s.ToString())
            If Not counts.ContainsKey(key) Then counts(key) = 0
            counts(key) += 1
        Next

        For Each kvp As KeyValuePair(Of String, Integer) In counts
            result.Add(kvp.Key, kvp.Value, False)
        Next

        Return result

    End Function

    Public Function GroupBy(keyColumns As Object, aggFunc As String, Optional valueColumn As String = "") As DataFrameCOM Implements IDataFrameCOM.GroupBy

        If _data Is Nothing OrElse RowCount = 0 Then Return New DataFrameCOM()
        Dim keyIdxs = ResolveColumnIndices(keyColumns)
        Dim vIdx As Integer = -1
        ' A value column that is not found leaves vIdx at -1, which makes first and last yield
        ' Nothing.
        If valueColumn <> "" Then vIdx = GetColumnIndex(valueColumn)

        Dim fn = aggFunc.Trim().ToLower()
        ' count ignores the value column entirely, and the aggregate is each group's row count.
        If fn = "count" Then vIdx = -1

        ' Each row key maps to its member rows in ascending order, so first and last pick the
        ' group's earliest and latest rows.
        Dim groups = New Dictionary(Of String, List(Of Integer))
        For r As Integer = 0 To RowCount - 1
            Dim key = BuildRowKey(r, keyIdxs)
            If Not groups.ContainsKey(key) Then groups(key) = New List(Of Integer)
            groups(key).Add(r)
        Next

        Dim resultRows = New List(Of Object())
        Dim resultCols = New List(Of String)

        For Each k As Integer In keyIdxs
            resultCols.Add(_columns(k).ToString())
        Next
        ' The aggregate column is named after valueColumn whenever one is given, even for count.
        ' Only an empty valueColumn yields the name "count".
        Dim aggColName = If(valueColumn <> "", valueColumn, "count")

        For Each kvp As KeyValuePair(Of String, List(Of Integer)) In groups
            ' VB array sizes give the upper bound, so this array has one slot per key column plus
            ' a final slot, at index resultCols.Count, for the aggregate.
            Dim rowVals(resultCols.Count) As Object
            For ci As Integer = 0 To keyIdxs.Count - 1
                ' Key values are taken from the group's first row, since all rows in a group share
                ' the same key.
                rowVals(ci) = _data(kvp.Value(0), keyIdxs(ci))
            Next

            Select Case fn
                Case "count" : rowVals(resultCols.Count) = kvp.Value.Count
                Case "sum" : rowVals(resultCols.Count) = AggregateSum(kvp.Value, vIdx)
                ' Example: group A with values 1 and 3 gives a sum of 4 and a mean of 2. The
                ' divisor is every row in the group, and the result is rounded to 4 places.
                Case "avg", "mean" : Dim tmp = AggregateSum(kvp.Value, vIdx) : rowVals(resultCols.Count) = Math.Round(tmp / kvp.Value.Count, 4)
                Case "min" : rowVals(resultCols.Count) = AggregateMin(kvp.Value, vIdx)
                Case "max" : rowVals(resultCols.Count) = AggregateMax(kvp.Value, vIdx)
                Case "first" : rowVals(resultCols.Count) = If(vIdx >= 0, _data(kvp.Value(0), vIdx), Nothing)
                Case "last" : rowVals(resultCols.Count) = If(vIdx >= 0, _data(kvp.Value(kvp.Value.Count - 1), vIdx), Nothing)
                ' An unrecognised function name falls back to the row count.
                Case Else : rowVals(resultCols.Count) = kvp.Value.Count
            End Select
            resultRows.Add(rowVals)
        Next

        ' By the same upper-bound rule, the extra column after the key columns holds the
        ' aggregate.
        Dim newData(resultRows.Count - 1, resultCols.Count) As Object
        For ri As Integer = 0 To resultRows.Count - 1
            For ci As Integer = 0 To resultCols.Count
                newData(ri, ci) = resultRows(ri)(ci)
            Next
        Next

        Dim columnList = New ListCOM.ListCOM() : For Each cn In resultCols : columnList.Add(cn) : Next
        columnList.Add(aggColName)
        ' An empty index list is passed, since group rows carry no labels of their own.
        Return New DataFrameCOM(newData, columnList, New ListCOM.ListCOM(), Nothing)

    End Function

    Public Function Describe(Optional columns As Object = Nothing) As DataFrameCOM Implements IDataFrameCOM.Describe

        If _data Is Nothing OrElse RowCount = 0 Then Return New DataFrameCOM()
        Dim colIdxs = ResolveColumnIndices(columns)
        ' When column resolution yields nothing, only columns that IsNumericColumn accepts are
        ' described. If none qualify, an empty frame is returned.
        If colIdxs.Count = 0 Then
            For c As Integer = 0 To ColumnCount - 1
                If IsNumericColumn(c) Then colIdxs.Add(c)
            Next
        End If
        If colIdxs.Count = 0 Then Return New DataFrameCOM()

        ' The statistics become the row labels and the described columns become the columns, so
        ' newData is laid out statistic by column.
        Dim statNames = {"count", "unique", "min", "max", "sum", "avg"}
        Dim newData(statNames.Length - 1, colIdxs.Count - 1) As Object

        For ci As Integer = 0 To colIdxs.Count - 1
            Dim colIdx = colIdxs(ci)
            Dim nums = New List(Of Double)
            Dim cnt = 0
            Dim uniq = New HashSet(Of String)
            For r As Integer = 0 To RowCount - 1
                ' NA cells are excluded from every statistic.
                Dim v = _data(r, colIdx) : If IsNA(v) Then Continue For
                cnt += 1 : uniq.Add(v.ToString())
                ' Only values that Double.TryParse accepts feed min, max, sum and avg, while count
                ' and unique include every non-NA value. Example: "3", "x" and "1" give count 3,
                ' unique 3, min 1, max 3, sum 4 and avg 2.
                Dim d As Double : If Double.TryParse(v.ToString(), d) Then nums.Add(d)
            Next
            newData(0, ci) = cnt
            newData(1, ci) = uniq.Count
            If nums.Count > 0 Then
                ' Sorting puts the minimum at the front and the maximum at the end.
                nums.Sort()
                newData(2, ci) = nums(0)
                newData(3, ci) = nums(nums.Count - 1)
                newData(4, ci) = Math.Round(nums.Sum(), 4)
                newData(5, ci) = Math.Round(nums.Average(), 4)
            Else
                ' A column with no parseable numbers reports Nothing for min and max but 0 for sum
                ' and avg.
                newData(2, ci) = Nothing : newData(3, ci) = Nothing : newData(4, ci) = 0 : newData(5, ci) = 0
            End If
        Next

        Dim indexList As New ListCOM.ListCOM()
        For Each s As String In statNames : indexList.Add(s) : Next
        Dim columnList As New ListCOM.ListCOM()
        For Each i As Integer In colIdxs : columnList.Add(_columns(i).ToString()) : Next

        Return New DataFrameCOM(newData, columnList, indexList, Nothing)

    End Function

    Public Function Pivot(rowCol As String, colCol As String, valCol As String, Optional aggFunc As String = "first") As DataFrameCOM Implements IDataFrameCOM.Pivot

        If _data Is Nothing OrElse RowCount = 0 Then Return New DataFrameCOM()
        Dim rIdx = GetColumnIndex(rowCol), cIdx = GetColumnIndex(colCol), vIdx = GetColumnIndex(valCol)
        If rIdx < 0 OrElse cIdx < 0 OrElse vIdx < 0 Then Return New DataFrameCOM()

        ' Each list and set pair keeps distinct values in order of first appearance while allowing
        ' fast membership tests. That order sets the result's row and column order.
        Dim uniqueRows = New List(Of String)
        Dim uniqueRowSet = New HashSet(Of String)
        Dim uniqueCols = New List(Of String)
        Dim uniqueColSet = New HashSet(Of String)

        For r As Integer = 0 To RowCount - 1
            Dim rv = CellStr(r, rIdx)
            If uniqueRowSet.Add(rv) Then uniqueRows.Add(rv)
            Dim cv = CellStr(r, cIdx)
            If uniqueColSet.Add(cv) Then uniqueCols.Add(cv)
        Next

        Dim pivotCells = New Dictionary(Of String, List(Of Object))
        For r As Integer = 0 To RowCount - 1
            Dim rv = CellStr(r, rIdx)
            Dim cv = CellStr(r, cIdx)
            ' Prefixing the row value's length keeps keys distinct when values contain the
            ' separator. Row "a|b" with column "c" gives "3|a|b|c", while row "a" with column
            ' "b|c" gives "1|a|b|c".
            Dim key = rv.Length.ToString() & "|" & rv & "|" & cv
            If Not pivotCells.ContainsKey(key) Then pivotCells(key) = New List(Of Object)
            pivotCells(key).Add(_data(r, vIdx))
        Next

        Dim nr = uniqueRows.Count : Dim nc = uniqueCols.Count
        Dim newData(nr - 1, nc - 1) As Object
        Dim fn = aggFunc.Trim().ToLower()

        For ri As Integer = 0 To nr - 1
            For ci As Integer = 0 To nc - 1
                ' This key must be built exactly as in the filling loop above, or lookups miss.
                Dim key = uniqueRows(ri).Length.ToString() & "|" & uniqueRows(ri) & "|" & uniqueCols(ci)
                ' Row and column combinations that never occur stay Nothing. The others are
                ' reduced by AggregateList using the lower-cased function name.
                If pivotCells.ContainsKey(key) Then newData(ri, ci) = AggregateList(pivotCells(key), fn) Else newData(ri, ci) = Nothing
            Next
        Next

        Dim columnList As New ListCOM.ListCOM()
        For Each cn In uniqueCols : columnList.Add(cn) : Next
        Dim indexList As New ListCOM.ListCOM()
        For Each rn In uniqueRows : indexList.Add(rn) : Next

        Return New DataFrameCOM(newData, columnList, indexList, Nothing)

    End Function

    ''' <summary>
    ''' Turns a string column expression into a ListCOM of header names. Non-string input is passed
    ''' back unchanged, and a blank string gives Nothing.
    ''' </summary>
    Private Function ExpandColumnsExpr(columns As Object, headerNames As String()) As Object

        If columns Is Nothing Then Return Nothing
        If Not (TypeOf columns Is String) Then Return columns

        Dim raw = CStr(columns).Trim()
        If String.IsNullOrEmpty(raw) Then Return Nothing

        ' A string with no comma, colon or wildcard is returned as the original object rather than
        ' a list, so a single name keeps its form.
        If raw.IndexOfAny({","c, ":"c, "*"c, "?"c}) < 0 Then Return columns

        Dim result = New ListCOM.ListCOM()

        Dim tokens = raw.Split(","c)
        For Each tok In tokens
            tok = tok.Trim()
            If String.IsNullOrEmpty(tok) Then Continue For

            ' Ranges are inclusive, and an empty side defaults to the first or last column, so
            ' ":C" covers everything up to C. Only the first two parts are read, and a reversed or
            ' unresolved range adds nothing.
            If tok.Contains(":") Then
                Dim parts = tok.Split(":"c)
                Dim startStr = parts(0).Trim()
                Dim endStr = If(parts.Length > 1, parts(1).Trim(), "")
                Dim startIdx = ResolveColTokenInHeaders(startStr, headerNames, 0)
                Dim endIdx = ResolveColTokenInHeaders(endStr, headerNames, headerNames.Length - 1)
                If startIdx >= 0 AndAlso endIdx >= 0 AndAlso startIdx <= endIdx Then
                    For i = startIdx To endIdx
                        result.Add(headerNames(i))
                    Next
                End If

            ElseIf tok.Contains("*") OrElse tok.Contains("?") Then
                ' Regex.Escape turns * and ? into \* and \?, which are then swapped for .* and a
                ' single-character dot. The pattern is anchored to the whole name and matched
                ' case-insensitively.
                Dim pattern = "^" & Regex.Escape(tok).Replace("\*", ".*").Replace("\?", ".") & "$"
                Dim rgx = New Text.RegularExpressions.Regex(
                    pattern, RegularExpressions.RegexOptions.IgnoreCase)
                For i = 0 To headerNames.Length - 1
                    If rgx.IsMatch(headerNames(i)) Then
                        result.Add(headerNames(i))
                    End If
                Next

            Else
                ' Plain tokens are added as written, without checking that such a header exists.
                result.Add(tok)
            End If
        Next
        Return result

    End Function

    ''' <summary>
    ''' Resolves one range endpoint to a zero-based header position, or -1 if it cannot be resolved.
    ''' An empty token gives defaultValue.
    ''' </summary>
    Private Function ResolveColTokenInHeaders(token As String, headerNames As String(), defaultValue As Integer) As Integer

        If String.IsNullOrEmpty(token) Then Return defaultValue

        Dim n As Integer
        ' Numeric tokens are zero-based positions. An out-of-range number returns -1 at once,
        ' without trying a name match.
        If Integer.TryParse(token, n) Then
            Return If(n >= 0 AndAlso n < headerNames.Length, n, -1)
        End If

        ' All-letter tokens are read as spreadsheet-style column letters: A is 1 and Z is 26. For
        ' example, AB is 1×26+2 = 28, and subtracting one gives position 27.
        If Regex.IsMatch(token, "^[A-Za-z]+$") Then
            Dim letters = token.ToUpper()
            Dim colNum = 0
            For i = 0 To letters.Length - 1
                colNum = colNum * 26 + (Asc(letters(i)) - 64)
                ' Stopping once the number exceeds the header count keeps long letter strings from
                ' overflowing the Integer.
                If colNum > headerNames.Length Then Exit For
            Next
            colNum -= 1
            ' Letters outside the header range fall through to a name match. For example, ID
            ' computes to 237, so in a narrow table a header named "ID" is still found by name.
            If colNum >= 0 AndAlso colNum < headerNames.Length Then Return colNum
        End If

        For i = 0 To headerNames.Length - 1
            If String.Equals(headerNames(i), token, StringComparison.OrdinalIgnoreCase) Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Builds a case-sensitive set of string forms from a ListCOM, JArray, comma-separated string,
    ''' 1D or 2D array, any other enumerable, or a single value. Nothing gives an empty set.
    ''' </summary>
    Private Shared Function ParseValueSet(value As Object) As HashSet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.Ordinal)
        If value Is Nothing Then Return result

        If TypeOf value Is ListCOM.ListCOM Then
            Dim lc As ListCOM.ListCOM = CType(value, ListCOM.ListCOM)
            For i As Integer = 0 To lc.Count - 1
                Dim item = lc(i)
                If item IsNot Nothing Then result.Add(item.ToString())
            Next

        ElseIf TypeOf value Is JArray Then
            For Each token In CType(value, JArray)
                If token IsNot Nothing Then result.Add(token.ToString())
            Next

        ElseIf TypeOf value Is String Then
            ' The String check comes before the general enumerable case, which would otherwise
            ' split the string into characters. Pieces are trimmed but empty pieces are kept, so
            ' "a,,b" adds "".
            Dim parts = CStr(value).Split(","c)
            For Each p In parts
                result.Add(p.Trim())
            Next

        ElseIf TypeOf value Is System.Array Then
            ' Arrays are handled before IEnumerable so that 2D blocks are walked by their own
            ' bounds, which also covers arrays whose bounds start at 1.
            Dim arr As System.Array = CType(value, System.Array)
            If arr.Rank = 1 Then

                For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                    Dim it = arr.GetValue(i)
                    If it IsNot Nothing Then result.Add(it.ToString())
                Next
            ElseIf arr.Rank = 2 Then
                Dim r0 = arr.GetLowerBound(0) : Dim r1 = arr.GetUpperBound(0)
                Dim c0 = arr.GetLowerBound(1) : Dim c1 = arr.GetUpperBound(1)
                Dim rowLen = r1 - r0 + 1
                Dim colLen = c1 - c0 + 1
                ' A single row or single column is read along its one dimension, and a larger
                ' block is read row by row through every cell.
                If rowLen = 1 Then
                    For j = c0 To c1
                        Dim it = arr.GetValue(r0, j)
                        If it IsNot Nothing Then result.Add(it.ToString())
                    Next
                ElseIf colLen = 1 Then
                    For i = r0 To r1
                        Dim it = arr.GetValue(i, c0)
                        If it IsNot Nothing Then result.Add(it.ToString())
                    Next
                Else

                    For i = r0 To r1
                        For j = c0 To c1
                            Dim it = arr.GetValue(i, j)
                            If it IsNot Nothing Then result.Add(it.ToString())
                        Next
                    Next
                End If
            End If

        ElseIf TypeOf value Is IEnumerable Then

            For Each item In CType(value, IEnumerable)
                If item IsNot Nothing Then result.Add(item.ToString())
            Next
        Else

            ' Any other single value becomes a one-element set.
            result.Add(value.ToString())
        End If

        Return result
    End Function

    Public Function Melt(idCols As Object, Optional valueCols As Object = Nothing,
                         Optional varName As String = "variable",
                         Optional valName As String = "value") As DataFrameCOM Implements IDataFrameCOM.Melt

        If _data Is Nothing OrElse RowCount = 0 Then Return New DataFrameCOM()

        Dim idIdxs = ResolveColumnIndices(idCols)

        Dim valIdxs = New List(Of Integer)
        ' Without explicit value columns, every column that is not an id column is melted.
        If valueCols Is Nothing Then
            For c As Integer = 0 To ColumnCount - 1
                If Not idIdxs.Contains(c) Then valIdxs.Add(c)
            Next
        Else
            valIdxs = ResolveColumnIndices(valueCols)
        End If

        If valIdxs.Count = 0 Then Return New DataFrameCOM()

        ' Each source row yields one output row per value column. Example: 2 rows with id column
        ' Name and value columns Q1 and Q2 give 4 rows with columns Name, variable and value.
        Dim totalRows = RowCount * valIdxs.Count
        Dim totalColumn = idIdxs.Count + 2
        Dim newData(totalRows - 1, totalColumn - 1) As Object
        Dim outRow = 0
        For r As Integer = 0 To RowCount - 1
            For Each vi In valIdxs
                Dim outCol = 0
                For Each i In idIdxs
                    newData(outRow, outCol) = _data(r, i)
                    outCol += 1
                Next
                ' The variable cell holds the source header name, and the value cell holds the
                ' original cell.
                newData(outRow, outCol) = _columns(vi).ToString()
                newData(outRow, outCol + 1) = _data(r, vi)
                outRow += 1
            Next
        Next

        Dim columnList As New ListCOM.ListCOM()
        For Each i In idIdxs : columnList.Add(_columns(i).ToString()) : Next
        columnList.Add(varName) : columnList.Add(valName)
        ' The melted rows get an empty index list.
        Return New DataFrameCOM(newData, columnList, New ListCOM.ListCOM(), Nothing)

    End Function

    Public Function Head(Optional n As Integer = 5, Optional takeNot As Boolean = False) As DataFrameCOM Implements IDataFrameCOM.Head

        ' A non-positive n is treated as the default of 5.
        If n <= 0 Then n = 5
        If _data Is Nothing OrElse RowCount = 0 Then Return New DataFrameCOM()
        If takeNot Then
            ' With takeNot, the first n rows are skipped instead, and skipping every row gives an
            ' empty frame.
            If n >= RowCount Then Return New DataFrameCOM()
            Return Slice(n, -1, False)
        Else
            ' Asking for at least as many rows as exist returns Clone() of the whole frame.
            If n >= RowCount Then Return Clone()
            ' The range string "0:n" is passed to SliceFlex for the leading rows.
            Return SliceFlex("0:" & n.ToString())
        End If

    End Function

End Class
End Namespace
