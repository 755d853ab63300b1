' Builds new frames from this one by filtering, sorting, reversing and slicing rows, and converts
' it to 1-based arrays, delimited text, JSON and nested ListCOM rows for VBA callers. Filter
' conditions arrive either as a JSON array or as a ListCOM of DictionaryCOM items. Both forms are
' normalized into dictionaries with column, op, value and logic keys, evaluated row by row, then
' optionally narrowed by a top-N max/min pass. The row-selecting methods collect row positions and
' pass them to SubSetByRows. SliceFlex builds its result directly because it also picks columns,
' and none of the code here writes to _data, _columns or _index.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices

Imports Newtonsoft.Json.Linq
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Namespace DataFrameCOM

    Partial Public Class DataFrameCOM
        Implements IDataFrameCOM

        '
        ' 摘要: 筛选行
        ' conditions:
        '   ListCOM（元素为DictionaryCOM）或JSON字符串
        ' 返回结果:
        '   筛选后的新DataFrameCOM
        Public Function FilterBy(ByVal conditions As Object) As DataFrameCOM Implements IDataFrameCOM.FilterBy
            ' A null argument is rejected before the type dispatch, since neither parser could
            ' handle it.
            If conditions Is Nothing Then
                Throw New ArgumentException("FilterBy: 条件不能为空")
            End If

            Dim condList As List(Of Dictionary(Of String, Object)) = Nothing

            If TypeOf conditions Is String Then

                condList = ParseFilterConditionsJson(CStr(conditions))
            ElseIf TypeOf conditions Is ListCOM.ListCOM Then
                condList = ParseFilterConditionsList(CType(conditions, ListCOM.ListCOM))
            Else
                Throw New ArgumentException("FilterBy: 条件格式不支持，请使用ListCOM或JSON字符串")
            End If

            ' A JSON empty array or an empty ListCOM parses without error, so emptiness is checked
            ' here to fail loudly instead of returning every row.
            If condList Is Nothing OrElse condList.Count = 0 Then
                Throw New ArgumentException("FilterBy: 未解析到有效条件")
            End If

            ' Every referenced column is validated before any row is evaluated, so a bad column
            ' name fails the whole call rather than silently matching nothing.
            For Each cond As Dictionary(Of String, Object) In condList
                If cond("column") Is Nothing Then
                    Throw New ArgumentException("FilterBy: 条件缺少列名")
                End If
                Dim colName As String = cond("column").ToString()
                If ResolveColToken(colName, -1) < 0 Then
                    Throw New ArgumentException($"FilterBy: 列不存在: {colName}")
                End If
            Next

            Dim topNColIdx As Integer = -1
            Dim topNType As String = Nothing
            Dim topNCount As Integer = 0
            Dim nonTopNConds As New List(Of Dictionary(Of String, Object))
            ' Only the first max/min condition becomes the top-N selector; any later max/min
            ' conditions fall through into the ordinary condition list. A count that is missing or
            ' not an integer leaves topNCount at 0, and the top-N step is then skipped.
            For Each cond As Dictionary(Of String, Object) In condList
                Dim op = NormalizeOp(CStr(cond("op")))
                If (op = "max" OrElse op = "min") AndAlso topNColIdx < 0 Then
                    topNColIdx = ResolveColToken(CStr(cond("column")), -1)
                    topNType = op
                    Dim countVal = cond("value")
                    If countVal IsNot Nothing Then Integer.TryParse(countVal.ToString(), topNCount)
                Else
                    nonTopNConds.Add(cond)
                End If
            Next


            Dim candidateRows As New List(Of Integer)
            ' With no ordinary conditions every row is a candidate, so a filter made only of a
            ' max/min condition ranks the whole frame.
            If nonTopNConds.Count > 0 Then
                For rowIdx As Integer = 0 To RowCount - 1
                    If EvaluateCompoundCondition(rowIdx, nonTopNConds) Then candidateRows.Add(rowIdx)
                Next
            Else
                For rowIdx As Integer = 0 To RowCount - 1
                    candidateRows.Add(rowIdx)
                Next
            End If

            ' Candidates are ranked by numeric value: cells that are null, DBNull or not parseable
            ' as Double are dropped. Example: values 5, 9, 2 with op max and value 2 sort to 9, 5,
            ' 2 and keep the rows holding 9 and 5, in that ranked order rather than the original
            ' row order.
            If topNColIdx >= 0 AndAlso topNCount > 0 Then
                Dim numVals As New List(Of Tuple(Of Double, Integer))
                For Each rowIdx As Integer In candidateRows
                    Dim cellVal = _data(rowIdx, topNColIdx)
                    If cellVal Is Nothing OrElse IsDBNull(cellVal) Then Continue For
                    Dim num As Double
                    If Double.TryParse(CellToTextShared(cellVal), num) Then
                        numVals.Add(Tuple.Create(num, rowIdx))
                    End If
                Next
                If topNType = "max" Then
                    numVals.Sort(Function(a, b) b.Item1.CompareTo(a.Item1))
                Else
                    numVals.Sort(Function(a, b) a.Item1.CompareTo(b.Item1))
                End If
                ' The list is rebuilt from the ranked tuples, so after a top-N pass the result
                ' holds at most topNCount rows.
                candidateRows.Clear()
                For k As Integer = 0 To Math.Min(topNCount, numVals.Count) - 1
                    candidateRows.Add(numVals(k).Item2)
                Next
            End If

            Return SubSetByRows(candidateRows)
        End Function

        ''' <summary>
        ''' Missing keys get defaults (column "", op "=", value "", logic "AND") so later code can
        ''' index every key without checking. Any parse or shape error, such as an array element
        ''' that is not an object, is rethrown as ArgumentException.
        ''' </summary>
        Private Function ParseFilterConditionsJson(ByVal jsonStr As String) As List(Of Dictionary(Of String, Object))
            Dim condList As New List(Of Dictionary(Of String, Object))()
            Try
                Dim arr As JArray = JArray.Parse(jsonStr)
                For Each item As JObject In arr
                    Dim dict As New Dictionary(Of String, Object)()
                    Dim colToken = item("column")
                    dict("column") = If(colToken IsNot Nothing, colToken.ToString(), "")
                    Dim opToken = item("op")
                    dict("op") = If(opToken IsNot Nothing, opToken.ToString(), "=")
                    Dim valToken = item("value")
                    dict("value") = If(valToken IsNot Nothing, valToken.ToObject(Of Object)(), "")
                    Dim logicToken = item("logic")
                    dict("logic") = If(logicToken IsNot Nothing, logicToken.ToString(), "AND")
                    condList.Add(dict)
                Next
            Catch ex As Exception
                Throw New ArgumentException("FilterBy: JSON条件解析失败: " & ex.Message)
            End Try
            Return condList
        End Function

        ''' <summary>
        ''' Each element must be a DictionaryCOM. Each key accepts aliases, tried in order (for
        ''' example column, then col, then field), and missing op, value and logic get the same
        ''' defaults as the JSON path.
        ''' </summary>
        Private Function ParseFilterConditionsList(ByVal condItems As ListCOM.ListCOM) As List(Of Dictionary(Of String, Object))
            Dim condList As New List(Of Dictionary(Of String, Object))()
            For i As Integer = 0 To condItems.Count - 1
                Dim item = condItems(i)
                If TypeOf item Is DictionaryCOM.DictionaryCOM Then
                    Dim dicCom As DictionaryCOM.DictionaryCOM = CType(item, DictionaryCOM.DictionaryCOM)
                    Dim dict As New Dictionary(Of String, Object)()
                    dict("column") = GetDictValue(dicCom, "column", "col", "field")
                    Dim opObj = GetDictValue(dicCom, "op", "operator", "oper")
                    dict("op") = If(opObj IsNot Nothing, opObj.ToString(), "=")
                    Dim valObj = GetDictValue(dicCom, "value", "val", "compare")
                    dict("value") = If(valObj IsNot Nothing, valObj, "")
                    Dim logicObj = GetDictValue(dicCom, "logic", "andor", "relation")
                    dict("logic") = If(logicObj IsNot Nothing, logicObj.ToString(), "AND")
                    condList.Add(dict)
                Else
                    Throw New ArgumentException($"FilterBy: 条件[{i}]不是DictionaryCOM")
                End If
            Next
            Return condList
        End Function

        ''' <summary>
        ''' Returns the value of the first key whose lookup on the DictionaryCOM is not Nothing, or
        ''' Nothing when none match.
        ''' </summary>
        Private Function GetDictValue(ByVal dicCom As DictionaryCOM.DictionaryCOM, ByVal ParamArray keys() As String) As Object

            For Each key As String In keys
                Dim val = dicCom(key)
                If val IsNot Nothing Then
                    Return val
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Conditions are folded left to right with no precedence, and the first condition's logic
        ''' value is ignored. Example: A OR B AND C is evaluated as (A OR B) AND C. NOT means AND
        ''' NOT, and any unrecognized logic word falls back to AND.
        ''' </summary>
        Private Function EvaluateCompoundCondition(ByVal rowIdx As Integer, ByVal condList As List(Of Dictionary(Of String, Object))) As Boolean
            If condList.Count = 0 Then Return True

            Dim result As Boolean = EvaluateSingleCondition(rowIdx, condList(0))

            For i As Integer = 1 To condList.Count - 1
                Dim cond = condList(i)
                Dim logicOp As String = cond("logic").ToString().Trim().ToUpper()
                ' Every condition is evaluated even when the result is already decided, because
                ' the Select combines the values only after both are computed.
                Dim curResult As Boolean = EvaluateSingleCondition(rowIdx, cond)

                Select Case logicOp
                    Case "AND"
                        result = result AndAlso curResult
                    Case "OR"
                        result = result OrElse curResult
                    Case "NOT"
                        result = result AndAlso (Not curResult)
                    Case Else
                        result = result AndAlso curResult
                End Select
            Next

            Return result
        End Function

        ''' <summary>
        ''' Resolves the column per call and returns False for an unknown column; the comparison
        ''' itself, including how op is interpreted, is delegated to CompareValues.
        ''' </summary>
        Private Function EvaluateSingleCondition(ByVal rowIdx As Integer, ByVal cond As Dictionary(Of String, Object)) As Boolean

            Dim colName As String = cond("column").ToString()
            Dim op As String = cond("op").ToString()

            Dim compareVal As Object = cond("value")


            Dim colIdx As Integer = ResolveColToken(colName, -1)
            If colIdx < 0 Then Return False

            Return CompareValues(_data(rowIdx, colIdx), op, compareVal)
        End Function

        '
        ' 摘要: 排序行
        ' columnNames:
        '   排序依据列
        ' ascending:
        '   排序方式（True升序/False降序，支持ListCOM批量指定）
        ' 返回结果:
        '   排序后的新DataFrameCOM
        Public Function SortBy(ByVal columnNames As Object, Optional ascending As Object = True) As DataFrameCOM Implements IDataFrameCOM.SortBy
            Dim colTokens As ListCOM.ListCOM = ParseColumnNames(columnNames)
            If colTokens.Count = 0 Then
                Throw New ArgumentException("SortBy: 至少指定一列")
            End If

            ' A single Boolean applies to every column. Otherwise the value is treated as a list
            ' of flags matched to columns by position, and missing or non-convertible flags
            ' default to ascending.
            Dim ascFlags As New List(Of Boolean)()
            If TypeOf ascending Is Boolean Then
                Dim ascVal As Boolean = CType(ascending, Boolean)
                For i As Integer = 0 To colTokens.Count - 1
                    ascFlags.Add(ascVal)
                Next
            Else
                Dim ascList As ListCOM.ListCOM = ConvertToListCOM(ascending)
                For i As Integer = 0 To colTokens.Count - 1
                    If i < ascList.Count Then
                        Try
                            ascFlags.Add(CBool(ascList(i)))
                        Catch ex As Exception
                            ascFlags.Add(True)
                        End Try
                    Else
                        ascFlags.Add(True)
                    End If
                Next
            End If


            Dim colIndexes As New List(Of Integer)()
            Dim colAscFlags As New List(Of Boolean)()
            ' Blank tokens are skipped, but ascFlags is still indexed by the token position i, so
            ' a skipped token does not shift later columns' flags.
            For i As Integer = 0 To colTokens.Count - 1
                Dim token As String = colTokens(i).ToString().Trim()
                If String.IsNullOrEmpty(token) Then Continue For
                Dim colIdx As Integer = GetColumnIndex(token)
                If colIdx < 0 Then Throw New ArgumentException($"SortBy: 列不存在: {token}")
                colIndexes.Add(colIdx)
                colAscFlags.Add(ascFlags(i))
            Next

            If colIndexes.Count = 0 Then Throw New ArgumentException("SortBy: 未找到有效列")


            ' Each row's sort keys are copied once, paired with the original row position, which
            ' is what the final SubSetByRows call needs.
            Dim rowData As New List(Of Tuple(Of Integer, Object()))()
            For rowIdx As Integer = 0 To RowCount - 1
                Dim rowVals(colIndexes.Count - 1) As Object
                For j As Integer = 0 To colIndexes.Count - 1
                    rowVals(j) = _data(rowIdx, colIndexes(j))
                Next
                rowData.Add(New Tuple(Of Integer, Object())(rowIdx, rowVals))
            Next


            Dim sortedQuery As IEnumerable(Of Tuple(Of Integer, Object())) = rowData

            ' Keys are applied from the last column to the first. LINQ OrderBy is a stable sort,
            ' so the last ordering applied (the first column) dominates and earlier passes break
            ' its ties, giving a multi-column sort.
            For i As Integer = colIndexes.Count - 1 To 0 Step -1
                ' The loop variable is copied into ci because the lambdas run only when ToList
                ' enumerates the query; each lambda needs its own column position.
                Dim ci As Integer = i
                Dim asc As Boolean = colAscFlags(ci)

                If asc Then
                    ' Ordering uses the text form of each cell, not its numeric value, so for
                    ' example "10" comes before "9" in ascending order.
                    sortedQuery = sortedQuery.OrderBy(Function(t) CellToTextShared(t.Item2(ci)))
                Else
                    sortedQuery = sortedQuery.OrderByDescending(Function(t) CellToTextShared(t.Item2(ci)))
                End If
            Next


            Dim sortedRowIdxs As List(Of Integer) = sortedQuery.Select(Function(t) t.Item1).ToList()
            Return SubSetByRows(sortedRowIdxs)
        End Function

        ''' <summary>
        ''' Passes a single name and a Boolean, so SortBy takes its single-flag branch.
        ''' </summary>
        Public Function Sort(columnName As String, Optional ascending As Boolean = True) As DataFrameCOM Implements IDataFrameCOM.Sort
            Return SortBy(columnName, ascending)
        End Function
        Public Function Reverse() As DataFrameCOM Implements IDataFrameCOM.Reverse
            ' An empty frame yields a fresh empty DataFrameCOM and a single row yields a clone;
            ' only larger frames go through SubSetByRows with descending positions.
            If _data Is Nothing OrElse RowCount = 0 Then
                Return New DataFrameCOM()
            ElseIf RowCount = 1 Then
                Return Clone()
            Else
                Dim rowIdxs As New List(Of Integer)()
                For rowIdx As Integer = RowCount - 1 To 0 Step -1
                    rowIdxs.Add(rowIdx)
                Next
                Return SubSetByRows(rowIdxs)
            End If
        End Function

        ''' <summary>
        ''' The range is half-open, start to end minus 1, and a negative end means through the last
        ''' row. Example with 10 rows: start 2, end 5 gives rows 2, 3, 4, and takeNot gives rows 0,
        ''' 1 and 5 through 9.
        ''' </summary>
        Public Function Slice(ByVal start As Integer, Optional ByVal [end] As Integer = -1, Optional ByVal takeNot As Boolean = False) As DataFrameCOM Implements IDataFrameCOM.Slice
            If start < 0 Then start = 0
            If [end] < 0 Then [end] = RowCount
            Dim rowIdxs As New List(Of Integer)()
            If takeNot Then
                For rowIdx As Integer = 0 To RowCount - 1
                    If rowIdx < start OrElse rowIdx >= [end] Then
                        rowIdxs.Add(rowIdx)
                    End If
                Next
            Else
                ' Positions past RowCount are skipped, so an end beyond the frame simply stops at
                ' the last row.
                For rowIdx As Integer = start To [end] - 1
                    If rowIdx < RowCount Then
                        rowIdxs.Add(rowIdx)
                    End If
                Next
            End If
            Return SubSetByRows(rowIdxs)
        End Function

        ''' <summary>
        ''' The expression is "rows,cols" split at the first comma only, so an index list with
        ''' commas is only possible in the column part. Example: "0:2,1,3" selects rows 0 and 1 and
        ''' columns 1 and 3, while an empty column part selects all columns.
        ''' </summary>
        Public Function SliceFlex(ByVal sliceExpr As String) As DataFrameCOM Implements IDataFrameCOM.SliceFlex
            If String.IsNullOrWhiteSpace(sliceExpr) Then Return Clone()
            If _data Is Nothing OrElse RowCount = 0 Then Return New DataFrameCOM()

            Dim rowExpr As String = sliceExpr.Trim()
            Dim colExpr As String = ""
            Dim commaPos As Integer = rowExpr.IndexOf(","c)
            If commaPos < 0 Then
                colExpr = ""
            Else
                colExpr = rowExpr.Substring(commaPos + 1).Trim()
                rowExpr = rowExpr.Substring(0, commaPos).Trim()
            End If

            Dim rowIdxs As List(Of Integer) = ParseSliceExpr(rowExpr, RowCount)
            If rowIdxs Is Nothing Then Return New DataFrameCOM()

            Dim colIdxs As List(Of Integer) = ParseSliceExpr(colExpr, ColumnCount)
            If colIdxs Is Nothing Then Return New DataFrameCOM()

            If rowIdxs.Count = 0 OrElse colIdxs.Count = 0 Then Return New DataFrameCOM()

            ' The result is built directly rather than through SubSetByRows because columns are
            ' selected as well. Column names are collected only during the first row pass, so each
            ' selected column is added once.
            Dim newData(rowIdxs.Count - 1, colIdxs.Count - 1) As Object
            Dim newColumns As New ListCOM.ListCOM()
            Dim newIndex As New ListCOM.ListCOM()
            For i As Integer = 0 To rowIdxs.Count - 1
                newIndex.Add(_index(rowIdxs(i)))
                For j As Integer = 0 To colIdxs.Count - 1
                    If i = 0 Then
                        newColumns.Add(_columns(colIdxs(j)))
                    End If
                    newData(i, j) = _data(rowIdxs(i), colIdxs(j))
                Next
            Next

            Return New DataFrameCOM(newData, newColumns, newIndex, Nothing)
        End Function

        ''' <summary>
        ''' An empty expression or a lone ":" selects everything. "a:b" is half-open with optional
        ''' bounds and any third part is ignored, while "i,j,k" keeps the listed positions in the
        ''' given order, including duplicates.
        ''' </summary>
        Private Function ParseSliceExpr(ByVal expr As String, ByVal maxLen As Integer) As List(Of Integer)
            Dim result As New List(Of Integer)()
            If maxLen = 0 Then Return result

            If String.IsNullOrWhiteSpace(expr) OrElse expr = ":" Then
                For i As Integer = 0 To maxLen - 1
                    result.Add(i)
                Next
                Return result
            End If

            If expr.Contains(":") Then
                Dim parts() As String = expr.Split(":"c)
                Dim s As Integer = 0
                Dim e As Integer = maxLen
                ' Bounds go through ResolveSliceIndex, so negatives count from the end. Example
                ' with maxLen 10: "-3:" gives s = 7, e = 10, which selects 7, 8, 9. A start that
                ' is not an integer becomes -1 and is clamped to 0, while an end that is not an
                ' integer becomes -1 and yields an empty range.
                If parts.Length >= 1 AndAlso parts(0).Trim() <> "" Then s = ResolveSliceIndex(parts(0).Trim(), maxLen)
                If parts.Length >= 2 AndAlso parts(1).Trim() <> "" Then e = ResolveSliceIndex(parts(1).Trim(), maxLen)
                If s < 0 Then s = 0
                If e > maxLen Then e = maxLen
                For i As Integer = s To e - 1
                    If i >= 0 AndAlso i < maxLen Then result.Add(i)
                Next
                Return result
            End If

            Dim idxParts() As String = expr.Split(","c)
            For Each p As String In idxParts
                Dim ps As String = p.Trim()
                If ps = "" Then Continue For
                Dim idx As Integer = ResolveSliceIndex(ps, maxLen)
                ' Out-of-range or non-integer entries are dropped silently instead of raising an
                ' error.
                If idx >= 0 AndAlso idx < maxLen Then result.Add(idx)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Returns -1 for text that is not an integer. A negative index is shifted by maxLen only
        ''' once, so -15 with maxLen 10 becomes -5 and is still out of range for the callers.
        ''' </summary>
        Private Function ResolveSliceIndex(ByVal s As String, ByVal maxLen As Integer) As Integer
            Dim idx As Integer
            If Not Integer.TryParse(s, idx) Then Return -1
            If idx < 0 Then idx = maxLen + idx
            Return idx
        End Function


        '
        ' 摘要: 转换为面向VBA的二维数组
        ' 返回结果:
        '   二维数组（可直接赋值到Excel Range）
        Public Function ToArrayCOM(Optional includeHeader As Boolean = True) As Object Implements IDataFrameCOM.ToArrayCOM
            ' Arrays are created with lower bounds of 1 in both dimensions, matching the layout of
            ' an Excel Range value. Without a header, an empty frame yields a 0 by 0 array rather
            ' than Nothing.
            If Not includeHeader Then
                If RowCount = 0 Then
                    Return Array.CreateInstance(GetType(Object), {0, 0}, {1, 1})
                End If
                Return ConvertToVBA2DArray(_data)
            End If

            ' Row 1 holds the column names and data starts at row 2. With zero rows the result is
            ' a 1 by ColumnCount array holding only the header.
            Dim result As Array = Array.CreateInstance(GetType(Object), {RowCount + 1, ColumnCount}, {1, 1})


            For c As Integer = 0 To ColumnCount - 1
                result.SetValue(_columns(c), 1, c + 1)
            Next


            For r As Integer = 0 To RowCount - 1
                For c As Integer = 0 To ColumnCount - 1
                    result.SetValue(_data(r, c), r + 2, c + 1)
                Next
            Next
            Return result
        End Function


        ''' <summary>
        ''' Copies a 0-based Object(,) into a new 1-based array cell by cell. Nothing, or any
        ''' zero-length dimension, yields the same empty 1-based shape used elsewhere.
        ''' </summary>
        Private Function ConvertToVBA2DArray(ByVal source As Object(,)) As Array
            If source Is Nothing Then Return Array.CreateInstance(GetType(Object), {0, 0}, {1, 1})
            Dim rows As Integer = source.GetLength(0)
            Dim cols As Integer = source.GetLength(1)
            If rows = 0 OrElse cols = 0 Then Return Array.CreateInstance(GetType(Object), {0, 0}, {1, 1})

            Dim result As Array = Array.CreateInstance(GetType(Object), {rows, cols}, {1, 1})
            For r As Integer = 0 To rows - 1
                For c As Integer = 0 To cols - 1
                    result.SetValue(source(r, c), r + 1, c + 1)
                Next
            Next
            Return result
        End Function

        '
        ' 摘要: 克隆DataFrameCOM
        ' 返回结果:
        '   新的DataFrameCOM（独立实例）
        Public Function Clone() As DataFrameCOM Implements IDataFrameCOM.Clone
            If _data Is Nothing Then
                Return New DataFrameCOM()
            Else
                ' Array.Clone copies the grid of references, so cell objects themselves are shared
                ' with the source. _originIndex is copied into a new list so that changing the
                ' clone's list does not affect the original's.
                Return New DataFrameCOM(CType(_data.Clone(), Object(,)),
                                       _columns.Clone(),
                                       _index.Clone(),
                                       New List(Of Integer)(_originIndex))
            End If
        End Function

        '
        ' 摘要: 转换为字符串（CSV格式，便于VBA处理）
        ' delimiter:
        '   分隔符
        ' lineDelimiter:
        '   行分隔符
        ' 返回结果:
        '   CSV格式字符串
        Public Function ToStr(Optional delimiter As String = ",", Optional lineDelimiter As String = vbCrLf) As String Implements IDataFrameCOM.ToStr
            ' Only data cells are written, with no header line. Each value is appended with
            ' ToString and no quoting, and null or DBNull cells become empty fields.
            If RowCount = 0 OrElse ColumnCount = 0 Then Return ""

            Dim sb As New System.Text.StringBuilder()
            For r As Integer = 0 To RowCount - 1
                If r > 0 Then sb.Append(lineDelimiter)

                For c As Integer = 0 To ColumnCount - 1
                    If c > 0 Then sb.Append(delimiter)
                    Dim val = _data(r, c)
                    If val IsNot Nothing AndAlso Not IsDBNull(val) Then
                        sb.Append(val.ToString())
                    End If
                Next
            Next
            Return sb.ToString()
        End Function

        '
        ' 摘要: 转换为JSON字符串
        ' 返回结果:
        '   JSON格式字符串
        Public Function ToJson(Optional includeHeader As Boolean = True) As String Implements IDataFrameCOM.ToJson
            If RowCount = 0 OrElse ColumnCount = 0 Then Return "[]"

            Try
                If includeHeader Then

                    ' With a header each row becomes an object keyed by column name. Assigning
                    ' through the JObject indexer means a repeated column name keeps only its last
                    ' value in that row.
                    Dim jsonArray As New Newtonsoft.Json.Linq.JArray()
                    For r As Integer = 0 To RowCount - 1
                        Dim jsonObj As New Newtonsoft.Json.Linq.JObject()
                        For c As Integer = 0 To ColumnCount - 1
                            Dim colName As String = _columns(c).ToString()
                            Dim val As Object = _data(r, c)
                            ' Null and DBNull are written as empty strings rather than JSON null.
                            If val Is Nothing OrElse IsDBNull(val) Then
                                jsonObj(colName) = ""
                            Else
                                jsonObj(colName) = Newtonsoft.Json.Linq.JToken.FromObject(val)
                            End If
                        Next
                        jsonArray.Add(jsonObj)
                    Next
                    Return jsonArray.ToString(Newtonsoft.Json.Formatting.None)
                Else

                    Dim outerArray As New Newtonsoft.Json.Linq.JArray()
                    For r As Integer = 0 To RowCount - 1
                        Dim rowArray As New Newtonsoft.Json.Linq.JArray()
                        For c As Integer = 0 To ColumnCount - 1
                            Dim val As Object = _data(r, c)
                            If val Is Nothing OrElse IsDBNull(val) Then
                                rowArray.Add("")
                            Else
                                rowArray.Add(Newtonsoft.Json.Linq.JToken.FromObject(val))
                            End If
                        Next
                        outerArray.Add(rowArray)
                    Next
                    Return outerArray.ToString(Newtonsoft.Json.Formatting.None)
                End If
            Catch ex As Exception
                ' Any serialization failure returns "[]", the same text as an empty frame, so
                ' callers cannot tell the two apart.
                Return "[]"
            End Try
        End Function

        '
        ' 摘要: 转换为嵌套ListCOM（VBA兼容）--外层ListCOM每个元素为一行的数组
        ' includeHeader:
        '   是否包含表头（默认True）
        ' 返回结果:
        '   外层ListCOM，每个元素为一行的数组（含表头行时首行为列名）
        Public Function ToListCOM(Optional includeHeader As Boolean = True) As ListCOM.ListCOM Implements IDataFrameCOM.ToListCOM
            Dim result As New ListCOM.ListCOM()


            ' The header is emitted only when columns exist, so with no columns no header row is
            ' added even when includeHeader is True.
            Dim effColCount As Integer = If(_columns IsNot Nothing, _columns.Count, 0)


            If includeHeader AndAlso effColCount > 0 Then
                Dim headerRow(effColCount - 1) As Object
                For c As Integer = 0 To effColCount - 1
                    headerRow(c) = _columns(c)
                Next
                result.Add(headerRow)
            End If


            ' Row and column ranges come from the array's own bounds rather than RowCount and
            ' ColumnCount. Each row becomes a 0-based Object array.
            If _data IsNot Nothing Then
                Dim lowRow As Integer = _data.GetLowerBound(0)
                Dim hiRow As Integer = _data.GetUpperBound(0)
                Dim lowCol As Integer = _data.GetLowerBound(1)
                Dim hiCol As Integer = _data.GetUpperBound(1)

                For r As Integer = lowRow To hiRow

                    Dim dataRow(hiCol - lowCol) As Object
                    For c As Integer = lowCol To hiCol
                        Dim cell = _data(r, c)

                        ' DBNull is mapped to Nothing so VBA sees an Empty cell instead of a
                        ' DBNull object.
                        dataRow(c - lowCol) = If(cell Is DBNull.Value, Nothing, cell)
                    Next

                    result.Add(dataRow)
                Next
            End If

            Return result
        End Function

        ''' <summary>
        ''' A ListCOM is returned as it is, while any Array is copied element by element into a new
        ''' ListCOM in enumeration order; any other input yields Nothing.
        ''' </summary>
        Private Function TryGetInnerList(ByVal rowObj As Object) As ListCOM.ListCOM
            If rowObj Is Nothing Then Return Nothing


            Dim listComObj As ListCOM.ListCOM = TryCast(rowObj, ListCOM.ListCOM)
            If listComObj IsNot Nothing Then Return listComObj


            If TypeOf rowObj Is Array Then
                Dim arr As Array = CType(rowObj, Array)
                Dim comList As New ListCOM.ListCOM()
                For Each item In arr
                    comList.Add(item)
                Next
                Return comList
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' The result is transposed: the first dimension is the column and the second is the
        ''' position within that column, so each column reads as one row. Example with 2 rows, 3
        ''' columns and a header: a 3 by 3 array where result(2,1) is the second column name and
        ''' result(2,3) is that column's last value. An empty frame yields a 0 by 0 array even when
        ''' a header is requested.
        ''' </summary>
        Public Function ToArrayByColCOM(Optional includeHeader As Boolean = True) As Object Implements IDataFrameCOM.ToArrayByColCOM
            If RowCount = 0 OrElse ColumnCount = 0 Then
                Return Array.CreateInstance(GetType(Object), {0, 0}, {1, 1})
            End If


            Dim totalRows As Integer = RowCount + If(includeHeader, 1, 0)
            Dim totalCols As Integer = ColumnCount

            Dim result As Array = Array.CreateInstance(GetType(Object), {totalCols, totalRows}, {1, 1})


            For dfCol As Integer = 0 To ColumnCount - 1
                ' writeRow restarts at 1 for each column and advances past the header when one is
                ' written.
                Dim writeRow As Integer = 1


                If includeHeader Then
                    result.SetValue(_columns(dfCol), dfCol + 1, writeRow)
                    writeRow += 1
                End If


                For dfRow As Integer = 0 To RowCount - 1
                    result.SetValue(_data(dfRow, dfCol), dfCol + 1, writeRow)
                    writeRow += 1
                Next
            Next

            Return result
        End Function

    End Class

End Namespace
