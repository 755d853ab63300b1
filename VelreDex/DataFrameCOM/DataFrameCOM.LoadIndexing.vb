' Loads tabular data into the frame from JSON text, from a ListCOM or one-dimensional array of
' rows, or from the current Excel selection, and gives positional and label-based access to cells,
' rows, columns and the row index. Each loader builds a rectangular Object(,) grid, a column-name
' list and an index list in local variables, and assigns them to _data, _columns and _index only
' at the end. It then calls RebuildIndexCache and InvalidateColumnCache so that later lookups
' through IndexOfInternal and GetColumnIndex see the new state. Null, empty or unparsable input
' returns Me with the fields untouched. The index-changing and column-selecting operations build
' and return a new DataFrameCOM from the current grid, while Value and SetAt write into this
' frame's _data directly.
Imports System.Reflection
Imports Newtonsoft.Json.Linq

Namespace DataFrameCOM
    Partial Public Class DataFrameCOM
        Implements IDataFrameCOM

        ''' <summary>
        ''' 从JSON字符串加载数据 (支持多种格式, 可自动检测并解析)
        ''' </summary>
        ''' <param name="jsonString">JSON字符串</param>
        ''' <param name="columns">指定列名 (string or ListCOM, 默认无)</param>
        ''' <param name="hasHeader">指示数据的第一行是否为列标题</param>
        Public Function LoadFromJson(jsonString As String, Optional columns As Object = Nothing, Optional hasHeader As Boolean = False) As DataFrameCOM Implements IDataFrameCOM.LoadFromJson

            ' 1. 基础字符串检查
            If String.IsNullOrEmpty(jsonString) Then Return Me

            ' Any exception from parsing or reshaping falls into the Catch below and is swallowed,
            ' so malformed JSON leaves _data, _columns and _index exactly as they were; the fields
            ' are replaced only after every check has passed.
            Try
                ' 2. 解析 JSON 字符串为 JToken (可以是 JObject 或 JArray)
                Dim rootToken As JToken = JToken.Parse(jsonString)

                ' 3. 数据容器
                Dim extractedData As Object(,) = Nothing      ' 用于暂存从 JSON 解析出的原始 2D 数组
                ' Names from the object form are used only when hasHeader is False and their count
                ' equals the data width; in every other case they are ignored.
                Dim extractedColumns As ListCOM.ListCOM = Nothing     ' 用于暂存 JSON 中显式指定的列名列表
                ' Used only when its length equals the final number of data rows; otherwise a
                ' default 0-based index is generated.
                Dim extractedIndex As ListCOM.ListCOM = Nothing       ' 用于暂存 JSON 中显式指定的行索引列表

                ' --- 开始根据 JToken 的类型进行解析 ---

                ' 4. 检查是否为数组格式 ([[...]] or [{...}])
                If rootToken.Type = JTokenType.Array Then
                    ' A top-level array is the data body itself, so this form cannot carry column
                    ' names or an index. An array of objects is not expanded into fields: each
                    ' non-array row becomes a single value in the first column.
                    extractedData = JArrayTo2DArray(DirectCast(rootToken, JArray))
                ElseIf rootToken.Type = JTokenType.Object Then ' 5. 检查是否为对象格式 ({"data": ..., "columns": ..., "index": ...})
                    ' Only the "data", "columns" and "index" keys are read. A missing or non-array
                    ' "data" leaves extractedData as Nothing, and the method then returns without
                    ' changes.
                    Dim rootObject As JObject = DirectCast(rootToken, JObject)

                    ' 5.1. 提取 data 字段
                    If rootObject("data") IsNot Nothing AndAlso rootObject("data").Type = JTokenType.Array Then
                        ' 确保值是数组类型
                        extractedData = JArrayTo2DArray(DirectCast(rootObject("data"), JArray))
                    End If

                    ' 5.2. 提取 columns 字段 (可选) - 仅值为列名
                    If rootObject("columns") IsNot Nothing AndAlso rootObject("columns").Type = JTokenType.Array Then
                        extractedColumns = New ListCOM.ListCOM()

                        ' 正常的列名名称列表 (如 ["col1", "col2"])
                        For Each colToken In DirectCast(rootObject("columns"), JArray)
                            ' Each token is stringified, so a numeric name such as 5 becomes the
                            ' text "5".
                            extractedColumns.Add(colToken.ToString())
                        Next
                    End If

                    ' 5.3. 提取 index 字段 (可选)
                    If rootObject("index") IsNot Nothing AndAlso rootObject("index").Type = JTokenType.Array Then
                        extractedIndex = New ListCOM.ListCOM()

                        ' Index values keep their JSON-derived .NET types, so a number stays
                        ' numeric, unlike column names and the labels SetIndex produces, which are
                        ' strings.
                        For Each idxToken In DirectCast(rootObject("index"), JArray)
                            ' 使用 ToObject(Of Object)() 更通用, 它会根据 JToken 的类型自动转换为 .NET 类型
                            extractedIndex.Add(idxToken.ToObject(Of Object)())
                        Next
                    End If
                End If

                ' --- 统一处理解析出的数据 ---
                ' 检查是否成功解析出了核心的 data
                If extractedData Is Nothing Then
                    ' Reached for inputs such as {"columns":["a"]} that have no usable data array.
                    Return Me
                End If

                ' 检查数据是否为空
                Dim dataRows As Integer = extractedData.GetLength(0)
                ' JArrayTo2DArray already returns Nothing for empty input, so this check guards a
                ' second time against a zero-sized grid before any indexing by dataRows - 1 or
                ' dataCols - 1.
                Dim dataCols As Integer = extractedData.GetLength(1)
                If dataRows = 0 OrElse dataCols = 0 Then
                    Return Me ' 空数据不做任何处理
                End If

                ' Starts empty and is filled by ResolveTargetColumns with the names of the
                ' selected columns, in the order the columns argument asks for.
                Dim potentialCols As New ListCOM.ListCOM() ' 最终的列名
                Dim finalIndex As New ListCOM.ListCOM() ' 最终的行索引
                Dim potentialData As Object(,) ' 可能被 Columns 参数过滤后的数据体

                ' The header row is consumed as names. For example, [["a",null],[1,2],[3,4]] gives
                ' the columns "a" and "Col1" and two body rows. "columns" from the JSON object is
                ' not consulted on this path.
                If hasHeader Then
                    ' 第一行作为列名, 缺失用 Col{i} 补全
                    Dim headerNames(dataCols - 1) As String
                    For c As Integer = 0 To dataCols - 1
                        headerNames(c) = If(extractedData(0, c) Is Nothing, "Col" & c, extractedData(0, c).ToString())
                    Next

                    ' --- 列过滤/顺序调整 ---
                    Dim targetColumnIndices As List(Of Integer) = ResolveTargetColumns(headerNames, columns, potentialCols)

                    ' An empty selection means the columns argument matched nothing, and the frame
                    ' is left unchanged rather than emptied.
                    If targetColumnIndices.Count = 0 Then
                        Return Me ' 没有有效列, 不修改 DataFrame
                    End If

                    ' Body row r reads source row r + 1 to skip the header. Output column c reads
                    ' source column targetColumnIndices(c), which applies both the filtering and
                    ' the reordering.
                    Dim bodyRowCount As Integer = dataRows - 1 ' 数据体行数 (不含标题行)
                    If bodyRowCount > 0 Then
                        potentialData = New Object(bodyRowCount - 1, targetColumnIndices.Count - 1) {}
                        For r As Integer = 0 To bodyRowCount - 1
                            For c As Integer = 0 To targetColumnIndices.Count - 1
                                potentialData(r, c) = extractedData(r + 1, targetColumnIndices(c))
                            Next
                        Next
                    Else
                        ' A header-only input returns without touching the frame, whereas
                        ' LoadFromListCOM clears the data and keeps the header names in the same
                        ' situation.
                        Return Me ' 只有标题行, 没有数据
                    End If
                Else
                    ' 列名处理: 如果有 extractedColumns 使用它, 否则使用默认 Column0, Column1...
                    Dim potentialColumnNames(dataCols - 1) As String

                    ' The count must match the grid width exactly. For example, two names for
                    ' three-column data are discarded, and Column0, Column1 and Column2 are used
                    ' instead.
                    If extractedColumns IsNot Nothing AndAlso extractedColumns.Count = dataCols Then
                        ' 使用 JSON 中指定的列名
                        For i As Integer = 0 To dataCols - 1
                            potentialColumnNames(i) = extractedColumns(i).ToString()
                        Next
                    Else
                        ' 使用默认列名
                        For i As Integer = 0 To dataCols - 1
                            ' Default names use the "Column" prefix, while gaps in a header row
                            ' use "Col"; the two paths therefore produce different names for the
                            ' same position.
                            potentialColumnNames(i) = "Column" & i
                        Next
                    End If

                    ' --- 列过滤/顺序调整 ---
                    Dim targetColumnIndices As List(Of Integer) = ResolveTargetColumns(potentialColumnNames, columns, potentialCols)

                    If targetColumnIndices.Count = 0 Then
                        Return Me ' 没有有效列, 不修改 DataFrame
                    End If

                    ' 根据目标列索引列表, 从 extractedData 中提取数据
                    potentialData = New Object(dataRows - 1, targetColumnIndices.Count - 1) {}
                    ' Without a header every source row is data, so the copy starts at row 0 with
                    ' no offset.
                    For r As Integer = 0 To dataRows - 1
                        For c As Integer = 0 To targetColumnIndices.Count - 1
                            Dim originalColIndex As Integer = targetColumnIndices(c)
                            potentialData(r, c) = extractedData(r, originalColIndex)
                        Next
                    Next
                End If

                ' --- 最终赋值 ---
                Dim numRows As Integer = If(hasHeader, dataRows - 1, dataRows)

                ' The index must match the body length. For example, three data arrays with
                ' hasHeader True give numRows = 2, so a three-element "index" is rejected in
                ' favour of 0, 1.
                If extractedIndex IsNot Nothing AndAlso extractedIndex.Count = numRows Then
                    ' 使用从 JSON 中提取的 Index
                    finalIndex = extractedIndex
                Else
                    ' 使用默认的范围索引 (0, 1, 2, ...)
                    For i As Integer = 0 To numRows - 1
                        finalIndex.Add(i)
                    Next
                End If

                ' All three fields are replaced together here, after every early return, so the
                ' frame never holds data from one load with columns or an index from another.
                _data = potentialData
                _columns = potentialCols
                _index = finalIndex
                ' 重置缓存后, 后续列访问会重新建立
                RebuildIndexCache()
                ' Both cache calls come after the three fields are replaced, so they work from the
                ' new index and column names.
                InvalidateColumnCache()

            Catch ex As Exception
                ' 捕获解析或处理过程中的任何异常 (JSON 格式错误, 数据类型解析失败等)
                ' 不抛出, 保持返回 Me
            End Try

            ' 返回自身
            Return Me

        End Function

        ' 辅助函数: 将 JArray 转换为 2D 对象数组
        ' 处理不规则数组的情况
        Private Function JArrayTo2DArray(sourceArray As JArray) As Object(,)
            ' Returning Nothing signals "no data" to LoadFromJson, which then returns Me
            ' unchanged.
            If sourceArray Is Nothing OrElse sourceArray.Count = 0 Then
                Return Nothing
            End If

            Dim totalRows As Integer = sourceArray.Count
            Dim colCount As Integer = 0

            ' 先找到最大的列数
            For Each rowToken In sourceArray
                ' The first pass finds the widest row: a nested array counts by its length, and
                ' any other token counts as width 1. For example, [[1,2],[3],5] gives 3 rows and a
                ' width of 2.
                If rowToken.Type = JTokenType.Array Then
                    Dim jRowArray As JArray = DirectCast(rowToken, JArray)
                    If jRowArray.Count > colCount Then
                        colCount = jRowArray.Count
                    End If
                Else
                    ' 如果行不是数组, 算作一列 (如 [1, 2, 3])
                    If 1 > colCount Then
                        colCount = 1
                    End If
                End If
            Next

            ' totalRows cannot be 0 after the check above. colCount is 0 only when every row is an
            ' empty array, as in [[],[]].
            If totalRows = 0 OrElse colCount = 0 Then
                Return Nothing
            End If

            ' The grid is rectangular, so short rows are padded. Continuing the example, [3]
            ' becomes (3, Nothing) and the scalar 5 becomes (5, Nothing).
            Dim data(totalRows - 1, colCount - 1) As Object

            For i As Integer = 0 To totalRows - 1
                Dim rowToken As JToken = sourceArray(i)
                If rowToken.Type = JTokenType.Array Then
                    Dim jRowArray As JArray = DirectCast(rowToken, JArray)
                    For j As Integer = 0 To colCount - 1
                        If j < jRowArray.Count Then
                            ' 使用 ToObject(Of Object)() 进行转换, 它会处理大部分基本类型
                            data(i, j) = jRowArray(j).ToObject(Of Object)()
                        Else
                            data(i, j) = Nothing ' JSON数组行长度不足, 填充为 Nothing
                        End If
                    Next
                Else
                    ' 如果行不是数组, 将整个值放在第一列
                    data(i, 0) = rowToken.ToObject(Of Object)()
                    For j As Integer = 1 To colCount - 1
                        data(i, j) = Nothing
                    Next
                End If
            Next
            Return data
        End Function

        ' 从 ListCOM 对象加载数据 (ListCOM 或 System.Array 的一维数组)
        Public Function LoadFromListCOM(listData As Object, Optional hasHeader As Boolean = False) As DataFrameCOM Implements IDataFrameCOM.LoadFromListCOM
            ' Unlike LoadFromJson there is no Try here, so an exception raised while reading the
            ' rows propagates to the caller.
            If listData Is Nothing Then Return Me

            Dim sourceList As ListCOM.ListCOM = TryCast(listData, ListCOM.ListCOM)
            ' A ListCOM is used as it is, and a System.Array is copied element by element into a
            ' new ListCOM. Any other type leaves sourceList as Nothing, and the method returns Me.
            If sourceList Is Nothing AndAlso TypeOf listData Is System.Array Then
                ' 将普通一维数组转为 ListCOM
                sourceList = New ListCOM.ListCOM()
                For Each item In DirectCast(listData, System.Array)
                    sourceList.Add(item)
                Next
            End If
            If sourceList Is Nothing OrElse sourceList.Count = 0 Then Return Me

            ' 计算最大列数, 不规则的行按最大列数补齐
            Dim maxCols As Integer = 0
            ' Width counts only ListCOM rows and one-dimensional array rows; scalar rows add
            ' nothing, unlike the JSON loader. A list made only of scalars such as 1, 2, 3
            ' therefore gives maxCols = 0 and leaves the frame unchanged.
            For i As Integer = 0 To sourceList.Count - 1
                Dim rowObj As Object = sourceList(i)
                If TypeOf rowObj Is ListCOM.ListCOM Then
                    Dim innerList As ListCOM.ListCOM = DirectCast(rowObj, ListCOM.ListCOM)
                    If innerList.Count > maxCols Then maxCols = innerList.Count
                ElseIf TypeOf rowObj Is System.Array Then
                    Dim innerArr As System.Array = DirectCast(rowObj, System.Array)
                    If innerArr.Rank = 1 AndAlso innerArr.Length > maxCols Then maxCols = innerArr.Length
                End If
            Next
            If maxCols = 0 Then Return Me

            Dim totalRows As Integer = sourceList.Count
            Dim colCount As Integer = maxCols

            Dim listColumns As New ListCOM.ListCOM()
            Dim listIndex As New ListCOM.ListCOM()
            Dim data As Object(,)

            If hasHeader Then
                ' 第一行作为列名, 不足或缺失用 Col{i} 补全
                Dim headerRow As Object() = TryGetInnerValues(sourceList(0), colCount)
                For j As Integer = 0 To colCount - 1
                    If headerRow IsNot Nothing AndAlso j < headerRow.Length AndAlso headerRow(j) IsNot Nothing Then
                        listColumns.Add(headerRow(j).ToString())
                    Else
                        listColumns.Add("Col" & j)
                    End If
                Next
                Dim dataRowCount As Integer = totalRows - 1
                If dataRowCount > 0 Then
                    data = New Object(dataRowCount - 1, colCount - 1) {}
                    For i As Integer = 0 To dataRowCount - 1
                        ' Data row i reads source row i + 1 to skip the header. A scalar source
                        ' row yields Nothing from TryGetInnerValues and becomes a row of Nothing
                        ' values.
                        Dim rowArr As Object() = TryGetInnerValues(sourceList(i + 1), colCount)
                        For j As Integer = 0 To colCount - 1
                            data(i, j) = If(rowArr IsNot Nothing AndAlso j < rowArr.Length, rowArr(j), Nothing)
                        Next
                    Next
                Else
                    ' 没有数据行
                    _data = Nothing
                    _columns = listColumns
                    _index = New ListCOM.ListCOM()
                    InvalidateColumnCache()
                    Return Me
                End If
            Else
                ' 没有标题时自动生成列名
                For j As Integer = 0 To colCount - 1
                    ' Generated names follow the same "Column" prefix as the JSON loader's default
                    ' names.
                    listColumns.Add("Column" & j)
                Next
                data = New Object(totalRows - 1, colCount - 1) {}
                For i As Integer = 0 To totalRows - 1
                    Dim rowArr As Object() = TryGetInnerValues(sourceList(i), colCount)
                    For j As Integer = 0 To colCount - 1
                        data(i, j) = If(rowArr IsNot Nothing AndAlso j < rowArr.Length, rowArr(j), Nothing)
                    Next
                Next
            End If

            ' 行索引
            Dim numRows As Integer = If(hasHeader, totalRows - 1, totalRows)
            ' This loader has no way to supply labels, so the index is always the positions 0 to
            ' numRows - 1.
            For i As Integer = 0 To numRows - 1
                listIndex.Add(i)
            Next

            _data = data
            _columns = listColumns
            _index = listIndex
            RebuildIndexCache()
            InvalidateColumnCache()

            Return Me
        End Function

        ' [辅助方法] 尝试从一维数组或ListCOM中安全提取值
        Private Function TryGetInnerValues(rowObj As Object, colCount As Integer) As Object()
            ' Returns an array of length Max(colCount, source length) filled with the first Min of
            ' the two values. For example, colCount 3 and a two-item row give [a, b, Nothing].
            ' Callers read only indices below colCount.
            If rowObj Is Nothing Then Return Nothing

            If TypeOf rowObj Is ListCOM.ListCOM Then
                Dim innerList As ListCOM.ListCOM = DirectCast(rowObj, ListCOM.ListCOM)
                Dim values(Math.Max(colCount, innerList.Count) - 1) As Object
                For k As Integer = 0 To Math.Min(colCount, innerList.Count) - 1
                    values(k) = innerList(k)
                Next
                Return values
            ElseIf TypeOf rowObj Is System.Array Then
                Dim innerArr As System.Array = DirectCast(rowObj, System.Array)
                If innerArr.Rank = 1 Then
                    Dim values(Math.Max(colCount, innerArr.Length) - 1) As Object
                    Dim limit As Integer = Math.Min(colCount, innerArr.Length)
                    For k As Integer = 0 To limit - 1
                        ' Reading from GetLowerBound(0) + k lets arrays with a non-zero lower
                        ' bound, such as 1-based arrays, be read from their first element.
                        values(k) = innerArr.GetValue(innerArr.GetLowerBound(0) + k)
                    Next
                    Return values
                End If
            End If

            ' Scalars and multi-dimensional arrays give Nothing, which callers treat as a row of
            ' missing values.
            Return Nothing
        End Function

        ' 从 Excel 区域加载数据 (Selection) 到 DataFrame 中
        Public Function LoadFromSelection(Optional appIdentifier As Object = "excel",
                                          Optional columns As Object = Nothing,
                                          Optional hasHeader As Boolean = False) As DataFrameCOM Implements IDataFrameCOM.LoadFromSelection
            ' Any failure while reaching the application or reading the selection is caught below,
            ' and the frame is returned unchanged.
            Try
                '  获取 Excel Application 对象
                Dim appName As String = "excel"
                ' COM callers that omit an optional argument can pass System.Reflection.Missing,
                ' which is treated like Nothing so that the default "excel" is kept.
                If appIdentifier IsNot Nothing AndAlso Not TypeOf appIdentifier Is Missing Then
                    appName = appIdentifier.ToString()
                End If

                Dim helper As New ExcelHelper.ExcelHelper

                '  获取 Excel Selection 对象
                Dim selection As Object = helper.GetSelection(appName)
                If selection Is Nothing Then Return Me

                '  获取 Excel Range 的值 (通常是二维数组)
                Dim value2 As Object = helper.GetValue(selection, Nothing)

                If value2 Is Nothing Then Return Me

                ' The selection's value, together with the columns and hasHeader arguments, is
                ' handed to LoadFromArray, which does the actual loading and returns the frame.
                Return LoadFromArray(value2, columns, hasHeader)

            Catch ex As Exception
                ' 捕获任何异常 (如 Excel 对象不存在, 区域不可用等)
                ' 作为直接加载工具执行, 不显示消息框
                Return Me ' 返回原始 DataFrame 或空 DataFrame
            End Try
        End Function

        ' 属性: 数据行数
        Public ReadOnly Property RowCount As Integer Implements IDataFrameCOM.RowCount
            Get
                ' Both counts come from the shape of _data alone, not from _columns or _index, so
                ' they read 0 whenever _data is Nothing.
                Return If(_data IsNot Nothing, _data.GetLength(0), 0)
            End Get
        End Property

        ' 属性: 数据列数
        Public ReadOnly Property ColumnCount As Integer Implements IDataFrameCOM.ColumnCount
            Get
                Return If(_data IsNot Nothing, _data.GetLength(1), 0)
            End Get
        End Property

        ' 属性: 列名列表 (返回副本)
        Public ReadOnly Property ColsNameList() As ListCOM.ListCOM Implements IDataFrameCOM.ColsNameList
            Get
                ' When _columns is unset, a new empty ListCOM is returned, so callers never
                ' receive Nothing.
                Return If(_columns IsNot Nothing, _columns.Clone(), New ListCOM.ListCOM())
            End Get
        End Property

        ' 属性: 索引列表 (返回副本)
        Public ReadOnly Property Index() As ListCOM.ListCOM Implements IDataFrameCOM.Index
            Get
                Return If(_index IsNot Nothing, _index.Clone(), New ListCOM.ListCOM())
            End Get
        End Property

        ' 属性: 原始行索引列表 (返回副本)
        Public ReadOnly Property OriginIndex() As ListCOM.ListCOM Implements IDataFrameCOM.OriginIndex
            Get
                ' The result is a freshly built ListCOM filled item by item from _originIndex, and
                ' it is empty when no origin index is set.
                Dim result As New ListCOM.ListCOM()
                If _originIndex IsNot Nothing Then
                    For Each idx In _originIndex
                        result.Add(idx)
                    Next
                End If
                Return result
            End Get
        End Property

        ' ================================================================
        ' 标签行索引访问方法 （使用 "At" 前缀避免与 COM 默认属性冲突）
        ' ================================================================

        ' 根据行号和列名获取或设置值
        Public Property Value(rowIndex As Integer, columnName As String) As Object
            Get
                ' rowIndex is a position, not a label. Both the getter and the setter throw on a
                ' bad row or column, whereas At returns Nothing in the same cases.
                If rowIndex < 0 OrElse rowIndex >= RowCount Then
                    Throw New IndexOutOfRangeException($"行索引越界: {rowIndex} (有效范围: 0-{RowCount - 1})")
                End If
                Dim colIdx As Integer = GetColumnIndex(columnName)
                If colIdx < 0 Then
                    Throw New ArgumentException($"列名不存在: {columnName}")
                End If
                Return _data(rowIndex, colIdx)
            End Get
            Set(newValue As Object)
                If rowIndex < 0 OrElse rowIndex >= RowCount Then
                    Throw New IndexOutOfRangeException($"行索引越界: {rowIndex}")
                End If
                Dim colIdx As Integer = GetColumnIndex(columnName)
                If colIdx < 0 Then
                    Throw New ArgumentException($"列名不存在: {columnName}")
                End If
                _data(rowIndex, colIdx) = newValue
            End Set
        End Property

        ' 根据标签获取单元格值（At(rowLabel, colName) 语法）
        Public Function At(rowLabel As String, columnName As String) As Object Implements IDataFrameCOM.At
            ' A missing row label or column name returns Nothing, which callers cannot tell apart
            ' from a cell that holds Nothing.
            Dim rowIdx As Integer = IndexOfInternal(rowLabel)
            If rowIdx < 0 Then Return Nothing

            Dim colIdx As Integer = GetColumnIndex(columnName)
            If colIdx < 0 Then Return Nothing

            Return _data(rowIdx, colIdx)
        End Function

        ' 根据标签设置单元格值（SetAt(rowLabel, colName, newValue) 语法）
        Public Sub SetAt(rowLabel As String, columnName As String, value As Object) Implements IDataFrameCOM.SetAt
            ' Unlike At this throws on a missing label or column, and it writes into this frame's
            ' _data directly instead of returning a new frame.
            Dim rowIdx As Integer = IndexOfInternal(rowLabel)
            If rowIdx < 0 Then
                Throw New ArgumentException($"行标签不存在: {rowLabel}")
            End If

            Dim colIdx As Integer = GetColumnIndex(columnName)
            If colIdx < 0 Then
                Throw New ArgumentException($"列不存在: {columnName}")
            End If

            _data(rowIdx, colIdx) = value
        End Sub

        ' 将指定列设置为 Index
        Public Function SetIndex(columnName As String, Optional drop As Boolean = True, Optional verifyUnique As Boolean = False) As DataFrameCOM Implements IDataFrameCOM.SetIndex
            ' The column is looked up before any work starts, so an unknown name throws before
            ' anything is built.
            Dim colIdx As Integer = GetColumnIndex(columnName)
            If colIdx < 0 Then
                Throw New ArgumentException($"设置索引失败: 列 {columnName} 不存在")
            End If

            Dim newIndex As New ListCOM.ListCOM()
            Dim seenIndices As New HashSet(Of String)

            For i As Integer = 0 To RowCount - 1
                Dim val As Object = _data(i, colIdx)
                ' Labels are strings, and a Nothing cell becomes "Row" plus its position; for
                ' example, a Nothing in row 2 gives "Row2".
                Dim indexStr As String = If(val Is Nothing, "Row" & i, val.ToString())

                ' seenIndices is filled on every row but checked only when verifyUnique is True,
                ' so duplicate labels are accepted by default.
                If verifyUnique AndAlso seenIndices.Contains(indexStr) Then
                    Throw New InvalidOperationException($"索引值重复: {indexStr}，请确保列值唯一或关闭验证")
                End If

                seenIndices.Add(indexStr)
                newIndex.Add(indexStr)
            Next

            ' 创建新的 DataFrame
            Dim result As New DataFrameCOM(CType(_data.Clone(), Object(,)), _columns.Clone(), newIndex, Nothing)

            ' With drop set, the source column is removed from the new frame, so its values
            ' survive only as index labels.
            If drop Then
                Return result.DropColumn(columnName)
            Else
                Return result
            End If
        End Function

        ' 根据标签获取行数据
        Public Function Loc(labels As Object) As DataFrameCOM Implements IDataFrameCOM.Loc
            ' Each requested label is stringified, with Nothing becoming "", and then looked up.
            ' Missing labels are skipped silently, so ["a","zz","c"] with no "zz" returns rows a
            ' and c.
            Dim targetIndices As ListCOM.ListCOM = ConvertToListCOM(labels)

            If targetIndices.Count = 0 Then Return New DataFrameCOM()

            ' 获取标签列表中每个标签对应的在 index 中的位置
            Dim originalIndices As New List(Of Integer)()
            For i As Integer = 0 To targetIndices.Count - 1
                Dim label As Object = targetIndices(i)
                Dim strLabel As String = If(label Is Nothing, "", label.ToString())
                Dim rowIdx As Integer = IndexOfInternal(strLabel)

                ' Repeated labels are added again, so the same row can appear more than once,
                ' unlike ILoc, which drops repeats.
                If rowIdx >= 0 Then
                    originalIndices.Add(rowIdx)
                Else
                    ' 标签不存在时忽略
                End If
            Next

            ' When no label matched, a new empty frame is returned instead of throwing.
            If originalIndices.Count = 0 Then Return New DataFrameCOM()

            Return SubSetByRows(originalIndices)
        End Function

        ' 根据行索引号获取行数据 -> 返回单行 DictionaryCOM (列名 -> 值)
        Public Function Row(rowIndex As Integer) As DictionaryCOM.DictionaryCOM Implements IDataFrameCOM.Row
            If rowIndex < 0 OrElse rowIndex >= RowCount Then
                Throw New IndexOutOfRangeException($"行索引越界: {rowIndex} (有效范围: 0-{RowCount - 1})")
            End If

            Dim rowDictionary As New DictionaryCOM.DictionaryCOM()
            For i As Integer = 0 To ColumnCount - 1
                ' Each key is taken from _columns at the same position as the value's column in
                ' _data.
                rowDictionary.Add(_columns(i).ToString(), _data(rowIndex, i), False)
            Next
            Return rowDictionary
        End Function

        ' 根据列索引号获取列数据 -> 返回单列 ListCOM (不含列名)
        Public Function ColByIndex(colIndex As Integer) As ListCOM.ListCOM Implements IDataFrameCOM.ColByIndex
            ' The column is chosen by position; the result holds only the values, in row order.
            If colIndex < 0 OrElse colIndex >= ColumnCount Then
                Throw New IndexOutOfRangeException($"列索引越界: {colIndex} (有效范围: 0-{ColumnCount - 1})")
            End If

            Dim result As New ListCOM.ListCOM()
            For i As Integer = 0 To RowCount - 1
                result.Add(_data(i, colIndex))
            Next
            Return result
        End Function

        ' 根据行号位置提取行 (返回新的 DataFrame)
        Public Function ILoc(rowIndices As Object) As DataFrameCOM Implements IDataFrameCOM.ILoc
            ' Accepts an integral scalar, a ListCOM, an array, or any value IsNumeric accepts.
            ' CInt rounds, so 1.6 selects row 2, and non-numeric list items are skipped.
            Dim targetIndices As New List(Of Integer)

            ' 解析参数 (支持单个索引或索引列表)
            If TypeOf rowIndices Is Integer OrElse TypeOf rowIndices Is Long OrElse TypeOf rowIndices Is Short Then
                targetIndices.Add(CInt(rowIndices))
            ElseIf TypeOf rowIndices Is ListCOM.ListCOM Then
                Dim list As ListCOM.ListCOM = DirectCast(rowIndices, ListCOM.ListCOM)
                For i As Integer = 0 To list.Count - 1
                    Dim val As Object = list(i)
                    If IsNumeric(val) Then targetIndices.Add(CInt(val))
                Next
            ElseIf TypeOf rowIndices Is Array Then
                For Each val As Object In DirectCast(rowIndices, Array)
                    If IsNumeric(val) Then targetIndices.Add(CInt(val))
                Next
            ElseIf IsNumeric(rowIndices) Then
                targetIndices.Add(CInt(rowIndices))
            End If

            If targetIndices.Count = 0 Then Return New DataFrameCOM()

            ' 过滤并验证索引范围
            Dim validIndices As New List(Of Integer)
            Dim usedIndices As New HashSet(Of Integer)

            ' Out-of-range and repeated positions are dropped while first-seen order is kept. For
            ' example, with RowCount 4, the request [3, -1, 3, 9, 0] selects [3, 0].
            For Each idx In targetIndices
                If idx >= 0 AndAlso idx < RowCount AndAlso Not usedIndices.Contains(idx) Then
                    validIndices.Add(idx)
                    usedIndices.Add(idx)
                End If
            Next

            If validIndices.Count = 0 Then Return New DataFrameCOM()

            ' 返回子集 DataFrame (保持给定顺序, 去除重复与越界的行号)
            Return SubSetByRows(validIndices)
        End Function

        ' 检查标签是否存在
        Public Function ContainsLabel(label As String) As Boolean Implements IDataFrameCOM.ContainsLabel
            ' Uses the same string label lookup as At and Loc.
            Return IndexOfInternal(label) >= 0
        End Function

        ' 更新单个行标签
        Public Function RenameLabel(oldLabel As String, newLabel As String) As DataFrameCOM Implements IDataFrameCOM.RenameLabel
            ' An unknown old label throws. The rename is applied to a new frame, so this frame's
            ' index is unchanged.
            Dim rowIdx As Integer = IndexOfInternal(oldLabel)
            If rowIdx < 0 Then
                Throw New ArgumentException($"标签 {oldLabel} 不存在")
            End If

            Dim newIndex As ListCOM.ListCOM = _index.Clone()
            newIndex.SetValue(rowIdx, newLabel)

            Return New DataFrameCOM(CType(_data.Clone(), Object(,)), _columns.Clone(), newIndex, Nothing)
        End Function

        ' 设置行标签 (IndexLabels), 由索引标签列表指定
        Public Function SetIndexLabels(indexLabels As Object) As DataFrameCOM Implements IDataFrameCOM.SetIndexLabels
            ' An empty frame yields a new empty DataFrameCOM, not Me, and the argument is not
            ' examined.
            If RowCount = 0 Then
                Return New DataFrameCOM()
            End If

            Dim newIndex As ListCOM.ListCOM = ConvertToListCOM(indexLabels)

            ' The label count must equal RowCount exactly; there is no padding or truncation.
            If newIndex.Count <> RowCount Then
                Throw New ArgumentException($"索引标签数量({newIndex.Count})与数据行数({RowCount})不匹配")
            End If

            ' 确保标签是字符串格式
            Dim finalIndex As New ListCOM.ListCOM()
            For i As Integer = 0 To newIndex.Count - 1
                Dim val As Object = newIndex(i)
                ' Labels are stringified, and Nothing becomes "Row" plus its position, matching
                ' SetIndex.
                finalIndex.Add(If(val Is Nothing, "Row" & i, val.ToString()))
            Next

            Return New DataFrameCOM(CType(_data.Clone(), Object(,)), _columns.Clone(), finalIndex, Nothing)
        End Function

        ' 重置索引, 将当前索引标签作为新的一列插入并生成新的默认索引
        Public Function ResetIndex(Optional columnName As String = "Index") As DataFrameCOM Implements IDataFrameCOM.ResetIndex
            ' A null or empty name skips the new column, and only the index is replaced with
            ' positions 0 to RowCount - 1.
            If String.IsNullOrEmpty(columnName) Then
                ' 不创建新列, 只生成默认索引
                Dim newIndex As New ListCOM.ListCOM()
                For i As Integer = 0 To RowCount - 1
                    newIndex.Add(i)
                Next
                Return New DataFrameCOM(CType(_data.Clone(), Object(,)),
                                    _columns.Clone(), newIndex, Nothing)
            End If

            ' 创建新列数据: 原索引标签列
            Dim newColCount As Integer = ColumnCount + 1
            ' The grid is one column wider: the old labels fill column 0 and every original column
            ' shifts right by one. For example, index ["a","b"] with column X gives columns
            ' [Index, X], rows (a, x0) and (b, x1), and index 0, 1.
            Dim newData(RowCount - 1, newColCount - 1) As Object
            Dim newColumns As New ListCOM.ListCOM()

            ' 第一列: 原索引标签列
            newColumns.Add(columnName)

            ' 复制原有列
            For j As Integer = 0 To ColumnCount - 1
                newColumns.Add(_columns(j))
            Next

            ' 填充数据
            For i As Integer = 0 To RowCount - 1
                ' 第一列: 原索引标签
                newData(i, 0) = _index(i)

                ' 其余列: 原数据
                For j As Integer = 0 To ColumnCount - 1
                    newData(i, j + 1) = _data(i, j)
                Next
            Next

            ' 生成新的默认索引
            Dim newIndexList As New ListCOM.ListCOM()
            For i As Integer = 0 To RowCount - 1
                newIndexList.Add(i)
            Next

            Return New DataFrameCOM(newData, newColumns, newIndexList, Nothing)
        End Function

        ' 按列名获取列数据 (name = 单个列名)
        Public Function Col(columnName As String) As ListCOM.ListCOM Implements IDataFrameCOM.Col
            Dim colIdx As Integer = GetColumnIndex(columnName)
            If colIdx < 0 Then
                Throw New ArgumentException($"列不存在: {columnName}")
            End If

            Dim result As New ListCOM.ListCOM()
            For i As Integer = 0 To RowCount - 1
                result.Add(_data(i, colIdx))
            Next

            Return result
        End Function

        ' 按列名获取多列数据 (names = 单个, 多个, 列表, 支持通配符, 返回 DataFrame)
        Public Function Cols(columnNames As Object) As DataFrameCOM Implements IDataFrameCOM.Cols
            ' Each name is trimmed, and blank names are skipped. An exact name match is tried
            ' first, then a pattern match, and a name matching neither throws.
            Dim names As ListCOM.ListCOM = ParseColumnNames(columnNames)
            If names.Count = 0 Then
                Throw New ArgumentException("至少指定一列")
            End If

            Dim colIndices As New List(Of Integer)()
            Dim resultColumns As New List(Of String)()

            For i As Integer = 0 To names.Count - 1
                Dim nameStr As String = names(i).ToString().Trim()
                If String.IsNullOrEmpty(nameStr) Then
                    Continue For
                End If

                Dim idx As Integer = GetColumnIndex(nameStr)

                ' 如果精确匹配失败, 尝试通配符匹配
                If idx < 0 Then
                    Dim matchedCols As ListCOM.ListCOM = MatchColumnsByPattern(nameStr)
                    If matchedCols.Count > 0 Then
                        ' 将通配符匹配的结果添加到 colIndices 和 resultColumns
                        Dim matchedArray As String() = matchedCols.ToArrayOfStrings("")
                        ' Pattern matches are appended in the order MatchColumnsByPattern returns
                        ' them. Nothing removes duplicates, so a column requested twice appears
                        ' twice in the result.
                        For Each matchedName In matchedArray
                            Dim matchedIdx As Integer = GetColumnIndex(matchedName.ToString())
                            If matchedIdx >= 0 Then
                                colIndices.Add(matchedIdx)
                                resultColumns.Add(matchedName.ToString())
                            End If
                        Next
                    Else
                        Throw New ArgumentException($"列不存在: {nameStr}")
                    End If
                Else
                    colIndices.Add(idx)
                    resultColumns.Add(nameStr)
                End If
            Next

            If colIndices.Count = 0 Then
                Throw New ArgumentException("未找到任何匹配的列")
            End If

            ' 构建新的 DataFrame (包含所有行)
            Dim resultData(RowCount - 1, colIndices.Count - 1) As Object
            Dim finalColumns As New ListCOM.ListCOM()

            For j As Integer = 0 To colIndices.Count - 1
                Dim originalColIdx As Integer = colIndices(j)
                finalColumns.Add(resultColumns(j))
                For i As Integer = 0 To RowCount - 1
                    resultData(i, j) = _data(i, originalColIdx)
                Next
            Next

            ' 返回新的 DataFrame, 保留索引标签
            Return New DataFrameCOM(resultData, finalColumns, _index.Clone(), Nothing)
        End Function

    End Class
End Namespace
