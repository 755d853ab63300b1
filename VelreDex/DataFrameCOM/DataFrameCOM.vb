' Builds and loads a COM-visible two-dimensional table from 2D arrays, JSON text or lists of
' single-column arrays, and holds shared helpers that evaluate per-cell expression templates.
' Every loader first normalizes its input to a zero-based Object(,). It then derives header names
' and maps the requested columns to source positions through ResolveTargetColumns. Finally it
' copies the selected cells into a fresh array with a 0..n-1 row index. The Create* functions
' return a new instance and leave the current one alone, while the Load* functions overwrite
' _data, _columns and _index in place and then rebuild the lookup caches. A shared application
' object and a shared expression cache are kept at class level, so every instance in the process
' sees them.
Imports VelreDex.DictionaryCOM
Imports VelreDex.ListCOM
Imports VelreDex.MethodCOM
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports Newtonsoft.Json.Linq

Namespace DataFrameCOM

<ComVisible(True)>
<Guid("FD900D9E-ED40-4392-AED0-E9BF8996D90A")>
<ClassInterface(ClassInterfaceType.None)>
<ProgId("VelreDex.DataFrameCOM")>
Partial Public Class DataFrameCOM
    Implements IDataFrameCOM

    Dim mMd As New MethodCOM.MethodCOM()

    ' Internal storage for DataFrameCOM
    Private _data As Object(,) = Nothing
    Private _columns As New ListCOM.ListCOM()
    Private _index As New ListCOM.ListCOM()

    ' Cache for column name to index mapping (lazy initialized, cleared on data changes)
    Private _colIndexCache As DictionaryCOM.DictionaryCOM

    ' Cache for index value to row position mapping (lazy initialized, cleared on data changes)
    Private _indexCache As DictionaryCOM.DictionaryCOM

    ''' <summary>
    ''' Original row positions carried alongside the current rows; the constructor either copies a
    ''' supplied list or fills it with 0..Rows-1.
    ''' </summary>
    Private _originIndex As New List(Of Integer)

#Region "表达式缓存"

    ' 2.4: 通过 SetSharedApp 注入共享的 Application 实例
    Private Shared _sharedApp As Object = Nothing
    ''' <summary>
    ''' A different object replaces the stored one, and the old COM reference is released first.
    ''' Passing the same object again keeps it without releasing it. Passing Nothing releases the
    ''' old object and clears the slot.
    ''' </summary>
    Public Shared Sub SetSharedApp(ByVal app As Object)
        If _sharedApp IsNot Nothing AndAlso Not ReferenceEquals(_sharedApp, app) Then
            Try
                ' A release failure (for example, the object is not a COM wrapper) is ignored so
                ' the new object is still stored.
                Marshal.ReleaseComObject(_sharedApp)
            Catch
            End Try
        End If
        _sharedApp = app
    End Sub

    ' 2.4: 缓存上限，防止长时间运行后 Dictionary 无限增长
    Private Const _exprCacheMax As Integer = 5000

    ' 2.1: 共享的表达式缓存
    Private Shared _exprCache As New Dictionary(Of String, Object)(StringComparer.Ordinal)

    ''' <summary>
    ''' The cache is Shared, so clearing it affects every DataFrameCOM instance in the process.
    ''' </summary>
    Public Shared Sub ClearExprCache()
        _exprCache.Clear()
    End Sub

    Private Shared Function ResolveActiveApp() As Object
        ' The ProgIds are tried in this order and the first running instance wins.
        Dim progIds() As String = {"Excel.Application", "ET.Application", "Ket.Application", "KWPS.Application"}
        For Each pid As String In progIds
            Try
                ' GetActiveObject throws when no instance of that ProgId is registered as running,
                ' so the Catch moves on to the next candidate.
                Dim app As Object = Marshal.GetActiveObject(pid)
                If app IsNot Nothing Then Return app
            Catch
            End Try
        Next
        Return Nothing
    End Function

    ' 2.2: 将单元格值代入表达式模板（如 "{0}>5&{0}>3"）并求值为布尔结果
    Private Shared Function EvaluateExprShared(ByVal cellValue As Object, ByVal exprTemplate As Object) As Boolean
        If exprTemplate Is Nothing Then Return False
        Try
            Dim tpl As String = exprTemplate.ToString()
            If String.IsNullOrEmpty(tpl) Then Return False
            ' 单元格转文本，注入表达式
            Dim cellText As String = CellToTextShared(cellValue)
            ' Every "{0}" placeholder is replaced with the cell text, and so is any literal "@@"
            ' already in the template. For example, "{0}>5" with cell text 7 becomes "7>5".
            Dim expr As String = tpl.Replace("{0}", "@@").Replace("@@", cellText)
            ' 求值
            Dim MethodCOM As New MethodCOM.MethodCOM()
            ' A new evaluator is created for each call, so nothing from a previous evaluation is
            ' carried over here.
            Dim res As String = MethodCOM.MyEvaluate(expr, "", "")
            ' 解析返回值
            If String.IsNullOrEmpty(res) Then Return False
            ' The textual result is read as boolean words first, case-insensitively, then as a
            ' number where any non-zero value counts as True. For example, "0.0" gives False and
            ' "2" gives True. Anything else, including an exception anywhere above, gives False.
            If String.Equals(res, "true", StringComparison.OrdinalIgnoreCase) Then Return True
            If String.Equals(res, "false", StringComparison.OrdinalIgnoreCase) Then Return False
            Dim num As Double
            ' TryParse uses the current culture's number format.
            If Double.TryParse(res, num) Then Return Not (num = 0)
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Boolean values pass through and Integer/Long/Short are True when non-zero. Any other value
    ''' goes through CBool, and a value CBool cannot convert yields False.
    ''' </summary>
    Private Shared Function ExprResultToBool(ByVal result As Object) As Boolean
        If result Is Nothing Then Return False
        If TypeOf result Is Boolean Then Return CBool(result)
        If TypeOf result Is Integer OrElse TypeOf result Is Long OrElse TypeOf result Is Short Then Return CInt(result) <> 0
        Try
            Return CBool(result)
        Catch
            Return False
        End Try
    End Function

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Default constructor for VBScript: Set df = New DataFrameCOM
    ''' </summary>
    Public Sub New()
        ' Initialize empty DataFrame
        ' _data is already set to Nothing by field initializer
        ' _columns and _index are already initialized by field initializers
    End Sub

    ''' <summary>
    ''' Constructor with parameters for internal use
    ''' </summary>
    Public Sub New(ByVal data As Object(,), ByVal columns As ListCOM.ListCOM, ByVal index As ListCOM.ListCOM, Optional ByVal originIndex As List(Of Integer) = Nothing)
        ' Initialize DataFrame with data and labels
        _data = data
        ' Null label lists are replaced by empty ones so later code can use Count without null
        ' checks.
        _columns = If(columns, New ListCOM.ListCOM())
        _index = If(index, New ListCOM.ListCOM())

        ' 初始化原始行号列表
        If originIndex IsNot Nothing Then
            ' A copy is taken so later changes to the caller's list do not reach this instance.
            _originIndex = New List(Of Integer)(originIndex)
        ElseIf _data IsNot Nothing AndAlso _data.GetLength(0) > 0 Then
            ' 默认情况下，原始行号就是当前行号 (0 to Rows-1)
            _originIndex = Enumerable.Range(0, _data.GetLength(0)).ToList()
        Else
            _originIndex = New List(Of Integer)()
        End If

        ' Initialize index cache if data is not empty
        If _data IsNot Nothing AndAlso _data.GetLength(0) > 0 AndAlso _data.GetLength(1) > 0 Then
            ' Caches are only built when the data has at least one row and one column. An empty
            ' frame leaves them uninitialized.
            RebuildIndexCache()

            ' 新建的 DataFrame 需要初始化列缓存
            InvalidateColumnCache()
        End If
    End Sub

#End Region


#Region " Data Operations "

    ''' <summary>
    ''' The result is a new instance, and this instance is not modified. Null input, input that is
    ''' not a 2D array, an empty array, no matching columns or a header-only array all give an empty
    ''' DataFrameCOM.
    ''' </summary>
    Public Function CreateFromArray(ByVal data As Object, Optional ByVal columns As Object = Nothing, Optional ByVal hasHeader As Boolean = False) As DataFrameCOM Implements IDataFrameCOM.CreateFromArray
        If data Is Nothing Then Return New DataFrameCOM()
        Dim arr As Object(,) = ConvertToZeroBased2DArray(data)
        If arr Is Nothing Then Return New DataFrameCOM()
        Dim nRows As Integer = arr.GetLength(0)
        Dim nCols As Integer = arr.GetLength(1)
        If nRows = 0 OrElse nCols = 0 Then Return New DataFrameCOM()

        Dim newData As Object(,)
        Dim newColumns As New ListCOM.ListCOM()
        Dim newIndex As New ListCOM.ListCOM()

        ' Example with header: a 3x2 array with first row "a","b" and columns {"b"} gives headers
        ' [a,b] and colIdx [1]. That produces 2 data rows taken from arr(1,1) and arr(2,1), with
        ' index [0,1].
        If hasHeader Then
            Dim headers(nCols - 1) As String
            For j As Integer = 0 To nCols - 1
                Dim headerValue As Object = arr(0, j)
                ' Missing header cells are named "Col" plus the column position. The header-less
                ' path below uses "Column" instead.
                headers(j) = If(headerValue Is Nothing, "Col" & CStr(j), headerValue.ToString())
            Next
            ' In this branch the columns argument is passed straight to ResolveTargetColumns
            ' without ExpandColumnsExpr, unlike the header-less branch and LoadFromArray.
            Dim colIdx As List(Of Integer) = ResolveTargetColumns(headers, columns, newColumns)
            If colIdx.Count = 0 Then Return New DataFrameCOM()
            Dim dataRows As Integer = nRows - 1
            If dataRows > 0 Then
                newData = New Object(dataRows - 1, colIdx.Count - 1) {}
                For i As Integer = 0 To dataRows - 1
                    For j As Integer = 0 To colIdx.Count - 1
                        newData(i, j) = arr(i + 1, colIdx(j))
                    Next
                Next
            Else
                ' Only the header row was present, so there are no data rows to keep.
                Return New DataFrameCOM()
            End If
        Else
            Dim headers(nCols - 1) As String
            For j As Integer = 0 To nCols - 1
                headers(j) = "Column" & CStr(j)
            Next
            ' Columns may be given in an expression form, which ExpandColumnsExpr rewrites against
            ' the generated "ColumnN" names before matching.
            Dim expandedCols As Object = ExpandColumnsExpr(columns, headers)
            Dim colIdx As List(Of Integer) = ResolveTargetColumns(headers, expandedCols, newColumns)
            If colIdx.Count = 0 Then Return New DataFrameCOM()
            newData = New Object(nRows - 1, colIdx.Count - 1) {}
            For i As Integer = 0 To nRows - 1
                For j As Integer = 0 To colIdx.Count - 1
                    newData(i, j) = arr(i, colIdx(j))
                Next
            Next
        End If

        ' The row index always restarts at 0, with one entry per data row (the header row is
        ' excluded).
        Dim finalRows As Integer = If(hasHeader, nRows - 1, nRows)
        For i As Integer = 0 To finalRows - 1
            newIndex.Add(i)
        Next
        Return New DataFrameCOM(newData, newColumns, newIndex, Nothing)
    End Function

    ''' <summary>
    ''' Accepts either a bare JSON array of rows or an object with optional "data", "columns" and
    ''' "index" arrays. Any parse or conversion exception yields an empty DataFrameCOM instead of an
    ''' error.
    ''' </summary>
    Public Function CreateFromJson(ByVal jsonString As String, Optional ByVal columns As Object = Nothing, Optional ByVal hasHeader As Boolean = False) As DataFrameCOM Implements IDataFrameCOM.CreateFromJson
        If String.IsNullOrEmpty(jsonString) Then Return New DataFrameCOM()
        Try
            Dim token As JToken = JToken.Parse(jsonString)
            Dim rawData As Object(,) = Nothing
            Dim jsonColumns As ListCOM.ListCOM = Nothing
            Dim jsonIndex As ListCOM.ListCOM = Nothing

            If token.Type = JTokenType.Array Then
                rawData = JArrayTo2DArray(CType(token, JArray))
            ElseIf token.Type = JTokenType.Object Then
                Dim obj As JObject = CType(token, JObject)
                If obj("data") IsNot Nothing AndAlso obj("data").Type = JTokenType.Array Then
                    rawData = JArrayTo2DArray(CType(obj("data"), JArray))
                End If
                If obj("columns") IsNot Nothing AndAlso obj("columns").Type = JTokenType.Array Then
                    jsonColumns = New ListCOM.ListCOM()
                    For Each colToken As JToken In CType(obj("columns"), JArray)
                        ' Column labels are stored as their token text.
                        jsonColumns.Add(colToken.ToString())
                    Next
                End If
                If obj("index") IsNot Nothing AndAlso obj("index").Type = JTokenType.Array Then
                    jsonIndex = New ListCOM.ListCOM()
                    For Each idxToken As JToken In CType(obj("index"), JArray)
                        ' Index labels keep their converted CLR value rather than text, so numeric
                        ' labels stay numeric.
                        jsonIndex.Add(idxToken.ToObject(Of Object)())
                    Next
                End If
            End If

            ' Also covers an object with no usable "data" array, which leaves rawData Nothing.
            If rawData Is Nothing OrElse rawData.GetLength(0) = 0 OrElse rawData.GetLength(1) = 0 Then Return New DataFrameCOM()

            Dim nRows As Integer = rawData.GetLength(0)
            Dim nCols As Integer = rawData.GetLength(1)
            Dim newData As Object(,)
            Dim newColumns As New ListCOM.ListCOM()
            Dim newIndex As New ListCOM.ListCOM()

            If hasHeader Then
                Dim headers(nCols - 1) As String
                For j As Integer = 0 To nCols - 1
                    ' With hasHeader, names come from the first data row, and any "columns" array
                    ' in the JSON is ignored.
                    headers(j) = If(rawData(0, j) Is Nothing, "Col" & CStr(j), rawData(0, j).ToString())
                Next
                Dim colIdx As List(Of Integer) = ResolveTargetColumns(headers, columns, newColumns)
                If colIdx.Count = 0 Then Return New DataFrameCOM()
                Dim dataRows As Integer = nRows - 1
                If dataRows > 0 Then
                    newData = New Object(dataRows - 1, colIdx.Count - 1) {}
                    For i As Integer = 0 To dataRows - 1
                        For j As Integer = 0 To colIdx.Count - 1
                            newData(i, j) = rawData(i + 1, colIdx(j))
                        Next
                    Next
                Else
                    Return New DataFrameCOM()
                End If
            Else
                Dim headers(nCols - 1) As String
                ' JSON column labels are used only when their count equals the data width.
                ' Otherwise generated "ColumnN" names are used, and the columns argument must then
                ' refer to those names or to positions.
                If jsonColumns IsNot Nothing AndAlso jsonColumns.Count = nCols Then
                    For j As Integer = 0 To nCols - 1
                        headers(j) = jsonColumns(j).ToString()
                    Next
                Else
                    For j As Integer = 0 To nCols - 1
                        headers(j) = "Column" & CStr(j)
                    Next
                End If
                Dim colIdx As List(Of Integer) = ResolveTargetColumns(headers, columns, newColumns)
                If colIdx.Count = 0 Then Return New DataFrameCOM()
                newData = New Object(nRows - 1, colIdx.Count - 1) {}
                For i As Integer = 0 To nRows - 1
                    For j As Integer = 0 To colIdx.Count - 1
                        newData(i, j) = rawData(i, colIdx(j))
                    Next
                Next
            End If

            Dim finalRows As Integer = If(hasHeader, nRows - 1, nRows)
            ' The JSON index is kept only when its length matches the final row count, so a header
            ' row changes which count is required.
            If jsonIndex IsNot Nothing AndAlso jsonIndex.Count = finalRows Then
                newIndex = jsonIndex
            Else
                For i As Integer = 0 To finalRows - 1
                    newIndex.Add(i)
                Next
            End If
            Return New DataFrameCOM(newData, newColumns, newIndex, Nothing)
        Catch ex As Exception
            Return New DataFrameCOM()
        End Try
    End Function

    ''' <summary>
    ''' Builds on a fresh instance, so an ArgumentException from LoadFromListBoxes propagates to the
    ''' caller.
    ''' </summary>
    Public Function CreateFromListBoxes(ByVal listData As Object, Optional ByVal columns As Object = Nothing) As DataFrameCOM Implements IDataFrameCOM.CreateFromListBoxes
        Dim df As New DataFrameCOM()
        df.LoadFromListBoxes(listData, columns)
        Return df
    End Function

    ''' <summary>
    ''' Each element of listData must be a 2D array, and only its first column (at its own lower
    ''' bounds) becomes one column of the table. Shorter sources are padded with Nothing up to the
    ''' longest one. For example, boxes of 3 and 5 rows give 5 rows, with cells (3,0) and (4,0)
    ''' empty.
    ''' </summary>
    Public Function LoadFromListBoxes(ByVal listData As Object, Optional ByVal columns As Object = Nothing) As DataFrameCOM Implements IDataFrameCOM.LoadFromListBoxes
        If listData Is Nothing Then Return Me

        Dim boxes As ListCOM.ListCOM = TryCast(listData, ListCOM.ListCOM)
        ' Any other array is flattened into a list in its enumeration order.
        If boxes Is Nothing AndAlso TypeOf listData Is Array Then
            boxes = New ListCOM.ListCOM()
            For Each item As Object In CType(listData, Array)
                boxes.Add(item)
            Next
        End If
        If boxes Is Nothing OrElse boxes.Count = 0 Then Return Me

        Dim boxCount As Integer = boxes.Count
        Dim maxRows As Integer = 0
        For i As Integer = 0 To boxCount - 1
            Dim box As Object = boxes(i)
            If TypeOf box Is Array Then
                Dim boxArray As Array = CType(box, Array)
                If boxArray.Rank = 2 Then
                    Dim boxRows As Integer = boxArray.GetLength(0)
                    If boxRows > maxRows Then maxRows = boxRows
                Else
                    ' The check runs before any field is assigned, so a bad element leaves the
                    ' current table unchanged.
                    Throw New ArgumentException(String.Format("第 {0} 个元素不是二维数组", i))
                End If
            Else
                Throw New ArgumentException(String.Format("第 {0} 个元素不是数组类型", i))
            End If
        Next
        ' Every box had zero rows, so there is nothing to load.
        If maxRows = 0 Then Return Me

        Dim headers(boxCount - 1) As String
        For i As Integer = 0 To boxCount - 1
            headers(i) = "Column" & CStr(i)
        Next
        Dim newColumns As New ListCOM.ListCOM()
        Dim colIdx As List(Of Integer) = ResolveTargetColumns(headers, columns, newColumns)
        If colIdx.Count = 0 Then Return Me

        Dim newData As Object(,) = New Object(maxRows - 1, colIdx.Count - 1) {}
        Dim newIndex As New ListCOM.ListCOM()
        For c As Integer = 0 To colIdx.Count - 1
            ' colIdx holds box positions, so column selection picks whole boxes by generated name
            ' or by number.
            Dim srcPos As Integer = colIdx(c)
            Dim src As Array = CType(boxes(srcPos), Array)
            Dim lb0 As Integer = src.GetLowerBound(0)
            Dim lb1 As Integer = src.GetLowerBound(1)
            Dim srcRows As Integer = src.GetLength(0)
            For r As Integer = 0 To maxRows - 1
                If r < srcRows Then
                    ' Reads through GetValue with the source's own lower bounds, so 1-based arrays
                    ' work the same as 0-based ones.
                    newData(r, c) = src.GetValue(lb0 + r, lb1)
                Else
                    newData(r, c) = Nothing
                End If
            Next
        Next
        For r As Integer = 0 To maxRows - 1
            newIndex.Add(r)
        Next

        ' Fields are assigned only after the new array is fully built. The caches are refreshed
        ' afterwards because they were built from the old labels.
        _data = newData
        _columns = newColumns
        _index = newIndex
        RebuildIndexCache()
        InvalidateColumnCache()
        Return Me
    End Function

    ''' <summary>
    ''' Replaces this instance's contents in place and returns Me for chaining. Every early exit
    ''' returns Me with the existing data untouched.
    ''' </summary>
    Public Function LoadFromArray(ByVal data As Object, Optional ByVal columns As Object = Nothing, Optional ByVal hasHeader As Boolean = False) As DataFrameCOM Implements IDataFrameCOM.LoadFromArray
        If data Is Nothing Then Return Me
        Dim arr As Object(,) = ConvertToZeroBased2DArray(data)
        If arr Is Nothing Then Return Me
        Dim nRows As Integer = arr.GetLength(0)
        Dim nCols As Integer = arr.GetLength(1)
        If nRows = 0 OrElse nCols = 0 Then Return Me

        Dim newData As Object(,)
        Dim newColumns As New ListCOM.ListCOM()
        Dim newIndex As New ListCOM.ListCOM()

        If hasHeader Then
            Dim headers(nCols - 1) As String
            For j As Integer = 0 To nCols - 1
                Dim headerValue As Object = arr(0, j)
                headers(j) = If(headerValue Is Nothing, "Col" & CStr(j), headerValue.ToString())
            Next
            ' Unlike CreateFromArray, column expressions are expanded against the header names in
            ' the header case too.
            Dim expandedCols As Object = ExpandColumnsExpr(columns, headers)
            Dim colIdx As List(Of Integer) = ResolveTargetColumns(headers, expandedCols, newColumns)
            If colIdx.Count = 0 Then Return Me
            Dim dataRows As Integer = nRows - 1
            If dataRows > 0 Then
                newData = New Object(dataRows - 1, colIdx.Count - 1) {}
                For i As Integer = 0 To dataRows - 1
                    For j As Integer = 0 To colIdx.Count - 1
                        newData(i, j) = arr(i + 1, colIdx(j))
                    Next
                Next
            Else
                Return Me
            End If
        Else
            Dim headers(nCols - 1) As String
            For j As Integer = 0 To nCols - 1
                headers(j) = "Column" & CStr(j)
            Next
            Dim expandedCols As Object = ExpandColumnsExpr(columns, headers)
            Dim colIdx As List(Of Integer) = ResolveTargetColumns(headers, expandedCols, newColumns)
            If colIdx.Count = 0 Then Return Me
            newData = New Object(nRows - 1, colIdx.Count - 1) {}
            For i As Integer = 0 To nRows - 1
                For j As Integer = 0 To colIdx.Count - 1
                    newData(i, j) = arr(i, colIdx(j))
                Next
            Next
        End If

        Dim finalRows As Integer = If(hasHeader, nRows - 1, nRows)
        For i As Integer = 0 To finalRows - 1
            newIndex.Add(i)
        Next
        _data = newData
        _columns = newColumns
        _index = newIndex
        RebuildIndexCache()
        InvalidateColumnCache()
        Return Me
    End Function

    ''' <summary>
    ''' Without a columns argument, every header is kept in order. Otherwise each requested entry is
    ''' matched case-insensitively against the headers, first match winning, and only then read as a
    ''' 0-based position. Entries that match neither are dropped silently, and repeats select the
    ''' same column again. Example: headers [Name,Age] with {"age","0","x"} give [1,0] and names
    ''' [Age,Name].
    ''' </summary>
    Private Function ResolveTargetColumns(ByVal headerNames As String(), ByVal columns As Object, ByRef resultColumns As ListCOM.ListCOM) As List(Of Integer)
        Dim result As New List(Of Integer)()
        ' Missing is what COM callers pass for an omitted optional Variant argument, so it is
        ' treated like no argument.
        If columns Is Nothing OrElse TypeOf columns Is Missing Then
            For i As Integer = 0 To headerNames.Length - 1
                result.Add(i)
                resultColumns.Add(headerNames(i))
            Next
        Else
            Dim wanted As ListCOM.ListCOM = ConvertToListCOM(columns)
            For i As Integer = 0 To wanted.Count - 1
                ' A header literally named "1" is matched by name before position 1 is considered.
                Dim name As String = wanted(i).ToString()
                Dim found As Boolean = False
                For k As Integer = 0 To headerNames.Length - 1
                    If String.Equals(headerNames(k), name, StringComparison.OrdinalIgnoreCase) Then
                        result.Add(k)
                        ' The header's own spelling is stored, not the requested spelling.
                        resultColumns.Add(headerNames(k))
                        found = True
                        Exit For
                    End If
                Next
                If Not found Then
                    Dim pos As Integer
                    If Integer.TryParse(name, pos) AndAlso pos >= 0 AndAlso pos < headerNames.Length Then
                        result.Add(pos)
                        resultColumns.Add(headerNames(pos))
                    End If
                End If
            Next
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns a zero-based Object(,) that the caller can change without touching the input. It
    ''' returns Nothing for anything that is not a two-dimensional array.
    ''' </summary>
    Private Function ConvertToZeroBased2DArray(ByVal data As Object) As Object(,)
        If data Is Nothing Then Return Nothing
        Dim objArray As Object(,) = TryCast(data, Object(,))
        If objArray IsNot Nothing Then
            If objArray.GetLowerBound(0) = 0 AndAlso objArray.GetLowerBound(1) = 0 Then
                ' Clone makes a shallow copy of the array, so the table does not share storage
                ' with the caller's array. An empty array passes through here as empty rather than
                ' Nothing, and callers check both cases.
                Return CType(objArray.Clone(), Object(,))
            Else
                ' COM callers often pass arrays with lower bound 1. These are re-based so every
                ' later loop can index from 0.
                Return CopyArrayToZeroBased(objArray)
            End If
        Else
            If TypeOf data Is Array Then
                Dim srcArray As Array = CType(data, Array)
                ' Typed 2D arrays such as String(,) are copied element by element into Object
                ' slots.
                If srcArray.Rank = 2 Then Return CopyArrayToZeroBased(srcArray)
            End If
            Try
                Dim dataType As Type = data.GetType()
                If dataType.IsArray AndAlso dataType.GetArrayRank() = 2 Then
                    Dim typedArray As Array = CType(data, Array)
                    Return CopyArrayToZeroBased(typedArray)
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns Nothing for non-2D or empty input. Example: a 2x3 array with lower bounds 1,1 copies
    ''' arr(1,1) to result(0,0) and arr(2,3) to result(1,2).
    ''' </summary>
    Private Function CopyArrayToZeroBased(ByVal arr As Array) As Object(,)
        If arr Is Nothing OrElse Not (arr.Rank = 2) Then Return Nothing
        Dim nRows As Integer = arr.GetLength(0)
        Dim nCols As Integer = arr.GetLength(1)
        If nRows = 0 OrElse nCols = 0 Then Return Nothing
        Dim result As Object(,) = New Object(nRows - 1, nCols - 1) {}
        Dim lb0 As Integer = arr.GetLowerBound(0)
        Dim lb1 As Integer = arr.GetLowerBound(1)
        For i As Integer = 0 To nRows - 1
            For k As Integer = 0 To nCols - 1
                result(i, k) = arr.GetValue(lb0 + i, lb1 + k)
            Next
        Next
        Return result
    End Function

#End Region

End Class
End Namespace
