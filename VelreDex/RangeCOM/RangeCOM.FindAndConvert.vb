' Exposes an Excel range as a COM-visible object. Most members use the shared _range field,
' calling EnsureRange first when it is empty, and forward to the matching Excel Range member.
' Results that are ranges come back wrapped in a new RangeCOM, and failures are swallowed into a
' neutral result: a RangeCOM around Nothing, zero, False, or Me for chained calls. Mode-name
' helpers turn cell values into text, numbers or date strings. The export methods hand merged-cell
' values to GetMergedValue or GetMergedValueByColumns and reshape them into a two-dimensional
' result or a flat ListCOM.
Imports VelreDex.ListCOM
Imports System.Linq
Imports System.Text
Imports System.Globalization
Imports System.Collections.Generic
Imports System.Data.OleDb

Namespace RangeCOM
    Partial Public Class RangeCOM
        Implements IRangeCOM

        ' 内部使用的 Range 对象

        ' ==================== 格式处理 ====================

        ''' <summary>
        ''' 解析预设模式为 Excel 数字格式字符串
        ''' </summary>
        Private Function ResolveFormatPattern(ByVal resolvedMode As String, ByVal text As String) As String
            ' Maps a mode name to the number-format string Excel should apply. Mode names not
            ' listed fall through to Nothing, so the caller must treat Nothing as an unknown mode.
            Select Case resolvedMode
                Case "text" : Return "@"
                Case "number" : Return "0.00_);[红色](0.00)"
                Case "general" : Return "G/通用格式"
                Case "date_slash" : Return "yyyy/mm/dd"
                Case "date_dash" : Return "yyyy-mm-dd"
                Case "date_cn" : Return "yyyy""年""mm""月""dd""日"""
                Case "date_num" : Return "yyyymmdd"
                ' The format_text mode is the only one that uses the caller's text, passing it
                ' through unchanged as the format string.
                Case "format_text" : Return text
                Case "thousands_decimal" : Return "#,##0.00_ "
                Case "thousands_general" : Return "#,##0"
                Case "custom" : Return "[DBNum2][$-zh-CN] G/通用格式"
            End Select
            Return Nothing
        End Function

        ' ==================== 数据转换 ====================

        Private Function CellToText(ByVal val As Object) As String
            ' Null and DBNull both become an empty string, so callers never need to test for them
            ' after this call.
            If val Is Nothing OrElse IsDBNull(val) Then Return ""
            If TypeOf val Is Date Then
                Dim d As Date = CType(val, Date)
                ' A time part of exactly midnight is treated as a pure date. Month 3, day 5 gives
                ' ".../3/5" with no zero padding, and any other time adds " H:mm:ss".
                If d.TimeOfDay = TimeSpan.Zero Then
                    Return d.ToString("yyyy/M/d")
                Else
                    Return d.ToString("yyyy/M/d H:mm:ss")
                End If
            End If
            ' Other values use their own ToString, so numbers follow the current culture here.
            Return val.ToString()
        End Function

        Private Function TryParseDateCell(ByVal val As Object, ByRef dt As Date) As Boolean
            ' dt is reset first so a False return always leaves it at Date.MinValue, whatever the
            ' caller passed in.
            dt = Date.MinValue
            If val Is Nothing OrElse IsDBNull(val) Then Return False
            ' A real Date is returned directly without a text round trip, so its time part is
            ' kept.
            If TypeOf val Is Date Then
                dt = CType(val, Date)
                Return True
            End If
            ' Other values are turned into text and must match one of the listed layouts exactly.
            ' An eight-digit string such as "yyyyMMdd" text parses, while free-form text such as a
            ' weekday name returns False.
            Dim s As String = CellToText(val)
            If String.IsNullOrEmpty(s) Then Return False
            Return Date.TryParseExact(s,
            New String() {"yyyy/M/d", "yyyy-M-d", "yyyy年M月d日", "yyyyMMdd",
                          "yyyy/M/d H:mm:ss", "yyyy-M-d H:mm:ss"},
            CultureInfo.InvariantCulture, DateTimeStyles.None, dt)
        End Function

        ''' <summary>
        ''' Converts a two-dimensional block in place through the alias a, so the caller's array
        ''' object itself is changed. Nothing, scalars and arrays of any other shape are left
        ''' untouched.
        ''' </summary>
        Private Sub ConvertArrayElementsByMode(ByRef arr As Object, ByVal convertMode As String)
            If arr Is Nothing Then Return
            If Not TypeOf arr Is Object(,) Then Return
            Dim a As Object(,) = CType(arr, Object(,))
            ' Uses each dimension's own bounds, so both the 1-based arrays Excel returns and
            ' 0-based arrays are handled.
            For r As Integer = a.GetLowerBound(0) To a.GetUpperBound(0)
                For c As Integer = a.GetLowerBound(1) To a.GetUpperBound(1)
                    a(r, c) = ConvertValueByMode(a(r, c), convertMode)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Applies one conversion mode to one value. Null and DBNull pass through unchanged, as
        ''' does any value for an unknown mode or one whose conversion throws.
        ''' </summary>
        Private Function ConvertValueByMode(ByVal val As Object, ByVal convertMode As String) As Object
            If val Is Nothing OrElse IsDBNull(val) Then Return val
            Try
                Select Case convertMode
                    Case "text" : Return CellToText(val)
                    Case "number"
                        Dim d As Double
                        ' Parses with the invariant culture and NumberStyles.Any, so "1,234.5"
                        ' becomes 1234.5. Text that does not parse keeps the original value rather
                        ' than returning zero.
                        If Double.TryParse(CellToText(val), NumberStyles.Any, CultureInfo.InvariantCulture, d) Then
                            Return d
                        End If
                        Return val
                    Case "upper" : Return CellToText(val).ToUpper()
                    Case "lower" : Return CellToText(val).ToLower()
                    Case "capitalize" : Return CapitalizeText(CellToText(val))
                    Case "date_slash"
                        Dim dt As Date
                        ' Each date mode reformats only values TryParseDateCell accepts. Anything
                        ' else is still turned into text, so a date mode always yields a string
                        ' for non-null input.
                        If TryParseDateCell(val, dt) Then Return dt.ToString("yyyy/M/d", CultureInfo.InvariantCulture)
                        Return CellToText(val)
                    Case "date_dash"
                        Dim dt As Date
                        If TryParseDateCell(val, dt) Then Return dt.ToString("yyyy-M-d")
                        Return CellToText(val)
                    Case "date_cn"
                        Dim dt As Date
                        If TryParseDateCell(val, dt) Then Return dt.ToString("yyyy年M月d日")
                        Return CellToText(val)
                    Case "date_num"
                        Dim dt As Date
                        If TryParseDateCell(val, dt) Then Return dt.ToString("yyyyMMdd")
                        Return CellToText(val)
                    Case Else
                        Return val
                End Select
            Catch
                Return val
            End Try
        End Function

        ''' <summary>
        ''' Title-cases text. Any character that is not a letter or digit, whitespace included,
        ''' starts a new word, so "hello-world" becomes "Hello-World".
        ''' </summary>
        Private Function CapitalizeText(ByVal s As String) As String
            If String.IsNullOrEmpty(s) Then Return s
            Dim sb As New StringBuilder(s.Length)
            Dim atWordStart As Boolean = True
            For i As Integer = 0 To s.Length - 1
                Dim ch As Char = s(i)
                ' Whitespace is also non-alphanumeric, so this test alone decides the separators.
                If Char.IsWhiteSpace(ch) OrElse Not Char.IsLetterOrDigit(ch) Then
                    atWordStart = True
                    sb.Append(ch)
                ElseIf atWordStart AndAlso Char.IsLetter(ch) Then
                    sb.Append(Char.ToUpper(ch))
                    atWordStart = False
                Else
                    ' Letters after the first one in a word are forced to lower case, so "MIXED"
                    ' becomes "Mixed".
                    sb.Append(Char.ToLower(ch))
                End If
            Next
            Return sb.ToString()
        End Function

        ' ==================== 查找 ====================

        Public Function Find(ByVal what As String, Optional ByVal after As Object = Nothing,
                             Optional ByVal lookIn As Integer = xlValues, Optional ByVal lookAt As Integer = xlPart,
                             Optional ByVal searchOrder As Integer = xlByRows, Optional ByVal searchDirection As Integer = xlNext) As RangeCOM Implements IRangeCOM.Find
            ' If the range cannot be obtained, the result is a RangeCOM around Nothing rather than
            ' Nothing itself, so callers can always use the returned object.
            If _range Is Nothing AndAlso Not EnsureRange() Then Return New RangeCOM(Nothing)
            Try
                Dim searchAfter As Object = after
                ' A RangeCOM passed as the start cell is unwrapped to its Excel range. Any other
                ' value, including Nothing, is passed to Excel unchanged.
                If searchAfter IsNot Nothing AndAlso TypeOf searchAfter Is RangeCOM Then
                    searchAfter = CType(searchAfter, RangeCOM).GetInternalRange()
                End If
                ' The three trailing False arguments fill Excel's MatchCase, MatchByte and
                ' SearchFormat. When nothing matches, Excel's Nothing result is wrapped the same
                ' way as a failure.
                Return New RangeCOM(_range.Find(what, searchAfter, lookIn, lookAt, searchOrder, searchDirection, False, False, False))
            Catch ex As Exception
                Console.WriteLine("[RangeCOM.Find] 异常: " & ex.Message)
                Return New RangeCOM(Nothing)
            End Try
        End Function

        ''' <summary>
        ''' Continues the search set up by the last Find call in Excel. Errors are swallowed
        ''' silently here, unlike Find, which logs them.
        ''' </summary>
        Public Function FindNext(Optional ByVal after As Object = Nothing) As RangeCOM Implements IRangeCOM.FindNext
            If _range Is Nothing AndAlso Not EnsureRange() Then Return New RangeCOM(Nothing)
            Try
                Dim searchAfter As Object = after
                If searchAfter IsNot Nothing AndAlso TypeOf searchAfter Is RangeCOM Then
                    searchAfter = CType(searchAfter, RangeCOM).GetInternalRange()
                End If
                Return New RangeCOM(_range.FindNext(searchAfter))
            Catch
                Return New RangeCOM(Nothing)
            End Try
        End Function

        Public Function FindPrevious(Optional ByVal after As Object = Nothing) As RangeCOM Implements IRangeCOM.FindPrevious
            If _range Is Nothing AndAlso Not EnsureRange() Then Return New RangeCOM(Nothing)
            Try
                Dim searchAfter As Object = after
                If searchAfter IsNot Nothing AndAlso TypeOf searchAfter Is RangeCOM Then
                    searchAfter = CType(searchAfter, RangeCOM).GetInternalRange()
                End If
                ' Searches backwards from the given cell with the same wrapping and error handling
                ' as FindNext.
                Return New RangeCOM(_range.FindPrevious(searchAfter))
            Catch
                Return New RangeCOM(Nothing)
            End Try
        End Function

        ''' <summary>
        ''' 定位到具有特定内容类型的所有单元格
        ''' </summary>
        Public Function SpecialCells(Optional ByVal type As Integer = 2, Optional ByVal value As Integer = 0) As RangeCOM Implements IRangeCOM.SpecialCells
            ' EnsureRange is called even when _range is already set, unlike the Find family, which
            ' calls it only when _range is empty.
            If Not EnsureRange() Then Return New RangeCOM(Nothing)
            Try
                ' The second argument is forwarded only for types 2 and -4123 with a nonzero value.
                ' Other types take no value.
                If (type = 2 OrElse type = -4123) AndAlso value <> 0 Then
                    Return New RangeCOM(_range.SpecialCells(type, value))
                End If
                Return New RangeCOM(_range.SpecialCells(type))
            Catch ex As Exception
                ' When no cells of the requested type exist, Excel raises an error, which is
                ' logged here and returned as an empty RangeCOM.
                Console.WriteLine("[RangeCOM.SpecialCells] type=" & type & ": " & ex.Message)
                Return New RangeCOM(Nothing)
            End Try
        End Function

        ' ==================== 合并单元格 ====================

        ''' <summary>
        ''' 判断当前单元格是否处于合并状态
        ''' </summary>
        ''' <returns>如果是合并单元格返回 True，否则返回 False</returns>
        Public Function IsMerged() As Boolean Implements IRangeCOM.IsMerged
            If _range Is Nothing AndAlso Not EnsureRange() Then Return False
            Try
                Dim result = _range.MergeCells
                ' A Nothing result counts as not merged. Any value CBool cannot convert ends in
                ' the Catch and also yields False.
                Return If(result Is Nothing, False, CBool(result))
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' 获取合并单元格的合并范围
        ''' </summary>
        ''' <returns>RangeCOM — 合并范围对象</returns>
        Public Function GetMergeArea() As RangeCOM Implements IRangeCOM.GetMergeArea
            If _range Is Nothing AndAlso Not EnsureRange() Then Return New RangeCOM(Nothing)
            Try
                ' Returns the merged block the range belongs to, wrapped in a new RangeCOM, so the
                ' caller gets a separate object from this one.
                Dim ma = _range.MergeArea
                If ma Is Nothing Then Return New RangeCOM(Nothing)
                Return New RangeCOM(ma)
            Catch ex As Exception
                Return New RangeCOM(Nothing)
            End Try
        End Function

        ' ==================== 剪切 ====================

        ''' <summary>
        ''' 剪切当前 Range 到剪贴板
        ''' </summary>
        ''' <returns>自身 RangeCOM 对象，支持链式调用</returns>
        Public Function Cut() As RangeCOM Implements IRangeCOM.Cut
            If _range Is Nothing AndAlso Not EnsureRange() Then Return Me
            Try
                ' Passing Nothing as the destination leaves the cut cells on the clipboard instead
                ' of moving them. Me is returned even if the cut fails.
                _range.Cut(CType(Nothing, Object))
            Catch ex As Exception
                Console.WriteLine("[RangeCOM.Cut] 异常: " & ex.Message)
            End Try
            Return Me
        End Function

        ''' <summary>
        ''' 在当前单元格区域中执行查找替换操作
        ''' </summary>
        ''' <param name="what">要查找的内容</param>
        ''' <param name="replacement">替换后的内容</param>
        ''' <param name="lookAt">查找模式：1=xlWhole（整个单元格），2=xlPart（部分匹配，默认）</param>
        ''' <param name="searchOrder">搜索方向：1=xlByRows（逐行，默认），2=xlByColumns（逐列）</param>
        ''' <param name="matchCase">是否区分大小写，默认 False</param>
        ''' <returns>自身 RangeCOM 对象，支持链式调用</returns>
        Public Function Replace(ByVal what As String, ByVal replacement As String,
                                Optional ByVal lookAt As Integer = xlPart,
                                Optional ByVal searchOrder As Integer = xlByRows,
                                Optional ByVal matchCase As Boolean = False) As RangeCOM Implements IRangeCOM.Replace
            If Not EnsureRange() Then Return Me
            Try
                ' The arguments are passed by position to Excel's What, Replacement, LookAt,
                ' SearchOrder and MatchCase. The outcome is not reported; only failures are
                ' logged.
                _range.Replace(what, replacement, lookAt, searchOrder, matchCase)
            Catch ex As Exception
                Console.WriteLine("[RangeCOM.Replace] 异常: " & ex.Message)
            End Try
            Return Me
        End Function

        Public Function GetColumnWidth() As Double Implements IRangeCOM.GetColumnWidth
            If _range Is Nothing AndAlso Not EnsureRange() Then Return 0
            Try
                Return Convert.ToDouble(_range.ColumnWidth)
            Catch
                Return 0
            End Try
        End Function

        Public Function GetRowHeight() As Double Implements IRangeCOM.GetRowHeight
            If _range Is Nothing AndAlso Not EnsureRange() Then Return 0
            Try
                Return Convert.ToDouble(_range.RowHeight)
            Catch
                Return 0
            End Try
        End Function

        Public Function GetRowHidden() As Boolean Implements IRangeCOM.GetRowHidden
            If _range Is Nothing AndAlso Not EnsureRange() Then Return False
            Try
                ' Hidden is read from the whole row, so a cell counts as hidden only through its
                ' row's state.
                Dim entireRow = _range.EntireRow
                If entireRow Is Nothing Then Return False
                Dim hidden = entireRow.Hidden
                ' The temporary EntireRow object is released before returning so its COM reference
                ' is not kept by this call.
                ReleaseComObjectInternal(entireRow)
                Return If(hidden Is Nothing, False, CBool(hidden))
            Catch
                Return False
            End Try
        End Function

        Public Function GetColumnHidden() As Boolean Implements IRangeCOM.GetColumnHidden
            If _range Is Nothing AndAlso Not EnsureRange() Then Return False
            Try
                ' Mirrors GetRowHidden for the whole column, with the same release and null
                ' handling.
                Dim entireColumn = _range.EntireColumn
                If entireColumn Is Nothing Then Return False
                Dim hidden = entireColumn.Hidden
                ReleaseComObjectInternal(entireColumn)
                Return If(hidden Is Nothing, False, CBool(hidden))
            Catch
                Return False
            End Try
        End Function

        ' ==================== 桥接方法 ====================

        ''' <summary>
        ''' 返回内部 Range COM 对象（COM 可见方法）
        ''' </summary>
        Public Function ToRange() As Object Implements IRangeCOM.ToRange
            ' Returns the raw Excel object, which is Nothing when no range has been attached yet.
            Return _range
        End Function

        ''' <summary>
        ''' 将 COM 类型的列参数转换为内部 List(Of Integer) 后重建为 ListCOM。
        ''' </summary>
        Public Function ResolveColumnsPublic(ByVal columns As Object) As Object Implements IRangeCOM.ResolveColumnsPublic
            ' The single-argument form is the interface entry point and always drops placeholders
            ' by passing False.
            Return ResolveColumnsPublic(columns, False)
        End Function

        Public Function ResolveColumnsPublic(ByVal columns As Object, ByVal keepPlaceholder As Boolean) As Object
            Dim colIndices As List(Of Integer) = ResolveColumns(columns, keepPlaceholder)
            ' An empty column list gives Nothing instead of an empty ListCOM, so callers must
            ' check for Nothing.
            If colIndices Is Nothing OrElse colIndices.Count = 0 Then Return Nothing
            Dim result As New ListCOM.ListCOM()
            For Each idx As Integer In colIndices
                result.Add(idx)
            Next
            Return result
        End Function

        ''' <summary>
        ''' 将 Range 数据（包含合并单元格值，可按指定列）转换为二维数据。
        ''' </summary>
        Public Function To2DArray(Optional ByVal columns As Object = Nothing) As Object Implements IRangeCOM.To2DArray
            If Not EnsureRange() Then Return Nothing
            Try
                ' A non-empty column selection reads only those columns. A Nothing argument, or
                ' one that resolves to no columns, returns the whole range's merged values.
                If columns IsNot Nothing Then
                    Dim colIndices As List(Of Integer) = ResolveColumns(columns, False)
                    If colIndices.Count > 0 Then
                        Return GetMergedValueByColumns(False, colIndices)
                    End If
                End If
                Return GetMergedValue(False)
            Catch
                ' Any failure while resolving columns or reading values returns Nothing.
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' 将整个 Range 的数据扁平化输出为 ListCOM（一维列表）。
        ''' DB-NULL 保持为 null（不跳过空单元格）。
        ''' </summary>
        Public Function ToListCOM() As ListCOM.ListCOM Implements IRangeCOM.ToListCOM
            ' The list is created before any checks, so every path returns a ListCOM, empty when
            ' the range is missing.
            Dim result As New ListCOM.ListCOM()
            If Not EnsureRange() Then Return result
            Try
                Dim arrObj As Object = GetMergedValue(False)
                If arrObj Is Nothing Then Return result
                ' A single value that is not an array becomes a one-item list, with DBNull turned
                ' into Nothing.
                If Not TypeOf arrObj Is Array Then
                    result.Add(If(arrObj Is System.DBNull.Value, Nothing, arrObj))
                    Return result
                End If
                Dim arr As Array = CType(arrObj, Array)
                Dim r0 As Integer = arr.GetLowerBound(0), r1 As Integer = arr.GetUpperBound(0)
                Dim c0 As Integer = arr.GetLowerBound(1), c1 As Integer = arr.GetUpperBound(1)
                ' Flattens in row-major order, so a block of 2 rows and 3 columns yields 6 items:
                ' row one's three cells, then row two's.
                For r As Integer = r0 To r1
                    For c As Integer = c0 To c1
                        Dim val As Object = arr.GetValue(r, c)
                        If val Is DBNull.Value Then val = Nothing
                        result.Add(val)
                    Next
                Next
            Catch ex As Exception
                ' An exception partway through is only logged, so the caller receives the items
                ' added before the failure.
                Console.WriteLine("[RangeCOM.ToListCOM] 异常: " & ex.Message)
            End Try
            Return result
        End Function

    End Class
End Namespace
