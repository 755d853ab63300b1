' Provides COM-visible helpers that turn arrays, lists, dictionaries and ranges into
' separator-joined text, test texts against conditions, cut text by markers, counts or regexes,
' evaluate small function-and-comparison expressions, list processes, and open color and font
' dialogs. FormatCore drives the text output: Serialize picks a serializer by TypeName, and
' ItemStr and FormatValue render nested values one level deep. MatchTexts sets the instance field
' _strCmp before any matcher that reads it runs. Several Shared fields (compiled Regex, expression
' caches, process-name and command-line caches) are shared by every instance in the process.
' Option Compare Text makes string =, Select Case and Like comparisons in this code ignore case.
Option Compare Text

Imports System.Text.RegularExpressions
Imports System.Management

Namespace MethodCOM
    ''' <summary>
    ''' The GUID and ProgId fix the class's COM identity, and ClassInterfaceType.None means COM
    ''' clients see only the members declared on IMethodCOM. Public methods without an Implements
    ''' clause, such as JoinDictionary, GetProcessesWmi and ProcessExistsWmi, are reachable from
    ''' .NET code but not through that interface.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("0566BDF5-3B5D-41E5-A4DA-D8188C6DAD9F"),
System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None),
System.Runtime.InteropServices.ComVisible(True),
System.Runtime.InteropServices.ProgId("VelreDex.MethodCOM")>
    Public Class MethodCOM
        Implements IMethodCOM

        ''' <summary>
        ''' Default separators: tab between a key and its value or between columns, "|" inside
        ''' nested items, a carriage return between lines (FormatCore widens a lone vbCr to vbCrLf),
        ''' and the boxed marker between the columns merged from data2 and data3.
        ''' </summary>
        Private Const DEFAULT_INNER_SEP As String = vbTab
        Private Const DEFAULT_SECONDARY_SEP As String = "|"
        Private Const DEFAULT_LINE_SEP As String = vbCr
        Private Const DEFAULT_ARRAY_SEP As String = " □ "

        Friend mDic As New VelreDex.DictionaryCOM.DictionaryCOM()

        Public Function Version() As String Implements IMethodCOM.Version
            Return "2026-04-10-01"
        End Function

        ''' <summary>
        ''' Passes the caller's separators straight to FormatCore and returns the text with no side
        ''' effects; the default lineSep of vbCr comes out as CRLF.
        ''' </summary>
        Public Function PrintVba(data As Object, Optional data2 As Object = Nothing, Optional data3 As Object = Nothing,
                                 Optional innerSep As String = DEFAULT_INNER_SEP,
                                 Optional secondarySep As String = DEFAULT_SECONDARY_SEP,
                                 Optional lineSep As String = DEFAULT_LINE_SEP,
                                 Optional arraySep As String = DEFAULT_ARRAY_SEP,
                                 Optional horizontal As Boolean = False) As String Implements IMethodCOM.PrintVba

            Return FormatCore(data, data2, data3, innerSep, secondarySep, lineSep, arraySep, horizontal)
        End Function

        ''' <summary>
        ''' Uses Environment.NewLine as the line separator instead of a parameter and writes the
        ''' result to standard output as well as returning it, so the returned string is exactly
        ''' what was printed.
        ''' </summary>
        Public Function PrintNet(data As Object, Optional data2 As Object = Nothing, Optional data3 As Object = Nothing,
                                     Optional innerSep As String = DEFAULT_INNER_SEP,
                                     Optional secondarySep As String = DEFAULT_SECONDARY_SEP,
                                     Optional arraySep As String = DEFAULT_ARRAY_SEP,
                                     Optional horizontal As Boolean = False) As String Implements IMethodCOM.PrintNet

            Dim lineBreak = System.Environment.NewLine
            Dim str = FormatCore(data, data2, data3, innerSep, secondarySep, lineBreak, arraySep, horizontal)

            Console.WriteLine(str)
            Return str

        End Function

        ''' <summary>
        ''' Returns False only for Nothing and DBNull. Any other value, including an empty string or
        ''' Reflection.Missing, yields True, which differs from IsMissingParam, where the missing
        ''' markers also count as absent.
        ''' </summary>
        Public Function IsInputSafe(data) As Boolean Implements IMethodCOM.IsInputSafe
            If data Is Nothing OrElse TypeOf data Is DBNull Then Return False
            Return True
        End Function

        ' ==================== 核心格式化逻辑 ====================

        Private Function FormatCore(d1 As Object, d2 As Object, d3 As Object, s1$, s2$, line$, asep$, Optional horizontal As Boolean = False) As String
            ' Callers may pass the literal word "tab" for the inner separator; under Option
            ' Compare Text, "TAB" or "Tab" also match.
            If s1 = "tab" Then s1 = vbTab
            ' A bare carriage return, or the text "chr(13)", becomes CRLF. The splits below and in
            ' Merge then use the same two-character separator that Serialize used to join lines.
            If line = vbCr OrElse line = "chr(13)" Then line = vbCrLf

            ' With only one dataset there is nothing to merge, so the serialized text is returned
            ' unchanged, blank lines included.
            If IsMissingParam(d2) AndAlso IsMissingParam(d3) Then
                Return Serialize(d1, s1, s2, line, horizontal)
            End If

            ' The first dataset is split into lines with empty entries dropped. Merge splits the
            ' other datasets with StringSplitOptions.None, so their blank lines keep their
            ' positions.
            Dim resultList As List(Of String) = Serialize(d1, s1, s2, line, horizontal).Split(New String() {line}, StringSplitOptions.RemoveEmptyEntries).ToList()

            ' Each extra dataset is appended as a column: line i becomes the left line i, then
            ' arraySep, then the right line i. Example with arraySep " □ ": d1 lines a and b plus
            ' d2 line x give "a □ x" and "b □ ".
            If Not IsMissingParam(d2) Then
                resultList = Merge(resultList, Serialize(d2, s1, s2, line, horizontal), line, asep)
            End If

            ' The third dataset is merged onto the already merged lines, so its text sits to the
            ' right of data2's column.
            If Not IsMissingParam(d3) Then
                resultList = Merge(resultList, Serialize(d3, s1, s2, line, horizontal), line, asep)
            End If

            Return String.Join(line, resultList)
        End Function

        ''' <summary>
        ''' Nested serialization: up to 3 levels.
        ''' Level 1 (data): outermost container -> elements separated by line
        ''' Level 2 (m1 / innerSep): separator for items in Dict/List/2D rows/1D nested
        ''' Level 3 (m2 / secondarySep): separator for items inside 2D row / 1D nested element / List item
        ''' Level > 3: falls back to simple ToString
        ''' </summary>
        Private Function Serialize(data As Object, m1$, m2$, line$, Optional horizontal As Boolean = False) As String
            ' Nothing and every missing marker serialize to empty text, so omitted optional
            ' datasets never add content.
            If data Is Nothing Then Return ""
            If IsMissingParam(data) Then Return ""

            ' The Case labels compare the exact TypeName text, ignoring case under Option Compare
            ' Text. A type whose TypeName differs, such as a generic type with an (Of ...) suffix
            ' not listed here, falls through to Case Else, where arrays, numbers and other
            ' IEnumerable values are still handled.
            Select Case TypeName(data)
                ' A Collection is walked with For Each, one ItemStr result per line, or per m1
                ' when horizontal.
                Case "Collection"
                    Return SerializeCollection(CType(data, System.Collections.IEnumerable), m1, m2, line, horizontal)

                Case "ListCOM"
                    Dim lst = CType(data, VelreDex.ListCOM.ListCOM)
                    ' 如果 ListCOM 中每个元素都是 DictionaryCOM，改用表格化展示
                    If lst.Count > 0 Then
                        ' Only the first element is inspected. If it is a DictionaryCOM, the whole
                        ' list is rendered as a table and later non-dictionary elements are
                        ' skipped there; otherwise every element goes through SerializeListCOM.
                        Dim firstItem = lst(0)
                        If TypeOf firstItem Is VelreDex.DictionaryCOM.DictionaryCOM Then
                            Return SerializeListOfDictionaries(lst, m1, m2, line)
                        End If
                    End If
                    Return SerializeListCOM(data, m1, m2, line, horizontal)

                Case "ArrayList"
                    Return SerializeArrayList(CType(data, System.Collections.ArrayList), m1, m2, line, horizontal)

                ' A SortedList is read through reflection (Count, GetKey, GetByIndex), so any
                ' object that exposes those members is handled the same way.
                Case "SortedList", "SortedList(Of Object)"
                    Return SerializeSortedList(data, m1, m2, line)

                ' m1 becomes the key/value separator and m2 the separator inside array values.
                Case "Dictionary"
                    Return JoinDictionary(data, m1, m2, line)

                Case "DictionaryCOM"
                    ' A DictionaryCOM serializes itself; only m1 and line are passed, so
                    ' secondarySep and horizontal have no effect on it.
                    Dim d = CType(data, VelreDex.DictionaryCOM.DictionaryCOM)
                    Return d.KeyValueStr(m1, line)

                Case "Range"
                    Try
                        ' The Value property is read late-bound. A multi-cell value arrives as a
                        ' 2-D array and becomes a grid, and a single value is printed as is. Any
                        ' failure, including a Nothing value whose ToString throws, falls back to
                        ' the object's own ToString.
                        Dim val = data.GetType().InvokeMember("Value", Reflection.BindingFlags.GetProperty, Nothing, data, Nothing)

                        If IsArray(val) Then
                            Return Serialize2D(CType(val, Array), m1, line)
                        Else
                            Return val.ToString()
                        End If
                    Catch
                        Return data.ToString()
                    End Try

                Case Else
                    ' Arrays are dispatched by rank: 2-D becomes a grid, 1-D is treated as jagged
                    ' or flat, and higher ranks are summarized by a placeholder naming the rank.
                    If IsArray(data) Then
                        Dim arr = CType(data, Array)
                        Select Case arr.Rank
                            Case 2
                                Return Serialize2D(arr, m1, line)
                            Case 1
                                If arr.Length > 0 Then
                                    ' The first element alone decides whether a 1-D array is
                                    ' jagged. If later elements are scalars, SerializeJaggedAs2D
                                    ' still prints each of them as its own row.
                                    Dim firstItem As Object = arr.GetValue(arr.GetLowerBound(0))
                                    If IsArray(firstItem) Then
                                        Return SerializeJaggedAs2D(arr, m1, line)
                                    End If
                                End If
                                Return Serialize1DNested(arr, m1, m2, line, horizontal)
                            Case Else
                                Return $"[数组{arr.Rank.ToString()}维]"
                        End Select
                    Else
                        ' Strings, dates, booleans and anything IsNumeric accepts are printed with
                        ' ToString. Other enumerables are serialized as collections, and
                        ' everything else falls back to ToString.
                        Select Case TypeName(data)
                            Case "String", "Date", "Boolean"
                                Return data.ToString()
                            Case Else
                                If IsNumeric(data) Then
                                    Return data.ToString()
                                ElseIf TypeOf data Is System.Collections.IEnumerable Then
                                    Return SerializeCollection(CType(data, System.Collections.IEnumerable), m1, m2, line, horizontal)
                                Else
                                    Return data.ToString()
                                End If
                        End Select
                    End If
            End Select
        End Function

        ''' <summary>
        ''' 序列化 DictionaryCOM 列表：每个 Dictionary 作为一行，键为表头，值作为单元格（空 Dictionary 跳过不占行）
        ''' 若单元格值仍是 Dictionary/List/数组，则用 Serialize 递归序列化（避免嵌套信息丢失）
        ''' </summary>
        Private Function SerializeListOfDictionaries(list As VelreDex.ListCOM.ListCOM, m1$, m2$, line$) As String
            ' Each DictionaryCOM becomes one output line of key, m1, value pairs joined by m2.
            ' With m1 a tab and m2 "|", the dictionary {a:1, b:2} yields "a(tab)1|b(tab)2".
            ' Serialize routes here only when Count > 0, so the empty-list marker appears only for
            ' direct calls.
            If list Is Nothing OrElse list.Count = 0 Then Return "[空列表]"

            Dim sb As New Text.StringBuilder
            ' firstRow places the line separator between rows rather than after the last one. A
            ' skipped non-dictionary item writes nothing, not even a separator.
            Dim firstRow As Boolean = True

            For i As Integer = 0 To list.Count - 1
                Dim item As Object = list(i)
                ' 只处理 DictionaryCOM 类型，跳过 null、ListCOM 嵌套、普通值等
                If Not TypeOf item Is VelreDex.DictionaryCOM.DictionaryCOM Then
                    Continue For
                End If
                Dim dict = CType(item, VelreDex.DictionaryCOM.DictionaryCOM)

                If Not firstRow Then sb.Append(line)
                firstRow = False

                ' 每行：key1 表头，value1 单元格 | key2 表头，value2 单元格 ...
                Dim keysCol As System.Collections.ICollection = dict.Keys(False)
                Dim headerFirst As Boolean = True
                ' Keys are enumerated as strings, and each value is fetched again through the
                ' dictionary's default indexer.
                For Each k As String In keysCol
                    If Not headerFirst Then sb.Append(m2)
                    headerFirst = False
                    sb.Append(k).Append(m1)
                    Dim v = dict(k)
                    If v IsNot Nothing Then
                        ' 若 Dictionary 数组嵌套 Dictionary 或 List，递归序列化
                        Dim vt = TypeName(v)
                        ' Nested DictionaryCOM, ListCOM or array values are serialized recursively
                        ' with the same separators and horizontal off, so a nested list spreads
                        ' across lines inside the row. Other values use ToString, and Nothing is
                        ' written literally as "Nothing".
                        If vt = "DictionaryCOM" OrElse vt = "ListCOM" OrElse IsArray(v) Then
                            sb.Append(Serialize(v, m1, m2, line))
                        Else
                            sb.Append(v.ToString())
                        End If
                    Else
                        sb.Append("Nothing")
                    End If
                Next
            Next

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Serialize a 1D Array where each element is a 1D sub-array (jagged array) as a 2D table.
        ''' E.g., string[][] -> rows separated by line, columns within each row separated by m1.
        ''' </summary>
        Private Function SerializeJaggedAs2D(arr As Array, m1$, line$, Optional m2$ = "|") As String
            ' Each element of the outer array becomes one line. Serialize passes no m2, so the
            ' default "|" separates the rows of a 2-D sub-array and is also the m2 given to nested
            ' DictionaryCOM or ListCOM rows. Example: {{"a","b"},{"c"}} with m1 a tab gives
            ' "a(tab)b" and "c" on separate lines.
            Dim rows As New List(Of String)
            For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                Dim rowVal = arr.GetValue(i)
                ' Missing or null rows become empty lines, which keeps output line numbers aligned
                ' with the source array.
                If IsMissingParam(rowVal) Then
                    rows.Add("")
                ElseIf IsArray(rowVal) Then
                    Dim subArr As Array = CType(rowVal, Array)
                    If subArr.Rank = 1 Then
                        Dim cols As New List(Of String)
                        For j As Integer = subArr.GetLowerBound(0) To subArr.GetUpperBound(0)
                            Dim cell = subArr.GetValue(j)
                            cols.Add(If(IsMissingParam(cell), "", Convert.ToString(cell)))
                        Next
                        rows.Add(String.Join(m1, cols))
                    ElseIf subArr.Rank = 2 Then
                        Dim subRows As New List(Of String)
                        For sr As Integer = subArr.GetLowerBound(0) To subArr.GetUpperBound(0)
                            Dim subCols As New List(Of String)
                            For sc As Integer = subArr.GetLowerBound(1) To subArr.GetUpperBound(1)
                                Dim cell = subArr.GetValue(sr, sc)
                                subCols.Add(If(IsMissingParam(cell), "", Convert.ToString(cell)))
                            Next
                            subRows.Add(String.Join(m1, subCols))
                        Next
                        rows.Add(String.Join(m2, subRows))
                    Else
                        ' Sub-arrays of rank 3 or more are summarized by rank and element count
                        ' instead of being printed.
                        rows.Add($"[数组{subArr.Rank.ToString()}维,{subArr.Length}元素]")
                    End If
                ElseIf TypeOf rowVal Is VelreDex.DictionaryCOM.DictionaryCOM OrElse TypeOf rowVal Is VelreDex.ListCOM.ListCOM Then
                    rows.Add(Serialize(rowVal, m1, m2, line))
                Else
                    rows.Add(Convert.ToString(rowVal))
                End If
            Next
            Return String.Join(line, rows)
        End Function

        ''' <summary>
        ''' Serialize a 1D Array whose elements may be sub-arrays, ListCOMs, or DictionaryCOMs.
        ''' Each element is serialized via ItemStr (which recurses for nested structures).
        ''' Output: one line per element, separated by `line`.
        ''' </summary>
        Private Function Serialize1DNested(arr As Array, m1$, m2$, line$, Optional horizontal As Boolean = False) As String
            ' In horizontal mode all elements go on one line joined by m1; otherwise each element
            ' is its own line. Every element is rendered by ItemStr with m2, so a sub-array
            ' element {1,2} becomes "1|2" with the default separator.
            If horizontal Then
                ' Horizontal: all elements on one line separated by m1
                Dim sb As New Text.StringBuilder
                For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                    Dim x = arr.GetValue(i)
                    sb.Append(ItemStr(x, m2)).Append(m1)
                Next
                ' Cuts exactly one trailing m1 by its length. An empty array leaves the builder
                ' empty, and the cut is skipped.
                If sb.Length > 0 Then sb.Length -= m1.Length
                Return sb.ToString()
            End If
            Dim parts As New List(Of String)
            For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                Dim x = arr.GetValue(i)
                parts.Add(ItemStr(x, m2))
            Next
            Return String.Join(line, parts)
        End Function
        Private Function Serialize2D(arr As Array, m1$, line$) As String
            ' Rows follow dimension 0 and columns dimension 1, starting at each lower bound so
            ' that 1-based arrays are read correctly. {1,2;3,4} with m1 a tab and CRLF lines gives
            ' "1(tab)2", CRLF, "3(tab)4". Missing cells print as empty text.
            Dim rows As New List(Of String)
            For i As Integer = arr.GetLowerBound(0) To arr.GetUpperBound(0)
                Dim row As New List(Of String)
                For j As Integer = arr.GetLowerBound(1) To arr.GetUpperBound(1)
                    Dim val = arr.GetValue(i, j)
                    row.Add(If(IsMissingParam(val), "", val?.ToString()))
                Next
                rows.Add(String.Join(m1, row))
            Next
            Return String.Join(line, rows)
        End Function

        Private Function SerializeCollection(coll As System.Collections.IEnumerable, m1$, m2$, line$, Optional horizontal As Boolean = False) As String
            ' Horizontal output appends m1 after every item and then trims trailing separator
            ' characters; vertical output joins items with line. Each item goes through ItemStr,
            ' so nested arrays are joined by m2 and nested dictionaries appear only as a count.
            If horizontal Then
                Dim sb As New Text.StringBuilder
                For Each x In coll
                    sb.Append(ItemStr(x, m2)).Append(m1)
                Next
                Return sb.ToString().TrimEnd(m1.ToCharArray())
            End If
            Dim result As New List(Of String)
            For Each x In coll
                result.Add(ItemStr(x, m2))
            Next
            Return String.Join(line, result)
        End Function

        Private Function SerializeArrayList(list As System.Collections.ArrayList, m1$, m2$, line$, Optional horizontal As Boolean = False) As String
            If horizontal Then
                ' Uses the same layout as SerializeCollection, but String.Join puts m1 or line
                ' only between items, so nothing needs trimming.
                Return String.Join(m1, Enumerable.Select(Of Object, String)(Enumerable.Cast(Of Object)(CType(list, System.Collections.IEnumerable)), Function(x As Object) ItemStr(x, m2)))
            End If
            Return String.Join(line, Enumerable.Select(Of Object, String)(Enumerable.Cast(Of Object)(CType(list, System.Collections.IEnumerable)), Function(x As Object) ItemStr(x, m2)))
        End Function

        Private Function SerializeListCOM(list As Object, m1$, m2$, line$, Optional horizontal As Boolean = False) As String
            Try
                ' Count and the indexed Item property are read by reflection with zero-based
                ' indexes, so the list must expose Item(Integer). Any reflection or index failure
                ' returns the "[ListError]" marker instead of propagating.
                Dim cnt As Integer = CInt(list.GetType().GetProperty("Count").GetValue(list, Nothing))
                Dim indexProp As Reflection.PropertyInfo = list.GetType().GetProperty("Item")
                If horizontal Then
                    Dim sb As New Text.StringBuilder
                    For i As Integer = 0 To cnt - 1
                        Dim x As Object = indexProp.GetValue(list, {i})
                        sb.Append(ItemStr(x, m2)).Append(m1)
                    Next
                    Return sb.ToString().TrimEnd(m1.ToCharArray())
                Else
                    Dim result As New List(Of String)
                    For i As Integer = 0 To cnt - 1
                        Dim x As Object = indexProp.GetValue(list, {i})
                        result.Add(ItemStr(x, m2))
                    Next
                    Return String.Join(line, result)
                End If
            Catch
                Return "[ListError]"
            End Try
        End Function

        Private Function SerializeSortedList(sl As System.Object, m1$, m2$, line$) As String
            Try
                ' Pairs are read by position through GetKey and GetByIndex, so the output follows
                ' the list's key order. Each line holds the key, m1, and the value rendered by
                ' ItemStr with m2. The final trim removes the trailing line characters, and any
                ' failure returns "[SortedListError]".
                Dim cnt = CInt(sl.GetType.GetProperty("Count").GetValue(sl, Nothing))
                Dim sb As New Text.StringBuilder
                For i = 0 To cnt - 1
                    Dim k = sl.GetType.GetMethod("GetKey").Invoke(sl, {i})
                    Dim v = sl.GetType.GetMethod("GetByIndex").Invoke(sl, {i})
                    sb.Append(k.ToString).Append(m1).Append(ItemStr(v, m2)).Append(line)
                Next
                Return sb.ToString.TrimEnd(line.ToCharArray)
            Catch
                Return "[SortedListError]"
            End Try
        End Function

        ''' <summary>
        ''' Not part of IMethodCOM, so only .NET callers and Serialize reach it. Every exception is
        ''' caught and reported as empty text.
        ''' </summary>
        Public Function JoinDictionary(dic As Object, Optional kvSep As String = vbTab, Optional itemSep As String = "|", Optional line As String = vbCrLf) As String
            Try
                If dic Is Nothing OrElse IsMissingParam(dic) Then Return ""

                ' Anything implementing IDictionary takes the direct path. Other objects are
                ' handled only when they expose readable Keys and Values properties.
                Dim d = TryCast(dic, System.Collections.IDictionary)
                If d IsNot Nothing Then
                    Return JoinFromIDictionary(d, kvSep, itemSep, line)
                End If

                Dim t = dic.GetType()
                Dim pKeys As Reflection.PropertyInfo = t.GetProperty("Keys")
                Dim pValues As Reflection.PropertyInfo = t.GetProperty("Values")

                If pKeys Is Nothing OrElse pValues Is Nothing Then Return ""

                ' Keys and Values are enumerated separately and paired by position, so the two
                ' collections must enumerate in the same order.
                Dim keys = pKeys.GetValue(dic, Nothing)
                Dim values = pValues.GetValue(dic, Nothing)

                If keys Is Nothing OrElse values Is Nothing Then Return ""

                Dim ks As New List(Of String)
                For Each k In CType(keys, System.Collections.IEnumerable)
                    ks.Add(If(k Is Nothing, "", k.ToString()))
                Next

                Dim vs As New List(Of String)
                For Each v In CType(values, System.Collections.IEnumerable)
                    vs.Add(FormatValue(v, itemSep))
                Next

                ' Entries beyond the shorter side are dropped. An empty result returns before the
                ' trailing-separator cut, which must never shorten an empty builder.
                Dim count = Math.Min(ks.Count, vs.Count)
                If count = 0 Then Return ""

                Dim sb As New Text.StringBuilder
                For i As Integer = 0 To count - 1
                    sb.Append(ks(i)).Append(kvSep).Append(vs(i)).Append(line)
                Next

                ' Drops the separator appended after the last pair.
                sb.Length -= line.Length
                Return sb.ToString()

            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function JoinFromIDictionary(dic As System.Collections.IDictionary, kvSep As String, itemSep As String, line As String) As String
            ' The empty check protects the closing cut, which subtracts line.Length from the
            ' builder. Each entry is the key, kvSep, FormatValue(value, itemSep), then line; {x:
            ' {1,2}} with a tab and "|" gives "x(tab)1|2".
            If dic Is Nothing OrElse dic.Count = 0 Then Return ""

            Dim sb As New Text.StringBuilder

            For Each k As Object In dic.Keys
                ' Each value is fetched by key inside the loop. A null key prints as empty text.
                Dim v As Object = dic(k)

                sb.Append(If(k Is Nothing, "", k.ToString()))
                sb.Append(kvSep)
                sb.Append(FormatValue(v, itemSep))
                sb.Append(line)
            Next

            sb.Length -= line.Length
            Return sb.ToString()
        End Function

        Private Function FormatValue(x As Object, sep As String) As String
            ' Renders one dictionary value on a single line; missing or null values give empty
            ' text.
            If x Is Nothing OrElse IsMissingParam(x) Then Return ""
            Dim arr As Array = TryCast(x, Array)
            If arr IsNot Nothing Then
                ' Arrays are flattened by linear index, with items joined by sep and null items
                ' becoming empty, so {"a",Nothing,"c"} with "|" gives "a||c".
                Dim parts(arr.Length - 1) As String
                For i As Integer = 0 To arr.Length - 1
                    Dim item = arr.GetValue(i)

                    parts(i) = If(item Is Nothing, "", item.ToString())
                Next
                Return String.Join(sep, parts)
            End If

            Dim t = x.GetType()
            Dim tName = t.Name

            ' Nested dictionaries and ListCOM values are not expanded: the type name is printed in
            ' braces, so a DictionaryCOM value shows as {DictionaryCOM}.
            If tName.IndexOf("Dictionary", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               tName.IndexOf("ListCOM", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return "{" & tName & "}"
            End If

            If TypeOf x Is System.Collections.IEnumerable AndAlso Not TypeOf x Is String Then
                ' Other enumerables are summarized by a count that stops once it passes 10. Three
                ' items give "[3 items]", and any collection of eleven or more shows "[11 items]".
                ' Strings are excluded because they would enumerate as characters.
                Dim count As Integer = 0
                For Each i In CType(x, System.Collections.IEnumerable)
                    count += 1
                    If count > 10 Then Exit For
                Next
                Return $"[{count} items]"
            End If

            Return x.ToString()
        End Function
        Private Function IsMissingParam(value As Object) As Boolean
            ' Nothing, DBNull and the missing-argument marker all count as absent, so an omitted
            ' optional value and an explicit Nothing behave the same in every serializer.
            If value Is Nothing Then Return True
            If TypeOf value Is DBNull Then Return True
            ' Type.Missing is the same object as Missing.Value, so either of these checks
            ' recognizes it.
            If value.Equals(System.Reflection.Missing.Value) Then Return True
            If value Is Type.Missing Then Return True
            Return False
        End Function

        Private Function ItemStr(x As Object, m2$) As String
            ' Renders one element on a single line for the collection serializers; missing values
            ' give empty text.
            If IsMissingParam(x) OrElse x Is Nothing Then Return ""
            ' Arrays of any rank are enumerated in storage order and joined by m2, so the 2×2
            ' array {1,2;3,4} becomes "1|2|3|4" with the default separator.
            If TypeOf x Is Array Then
                Dim arr = CType(x, Array)

                Dim parts As New List(Of String)
                For Each item In arr
                    If IsMissingParam(item) OrElse item Is Nothing Then
                        parts.Add("")
                    Else
                        parts.Add(item.ToString())
                    End If
                Next
                Return String.Join(m2, parts)
            End If

            Dim t = TypeName(x)

            ' Any type whose TypeName contains "Dictionary" is summarized rather than expanded: an
            ' IDictionary shows its count as {Dict:n}, and any other such type shows just {Dict}.
            If t.Contains("Dictionary") Then
                Dim d = TryCast(x, System.Collections.IDictionary)
                If d IsNot Nothing Then
                    Return "{Dict:" & d.Count & "}"
                End If
                Return "{Dict}"

            ElseIf t = "ListCOM" Then
                ' A ListCOM is expanded one level inside square brackets, with its items joined by
                ' m2, so a list holding 1 and 2 prints as [1|2].
                Dim lst = TryCast(x, VelreDex.ListCOM.ListCOM)
                If lst IsNot Nothing Then
                    Return "[" & FormatListCOMSimple(lst, m2) & "]"
                End If
                Return "[ListCOM]"
            End If
            Return x.ToString()
        End Function

        Private Function FormatListCOMSimple(lst As VelreDex.ListCOM.ListCOM, sep As String) As String
            ' Nested values are not recursed into: each element is converted with ToString, and
            ' null elements become empty entries. An empty or null list yields empty text, which
            ' ItemStr prints as [].
            If lst Is Nothing OrElse lst.Count = 0 Then Return ""

            Dim parts As New List(Of String)

            For i As Integer = 0 To lst.Count - 1
                Dim v = lst(i)
                If v Is Nothing Then
                    parts.Add("")
                Else
                    parts.Add(v.ToString())
                End If
            Next

            Return String.Join(sep, parts)
        End Function

        Private Function Merge(base As List(Of String), [new] As String, line$, asep$) As List(Of String)
            ' Pads the shorter side with empty lines so every row has both halves, then joins row
            ' i as left, asep, right. Base {"a"} and new text "x" CRLF "y" give "a □ x" and " □ y"
            ' with the default separator. The base list is padded in place, and FormatCore
            ' replaces it with the returned list.
            Dim newList = [new].Split(New String() {line}, StringSplitOptions.None).ToList()
            Dim maxCount = Math.Max(base.Count, newList.Count)
            While base.Count < maxCount : base.Add("") : End While
            While newList.Count < maxCount : newList.Add("") : End While
            Return Enumerable.Range(0, maxCount).Select(Function(i) $"{base(i)}{asep}{newList(i)}").ToList()
        End Function

        Friend Class ProcessEntry
            ''' <summary>
            ''' PID comes from the snapshot and Name is the executable's file name. Path starts as
            ''' the snapshot's exe name and is replaced by the full module path when the process can
            ''' be opened.
            ''' </summary>
            Public Property PID As Integer
            Public Property Name As String
            Public Property Path As String
        End Class
        ''' <summary>
        ''' Wraps the process-snapshot calls and the module path lookup; TakeSnapshot is the member
        ''' the rest of the class calls.
        ''' </summary>
        Friend Class SnapHelper
            ' ---------- 内部嵌套，防止外部污染 ----------
            Private Structure PROCESSENTRY32
                ''' <summary>
                ''' The field order and sizes must match the native PROCESSENTRY32 layout, because
                ''' Process32First and Process32Next write into this structure by reference.
                ''' </summary>
                Public dwSize As Integer
                Public cntUsage As Integer
                Public th32ProcessID As Integer
                Public th32DefaultHeapID As IntPtr
                Public th32ModuleID As Integer
                Public cntThreads As Integer
                Public th32ParentProcessID As Integer
                Public pcPriClassBase As Integer
                Public dwFlags As Integer
                ''' <summary>
                ''' The executable name is a fixed 260-character buffer marshaled inline, matching
                ''' the size of the native array.
                ''' </summary>
                <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=260)>
                Public szExeFile As String
            End Structure

            <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="CreateToolhelp32Snapshot", SetLastError:=True)>
            Private Shared Function CreateToolhelp32Snapshot(dwFlags As Integer, th32ProcessID As Integer) As IntPtr
            End Function

            <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="Process32First", SetLastError:=True)>
            Private Shared Function Process32First(hSnapshot As IntPtr, ByRef lppe As PROCESSENTRY32) As Boolean
            End Function

            <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="Process32Next", SetLastError:=True)>
            Private Shared Function Process32Next(hSnapshot As IntPtr, ByRef lppe As PROCESSENTRY32) As Boolean
            End Function

            <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="CloseHandle", SetLastError:=True)>
            Private Shared Function CloseHandle(hObject As IntPtr) As Boolean
            End Function

            <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="OpenProcess", SetLastError:=True)>
            Private Shared Function OpenProcess(dwDesiredAccess As Integer, bInheritHandle As Boolean, dwProcessId As Integer) As IntPtr
            End Function

            ''' <summary>
            ''' CharSet.Auto lets the marshaler choose the platform's wide or ANSI export, and the
            ''' StringBuilder buffer is marshaled in the same encoding.
            ''' </summary>
            <System.Runtime.InteropServices.DllImport("psapi.dll", EntryPoint:="GetModuleFileNameEx", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)>
            Private Shared Function GetModuleFileNameEx(hProcess As IntPtr, hModule As IntPtr, <System.Runtime.InteropServices.Out()> lpFilename As System.Text.StringBuilder, nSize As Integer) As Integer
            End Function

            ' 大小写不敏感的通配符匹配
            Friend Shared Function LikeMatch(text As String, pattern As String) As Boolean
                ' Empty text never matches. Both sides are upper-cased, so the Like test ignores
                ' case.
                If String.IsNullOrEmpty(text) Then Return False
                Return text.ToUpperInvariant() Like pattern.ToUpperInvariant()
            End Function

            ' 拍一次“进程+路径”快照
            Friend Shared Function TakeSnapshot() As List(Of ProcessEntry)
                Dim result As New List(Of ProcessEntry)()
                ' A failed snapshot returns an empty list rather than throwing.
                Dim handle As IntPtr = CreateToolhelp32Snapshot(&H2, 0)   ' TH32CS_SNAPPROCESS
                If handle = IntPtr.Zero Then Return result

                Dim pe As New PROCESSENTRY32()
                ' dwSize must hold the marshaled structure size before the first call, or
                ' Process32First fails.
                pe.dwSize = System.Runtime.InteropServices.Marshal.SizeOf(GetType(PROCESSENTRY32))

                ' Process32First fills the first entry and Process32Next each following one until
                ' it returns False. The same structure is reused, so each ProcessEntry copies its
                ' fields immediately.
                If Process32First(handle, pe) Then
                    Do
                        result.Add(New ProcessEntry With {
                            .PID = pe.th32ProcessID,
                            .Name = System.IO.Path.GetFileName(pe.szExeFile),
                            .Path = pe.szExeFile
                        })
                    Loop While Process32Next(handle, pe)
                End If
                ' The snapshot handle is closed before the path lookup, which opens its own
                ' per-process handles.
                CloseHandle(handle)

                ' 并行补全完整路径
                System.Threading.Tasks.Parallel.ForEach(result, Sub(e)
                                                                    ' Entries are enriched in parallel, and each
                                                                    ' iteration writes only its own entry's Path, so the
                                                                    ' iterations share no state. Processes that refuse
                                                                    ' OpenProcess, or whose path cannot be read, keep
                                                                    ' the bare exe name.
                                                                    Dim hProc = OpenProcess(&H410, False, e.PID) ' PROCESS_QUERY_INFORMATION Or PROCESS_VM_READ
                                                                    If hProc <> IntPtr.Zero Then
                                                                        Dim sb As New System.Text.StringBuilder(260)
                                                                        ' With a zero module handle the call reports the
                                                                        ' main executable's path. A return of 0 means
                                                                        ' failure and leaves Path unchanged.
                                                                        If GetModuleFileNameEx(hProc, IntPtr.Zero, sb, 260) > 0 Then
                                                                            e.Path = sb.ToString()
                                                                        End If
                                                                        CloseHandle(hProc)
                                                                    End If
                                                                End Sub)
                Return result
            End Function
        End Class
#Region "Process"
        ''' <summary>
        ''' Per-instance comparison mode. MatchTexts sets it at the start of every call, and
        ''' MatchOne and MatchSingle read it, so it always reflects the most recent MatchTexts call
        ''' on this instance.
        ''' </summary>
        Private _strCmp As StringComparison = StringComparison.OrdinalIgnoreCase
        ''' <summary>
        ''' Returns a zero-based N×3 Object array of PID, file name and path for processes that pass
        ''' both filters. An empty filter matches everything. nameFilter "app*.exe" selects by
        ''' wildcard, while "app.exe" needs an exact name match that ignores case.
        ''' </summary>
        Public Function GetProcesses(Optional nameFilter As String = "", Optional pathFilter As String = "") As Object(,) Implements IMethodCOM.GetProcesses
            Dim snap As List(Of ProcessEntry) = SnapHelper.TakeSnapshot()

            Dim sel = snap.Where(Function(e) _
            IsMatch(e.Name, nameFilter) AndAlso IsMatch(e.Path, pathFilter)).ToList()

            If sel.Count = 0 Then
                ' Object(-1,-1) is a 0×0 array, so the no-match result is still a two-dimensional
                ' array rather than Nothing.
                Return New Object(-1, -1) {}
            Else
                Dim out(sel.Count - 1, 2) As Object

                For i As Integer = 0 To sel.Count - 1
                    out(i, 0) = sel(i).PID
                    out(i, 1) = sel(i).Name
                    out(i, 2) = sel(i).Path
                Next
                Return out
            End If
        End Function

        ' 通配符/精确匹配（内部共用）
        Private Shared Function IsWild(pattern As String) As Boolean
            ' Only * and ? switch a pattern to Like matching; a pattern with neither is compared
            ' exactly, even if it contains other Like syntax.
            Return pattern.IndexOfAny({"*"c, "?"c}) >= 0
        End Function

        Private Shared Function IsMatch(text As String, pattern As String) As Boolean
            ' An empty pattern accepts any text. In VB string comparison, a Nothing pattern also
            ' equals "", so it accepts everything too.
            Return If(pattern = "", True,
                      If(IsWild(pattern),
                         LikeMatch(text, pattern),
                         String.Equals(text, pattern, StringComparison.OrdinalIgnoreCase)))
        End Function
        Private Shared Function LikeMatch(text As String, pattern As String) As Boolean
            ' Upper-cases both sides before Like, so matching ignores case. Unlike
            ' SnapHelper.LikeMatch it has no empty-text guard, so text must not be Nothing.
            Return text.ToUpperInvariant() Like pattern.ToUpperInvariant()
        End Function
        Public Function ProcessExists(processName As String,
                              Optional cacheSeconds As Double = 5) As Boolean Implements IMethodCOM.ProcessExists
            ' ① 每次实时拍快照
            Dim names As Dictionary(Of String, Byte) = Nothing
            ' A cacheSeconds of 0 forces a fresh snapshot; any other value reuses the Shared name
            ' cache until it is older than cacheSeconds. With the default 5 and a cache built 3
            ' seconds ago, no snapshot is taken; at 6 seconds it is rebuilt. A negative value
            ' rebuilds on every call.
            If cacheSeconds = 0.0 Then
                names = SnapshotToDict(SnapHelper.TakeSnapshot())
                ' ② 缓存逻辑
            Else
                ' The lock covers only the staleness check and the rebuild. BuildNameCache assigns
                ' a new dictionary rather than editing the old one, so the reference taken here
                ' stays consistent while it is searched outside the lock.
                SyncLock _cacheLock
                    If _nameDict Is Nothing OrElse (DateTime.UtcNow - _lastUpdate).TotalSeconds > cacheSeconds Then
                        BuildNameCache()
                    End If
                    names = _nameDict
                End SyncLock
            End If

            ' ③ 匹配
            If IsWild(processName) Then
                ' Wildcard names scan every cached name; exact names use one hash lookup. Names
                ' are file names with their extension, so "app" without ".exe" never matches
                ' exactly.
                Dim pat = processName.ToUpperInvariant()
                For Each n In names.Keys
                    If LikeMatch(n, pat) Then Return True
                Next
                Return False
            Else
                ' The dictionary compares with OrdinalIgnoreCase, so the upper-cased key finds
                ' names stored in any case.
                Return names.ContainsKey(processName.ToUpperInvariant())
            End If
        End Function
        ''' <summary>
        ''' Shared process-name cache, one per process, rebuilt under _cacheLock. It is timestamped
        ''' in UTC so that local-time shifts do not change when it expires.
        ''' </summary>
        Private Shared _nameDict As Dictionary(Of String, Byte)
        Private Shared _lastUpdate As DateTime
        Private Shared ReadOnly _cacheLock As New Object

        ' 只保留 Name 维度
        Private Shared Sub BuildNameCache()
            _nameDict = SnapshotToDict(SnapHelper.TakeSnapshot())
            _lastUpdate = DateTime.UtcNow
        End Sub

        ' 临时快照 → 只抽 Name
        Private Shared Function BuildNameCacheRealtime() As Dictionary(Of String, Byte)
            Return SnapshotToDict(SnapHelper.TakeSnapshot())
        End Function

        Private Shared Function SnapshotToDict(src As List(Of ProcessEntry)) As Dictionary(Of String, Byte)
            ' The Byte values are placeholders; the dictionary serves as a name set that ignores
            ' case. Assigning through the indexer lets duplicate names from several processes
            ' collapse into one key, where Add would throw.
            Dim d As New Dictionary(Of String, Byte)(src.Count, StringComparer.OrdinalIgnoreCase)
            For Each e In src
                d(e.Name) = 0
            Next
            Return d
        End Function
#End Region


        ''' <summary>
        ''' Queries the Win32_Process WMI class for PID, name and command line, keeping only
        ''' processes whose command line passes IsMatch with cmdFilter; an empty filter keeps all.
        ''' The result has the same N×3 shape as GetProcesses, with the command line in column 2.
        ''' </summary>
        Public Function GetProcessesWmi(Optional cmdFilter As String = "") As Object(,)

            Dim raw As New List(Of Object())

            Using searcher As New ManagementObjectSearcher("SELECT ProcessId,Name,CommandLine FROM Win32_Process")
                For Each obj As ManagementObject In searcher.Get()
                    Dim pid As Integer = CInt(obj("ProcessId"))
                    Dim nm As String = CStr(obj("Name"))
                    ' Convert.ToString turns a null CommandLine into empty text instead of
                    ' Nothing.
                    Dim cmd As String = System.Convert.ToString(obj("CommandLine"))

                    If Not IsMatch(cmd, cmdFilter) Then
                        Continue For
                    End If

                    raw.Add(New Object() {pid, nm, cmd})
                Next
            End Using

            If raw.Count = 0 Then
                Return New Object(-1, -1) {}
            Else
                Dim out(raw.Count - 1, 2) As Object
                For i As Integer = 0 To raw.Count - 1
                    out(i, 0) = raw(i)(0)
                    out(i, 1) = raw(i)(1)
                    out(i, 2) = raw(i)(2)
                Next
                Return out
            End If
        End Function
        ''' <summary>
        ''' Reports whether any running process has a command line equal to cmdPattern, ignoring
        ''' case, or matching it as a wildcard; an empty pattern returns False. Caching mirrors
        ''' ProcessExists but uses its own Shared set, lock and timestamp.
        ''' </summary>
        Public Function ProcessExistsWmi(cmdPattern As String,
                                 Optional cacheSeconds As Double = 5) As Boolean

            If String.IsNullOrEmpty(cmdPattern) Then Return False

            Dim useCache As Boolean = (cacheSeconds <> 0.0)
            Dim cmds As HashSet(Of String) = Nothing

            If Not useCache Then
                cmds = SnapshotCmdWmiRealtime()
            Else
                SyncLock _wmiLock
                    If _cmdSet Is Nothing OrElse (DateTime.UtcNow - _lastWmi).TotalSeconds > cacheSeconds Then
                        BuildWmiCache()
                    End If
                    cmds = _cmdSet
                End SyncLock
            End If

            If IsWild(cmdPattern) Then
                Dim pat As String = cmdPattern.ToUpperInvariant()
                For Each c As String In cmds
                    If LikeMatch(c, pat) Then Return True
                Next
                Return False
            Else
                ' Exact mode compares whole command lines, so the pattern must reproduce the full
                ' line, arguments included. A pattern such as "*worker.exe*" matches part of it.
                Return cmds.Contains(cmdPattern.ToUpperInvariant())
            End If
        End Function

        Private Shared _cmdSet As HashSet(Of String)
        Private Shared _lastWmi As DateTime
        Private Shared ReadOnly _wmiLock As New Object

        Private Shared Sub BuildWmiCache()
            _cmdSet = SnapshotCmdWmiRealtime()
            _lastWmi = DateTime.UtcNow
        End Sub

        Private Shared Function SnapshotCmdWmiRealtime() As HashSet(Of String)
            Dim set_ As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            Using s As New ManagementObjectSearcher("SELECT CommandLine FROM Win32_Process")
                For Each obj As ManagementObject In s.Get()
                    ' Command lines go into a set that ignores case, so duplicates collapse. A
                    ' null command line becomes empty text.
                    set_.Add(System.Convert.ToString(obj("CommandLine")))
                Next
            End Using

            Return set_
        End Function
        ''' <summary>
        ''' Tests each text against the conditions and returns one result per text: a single value
        ''' when texts holds one item, otherwise a zero-based Object array. matchMode picks the
        ''' comparison: 1 exact, 2 contains, 3 regex, 4/5 length, 6/7 number, 8/9 prefix/suffix,
        ''' 10/11 date, 12 expression, 13/14 largest/smallest n, 15 Like. returnMode selects Boolean
        ''' or matched-condition output, and invert flips every match decision before the result is
        ''' built.
        ''' </summary>
        Public Function MatchTexts(texts As Object,
                              conditions As Object,
                              Optional matchMode As Object = Nothing,
                              Optional logicMode As Object = Nothing,
                              Optional caseMode As Object = Nothing,
                              Optional returnMode As Object = Nothing,
                              Optional engineMode As Object = Nothing,
                              Optional delimiter As String = ",",
                              Optional invert As Boolean = False) As Object _
                              Implements IMethodCOM.MatchTexts

            ' 1. 模式归一化
            Dim mMode As Short = NormalizeMatchMode(matchMode)
            Dim lMode As Short = NormalizeLogicMode(logicMode)
            Dim cMode As Short = NormalizeCaseMode(caseMode)
            Dim rMode As Short = NormalizeReturnMode(returnMode)
            Dim eMode As Short = NormalizeEngineMode(engineMode)

            ' Must run before any matching, because MatchOne and MatchSingle read _strCmp. Case
            ' mode 2, the default, ignores case, and every other value is case-sensitive.
            _strCmp = If(cMode = 2, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
            Dim ignoreCase As Boolean = (cMode = 2)

            ' 2. 输入格式化
            Dim arrT() As String = GetStringArray(texts)
            ' No texts, or a single empty String argument, returns False directly. A one-element
            ' array holding an empty string is still matched normally, because only a String
            ' argument takes the second exit.
            If arrT.Length = 0 Then Return False
            If arrT.Length = 1 AndAlso TypeOf texts Is String AndAlso CStr(texts) = "" Then Return False
            Dim upT = arrT.Length - 1

            ' ═══════════════════════════════════════════════
            ' 3. 条件为空时：自匹配模式
            ' ═══════════════════════════════════════════════
            If DataFrameCOM.DataFrameCOM.IsEmptyConditionValue(conditions) Then
                ' With no usable conditions every text counts as matched. Boolean mode returns
                ' True for each text (False with invert), and condition mode returns the text
                ' itself (Nothing with invert).
                Dim autoRes(upT) As Object
                For i = 0 To upT
                    If rMode = 1 Then
                        ' True_False 模式：匹配成功返回 True, 失败返回 False
                        ' invert=True 时反转
                        autoRes(i) = If(invert, False, True)
                    Else
                        ' Short_Return 模式：匹配成功返回文本本身, 失败返回 Nothing(空)
                        autoRes(i) = If(invert, Nothing, arrT(i))
                    End If
                Next
                ' A single text comes back as a scalar, so callers must handle both a value and an
                ' array; every return below follows the same rule.
                Return If(upT = 0, autoRes(0), autoRes)
            End If

            ' 4. 输入格式化
            Dim arrC() As String = GetStringArray(conditions)
            ' A single condition string is split on the first character of delimiter, so "a,b"
            ' becomes {"a","b"}. Expression mode 12 is kept whole because expressions contain
            ' commas.
            If arrC.Length = 1 AndAlso mMode <> 12 AndAlso arrC(0).Contains(delimiter) Then
                arrC = arrC(0).Split(CChar(delimiter))
            End If
            Dim upC = arrC.Length - 1
            ' An empty condition array yields an empty Object array.
            If upC < 0 Then Return If(upT < 0, CObj(False), New Object(-1) {})

            ' ═══════════════════════════════════════════════
            ' 5. 分发匹配逻辑
            ' ═══════════════════════════════════════════════
            If eMode = 2 AndAlso {1, 2, 4, 5, 8, 9}.Contains(mMode) Then  ' Regex
                ' Only modes whose conditions fit into one pattern use the regex engine; the
                ' others take the classic paths even when engineMode is 2. Mode 2 with conditions
                ' {"ab","c"} compiles "ab|c", and text "xabx" matches with the value "ab".
                Dim strPattern As String = BuildRegexPattern(arrC, mMode)
                ' The compiled Regex is Shared by all instances and rebuilt only when the pattern
                ' or the case flag differs from the previous one, so repeated calls with the same
                ' conditions skip recompilation.
                If regx Is Nothing OrElse lastPatt <> strPattern OrElse lastIgnoreCase <> ignoreCase Then
                    regx = New Regex(strPattern, If(ignoreCase, RegexOptions.IgnoreCase, RegexOptions.None))
                    lastPatt = strPattern : lastIgnoreCase = ignoreCase
                End If
                Dim regxRes(upT) As Object
                For idx = 0 To upT
                    Dim mt = regx.Match(arrT(idx))
                    Dim hit As Boolean = mt.Success
                    If invert Then hit = Not hit
                    ' In condition mode a real match returns the matched substring, or the pattern
                    ' itself when the match is empty. A hit produced only by invert returns the
                    ' original text.
                    regxRes(idx) = If(rMode = 1, hit, If(hit, If(mt.Success, If(mt.Value = "", strPattern, mt.Value), arrT(idx)), Nothing))
                Next

                Return If(upT = 0, regxRes(0), regxRes)

            ElseIf mMode = 13 OrElse mMode = 14 Then
                Dim n As Integer = 0
                ' n comes from the first condition. A missing, non-numeric or non-positive n
                ' produces no hits at all.
                Int32.TryParse(arrC(0)?.Trim(), n)

                Dim singleRes(upT) As Object
                If n <= 0 Then
                    For idx = 0 To upT
                        singleRes(idx) = If(rMode = 1, CObj(False), Nothing)
                    Next
                    Return If(upT = 0, singleRes(0), singleRes)
                End If

                ' Only texts that parse as Double are ranked, each paired with its original index
                ' so results stay in input order. Texts {"5","x","9","1"} in mode 13 with n 2 rank
                ' 9 then 5 and give True, False, True, False.
                Dim numPairs As New List(Of Tuple(Of Double, Integer))(upT + 1)
                For idx = 0 To upT
                    Dim d As Double
                    If Double.TryParse(arrT(idx), d) Then numPairs.Add(Tuple.Create(d, idx))
                Next

                If mMode = 13 Then
                    ' Descending order for the largest n, ascending for the smallest. If fewer
                    ' than n texts are numeric, every numeric text is a hit.
                    numPairs.Sort(Function(a, b) b.Item1.CompareTo(a.Item1))
                Else
                    numPairs.Sort(Function(a, b) a.Item1.CompareTo(b.Item1))
                End If

                Dim hitSet As New HashSet(Of Integer)
                For idx = 0 To Math.Min(n, numPairs.Count) - 1
                    hitSet.Add(numPairs(idx).Item2)
                Next

                For idx = 0 To upT
                    Dim hit = hitSet.Contains(idx)
                    If invert Then hit = Not hit
                    singleRes(idx) = If(rMode = 1, hit, If(hit, arrT(idx), Nothing))
                Next

                Return If(upT = 0, singleRes(0), singleRes)
            Else
                ' ═══════════════════════════════════════════════
                ' 5. 普通多组匹配流
                ' ═══════════════════════════════════════════════
                Dim preParsed(upC) As Object

                ' 5.1 预解析长度与数值参数
                If mMode = 4 OrElse mMode = 5 Then
                    For i = 0 To upC
                        Dim pStr = (If(arrC(i), "")).Trim()
                        Dim lenN As Integer
                        preParsed(i) = If(Int32.TryParse(pStr, lenN), lenN, 0)
                    Next
                ElseIf mMode = 6 OrElse mMode = 7 Then
                    For i = 0 To upC
                        Dim pStr = (If(arrC(i), "")).Trim()
                        Dim numV As Double
                        preParsed(i) = If(Double.TryParse(pStr, numV), numV, 0.0)
                    Next
                ElseIf mMode = 10 OrElse mMode = 11 Then
                    For i = 0 To upC
                        Dim pStr = (If(arrC(i), "")).Trim()
                        Dim dateV As DateTime
                        preParsed(i) = If(DateTime.TryParse(pStr, dateV), dateV, DateTime.MinValue)
                    Next
                Else
                    For i = 0 To upC : preParsed(i) = Nothing : Next
                End If

                ' 5.2 预解析 AND 组
                Dim andGroups()() As String = Nothing
                ' In auto logic the classic modes build OR groups of AND terms. The conditions are
                ' rejoined with commas, the tokens |~|, |*| and |!| become ",", ";" and "-",
                ' commas then split OR groups and semicolons split AND terms. Conditions "a;b,c"
                ' in contains mode match a text holding both a and b, or holding c.
                If lMode = 3 AndAlso mMode <> 3 AndAlso mMode <> 12 AndAlso mMode <> 15 Then
                    Dim unifiedStr As String = String.Join(",", arrC).Replace("|~|", ",").Replace("|*|", ";").Replace("|!|", "-")
                    Dim splitArr = unifiedStr.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                    andGroups = New String(splitArr.Length - 1)() {}
                    For i = 0 To splitArr.Length - 1
                        andGroups(i) = splitArr(i).Trim().Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                    Next
                End If
                ' ═══════════════════════════════════════════════
                ' Expr 模式：特殊逻辑（每个文本独立计算 @@/@#）
                ' ═══════════════════════════════════════════════
                Dim finalRes(upT) As Object
                For textIdx = 0 To upT
                    Dim txt = arrT(textIdx)
                    Dim matched As Boolean = False
                    Dim mPass As Object = Nothing
                    Select Case mMode
                        Case 3
                            ' 正则模式：复用或编译 Regex 对象

                            Dim p = arrC(0)
                            ' Regex mode uses only the first condition as the pattern and shares
                            ' the cached Regex with the regex-engine path. Condition mode returns
                            ' the matched substring.
                            If regx Is Nothing OrElse lastPatt <> p OrElse lastIgnoreCase <> ignoreCase Then _
                            regx = New Regex(p, If(ignoreCase, RegexOptions.IgnoreCase, RegexOptions.None)) : lastPatt = p : lastIgnoreCase = ignoreCase

                            Dim mt = regx.Match(txt)
                            matched = mt.Success
                            mPass = If(mt.Success, mt.Value, Nothing)
                        Case 12
                            ' 表达式模式：将 @@ 替换为当前文本，@# 替换为行号(1-based)
                            Dim exprResolved = arrC(0).Replace("@@", txt).Replace("@#", (textIdx + 1).ToString())
                            ' Condition "len(@@)>3" on the first text "abcde" resolves to
                            ' "len(abcde)>3", which SimpleEval reduces to 5>3 and True. In
                            ' condition mode, the resolved expression is the returned value.
                            matched = SimpleEval(exprResolved)
                            mPass = exprResolved
                        Case 15
                            ' 通配符 Like 模式：@ 取反，content 取正
                            Dim t As String = If(ignoreCase, txt.ToLower(), txt)
                            Dim p = arrC(0)
                            Dim aggr As Boolean = False
                            ' ParseNegationPrefix returns the pattern to use and can set aggr,
                            ' which inverts the Like result. When case is ignored, both sides are
                            ' lower-cased and Like also uses text comparison.
                            Dim pat = DataFrameCOM.DataFrameCOM.ParseNegationPrefix(p, aggr)
                            Dim a As String = If(ignoreCase, pat.ToLower(), pat)
                            matched = Microsoft.VisualBasic.CompilerServices.LikeOperator.LikeString(t, a, If(ignoreCase, CompareMethod.Text, CompareMethod.Binary))
                            If aggr Then matched = Not matched
                            mPass = arrC(0)
                        Case Else
                            If lMode = 3 AndAlso andGroups IsNot Nothing Then
                                mPass = String.Join(",", arrC)
                                ' A group list left empty, because the conditions held only
                                ' separators, counts as a match.
                                If andGroups.Length = 0 Then
                                    matched = True
                                Else
                                    For ag = 0 To andGroups.Length - 1
                                        Dim currentG() As String = andGroups(ag)
                                        Dim groupMeetAll As Boolean = True
                                        For ci = 0 To currentG.Length - 1
                                            Dim c = currentG(ci).Trim()
                                            ' A group fails at its first unmet term, and the first
                                            ' group whose terms all match ends the search.
                                            If Not MatchOneFast(txt, c, mMode, Nothing) Then groupMeetAll = False : Exit For
                                        Next
                                        If groupMeetAll Then matched = True : Exit For
                                    Next
                                End If
                            ElseIf lMode = 3 Then
                                matched = MatchFuzzy(txt, String.Join(",", arrC))
                                mPass = String.Join(",", arrC)
                            ElseIf lMode = 1 Then
                                ' OR logic stops at the first satisfied condition, and condition
                                ' mode returns that condition.
                                For ci = 0 To upC
                                    If MatchOneFast(txt, arrC(ci), mMode, preParsed(ci)) Then
                                        matched = True : mPass = arrC(ci) : Exit For
                                    End If
                                Next
                            Else
                                ' AND logic requires every condition to hold; condition mode then
                                ' returns all conditions joined by semicolons.
                                matched = True
                                For ci = 0 To upC
                                    If Not MatchOneFast(txt, arrC(ci), mMode, preParsed(ci)) Then matched = False : Exit For
                                Next
                                mPass = String.Join(";", arrC)
                            End If

                    End Select

                    If invert Then matched = Not matched
                    ' Boolean mode returns the final decision. Condition mode returns mPass for a
                    ' hit and Nothing otherwise, so a hit produced by invert returns whatever
                    ' mPass held, which is Nothing when no OR condition matched.
                    finalRes(textIdx) = If(rMode = 1, CType(matched, Object), If(matched, mPass, Nothing))
                Next
                Return If(upT = 0, finalRes(0), finalRes)
            End If 'if eMode=2 regex
        End Function
        ''' <summary>
        ''' Shared compiled-regex cache, keyed by the last pattern text and case flag.
        ''' </summary>
        Private Shared regx As Regex
        Private Shared lastPatt As String = ""
        Private Shared lastIgnoreCase As Boolean = False
        ''' <summary>
        ''' Maps a match-mode argument to its numeric code. Nothing or blank gives 2 (contains),
        ''' integer types are cast, numeric text is parsed, and keywords map through the table
        ''' below; any other text gives 1 (exact). A Double such as 2.5 is converted to "2.5", fails
        ''' the integer parse and also ends up as 1.
        ''' </summary>
        Friend Shared Function NormalizeMatchMode(v As Object) As Short
            If v Is Nothing Then Return 2
            ' CType to Int16 is checked, so an Int64 or Integer outside the Short range throws.
            If TypeOf v Is Int16 OrElse TypeOf v Is Integer OrElse TypeOf v Is Int64 Then
                Return CType(v, Int16)
            End If
            Dim s = TryCast(v, String)
            If s Is Nothing Then s = v.ToString()
            s = s.Trim()
            If s = "" Then Return 2
            Dim i As Integer
            If Int32.TryParse(s, i) Then Return CShort(i)
            Dim code = s.ToLowerInvariant()
            Select Case code
                Case "精确", "精确匹配", "exact", "=" : Return 1
                Case "模糊", "模糊匹配", "contains", "包含" : Return 2
                Case "正则", "正则匹配", "regex" : Return 3
                Case "长度>", "len>" : Return 4
                Case "长度<", "len<" : Return 5
                Case "数值>", "num>" : Return 6
                Case "数值<", "num<" : Return 7
                Case "首匹配", "前缀", "开头", "startswith", "sw" : Return 8
                Case "尾匹配", "后缀", "结尾", "endswith", "ew" : Return 9
                Case "日期>", "date>" : Return 10
                Case "日期<", "date<" : Return 11
                Case "表达式", "函数", "expr" : Return 12
                Case "最大", "最大n项", "max" : Return 13
                Case "最小", "最小n项", "min" : Return 14
                Case "like", "通配符" : Return 15
                Case Else : Return 1  ' 未知 → 默认精确匹配
            End Select
        End Function

        ''' <summary>
        ''' Logic mode is 1 for OR, 2 for AND, and 3 (auto) for Nothing, blank or unknown text.
        ''' Numeric text is taken as is, so a value such as 7 reaches MatchTexts, where it follows
        ''' the AND branch.
        ''' </summary>
        Friend Shared Function NormalizeLogicMode(v As Object) As Short
            If v Is Nothing Then Return 3
            If TypeOf v Is Int16 OrElse TypeOf v Is Integer Then Return CType(v, Int16)
            Dim s = TryCast(v, String)
            If s Is Nothing Then s = v.ToString()
            s = s.Trim()
            If s = "" Then Return 3
            Dim i As Integer
            If Int32.TryParse(s, i) Then Return CShort(i)
            Dim code = s.ToLowerInvariant()
            Select Case code
                Case "or", "或", "任一" : Return 1
                Case "and", "与", "全部" : Return 2
                Case "auto", "自动" : Return 3
                Case Else : Return 3
            End Select
        End Function

        ''' <summary>
        ''' Case mode is 1 for case-sensitive and 2 (the default for Nothing, blank or unknown) for
        ''' ignoring case. MatchTexts treats every value other than 2 as case-sensitive.
        ''' </summary>
        Friend Shared Function NormalizeCaseMode(v As Object) As Short
            If v Is Nothing Then Return 2
            If TypeOf v Is Int16 OrElse TypeOf v Is Integer Then Return CType(v, Int16)
            Dim s = TryCast(v, String)
            If s Is Nothing Then s = v.ToString()
            s = s.Trim()
            If s = "" Then Return 2
            Dim i As Integer
            If Int32.TryParse(s, i) Then Return CShort(i)
            Dim code = s.ToLowerInvariant()
            Select Case code
                Case "区分", "sensitive", "区分大小写" : Return 1
                Case "不区分", "insensitive", "不区分大小写" : Return 2
                Case Else : Return 2
            End Select
        End Function
        ''' <summary>
        ''' Return mode is 1 for Boolean results (the default) and 2 for the matching condition or
        ''' value. MatchTexts treats any value other than 1 as condition mode.
        ''' </summary>
        Friend Shared Function NormalizeReturnMode(v As Object) As Short
            If v Is Nothing Then Return 1
            If TypeOf v Is Int16 OrElse TypeOf v Is Integer Then Return CType(v, Int16)
            Dim s = TryCast(v, String)
            If s Is Nothing Then s = v.ToString()
            s = s.Trim()
            If s = "" Then Return 1
            Dim i As Integer
            If Int32.TryParse(s, i) Then Return CShort(i)
            Dim code = s.ToLowerInvariant()
            Select Case code
                Case "布尔", "bool", "boolean" : Return 1
                Case "条件", "condition" : Return 2
                Case Else : Return 1
            End Select
        End Function

        ''' <summary>
        ''' Engine mode is 1 for classic (the default) and 2 for a single compiled regex. MatchTexts
        ''' checks only for 2, so other numbers behave as classic.
        ''' </summary>
        Friend Shared Function NormalizeEngineMode(v As Object) As Short
            If v Is Nothing Then Return 1
            If TypeOf v Is Int16 OrElse TypeOf v Is Integer Then Return CType(v, Int16)
            Dim s = TryCast(v, String)
            If s Is Nothing Then s = v.ToString()
            s = s.Trim()
            If s = "" Then Return 1
            Dim i As Integer
            If Int32.TryParse(s, i) Then Return CShort(i)
            Dim code = s.ToLowerInvariant()
            Select Case code
                Case "传统", "classic", "normal" : Return 1
                Case "正则引擎", "regex" : Return 2
                Case Else : Return 1
            End Select
        End Function
        ''' <summary>
        ''' Flattens the texts or conditions argument into a String array. Nothing gives an empty
        ''' array, a String one element, and a String() is used as is. Other 1-D arrays are
        ''' converted element by element with null becoming empty text, and any other object becomes
        ''' its ToString.
        ''' </summary>
        Private Function GetStringArray(o As Object) As String()
            If o Is Nothing Then Return New String() {}
            If TypeOf o Is String Then Return New String() {CStr(o)}
            If TypeOf o Is String() Then Return CType(o, String())
            If TypeOf o Is Array Then
                Dim a = CType(o, Array), r(a.Length - 1) As String
                ' Indexing from GetLowerBound lines up 1-based source arrays with the zero-based
                ' result.
                For i = 0 To a.Length - 1 : r(i) = If(a.GetValue(a.GetLowerBound(0) + i)?.ToString(), "") : Next
                Return r
            End If
            Return New String() {o.ToString()}
        End Function

        ''' <summary>
        ''' Exact and contains modes escape every condition and join them with |, so {"a.b","c"} in
        ''' mode 1 gives ^(a\.b|c)$. Length modes use only the first condition, which must be an
        ''' integer or Integer.Parse throws out of MatchTexts: n = 3 gives .{4,} for longer than 3
        ''' and ^.{0,2}$ for shorter than 3. Prefix and suffix modes anchor the first escaped
        ''' condition.
        ''' </summary>
        Private Function BuildRegexPattern(args As String(), mode As Short) As String
            Select Case mode
                Case 1 : Return "^(" & String.Join("|", args.Select(Function(a) Regex.Escape(a))) & ")$"
                Case 2 : Return String.Join("|", args.Select(Function(a) Regex.Escape(a)))
                Case 4 : Return ".{" & (Integer.Parse(args(0)) + 1).ToString() & ",}"
                Case 5 : Return "^.{0," & (Integer.Parse(args(0)) - 1).ToString() & "}$"
                Case 8 : Return "^" & Regex.Escape(args(0))
                Case 9 : Return Regex.Escape(args(0)) & "$"
                Case Else : Return args(0)
            End Select
        End Function
        ' True = "满足保留条件"
        ' 调用方若配置了 invert=True 会自行取反
        Private Function MatchOne(txt As String, arg As String, mode As Short) As Boolean
            ' Translates the numeric mode into the operator text passed to
            ' DataFrameCOM.CompareValuesShared, together with the case flag derived from _strCmp.
            ' Expression, ranking and unknown modes return False here.
            Dim modeStr As String

            Select Case mode
                Case 1 : modeStr = "="
                Case 2 : modeStr = "contains"
                Case 3 : modeStr = "regex"
                Case 4 : modeStr = "len>"
                Case 5 : modeStr = "len<"
                Case 6 : modeStr = ">"
                Case 7 : modeStr = "<"
                Case 8 : modeStr = "startswith"
                Case 9 : modeStr = "endswith"
                Case 10 : modeStr = "date>"
                Case 11 : modeStr = "date<"
                Case 15 : modeStr = "like"
                Case Else : Return False
            End Select
            Return DataFrameCOM.DataFrameCOM.CompareValuesShared(txt, modeStr, arg, _strCmp = StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function MatchOneFast(txt As String, arg As String, mode As Short, preParsed As Object) As Boolean
            Return MatchOne(txt, arg, mode)
        End Function
        '────────────── 模糊匹配 ──────────────
        Private Function MatchFuzzy(txt As String, cond As String) As Boolean
            cond = cond.Replace("|~|", ",").Replace("|*|", ";").Replace("|!|", "-")
            Dim orGroup = cond.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
            If orGroup.Length = 0 Then Return True

            For Each og In orGroup
                If MatchAndGroup(txt, og.Trim()) Then Return True
            Next
            Return False
        End Function

        Private Function MatchAndGroup(txt As String, andGroup As String) As Boolean
            Dim andGroups = andGroup.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
            For Each ag In andGroups
                If Not MatchSingle(txt, ag.Trim()) Then
                    Return False  ' AND 逻辑：任一失败则整组失败
                End If
            Next
            Return True
        End Function

        Private Function MatchSingle(txt As String, cond As String) As Boolean
            ' 处理转义模式（以\!开头）与排除模式（以!开头）
            If cond.StartsWith("\!") Then
                cond = cond.Substring(2)
                Return txt.IndexOf(cond, _strCmp) >= 0
            ElseIf cond.StartsWith("!") Then
                cond = cond.Substring(1)
                Dim result As Boolean = txt.IndexOf(cond, _strCmp) >= 0
                Return Not result ' 返回 false 表示排除
            Else
                ' 正常匹配
                Return txt.IndexOf(cond, _strCmp) >= 0
            End If
        End Function

        Private Function RegxMatch(txt As String, pattern As String) As Boolean
            Dim ic = _strCmp = StringComparison.OrdinalIgnoreCase
            If regx Is Nothing OrElse lastPatt <> pattern OrElse lastIgnoreCase <> ic Then
                regx = New Regex(pattern, If(ic, RegexOptions.IgnoreCase, RegexOptions.None))
                lastPatt = pattern : lastIgnoreCase = ic
            End If
            Return regx.IsMatch(txt)
        End Function
        ''' <summary>
        ''' 极速表达式求值器（支持嵌套函数）
        ''' </summary>
        ''' <param name="expr">已替换好 @@ 和 @# 的表达式字符串</param>
        ''' <returns>True/False</returns>
        Private Function SimpleEval(expr As String) As Boolean
            Try
                ' All spaces are removed first, so string operands lose their inner spaces as
                ' well. An empty expression is False.
                expr = expr.Replace(" ", "")
                If expr.Length = 0 Then Return False

                Dim idxParen As Integer = expr.IndexOf("("c)

                ' ===== 快速路径 1：无括号 → 直接比较 (O(1), 零 Regex)
                If idxParen < 0 Then Return SimpleEvalCompare(expr)

                ' ===== 快速路径 2：单层函数(body无括号) → 扫描匹配括号
                Dim idxClose As Integer = expr.IndexOf(")"c)
                ' The fast path uses the first '(' and the first ')'. It applies only when the
                ' function name holds no comparison operator and the argument holds no
                ' parentheses, and whatever follows ')' is compared against the function result.
                ' For "len(abcde)>3" the result is "5" and the rest ">3", so SimpleEvalCompare
                ' evaluates "5>3" to True.
                If idxClose > idxParen Then
                    Dim funcName = expr.Substring(0, idxParen)
                    Dim funcArg = expr.Substring(idxParen + 1, idxClose - idxParen - 1)
                    If funcArg.IndexOfAny(New Char() {"("c, ")"c}) < 0 AndAlso funcName.IndexOfAny(New Char() {">"c, "<"c, "="c}) < 0 Then
                        Dim rest = expr.Substring(idxClose + 1)
                        Dim fr = EvCalcSingleFunc(funcName.ToLowerInvariant(), funcArg)
                        ' A bare call counts as True when it returns "true" or a non-zero number:
                        ' "len(abc)" gives 3 and True.
                        If rest.Length = 0 Then
                            If String.Equals(fr, "true", StringComparison.OrdinalIgnoreCase) Then Return True
                            If String.Equals(fr, "false", StringComparison.OrdinalIgnoreCase) Then Return False
                            Dim nv As Double
                            If Double.TryParse(fr, nv) Then Return nv <> 0
                            Return False
                        Else
                            Return SimpleEvalCompare(fr & rest)
                        End If
                    End If
                End If

                ' ===== 回退：嵌套函数完整引擎
                Dim result = MyEvaluate(expr, "", "")
                ' Nested calls fall back to MyEvaluate without parameters, sharing its caches. Its
                ' text result is read with the same truth rules as the fast path.
                If String.IsNullOrEmpty(result) Then Return False
                If String.Equals(result, "true", StringComparison.OrdinalIgnoreCase) Then Return True
                If String.Equals(result, "false", StringComparison.OrdinalIgnoreCase) Then Return False
                Dim num As Double
                If Double.TryParse(result, num) Then Return num <> 0
                Return False

            Catch
                ' Any exception during evaluation counts as no match.
                Return False
            End Try
        End Function
        Private Function SimpleEvalCompare(expr As String) As Boolean

            Dim operatorStr As String = ""
            Dim operatorIndex As Integer = -1

            ' Finds the first <, > or =. A following = makes a two-character operator, as does >
            ' after <, so "a<>b" yields "<>" with operands "a" and "b".
            For i = 0 To expr.Length - 1
                Select Case expr(i)
                    Case ">"c, "<"c, "="c
                        If i + 1 < expr.Length AndAlso (expr(i + 1) = "="c OrElse expr(i) = "<"c AndAlso expr(i + 1) = ">"c) Then
                            operatorStr = expr.Substring(i, 2)
                        Else
                            operatorStr = expr(i).ToString()
                        End If
                        operatorIndex = i
                        Exit For
                End Select
            Next

            If operatorIndex < 0 Then Return False

            Dim left = expr.Substring(0, operatorIndex)
            Dim right = expr.Substring(operatorIndex + operatorStr.Length)

            ' One pair of surrounding double quotes is removed from each operand, so "x"="X"
            ' compares x with X.
            If left.Length >= 2 AndAlso left.StartsWith(ChrW(34)) AndAlso left.EndsWith(ChrW(34)) Then
                left = left.Substring(1, left.Length - 2)
            End If
            If right.Length >= 2 AndAlso right.StartsWith(ChrW(34)) AndAlso right.EndsWith(ChrW(34)) Then
                right = right.Substring(1, right.Length - 2)
            End If

            Dim leftNum As Double, rightNum As Double
            Dim leftIsNum = Double.TryParse(left, leftNum)
            Dim rightIsNum = Double.TryParse(right, rightNum)

            ' When both sides are numeric they compare as Double, so "10>9" is True even though
            ' text order would put "10" first.
            If leftIsNum AndAlso rightIsNum Then
                Select Case operatorStr
                    Case ">" : Return leftNum > rightNum
                    Case "<" : Return leftNum < rightNum
                    Case "=" : Return leftNum = rightNum
                    Case ">=" : Return leftNum >= rightNum
                    Case "<=" : Return leftNum <= rightNum
                    Case "<>" : Return leftNum <> rightNum
                End Select
            End If

            ' When exactly one side is numeric, only <> can be True; every ordering comparison
            ' such as "10>a" is False.
            If leftIsNum <> rightIsNum Then
                Select Case operatorStr
                    Case "=" : Return False
                    Case "<>" : Return True
                    Case Else : Return False
                End Select
            End If

            ' When neither side is numeric the comparison is ordinal and ignores case, so "b>A" is
            ' True; an operator with no matching case, such as "==", gives False.
            Select Case operatorStr
                Case "=" : Return String.Equals(left, right, StringComparison.OrdinalIgnoreCase)
                Case ">" : Return String.Compare(left, right, StringComparison.OrdinalIgnoreCase) > 0
                Case "<" : Return String.Compare(left, right, StringComparison.OrdinalIgnoreCase) < 0
                Case ">=" : Return String.Compare(left, right, StringComparison.OrdinalIgnoreCase) >= 0
                Case "<=" : Return String.Compare(left, right, StringComparison.OrdinalIgnoreCase) <= 0
                Case "<>" : Return Not String.Equals(left, right, StringComparison.OrdinalIgnoreCase)
                Case Else : Return False
            End Select

        End Function

#Region "字符提取"
        ''' <summary>
        ''' A comma in mode makes the call multi-round. Round i uses the i-th mode, the i-th line of
        ''' marker and the i-th comma item of charCount, reusing the last line or item when there
        ''' are fewer, and each round works on the previous result. Input "key=val;rest" with mode
        ''' "2,1" and marker "=" newline ";" gives "val;rest", then "val".
        ''' </summary>
        Public Function ExtractString(input As String, Optional marker As String = "|^|",
                                      Optional charCount As String = "1",
                                      Optional mode As String = "1",
                                      Optional returnOriginalIfEmpty As Boolean = False) As String _
            Implements IMethodCOM.ExtractString

            ' Empty input comes back unchanged (possibly Nothing) when returnOriginalIfEmpty is
            ' set, and as empty text otherwise.
            If String.IsNullOrEmpty(input) Then Return If(returnOriginalIfEmpty, input, "")

            ' 解析多轮模式
            Dim modeList = mode.Split(","c)
            Dim markerList = ParseMultiLineParam(marker)
            ' Counts are split on commas, so a mode 51 slice range in a multi-round call must use
            ' the colon form such as "2:4"; the comma form would be spread across rounds.
            Dim countList = charCount.Split(","c)
            Dim isMultiRound = modeList.Length > 1

            Dim lastResult = input
            Dim currentInput = input

            If isMultiRound Then
                For i = 0 To modeList.Length - 1
                    Dim currentMarker = If(i < markerList.Length, markerList(i), markerList(markerList.Length - 1))
                    Dim currentMode As Integer = ParseInt(modeList(i), 1)
                    Dim currentCount = If(i < countList.Length, countList(i), countList(countList.Length - 1))

                    lastResult = ProcessSingleExtract(currentInput, currentMarker, currentCount, currentMode,
                                                      input, i, modeList.Length - 1)

                    If returnOriginalIfEmpty AndAlso String.IsNullOrEmpty(lastResult) Then
                        Return currentInput ' 当前轮为空，返回上轮结果
                    End If

                    currentInput = lastResult
                Next
            Else
                ' A single round uses marker and charCount whole, without splitting lines or
                ' commas, so "2,4" reaches SliceText intact. Commas in marker are then handled as
                ' alternatives by ProcessSingleExtract.
                lastResult = ProcessSingleExtract(input, marker, charCount, ParseInt(mode, 1),
                                                  input, 0, 0)
                If returnOriginalIfEmpty AndAlso String.IsNullOrEmpty(lastResult) Then
                    Return input
                End If
            End If
            Return lastResult
        End Function

        ''' <summary>
        ''' Applies the same single- or multi-round extraction to every element of a ListCOM and
        ''' returns a new ListCOM of the same length. Nothing elements count as empty text, and an
        ''' empty or null input gives an empty new list.
        ''' </summary>
        Public Function ExtractList(input As VelreDex.ListCOM.ListCOM, Optional marker As String = "|^|",
                                    Optional charCount As String = "1",
                                    Optional mode As String = "1",
                                    Optional returnOriginalIfEmpty As Boolean = False) As VelreDex.ListCOM.ListCOM _
            Implements IMethodCOM.ExtractList

            If input Is Nothing OrElse input.Count = 0 Then Return New VelreDex.ListCOM.ListCOM()

            ' 解析多轮模式
            Dim modeList = mode.Split(","c)
            Dim markerList = ParseMultiLineParam(marker)
            Dim countList = charCount.Split(","c)
            Dim isMultiRound = modeList.Length > 1

            Dim result As New VelreDex.ListCOM.ListCOM()

            For idx = 0 To input.Count - 1
                Dim lastResult As String = If(input(idx) Is Nothing, "", input(idx).ToString())
                Dim currentInput As String = lastResult

                If isMultiRound Then
                    For i = 0 To modeList.Length - 1
                        Dim currentMarker = If(i < markerList.Length, markerList(i), markerList(markerList.Length - 1))
                        Dim currentMode As Integer = ParseInt(modeList(i), 1)
                        Dim currentCount = If(i < countList.Length, countList(i), countList(countList.Length - 1))

                        Dim tempResult = lastResult
                        lastResult = ProcessSingleExtract(currentInput, currentMarker, currentCount, currentMode,
                                                          If(input(idx) Is Nothing, "", input(idx).ToString()), i, modeList.Length - 1)

                        ' Unlike ExtractString, an empty round keeps this element's previous
                        ' result and moves on to the next element instead of returning.
                        If returnOriginalIfEmpty AndAlso String.IsNullOrEmpty(lastResult) Then
                            lastResult = tempResult
                            Exit For
                        End If

                        currentInput = lastResult
                    Next
                Else
                    lastResult = ProcessSingleExtract(If(input(idx) Is Nothing, "", input(idx).ToString()),
                                                      marker, charCount, ParseInt(mode, 1),
                                                      If(input(idx) Is Nothing, "", input(idx).ToString()), 0, 0)
                    If returnOriginalIfEmpty AndAlso String.IsNullOrEmpty(lastResult) Then
                        lastResult = If(input(idx) Is Nothing, "", input(idx).ToString())
                    End If
                End If

                result.Add(lastResult)
            Next

            Return result
        End Function

        ''' <summary>
        ''' 核心单轮提取逻辑
        ''' </summary>
        Private Function ProcessSingleExtract(text As String, marker As String, charCount As String,
                                              mode As Integer, originalText As String,
                                              roundIndex As Integer, lastRound As Integer) As String
            Dim result = text
            Dim actualMarkerLength = marker.Length

            ' With comma-separated alternatives, the cut uses the length of the first alternative,
            ' in list order, that occurs in text. FindMarkerPosition chooses by the same order, so
            ' position and length refer to the same alternative. Marker "ab,c" on "c-ab" uses "ab"
            ' at position 3 even though "c" appears earlier.
            If marker.Contains(",") AndAlso marker.Replace(",", "") <> "" Then
                ' 逗号分隔的多条件：找到第一个匹配的实际标记
                Dim conditions = ParseMultiCondition(marker)
                For Each condition In conditions
                    If String.IsNullOrEmpty(condition) Then Continue For
                    Dim pos = text.IndexOf(condition, StringComparison.Ordinal)
                    If pos >= 0 Then
                        actualMarkerLength = condition.Length
                        Exit For
                    End If
                Next
            End If

            ' 根据模式处理（使用实际的 markerLength）
            Select Case mode
                ' Positions are 1-based, and 0 means not found, which leaves text unchanged. For
                ' text "ab|^|cd" and marker "|^|", pos is 3, so mode 1 gives "ab", mode 11
                ' "ab|^|", mode 2 "cd" and mode 21 "|^|cd".
                Case 1
                    ' 1: 从标记前切断（不含标记）
                    Dim pos = FindMarkerPosition(text, marker, False)
                    If pos > 0 Then result = text.Substring(0, pos - 1)
                Case 11
                    ' 11: 从标记前切断（含标记）
                    Dim pos = FindMarkerPosition(text, marker, False)
                    If pos > 0 Then result = text.Substring(0, pos + actualMarkerLength - 1)
                ' Modes 12, 13, 22 and 23 mirror modes 1, 11, 2 and 21 but use the last
                ' occurrence: "a-b-c" with "-" gives "a-b" in mode 12 and "c" in mode 22.
                Case 12
                    ' 12: 从后标记前切断
                    Dim pos = FindMarkerPosition(text, marker, True)
                    If pos > 0 Then result = text.Substring(0, pos - 1)
                Case 13
                    ' 13: 从后标记前切断（含标记）
                    Dim pos = FindMarkerPosition(text, marker, True)
                    If pos > 0 Then result = text.Substring(0, pos + actualMarkerLength - 1)

                Case 2
                    ' 2: 从标记后开始（不含标记）
                    Dim pos = FindMarkerPosition(text, marker, False)
                    If pos > 0 Then result = text.Substring(pos + actualMarkerLength - 1)
                Case 21
                    ' 21: 从标记后开始（含标记）
                    Dim pos = FindMarkerPosition(text, marker, False)
                    If pos > 0 Then result = text.Substring(pos - 1)
                Case 22
                    ' 22: 从后标记后开始
                    Dim pos = FindMarkerPosition(text, marker, True)
                    If pos > 0 Then result = text.Substring(pos + actualMarkerLength - 1)
                Case 23
                    ' 23: 从后标记后开始（含标记）
                    Dim pos = FindMarkerPosition(text, marker, True)
                    If pos > 0 Then result = text.Substring(pos - 1)

                ' Modes 3 and 4 strip one marker from each end and then cut at the next marker:
                ' "|a|b|" with "|" gives "a" in mode 3 and "b" in mode 4. Without an inner marker
                ' the trimmed text is returned.
                Case 3
                    ' 3: 去掉头尾标记后从标记处截断
                    result = TrimMarkers(text, marker)
                    Dim h = result.IndexOf(marker, StringComparison.Ordinal)
                    If h >= 0 Then result = result.Substring(0, h)
                Case 4
                    ' 4: 去掉头尾标记后从标记后开始
                    result = TrimMarkers(text, marker)
                    Dim h = result.IndexOf(marker, StringComparison.Ordinal)
                    If h >= 0 Then result = result.Substring(h + actualMarkerLength)

                Case 5
                    ' 5: 提取前N个字符
                    Dim n As Integer = ParseInt(charCount, 1)
                    result = If(text.Length >= n, text.Substring(0, n), text)
                Case 51
                    ' 51: 切片提取
                    result = SliceText(text, charCount)
                Case 6
                    ' 6: 提取后N个字符
                    Dim n As Integer = ParseInt(charCount, 1)
                    result = If(text.Length >= n, text.Substring(text.Length - n), text)
                Case 7
                    ' 7: 去掉前N后N字符
                    Dim n As Integer = ParseInt(charCount, 1)
                    ' Mode 7 removes n characters from each end and returns empty text when
                    ' nothing would remain: "abcdef" with n 2 gives "cd", and with n 3 gives empty
                    ' text.
                    If text.Length > n * 2 Then result = text.Substring(n, text.Length - n * 2) Else result = ""

                ' The regex modes take marker as the pattern; RegexExtract wraps it differently
                ' for 81 to 84.
                Case 8, 80, 81, 82, 83, 84
                    ' 正则提取
                    result = RegexExtract(text, marker, mode)

                ' In the last round with an empty marker, modes 90 and 91 join the current text
                ' with the untouched original input instead of with the marker. Input "abc" with
                ' mode "5,90" and an empty marker gives "a", then "aabc".
                Case 90
                    ' 拼接模式：标记前置
                    If roundIndex = lastRound AndAlso String.IsNullOrEmpty(marker) Then
                        result = text & originalText
                    Else
                        result = marker & text
                    End If
                Case 91
                    ' 拼接模式：标记后置
                    If roundIndex = lastRound AndAlso String.IsNullOrEmpty(marker) Then
                        result = originalText & text
                    Else
                        result = text & marker
                    End If
                Case 92
                    ' 92: 仅返回标记
                    result = marker
                Case Else
                    result = text
            End Select

            Return result
        End Function

        ''' <summary>
        ''' 查找标记位置
        ''' </summary>
        Private Function FindMarkerPosition(text As String, marker As String, fromEnd As Boolean) As Integer
            ' Returns the 1-based position of the first alternative, in list order, that occurs in
            ' text, searching forward or from the end. An empty marker or no occurrence gives 0.
            ' The comparison is ordinal, so case matters.
            If String.IsNullOrEmpty(marker) Then Return 0

            ' 解析多条件：逗号分隔，支持转义逗号 \,
            Dim conditions = ParseMultiCondition(marker)

            ' 逐一尝试条件，返回第一个匹配的位置
            For Each condition In conditions
                If String.IsNullOrEmpty(condition) Then Continue For

                Dim pos As Integer
                If fromEnd Then
                    pos = text.LastIndexOf(condition, StringComparison.Ordinal)
                Else
                    pos = text.IndexOf(condition, StringComparison.Ordinal)
                End If

                If pos >= 0 Then Return pos + 1
            Next

            Return 0 ' 所有条件都未匹配
        End Function

        ''' <summary>
        ''' 解析多条件（逗号分隔）
        ''' </summary>
        Private Function ParseMultiCondition(marker As String) As List(Of String)
            Dim result As New List(Of String)
            ' 支持 \, 转义逗号
            Dim tempStr = marker.Replace("\,", vbNullChar)
            ' \, is swapped for a NUL placeholder before splitting and restored afterwards, so
            ' "a\,b,c" gives {"a,b","c"}. A marker with no real comma, or made only of commas,
            ' yields a single element.
            If tempStr.Contains(",") AndAlso tempStr.Replace(",", "") <> "" Then
                Dim parts = tempStr.Split(","c)
                For Each p In parts
                    result.Add(p.Replace(vbNullChar, ","))
                Next
            Else
                result.Add(tempStr.Replace(vbNullChar, ","))
            End If
            Return result
        End Function

        ''' <summary>
        ''' 解析多行参数
        ''' </summary>
        Private Function ParseMultiLineParam(param As String) As String()
            ' Returns {""} for empty input, so callers can always take the last element. CRLF and
            ' lone CR are normalized to LF before splitting, so each line becomes one round's
            ' marker.
            If String.IsNullOrEmpty(param) Then Return New String() {""}

            Dim normalized = param.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            Return normalized.Split(ControlChars.Lf)
        End Function

        ''' <summary>
        ''' 切片文本
        ''' </summary>
        Private Function SliceText(text As String, range As String) As String
            If String.IsNullOrEmpty(text) Then Return ""

            ' Comma ranges are 1-based and inclusive, colon ranges exclude the end, and a lone
            ' number picks one character. For "abcdef", "2,4" gives "bcd", "2:4" gives "bc" and
            ' "3" gives "c", while an empty end such as "2," runs to the end. Starts below 1 are
            ' raised to 1, ends past the text are clamped, and a single index out of range gives
            ' empty text.
            If range.Contains(",") OrElse range.Contains(":") Then
                Dim startIdx As Integer = 1, endIdx As Integer = text.Length
                If range.Contains(",") Then
                    Dim parts = range.Split(","c)
                    If parts.Length >= 2 Then
                        startIdx = ParseInt(parts(0), 1)
                        endIdx = ParseInt(parts(1), text.Length)
                    End If
                ElseIf range.Contains(":") Then
                    Dim parts = range.Split(":"c)
                    If parts.Length >= 2 Then
                        startIdx = ParseInt(parts(0), 1)
                        endIdx = ParseInt(parts(1), text.Length) - 1
                    End If
                End If
                If startIdx < 1 Then startIdx = 1
                If endIdx > text.Length Then endIdx = text.Length
                If endIdx < startIdx Then endIdx = startIdx
                Return text.Substring(startIdx - 1, endIdx - startIdx + 1)
            Else
                Dim singleIdx As Integer
                If Int32.TryParse(range, singleIdx) Then
                    If singleIdx >= 1 AndAlso singleIdx <= text.Length Then
                        Return text.Substring(singleIdx - 1, 1)
                    End If
                End If
                Return ""
            End If
        End Function

        ''' <summary>
        ''' 正则提取
        ''' </summary>
        Private Function RegexExtract(text As String, pattern As String, mode As Integer) As String
            Try
                Select Case mode
                    ' Modes 81 to 84 wrap the pattern so that group 1 captures the text before it,
                    ' up to and including it, after it, or from it onward. With "id=42;x" and ";"
                    ' they give "id=42", "id=42;", "x" and ";x". Mode 8 joins every match with
                    ' commas, and mode 80 returns the first match. Singleline lets . cross line
                    ' breaks, and an invalid pattern returns empty text.
                    Case 81 : pattern = "(.+?)" & pattern
                    Case 82 : pattern = "(.+?" & pattern & ")"
                    Case 83 : pattern = pattern & "(.+)"
                    Case 84 : pattern = "(" & pattern & ".+)"
                End Select

                If mode = 8 Then
                    Dim matches = Regex.Matches(text, pattern, RegexOptions.Singleline)
                    Dim sb As New Text.StringBuilder()
                    For Each mt As Match In matches
                        If sb.Length > 0 Then sb.Append(",")
                        sb.Append(mt.Value)
                    Next
                    Return sb.ToString()
                ElseIf mode = 80 Then
                    Dim mt As Match = Regex.Match(text, pattern, RegexOptions.Singleline)
                    Return If(mt.Success, mt.Value, "")
                Else
                    Dim mt As Match = Regex.Match(text, pattern, RegexOptions.Singleline)
                    Return If(mt.Success AndAlso mt.Groups.Count > 1, mt.Groups(1).Value, "")
                End If
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' 去掉头尾标记
        ''' </summary>
        Private Function TrimMarkers(text As String, marker As String) As String
            Dim result = text
            If String.IsNullOrEmpty(marker) Then Return result
            ' Removes at most one marker from each end using ordinal comparison; an empty marker
            ' leaves the text unchanged.
            If result.StartsWith(marker, StringComparison.Ordinal) Then
                result = result.Substring(marker.Length)
            End If
            If result.EndsWith(marker, StringComparison.Ordinal) Then
                result = result.Substring(0, result.Length - marker.Length)
            End If
            Return result
        End Function

        Private Function ParseInt(value As String, defaultVal As Integer) As Integer
            Dim result As Integer
            ' Falls back to defaultVal for anything Int32.TryParse rejects, including Nothing and
            ' decimals.
            Return If(Int32.TryParse(value, result), result, defaultVal)
        End Function
#End Region

#Region "match"
        ''' <summary>
        ''' A scalar data gives one Boolean; a 1-D or 2-D array gives a zero-based Boolean array of
        ''' the same dimensions. A scalar pattern applies to every element, and an array pattern
        ''' must have the same element count and pairs with data in row-major order, otherwise every
        ''' result is False. Any exception, such as one from a rank above 2, returns a single False.
        ''' </summary>
        Public Function Match(data As Object, pattern As Object, mode As Integer) As Object _
    Implements IMethodCOM.Match

            Try
                If data Is Nothing Then Return False
                If pattern Is Nothing Then Return False

                Dim isDataArray As Boolean = TypeOf data Is Array
                Dim isPatternArray As Boolean = TypeOf pattern Is Array

                If Not isDataArray Then
                    Dim dataStr As String = CStr(data)
                    If Not isPatternArray Then Return PerformMatch(dataStr, CStr(pattern), mode)
                    ' A scalar data value with an array pattern has no pairing rule, so the result
                    ' is False.
                    Return False
                End If

                Dim dataArr As Array = CType(data, Array)
                Dim totalCount As Integer = dataArr.Length
                Dim dataFlatList As New List(Of String)(), dataCoordinates As New List(Of Tuple(Of Integer, Integer))()

                For i As Integer = dataArr.GetLowerBound(0) To dataArr.GetUpperBound(0)
                    If dataArr.Rank = 1 Then
                        ' Elements are flattened row by row starting at each lower bound, so
                        ' 1-based source arrays give zero-based results.
                        dataFlatList.Add(CStr(dataArr.GetValue(i))) : dataCoordinates.Add(Tuple.Create(i - dataArr.GetLowerBound(0), 0))
                    Else
                        For j As Integer = dataArr.GetLowerBound(1) To dataArr.GetUpperBound(1)
                            dataFlatList.Add(CStr(dataArr.GetValue(i, j)))
                            dataCoordinates.Add(Tuple.Create(i - dataArr.GetLowerBound(0), j - dataArr.GetLowerBound(1)))
                        Next
                    End If
                Next

                If Not isPatternArray Then
                    Dim singlePattern As String = CStr(pattern)
                    Dim flatResults As New List(Of Boolean)()
                    For Each item As String In dataFlatList : flatResults.Add(PerformMatch(item, singlePattern, mode)) : Next
                    Return ReconstructArray(flatResults.ToArray(), dataArr.Rank, dataArr.GetLength(0), If(dataArr.Rank > 1, dataArr.GetLength(1), 1))
                End If

                Dim patternArr As Array = CType(pattern, Array)
                If patternArr.Length <> totalCount Then
                    Dim flat(totalCount - 1) As Boolean
                    Return ReconstructArray(flat, dataArr.Rank, dataArr.GetLength(0), If(dataArr.Rank > 1, dataArr.GetLength(1), 1))
                End If

                Dim patternFlatList As New List(Of String)()
                For i As Integer = patternArr.GetLowerBound(0) To patternArr.GetUpperBound(0)
                    If patternArr.Rank = 1 Then
                        patternFlatList.Add(CStr(patternArr.GetValue(i)))
                    Else
                        For j As Integer = patternArr.GetLowerBound(1) To patternArr.GetUpperBound(1) : patternFlatList.Add(CStr(patternArr.GetValue(i, j))) : Next
                    End If
                Next

                Dim finalList As New List(Of Boolean)()
                For idx As Integer = 0 To dataFlatList.Count - 1 : finalList.Add(PerformMatch(dataFlatList(idx), patternFlatList(idx), mode)) : Next
                Return ReconstructArray(finalList.ToArray(), dataArr.Rank, dataArr.GetLength(0), If(dataArr.Rank > 1, dataArr.GetLength(1), 1))

            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Function PerformMatch(input As String, pattern As String, mode As Integer) As Boolean
            Dim result As Boolean
            ' Empty input or pattern never matches. Mode 1 uses VB string equality, which ignores
            ' case under Option Compare Text, and mode 2 is a contains test that ignores case.
            ' Mode 3 is an upper-cased Like, and mode 4 a case-insensitive regex that falls back
            ' to contains on an invalid pattern; other modes give False.
            If String.IsNullOrEmpty(input) OrElse String.IsNullOrEmpty(pattern) Then Return False
            Select Case mode
                Case 1 : result = (input = pattern)
                Case 2 : result = (input.IndexOf(pattern, StringComparison.OrdinalIgnoreCase) >= 0)
                Case 3 : result = (input.ToUpperInvariant() Like pattern.ToUpperInvariant())
                Case 4
                    Try
                        result = Regex.IsMatch(input, pattern, RegexOptions.IgnoreCase)
                    Catch
                        result = (input.IndexOf(pattern, StringComparison.OrdinalIgnoreCase) >= 0)
                    End Try
                Case Else : result = False
            End Select
            Return result
        End Function

        Private Function ReconstructArray(flatResults() As Boolean, rank As Integer, len0 As Integer, len1 As Integer) As Array
            ' Refills the flat results row by row: for a 2×3 source, element (i, j) comes from
            ' flat index i*3 + j.
            If rank = 1 Then Dim res(len0 - 1) As Boolean : Array.Copy(flatResults, res, len0) : Return res
            Dim res2D(len0 - 1, len1 - 1) As Boolean, idx As Integer = 0
            For i = 0 To len0 - 1 : For j = 0 To len1 - 1 : res2D(i, j) = flatResults(idx) : idx += 1 : Next : Next
            Return res2D
        End Function
        ''' <summary>
        ''' A Shared DataTable with no rows or columns, used only for its Compute method in
        ''' EvArithmetic.
        ''' </summary>
        Private Shared _dtCompute As New System.Data.DataTable()
#End Region

        ''' <summary>
        ''' 优化版 MyEvaluate（函数解析在引号外进行，引号内内容安全保护）
        ''' </summary>
        Public Function MyEvaluate(expression As String, Optional param1 As String = "", Optional param2 As String = "") As String Implements IMethodCOM.MyEvaluate
            ' Reduces an expression to text by resolving, at most five times, the innermost
            ' function call, plain arithmetic or a top-level comparison. "len(abc)+1>3" becomes
            ' "3+1>3" in round one and "true" in round two through DataTable.Compute, and round
            ' three finds nothing left to change. An empty expression gives empty text.
            If String.IsNullOrEmpty(expression) Then Return ""

            ' {0} is first rewritten to @@, so both placeholder styles receive param1, and {1} and
            ' @# likewise receive param2. An empty parameter leaves its placeholders in place.
            If param1 <> "" Then expression = expression.Replace("{0}", "@@").Replace("@@", param1)
            If param2 <> "" Then expression = expression.Replace("{1}", "@#").Replace("@#", param2)

            Dim originalExpr = expression.Replace(" ", "").ToLowerInvariant()

            Dim cached As String = Nothing
            ' The key is the space-stripped, lowercased text after parameter substitution. The
            ' cache is Shared by every instance in the process, and entries are never removed.
            ' Expressions calling now or today are not cached.
            Dim cacheable As Boolean = originalExpr.IndexOf("now(", StringComparison.Ordinal) < 0 AndAlso originalExpr.IndexOf("today(", StringComparison.Ordinal) < 0
            If cacheable AndAlso _evCacheExpr.TryGetValue(originalExpr, cached) Then Return cached

            ' The working text is lower-cased with spaces removed, so text literals reach
            ' functions in lower case and function names and comparisons ignore case.
            Dim expr = expression.Replace(" ", "").ToLowerInvariant()
            Dim hasEscape = (expr.IndexOf("\"c) >= 0)
            ' Backslash escapes are swapped for placeholder tokens, so characters such as , ( ) =
            ' < > are not read as syntax; EvPostProcess restores them.
            If hasEscape Then expr = EvPreProcess(expr)

            ' 循环处理条件、函数、运算
            For round = 1 To 5
                Dim changed As Boolean = False

                ' 1. 先尝试解析顶层函数（整个表达式就是一个函数）
                Dim funcResult = EvParseFunction(expr)
                If funcResult <> "" Then
                    expr = funcResult
                    changed = True
                Else
                    ' 2. 尝试算术运算（快速路径，必须先于条件解析）
                    ' 性能优化：如果表达式中没有括号，说明不可能是函数，
                    ' 直接跳过耗时的 Regex 匹配和条件解析，大幅提升算术运算性能
                    If expr.IndexOf("("c) < 0 Then
                        ' With no parentheses no function can remain, so arithmetic is tried
                        ' before the regex-based condition parser. DataTable.Compute also handles
                        ' a comparison mixed with arithmetic, such as 3+1>3.
                        Dim arithResult = EvArithmetic(expr)
                        If arithResult <> "" AndAlso arithResult <> expr Then
                            expr = arithResult
                            changed = True
                            Continue For
                        End If
                    End If
                    ' 3. 尝试解析顶层条件
                    Dim condResult = EvParseCondition(expr)
                    If condResult <> "" Then
                        expr = condResult
                        changed = True
                    ElseIf Not changed Then
                        ' Stops early once a round changes nothing. After five rounds, whatever
                        ' remains is returned as reduced so far.
                        Exit For
                    End If
                End If
            Next

            ' Placeholders still present are turned back into their literal characters before the
            ' result is cached and returned.
            If expr.IndexOf("|~") >= 0 Then expr = EvPostProcess(expr)

            If cacheable Then _evCacheExpr(originalExpr) = expr
            Return expr
        End Function

        ''' <summary>
        ''' 解析顶层条件（匹配算术比较运算符）
        ''' </summary>
        Private Function EvParseCondition(expr As String) As String
            ' 先匹配函数结果和右侧（最常见的形式）
            Dim m0 = _evFuncCompareRegex.Match(expr)
            ' Matches only when the whole expression is one call without nested parentheses,
            ' followed by an operator and a right side: "abs(-5)>=5" becomes "true". Results are
            ' cached by the matched text, except for calls to now or today.
            If m0.Success Then
                Dim cacheKey = m0.Value
                Dim cached As String = Nothing
                If _evCacheCond.TryGetValue(cacheKey, cached) Then
                    Return expr.Replace(cacheKey, cached)
                End If
                Dim funcName = m0.Groups(1).Value
                Dim funcArg = m0.Groups(2).Value
                Dim operatorStr = m0.Groups(3).Value
                Dim right = m0.Groups(4).Value
                Dim leftResult = EvCalcSingleFunc(funcName, funcArg)
                Dim condResult = EvCompare(leftResult, operatorStr, right)
                If funcName <> "now" AndAlso funcName <> "today" Then _evCacheCond(cacheKey) = condResult
                Return expr.Replace(cacheKey, condResult)
            End If

            Dim m1 = _evSimpleCompareRegex.Match(expr)
            ' Otherwise a plain left-operator-right form with no spaces or further operators is
            ' compared, so "b<>c" gives "true". Both regexes are anchored, so the Replace returns
            ' just the result.
            If m1.Success Then
                Dim cacheKey = m1.Value
                Dim cached As String = Nothing
                If _evCacheCond.TryGetValue(cacheKey, cached) Then
                    Return expr.Replace(cacheKey, cached)
                End If
                Dim left = m1.Groups(1).Value
                Dim operatorStr = m1.Groups(2).Value
                Dim right = m1.Groups(3).Value
                Dim condResult = EvCompare(left, operatorStr, right)
                _evCacheCond(cacheKey) = condResult
                Return expr.Replace(cacheKey, condResult)
            End If

            Return ""
        End Function

        ' ==================== 函数解析 ====================

        ''' <summary>
        ''' 解析函数调用
        ''' </summary>
        Private Function EvParseFunction(expr As String) As String
            ' The unanchored call regex finds the leftmost call whose argument holds no
            ' parentheses, which is the innermost one: in "upper(left(abc,2))" it matches
            ' "left(abc,2)" first. Every occurrence of that call text is replaced by its result,
            ' and results are cached except for now and today.
            Dim m = _evFuncCallRegex.Match(expr)
            If m.Success Then
                Dim cacheKey = m.Value
                Dim cached As String = Nothing
                If _evCacheFunc.TryGetValue(cacheKey, cached) Then
                    Return expr.Replace(cacheKey, cached)
                End If
                Dim funcName = m.Groups(1).Value
                Dim funcArg = m.Groups(2).Value
                Dim funcResult = EvCalcSingleFunc(funcName, funcArg)
                If funcName <> "now" AndAlso funcName <> "today" Then _evCacheFunc(cacheKey) = funcResult
                Return expr.Replace(cacheKey, funcResult)
            End If

            Return ""
        End Function

        ''' <summary>
        ''' 计算单个函数
        ''' </summary>
        Private Function EvCalcSingleFunc(funcName As String, funcArg As String) As String
            ' Placeholders are restored to their literal characters before any function sees its
            ' argument.
            Dim funcArgCalculated As String = EvPostProcess(funcArg)
            Dim args() As String

            Select Case funcName
                ' Single-argument functions treat the whole argument as one string. Numeric
                ' helpers return fallback text such as "0" for non-numeric input.
                Case "abs" : Return EvAbs(funcArgCalculated)
                Case "int" : Return EvInt(funcArgCalculated)
                Case "len" : Return funcArgCalculated.Length.ToString()
                Case "isnumber" : Return If(EvIsNumber(funcArgCalculated), "true", "false")
                Case "lower" : Return funcArgCalculated.ToLower()
                Case "upper" : Return funcArgCalculated.ToUpper()
                Case "trim" : Return funcArgCalculated.Trim()
                Case "ltrim" : Return funcArgCalculated.TrimStart()
                Case "rtrim" : Return funcArgCalculated.TrimEnd()
                Case "not"
                    ' Returns "false" only for "true" or "1"; anything else, including "false" and
                    ' "0", gives "true".
                    Return If(funcArgCalculated.ToLower() = "true" OrElse funcArgCalculated = "1", "false", "true")
                ' now and today read the clock, which is why their results are kept out of every
                ' cache.
                Case "now" : Return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss")
                Case "today" : Return DateTime.Today.ToString("yyyy-MM-dd")
                Case "iseven" : Return If(EvIsEven(funcArgCalculated), "true", "false")
                Case "isodd" : Return If(EvIsOdd(funcArgCalculated), "true", "false")
                Case "even" : Return EvEven(funcArgCalculated)
                Case "odd" : Return EvOdd(funcArgCalculated)
                Case "val" : Return EvVal(funcArgCalculated)
                Case "strreverse" : Return StrReverse(funcArgCalculated)
                Case "year" : Return EvDatePart(funcArgCalculated, "yyyy")
                Case "month" : Return EvDatePart(funcArgCalculated, "M")
                Case "day" : Return EvDatePart(funcArgCalculated, "d")
                Case "hour" : Return EvDatePart(funcArgCalculated, "H")
                Case "minute" : Return EvDatePart(funcArgCalculated, "m")
                Case "second" : Return EvDatePart(funcArgCalculated, "s")
                Case Else
                    ' Multi-argument functions split on commas outside quotes. For and, or and if,
                    ' each unquoted argument is first evaluated as a comparison, so
                    ' "if(5>3,yes,no)" becomes if(true,yes,no) and returns "yes".
                    args = EvSplitArgs(funcArgCalculated)
                    If funcName = "and" OrElse funcName = "or" OrElse funcName = "if" Then
                        For ai = 0 To args.Length - 1
                            Dim arg = args(ai).Trim()
                            If Not arg.StartsWith("""") Then
                                Dim subCond = EvParseCondition(arg)
                                If subCond <> "" Then args(ai) = subCond
                            End If
                        Next
                    End If
                    For ai = 0 To args.Length - 1
                        Dim arg = args(ai).Trim()
                        ' 仅去掉一层外引号，保留内部的一对引号，如 "" "不及格"" 的第一层引号
                        If arg.Length >= 2 AndAlso arg.StartsWith(ChrW(34)) AndAlso arg.EndsWith(ChrW(34)) Then
                            args(ai) = arg.Substring(1, arg.Length - 2)
                        Else
                            args(ai) = arg
                        End If
                    Next
                    Select Case funcName
                        Case "left" : Return EvLeft(args)
                        Case "right" : Return EvRight(args)
                        Case "mid" : Return EvMid(args)
                        Case "find" : Return EvFind(args)
                        Case "search" : Return EvSearch(args)
                        Case "instr" : Return EvInStr(args)
                        Case "instrrev" : Return EvInStrRev(args)
                        Case "replace" : Return EvReplace(args)
                        Case "if" : Return EvIf(args)
                        Case "and" : Return EvAnd(args)
                        Case "or" : Return EvOr(args)
                        Case "like" : Return EvLike(args)
                        Case "sum" : Return EvSum(args)
                        Case "minus" : Return EvMinus(args)
                        Case "product" : Return EvProduct(args)
                        Case "division" : Return EvDivision(args)
                        Case "mod" : Return EvMod(args)
                        Case "concat", "join" : Return EvConcat(args)
                        Case "text" : Return EvText(args)
                        Case "rept" : Return EvRept(args)
                        Case "round" : Return EvRound(args)
                        Case "roundup" : Return EvRoundUp(args)
                        Case "rounddown" : Return EvRoundDown(args)
                        Case "date" : Return EvDate(args)
                        Case "array" : Return String.Join(",", args)
                        ' An unknown name returns error-marker text instead of throwing, and that
                        ' text flows through the remaining rounds.
                        Case Else : Return "[ERR:未知函数" & funcName & "]"
                    End Select
            End Select
        End Function

        ''' <summary>
        ''' Matches a whole expression of the form name(args) op right, where args contains no
        ''' parentheses. Two-character operators are listed first, so &gt;= is not read as &gt;.
        ''' </summary>
        Private Shared _evFuncCompareRegex As New Regex("^(\w+)\(([^()]*)\)\s*(>=|<=|<>|>|<|=)(.+)$",
            RegexOptions.Compiled)
        ''' <summary>
        ''' Matches left op right with no whitespace or further operator characters in either
        ''' operand.
        ''' </summary>
        Private Shared _evSimpleCompareRegex As New Regex("^([^\s=<>]+)\s*(>=|<=|<>|>|<|=)\s*([^\s=<>]+)$",
            RegexOptions.Compiled)
        Private Shared _evFuncCallRegex As New Regex("(\w+)\(([^()]*)\)",
            RegexOptions.Compiled)
        Private Shared _evCacheExpr As New Dictionary(Of String, String)(1024, StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' The comparison and function-call caches are keyed by the matched text, compare keys
        ''' ignoring case, and are shared by all instances; no member of the class removes entries.
        ''' </summary>
        Private Shared _evCacheCond As New Dictionary(Of String, String)(1024, StringComparer.OrdinalIgnoreCase)
        Private Shared _evCacheFunc As New Dictionary(Of String, String)(1024, StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' 执行比较运算
        ''' </summary>
        Private Function EvCompare(left As String, op As String, right As String) As String
            ' Operands are unescaped and stripped of one pair of quotes. Two numbers compare
            ' numerically, and anything else compares as ordinal text ignoring case, so "10" > "9"
            ' is true numerically while "b" > "a" is true as text.
            Dim leftP As String = EvPostProcess(left)
            Dim rightP As String = EvPostProcess(right)
            If leftP.Length >= 2 AndAlso leftP.StartsWith(ChrW(34)) AndAlso leftP.EndsWith(ChrW(34)) Then leftP = leftP.Substring(1, leftP.Length - 2)
            If rightP.Length >= 2 AndAlso rightP.StartsWith(ChrW(34)) AndAlso rightP.EndsWith(ChrW(34)) Then rightP = rightP.Substring(1, rightP.Length - 2)

            Dim ln, rn As Double
            If Double.TryParse(leftP, ln) AndAlso Double.TryParse(rightP, rn) Then
                Select Case op
                    Case "=" : Return If(ln = rn, "true", "false")
                    Case ">" : Return If(ln > rn, "true", "false")
                    Case "<" : Return If(ln < rn, "true", "false")
                    Case ">=" : Return If(ln >= rn, "true", "false")
                    Case "<=" : Return If(ln <= rn, "true", "false")
                    Case "<>" : Return If(ln <> rn, "true", "false")
                End Select
            End If

            Select Case op
                Case "=" : Return If(String.Equals(leftP, rightP, StringComparison.OrdinalIgnoreCase), "true", "false")
                Case ">" : Return If(String.Compare(leftP, rightP, StringComparison.OrdinalIgnoreCase) > 0, "true", "false")
                Case "<" : Return If(String.Compare(leftP, rightP, StringComparison.OrdinalIgnoreCase) < 0, "true", "false")
                Case ">=" : Return If(String.Compare(leftP, rightP, StringComparison.OrdinalIgnoreCase) >= 0, "true", "false")
                Case "<=" : Return If(String.Compare(leftP, rightP, StringComparison.OrdinalIgnoreCase) <= 0, "true", "false")
                Case "<>" : Return If(Not String.Equals(leftP, rightP, StringComparison.OrdinalIgnoreCase), "true", "false")
                Case Else : Return "false"
            End Select
        End Function


        Private Function EvSplitArgs(argStr As String) As String()
            ' \, is hidden behind a NUL placeholder, and commas inside double quotes do not split,
            ' so a,"b,c",d gives a, "b,c" and d. An empty string yields one empty argument, never
            ' an empty array.
            Dim work As String = argStr.Replace("\,", vbNullChar)
            Dim args As New List(Of String)()
            Dim inQuote As Boolean = False
            Dim startIdx As Integer = 0

            For i = 0 To work.Length - 1
                Select Case work(i)
                    Case """"c : inQuote = Not inQuote
                    Case ","c
                        If Not inQuote Then
                            args.Add(work.Substring(startIdx, i - startIdx))
                            startIdx = i + 1
                        End If
                End Select
            Next
            args.Add(work.Substring(startIdx))

            Dim result = args.ToArray()
            For i = 0 To result.Length - 1
                result(i) = result(i).Replace(vbNullChar, ",")
            Next
            Return result
        End Function

        ' ==================== 预处理与后处理 ====================

        Private Function EvPreProcess(expr As String) As String
            ' \<> is replaced before the single-character escapes; otherwise \< would consume its
            ' first two characters and leave a bare >.
            expr = expr.Replace("\<>", _escTo(7))
            For i = 0 To 6
                expr = expr.Replace("\" & _escFrom(i), _escTo(i))
            Next
            Return expr
        End Function

        Private Function EvPostProcess(expr As String) As String
            ' Restores placeholders from the last index down, so the two-character <> placeholder
            ' is handled first.
            For i = 7 To 0 Step -1
                expr = expr.Replace(_escTo(i), _escFrom(i))
            Next
            Return expr
        End Function

        ' ==================== 基础函数 ====================

        ' 静态只读数组 - 避免每次调用时重复创建
        Private Shared ReadOnly _escFrom() As String = {" ", ",", ")", "(", "=", ">", "<", "<>"}
        ''' <summary>
        ''' Parallel arrays: index i pairs a literal with its placeholder, and both EvPreProcess and
        ''' EvPostProcess depend on that pairing.
        ''' </summary>
        Private Shared ReadOnly _escTo() As String = {"|~1", "|~2", "|~3", "|~4", "|~5", "|~6", "|~7", "|~8"}
        Private Function EvAbs(s As String) As String
            Dim d As Double
            Return If(Double.TryParse(s, d), Math.Abs(d).ToString(), "0")
        End Function

        Private Function EvInt(s As String) As String
            Dim d As Double
            ' Floors toward negative infinity, so "-2.5" gives "-3"; non-numeric text gives "0".
            Return If(Double.TryParse(s, d), Math.Floor(d).ToString(), "0")
        End Function

        Private Function EvIsNumber(s As String) As Boolean
            Dim d As Double
            Return Double.TryParse(s, d)
        End Function

        Private Function EvIsEven(s As String) As Boolean
            Dim d As Double
            ' CLng rounds half to even before the parity test, so "2.5" is treated as 2 and counts
            ' as even.
            If Double.TryParse(s, d) Then Return CLng(d) Mod 2L = 0L
            Return False
        End Function

        Private Function EvIsOdd(s As String) As Boolean
            Dim d As Double
            If Double.TryParse(s, d) Then Return CLng(d) Mod 2L <> 0L
            Return False
        End Function

        Private Function EvEven(s As String) As String
            Dim d As Double
            ' Math.Round rounds half to even: "3" gives round(1.5) = 2, times 2, which is "4".
            If Double.TryParse(s, d) Then Return (Math.Round(d / 2) * 2).ToString()
            Return "0"
        End Function

        Private Function EvOdd(s As String) As String
            Dim d As Double
            ' Uses round((d+1)/2)*2-1, so "2" gives round(1.5) = 2 and then "3".
            If Double.TryParse(s, d) Then Return (Math.Round((d + 1) / 2) * 2 - 1).ToString()
            Return "1"
        End Function

        Private Function EvVal(s As String) As String
            Dim d As Double
            ' Parses the whole text when possible, otherwise the leading run of digits, dots and
            ' minus signs: "12ab" gives "12" and "abc" gives "0".
            If Double.TryParse(s, d) Then Return d.ToString()
            Dim sb As New Text.StringBuilder()
            For Each c As Char In s
                If Char.IsDigit(c) OrElse c = "."c OrElse c = "-"c Then sb.Append(c) Else Exit For
            Next
            If sb.Length > 0 AndAlso Double.TryParse(sb.ToString(), d) Then Return d.ToString()
            Return "0"
        End Function

        Private Function EvDatePart(s As String, format As String) As String
            Dim dt As DateTime
            ' Text that is not a date yields "0".
            If DateTime.TryParse(s, dt) Then Return dt.ToString(format)
            Return "0"
        End Function

        ' ==================== 复杂函数 ====================

        Private Function EvLeft(args() As String) As String
            ' Arguments are text and count. A missing count returns the text, a non-numeric count
            ' takes 0 characters, and a count past the length takes everything: left(abcdef,3)
            ' gives "abc".
            If args.Length < 2 Then Return args(0)
            Dim n As Integer
            If Not Integer.TryParse(args(1), n) Then n = 0
            If n > args(0).Length Then n = args(0).Length
            Return args(0).Substring(0, n)
        End Function

        Private Function EvRight(args() As String) As String
            ' Same rules as left, taken from the end: right(abcdef,2) gives "ef".
            If args.Length < 2 Then Return args(0)
            Dim n As Integer
            If Not Integer.TryParse(args(1), n) Then n = 0
            If n > args(0).Length Then n = args(0).Length
            Return args(0).Substring(args(0).Length - n)
        End Function

        Private Function EvMid(args() As String) As String
            ' The 1-based start and optional length are clamped to the text: mid(abcdef,2,3) gives
            ' "bcd" and mid(abcdef,5) gives "ef", while a start past the end gives empty text.
            If args.Length < 2 Then Return args(0)
            Dim s As Integer
            If Not Integer.TryParse(args(1), s) Then s = 1
            If s < 1 Then s = 1
            Dim n As Integer = args(0).Length - s + 1
            If args.Length >= 3 Then
                If Not Integer.TryParse(args(2), n) Then n = args(0).Length - s + 1
            End If
            If s > args(0).Length Then Return ""
            If s - 1 + n > args(0).Length Then n = args(0).Length - s + 1
            Return args(0).Substring(s - 1, n)
        End Function

        Private Function EvFind(args() As String) As String
            ' Arguments are needle, text and an optional 1-based start. The search is ordinal and
            ' the result is a 1-based position or "0": find(c,abcabc,4) gives "6".
            If args.Length < 2 Then Return "0"
            Dim start As Integer = 1
            If args.Length >= 3 Then Integer.TryParse(args(2), start)
            If start < 1 Then start = 1
            Dim pos As Integer = args(1).IndexOf(args(0), start - 1, StringComparison.Ordinal)
            Return If(pos >= 0, (pos + 1).ToString(), "0")
        End Function

        Private Function EvSearch(args() As String) As String
            ' Same as find, but the search ignores case.
            If args.Length < 2 Then Return "0"
            Dim start As Integer = 1
            If args.Length >= 3 Then Integer.TryParse(args(2), start)
            If start < 1 Then start = 1
            Dim pos As Integer = args(1).IndexOf(args(0), start - 1, StringComparison.OrdinalIgnoreCase)
            Return If(pos >= 0, (pos + 1).ToString(), "0")
        End Function

        Private Function EvInStr(args() As String) As String
            ' Accepts (text, find) or (start, text, find) and searches ignoring case:
            ' instr(abcabc,c) gives "3".
            Dim start As Integer = 1, findStr, text As String
            If args.Length = 2 Then
                text = args(0) : findStr = args(1)
            ElseIf args.Length >= 3 Then
                Integer.TryParse(args(0), start) : text = args(1) : findStr = args(2)
            Else
                Return "0"
            End If
            If start < 1 Then start = 1
            Dim pos As Integer = text.IndexOf(findStr, start - 1, StringComparison.OrdinalIgnoreCase)
            Return If(pos >= 0, (pos + 1).ToString(), "0")
        End Function

        Private Function EvInStrRev(args() As String) As String
            ' Searches backward from an optional 1-based start, defaulting to the end when missing
            ' or out of range: instrrev(abcabc,c) gives "6".
            If args.Length < 2 Then Return "0"
            Dim str As String = args(0), find As String = args(1)
            Dim startPos As Integer = -1
            If args.Length >= 3 Then Integer.TryParse(args(2), startPos)
            If startPos < 1 OrElse startPos > str.Length Then startPos = str.Length
            Dim pos As Integer = str.LastIndexOf(find, startPos - 1, StringComparison.OrdinalIgnoreCase)
            Return If(pos >= 0, (pos + 1).ToString(), "0")
        End Function

        Private Function EvReplace(args() As String) As String
            ' VB Replace with text comparison ignores case. A fourth argument limits the number of
            ' replacements, and a missing, invalid or negative count replaces all.
            If args.Length < 3 Then Return args(0)
            Dim str As String = args(0), find As String = args(1), newStr As String = args(2)
            If args.Length >= 4 Then
                Dim count As Integer
                If Integer.TryParse(args(3), count) AndAlso count >= 0 Then _
                    Return Replace(str, find, newStr, Start:=1, Count:=count, Compare:=CompareMethod.Text)
            End If
            Return Replace(str, find, newStr, Start:=1, Count:=-1, Compare:=CompareMethod.Text)
        End Function

        Private Function EvIf(args() As String) As String
            ' The condition is true only for "true" or "1". With no else branch, a false condition
            ' yields "false".
            If args.Length < 2 Then Return ""
            Dim cond = args(0).ToLower()
            If cond = "true" OrElse cond = "1" Then Return args(1)
            If args.Length >= 3 Then Return args(2)
            Return "false"
        End Function

        Private Function EvAnd(args() As String) As String
            ' Every argument must be "true" or "1". EvSplitArgs always returns at least one
            ' element, so and() sees one empty argument and gives "false".
            For Each arg In args
                Dim x = arg.ToLower()
                If x <> "true" AndAlso x <> "1" Then Return "false"
            Next
            Return "true"
        End Function

        Private Function EvOr(args() As String) As String
            ' Any argument equal to "true" or "1" gives "true".
            For Each arg In args
                Dim x = arg.ToLower()
                If x = "true" OrElse x = "1" Then Return "true"
            Next
            Return "false"
        End Function

        Private Function EvLike(args() As String) As String
            If args.Length < 2 Then Return "false"
            ' VB Like under Option Compare Text ignores case: like(abc,a*) gives "true".
            Return If(args(0) Like args(1), "true", "false")
        End Function

        Private Function EvSum(args() As String) As String
            ' Non-numeric arguments are skipped: sum(1,x,2) gives "3".
            Dim total As Double = 0
            For Each arg In args
                Dim d As Double : If Double.TryParse(arg, d) Then total += d
            Next
            Return total.ToString()
        End Function

        Private Function EvMinus(args() As String) As String
            ' Subtracts each later number from the first, skipping non-numeric ones: minus(10,3,2)
            ' gives "5".
            If args.Length = 0 Then Return "0"
            Dim result As Double
            If Not Double.TryParse(args(0), result) Then result = 0
            For i = 1 To args.Length - 1
                Dim d As Double
                If Double.TryParse(args(i), d) Then result -= d
            Next
            Return result.ToString()
        End Function

        Private Function EvProduct(args() As String) As String
            ' Starts at 1 and skips non-numeric arguments, so product() gives "1".
            Dim total As Double = 1
            For Each arg In args
                Dim d As Double
                If Double.TryParse(arg, d) Then total *= d
            Next
            Return total.ToString()
        End Function

        Private Function EvDivision(args() As String) As String
            ' Divides left to right: division(10,4) gives "2.5". A zero or non-numeric divisor
            ' returns error-marker text.
            If args.Length < 2 Then Return "0"
            Dim result As Double
            If Not Double.TryParse(args(0), result) Then Return "0"
            For i = 1 To args.Length - 1
                Dim d As Double
                If Double.TryParse(args(i), d) AndAlso d <> 0 Then result /= d Else Return "[ERR:除数为0]"
            Next
            Return result.ToString()
        End Function

        Private Function EvMod(args() As String) As String
            If args.Length < 2 Then Return "0"
            Dim v1, v2 As Double
            ' Both operands go through CLng, which rounds half to even, before Mod: mod(7.6,3)
            ' uses 8 and gives "2". A zero divisor gives "0".
            If Not Double.TryParse(args(0), v1) OrElse Not Double.TryParse(args(1), v2) OrElse v2 = 0 Then Return "0"
            Return (CLng(v1) Mod CLng(v2)).ToString()
        End Function

        Private Function EvConcat(args() As String) As String
            Return String.Join("", args)
        End Function

        Private Function EvText(args() As String) As String
            If args.Length < 2 Then Return args(0)
            Dim v As Double
            ' Formats the number with a .NET numeric format string: text(3.14159,0.00) gives
            ' "3.14". Non-numeric values are returned unchanged.
            If Double.TryParse(args(0), v) Then Return v.ToString(args(1))
            Return args(0)
        End Function

        Private Function EvRept(args() As String) As String
            If args.Length < 2 Then Return ""
            Dim t As Integer
            ' rept(ab,3) gives "ababab"; a negative or non-numeric count gives empty text.
            If Not Integer.TryParse(args(1), t) OrElse t < 0 Then Return ""
            Dim sb As New Text.StringBuilder(args(0).Length * t)
            For i = 1 To t : sb.Append(args(0)) : Next
            Return sb.ToString()
        End Function

        Private Function EvRound(args() As String) As String
            If args.Length < 1 Then Return "0"
            Dim v As Double, d As Integer = 0
            If Not Double.TryParse(args(0), v) Then Return "0"
            If args.Length >= 2 Then Integer.TryParse(args(1), d)
            ' Rounds half away from zero, so round(2.5) gives "3" and round(-2.5) gives "-3"; the
            ' digit count defaults to 0.
            Return Math.Round(v, d, MidpointRounding.AwayFromZero).ToString()
        End Function

        Private Function EvRoundUp(args() As String) As String
            If args.Length < 1 Then Return "0"
            Dim v As Double, d As Integer = 0
            If Not Double.TryParse(args(0), v) Then Return "0"
            If args.Length >= 2 Then Integer.TryParse(args(1), d)
            Dim f = Math.Pow(10, d)
            ' Rounds away from zero at the given digits: roundup(2.31,1) computes ceiling(23.1)/10
            ' = "2.4", and -2.31 gives "-2.4".
            Return If(v >= 0, (Math.Ceiling(v * f) / f).ToString(), (Math.Floor(v * f) / f).ToString())
        End Function

        Private Function EvRoundDown(args() As String) As String
            If args.Length < 1 Then Return "0"
            Dim v As Double, d As Integer = 0
            If Not Double.TryParse(args(0), v) Then Return "0"
            If args.Length >= 2 Then Integer.TryParse(args(1), d)
            Dim f = Math.Pow(10, d)
            ' Rounds toward zero: rounddown(2.39,1) computes floor(23.9)/10 = "2.3".
            Return If(v >= 0, (Math.Floor(v * f) / f).ToString(), (Math.Ceiling(v * f) / f).ToString())
        End Function

        Private Function EvDate(args() As String) As String
            If args.Length < 3 Then Return ""
            Dim y, m, d As Integer
            ' Needs three integers. The DateTime constructor throws on an impossible combination,
            ' which becomes empty text, and valid dates come back as yyyy-MM-dd.
            If Not Integer.TryParse(args(0), y) OrElse Not Integer.TryParse(args(1), m) OrElse Not Integer.TryParse(args(2), d) Then Return ""
            Try
                Return New DateTime(y, m, d).ToString("yyyy-MM-dd")
            Catch
                Return ""
            End Try
        End Function

        ' ==================== 算术 ====================

        ''' <summary>
        ''' 计算算术表达式
        ''' </summary>
        Private Function EvArithmetic(expr As String) As String
            ' 必须包含算术运算符
            If expr.IndexOfAny(New Char() {"+"c, "-"c, "*"c, "/"c}) < 0 Then
                Return ""
            End If

            ' 反转义后由 DataTable.Compute 计算
            Dim compExpr As String = expr
            If expr.IndexOf("|~") >= 0 Then
                compExpr = EvPostProcess(expr)
            End If

            ' 安全过滤：排除含函数名的字符串（如 abs、int 等）
            ' 只有纯数字、运算符、小数点、空格才是合法的算术表达式
            ' 逐个检查每个字符是否为数字、运算符或小数点，字母直接排除
            For ci = 0 To compExpr.Length - 1
                Dim ch = compExpr(ci)
                If Char.IsLetter(ch) Then
                    ' 特殊处理科学计数法: 1e3, 1E-5 等
                    If (ch = "e"c OrElse ch = "E"c) AndAlso ci > 0 AndAlso ci < compExpr.Length - 1 Then
                        Dim before = compExpr(ci - 1)
                        Dim after = compExpr(ci + 1)
                        ' e 前面必须是数字
                        If (Char.IsDigit(before) OrElse before = "."c) AndAlso
                           (Char.IsDigit(after) OrElse after = "+"c OrElse after = "-"c) Then
                            Continue For
                        End If
                    End If
                    Return ""
                End If
            Next

            Try
                ' Compute follows DataTable expression rules, returning a Boolean for comparisons
                ' and a number otherwise. An evaluation error yields empty text, so MyEvaluate
                ' goes on to condition parsing.
                Dim comptVal As Object = _dtCompute.Compute(compExpr, Nothing)
                If comptVal Is Nothing OrElse TypeOf comptVal Is DBNull Then Return ""
                If TypeOf comptVal Is Boolean Then Return If(CBool(comptVal), "true", "false")
                If TypeOf comptVal Is Double Then
                    Dim dblVal As Double = CDbl(comptVal)
                    ' A whole-number Double is printed through Long, so a large value shows all
                    ' its digits instead of exponent notation: 1E+16 becomes 10000000000000000.
                    If dblVal = Math.Floor(dblVal) AndAlso Not Double.IsInfinity(dblVal) Then
                        Return CLng(dblVal).ToString()
                    End If
                End If
                Return comptVal.ToString()
            Catch
                Return ""
            End Try
        End Function
        ''' <param name="defaultColor">默认颜色,支持以下格式：
        ''' - Long: BGR格式，Dreamweaver颜色选择器的十进制值,如黑色0x0 (0),红色0x0000FF(255),蓝色0xFF0000(255,0,0),白色 0xFFFFFF(16777215)
        ''' - String: 十进制颜色值如 "255", 十六进制 "FF0000", 或 "RGB(255,0,0)"
        ''' - Integer: 颜色代码 (32位整数)支持 0-16777215 (0x000000-0xFFFFFF)</param>
        ''' <param name="returnFormat">返回格式：
        ''' 1 = Long值(Dreamweaver十进制) - 默认值,BGR格式，可直接用于Dreamweaver
        ''' 2 = 十六进制字符串
        ''' 3 = BGR数组 [Blue, Green, Red]
        ''' 4 = RGB字符串
        ''' 5 = DictionaryCOM字典 (包含所有格式 + R,G,B)</param>
        ''' <returns>颜色值(根据returnFormat不同而不同),取消时返回 -1。</returns>
        Public Function ShowColorPicker(Optional defaultColor As Object = -1, Optional returnFormat As Int16 = 1) As Object Implements IMethodCOM.ShowColorPicker
            ' Opens a modal color dialog seeded from defaultColor and returns the chosen color in
            ' the requested format. Cancelling, or any exception, returns -1.
            Try
                ' 默认颜色
                Dim initialColor As System.Drawing.Color = System.Drawing.Color.Black

                ' 处理默认颜色(Dreamweaver十进制颜色值,BGR格式)
                If defaultColor IsNot Nothing AndAlso Not IsDBNull(defaultColor) Then
                    Dim colorValue As Long
                    ' Only a value whose text parses as a non-negative Long seeds the dialog, read
                    ' as an OLE color with red in the low byte, so 255 starts on pure red. Other
                    ' inputs keep black, and a value beyond Int32 makes CInt throw, which returns
                    ' -1.
                    If Long.TryParse(defaultColor.ToString(), colorValue) AndAlso colorValue >= 0 Then
                        ' Dreamweaver颜色格式是BGR,OLE_COLOR也是BGR
                        initialColor = System.Drawing.ColorTranslator.FromOle(CInt(colorValue))
                    End If
                End If

                ' 显示颜色选择对话框
                Using dialog As New System.Windows.Forms.ColorDialog()
                    dialog.Color = initialColor
                    dialog.FullOpen = True

                    If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                        Dim selected As System.Drawing.Color = dialog.Color

                        ' 根据 returnFormat 返回不同格式
                        Select Case returnFormat
                            Case 2
                                ' Format 2 writes RRGGBB in hex: pure red gives "FF0000", while
                                ' its OLE value is 255.
                                Return selected.R.ToString("X2") & selected.G.ToString("X2") & selected.B.ToString("X2")
                            Case 3 ' BGR数组
                                ' Format 3 returns a zero-based Object array ordered blue, green,
                                ' red.
                                Dim bgr(2) As Object
                                bgr(0) = selected.B : bgr(1) = selected.G : bgr(2) = selected.R
                                Return bgr

                            Case 4 ' RGB字符串
                                Return "RGB(" & selected.R & "," & selected.G & "," & selected.B & ")"

                            Case 5 ' DictionaryCOM字典
                                ' Format 5 bundles every representation, plus the separate
                                ' channels as Integers, into one DictionaryCOM in this fixed key
                                ' order.
                                Dim dict As New VelreDex.DictionaryCOM.DictionaryCOM()
                                dict.Add("十进制", System.Drawing.ColorTranslator.ToOle(selected), False)
                                dict.Add("十六进制", selected.R.ToString("X2") & selected.G.ToString("X2") & selected.B.ToString("X2"), False)
                                Dim bgr(2) As Object
                                bgr(0) = selected.B : bgr(1) = selected.G : bgr(2) = selected.R
                                dict.Add("BGR数组", bgr, False)
                                dict.Add("RGB字符串", "RGB(" & selected.R & "," & selected.G & "," & selected.B & ")", False)
                                dict.Add("R", CInt(selected.R), False)
                                dict.Add("G", CInt(selected.G), False)
                                dict.Add("B", CInt(selected.B), False)
                                Return dict

                            ' Format 1 and every unrecognized format return the OLE integer.
                            Case Else ' 1 = Long值(Dreamweaver十进制)
                                ' Dreamweaver颜色格式: BGR格式
                                ' OLE_COLOR是BGR格式,可直接作为 Long 返回给 Dreamweaver
                                Return System.Drawing.ColorTranslator.ToOle(selected)
                        End Select
                    Else
                        Return -1  ' 用户取消
                    End If
                End Using

            Catch ex As Exception
                Return -1
            End Try
        End Function
        ''' <summary>显示字体选择器
        ''' 支持同时选择字体和颜色,适合用于Dreamweaver等代码编辑器的设置
        ''' </summary>
        ''' <param name="defaultFont">默认字体名称,如 "Microsoft Sans Serif", "Consolas", ""Courier New"" </param>
        ''' <param name="defaultSize">默认字号(磅值),如 9, 10.5, 12</param>
        ''' <param name="defaultColor">默认颜色,支持以下格式：
        ''' - defaultColor</param>
        ''' <param name="showColor">是否同时显示颜色选择,默认 True</param>
        ''' <returns>
        ''' 成功返回 DictionaryCOM,包含以下键：
        ''' - "字体": 字体名称 (String)
        ''' - "字号": 字号磅值 (Single)
        ''' - "颜色": Dreamweaver十进制颜色值 (BGR long)
        ''' - "加粗": Boolean
        ''' - "倾斜": Boolean
        ''' - "下划线": Boolean
        ''' - "删除线": Boolean
        ''' 
        ''' 取消时返回 Nothing
        ''' </returns>
        ''' <remarks>
        ''' 颜色格式说明：
        ''' Dreamweaver使用BGR格式,OLE_COLOR也是BGR格式,可直接使用
        ''' 大部分编辑器也使用十进制颜色值
        '''  </remarks>
        Public Function ShowFontPicker(Optional defaultFont As String = "",
                                       Optional defaultSize As Single = 0,
                                       Optional defaultColor As Object = -1,
                                       Optional showColor As Boolean = True) As Object Implements IMethodCOM.ShowFontPicker
            ' Opens a modal font dialog and returns a DictionaryCOM holding the chosen font's
            ' name, size, color and style flags, or Nothing on cancel or error.
            Try
                ' === 构建默认字体 ===
                Dim initialFont As System.Drawing.Font = Nothing
                ' A font is built only when a name is given, using defaultSize when it is positive
                ' and 9 points otherwise. Without a name the dialog keeps its own default font.
                If Not String.IsNullOrEmpty(defaultFont) AndAlso defaultSize > 0 Then
                    ' 同时指定了字体和字号
                    initialFont = New System.Drawing.Font(defaultFont, defaultSize,
                                                      System.Drawing.FontStyle.Regular,
                                                      System.Drawing.GraphicsUnit.Point)
                ElseIf Not String.IsNullOrEmpty(defaultFont) Then
                    ' 只指定了字体,使用默认字号
                    initialFont = New System.Drawing.Font(defaultFont, 9,
                                                          System.Drawing.FontStyle.Regular,
                                                          System.Drawing.GraphicsUnit.Point)
                End If

                ' === 构建默认颜色 ===
                Dim initialColor As System.Drawing.Color = System.Drawing.Color.Black
                ' The seed color follows the same non-negative Long, OLE-order rule as
                ' ShowColorPicker.
                If defaultColor IsNot Nothing AndAlso Not IsDBNull(defaultColor) Then
                    Dim colorValue As Long
                    If Long.TryParse(defaultColor.ToString(), colorValue) AndAlso colorValue >= 0 Then
                        ' 将十进制 BGR 颜色值转换为 Color 对象
                        initialColor = System.Drawing.ColorTranslator.FromOle(CInt(colorValue))
                    End If
                End If

                ' === 显示字体选择对话框 ===
                Using dialog As New System.Windows.Forms.FontDialog()
                    ' 设置默认字体
                    If initialFont IsNot Nothing Then
                        dialog.Font = initialFont
                    End If

                    ' 设置是否同时选择颜色
                    dialog.ShowColor = showColor

                    ' 设置默认颜色
                    If showColor Then
                        ' The seed color is applied only when the color list is shown, but the
                        ' returned color is read from the dialog either way.
                        dialog.Color = initialColor
                    End If

                    ' 配置选项
                    dialog.AllowVerticalFonts = False   ' 不允许垂直字体（如中文竖排）
                    dialog.FontMustExist = True         ' 必须是系统已安装的字体

                    ' 显示对话框
                    If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                        ' 用户点击了"确定"

                        ' 创建返回的字典
                        Dim resultDict As New VelreDex.DictionaryCOM.DictionaryCOM()

                        ' === 添加字体与颜色信息 ===
                        Dim selectedFont As System.Drawing.Font = dialog.Font
                        resultDict.Add("字体", selectedFont.Name, False)
                        ' The size is rounded to one decimal place, so 10.46 points is stored as
                        ' 10.5.
                        resultDict.Add("字号", CSng(Math.Round(selectedFont.Size, 1)), False)
                        resultDict.Add("颜色", System.Drawing.ColorTranslator.ToOle(dialog.Color), False)
                        resultDict.Add("加粗", selectedFont.Bold, False)
                        resultDict.Add("倾斜", selectedFont.Italic, False)
                        resultDict.Add("下划线", selectedFont.Underline, False)
                        resultDict.Add("删除线", selectedFont.Strikeout, False)
                        ' The seed font is disposed on both the OK and cancel paths, after every
                        ' value has been copied into the dictionary.
                        If initialFont IsNot Nothing Then initialFont.Dispose()

                        Return resultDict
                    Else
                        ' 用户点击了"取消"
                        If initialFont IsNot Nothing Then initialFont.Dispose()
                        Return Nothing
                    End If
                End Using

            Catch ex As Exception
                Return Nothing
            End Try
        End Function
    End Class
End Namespace
