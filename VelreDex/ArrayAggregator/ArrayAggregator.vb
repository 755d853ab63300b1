' Groups the data rows of a two-dimensional table by one or more key columns and builds several
' views in a single pass. Row 0 is the header and every later row is a detail row. Each row is
' bucketed into a GroupInfo under an escaped composite key. A separate key list keeps the groups
' in the order they first appear. The summary, grand-total, grouped-detail, outline and per-group
' builders all walk that list and share CalculateAggregate, so every view lists groups in the same
' order.
Imports System.Runtime.InteropServices

Namespace ArrayAggregator
    ''' <summary>
    ''' With ClassInterfaceType.None, COM clients reach the members only through IArrayAggregator.
    ''' The ProgId allows late-bound creation by name.
    ''' </summary>
    <ComVisible(True)>
    <Guid("E3A4D1FC-03CC-4B09-A253-F1F2664B0357")>
    <ClassInterface(ClassInterfaceType.None)>
    <ProgId("ArrayAggregator.Aggregator")>
    Public Class ArrayAggregator
        Implements IArrayAggregator

        ''' <summary>
        ''' The integer values are what COM callers pass in aggregateTypes or aggType, so
        ''' renumbering these members would change the meaning of existing callers' arguments.
        ''' </summary>
        <ComVisible(True)>
        Public Enum AggregateType As Integer
            Sum = 0
            Count = 1
            Average = 2
            Max = 3
            Min = 4
            First = 5
            Last = 6
        End Enum

        ''' <summary>
        ''' This is the COM entry point. It takes plain integers because COM callers cannot easily
        ''' pass this nested enum.
        ''' </summary>
        <ComVisible(True)>
        Public Function GroupByAdvanced(sourceArray As Object(,), groupColumnIndices As Integer(), aggregateColumnIndices As Integer(), aggregateTypes As Integer(), Optional addGrandTotal As Boolean = True) As ArrayAggregator.GroupByResult Implements IArrayAggregator.GroupByAdvanced
            ' CType does not check the range, so an integer such as 7 becomes an undefined member.
            ' CalculateAggregate then returns Nothing for that column.
            Dim aggTypesEnum(aggregateTypes.Length - 1) As AggregateType
            For i As Integer = 0 To aggregateTypes.Length - 1
                aggTypesEnum(i) = CType(aggregateTypes(i), AggregateType)
            Next

            Return InternalGroupByAdvanced(sourceArray, groupColumnIndices, aggregateColumnIndices, aggTypesEnum, addGrandTotal)
        End Function

        ''' <summary>
        ''' Does the single grouping pass and fills every GroupByResult property. The summary,
        ''' total, detail and outline arrays are built by the helpers below.
        ''' </summary>
        Private Function InternalGroupByAdvanced(sourceArray As Object(,), groupColumnIndices As Integer(), aggregateColumnIndices As Integer(), aggregateTypes As AggregateType(), Optional addGrandTotal As Boolean = True) As ArrayAggregator.GroupByResult
            ' A one-row, header-only array passes these checks. The result then has zero groups:
            ' the summaries hold just the header row, and the grand total is Count 0, numeric
            ' aggregates 0.0 and First/Last Nothing.
            If sourceArray Is Nothing OrElse sourceArray.Length = 0 Then Throw New ArgumentException("源数组不能为空")
            If groupColumnIndices Is Nothing OrElse groupColumnIndices.Length = 0 Then Throw New ArgumentException("必须指定至少一个分组列")
            If aggregateColumnIndices.Length <> aggregateTypes.Length Then Throw New ArgumentException("汇总列与汇总方式数量不匹配")

            Dim totalRows As Integer = sourceArray.GetLength(0)
            Dim totalCols As Integer = sourceArray.GetLength(1)
            ' Row 0 is always treated as the header, so the detail count excludes it.
            Dim detailRowCount As Integer = totalRows - 1

            ' The dictionary gives lookup by key. The list records first-appearance order, which
            ' the dictionary itself is not relied on to give.
            Dim groups As New Dictionary(Of String, GroupInfo)()
            Dim groupKeys As New List(Of String)()

            ' Example with key column values A, B, A in rows 1–3. Group A gets rows 1 and 3 and
            ' group B gets row 2, and groupKeys is [A, B].
            For rowIndex As Integer = 1 To totalRows - 1
                Dim keyParts As New List(Of String)()
                For Each colIndex As Integer In groupColumnIndices
                    If colIndex >= 0 AndAlso colIndex < totalCols Then
                        Dim cellValue As Object = sourceArray(rowIndex, colIndex)
                        keyParts.Add(EscapeKeyPart(cellValue))
                    End If
                Next
                ' Each part is escaped before joining, so different value tuples cannot collide.
                ' For example, ("a|b","c") gives a\|b|c, while ("a","b|c") gives a|b\|c.
                Dim groupKey As String = String.Join("|", keyParts)

                ' Only the first row of a group creates its GroupInfo. GroupValues therefore holds
                ' that row's raw key values, in groupColumnIndices order.
                If Not groups.ContainsKey(groupKey) Then
                    groups(groupKey) = New GroupInfo() With {
                        .Key = groupKey,
                        .Rows = New List(Of Object())(),
                        .GroupValues = New List(Of Object)()
                    }
                    For Each colIndex As Integer In groupColumnIndices
                        groups(groupKey).GroupValues.Add(sourceArray(rowIndex, colIndex))
                    Next
                    groupKeys.Add(groupKey)
                End If

                ' Each row is copied into a fresh jagged array. The later builders read these
                ' copies, not sourceArray.
                Dim rowData(totalCols - 1) As Object
                For i As Integer = 0 To totalCols - 1
                    rowData(i) = sourceArray(rowIndex, i)
                Next
                groups(groupKey).Rows.Add(rowData)
            Next

            Dim result As New GroupByResult()
            result.GroupCount = groups.Count
            ' TotalDetailRows is the source row count minus the header, which equals the sum of
            ' all group row counts.
            result.TotalDetailRows = detailRowCount
            result.GroupSummaries = GenerateGroupSummaries(groups, groupKeys, sourceArray, groupColumnIndices, aggregateColumnIndices, aggregateTypes)
            ' When addGrandTotal is False, GrandTotal stays Nothing. FullDetailWithSubtotals then
            ' omits its level-1 row.
            If addGrandTotal = True Then
                result.GrandTotal = GenerateGrandTotal(groups, groupKeys, sourceArray, groupColumnIndices, aggregateColumnIndices, aggregateTypes)
            End If
            result.SortedDetails = GenerateSortedDetails(groups, groupKeys, sourceArray, totalCols)
            result.FullDetailWithSubtotals = GenerateFullDetailWithSubtotals(groups, groupKeys, sourceArray, groupColumnIndices, aggregateColumnIndices, aggregateTypes, addGrandTotal, totalCols)

            ' Builds a per-group table keyed by the same escaped key. Each table is the header row
            ' followed by that group's rows in source order.
            Dim detailsDict As New Global.VelreDex.DictionaryCOM.DictionaryCOM()
            For Each key As String In groupKeys
                Dim gInfo As GroupInfo = groups(key)
                ' The upper bound is Rows.Count, so there are Rows.Count + 1 rows: row 0 for the
                ' copied header and rows 1..Count for the details.
                Dim groupArray(gInfo.Rows.Count, totalCols - 1) As Object
                For c As Integer = 0 To totalCols - 1
                    groupArray(0, c) = sourceArray(0, c)
                Next
                For r As Integer = 0 To gInfo.Rows.Count - 1
                    For c As Integer = 0 To totalCols - 1
                        groupArray(r + 1, c) = gInfo.Rows(r)(c)
                    Next
                Next
                detailsDict.Add(key, groupArray, False)
            Next
            result.GroupDetails = detailsDict

            Return result
        End Function

        ''' <summary>
        ''' Convenience wrapper for one key column and one aggregate. It returns only the summary
        ''' table, with header row plus one row per group.
        ''' </summary>
        <ComVisible(True)>
        Public Function SimpleGroupBy(sourceArray As Object(,), groupColumnIndex As Integer, aggregateColumnIndex As Integer, Optional aggType As Integer = 0) As Object(,) Implements IArrayAggregator.SimpleGroupBy
            ' This calls the internal method directly, so aggType skips the loop conversion above.
            ' Values outside the enum still give Nothing aggregates.
            Dim advResult As GroupByResult = InternalGroupByAdvanced(sourceArray, New Integer() {groupColumnIndex}, New Integer() {aggregateColumnIndex}, New AggregateType() {CType(aggType, AggregateType)}, True)
            Return advResult.GroupSummaries
        End Function

        ''' <summary>
        ''' The output has one column per key column followed by one per aggregate. Row 0 holds
        ''' headers, and each following row is one group in first-appearance order.
        ''' </summary>
        Private Function GenerateGroupSummaries(groups As Dictionary(Of String, GroupInfo),
                                                groupKeys As List(Of String),
                                                sourceArray As Object(,),
                                                groupColumnIndices As Integer(),
                                                aggregateColumnIndices As Integer(),
                                                aggregateTypes As AggregateType()) As Object(,)
            Dim colCount As Integer = groupColumnIndices.Length + aggregateColumnIndices.Length
            Dim rowCount As Integer = groupKeys.Count + 1
            Dim summaryArray(rowCount - 1, colCount - 1) As Object

            Dim colIndex As Integer = 0
            For Each gIdx As Integer In groupColumnIndices
                summaryArray(0, colIndex) = sourceArray(0, gIdx)
                colIndex += 1
            Next
            For i As Integer = 0 To aggregateColumnIndices.Length - 1
                Dim aggIdx As Integer = aggregateColumnIndices(i)
                Dim aggType As AggregateType = aggregateTypes(i)
                ' An aggregate header is the source header plus the enum name. For example,
                ' "Amount" with Sum gives Amount_Sum; a null header gives _Sum.
                summaryArray(0, colIndex) = SafeStr(sourceArray(0, aggIdx)) & "_" & aggType.ToString()
                colIndex += 1
            Next

            ' Key cells come from GroupValues, the raw values of the group's first row, not from
            ' the escaped key string.
            Dim rowIdx As Integer = 1
            For Each key As String In groupKeys
                Dim grp As GroupInfo = groups(key)
                colIndex = 0
                For i As Integer = 0 To groupColumnIndices.Length - 1
                    summaryArray(rowIdx, colIndex) = grp.GroupValues(i)
                    colIndex += 1
                Next
                For i As Integer = 0 To aggregateColumnIndices.Length - 1
                    Dim aggIdx As Integer = aggregateColumnIndices(i)
                    Dim aggType As AggregateType = aggregateTypes(i)
                    Dim val As Object = CalculateAggregate(grp.Rows, aggIdx, aggType)
                    summaryArray(rowIdx, colIndex) = val
                    colIndex += 1
                Next
                rowIdx += 1
            Next

            Return summaryArray
        End Function

        ''' <summary>
        ''' Returns a fixed two-row table: the header row and one total row with the same column
        ''' layout as the summaries.
        ''' </summary>
        Private Function GenerateGrandTotal(groups As Dictionary(Of String, GroupInfo),
                                            groupKeys As List(Of String),
                                            sourceArray As Object(,),
                                            groupColumnIndices As Integer(),
                                            aggregateColumnIndices As Integer(),
                                            aggregateTypes As AggregateType()) As Object(,)
            Dim colCount As Integer = groupColumnIndices.Length + aggregateColumnIndices.Length
            Dim totalArray(1, colCount - 1) As Object

            Dim colIndex As Integer = 0
            For Each gIdx As Integer In groupColumnIndices
                totalArray(0, colIndex) = sourceArray(0, gIdx)
                colIndex += 1
            Next
            For i As Integer = 0 To aggregateColumnIndices.Length - 1
                Dim aggIdx As Integer = aggregateColumnIndices(i)
                Dim aggType As AggregateType = aggregateTypes(i)
                ' The total header is the total label, then the source header, then the aggregate
                ' name, joined by underscores.
                totalArray(0, colIndex) = "总计_" & SafeStr(sourceArray(0, aggIdx)) & "_" & aggType.ToString()
                colIndex += 1
            Next

            ' All rows are concatenated in group order, not source order. With rows A1, B1, A2
            ' grouped as A then B, Last returns B1's value rather than A2's.
            Dim allRows As New List(Of Object())()
            For Each key As String In groupKeys
                allRows.AddRange(groups(key).Rows)
            Next

            ' Every key column in the total row holds the total label instead of a key value.
            colIndex = 0
            For i As Integer = 0 To groupColumnIndices.Length - 1
                totalArray(1, colIndex) = "总计"
                colIndex += 1
            Next
            For i As Integer = 0 To aggregateColumnIndices.Length - 1
                Dim aggIdx As Integer = aggregateColumnIndices(i)
                Dim aggType As AggregateType = aggregateTypes(i)
                Dim total As Object = CalculateAggregate(allRows, aggIdx, aggType)
                totalArray(1, colIndex) = total
                colIndex += 1
            Next

            Return totalArray
        End Function

        ''' <summary>
        ''' The rows are grouped, not value-sorted. Groups come in first-appearance order and rows
        ''' keep source order within each group, so A, B, A becomes A, A, B.
        ''' </summary>
        Private Function GenerateSortedDetails(groups As Dictionary(Of String, GroupInfo),
                                               groupKeys As List(Of String),
                                               sourceArray As Object(,),
                                               colCount As Integer) As Object(,)
            Dim totalDetail As Integer = 0
            For Each key As String In groupKeys
                totalDetail += groups(key).Rows.Count
            Next

            ' The array has totalDetail + 1 rows, one extra for the header copied into row 0.
            Dim detailArray(totalDetail, colCount - 1) As Object
            For i As Integer = 0 To colCount - 1
                detailArray(0, i) = sourceArray(0, i)
            Next

            Dim rowIndex As Integer = 1
            For Each key As String In groupKeys
                Dim grp As GroupInfo = groups(key)
                For Each rowData As Object() In grp.Rows
                    For c As Integer = 0 To colCount - 1
                        detailArray(rowIndex, c) = rowData(c)
                    Next
                    rowIndex += 1
                Next
            Next

            Return detailArray
        End Function

        ''' <summary>
        ''' Builds an outline table whose column 0 is a level number: 3 for a detail row, 2 for a
        ''' group subtotal and 1 for the grand total. Source columns are shifted right by one, and
        ''' one aggregate column is appended per aggregate.
        ''' </summary>
        Private Function GenerateFullDetailWithSubtotals(groups As Dictionary(Of String, GroupInfo),
                                                 groupKeys As List(Of String),
                                                 sourceArray As Object(,),
                                                 groupColumnIndices As Integer(),
                                                 aggregateColumnIndices As Integer(),
                                                 aggregateTypes As AggregateType(),
                                                 addGrandTotal As Boolean,
                                                 originalColCount As Integer) As Object(,)
            Dim totalDetailRows As Integer = 0
            For Each key As String In groupKeys
                totalDetailRows += groups(key).Rows.Count
            Next
            ' The row count is the header plus the details plus one subtotal per group, plus one
            ' if a total is requested. For example, 5 details in 2 groups with a total gives
            ' 1+5+2+1 = 9 rows.
            Dim actualRowCount As Integer = 1 + totalDetailRows + groupKeys.Count
            If addGrandTotal Then actualRowCount += 1
            ' For example, 3 source columns and 1 aggregate give 1+3+1 = 5 columns.
            Dim actualColCount As Integer = 1 + originalColCount + aggregateColumnIndices.Length

            Dim resultArray(actualRowCount - 1, actualColCount - 1) As Object

            resultArray(0, 0) = "OutlineLevel"
            For i As Integer = 0 To originalColCount - 1
                resultArray(0, i + 1) = sourceArray(0, i)
            Next
            For i As Integer = 0 To aggregateColumnIndices.Length - 1
                Dim aggIdx As Integer = aggregateColumnIndices(i)
                resultArray(0, 1 + originalColCount + i) = SafeStr(sourceArray(0, aggIdx)) & "_汇总"
            Next

            Dim rowIndex As Integer = 1

            For Each key As String In groupKeys
                Dim grp As GroupInfo = groups(key)

                For Each rowData As Object() In grp.Rows
                    ' Detail rows leave the appended aggregate columns empty. Only subtotal and
                    ' total rows fill them.
                    resultArray(rowIndex, 0) = 3
                    For c As Integer = 0 To originalColCount - 1
                        resultArray(rowIndex, c + 1) = rowData(c)
                    Next
                    For i As Integer = 0 To aggregateColumnIndices.Length - 1
                        resultArray(rowIndex, 1 + originalColCount + i) = Nothing
                    Next
                    rowIndex += 1
                Next

                resultArray(rowIndex, 0) = 2
                ' The key value goes back into its own source column, offset by 1 for the level
                ' column. All other source cells in a subtotal row stay Nothing.
                For i As Integer = 0 To groupColumnIndices.Length - 1
                    resultArray(rowIndex, 1 + groupColumnIndices(i)) = grp.GroupValues(i)
                Next

                For i As Integer = 0 To aggregateColumnIndices.Length - 1
                    Dim aggIdx As Integer = aggregateColumnIndices(i)
                    Dim aggType As AggregateType = aggregateTypes(i)
                    Dim val As Object = CalculateAggregate(grp.Rows, aggIdx, aggType)
                    resultArray(rowIndex, 1 + originalColCount + i) = val
                Next
                rowIndex += 1
            Next

            ' The grand total uses the same group-order concatenation as GenerateGrandTotal, so
            ' First and Last agree between the two views.
            If addGrandTotal = True Then
                resultArray(rowIndex, 0) = 1
                For i As Integer = 0 To groupColumnIndices.Length - 1
                    resultArray(rowIndex, 1 + groupColumnIndices(i)) = "总计"
                Next

                Dim allRows As New List(Of Object())()
                For Each key As String In groupKeys
                    allRows.AddRange(groups(key).Rows)
                Next

                For i As Integer = 0 To aggregateColumnIndices.Length - 1
                    Dim aggIdx As Integer = aggregateColumnIndices(i)
                    Dim aggType As AggregateType = aggregateTypes(i)
                    resultArray(rowIndex, 1 + originalColCount + i) = CalculateAggregate(allRows, aggIdx, aggType)
                Next
            End If

            Return resultArray
        End Function

        ''' <summary>
        ''' Collects the numeric values, plus the first and last cell values, in one pass over the
        ''' rows. It then returns the value for the requested aggregate type.
        ''' </summary>
        Private Function CalculateAggregate(rows As List(Of Object()), columnIndex As Integer, aggType As AggregateType) As Object
            Dim numbers As New List(Of Double)()
            Dim firstVal As Object = Nothing
            Dim lastVal As Object = Nothing

            For Each row As Object() In rows
                Dim val As Object = row(columnIndex)
                ' A leading Nothing leaves firstVal unset, so First is the first non-Nothing cell.
                ' Last is the final cell even when that cell is Nothing. For example, Nothing, 5,
                ' Nothing gives First 5 and Last Nothing.
                If firstVal Is Nothing Then firstVal = val
                lastVal = val

                ' Non-numeric cells are ignored by Sum, Average, Max and Min. For example, 2, "x",
                ' "4" sums to 6 and averages to 3.
                If val IsNot Nothing AndAlso IsNumeric(val) Then
                    numbers.Add(Convert.ToDouble(val))
                End If
            Next

            Select Case aggType
                ' Count includes every row of the group, numeric or not, including rows whose cell
                ' is Nothing.
                Case AggregateType.Count
                    Return rows.Count
                Case AggregateType.Sum
                    ' A group with no numeric cells yields 0.0 for Sum, Average, Max and Min
                    ' rather than an error or Nothing.
                    Return If(numbers.Count > 0, numbers.Sum(), 0R)
                Case AggregateType.Average
                    Return If(numbers.Count > 0, numbers.Average(), 0R)
                Case AggregateType.Max
                    Return If(numbers.Count > 0, numbers.Max(), 0R)
                Case AggregateType.Min
                    Return If(numbers.Count > 0, numbers.Min(), 0R)
                Case AggregateType.First
                    Return firstVal
                Case AggregateType.Last
                    Return lastVal
                ' This branch is reached only for integers that map to no defined enum member.
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Used for header text, so a null header becomes an empty string in composed header names.
        ''' </summary>
        Private Function SafeStr(obj As Object) As String
            Return If(obj Is Nothing, "", obj.ToString())
        End Function

        ''' <summary>
        ''' Makes a cell value safe to join with "|". Backslashes are doubled first so that the
        ''' escapes added next stay unambiguous.
        ''' </summary>
        Private Function EscapeKeyPart(cellValue As Object) As String
            If cellValue Is Nothing Then Return "[NULL]"
            ' The If(..., "") guards against a ToString override that returns Nothing.
            Dim s As String = If(cellValue.ToString(), "").Replace("\", "\\").Replace("|", "\|")
            ' A real cell whose text is [NULL] gets a backslash prefix, so it keys differently
            ' from a null cell.
            Return If(s = "[NULL]", "\" & s, s)
        End Function

        ''' <summary>
        ''' Replaces the VB runtime IsNumeric inside this class. Only the listed numeric type codes
        ''' count, so Boolean, Char and DateTime cells are never numeric.
        ''' </summary>
        Private Function IsNumeric(obj As Object) As Boolean
            If obj Is Nothing Then Return False

            Select Case Type.GetTypeCode(obj.GetType())
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.UInt16, TypeCode.Int16, TypeCode.UInt32, TypeCode.Int32, TypeCode.UInt64, TypeCode.Int64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    Return True
                ' Strings count as numeric when trimmed non-empty text parses as Double.
                ' Double.TryParse here uses the current culture, so "1,5" may or may not parse
                ' depending on the thread culture.
                Case TypeCode.String
                    Dim s As String = obj.ToString().Trim()
                    If String.IsNullOrEmpty(s) Then Return False
                    Dim d As Double
                    Return Double.TryParse(s, d)
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Holds one group's state during a call. Key is the escaped composite key, Rows holds
        ''' copies of member rows in source order, and GroupValues holds the first row's raw key
        ''' values.
        ''' </summary>
        Private Class GroupInfo
            Public Property Key As String
            Public Property Rows As List(Of Object())
            Public Property GroupValues As List(Of Object)
        End Class

        ''' <summary>
        ''' Return container exposed to COM. The arrays are Object(,) so COM clients receive them as
        ''' two-dimensional arrays.
        ''' </summary>
        <ComVisible(True)>
        <Guid("87654321-4321-4321-4321-210987654321")>
        Public Class GroupByResult
            <ComVisible(True)>
            Public Property GrandTotal As Object(,)
            <ComVisible(True)>
            Public Property GroupSummaries As Object(,)
            <ComVisible(True)>
            Public Property SortedDetails As Object(,)
            <ComVisible(True)>
            Public Property FullDetailWithSubtotals As Object(,)
            ''' <summary>
            ''' GroupCount equals the number of distinct escaped keys, which is also the number of
            ''' data rows in GroupSummaries.
            ''' </summary>
            <ComVisible(True)>
            Public Property GroupCount As Integer
            <ComVisible(True)>
            Public Property TotalDetailRows As Integer
            <ComVisible(True)>
            Public Property GroupDetails As Object
        End Class
    End Class
End Namespace
