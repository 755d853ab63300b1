' Adds a tail-row selector, private helpers that resolve column arguments, build grouping keys,
' detect missing or numeric values and aggregate rows, and two dispatchers that create a
' DataFrameCOM from a source or export one to a target format. Every helper reads the shared _data
' grid by row and column index. Callers first turn a column argument into indices with
' ResolveColumnIndices, then pass those indices to BuildRowKey or the Aggregate functions. DFFrom
' and DFTo each normalise a keyword through ArrayCOM.NormalizeKeyword, route to a single creation
' or export method, and rethrow any failure as one Exception with a prefixed message.
Imports System.Drawing
Imports System.Runtime.InteropServices

Namespace DataFrameCOM
Partial Public Class DataFrameCOM
    Implements IDataFrameCOM

    Public Function Tail(Optional n As Integer = 5, Optional takeNot As Boolean = False) As DataFrameCOM Implements IDataFrameCOM.Tail
        ' A zero or negative count falls back to the default of 5 rather than producing an empty
        ' result.
        If n <= 0 Then n = 5
        If _data Is Nothing OrElse RowCount = 0 Then Return New DataFrameCOM()
        ' With takeNot the method returns everything except the last n rows; for 10 rows and n = 3
        ' it calls Slice(0, 7), while n of 10 or more yields an empty frame.
        If takeNot Then
            If n >= RowCount Then Return New DataFrameCOM()
            Dim e = RowCount - n
            Return Slice(0, e)
        Else
            ' Otherwise the last n rows are taken through an open-ended range string, so 10 rows
            ' and n = 3 give SliceFlex("7:"); asking for all rows or more returns a Clone instead.
            If n >= RowCount Then Return Clone()
            Dim a = RowCount - n
            Return SliceFlex(a.ToString & ":")
        End If
    End Function
#Region "辅助方法：构建分组键、列值转换、NA 判断"

    ''' <summary>解析列参数(列名/索引/单值/逗号分隔字符串/列表)为列索引集合</summary>
    Private Function ResolveColumnIndices(columns As Object) As List(Of Integer)
        Dim result = New List(Of Integer)()
        ' Nothing selects every column in their current order.
        If columns Is Nothing Then
            ' 全部列
            For ci As Integer = 0 To ColumnCount - 1
                result.Add(ci)
            Next
            Return result
        End If

        ' 单个数字索引
        If TypeOf columns Is Integer OrElse TypeOf columns Is Long OrElse TypeOf columns Is Short Then
            Dim idx = CInt(columns)
            ' An out-of-range numeric index yields an empty list rather than an error.
            If idx >= 0 AndAlso idx < ColumnCount Then result.Add(idx)
            Return result
        End If

        ' 收集名称/索引
        Dim names = New List(Of String)()
        ' Argument types other than strings, ListCOM and Object or String arrays leave the name
        ' list empty, so the result is empty.
        If TypeOf columns Is String Then
            Dim s = CStr(columns).Trim()
            ' A comma-separated string such as "Name, 2" becomes the trimmed tokens "Name" and
            ' "2".
            If s.Contains(",") Then
                For Each p In s.Split(","c) : names.Add(p.Trim()) : Next
            Else
                names.Add(s)
            End If
        ElseIf TypeOf columns Is ListCOM.ListCOM Then
            Dim lc = CType(columns, ListCOM.ListCOM)
            For i = 0 To lc.Count - 1 : names.Add(lc(i).ToString()) : Next
        ElseIf TypeOf columns Is Object() OrElse TypeOf columns Is String() Then
            For Each o In CType(columns, Array)
                names.Add(o.ToString())
            Next
        End If

        ' 解析为索引
        For Each nameOrIdxStr In names
            Dim idx = GetColumnIndex(nameOrIdxStr)
            If idx >= 0 Then
                result.Add(idx)
            Else
                ' 尝试数字解析
                Dim num As Integer
                If Integer.TryParse(nameOrIdxStr, num) AndAlso num >= 0 AndAlso num < ColumnCount Then
                    result.Add(num)
                End If
            End If
        Next
        Return result
    End Function

    ''' <summary>构建复合分组键 (多列用 | 分隔)</summary>
    Private Function BuildRowKey(rowIdx As Integer, colIndices As List(Of Integer)) As String
        Dim sb = New System.Text.StringBuilder()
        For Each c In colIndices
            ' The separator goes before every value except the first, so cells "A", Nothing and
            ' "3" give the key "A||3", with the null cell contributing an empty segment.
            If sb.Length > 0 Then sb.Append("|"c)
            sb.Append(CellStr(rowIdx, c))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>单元格转字符串，NULL 返回空串</summary>
    Private Function CellStr(r As Integer, c As Integer) As String
        Dim v = _data(r, c)
        Return If(v Is Nothing, "", v.ToString())
    End Function

    ''' <summary>判断是否为缺失值 (Nothing/DBNull/空串)</summary>
    Private Function IsNA(v As Object) As Boolean
        ' Whitespace-only strings count as missing because the text is trimmed before the
        ' comparison.
        Return v Is Nothing OrElse IsDBNull(v) OrElse v.ToString().Trim() = ""
    End Function

    ''' <summary>判断列是否为数值列（前20行中超过半数可解析为数字）</summary>
    Private Function IsNumericColumn(c As Integer) As Boolean
        Dim numCount = 0
        ' Only the first 20 rows are sampled; null and DBNull cells count toward the sample size
        ' but never as numeric.
        Dim sampleMax = Math.Min(RowCount, 20)
        For r = 0 To sampleMax - 1
            Dim v = _data(r, c)
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then
                Dim d As Double
                If Double.TryParse(v.ToString(), d) Then numCount += 1
            End If
        Next
        ' Strictly more than half is required: 20 sampled rows need 11 numeric values, 3 rows need
        ' 2, and an empty frame is never numeric.
        Return numCount > sampleMax \ 2
    End Function

    ''' <summary>聚合函数：sum (返回 Double，保留4位)</summary>
    Private Function AggregateSum(rows As List(Of Integer), colIdx As Integer) As Double
        Dim total = 0.0
        For Each r In rows
            Dim v = _data(r, colIdx)
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then
                Dim d As Double
                ' Cells that do not parse as Double are skipped, so a group with no numeric values
                ' sums to 0 rather than Nothing.
                If Double.TryParse(v.ToString(), d) Then total += d
            End If
        Next
        Return Math.Round(total, 4)
    End Function

    ''' <summary>聚合函数：min (返回 Double / Nothing)</summary>
    Private Function AggregateMin(rows As List(Of Integer), colIdx As Integer) As Object
        Dim best = Double.MaxValue
        ' found separates a real result from the Double.MaxValue seed, so a group with no
        ' parseable value returns Nothing.
        Dim found = False
        For Each r In rows
            Dim v = _data(r, colIdx)
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then
                Dim d As Double
                If Double.TryParse(v.ToString(), d) Then
                    If d < best Then best = d
                    found = True
                End If
            End If
        Next
        Return If(found, CObj(best), CObj(Nothing))
    End Function

    ''' <summary>聚合函数：max (返回 Double / Nothing)</summary>
    Private Function AggregateMax(rows As List(Of Integer), colIdx As Integer) As Object
        Dim best = Double.MinValue
        ' As in AggregateMin, found keeps the Double.MinValue seed from leaking out when nothing
        ' parses.
        Dim found = False
        For Each r In rows
            Dim v = _data(r, colIdx)
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then
                Dim d As Double
                If Double.TryParse(v.ToString(), d) Then
                    If d > best Then best = d
                    found = True
                End If
            End If
        Next
        Return If(found, CObj(best), CObj(Nothing))
    End Function

    ''' <summary>通用聚合函数 for ReduceBy: first, last, count, sum, avg</summary>
    Private Function AggregateList(values As List(Of Object), func As String) As Object
        ' An empty list returns Nothing for every function, count included.
        If values.Count = 0 Then Return Nothing
        Select Case func
            Case "first" : Return values(0)
            Case "last" : Return values(values.Count - 1)
            ' count includes Nothing entries and non-numeric values, unlike sum and avg.
            Case "count" : Return values.Count
            Case "sum"
                Dim total = 0.0
                For Each v In values
                    If v IsNot Nothing Then
                        Dim d As Double
                        If Double.TryParse(v.ToString(), d) Then total += d
                    End If
                Next
                Return Math.Round(total, 4)
            Case "avg", "mean"
                Dim total = 0.0, cnt = 0
                For Each v In values
                    If v IsNot Nothing Then
                        Dim d As Double
                        ' Only parseable values enter both the total and the divisor, so "2", "x",
                        ' "4" average to 3.
                        If Double.TryParse(v.ToString(), d) Then total += d : cnt += 1
                    End If
                Next
                Return If(cnt > 0, CObj(Math.Round(total / cnt, 4)), CObj(Nothing))
            ' Unrecognised function names fall back to the first value.
            Case Else : Return values(0)
        End Select
    End Function

#End Region

#Region "DFFrom 重载：统一创建方法"

    ''' <summary>
    ''' 统一从各种数据源创建 DataFrame
    ''' type_ 可为: "2d" / "array", "json", "list" / "lc", "listbox" / "lb", "selection" / "sel"
    ''' 若未指定 type_, 将根据 data 类型自动推断
    ''' </summary>
    Public Function DFFrom(data As Object, Optional type_ As String = "", Optional columns As Object = Nothing,
            Optional hasHeader As Boolean = False) As DataFrameCOM Implements IDataFrameCOM.DFFrom
        Try
            Dim srcType = If(type_, "").Trim()
            ' Without a type, a string starting with { or [ after trimming is treated as JSON, a
            ' ListCOM as a list, and anything else, arrays included, as a 2D source.
            If srcType = "" Then
                ' 自动推断
                If TypeOf data Is String Then
                    Dim s = CStr(data).Trim()
                    If s.StartsWith("{") OrElse s.StartsWith("[") Then srcType = "json" Else srcType = "2d"
                ElseIf TypeOf data Is ListCOM.ListCOM Then
                    srcType = "list"
                ElseIf TypeOf data Is Array Then
                    srcType = "2d"
                Else
                    srcType = "2d"
                End If
            End If

            Select Case ArrayCOM.ArrayCOM.NormalizeKeyword(srcType)
                Case "2d"
                    Return CreateFromArray(data, columns, hasHeader)
                Case "json"
                    Return CreateFromJson(CStr(data), columns, hasHeader)
                Case "list"
                    Dim ds = New DataFrameCOM()
                    ' List sources load into a fresh instance, and columns is not passed on for
                    ' this path.
                    Return ds.LoadFromListCOM(data, hasHeader)
                Case "listbox"
                    Return CreateFromListBoxes(data, columns)
                Case "selection"
                    Dim ds = New DataFrameCOM()
                    ' The selection source ignores data, columns and hasHeader and reads through
                    ' LoadFromSelection on a fresh instance.
                    Return ds.LoadFromSelection("excel", Nothing, False)
                Case Else
                    Throw New ArgumentException($"不支持的来源类型: {type_}。可选: 2d/array, json, list/lc, listbox/lb, selection/sel")
            End Select
        Catch ex As Exception
            ' Every failure, including the unsupported-type ArgumentException above, reaches the
            ' caller as a plain Exception carrying the DFFrom prefix and the original message.
            Throw New Exception($"DFFrom error: {ex.Message}")
        End Try
    End Function

#End Region

#Region "DFTo 重载：统一导出方法"

    ''' <summary>
    ''' 统一导出为各种格式
    ''' to_ 可为: "2d" / "array", "col" / "column", "list" / "lc",
    '''          "coll" / "collection", "str" / "string", "json"
    ''' </summary>
    Public Function DFTo(Optional to_ As String = "2d", Optional includeHeader As Boolean = True) As Object Implements IDataFrameCOM.DFTo
        Try
            Dim canonical = ArrayCOM.ArrayCOM.NormalizeKeyword(If(to_, "2d"))
            ' A null or empty target falls back to the 2D array export.
            If canonical = "" Then canonical = "2d"
            Select Case canonical
                Case "2d"
                    Return ToArrayCOM(includeHeader)
                Case "col"
                    Return ToArrayByColCOM(includeHeader)
                Case "list"
                    Return ToListCOM(includeHeader)
                Case "coll"
                    Return ToListByColCOM(includeHeader)
                Case "str"
                    ' String export ignores includeHeader and always uses a comma field separator
                    ' and CRLF line breaks.
                    Return ToStr(",", vbCrLf)
                Case "json"
                    Return ToJson(includeHeader)
                Case Else
                    Throw New ArgumentException($"不支持的 DataFrame 目标格式: {to_}。可选: 2d/array, col/column, list/lc, coll/collection, str/string, json")
            End Select
        Catch ex As Exception
            ' As in DFFrom, failures are rethrown as a plain Exception prefixed with DFTo error.
            Throw New Exception($"DFTo error: {ex.Message}")
        End Try
    End Function

#End Region

End Class
End Namespace
