' Converts the list's contents into other shapes: 1-D and 2-D arrays with chosen bounds,
' DataFrameCOM tables, a Visual Basic Collection and string arrays. It can also rebuild a nested
' ListCOM from a 2-D array, and it searches, reverses and sorts in place. Most methods work on the
' backing list _list. IndexOf, LastIndexOf, Values, ToListboxArr, ToArrayOfStrings, Reverse and
' Sort take SyncLock _sync, while the table, 2-D, ToArray1D and ToCollection conversions read
' _list without it. Each table builder turns every element into a row of cells and tracks the
' widest row, then copies the rows into a rectangular array padded with Nothing. It passes that
' array, a ListCOM of column names and a ListCOM row index to the DataFrameCOM constructor.
Imports VelreDex.DictionaryCOM
Imports VelreDex.DataFrameCOM

Namespace ListCOM

    Partial Public Class ListCOM
        Implements IListCOM, IEnumerable

        ''' <summary>
        ''' Searches under the lock so the result matches the list at one moment. List.IndexOf
        ''' compares with each element's Equals, so boxed values match by value and other objects by
        ''' their type's own equality, and it returns -1 when there is no match.
        ''' </summary>
        Public Function IndexOf(item As Object) As Integer Implements IListCOM.IndexOf
            SyncLock _sync
                Return _list.IndexOf(item)
            End SyncLock
        End Function

        ''' <summary>
        ''' Searches from the end, so with duplicates it finds the last match. For {5, 7, 5} and 5
        ''' it returns 2, while IndexOf returns 0.
        ''' </summary>
        Public Function LastIndexOf(item As Object) As Integer Implements IListCOM.LastIndexOf
            SyncLock _sync
                Return _list.LastIndexOf(item)
            End SyncLock
        End Function

        Public Function Contains(item As Object) As Boolean Implements IListCOM.Contains
            ' Holds the lock only inside IndexOf, so this check and any call the caller makes next
            ' are separate steps.
            Return IndexOf(item) >= 0
        End Function

        Public Function Values(Optional lowerBound As Integer = 0) As Object Implements IListCOM.Values

            SyncLock _sync
                ' Zero is the short path because ToArray already gives a zero-based copy; only
                ' another base needs a hand-built array.
                If lowerBound = 0 Then
                    Return _list.ToArray()
                Else
                    Dim length As Integer = _list.Count
                    ' Array.CreateInstance with explicit lower bounds makes a 1-D array that does
                    ' not start at 0. For three items and lowerBound 1 the valid indices are 1, 2
                    ' and 3, which is why SetValue below adds lowerBound to each list position.
                    Dim resultArr As Array = Array.CreateInstance(GetType(Object), _
                        New Integer() {length}, New Integer() {lowerBound})
                    For i As Integer = 0 To length - 1
                        resultArr.SetValue(_list(i), lowerBound + i)
                    Next
                    Return resultArr
                End If
            End SyncLock
        End Function

        ''' <summary>
        ''' 將列表轉換為 DataFrame（將每行視為數據列表）
        ''' </summary>
        ''' <param name="hasHeader">第一行是否作為列頭</param>
        ''' <returns>DataFrame 對象</returns>
        Public Function ToDataframeCOM(Optional hasHeader As Boolean = False) As DataFrameCOM.IDataFrameCOM Implements IListCOM.ToDataframeCOM

            ' Every return path in this method creates a new DataFrameCOM, so callers get a frame
            ' object and never Nothing, even for an empty or missing backing list.
            If _list Is Nothing OrElse _list.Count = 0 Then
                Return New DataFrameCOM.DataFrameCOM()
            End If

            ' 1. 遍歷所有元素，統一轉換為 ListCOM 行

            Dim allRows As New List(Of ListCOM)()
            Dim maxColCount As Integer = 0

            ' Each element becomes one row. An existing ListCOM is used as the row itself without
            ' copying, any Array is flattened with For Each, and anything else, including Nothing,
            ' becomes a one-cell row. For example, {ListCOM{1,2}, "x"} gives rows {1,2} and {"x"}
            ' with maxColCount 2.
            For Each element In _list
                Dim rowList As ListCOM = TryCast(element, ListCOM)

                ' 如果列表中的元素是 ListCOM 本身，直接將其作為一行（行的數據來源是 ListCOM）
                If rowList Is Nothing AndAlso TypeOf element Is Array Then
                    ' 如果元素是 Array (如 2D 行)，則將其轉換為 ListCOM
                    rowList = New ListCOM
                    ' For Each over a multi-dimensional array visits every element in row-major
                    ' order, so a 2-D array element becomes one long row rather than several rows.
                    For Each item As Object In CType(element, Array)
                        rowList.Add(item)
                    Next
                End If

                ' Reached for scalars, for Nothing and for any object that is neither ListCOM nor
                ' Array. A List(Of Object) or a dictionary is therefore stored whole in a single
                ' cell.
                If rowList Is Nothing Then
                    ' 如果元素是單一值，則將其作為一個只有一個欄位的行 (1D Column of Rows)
                    rowList = New ListCOM()
                    rowList.Add(element)
                End If

                allRows.Add(rowList)

                If rowList.Count > maxColCount Then
                    maxColCount = rowList.Count
                End If
            Next

            ' maxColCount stays 0 only when every row is empty, such as when all elements are
            ' empty ListCOMs or zero-length arrays. A Nothing element still counts as a one-cell
            ' row.
            If allRows.Count = 0 OrElse maxColCount = 0 Then
                Return New DataFrameCOM.DataFrameCOM()
            End If

            ' 2. 確定行數和列數
            Dim rowCount As Integer = allRows.Count
            Dim actualDataRowCount As Integer

            ' With a header the first row is used for names, so three collected rows give two data
            ' rows.
            If hasHeader Then
                actualDataRowCount = rowCount - 1
            Else
                actualDataRowCount = rowCount
            End If

            ' A header with no data rows, such as a list holding a single row, returns an empty
            ' frame instead of a frame with columns but no rows.
            If hasHeader AndAlso actualDataRowCount <= 0 Then Return New DataFrameCOM.DataFrameCOM()

            ' 3. 創建和填充列名
            Dim newColumnNames As New ListCOM()
            Dim arrayData(,) As Object

            If hasHeader Then
                ' 從第一行獲取列頭
                Dim headerRow As ListCOM = allRows(0)
                ' Names come from the header row up to the width of the widest row. A missing or
                ' Nothing header cell becomes "Col" plus its column number, so a header {"A",
                ' Nothing} over rows three wide gives "A", "Col1", "Col2".
                For c As Integer = 0 To maxColCount - 1
                    If c < headerRow.Count Then
                        Dim headerValue As Object = headerRow(c)
                        newColumnNames.Add(If(headerValue Is Nothing, "Col" & c, headerValue.ToString()))
                    Else
                        newColumnNames.Add("Col" & c)
                    End If
                Next

                ' 4. 創建 2D 數據陣列
                ReDim arrayData(actualDataRowCount - 1, maxColCount - 1)

                ' 數據從第二行開始 (index 1)
                For r As Integer = 1 To rowCount - 1
                    ' Data row r goes to array row r - 1 because row 0 of allRows was the header.
                    ' Cells past the end of a short row are padded with Nothing.
                    Dim dataRow As ListCOM = allRows(r)

                    For c As Integer = 0 To maxColCount - 1
                        If c < dataRow.Count Then
                            arrayData(r - 1, c) = dataRow(c)
                        Else
                            arrayData(r - 1, c) = Nothing ' 填充 Nothing，對應 VB.NET 的 Nothing
                        End If
                    Next
                Next
            Else
                ' 沒有列頭，使用預設名稱
                For c As Integer = 0 To maxColCount - 1
                    ' Without a header the names are "Column0", "Column1" and so on, a different
                    ' prefix from the "Col" fallback used for blank header cells.
                    newColumnNames.Add("Column" & c)
                Next

                ' 4. 創建 2D 數據陣列 (所有行作為數據)
                ReDim arrayData(rowCount - 1, maxColCount - 1)

                ' Every collected row is data here and is copied to the same row position.
                For r As Integer = 0 To rowCount - 1
                    Dim dataRow As ListCOM = allRows(r)

                    For c As Integer = 0 To maxColCount - 1
                        If c < dataRow.Count Then
                            arrayData(r, c) = dataRow(c)
                        Else
                            arrayData(r, c) = Nothing
                        End If
                    Next
                Next
            End If


            ' 5. 創建 RowIndex (0 到 N-1)
            Dim newRowIndex As New ListCOM()
            ' Row labels are integers from 0, matching the array rows whatever bounds the original
            ' elements had.
            For r As Integer = 0 To actualDataRowCount - 1
                newRowIndex.Add(r)
            Next

            ' 6. 創建 DataFrame (使用 2D 陣列和 ListCOM 建構函式，效率高)
            Return New DataFrameCOM.DataFrameCOM(arrayData, newColumnNames, newRowIndex, Nothing)

        End Function

        ''' <summary>
        ''' 將列表轉成dataframe (將列表內的每行資料視為一個值 該值是個list)
        ''' </summary>
        ''' <returns></returns>
        Public Function ToDataframeFromDictCOM() As DataFrameCOM.IDataFrameCOM Implements IListCOM.ToDataframeFromDictCOM
            ' Reads elements through the class's own Count and Item members. Only dictionaries add
            ' rows and every other element is skipped, so the row count can be smaller than the
            ' list count.
            If Me.Count = 0 Then Return New DataFrameCOM.DataFrameCOM()

            Dim validObjects As New List(Of Object)() ' 儲存符合條件的物件
            Dim allKeys As New List(Of String)()   ' 儲存所有不重複的鍵 (由於鍵通常是字串)

            ' 1. 第一次遍歷：過濾物件並收集所有鍵
            For i As Integer = 0 To Me.Count - 1
                Dim dictObj As Object = Me.Item(i)
                Dim keysCollection As IEnumerable = Nothing

                ' 1.1 檢查並獲取鍵集合 (Keys)
                Dim dictCOM As DictionaryCOM.DictionaryCOM = TryCast(dictObj, DictionaryCOM.DictionaryCOM)
                ' DictionaryCOM is tested first, so an object that is both a DictionaryCOM and an
                ' IDictionary is read through its own Keys and indexer.
                If dictCOM IsNot Nothing Then
                    ' 使用 DictionaryCOM 的 Keys(False) 來獲取原始鍵
                    keysCollection = TryCast(dictCOM.Keys(False), IEnumerable)
                Else
                    ' 檢查是否實現 IDictionary (包含原生 Dictionary/IDictionary)
                    Dim legacyDict As System.Collections.IDictionary = TryCast(dictObj, System.Collections.IDictionary)
                    If legacyDict IsNot Nothing Then
                        ' IDictionary.Keys 實現了 ICollection，也是 IEnumerable
                        keysCollection = legacyDict.Keys
                    End If
                End If

                ' 1.2 如果是有效的字典，才繼續
                If keysCollection IsNot Nothing Then
                    ' 確保將有效的字典物件添加到過濾列表中
                    validObjects.Add(dictObj)

                    ' Column names are collected in first-seen order across all dictionaries. For
                    ' {a:1, b:2} then {b:3, c:4} the columns are a, b, c and the rows are 1, 2,
                    ' Nothing and Nothing, 3, 4.
                    For Each key As Object In keysCollection
                        ' 鍵在欄位名稱中應為字串
                        Dim keyStr As String = If(key Is Nothing, "", key.ToString())

                        ' 收集不重複的鍵
                        If Not allKeys.Contains(keyStr) Then
                            ' Keys are compared by their string form, so keys 1 and "1" in
                            ' different dictionaries share one column, and a Nothing key gives the
                            ' column name "". allKeys.Contains is a linear scan, so collecting n
                            ' distinct keys takes on the order of n squared comparisons.
                            allKeys.Add(keyStr)
                        End If
                    Next
                End If
            Next

            ' 檢查是否有可處理的物件或任何鍵
            If validObjects.Count = 0 OrElse allKeys.Count = 0 Then
                ' Returns an empty frame when no element was a dictionary or when every dictionary
                ' had no keys.
                Return New DataFrameCOM.DataFrameCOM()
            End If

            ' 2. 確定行數和欄位数
            Dim rowCount As Integer = validObjects.Count ' 實際的資料行數
            ' Rows follow validObjects, which keeps the dictionaries in their original relative
            ' order from the list.
            Dim colCount As Integer = allKeys.Count

            ' 3. 創建 2D 數據陣列
            Dim arrData(rowCount - 1, colCount - 1) As Object

            ' 3.1 創建欄位名稱列表 (ColumnName，使用 ListCOM)
            Dim newColumnNames As New ListCOM()
            For Each key As String In allKeys
                newColumnNames.Add(key)
            Next

            ' 4. 第二次遍歷：填充 2D 數據陣列
            Dim currentRow As Integer = 0
            ' Each object is cast again because the first pass kept only the object, not which
            ' interface matched.
            For Each dictObj In validObjects
                ' 嘗試獲取字典介面
                Dim dictCOM As DictionaryCOM.DictionaryCOM = TryCast(dictObj, DictionaryCOM.DictionaryCOM)
                Dim legacyDict As System.Collections.IDictionary = TryCast(dictObj, System.Collections.IDictionary)

                For currentColIndex As Integer = 0 To colCount - 1
                    Dim targetKey As String = allKeys(currentColIndex)
                    Dim cellValue As Object = Nothing

                    ' Every cell starts as Nothing, so a column key missing from this dictionary
                    ' gives a Nothing cell rather than an error.
                    If dictCOM IsNot Nothing Then
                        Try
                            ' DictionaryCOM 的索引器會直接返回值或 Nothing
                            cellValue = dictCOM(targetKey)
                        Catch ex As Exception
                            cellValue = Nothing ' 確保如果查詢出錯則為 Nothing
                        End Try
                    ElseIf legacyDict IsNot Nothing Then
                        ' 檢查並從 IDictionary 介面獲取值
                        If legacyDict.Contains(targetKey) Then
                            ' The lookup uses the key's string form first. Otherwise the keys are
                            ' matched by their string form, and the cell stays Nothing if none match.
                            cellValue = legacyDict(targetKey)
                        Else
                            ' 如果鍵不存在，填充 Nothing
                            cellValue = Nothing
                            ' Example: an integer key 5 is found under column "5". Nothing raw
                            ' keys are skipped, and the first key whose string form matches wins
                            ' if several share it, such as 1 and "1".
                            For Each rawKey As Object In legacyDict.Keys
                                If rawKey IsNot Nothing AndAlso rawKey.ToString() = targetKey Then
                                    cellValue = legacyDict(rawKey)
                                    Exit For
                                End If
                            Next
                        End If
                    End If

                    ' 將獲取到的值（或 Nothing）賦值給陣列
                    arrData(currentRow, currentColIndex) = cellValue
                Next

                ' Moves down one row per dictionary, so array rows stay aligned with validObjects.
                currentRow += 1
            Next

            ' 5. 創建 RowIndex (0 到 N-1)
            Dim newRowIndex As New ListCOM()
            ' Row labels run from 0 to rowCount - 1.
            For r As Integer = 0 To rowCount - 1
                newRowIndex.Add(r)
            Next

            ' 6. 創建 DataFrame (使用 2D 陣列和 ListCOM 建構函式)
            Return New DataFrameCOM.DataFrameCOM(arrData, newColumnNames, newRowIndex, Nothing)

        End Function

        ''' <summary>
        ''' 將整個ArrayList轉換為二維數組，每個元素為一維數組（橫排）
        ''' </summary>
        ''' <returns>橫排的二維數組</returns>
        Public Function To2DArray(Optional baseIndex As Integer = 1, Optional AsRow As Boolean = True) As Object(,) Implements IListCOM.To2DArray
            ' An empty list returns a 0 by 0 array, not Nothing. Its lower bounds are baseIndex
            ' and its upper bounds are baseIndex - 1.
            If _list Is Nothing OrElse _list.Count = 0 Then
                Return CType(Array.CreateInstance(GetType(Object), {0, 0}, {baseIndex, baseIndex}), Object(,))
            End If

            Dim outerDim As Integer = 0
            Dim innerDim As Integer = 0
            Dim maxCols As Integer = 0
            Dim isNonCollectionRow As Boolean = False

            ' The shape depends on the first element only. A ListCOM, rank-1 Array or List(Of
            ' Object) there makes every element a row as wide as that first element. Any other
            ' first value makes the whole list one flat row.
            Dim firstElement As Object = _list.Item(0)

            ' 嘗試獲取嵌套數組/ListCOM 的最大長度 (內部維度)
            If TypeOf firstElement Is ListCOM Then
                maxCols = CType(firstElement, ListCOM).Count
            ElseIf TypeOf firstElement Is Array AndAlso CType(firstElement, Array).Rank = 1 Then
                maxCols = CType(firstElement, Array).Length
            ElseIf TypeOf firstElement Is List(Of Object) Then
                ' 記錄元素數量
                maxCols = CType(firstElement, List(Of Object)).Count
            Else
                ' 如果 ListCOM 只包含非集合元素，則將其視為一行。
                isNonCollectionRow = True
                ' In the flat case the width is the list length, so {x, y, z} becomes one row of
                ' three.
                maxCols = _list.Count ' 使用 ListCOM 的總數作為該行的長度
            End If

            ' A first element that is an empty collection gives width 0 and an empty result, even
            ' when later rows hold data.
            If maxCols = 0 AndAlso Not isNonCollectionRow Then
                Return CType(Array.CreateInstance(GetType(Object), {0, 0}, {baseIndex, baseIndex}), Object(,))
            End If

            ' 計算內外維度
            If isNonCollectionRow Then
                ' AsRow False swaps the dimensions, so the flat list {x, y, z} becomes three rows
                ' of one column.
                If AsRow Then
                    outerDim = 1
                    innerDim = maxCols
                Else
                    ' 轉置: 1行 x N列 => N行 x 1列
                    outerDim = maxCols
                    innerDim = 1
                End If
            Else
                ' Example with baseIndex 1: {ListCOM{1,2,3}, Array{4,5}} gives bounds 1 to 2 by 1
                ' to 3 with AsRow, or 1 to 3 by 1 to 2 when transposed. Cell (2,3), or (3,2),
                ' stays Nothing.
                If AsRow Then
                    outerDim = _list.Count
                    innerDim = maxCols
                Else
                    ' 轉置: M行 x NumCols列 => NumCols行 x M列
                    outerDim = maxCols
                    innerDim = _list.Count
                End If
            End If

            ' 創建結果 2D 陣列
            Dim result As Array = Array.CreateInstance(GetType(Object), {outerDim, innerDim}, {baseIndex, baseIndex})

            ' 填充 2D 陣列
            If isNonCollectionRow Then
                ' 處理扁平列表作為單行 (或單列)
                For m As Integer = 0 To _list.Count - 1
                    ' A nested ListCOM inside the flat row is stored as the bounded 1-D array from
                    ' ToArray1D, so that cell holds an array rather than a ListCOM.
                    Dim item As Object = _list.Item(m)
                    ' 如果意外發現嵌套集合，則轉換為一維數組
                    If TypeOf item Is ListCOM Then item = CType(item, ListCOM).ToArray1D(baseIndex)

                    ' SetValue takes actual indices, so each position is offset by baseIndex in
                    ' both dimensions.
                    If AsRow Then
                        result.SetValue(item, baseIndex, baseIndex + m)
                    Else
                        ' 轉置: 第m個元素放到第m行，第0列
                        result.SetValue(item, baseIndex + m, baseIndex)
                    End If
                Next
            Else
                For m As Integer = 0 To _list.Count - 1
                    ' An element that is not a ListCOM, List(Of Object) or Array leaves both
                    ' rowList and rowArray as Nothing, so its whole row stays Nothing. Arrays
                    ' whose rank is not 1 are skipped the same way.
                    Dim element As Object = _list.Item(m)

                    ' 提取內部數據列表
                    Dim rowList As List(Of Object) = Nothing
                    Dim rowArray As Array = Nothing

                    If TypeOf element Is ListCOM Then
                        ' A ListCOM row is read through its private _list field directly, which
                        ' Visual Basic allows between instances of the same class.
                        rowList = CType(element, ListCOM)._list
                    ElseIf TypeOf element Is List(Of Object) Then
                        rowList = CType(element, List(Of Object))
                    ElseIf TypeOf element Is Array Then
                        rowArray = CType(element, Array)
                        ' 僅支持一維數組的內部元素
                        If rowArray.Rank <> 1 Then Continue For
                    End If

                    ' 填充 2D 陣列
                    If rowList IsNot Nothing Then
                        ' lenN stops copying at maxCols - 1, so rows longer than the first element
                        ' are cut off. With maxCols 3, a five-item row copies only items 0 to 2.
                        Dim lenN As Integer = Math.Min(rowList.Count - 1, maxCols - 1)
                        For n As Integer = 0 To lenN
                            Dim value As Object = rowList.Item(n)

                            ' 如果內部元素是集合，則轉換為一維數組
                            If TypeOf value Is ListCOM Then
                                value = CType(value, ListCOM).ToArray1D(baseIndex)
                            End If

                            If AsRow Then
                                ' 保持原狀: 第m行，第n列
                                result.SetValue(value, baseIndex + m, baseIndex + n)
                            Else
                                ' 轉置: 第n行，第m列
                                result.SetValue(value, baseIndex + n, baseIndex + m)
                            End If
                        Next

                    ElseIf rowArray IsNot Nothing Then
                        Dim lenN As Integer = Math.Min(rowArray.Length - 1, maxCols - 1)
                        ' An inner array may have any lower bound, so reads are offset by
                        ' GetLowerBound(0). A VBA array indexed 1 to 3 is read at 1, 2 and 3 and
                        ' written to columns baseIndex to baseIndex + 2.
                        Dim lowerBoundInternal As Integer = rowArray.GetLowerBound(0)

                        For n As Integer = 0 To lenN
                            Dim value As Object = rowArray.GetValue(lowerBoundInternal + n)

                            ' 如果內部元素是集合，則轉換為一維數組
                            If TypeOf value Is ListCOM Then
                                value = CType(value, ListCOM).ToArray1D(baseIndex)
                            End If

                            If AsRow Then
                                result.SetValue(value, baseIndex + m, baseIndex + n)
                            Else
                                ' 轉置: 第n行，第m列
                                result.SetValue(value, baseIndex + n, baseIndex + m)
                            End If
                        Next
                    End If

                Next
            End If

            ' The cast to Object(,) works for rank-2 arrays with non-zero lower bounds, unlike the
            ' 1-D case, which ToArray1D returns as Object.
            Return CType(result, Object(,))
        End Function

        ''' <summary>
        ''' 將列表轉成橫式一維 array 
        ''' </summary>
        ''' <returns>二維 array</returns>
        Public Function ToListboxArr() As Object Implements IListCOM.ToListboxArr
            Dim tempList As List(Of Object)

            SyncLock _sync
                ' The result is n rows by one column, zero-based, with item i at (i, 0).
                tempList = _list
                Dim n As Integer = tempList.Count
                ' For an empty list the row upper bound is -1, which gives a zero-row array with
                ' one column. Three items give bounds 0 to 2 by 0 to 0.
                Dim result(Math.Max(n - 1, -1), 0) As Object
                For i As Integer = 0 To n - 1
                    result(i, 0) = tempList(i)
                Next
                Return result
            End SyncLock
        End Function

        ''' <summary>
        ''' 將列表轉為合併所有數據的2D array (List(0) = array(0,0)，List(1) = Array(0,1) ...)
        ''' </summary>
        ''' <param name="baseIndex">起始索引</param>
        ''' <returns>合併所有數據的2D array</returns>
        Public Function ToMerged2DArray(Optional baseIndex As Integer = 1) As Object(,) Implements IListCOM.ToMerged2DArray
            ' An empty list returns a 0 by 0 array whose lower bounds are baseIndex.
            If _list Is Nothing OrElse _list.Count = 0 Then
                Return CType(Array.CreateInstance(GetType(Object), New Integer() {0, 0}, New Integer() {baseIndex, baseIndex}), Object(,))
            End If

            ' 1. 遍歷所有元素，統一收集為列表中的列表 (Row => Cell)
            Dim totalRows As Integer = 0
            Dim maxCols As Integer = 0
            Dim allRows As New List(Of List(Of Object))

            ' Unlike ToDataframeCOM, this pass drops Nothing, DBNull and empty collections. It
            ' also splits a 2-D array into one row per array row, so the result can have more rows
            ' than the list has elements.
            For Each element As Object In _list
                ' 1.1. 檢查並跳過無效行 (排除 Nothing, DBNull.Value)
                If element Is Nothing OrElse IsDBNull(element) Then Continue For

                ' 1.2. 檢查是否為空集合
                Dim arrElement As Array = TryCast(element, Array)
                Dim listItem As ListCOM = TryCast(element, ListCOM)

                ' 如果集合大小為0，則跳過
                If (arrElement IsNot Nothing AndAlso arrElement.Length = 0) OrElse
               (listItem IsNot Nothing AndAlso listItem.Count = 0) Then
                    Continue For
                End If

                ' 1.3. 提取數據並計算單元格數量
                If arrElement IsNot Nothing AndAlso arrElement.Rank = 2 Then
                    ' 2D Array (從 To2DArray 返回的結果或 CSV 行)
                    Dim lowerBound0 As Integer = arrElement.GetLowerBound(0)
                    Dim upperBound0 As Integer = arrElement.GetUpperBound(0)
                    Dim lowerBound1 As Integer = arrElement.GetLowerBound(1)
                    Dim upperBound1 As Integer = arrElement.GetUpperBound(1)
                    ' colCount counts the second dimension whatever its lower bound, so bounds 1
                    ' to 4 give 4.
                    Dim colCount As Integer = upperBound1 - lowerBound1 + 1

                    ' 將 2D array 的每一行展平成一個單元格列表
                    For i As Integer = lowerBound0 To upperBound0
                        Dim rowData As New List(Of Object)
                        For j As Integer = lowerBound1 To upperBound1
                            rowData.Add(arrElement.GetValue(i, j))
                        Next
                        allRows.Add(rowData)
                        totalRows += 1
                    Next
                    ' 使用所有內部行中的最大列數來確定結果陣列的總列數
                    maxCols = Math.Max(maxCols, colCount)

                ElseIf arrElement IsNot Nothing AndAlso arrElement.Rank = 1 Then
                    ' 1D Array (視為一行)
                    Dim lowerBound0 As Integer = arrElement.GetLowerBound(0)
                    Dim upperBound0 As Integer = arrElement.GetUpperBound(0)

                    Dim rowData As New List(Of Object)
                    For j As Integer = lowerBound0 To upperBound0
                        rowData.Add(arrElement.GetValue(j))
                    Next
                    allRows.Add(rowData)
                    totalRows += 1
                    maxCols = Math.Max(maxCols, rowData.Count)

                ElseIf listItem IsNot Nothing Then
                    ' ListCOM (視為一行，展平內容)
                    Dim rowData As New List(Of Object)

                    ' Rank-1 array cells inside a ListCOM are spliced into the row, so {1, {2, 3},
                    ' 4} becomes the four cells 1, 2, 3, 4. Nested ListCOM cells and arrays of
                    ' other ranks stay as single cells.
                    For j As Integer = 0 To listItem.Count - 1
                        Dim cell As Object = listItem(j)
                        Dim cellArr As Array = TryCast(cell, Array)

                        ' 處理 ListCOM 內部可能存在的一維數組元素
                        If cellArr IsNot Nothing AndAlso cellArr.Rank = 1 Then
                            For k As Integer = cellArr.GetLowerBound(0) To cellArr.GetUpperBound(0)
                                rowData.Add(cellArr.GetValue(k))
                            Next
                        Else
                            rowData.Add(cell)
                        End If
                    Next
                    allRows.Add(rowData)
                    totalRows += 1
                    maxCols = Math.Max(maxCols, rowData.Count)

                Else
                    ' 單一值 (當作一個單元格處理，攤平到新的一行)
                    Dim newRow As New List(Of Object) From {element}
                    ' Any remaining object becomes one cell on its own row. This includes arrays
                    ' of rank 3 or more, since they fail both rank tests and are not a ListCOM.
                    allRows.Add(newRow)
                    totalRows += 1
                    maxCols = Math.Max(maxCols, 1)
                End If
            Next

            ' Example: a 2 by 2 array, the 1-D array {"a","b","c"} and "z" give totalRows 4 and
            ' maxCols 3. The rows are the two array rows, then the three letters, then "z", with
            ' the unused cells left as Nothing.
            If totalRows = 0 OrElse maxCols = 0 Then
                Return CType(Array.CreateInstance(GetType(Object), New Integer() {0, 0}, New Integer() {baseIndex, baseIndex}), Object(,))
            End If

            ' 2. 創建最終的 2D array
            Dim resultArr As Array = Array.CreateInstance(GetType(Object), _
                                          New Integer() {totalRows, maxCols}, _
                                          New Integer() {baseIndex, baseIndex})

            ' 3. 填充最終的 2D array
            Dim currentRowIndex As Integer = baseIndex

            For Each rowList As List(Of Object) In allRows
                ' 使用 rowList.Count 確保不超出 maxCols
                Dim actualCols As Integer = rowList.Count

                ' No row is longer than maxCols because maxCols is the largest row count seen, so
                ' only shorter rows leave trailing Nothing cells.
                For colIndex As Integer = 0 To actualCols - 1
                    ' 將每個單元格的數據放到 resultArr[currentRowIndex, colIndex]
                    resultArr.SetValue(rowList(colIndex), currentRowIndex, baseIndex + colIndex)
                Next

                ' Rows are placed in the order they were collected, starting at row baseIndex.
                currentRowIndex += 1
            Next

            Return CType(resultArr, Object(,))
        End Function

        ''' <summary>
        ''' 將列表轉為 DataFrame (所有數據合併為一個 2D 陣列，行對齊列)
        ''' </summary>
        ''' <param name="hasHeader">第一行是否作為列頭</param>
        ''' <param name="baseIndex">起始索引</param>
        ''' <returns>DataFrame 對象</returns>
        Public Function ToMergedDataFrameCOM(Optional hasHeader As Boolean = False, Optional baseIndex As Integer = 1) As DataFrameCOM.IDataFrameCOM Implements IListCOM.ToMergedDataFrameCOM
            If _list Is Nothing OrElse _list.Count = 0 Then
                Return New DataFrameCOM.DataFrameCOM()
            End If

            ' 1. 預處理：遍歷所有元素，統一收集為列表中的列表 (Row => Cell)
            Dim totalRows As Integer = 0
            Dim maxCols As Integer = 0
            Dim allRows As New List(Of List(Of Object))

            ' Rows are collected the same way as in ToMerged2DArray. Nothing, DBNull and empty
            ' collections are dropped, 2-D arrays are split into one row per array row, and rank-1
            ' array cells inside a ListCOM are spliced inline.
            For Each element As Object In _list
                ' 1.1. 檢查並跳過無效行 (排除 Nothing, DBNull.Value)
                If element Is Nothing OrElse IsDBNull(element) Then Continue For

                ' 1.2. 檢查是否為空集合
                Dim arrElement As Array = TryCast(element, Array)
                Dim listItem As ListCOM = TryCast(element, ListCOM)

                ' 如果集合大小為0，則跳過
                If (arrElement IsNot Nothing AndAlso arrElement.Length = 0) OrElse
               (listItem IsNot Nothing AndAlso listItem.Count = 0) Then
                    Continue For
                End If

                ' 1.3. 提取數據並計算單元格數量
                If arrElement IsNot Nothing AndAlso arrElement.Rank = 2 Then
                    ' 2D Array (從 To2DArray 返回的結果或 CSV 行)
                    Dim lowerBound0 As Integer = arrElement.GetLowerBound(0)
                    Dim upperBound0 As Integer = arrElement.GetUpperBound(0)
                    Dim lowerBound1 As Integer = arrElement.GetLowerBound(1)
                    Dim upperBound1 As Integer = arrElement.GetUpperBound(1)
                    Dim colCount As Integer = upperBound1 - lowerBound1 + 1

                    ' 將 2D array 的每一行展平成一個單元格列表
                    For i As Integer = lowerBound0 To upperBound0
                        Dim rowData As New List(Of Object)
                        For j As Integer = lowerBound1 To upperBound1
                            rowData.Add(arrElement.GetValue(i, j))
                        Next
                        allRows.Add(rowData)
                        totalRows += 1
                    Next
                    maxCols = Math.Max(maxCols, colCount)

                ElseIf arrElement IsNot Nothing AndAlso arrElement.Rank = 1 Then
                    ' 1D Array (視為一行)
                    Dim lowerBound0 As Integer = arrElement.GetLowerBound(0)
                    Dim upperBound0 As Integer = arrElement.GetUpperBound(0)

                    Dim rowData As New List(Of Object)
                    For j As Integer = lowerBound0 To upperBound0
                        rowData.Add(arrElement.GetValue(j))
                    Next
                    allRows.Add(rowData)
                    totalRows += 1
                    maxCols = Math.Max(maxCols, rowData.Count)

                ElseIf listItem IsNot Nothing Then
                    ' ListCOM (視為一行，展平內容)
                    Dim rowData As New List(Of Object)
                    For j As Integer = 0 To listItem.Count - 1
                        Dim cell As Object = listItem(j)
                        Dim cellArr As Array = TryCast(cell, Array)

                        ' 處理 ListCOM 內部可能存在的一維數組元素
                        If cellArr IsNot Nothing AndAlso cellArr.Rank = 1 Then
                            For k As Integer = cellArr.GetLowerBound(0) To cellArr.GetUpperBound(0)
                                rowData.Add(cellArr.GetValue(k))
                            Next
                        Else
                            rowData.Add(cell)
                        End If
                    Next
                    allRows.Add(rowData)
                    totalRows += 1
                    maxCols = Math.Max(maxCols, rowData.Count)

                Else
                    ' 單一值 (當作一個單元格處理，攤平到新的一行)
                    Dim newRow As New List(Of Object) From {element}
                    allRows.Add(newRow)
                    totalRows += 1
                    maxCols = Math.Max(maxCols, 1)
                End If
            Next

            If totalRows = 0 OrElse maxCols = 0 Then
                Return New DataFrameCOM.DataFrameCOM()
            End If

            ' 2. 處理列頭和數據行
            Dim newColumnNames As New ListCOM()
            Dim actualDataRowCount As Integer

            If hasHeader Then
                If allRows.Count = 0 Then Return New DataFrameCOM.DataFrameCOM()
                Dim headerRow As List(Of Object) = allRows(0)
                ' The first collected row becomes the header. After 2-D splitting, this can be the
                ' first row of an array element rather than a whole list element.
                allRows.RemoveAt(0) ' 移除標題行

                ' 更新最大列數（包含標題列）
                maxCols = Math.Max(maxCols, headerRow.Count)

                ' 創建列名
                For i As Integer = 0 To headerRow.Count - 1
                    Dim headerValue As Object = headerRow(i)
                    newColumnNames.Add(If(headerValue Is Nothing, "Col" & i, headerValue.ToString()))
                Next
                ' 確保列名數量與最大列數一致
                While newColumnNames.Count < maxCols
                    ' Column names are padded up to maxCols using the current name count, so a
                    ' header {"Id"} over data three wide gives "Id", "Col1", "Col2".
                    newColumnNames.Add("Col" & newColumnNames.Count)
                End While

                actualDataRowCount = allRows.Count
            Else
                ' 沒有列頭，使用預設名稱
                For c As Integer = 0 To maxCols - 1
                    newColumnNames.Add("Column" & c)
                Next
                actualDataRowCount = allRows.Count
            End If

            ' A list that collapses to a single row while a header is requested leaves no data
            ' rows and returns an empty frame.
            If actualDataRowCount <= 0 Then
                Return New DataFrameCOM.DataFrameCOM()
            End If

            ' 3. 創建最終的 2D 數據陣列
            Dim finalArray(actualDataRowCount - 1, maxCols - 1) As Object

            ' The data array is zero-based whatever baseIndex is, because baseIndex only shifts
            ' the row labels.
            For r As Integer = 0 To actualDataRowCount - 1
                Dim rowList As List(Of Object) = allRows(r)

                ' 確保只處理實際存在的單元格
                Dim actualCols As Integer = Math.Min(rowList.Count, maxCols)

                For c As Integer = 0 To actualCols - 1
                    finalArray(r, c) = rowList(c)
                Next
                ' 未填充的單元格將自動為 Nothing
            Next

            ' 4. 創建 RowIndex (從 baseIndex 開始)
            Dim newRowIndex As New ListCOM()
            For r As Integer = 0 To actualDataRowCount - 1
                ' With baseIndex 1 and three data rows the labels are 1, 2, 3, whereas
                ' ToDataframeCOM always labels from 0.
                newRowIndex.Add(baseIndex + r)
            Next

            ' 5. 創建 DataFrame (使用 2D 陣列和 ListCOM 建構函式)
            Return New DataFrameCOM.DataFrameCOM(finalArray, newColumnNames, newRowIndex, Nothing)
        End Function

        ''' <summary>
        ''' Builds a 1-D array that starts at baseIndex and turns each nested ListCOM into its own
        ''' array with the same base. For example, {1, ListCOM{2,3}} with base 1 gives two items,
        ''' the second an array indexed 1 to 2.
        ''' </summary>
        Public Function ToArray1D(Optional baseIndex As Integer = 1) As Object
            ' Returned as Object: a 1-D array whose lower bound is not 0 cannot be cast to Object().
            If _list Is Nothing OrElse _list.Count = 0 Then
                ' An empty list still returns an array, with lower bound baseIndex and upper bound
                ' baseIndex - 1.
                Return Array.CreateInstance(GetType(Object), New Integer() {0}, New Integer() {baseIndex})
            End If

            Dim itemCount As Integer = _list.Count
            Dim result As Array = Array.CreateInstance(GetType(Object), New Integer() {itemCount}, New Integer() {baseIndex})
            For i As Integer = 0 To itemCount - 1
                Dim item = _list.Item(i)
                Dim itemListCOM = TryCast(item, ListCOM)
                If itemListCOM IsNot Nothing Then
                    item = itemListCOM.ToArray1D(baseIndex)
                End If
                ' SetValue takes the real index, so each list position is offset by baseIndex.
                result.SetValue(item, i + baseIndex)
            Next

            Return result
        End Function

        ''' <summary>
        ''' 將VBA的二維數組轉換為嵌套的ListCOM結構
        ''' </summary>
        ''' <param name="vbaArray">VBA的二維數組 (Object(,))</param>
        ''' <returns>嵌套結構的ListCOM</returns>
        Public Function From2DArray(vbaArray As Object) As ListCOM Implements IListCOM.From2DArray
            ' Uses only its argument, not this instance's items, and returns a new empty ListCOM
            ' when the argument is Nothing.
            Dim result As New ListCOM()

            ' 檢查輸入是否為 null
            If vbaArray Is Nothing Then
                Return result
            End If

            ' 將輸入轉換為 System.Array
            Dim array2D As Array = TryCast(vbaArray, Array)
            ' An argument that is not an array, or an array whose rank is not 2, throws
            ' ArgumentException instead of returning an empty list.
            If array2D Is Nothing Then
                Throw New ArgumentException("参数必须是数组类型")
            End If

            ' 檢查是否為二維數組
            If array2D.Rank <> 2 Then
                Throw New ArgumentException("仅支持二维数组，当前维度: " & array2D.Rank.ToString())
            End If

            ' 獲取二維數組的邊界
            Dim row0 As Integer = array2D.GetLowerBound(0)
            Dim row1 As Integer = array2D.GetUpperBound(0)
            Dim col0 As Integer = array2D.GetLowerBound(1)
            Dim col1 As Integer = array2D.GetUpperBound(1)

            ' 遍歷二維數組的每一行
            For rowIndex As Integer = row0 To row1
                Dim rowList As New ListCOM()

                ' 遍歷當前行的每一列
                For colIndex As Integer = col0 To col1
                    ' 獲取元素值 (可能是任意類型，包括嵌套數組)
                    Dim cellValue As Object = array2D.GetValue(rowIndex, colIndex)

                    ' 如果元素是數組，遞歸轉換為嵌套ListCOM
                    If cellValue IsNot Nothing AndAlso TypeOf cellValue Is Array Then
                        ' The recursive call applies the same rank check, so an array cell must
                        ' itself be 2-D. A 1-D array in any cell makes the whole conversion throw
                        ' ArgumentException.
                        cellValue = From2DArray(CType(cellValue, Array))
                    End If

                    ' 將元素添加到當前行的ListCOM
                    rowList.Add(cellValue)
                Next

                ' 將當前行添加到結果列表
                result.Add(rowList)
            Next

            Return result
        End Function

        ''' <summary>
        ''' 將 ListCOM 轉換為 Microsoft.VisualBasic.Collection
        ''' </summary>
        ''' <returns>轉換後的 Collection 物件</returns>
        Public Function ToCollection() As Object Implements IListCOM.ToCollection
            ' Items are added without keys, so the Collection holds them 1-based in list order,
            ' and an empty list gives an empty Collection. Any exception during the copy makes the
            ' method return Nothing.
            Try
                ' 創建新的 Collection 物件
                Dim resultCollection As New Microsoft.VisualBasic.Collection()

                ' 將 _list 中的每個元素添加到 Collection
                For i As Integer = 0 To _list.Count - 1
                    resultCollection.Add(_list.Item(i))
                Next

                Return resultCollection
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public Function ToArrayOfStrings(Optional nullPlaceholder As String = "") As String() Implements IListCOM.ToArrayOfStrings
            SyncLock _sync
                Dim itemCount = _list.Count
                ' An empty list returns a zero-length array, never Nothing.
                If itemCount = 0 Then Return New String(-1) {}

                Dim arr(itemCount - 1) As String
                For i As Integer = 0 To itemCount - 1
                    Dim item = _list(i)
                    ' Nothing items become nullPlaceholder, strings are kept as they are, and
                    ' other values use ToString, so numbers and dates follow the current culture's
                    ' formatting.
                    If item Is Nothing Then
                        arr(i) = nullPlaceholder
                    ElseIf TypeOf item Is String Then
                        arr(i) = CType(item, String)
                    Else
                        arr(i) = item.ToString()
                    End If
                Next
                Return arr
            End SyncLock
        End Function

        ''' <summary>
        ''' Reverses in place and returns the same instance, so a caller can chain another call on
        ''' the result.
        ''' </summary>
        Public Function Reverse() As ListCOM Implements IListCOM.Reverse
            SyncLock _sync
                _list.Reverse()
            End SyncLock
            Return Me 'for COM call
        End Function

        ''' <summary>
        ''' List.Reverse throws when index or count is negative or when index plus count is past the
        ''' end of the list. On five items, Reverse(1, 3) turns a, b, c, d, e into a, d, c, b, e.
        ''' </summary>
        Public Function Reverse(index As Integer, count As Integer) As ListCOM Implements IListCOM.Reverse
            SyncLock _sync
                _list.Reverse(index, count)
            End SyncLock
            Return Me
        End Function

        ''' <summary>
        ''' Sorts in place with the default comparer, which needs elements that can be compared with
        ''' each other. Mixing strings and integers, for example, makes List.Sort throw
        ''' InvalidOperationException, which is rethrown here as NotSupportedException.
        ''' </summary>
        Public Function Sort() As ListCOM Implements IListCOM.Sort
            SyncLock _sync
                Try
                    _list.Sort()
                Catch ex As InvalidOperationException
                    Throw New NotSupportedException("无法对混合类型或不可比较对象排序。")
                End Try
            End SyncLock
            Return Me
        End Function

    End Class

End Namespace
