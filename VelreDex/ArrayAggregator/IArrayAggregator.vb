' Declares a COM-visible grouping contract over Object(,) arrays. GroupByAdvanced takes Integer
' index and type arrays and returns a GroupByResult. SimpleGroupBy takes one column pair and
' returns Object(,).
Imports System.Runtime.InteropServices

Namespace ArrayAggregator
<ComVisible(True)>
<Guid("61D736FB-C769-433A-8518-4D93555723E7")>
Public Interface IArrayAggregator
    <ComVisible(True)>
    Function GroupByAdvanced(sourceArray As Object(,), groupColumnIndices As Integer(), aggregateColumnIndices As Integer(), aggregateTypes As Integer(), Optional addGrandTotal As Boolean = True) As ArrayAggregator.GroupByResult

    <ComVisible(True)>
    Function SimpleGroupBy(sourceArray As Object(,), groupColumnIndex As Integer, aggregateColumnIndex As Integer, Optional aggType As Integer = 0) As Object(,)
End Interface
End Namespace
