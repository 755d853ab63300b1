' Extends the partial ListCOM with in-place sorting, binary search and bulk insertion from arrays,
' other lists, comma-separated strings, single values and a worksheet selection. Every change to
' the backing _list, and every search of it, happens inside SyncLock _sync. Most sort and add
' calls return Me so they can be chained. The bulk adders first build a separate candidate list
' outside the lock and apply trimming, empty removal, de-duplication or stepping to it, then
' append it in one locked step and raise ItemAdded for each new element afterwards. The small
' Convert helpers turn omitted COM arguments (Nothing or Missing) into defaults before any sorting
' work starts.
Imports VelreDex.ArrayCOM
Imports VelreDex.RangeCOM
Imports VelreDex.ApiHelper

Namespace ListCOM

    Partial Public Class ListCOM
        Implements IListCOM, System.Collections.IEnumerable

#Region "排序"


        ''' <summary>
        ''' Sorts the backing list in place with the caller's comparer wrapped by
        ''' VbaComparerAdapter, holding _sync so other locked members never see a half-sorted list.
        ''' </summary>
        Public Function Sort(ByVal comparer As Object) As ListCOM Implements IListCOM.Sort
            SyncLock _sync
                _list.Sort(New VbaComparerAdapter(comparer))
            End SyncLock
            Return Me
        End Function


        Public Function Sort(ByVal comparer As Object, ByVal descending As Object) As ListCOM Implements IListCOM.Sort

            ' ConvertToBool maps an omitted or unconvertible flag to False, so passing nothing or
            ' the text "yes" sorts ascending, while True or any nonzero number sorts descending.
            Dim isReverse As Boolean = ConvertToBool(descending, False)

            SyncLock _sync
                If isReverse Then
                    ' Descending order comes from wrapping the adapted comparer in
                    ' ReverseComparerAdapter rather than reversing the list after sorting.
                    _list.Sort(New ReverseComparerAdapter(New VbaComparerAdapter(comparer)))
                Else
                    _list.Sort(New VbaComparerAdapter(comparer))
                End If
            End SyncLock

            Return Me

        End Function

        ''' <summary>
        ''' Passes Nothing as the comparer; what a missing comparer means is left to
        ''' VbaComparerAdapter.
        ''' </summary>
        Public Function SortDescending() As ListCOM Implements IListCOM.SortDescending
            Return Me.Sort(Nothing, True)
        End Function

        Public Function SortDescending(ByVal comparer As Object) As ListCOM Implements IListCOM.SortDescending
            Return Me.Sort(comparer, True)
        End Function

        ''' <summary>
        ''' Delegates with the ascending flag.
        ''' </summary>
        Public Function SortOn(ByVal keySelector As Object) As ListCOM Implements IListCOM.SortOn
            Return SortOn(keySelector, False)
        End Function

        Public Function SortOn(ByVal keySelector As Object, ByVal descending As Object) As ListCOM Implements IListCOM.SortOn

            Dim isReverse As Boolean = ConvertToBool(descending, False)
            ' A missing keySelector becomes Nothing, which selects the plain default-comparer sort
            ' below.
            Dim propName As String = ConvertToString(keySelector, Nothing)

            SyncLock _sync
                If String.IsNullOrEmpty(propName) Then
                    Try
                        ' The default sort throws InvalidOperationException when elements cannot
                        ' be compared with each other; it is rethrown as NotSupportedException
                        ' whose message reports mixed or non-comparable items.
                        _list.Sort()
                    Catch ex As InvalidOperationException
                        Throw New NotSupportedException("无法对混合类型或不可比较对象排序。")
                    End Try
                Else
                    ' PropertyComparer receives both the name and the direction, so key lookup and
                    ' reversal both happen inside the comparer.
                    _list.Sort(New PropertyComparer(propName, isReverse))
                End If
            End SyncLock

            Return Me

        End Function


        ''' <summary>
        ''' Shorthand that sorts ascending with no key selector, passing textFunc and its parameter
        ''' on to the comparer.
        ''' </summary>
        Public Function SortBy(ByVal textFunc As String, ByVal textFuncParam As Object) As ListCOM Implements IListCOM.SortBy
            Return SortBy(Nothing, textFunc, textFuncParam, False)
        End Function

        Public Function SortBy(ByVal keySelector As Object, ByVal textFunc As String, ByVal textFuncParam As Object, ByVal descending As Object) As ListCOM Implements IListCOM.SortBy

            Dim isReverse As Boolean = ConvertToBool(descending, False)
            Dim propName As String = ConvertToString(keySelector, Nothing)
            ' An omitted textFunc becomes an empty string, while propName stays Nothing when no
            ' key is given.
            Dim funcName As String = ConvertToString(textFunc, "")

            SyncLock _sync
                ' TextTransformComparer takes the key, function name, parameter and direction
                ' together, so the whole ordering rule lives in that one comparer.
                _list.Sort(New TextTransformComparer(propName, funcName, textFuncParam, isReverse))
            End SyncLock

            Return Me
        End Function

        ''' <summary>
        ''' True for Nothing, for the Missing marker that COM interop passes for an omitted optional
        ''' argument, or for an empty string; any other value, including whitespace, counts as
        ''' present.
        ''' </summary>
        Private Shared Function IsMissingOrEmpty(ByVal value As Object) As Boolean
            If value Is Nothing Then Return True
            If TypeOf value Is System.Reflection.Missing Then Return True
            If TypeOf value Is String AndAlso String.IsNullOrEmpty(CStr(value)) Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Convert.ToBoolean accepts Booleans, numbers (0 is False, anything else True) and the
        ''' strings "True"/"False" in any case; any exception, such as FormatException for the text
        ''' "1", yields defaultValue.
        ''' </summary>
        Private Shared Function ConvertToBool(ByVal value As Object, ByVal defaultValue As Boolean) As Boolean
            If value Is Nothing OrElse TypeOf value Is System.Reflection.Missing Then Return defaultValue
            Try
                Return Convert.ToBoolean(value)
            Catch ex As Exception
                Return defaultValue
            End Try
        End Function

        ''' <summary>
        ''' Same pattern for text: Nothing and Missing give defaultValue, and a failed conversion
        ''' also falls back to it.
        ''' </summary>
        Private Shared Function ConvertToString(ByVal value As Object, ByVal defaultValue As String) As String
            If value Is Nothing OrElse TypeOf value Is System.Reflection.Missing Then Return defaultValue
            Try
                Return Convert.ToString(value)
            Catch ex As Exception
                Return defaultValue
            End Try
        End Function
#End Region


#Region "二分查找"


        ''' <summary>
        ''' Uses the list's default comparison, so the list must already be sorted by that same
        ''' ordering; a negative result is the bitwise complement of where the item would be
        ''' inserted.
        ''' </summary>
        Public Function BinarySearch(ByVal item As Object) As Integer Implements IListCOM.BinarySearch

            SyncLock _sync
                Return _list.BinarySearch(item)
            End SyncLock

        End Function

        '调用前必须排序,不然返回的不是正确值,需要自己排序
        Public Function BinarySearch(ByVal index As Integer, ByVal count As Integer, ByVal item As Object, ByVal comparer As Object) As Integer Implements IListCOM.BinarySearch

            SyncLock _sync
                ' Searches only count elements starting at index, using the adapted comparer,
                ' which must match the ordering that range was sorted with.
                Return _list.BinarySearch(index, count, item, New VbaComparerAdapter(comparer))
            End SyncLock

        End Function


#End Region

#Region "添加元素AddRange扩展"

        ''' <summary>
        ''' 支持一维二维数组,ListCOM,逗号分隔的字符串,单值
        ''' </summary>
        Public Function AddRange(ByVal items As Object, Optional ByVal trimItems As Boolean = False, Optional ByVal removeEmpty As Boolean = False, Optional ByVal Distinct As Boolean = False, Optional ByVal colIndex As Integer = 0, Optional 支持一维二维数组_ListCOM_逗号分隔字符串_单值 As String = "") As ListCOM Implements IListCOM.AddRange

            ' src ends up as a zero-based Object() whatever the input shape, so the filtering loop
            ' below handles a single form.
            Dim src As Object() = Nothing

            ' 或者另一个ListCOM
            If TypeOf items Is ListCOM Then
                ' Another ListCOM contributes whatever its Values(0) returns, which must be
                ' castable to Object(); any other shape throws InvalidCastException.
                src = CType(CType(items, ListCOM).Values(0), Object())

                ' Object() （VBA Array）
            ElseIf TypeOf items Is Array Then
                Dim arr As Array = CType(items, Array)

                ' Worksheet-style arrays may start at 1 in both dimensions, so every index comes
                ' from GetLowerBound/GetUpperBound rather than being assumed to be 0.
                If arr.Rank = 2 Then
                    ' 二维数组处理
                    Dim rowLBound As Integer = arr.GetLowerBound(0)
                    Dim rowUBound As Integer = arr.GetUpperBound(0)
                    Dim colLBound As Integer = arr.GetLowerBound(1)
                    Dim colUBound As Integer = arr.GetUpperBound(1)

                    Dim rows = rowUBound - rowLBound + 1
                    Dim cols = colUBound - colLBound + 1

                    ' colIndex counts from 1 whatever the array's own bounds: with columns 1..3
                    ' and colIndex 2 the real index is 1 + 2 - 1 = 2; with columns 0..2 it is 0 +
                    ' 2 - 1 = 1.
                    If colIndex > 0 Then
                        ' 指定列, colIndex 基于 1,转换为实际索引
                        Dim actualColIndex = colLBound + colIndex - 1
                        If actualColIndex < colLBound OrElse actualColIndex > colUBound Then
                            Throw New ArgumentException($"colIndex={colIndex} 超出范围，二维数组列范围为 1~{cols}")
                        End If
                        ' One value per row is taken from the chosen column, so a 4x3 array yields
                        ' 4 values.
                        ReDim src(0 To rows - 1)
                        Dim k As Integer = 0
                        For i = rowLBound To rowUBound
                            src(k) = arr.GetValue(i, actualColIndex)
                            k += 1
                        Next
                    Else
                        ' 展开整个二维数组
                        ReDim src(0 To rows * cols - 1)
                        ' Without colIndex the array is flattened row by row: a 2x3 array becomes
                        ' six values ordered r1c1, r1c2, r1c3, r2c1, r2c2, r2c3.
                        Dim idx = 0
                        For r = rowLBound To rowUBound
                            For c = colLBound To colUBound
                                src(idx) = arr.GetValue(r, c)
                                idx += 1
                            Next
                        Next
                    End If
                ElseIf arr.Rank = 1 Then
                    ' A one-dimensional array is copied to zero-based positions, so bounds 1..5
                    ' become indexes 0..4.
                    Dim lBound As Integer = arr.GetLowerBound(0)
                    Dim uBound As Integer = arr.GetUpperBound(0)
                    ReDim src(0 To uBound - lBound)
                    Dim idx = 0
                    For i = lBound To uBound
                        src(idx) = arr.GetValue(i)
                        idx += 1
                    Next
                Else
                    ' Arrays of rank three or more are rejected.
                    Throw New ArgumentException("items 必须是 Object()、Object(,) 或 ListCOM")
                End If


            ElseIf IsScalarValue(items) Then
                ' 1. 先处理逗号分隔
                If TypeOf items Is String Then
                    Dim strItem As String = CStr(items)
                    ' Split keeps empty pieces and spaces: "a, b,,c" gives "a", " b", "" and "c",
                    ' which trimItems and removeEmpty can then clean up.
                    If strItem.Contains(",") Then
                        Dim arr() As String = strItem.Split(","c)
                        ReDim src(0 To arr.Length - 1)
                        For i = 0 To arr.Length - 1
                            src(i) = arr(i)
                        Next
                    Else
                        ' A string with no comma is added whole, as is any other scalar below.
                        ReDim src(0)
                        src(0) = items
                    End If
                Else
                    ReDim src(0)
                    src(0) = items
                End If
            Else
                ' Anything that is neither a ListCOM, an array nor a value accepted by
                ' IsScalarValue is refused.
                Throw New ArgumentException("items 必须是 Object()、Object(,) 或 ListCOM")

            End If

            Dim filtered As New List(Of Object)(src.Length)
            ' existing holds only values kept during this call, so de-duplication checks against
            ' this batch, not against what the list already contains.
            Dim existing As New List(Of Object)()

            For Each raw In src
                Dim val = raw

                ' Trimming runs before the empty check, so "   " becomes "" and is dropped when
                ' removeEmpty is also set.
                If trimItems AndAlso TypeOf val Is String Then
                    val = DirectCast(val, String).Trim()
                End If

                If removeEmpty Then
                    If val Is Nothing Then Continue For
                    If TypeOf val Is String AndAlso String.IsNullOrEmpty(DirectCast(val, String)) Then Continue For
                End If

                ' De-duplication sees the trimmed value and keeps its first occurrence; the match
                ' itself is decided by ContainsInList.
                If Distinct Then
                    If ContainsInList(val, existing) Then Continue For
                    existing.Add(val)
                End If

                filtered.Add(val)
            Next

            ' Captured before appending, so ItemAdded reports the new elements' positions: with 5
            ' existing items and 3 added, events fire for indexes 5, 6 and 7.
            Dim startIndex = Me.Count

            If filtered.Count > 0 Then
                SyncLock _sync
                    ' The whole batch is appended in one locked call; events follow outside the
                    ' lock, in the same order the values were added.
                    _list.AddRange(filtered)
                End SyncLock

                For i = 0 To filtered.Count - 1
                    RaiseEvent ItemAdded(startIndex + i, filtered(i))
                Next
            End If

            Return Me
        End Function

        Public Function AddRangeCX(ByVal items As Object, Optional ByVal trimItems As Boolean = False, Optional ByVal removeEmpty As Boolean = False, Optional ByVal Distinct As Boolean = False, Optional 支持一维二维数组_ListCOM_逗号分隔字符串_单值 As String = "") As ListCOM Implements IListCOM.AddRangeCX
            ' When ApiHelper._isValid is False, nothing is added here and a new empty ListCOM is
            ' returned instead of Me, so chained calls continue on that new list. When it is True,
            ' colIndex is fixed at 0, so two-dimensional input is always flattened.
            If ApiHelper.ApiHelper._isValid Then
                Return Me.AddRange(items, trimItems, removeEmpty, Distinct, 0, "")
            Else
                Return New ListCOM()
            End If
        End Function

        Public Function AddRange2DArray(ByVal array2D As Object, Optional ByVal byRow As Boolean = True, Optional ByVal trimItems As Boolean = False, Optional ByVal removeEmpty As Boolean = False, Optional ByVal Distinct As Boolean = False) As ListCOM Implements IListCOM.AddRange2DArray
            ' Nothing is a no-op that still returns Me for chaining.
            If array2D Is Nothing Then Return Me

            '' 支持 object[,] 或 object(,)
            Dim arr2D As Object(,) = TryCast(array2D, Object(,))
            ' Arrays that are not already Object(,), such as Double(,), are copied into a
            ' zero-based Object(,) of the same size; non-array or non-rank-2 input throws.
            If arr2D Is Nothing Then
                Dim vbaArr2D As Array = TryCast(array2D, Array)
                If vbaArr2D Is Nothing OrElse vbaArr2D.Rank <> 2 Then
                    Throw New ArgumentException("array2D 必须是二维数组")
                End If
                Dim lowerRow = vbaArr2D.GetLowerBound(0)
                Dim upperRow = vbaArr2D.GetUpperBound(0)
                Dim lowerCol = vbaArr2D.GetLowerBound(1)
                Dim upperCol = vbaArr2D.GetUpperBound(1)
                ' 直接分配大小
                Dim h = upperRow - lowerRow + 1
                Dim w = upperCol - lowerCol + 1
                ' Example: bounds 1..3 by 1..2 give a 3x2 array, and element (1,1) lands at (0,0).
                arr2D = New Object(h - 1, w - 1) {} ' 明确是二维数组
                For r = lowerRow To upperRow
                    For c = lowerCol To upperCol
                        arr2D(r - lowerRow, c - lowerCol) = vbaArr2D.GetValue(r, c)
                    Next
                Next
            End If

            '获取行列的边界
            Dim rowLower = arr2D.GetLowerBound(0)
            Dim rowUpper = arr2D.GetUpperBound(0)
            Dim colLower = arr2D.GetLowerBound(1)
            Dim colUpper = arr2D.GetUpperBound(1)

            Dim rowCount = rowUpper - rowLower + 1
            Dim colCount = colUpper - colLower + 1

            Dim startIndex = Me.Count

            ' 预分配
            Dim candidates As New List(Of Object)(If(byRow, rowCount, colCount))
            ' Each candidate is an Object() holding one whole row or column, so a 3x2 input adds 3
            ' items by row or 2 by column. distinctKeys remembers the text key of every row or
            ' column already accepted in this call.
            Dim distinctKeys As New HashSet(Of String)()

            ' 常规遍历
            If byRow Then
                ' 按行遍历
                For r = rowLower To rowUpper

                    ' 优化：内循环外无过滤时（所有参数均为默认值）直接填充二维数组
                    If Not trimItems AndAlso Not removeEmpty AndAlso Not Distinct Then
                        ' With no filtering requested, each row is copied as is, except that
                        ' DBNull values become Nothing.
                        Dim rowArr = New Object(colCount - 1) {}
                        For c = colLower To colUpper
                            Dim v = arr2D(r, c)
                            rowArr(c - colLower) = If(v Is DBNull.Value, Nothing, v)
                        Next
                        candidates.Add(rowArr)
                        Continue For
                    End If

                    ' The filtered path builds the row value by value: ProcessArrayItem trims
                    ' strings and turns empty ones into Nothing, which IsEmptyValue then drops
                    ' when removeEmpty is set.
                    Dim tempRow As New List(Of Object)(colCount)
                    Dim rowKey As New System.Text.StringBuilder()
                    For c = colLower To colUpper
                        Dim val = arr2D(r, c)
                        val = ProcessArrayItem(val, trimItems, removeEmpty)
                        If removeEmpty AndAlso IsEmptyValue(val) Then Continue For
                        If Distinct Then
                            ' Distinct works at two levels: repeated values inside a row are
                            ' dropped by Object.Equals, and the kept values are joined into a key,
                            ' so {"a", "b", "a"} gives "a|b|".
                            If tempRow.Contains(val) Then Continue For
                            rowKey.Append(If(val, "")).Append("|"c)
                        End If
                        tempRow.Add(val)
                    Next
                    ' A row whose values were all removed is skipped entirely.
                    If removeEmpty AndAlso tempRow.Count = 0 Then Continue For
                    If Distinct Then
                        Dim key = rowKey.ToString()
                        ' A row whose key matches an earlier row is skipped, so rows that reduce
                        ' to the same values in the same order are added once; because the key is
                        ' text, {1} and {"1"} both give "1|" and also match.
                        If distinctKeys.Contains(key) Then Continue For
                        distinctKeys.Add(key)
                    End If
                    candidates.Add(tempRow.ToArray())
                Next
            Else
                ' 按列遍历
                For c = colLower To colUpper

                    ' 优化：内循环外无过滤时（所有参数均为默认值）直接填充二维数组
                    If Not trimItems AndAlso Not removeEmpty AndAlso Not Distinct Then
                        Dim colArr = New Object(rowCount - 1) {}
                        For r = rowLower To rowUpper
                            Dim v = arr2D(r, c)
                            colArr(r - rowLower) = If(v Is DBNull.Value, Nothing, v)
                        Next
                        candidates.Add(colArr)
                        Continue For
                    End If

                    ' Columns mirror the row logic with rows as the inner loop, so each candidate
                    ' holds one column's values from top to bottom.
                    Dim tempCol As New List(Of Object)(rowCount)
                    Dim colKey As New System.Text.StringBuilder()
                    For r = rowLower To rowUpper
                        Dim val = arr2D(r, c)
                        val = ProcessArrayItem(val, trimItems, removeEmpty)
                        If removeEmpty AndAlso IsEmptyValue(val) Then Continue For
                        If Distinct Then
                            If tempCol.Contains(val) Then Continue For
                            colKey.Append(If(val, "")).Append("|"c)
                        End If
                        tempCol.Add(val)
                    Next
                    If removeEmpty AndAlso tempCol.Count = 0 Then Continue For
                    If Distinct Then
                        Dim key = colKey.ToString()
                        If distinctKeys.Contains(key) Then Continue For
                        distinctKeys.Add(key)
                    End If
                    candidates.Add(tempCol.ToArray())
                Next
            End If

            ' ========== 添加数据 ==========
            If candidates.Count > 0 Then
                SyncLock _sync
                    ' Items are added one by one so that each row or column array stays a single
                    ' list element rather than being spread into its values.
                    For Each item As Object In candidates
                        _list.Add(item)
                    Next
                End SyncLock

                ' Same notify-after-append pattern as AddRange, with indexes starting at the old
                ' count.
                For i = 0 To candidates.Count - 1
                    RaiseEvent ItemAdded(startIndex + i, candidates(i))
                Next
            End If

            Return Me
        End Function
        Public Function AddRangeSelection(Optional ByVal appIdentifier As Object = "excel", Optional ByVal byRow As Boolean = True, Optional ByVal trimItems As Boolean = False, Optional ByVal removeEmpty As Boolean = False, Optional ByVal Distinct As Boolean = False) As ListCOM Implements IListCOM.AddRangeSelection
            ' 1. 获取二维数组
            Dim helper As New VelreDex.ExcelHelper.ExcelHelper()
            ' Reads the current selection as a two-dimensional array through ExcelHelper and hands
            ' it to AddRange2DArray with the same options; a Nothing result adds nothing.
            Dim array2D = helper.GetSelection2DArray(appIdentifier, Nothing)
            ' 2. 调用实例方法添加到当前集合
            Return Me.AddRange2DArray(array2D:=array2D, byRow:=byRow, trimItems:=trimItems, removeEmpty:=removeEmpty, Distinct:=Distinct)
        End Function

        Public Function AddSelection(Optional ByVal appIdentifier As Object = "excel", Optional ByVal Distinct As Boolean = False, Optional ByVal step_ As Integer = 1, Optional ByVal colIndex As Integer = 0, Optional ByVal trimItems As Boolean = False, Optional ByVal removeEmpty As Boolean = False) As ListCOM Implements IListCOM.AddSelection
            ' A step below 1 is raised to 1, which keeps every item; a zero step would never
            ' advance the stepping loop below.
            If step_ < 1 Then step_ = 1
            Dim helper As New VelreDex.ExcelHelper.ExcelHelper()
            ' 获取选择区域rng
            Dim rng As RangeCOM.RangeCOM = helper.GetSelection(appIdentifier)
            ' No selection, or an empty one, adds nothing.
            If rng Is Nothing OrElse rng.IsEmptyRange() Then Return Me

            Dim allItems As New List(Of Object)()

            ' --- 获取所有连续区域 ---
            Dim internalRange As Object = rng.GetInternalRange()
            Dim areas As Object = Nothing
            ' Areas is read by late binding on the underlying COM range; any failure leaves areas
            ' as Nothing and falls back to treating the selection as one block.
            Try
                ' 尝试获取 Areas 集合
                areas = internalRange.GetType().InvokeMember("Areas",
     System.Reflection.BindingFlags.GetProperty,
     Nothing, internalRange, Nothing)
            Catch
                ' 获取失败，当作单区域处理（类比VBA的On Error Resume Next）
            End Try

            ' areaCount stays 0 when Count cannot be read, which also leads to the single-block
            ' path.
            Dim areaCount As Integer = 0
            If areas IsNot Nothing Then
                Try
                    areaCount = CInt(areas.GetType().InvokeMember("Count",
     System.Reflection.BindingFlags.GetProperty,
     Nothing, areas, Nothing))
                Catch
                    ' 获取 Count 失败
                End Try
            End If

            ' --- 分多区域：逐个区域读取，拼成最终的 allItems ---
            If areaCount > 1 Then

                ' The Areas collection is indexed from 1, so the loop runs from 1 to areaCount.
                For areaIdx As Integer = 1 To areaCount
                    ' An error while reading one area skips just that area's values; the other
                    ' areas are still collected.
                    Try
                        Dim area As Object = areas.GetType().InvokeMember("Item",
     System.Reflection.BindingFlags.GetProperty,
     Nothing, areas, New Object() {areaIdx})
                        If area Is Nothing Then Continue For
                        Dim areaRng As New RangeCOM.RangeCOM(area)
                        If areaRng.IsEmptyRange() Then Continue For
                        ' With colIndex set, each area is read row by row and only that column is
                        ' kept; otherwise the whole area is read with ToListCOM. Values from all
                        ' areas are concatenated in area order.
                        Dim areaList = If(colIndex > 0, areaRng.ToListCOMByRows().GetColumn(colIndex), areaRng.ToListCOM())
                        If areaList IsNot Nothing Then
                            For i As Integer = 0 To areaList.Count - 1
                                allItems.Add(areaList(i))
                            Next
                        End If
                    Catch ex As Exception
                        ' 单个区域读取失败时跳过
                    End Try
                Next
                ' --- 单区域：跳过区域循环，直接处理 ---
            Else
                ' 单区域：直接处理即可，不需要For循环
                If colIndex > 0 Then
                    ' The single-block path makes the same column-or-whole choice on the selection
                    ' itself.
                    Dim list2d = rng.ToListCOMByRows()
                    If list2d IsNot Nothing AndAlso list2d.Count > 0 Then
                        Dim colCOM = list2d.GetColumn(colIndex)
                        If colCOM IsNot Nothing Then
                            For i As Integer = 0 To colCOM.Count - 1
                                allItems.Add(colCOM(i))
                            Next
                        End If
                    End If
                Else

                    Dim lst = rng.ToListCOM()
                    If lst IsNot Nothing Then
                        For i As Integer = 0 To lst.Count - 1
                            allItems.Add(lst(i))
                        Next
                    End If

                End If

            End If

            ' --- 处理所有收集到的数据 ---
            ' allItems 可能为空
            If allItems.Count = 0 Then
                Return Me
            End If

            ' trimItems/removeEmpty 属于“事前过滤”，只在这里生效
            If trimItems OrElse removeEmpty Then
                ' Trimming happens before the empty check here too, so whitespace-only cells are
                ' dropped when both flags are set.
                Dim filtered As New List(Of Object)(allItems.Count)
                For Each item As Object In allItems
                    Dim val = item
                    If trimItems AndAlso TypeOf val Is String Then
                        val = DirectCast(val, String).Trim()
                    End If

                    If removeEmpty Then
                        If val Is Nothing Then Continue For
                        If TypeOf val Is String AndAlso String.IsNullOrEmpty(DirectCast(val, String)) Then Continue For
                    End If
                    filtered.Add(val)
                Next
                allItems = filtered
            End If


            ' Distinct 属于“事后过滤”，只在这里生效
            If Distinct Then
                ' De-duplication compares text keys ignoring case: "Apple" and "apple", or 1 and
                ' "1", count as one, and Nothing collapses with "". The first occurrence is kept.
                Dim distinctItems As New List(Of Object)(allItems.Count)
                Dim seenKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each item As Object In allItems
                    Dim key As String = If(item, "").ToString()
                    If seenKeys.Add(key) Then distinctItems.Add(item)
                Next
                allItems = distinctItems
            End If


            ' ========== 添加步长筛选 ==========
            Dim candidates As New List(Of Object)()
            ' Stepping runs after de-duplication, so it counts over the remaining items: step 2
            ' over five items keeps indexes 0, 2 and 4.
            For i = 0 To allItems.Count - 1 Step step_
                candidates.Add(allItems(i))
            Next

            If candidates.Count > 0 Then
                ' Same append-then-notify pattern as AddRange, with indexes starting at the old
                ' count.
                Dim startIndex = Me.Count
                SyncLock _sync
                    _list.AddRange(candidates)
                End SyncLock

                For i = 0 To candidates.Count - 1
                    RaiseEvent ItemAdded(startIndex + i, candidates(i))
                Next
            End If

            Return Me
        End Function


        ''' <summary>
        ''' Returns strings trimmed when asked, and with removeEmpty an empty result becomes
        ''' Nothing, so callers need only one emptiness test. Non-strings, including DBNull, pass
        ''' through unchanged.
        ''' </summary>
        Private Function ProcessArrayItem(ByVal item As Object, ByVal trim As Boolean, ByVal removeEmpty As Boolean) As Object

            If item Is Nothing Then Return Nothing

            If TypeOf item Is String Then
                Dim s As String = DirectCast(item, String)
                If trim Then s = s.Trim()
                If removeEmpty AndAlso String.IsNullOrEmpty(s) Then Return Nothing
                Return s
            End If

            Return item

        End Function

        ''' <summary>
        ''' Only Nothing and the empty string count as empty; "  " does not unless it was trimmed
        ''' first.
        ''' </summary>
        Private Function IsEmptyValue(ByVal val As Object) As Boolean
            If val Is Nothing Then Return True
            If TypeOf val Is String Then Return String.IsNullOrEmpty(DirectCast(val, String))
            Return False
        End Function

        ''' <summary>
        ''' Linear scan that returns True as soon as one cached list matches target element by
        ''' element.
        ''' </summary>
        Private Function ContainsListInCache(target As ListCOM, cache As List(Of ListCOM)) As Boolean
            For Each c In cache
                If AreListsEqual(target, c) Then Return True
            Next
            Return False
        End Function


        ''' <summary>
        ''' Lists are equal only with the same count and the same values in the same order by
        ''' Object.Equals, so {1, 2} and {2, 1} differ.
        ''' </summary>
        Private Function AreListsEqual(list1 As ListCOM, list2 As ListCOM) As Boolean
            If list1.Count <> list2.Count Then Return False
            For i = 0 To list1.Count - 1
                If Not Object.Equals(list1(i), list2(i)) Then Return False
            Next
            Return True
        End Function


#End Region

        ''' <summary>
        ''' Delegates to a new ArrayCOM instance and returns its success flag unchanged.
        ''' </summary>
        Public Function ExportArrayToExcel(ByVal arrayData As Object, ByVal startCell As Object, Optional ByVal clearRange As Boolean = False, Optional ByVal transpose As Boolean = False) As Boolean Implements IListCOM.ExportArrayToExcel
            Dim exporter As New ArrayCOM.ArrayCOM()
            Return exporter.ExportArrayToExcel(arrayData, startCell, clearRange, transpose)
        End Function


    End Class

End Namespace
