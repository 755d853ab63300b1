' Reshapes two-dimensional Object arrays for IArrayCOM callers: it reads, overwrites, inserts and
' removes rows or columns, copies a region from one array into another, stacks two arrays
' vertically and builds numeric sequences. The array methods return a new array or a clone and
' leave the input unaltered. They take 1-based positions from callers and translate them against
' the source's own lower bounds. GetColumn and GetRow narrow GetColumns and GetRows, which both
' pass the actual copy to ExtractRange, and the removal methods build their output with
' Create1Based2DArray. Most public methods turn any failure into a new Exception whose message
' starts with the method's name.
Namespace ArrayCOM

    Partial Public Class ArrayCOM : Implements IArrayCOM

        ''' <summary>
        ''' Copies a rectangular block of sourceArray into a clone of destArray and returns the
        ''' clone, so destArray itself is not written. Source bounds are absolute indices resolved
        ''' by ResolveIndex. Destination positions come from ParseIndexExpression and may be a
        ''' scattered list such as "1,3,5" or a range such as "2:4".
        ''' </summary>
        Public Function CopyRegionToNew(sourceArray As Object, srcRowStart As Object, srcColStart As Object, srcRowEnd As Object, srcColEnd As Object, destArray As Object, destRowStart As Object, destColStart As Object) As Object Implements IArrayCOM.CopyRegionToNew
            ' A missing array yields Nothing rather than an exception; no Try block wraps this
            ' method.
            If sourceArray Is Nothing OrElse destArray Is Nothing Then Return Nothing

            Dim src2D As Object(,) = TryCast(sourceArray, Object(,))
            Dim dest2D As Object(,) = TryCast(destArray, Object(,))
            ' Only Object(,) arrays qualify, so a value-typed 2D array such as Double(,) or any
            ' one-dimensional array fails TryCast and also returns Nothing.
            If src2D Is Nothing OrElse dest2D Is Nothing Then Return Nothing

            Dim srcLowR As Integer = src2D.GetLowerBound(0)
            Dim srcUpR As Integer = src2D.GetUpperBound(0)
            Dim srcLowC As Integer = src2D.GetLowerBound(1)
            Dim srcUpC As Integer = src2D.GetUpperBound(1)

            Dim destLowR As Integer = dest2D.GetLowerBound(0)
            Dim destUpR As Integer = dest2D.GetUpperBound(0)
            Dim destLowC As Integer = dest2D.GetLowerBound(1)
            Dim destUpC As Integer = dest2D.GetUpperBound(1)

            ' Nothing, blank or unparsable bounds fall back to the lower bound, and -1 means the
            ' upper bound. Example: with rows 1 to 10, start Nothing and end -1 cover rows 1 to
            ' 10, while start 3 and end 5 cover rows 3 to 5.
            Dim srcStartR As Integer = ResolveIndex(srcRowStart, srcLowR, srcUpR)
            Dim srcStartC As Integer = ResolveIndex(srcColStart, srcLowC, srcUpC)
            Dim srcEndR As Integer = ResolveIndex(srcRowEnd, srcLowR, srcUpR)
            Dim srcEndC As Integer = ResolveIndex(srcColEnd, srcLowC, srcUpC)

            Dim copyStartR As Integer = Math.Max(srcStartR, srcLowR)
            Dim copyEndR As Integer = Math.Min(srcEndR, srcUpR)
            Dim copyStartC As Integer = Math.Max(srcStartC, srcLowC)
            Dim copyEndC As Integer = Math.Min(srcEndC, srcUpC)

            ' An end before its start, such as rows 5 to 3, leaves nothing to copy, so an
            ' unchanged copy of the destination is returned.
            If copyStartR > copyEndR OrElse copyStartC > copyEndC Then
                Return CType(dest2D.Clone(), Object(,))
            End If

            ' Destination lists come back sorted and without duplicates. A numeric argument yields
            ' one absolute index, while a string is read as 1-based positions relative to the
            ' destination's lower bound.
            Dim destRowList As List(Of Integer) = ParseIndexExpression(destRowStart, destLowR, destUpR)
            Dim destColList As List(Of Integer) = ParseIndexExpression(destColStart, destLowC, destUpC)

            ' Nothing or a blank string gives an empty list, so the destination comes back
            ' unchanged.
            If destRowList.Count = 0 OrElse destColList.Count = 0 Then
                Return CType(dest2D.Clone(), Object(,))
            End If

            ' Example: source rows 3 to 4 and columns 2 to 4 give a height of 2 and a width of 3.
            Dim copyHeight As Integer = copyEndR - copyStartR + 1
            Dim copyWidth As Integer = copyEndC - copyStartC + 1

            ' A plain number names only the top-left target, so it is widened into copyHeight
            ' consecutive rows. Rows that would run past the destination's upper bound are dropped
            ' rather than clamped. Example: destination rows 1 to 5, start 4 and height 3 give
            ' rows 4 and 5. A string such as "4" is not widened and receives only the first source
            ' row.
            If IsNumericParameter(destRowStart) AndAlso destRowList.Count = 1 AndAlso copyHeight > 1 Then
                Dim startRow As Integer = destRowList(0)
                destRowList.Clear()
                For k As Integer = 0 To copyHeight - 1
                    Dim row As Integer = startRow + k
                    If row >= destLowR AndAlso row <= destUpR Then
                        destRowList.Add(row)
                    End If
                Next
            End If

            ' Same widening for columns, driven by copyWidth, with columns past the destination's
            ' upper bound dropped.
            If IsNumericParameter(destColStart) AndAlso destColList.Count = 1 AndAlso copyWidth > 1 Then
                Dim startCol As Integer = destColList(0)
                destColList.Clear()
                For k As Integer = 0 To copyWidth - 1
                    Dim col As Integer = startCol + k
                    If col >= destLowC AndAlso col <= destUpC Then
                        destColList.Add(col)
                    End If
                Next
            End If

            ' Writes go into this clone so the caller's destination stays intact; Array.Clone is
            ' shallow, so object elements are shared with destArray.
            Dim result As Object(,) = CType(dest2D.Clone(), Object(,))

            ' The d-th listed destination row takes source row copyStartR + d, pairing rows by
            ' their place in the list rather than by distance. Example: height 2 and rows "1,3,5"
            ' put the region's two rows into destination rows 1 and 3 and leave row 5 as it was.
            For d As Integer = 0 To destRowList.Count - 1
                Dim tRow As Integer = destRowList(d)

                Dim sRow As Integer
                If d < copyHeight Then
                    sRow = copyStartR + d
                ElseIf copyHeight = 1 Then
                    sRow = copyStartR
                Else
                    ' When more rows are listed than the source region has, the surplus
                    ' destination rows keep their cloned values.
                    Continue For
                End If

                For c As Integer = 0 To destColList.Count - 1
                    Dim destC As Integer = destColList(c)

                    Dim sC As Integer
                    ' Columns pair the same way: place c in the list takes source column
                    ' copyStartC + c, a one-column source repeats across all listed columns, and
                    ' surplus columns are skipped.
                    If c < copyWidth Then
                        sC = copyStartC + c
                    ElseIf copyWidth = 1 Then
                        sC = copyStartC
                    Else
                        Continue For
                    End If

                    If tRow >= destLowR AndAlso tRow <= destUpR AndAlso destC >= destLowC AndAlso destC <= destUpC Then
                        result(tRow, destC) = src2D(sRow, sC)
                    End If
                Next
            Next

            Return result
        End Function
        ''' <summary>
        ''' Turns a source bound argument into an absolute index within lowerBound..upperBound.
        ''' Numbers are absolute indices, not positions relative to the lower bound. -1 means
        ''' upperBound, and any other out-of-range value is clamped. Example: with bounds 1..10, 12
        ''' gives 10, -5 gives 1 and "4" gives 4.
        ''' </summary>
        Private Shared Function ResolveIndex(value As Object, lowerBound As Integer, upperBound As Integer) As Integer
            If value Is Nothing Then Return lowerBound

            If TypeOf value Is Integer OrElse TypeOf value Is Short OrElse TypeOf value Is Long OrElse TypeOf value Is Byte OrElse TypeOf value Is SByte OrElse TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal Then
                ' Convert.ToInt32 rounds fractional values to the nearest integer, with halves
                ' going to the even neighbour (2.5 becomes 2). It throws OverflowException for
                ' values outside the Integer range, and that exception reaches the caller because
                ' no Try wraps it.
                Dim numVal As Integer = Convert.ToInt32(value)
                If numVal = -1 Then Return upperBound
                Return Math.Max(lowerBound, Math.Min(numVal, upperBound))
            End If

            ' Strings and any other object type are handled through their text. Blank text gives
            ' lowerBound, and text that is not an integer, such as "A" or "2.5", also falls back
            ' to lowerBound.
            Dim str As String = value.ToString().Trim()
            If String.IsNullOrEmpty(str) Then Return lowerBound

            Dim parsed As Integer
            If Integer.TryParse(str, parsed) Then
                If parsed = -1 Then Return upperBound
                Return Math.Max(lowerBound, Math.Min(parsed, upperBound))
            End If

            Return lowerBound
        End Function
        ''' <summary>
        ''' Builds a sorted, duplicate-free list of destination indices. A numeric value is one
        ''' absolute index, with negatives counting back from upperBound (-1 is upperBound, -2 the
        ''' one before it). A string is a comma-separated list of 1-based positions and start:end
        ''' ranges relative to lowerBound. Example with bounds 0..4: the number 2 gives index 2, but
        ''' the string "2" gives index 1.
        ''' </summary>
        Private Shared Function ParseIndexExpression(value As Object, lowerBound As Integer, upperBound As Integer) As List(Of Integer)
            Dim indices As New List(Of Integer)()
            ' Nothing or blank text yields an empty list, which CopyRegionToNew treats as nothing
            ' to copy.
            If value Is Nothing Then Return indices

            If TypeOf value Is Integer OrElse TypeOf value Is Short OrElse TypeOf value Is Long OrElse TypeOf value Is Byte OrElse TypeOf value Is SByte OrElse TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal Then
                Dim singleVal As Integer = Convert.ToInt32(value)
                ' Example: with bounds 1..10, -3 gives 8. Values still outside the bounds after
                ' this step are clamped, so -20 gives 1.
                If singleVal < 0 Then singleVal = upperBound + singleVal + 1
                singleVal = Math.Max(lowerBound, Math.Min(singleVal, upperBound))
                indices.Add(singleVal)
                Return indices
            End If

            Dim s As String = value.ToString().Trim()
            If String.IsNullOrEmpty(s) Then Return indices

            ' maxRelIndex is the number of slots in the dimension, which is also the largest valid
            ' 1-based position.
            Dim maxRelIndex As Integer = upperBound - lowerBound + 1
            Dim tokens As String() = s.Split(","c)

            For Each token As String In tokens
                token = token.Trim()
                ' Empty tokens from doubled or trailing commas, as in "1,,3,", are skipped.
                If String.IsNullOrEmpty(token) Then Continue For

                ' A range with an empty side takes the first or last position: ":3" is 1..3, "3:"
                ' is 3..maxRelIndex and ":" is every slot. Only the first two parts count, so
                ' "1:2:9" is read as "1:2".
                If token.Contains(":") Then
                    Dim parts As String() = token.Split(":"c)
                    Dim relStart As Integer = 1
                    Dim relEnd As Integer = maxRelIndex

                    If parts.Length >= 1 AndAlso parts(0).Trim() <> "" Then
                        relStart = ResolveTokenRel(parts(0).Trim(), maxRelIndex)
                    End If
                    If parts.Length >= 2 AndAlso parts(1).Trim() <> "" Then
                        Dim endToken As String = parts(1).Trim()
                        Dim relEndRaw As Integer = ResolveTokenRel(endToken, maxRelIndex)
                        ' A negative end is exclusive while a positive end is inclusive. With 5
                        ' slots, "2:-1" resolves -1 to 5 and then drops one, giving 2..4. By
                        ' contrast, "2:4" gives 2..4 and "2:5" gives 2..5.
                        If endToken.StartsWith("-") Then
                            relEnd = relEndRaw - 1
                        Else
                            relEnd = relEndRaw
                        End If
                    End If

                    If relStart < 1 Then relStart = 1
                    If relEnd > maxRelIndex Then relEnd = maxRelIndex
                    ' A reversed range such as "4:2" contributes nothing, and the other tokens
                    ' still apply.
                    If relEnd < relStart Then Continue For

                    For rel As Integer = relStart To relEnd
                        ' Converts the 1-based position back to an absolute index; for example,
                        ' lower bound 0 and position 3 give index 2.
                        Dim actualIdx As Integer = lowerBound + rel - 1
                        If actualIdx >= lowerBound AndAlso actualIdx <= upperBound Then
                            If Not indices.Contains(actualIdx) Then indices.Add(actualIdx)
                        End If
                    Next
                Else
                    ' A lone token such as "-1" names the last slot. Non-numeric text such as "x"
                    ' resolves to position 1 instead of being skipped.
                    Dim relIdx As Integer = ResolveTokenRel(token, maxRelIndex)
                    Dim actualIdx As Integer = lowerBound + relIdx - 1
                    If actualIdx >= lowerBound AndAlso actualIdx <= upperBound Then
                        If Not indices.Contains(actualIdx) Then indices.Add(actualIdx)
                    End If
                End If
            Next

            ' Sorting turns "5,1,3" into 1, 3, 5, so destination rows pair with source rows in
            ' ascending order whatever order the string lists them.
            indices.Sort()
            Return indices
        End Function
        ''' <summary>
        ''' Resolves one token to a 1-based position in 1..maxRel. Negatives count from the end, so
        ''' with maxRel 5, "-1" is 5 and "-2" is 4. Out-of-range values are clamped ("9" gives 5,
        ''' "-9" gives 1), and unparsable text gives 1.
        ''' </summary>
        Private Shared Function ResolveTokenRel(token As String, maxRel As Integer) As Integer
            Dim parsed As Integer
            If Integer.TryParse(token, parsed) Then
                If parsed < 0 Then parsed = maxRel + parsed + 1
                Return Math.Max(1, Math.Min(parsed, maxRel))
            End If
            Return 1
        End Function
        ''' <summary>
        ''' Tests for the same boxed numeric types that the index parsers treat as numbers. The
        ''' exact type matters, so an unsigned integer or a numeric string counts as non-numeric
        ''' here.
        ''' </summary>
        Private Shared Function IsNumericParameter(value As Object) As Boolean
            If value Is Nothing Then Return False
            Return TypeOf value Is Integer OrElse TypeOf value Is Short OrElse TypeOf value Is Long OrElse TypeOf value Is Byte OrElse TypeOf value Is SByte OrElse TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal
        End Function
        ''' <summary>
        ''' Returns a zero-based Object array of Double values running from startNum toward endNum
        ''' in steps of stepValue. endNum is included only when it falls exactly on a step. The
        ''' count is floor((end - start) / step) + 1, so 1 to 10 step 3 gives 1, 4, 7, 10 and 10 to
        ''' 1 step -3 gives 10, 7, 4, 1.
        ''' </summary>
        Public Function GenerateSequence(startNum As Double, endNum As Double, Optional stepValue As Double = 1) As Object Implements IArrayCOM.GenerateSequence
            Try
                ' A zero step would divide by zero, so it is treated as 1.
                If stepValue = 0 Then stepValue = 1
                ' CInt throws on a count beyond the Integer range, and the Catch below rethrows
                ' that failure with the method's prefix.
                Dim count As Integer = CInt(Math.Floor((endNum - startNum) / stepValue)) + 1
                ' A step pointing away from endNum, such as 1 to 10 step -1, gives a zero or
                ' negative count and therefore an empty array rather than an error.
                If count <= 0 Then Return Array.CreateInstance(GetType(Object), 0)
                Dim result(count - 1) As Object
                For i As Integer = 0 To count - 1
                    ' Each value is computed as start + i * step instead of by repeated addition,
                    ' so rounding error does not build up along the sequence.
                    result(i) = startNum + i * stepValue
                Next
                Return result
            Catch ex As Exception
                ' The original exception type is replaced by a plain Exception; only its message
                ' survives, behind the prefix.
                Throw New Exception($"GenerateSequence error: {ex.Message}")
            End Try
        End Function
        ''' <summary>
        ''' Decides whether an argument is a scalar. Nothing gives False. Any string gives True,
        ''' including an empty one, unless treatDelimitedAsMulti is set and the text holds an ASCII
        ''' or full-width comma or pipe. Any value type, such as a number, Boolean or Date, gives
        ''' True, and arrays and other objects give False.
        ''' </summary>
        Public Function IsSingleValue(args As Object, Optional treatDelimitedAsMulti As Boolean = False) As Boolean Implements IArrayCOM.IsSingleValue
            If args Is Nothing Then Return False
            If TypeOf args Is String Then
                If treatDelimitedAsMulti Then
                    Dim s As String = CStr(args)
                    If s.Contains(",") OrElse s.Contains("，") OrElse s.Contains("|") OrElse s.Contains("｜") Then
                        Return False
                    End If
                End If
                Return True
            ElseIf TypeOf args Is ValueType Then
                Return True
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Checks the column reference first, then a license through the helper, and only then
        ''' delegates to GetColumn, always asking for a one-dimensional, zero-based result.
        ''' </summary>
        Public Function GetColumnSafe(ByRef arr As Object, Optional colIndex As Object = 1, Optional appName As String = "", Optional 一维化数据 As String = "") As Object Implements IArrayCOM.GetColumnSafe
            Dim resolvedCol As Integer = ResolveColumnRef(arr, colIndex)
            ' A column that resolves below 1 returns Nothing before any license check is made.
            If resolvedCol < 1 Then
                Return Nothing
            End If
            ' The helper is created on first use and kept in the field for later calls.
            If _mapi Is Nothing Then
                _mapi = New ApiHelper.ApiHelper()
            End If

            If _mapi.CheckLicenseFast(appName, 0, 0, False, True) Then
                Return Me.GetColumn(arr, colIndex, True, 0)
            Else
                ' Without a license the result is Nothing, taken from the first element of a fresh
                ' one-element Object array.
                Dim fb(0) As Object
                Return fb(0)
            End If
        End Function
        ''' <summary>
        ''' Copies one 1-based column (number, letter or header title) of a two-dimensional array:
        ''' a one-dimensional array when to1DArray is True, else an n×1 array, starting at newBase.
        ''' </summary>
        Public Function GetColumn(ByRef arr As Object, Optional colIndex As Object = 1, Optional to1DArray As Boolean = True, Optional newBase As Integer = 0) As Object Implements IArrayCOM.GetColumn
            Try
                ' The column is resolved once here, so GetColumns receives the same plain number
                ' for both ends.
                Dim col As Integer = ResolveColumnRef(arr, colIndex)
                Dim part As Array = CType(GetColumns(arr, col, col, newBase), Array)
                If Not to1DArray Then Return part
                ' The one-dimensional copy keeps newBase as its lower bound. It reads the n×1 part
                ' at (newBase + r, newBase), which relies on GetColumns returning bounds that
                ' start at newBase in both dimensions. Example: newBase 1 and four rows give a
                ' result indexed 1 to 4.
                Dim result As Array = Array.CreateInstance(GetType(Object), {part.GetLength(0)}, {newBase})
                For r As Integer = 0 To part.GetLength(0) - 1
                    result.SetValue(part.GetValue(newBase + r, newBase), newBase + r)
                Next
                Return result
            Catch ex As Exception
                ' Failures nest their prefixes, so a bad column surfaces as "GetColumn error:
                ' GetColumns error: ..." with the inner text at the end.
                Throw New Exception($"GetColumn error: {ex.Message}")
            End Try
        End Function
        ''' <summary>
        ''' Copies one 1-based row of a two-dimensional array: a one-dimensional array when
        ''' to1DArray is True, else a 1×n array, starting at newBase.
        ''' </summary>
        Public Function GetRow(ByRef arr As Object, Optional rowIndex As Integer = 1, Optional to1DArray As Boolean = True, Optional newBase As Integer = 0) As Object Implements IArrayCOM.GetRow
            Try
                ' Passing rowIndex for both ends takes exactly one row, so part is 1×n.
                Dim part As Array = CType(GetRows(arr, rowIndex, rowIndex, newBase), Array)
                If Not to1DArray Then Return part
                Dim result As Array = Array.CreateInstance(GetType(Object), {part.GetLength(1)}, {newBase})
                For c As Integer = 0 To part.GetLength(1) - 1
                    ' Reads along the single row at (newBase, newBase + c), relying on GetRows
                    ' returning bounds that start at newBase.
                    result.SetValue(part.GetValue(newBase, newBase + c), newBase + c)
                Next
                Return result
            Catch ex As Exception
                Throw New Exception($"GetRow error: {ex.Message}")
            End Try
        End Function
        ''' <summary>
        ''' Copies rows startRow to endRow (1-based; endRow -1 takes startRow alone) of a
        ''' two-dimensional array into a new array starting at newBase.
        ''' </summary>
        Public Function GetRows(ByRef arr As Object, startRow As Integer, Optional endRow As Integer = -1, Optional newBase As Integer = 0) As Object Implements IArrayCOM.GetRows
            Try
                Dim srcArr As Array = TryCast(arr, Array)
                If srcArr Is Nothing OrElse srcArr.Rank <> 2 Then
                    Throw New ArgumentException("输入必须是二维数组")
                End If
                Dim rowCount As Integer = srcArr.GetLength(0)
                Dim colCount As Integer = srcArr.GetLength(1)
                ' The default -1 collapses the range to startRow alone.
                If endRow = -1 Then endRow = startRow
                ' Positions are 1-based whatever the source's lower bound, and endRow must not
                ' exceed the row count. Example: a source indexed 0..4 accepts startRow 1 to 5.
                If startRow < 1 OrElse endRow < startRow OrElse endRow > rowCount Then
                    Throw New ArgumentOutOfRangeException($"行索引必须在1到{rowCount}之间")
                End If
                ' Converts positions to absolute indices. Example: lower bound 0 with rows 2 to 3
                ' gives indices 1 to 2, while every column is kept.
                Dim lowR As Integer = srcArr.GetLowerBound(0) + startRow - 1
                Dim lowC As Integer = srcArr.GetLowerBound(1)
                ' ExtractRange receives absolute row and column bounds, both ends inclusive, plus
                ' the base for the new array.
                Return ExtractRange(srcArr, lowR, lowR + endRow - startRow, lowC, lowC + colCount - 1, newBase)
            Catch ex As Exception
                Throw New Exception($"GetRows error: {ex.Message}")
            End Try
        End Function
        ''' <summary>
        ''' Copies columns startCol to endCol (number, letter or header title, 1-based; endCol -1
        ''' takes startCol alone) of a two-dimensional array into a new array starting at newBase.
        ''' </summary>
        Public Function GetColumns(ByRef arr As Object, startCol As Object, Optional endCol As Object = -1, Optional newBase As Integer = 0) As Object Implements IArrayCOM.GetColumns
            Try
                Dim srcArr As Array = TryCast(arr, Array)
                If srcArr Is Nothing OrElse srcArr.Rank <> 2 Then
                    Throw New ArgumentException("输入必须是二维数组")
                End If
                Dim rowCount As Integer = srcArr.GetLength(0)
                Dim colCount As Integer = srcArr.GetLength(1)
                ' Both ends go through ResolveColumnRef, so endCol may be given in the same forms
                ' as startCol.
                Dim c1 As Integer = ResolveColumnRef(arr, startCol)
                Dim c2 As Integer = ResolveColumnRef(arr, endCol)
                ' A resolved -1, which the default endCol produces, means startCol alone.
                If c2 = -1 Then c2 = c1
                ' References resolving below 1 and reversed ranges both fail here.
                If c1 < 1 OrElse c2 < c1 OrElse c2 > colCount Then
                    Throw New ArgumentOutOfRangeException($"列索引必须在1到{colCount}之间")
                End If
                Dim lowR As Integer = srcArr.GetLowerBound(0)
                ' Example: column lower bound 1 and columns 2 to 3 give absolute indices 2 to 3
                ' across every row.
                Dim lowC As Integer = srcArr.GetLowerBound(1) + c1 - 1
                Return ExtractRange(srcArr, lowR, lowR + rowCount - 1, lowC, lowC + c2 - c1, newBase)
            Catch ex As Exception
                Throw New Exception($"GetColumns error: {ex.Message}")
            End Try
        End Function
        ''' <summary>
        ''' Returns a copy of arr with one 1-based column overwritten; arr itself is unchanged.
        ''' </summary>
        Public Function SetColumn(ByRef arr As Object, colIndex As Integer, columnData As Object) As Object Implements IArrayCOM.SetColumn
            Try
                Dim _srcArr As Array = TryCast(arr, Array)
                If _srcArr Is Nothing OrElse _srcArr.Rank <> 2 Then
                    Throw New ArgumentException("输入必须是二维数组")
                End If

                Dim columnValues As New List(Of Object)()
                Dim columnArray As Array = TryCast(columnData, Array)
                ' Values are gathered in order from a one-dimensional array of any lower bound or
                ' from a ListCOM. Any other shape, including a 2D array or a scalar, is rejected.
                If columnArray IsNot Nothing AndAlso columnArray.Rank = 1 Then
                    Dim lowerBound As Integer = columnArray.GetLowerBound(0)
                    Dim upperBound As Integer = columnArray.GetUpperBound(0)
                    For i As Integer = lowerBound To upperBound
                        columnValues.Add(columnArray.GetValue(i))
                    Next
                ElseIf TypeOf columnData Is ListCOM.ListCOM Then
                    Dim listColumn As ListCOM.ListCOM = CType(columnData, ListCOM.ListCOM)
                    For i As Integer = 0 To listColumn.Count - 1
                        columnValues.Add(listColumn(i))
                    Next
                Else
                    Throw New ArgumentException("列数据必须是一维数组或 ListCOM")
                End If

                Dim lowerBoundRow As Integer = _srcArr.GetLowerBound(0)
                Dim upperBoundRow As Integer = _srcArr.GetUpperBound(0)
                Dim lowerBoundCol As Integer = _srcArr.GetLowerBound(1)
                Dim upperBoundCol As Integer = _srcArr.GetUpperBound(1)

                Dim rowCount As Integer = upperBoundRow - lowerBoundRow + 1
                Dim colCount As Integer = upperBoundCol - lowerBoundCol + 1

                If colIndex < 1 OrElse colIndex > colCount Then
                    Throw New ArgumentOutOfRangeException($"列索引必须在1到{colCount}之间")
                End If

                Dim resultArray As Array = CType(_srcArr.Clone(), Array)
                ' Position 1 maps to the column dimension's lower bound, whatever that bound is.
                Dim targetCol As Integer = lowerBoundCol + (colIndex - 1)
                ' Values beyond the row count are ignored, and a short column leaves the remaining
                ' rows with their old values. Example: 5 rows and 3 values overwrite rows 1 to 3
                ' only.
                Dim copyCount As Integer = Math.Min(columnValues.Count, rowCount)

                For j As Integer = 0 To copyCount - 1
                    resultArray.SetValue(columnValues(j), lowerBoundRow + j, targetCol)
                Next

                Return resultArray
            Catch ex As Exception
                Throw New Exception($"SetColumn error: {ex.Message}")
            End Try
        End Function
        ''' <summary>
        ''' Returns a new array with count columns inserted before the 1-based position colIndex.
        ''' Passing colCount + 1 or -1 appends the new columns after the last one.
        ''' </summary>
        Public Function InsertColumns(ByRef arr As Object, colIndex As Integer, count As Integer, Optional fillValue As Object = Nothing) As Object Implements IArrayCOM.InsertColumns
            Try
                Dim _srcArr As Array = TryCast(arr, Array)
                If _srcArr Is Nothing OrElse _srcArr.Rank <> 2 Then
                    Throw New ArgumentException("输入必须是二维数组")
                End If
                If count <= 0 Then
                    Throw New ArgumentException("插入列数必须大于0")
                End If

                Dim lowerBoundRow As Integer = _srcArr.GetLowerBound(0)
                Dim upperBoundRow As Integer = _srcArr.GetUpperBound(0)
                Dim lowerBoundCol As Integer = _srcArr.GetLowerBound(1)
                Dim upperBoundCol As Integer = _srcArr.GetUpperBound(1)

                Dim rowCount As Integer = upperBoundRow - lowerBoundRow + 1
                Dim colCount As Integer = upperBoundCol - lowerBoundCol + 1
                Dim newColCount As Integer = colCount + count

                Dim insertIdx As Integer
                If colIndex = -1 Then
                    insertIdx = colCount
                Else
                    If colIndex < 1 OrElse colIndex > colCount + 1 Then
                        Throw New ArgumentOutOfRangeException($"插入位置必须在 1 到 {colCount + 1} 之间，或使用 -1 表示末尾")
                    End If
                    ' insertIdx is the 0-based count of original columns that stay to the left of
                    ' the inserted block.
                    insertIdx = colIndex - 1
                End If

                ' There is one fill value per row, and every inserted column in that row gets the
                ' same value. A list therefore fills down the rows rather than across the new
                ' columns.
                Dim fillArray As Object() = NormalizeFillByRow(fillValue, rowCount)
                ' The result keeps the source's lower bounds in both dimensions.
                Dim result As Array = Array.CreateInstance(GetType(Object), New Integer() {rowCount, newColCount}, New Integer() {lowerBoundRow, lowerBoundCol})

                For r As Integer = 0 To rowCount - 1
                    Dim srcRow As Integer = lowerBoundRow + r

                    ' Each row is built in three passes: columns left of insertIdx keep their
                    ' place, the inserted block follows, and the rest shift right by count.
                    ' Example: 3 columns, colIndex 2 and count 2 give old column 1, then two fill
                    ' columns, then old columns 2 and 3 as new columns 4 and 5.
                    For c As Integer = 0 To insertIdx - 1
                        If c < colCount Then
                            Dim srcCol As Integer = lowerBoundCol + c
                            Dim destCol As Integer = lowerBoundCol + c
                            result.SetValue(_srcArr.GetValue(srcRow, srcCol), srcRow, destCol)
                        End If
                    Next

                    For c As Integer = 0 To count - 1
                        Dim destCol As Integer = lowerBoundCol + insertIdx + c
                        result.SetValue(fillArray(r), srcRow, destCol)
                    Next

                    For c As Integer = insertIdx To colCount - 1
                        Dim srcCol As Integer = lowerBoundCol + c
                        Dim destCol As Integer = lowerBoundCol + c + count
                        result.SetValue(_srcArr.GetValue(srcRow, srcCol), srcRow, destCol)
                    Next
                Next

                Return result
            Catch ex As Exception
                Throw New Exception($"InsertColumns error: {ex.Message}")
            End Try
        End Function
        ''' <summary>
        ''' Row counterpart of InsertColumns: count rows are inserted before the 1-based rowIndex.
        ''' Passing -1 or rowCount + 1 appends, and the source's lower bounds are kept.
        ''' </summary>
        Public Function InsertRows(ByRef arr As Object, rowIndex As Integer, count As Integer, Optional fillValue As Object = Nothing) As Object Implements IArrayCOM.InsertRows
            Try
                Dim _srcArr As Array = TryCast(arr, Array)
                If _srcArr Is Nothing OrElse _srcArr.Rank <> 2 Then
                    Throw New ArgumentException("输入必须是二维数组")
                End If
                If count <= 0 Then
                    Throw New ArgumentException("插入行数必须大于0")
                End If

                Dim lowerBoundRow As Integer = _srcArr.GetLowerBound(0)
                Dim upperBoundRow As Integer = _srcArr.GetUpperBound(0)
                Dim lowerBoundCol As Integer = _srcArr.GetLowerBound(1)
                Dim upperBoundCol As Integer = _srcArr.GetUpperBound(1)

                Dim rowCount As Integer = upperBoundRow - lowerBoundRow + 1
                Dim colCount As Integer = upperBoundCol - lowerBoundCol + 1
                Dim newRowCount As Integer = rowCount + count

                Dim insertIdx As Integer
                If rowIndex = -1 Then
                    insertIdx = rowCount
                Else
                    If rowIndex < 1 OrElse rowIndex > rowCount + 1 Then
                        Throw New ArgumentOutOfRangeException($"插入位置必须在 1 到 {rowCount + 1} 之间，或使用 -1 表示末尾")
                    End If
                    insertIdx = rowIndex - 1
                End If

                ' There is one fill value per column, so the inserted rows are all identical and a
                ' list fills across the columns.
                Dim fillArray As Object() = NormalizeFillByCol(fillValue, colCount)
                Dim result As Array = Array.CreateInstance(GetType(Object), New Integer() {newRowCount, colCount}, New Integer() {lowerBoundRow, lowerBoundCol})

                ' Works column by column: rows before insertIdx stay, the filled rows follow, and
                ' the rest move down by count. Example: 4 rows, rowIndex 1 and count 1 put the
                ' fill row first and shift old rows 1 to 4 into positions 2 to 5.
                For col As Integer = 0 To colCount - 1
                    Dim lCol As Integer = lowerBoundCol + col

                    For r As Integer = 0 To insertIdx - 1
                        If r < rowCount Then
                            Dim srcRow As Integer = lowerBoundRow + r
                            Dim destRow As Integer = lowerBoundRow + r
                            result.SetValue(_srcArr.GetValue(srcRow, lCol), destRow, lCol)
                        End If
                    Next

                    For r As Integer = 0 To count - 1
                        Dim destRow As Integer = lowerBoundRow + insertIdx + r
                        result.SetValue(fillArray(col), destRow, lCol)
                    Next

                    For r As Integer = insertIdx To rowCount - 1
                        Dim srcRow As Integer = lowerBoundRow + r
                        Dim destRow As Integer = lowerBoundRow + r + count
                        result.SetValue(_srcArr.GetValue(srcRow, lCol), destRow, lCol)
                    Next
                Next

                Return result
            Catch ex As Exception
                Throw New Exception($"InsertRows error: {ex.Message}")
            End Try
        End Function
        ''' <summary>
        ''' Expands fillValue into exactly rowCount values. Nothing gives all Nothing. A ListCOM, a
        ''' one-dimensional array or a two-dimensional array (read row by row) is repeated
        ''' cyclically. Any other value, including an array of higher rank, is used as it is for
        ''' every row.
        ''' </summary>
        Private Function NormalizeFillByRow(fillValue As Object, rowCount As Integer) As Object()
            Dim result(rowCount - 1) As Object
            If fillValue Is Nothing Then Return result

            Dim list As Object() = Nothing

            If TypeOf fillValue Is ListCOM.ListCOM Then
                Dim lc As ListCOM.ListCOM = CType(fillValue, ListCOM.ListCOM)
                Dim n As Integer = lc.Count
                ReDim list(n - 1)
                For i As Integer = 0 To n - 1
                    list(i) = lc.Item(i)
                Next

            ElseIf TypeOf fillValue Is Array Then
                Dim arr As Array = CType(fillValue, Array)
                If arr.Rank = 2 Then
                    list = Flatten2DToOneD(arr)
                ElseIf arr.Rank = 1 Then
                    Dim lb As Integer = arr.GetLowerBound(0)
                    Dim ub As Integer = arr.GetUpperBound(0)
                    ReDim list(ub - lb)
                    For i As Integer = 0 To ub - lb
                        list(i) = arr.GetValue(lb + i)
                    Next
                End If
            End If

            ' An empty list leaves the fill as the original argument, so each slot receives that
            ' empty array or list itself.
            If list Is Nothing OrElse list.Length = 0 Then
                For i As Integer = 0 To rowCount - 1
                    result(i) = fillValue
                Next
            Else
                For i As Integer = 0 To rowCount - 1
                    ' Cycling example: values a and b with rowCount 5 give a, b, a, b, a. With
                    ' more values than rows, the extra values are unused.
                    result(i) = list(i Mod list.Length)
                Next
            End If

            Return result
        End Function
        ''' <summary>
        ''' Same expansion as NormalizeFillByRow, but sized to colCount for the inserted rows; a 2D
        ''' fill is likewise flattened row by row before cycling.
        ''' </summary>
        Private Function NormalizeFillByCol(fillValue As Object, colCount As Integer) As Object()
            Dim result(colCount - 1) As Object
            If fillValue Is Nothing Then Return result

            Dim list As Object() = Nothing

            If TypeOf fillValue Is ListCOM.ListCOM Then
                Dim lc As ListCOM.ListCOM = CType(fillValue, ListCOM.ListCOM)
                Dim n As Integer = lc.Count
                ReDim list(n - 1)
                For i As Integer = 0 To n - 1
                    list(i) = lc.Item(i)
                Next

            ElseIf TypeOf fillValue Is Array Then
                Dim arr As Array = CType(fillValue, Array)
                If arr.Rank = 2 Then
                    list = Flatten2DToOneD(arr)
                ElseIf arr.Rank = 1 Then
                    Dim lb As Integer = arr.GetLowerBound(0)
                    Dim ub As Integer = arr.GetUpperBound(0)
                    ReDim list(ub - lb)
                    For i As Integer = 0 To ub - lb
                        list(i) = arr.GetValue(lb + i)
                    Next
                End If
            End If

            If list Is Nothing OrElse list.Length = 0 Then
                For i As Integer = 0 To colCount - 1
                    result(i) = fillValue
                Next
            Else
                For i As Integer = 0 To colCount - 1
                    result(i) = list(i Mod list.Length)
                Next
            End If

            Return result
        End Function
        ''' <summary>
        ''' Copies a two-dimensional array of any lower bounds into a zero-based one-dimensional
        ''' array in row-major order. Example: a 2×3 array gives the first row's three values
        ''' followed by the second row's three.
        ''' </summary>
        Private Function Flatten2DToOneD(srcArr As Array) As Object()
            Dim lowR As Integer = srcArr.GetLowerBound(0)
            Dim rowCnt As Integer = srcArr.GetUpperBound(0) - lowR + 1
            Dim lowC As Integer = srcArr.GetLowerBound(1)
            Dim colCnt As Integer = srcArr.GetUpperBound(1) - lowC + 1
            Dim totalCnt As Integer = rowCnt * colCnt

            Dim result(totalCnt - 1) As Object
            Dim idx As Integer = 0

            For r As Integer = 0 To rowCnt - 1
                For c As Integer = 0 To colCnt - 1
                    result(idx) = srcArr.GetValue(lowR + r, lowC + c)
                    idx += 1
                Next
            Next

            Return result
        End Function
        ''' <summary>
        ''' Returns a copy of arr with one 1-based row overwritten by the values of a
        ''' one-dimensional array; unlike SetColumn, this method does not accept a ListCOM.
        ''' </summary>
        Public Function SetRow(ByRef arr As Object, rowIndex As Integer, rowData As Object) As Object Implements IArrayCOM.SetRow
            Try
                Dim _srcArr As Array = TryCast(arr, Array)
                If _srcArr Is Nothing OrElse _srcArr.Rank <> 2 Then
                    Throw New ArgumentException("输入必须是二维数组")
                End If

                Dim rowArray As Array = TryCast(rowData, Array)
                If rowArray Is Nothing OrElse rowArray.Rank <> 1 Then
                    Throw New ArgumentException("行数据必须是一维数组")
                End If

                Dim lowerBoundRow As Integer = _srcArr.GetLowerBound(0)
                Dim upperBoundRow As Integer = _srcArr.GetUpperBound(0)
                Dim lowerBoundCol As Integer = _srcArr.GetLowerBound(1)
                Dim upperBoundCol As Integer = _srcArr.GetUpperBound(1)
                Dim rowCount As Integer = upperBoundRow - lowerBoundRow + 1
                Dim colCount As Integer = upperBoundCol - lowerBoundCol + 1

                If rowIndex < 1 OrElse rowIndex > rowCount Then
                    Throw New ArgumentOutOfRangeException($"行索引必须在1到{rowCount}之间")
                End If

                Dim resultArray As Array = CType(_srcArr.Clone(), Array)
                Dim targetRow As Integer = lowerBoundRow + (rowIndex - 1)
                ' Surplus values are ignored, and a short row leaves the remaining columns
                ' unchanged. Reading starts at rowData's own lower bound, so a 1-based array fills
                ' from its first element.
                Dim copyCount As Integer = Math.Min(rowArray.Length, colCount)
                Dim rowLower As Integer = rowArray.GetLowerBound(0)

                For i As Integer = 0 To copyCount - 1
                    Dim value As Object = GetArrayValueSafely(rowArray, rowLower + i, -1)
                    resultArray.SetValue(value, targetRow, lowerBoundCol + i)
                Next

                Return resultArray
            Catch ex As Exception
                Throw New Exception($"SetRow error: {ex.Message}")
            End Try
        End Function
        ''' <summary>
        ''' Returns a new array without the given 1-based row. The result is indexed from 1 in both
        ''' dimensions whatever the source's bounds, and elements are read through
        ''' GetArrayValueSafely.
        ''' </summary>
        Public Function RemoveRow(ByRef arr As Object, rowIndex As Integer) As Object Implements IArrayCOM.RemoveRow
            Try
                Dim srcArr As Array = TryCast(arr, Array)
                If srcArr Is Nothing OrElse srcArr.Rank <> 2 Then
                    Throw New ArgumentException("输入必须是二维数组")
                End If

                Dim lowerBoundRow As Integer = srcArr.GetLowerBound(0)
                Dim upperBoundRow As Integer = srcArr.GetUpperBound(0)
                Dim lowerBoundCol As Integer = srcArr.GetLowerBound(1)
                Dim upperBoundCol As Integer = srcArr.GetUpperBound(1)
                Dim rowCount As Integer = upperBoundRow - lowerBoundRow + 1
                Dim colCount As Integer = upperBoundCol - lowerBoundCol + 1

                If rowIndex < 1 OrElse rowIndex > rowCount Then
                    Throw New ArgumentOutOfRangeException($"行索引必须在1到{rowCount}之间")
                End If

                ' Removing the only row yields an array with zero rows but the original column
                ' count.
                If rowCount <= 1 Then
                    Return Create1Based2DArray(0, colCount, False)
                End If

                Dim resultArray As Array = Create1Based2DArray(rowCount - 1, colCount, False)
                Dim newR As Integer = 1
                ' newR advances only for kept rows, which closes the gap. Example: 4 rows and
                ' rowIndex 2 turn source rows 1, 3 and 4 into result rows 1, 2 and 3.
                For oldR As Integer = lowerBoundRow To upperBoundRow
                    Dim relR As Integer = oldR - lowerBoundRow + 1
                    If relR <> rowIndex Then
                        For oldC As Integer = 0 To colCount - 1
                            Dim oldValue As Object = GetArrayValueSafely(srcArr, oldR, lowerBoundCol + oldC)
                            resultArray.SetValue(oldValue, newR, oldC + 1)
                        Next
                        newR += 1
                    End If
                Next

                Return resultArray
            Catch ex As Exception
                Throw New Exception($"RemoveRow error: {ex.Message}")
            End Try
        End Function
        ''' <summary>
        ''' Removes several 1-based rows at once. The result is indexed from 1 and keeps the
        ''' remaining rows in their original order.
        ''' </summary>
        Public Function RemoveRows(ByRef arr As Object, rowIndices As Object) As Object Implements IArrayCOM.RemoveRows
            Try
                Dim srcArr As Array = TryCast(arr, Array)
                If srcArr Is Nothing OrElse srcArr.Rank <> 2 Then
                    Throw New ArgumentException("输入必须是二维数组")
                End If

                Dim indicesArray As Array = TryCast(rowIndices, Array)
                If indicesArray Is Nothing Then
                    Throw New ArgumentException("行索引必须是一维数组")
                End If

                Dim rowsToRemove As New HashSet(Of Integer)
                For i As Integer = indicesArray.GetLowerBound(0) To indicesArray.GetUpperBound(0)
                    ' CInt rounds fractional entries and throws on entries that cannot convert,
                    ' which the Catch reports as a RemoveRows error. The HashSet collapses
                    ' duplicates.
                    Dim rowIdx As Integer = CInt(indicesArray.GetValue(i))
                    rowsToRemove.Add(rowIdx)
                Next

                Dim lowerBoundRow As Integer = srcArr.GetLowerBound(0)
                Dim upperBoundRow As Integer = srcArr.GetUpperBound(0)
                Dim lowerBoundCol As Integer = srcArr.GetLowerBound(1)
                Dim upperBoundCol As Integer = srcArr.GetUpperBound(1)
                Dim rowCount As Integer = upperBoundRow - lowerBoundRow + 1
                Dim colCount As Integer = upperBoundCol - lowerBoundCol + 1
                ' Positions outside 1..rowCount are dropped instead of raising errors. Example: 5
                ' rows and indices 2, 2 and 7 remove only row 2 and leave 4 rows.
                rowsToRemove.RemoveWhere(Function(x) x < 1 OrElse x > rowCount)
                Dim remainingRows As Integer = rowCount - rowsToRemove.Count

                ' Removing every row gives a zero-row array that keeps all the columns.
                If remainingRows <= 0 Then
                    Return Create1Based2DArray(0, colCount, False)
                End If

                Dim resultArray As Array = Create1Based2DArray(remainingRows, colCount, False)
                Dim newR As Integer = 1
                For oldR As Integer = 1 To rowCount
                    If Not rowsToRemove.Contains(oldR) Then
                        For oldC As Integer = 0 To colCount - 1
                            Dim oldValue As Object = GetArrayValueSafely(srcArr, lowerBoundRow + oldR - 1, lowerBoundCol + oldC)
                            resultArray.SetValue(oldValue, newR, oldC + 1)
                        Next
                        newR += 1
                    End If
                Next

                Return resultArray
            Catch ex As Exception
                Throw New Exception($"RemoveRows error: {ex.Message}")
            End Try
        End Function
        ''' <summary>
        ''' Column counterpart of RemoveRow: the result is indexed from 1 and lacks the given
        ''' 1-based column.
        ''' </summary>
        Public Function RemoveColumn(ByRef arr As Object, colIndex As Integer) As Object Implements IArrayCOM.RemoveColumn
            Try
                Dim srcArr As Array = TryCast(arr, Array)
                If srcArr Is Nothing OrElse srcArr.Rank <> 2 Then
                    Throw New ArgumentException("输入必须是二维数组")
                End If

                Dim lowerBoundRow As Integer = srcArr.GetLowerBound(0)
                Dim upperBoundRow As Integer = srcArr.GetUpperBound(0)
                Dim lowerBoundCol As Integer = srcArr.GetLowerBound(1)
                Dim upperBoundCol As Integer = srcArr.GetUpperBound(1)
                Dim rowCount As Integer = upperBoundRow - lowerBoundRow + 1
                Dim colCount As Integer = upperBoundCol - lowerBoundCol + 1

                If colIndex < 1 OrElse colIndex > colCount Then
                    Throw New ArgumentOutOfRangeException($"列索引必须在1到{colCount}之间")
                End If

                ' Removing the only column yields rowCount rows and zero columns.
                If colCount <= 1 Then
                    Return Create1Based2DArray(rowCount, 0, False)
                End If

                Dim resultArray As Array = Create1Based2DArray(rowCount, colCount - 1, False)
                For r As Integer = 0 To rowCount - 1
                    Dim newC As Integer = 1
                    For c As Integer = 0 To colCount - 1
                        Dim oldColIndex As Integer = c + 1
                        ' newC advances only for kept columns. Example: with 4 columns and
                        ' colIndex 3, old columns 1, 2 and 4 become 1, 2 and 3.
                        If oldColIndex <> colIndex Then
                            Dim oldValue As Object = GetArrayValueSafely(srcArr, lowerBoundRow + r, lowerBoundCol + c)
                            resultArray.SetValue(oldValue, r + 1, newC)
                            newC += 1
                        End If
                    Next
                Next

                Return resultArray
            Catch ex As Exception
                Throw New Exception($"RemoveColumn error: {ex.Message}")
            End Try
        End Function
        ''' <summary>
        ''' Removes several 1-based columns. As in RemoveRows, duplicates collapse, entries are
        ''' rounded by CInt, and positions outside 1..colCount are ignored.
        ''' </summary>
        Public Function RemoveColumns(ByRef arr As Object, colIndices As Object) As Object Implements IArrayCOM.RemoveColumns
            Try
                Dim srcArr As Array = TryCast(arr, Array)
                If srcArr Is Nothing OrElse srcArr.Rank <> 2 Then
                    Throw New ArgumentException("输入必须是二维数组")
                End If

                Dim indicesArray As Array = TryCast(colIndices, Array)
                If indicesArray Is Nothing Then
                    Throw New ArgumentException("列索引必须是一维数组")
                End If

                Dim colsToRemove As New HashSet(Of Integer)
                For i As Integer = indicesArray.GetLowerBound(0) To indicesArray.GetUpperBound(0)
                    Dim colIdx As Integer = CInt(indicesArray.GetValue(i))
                    colsToRemove.Add(colIdx)
                Next

                Dim lowerBoundRow As Integer = srcArr.GetLowerBound(0)
                Dim upperBoundRow As Integer = srcArr.GetUpperBound(0)
                Dim lowerBoundCol As Integer = srcArr.GetLowerBound(1)
                Dim upperBoundCol As Integer = srcArr.GetUpperBound(1)
                Dim rowCount As Integer = upperBoundRow - lowerBoundRow + 1
                Dim colCount As Integer = upperBoundCol - lowerBoundCol + 1
                colsToRemove.RemoveWhere(Function(x) x < 1 OrElse x > colCount)
                Dim remainingCols As Integer = colCount - colsToRemove.Count

                ' Removing every column gives rowCount rows and zero columns.
                If remainingCols <= 0 Then
                    Return Create1Based2DArray(rowCount, 0, False)
                End If

                Dim resultArray As Array = Create1Based2DArray(rowCount, remainingCols, False)
                For r As Integer = 0 To rowCount - 1
                    Dim newC As Integer = 1
                    For oldC As Integer = 1 To colCount
                        If Not colsToRemove.Contains(oldC) Then
                            Dim oldValue As Object = GetArrayValueSafely(srcArr, lowerBoundRow + r, lowerBoundCol + oldC - 1)
                            resultArray.SetValue(oldValue, r + 1, newC)
                            newC += 1
                        End If
                    Next
                Next

                Return resultArray
            Catch ex As Exception
                Throw New Exception($"RemoveColumns error: {ex.Message}")
            End Try
        End Function
        ''' <summary>
        ''' Stacks arrayBottom below arrayTop into a new zero-based array. The method returns
        ''' Nothing when either input is missing or when their column counts differ.
        ''' </summary>
        Function Concat2DArrayVertical(arrayTop As Object(,), arrayBottom As Object(,), Optional 纵向扩展 As String = "") As Object(,) Implements IArrayCOM.Concat2DArrayVertical
            If arrayTop Is Nothing OrElse arrayBottom Is Nothing Then
                Return Nothing
            End If

            If arrayTop.GetLength(1) <> arrayBottom.GetLength(1) Then
                Return Nothing
            End If

            Dim totalRows As Integer = arrayTop.GetLength(0) + arrayBottom.GetLength(0)
            Dim cols As Integer = arrayTop.GetLength(1)
            Dim result(totalRows - 1, cols - 1) As Object

            ' Array.Copy treats a multi-dimensional array as one row-major sequence, so with equal
            ' column counts a flat copy lays the rows end to end. Example: a 2×3 top fills flat
            ' positions 0 to 5 (rows 0 and 1), and a 1×3 bottom then fills positions 6 to 8, which
            ' is row 2.
            Array.Copy(arrayTop, result, arrayTop.Length)
            Array.Copy(arrayBottom, arrayBottom.GetLowerBound(0), result, arrayTop.Length, arrayBottom.Length)

            Return result
        End Function
    End Class
End Namespace
