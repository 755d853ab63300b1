' The three private functions read the host application's current selection through this range's
' Application object and clip each selection area to this range. Results are counted from this
' range's first row or column, starting at 1. ResolveSelectionColsToRange merges column spans that
' overlap or touch and passes them to GetColumns as text such as "1:2,4:5".
' ResolveSelectionRowIndices returns sorted, distinct relative row numbers, and
' ResolveSelectionColRanges returns one unmerged relative span per area. Each function calls
' EnsureRange first when _range is Nothing, passes every COM object it fetches to
' ReleaseComObjectInternal once its counts are read, and logs any exception before returning an
' empty result.
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports System.Net.Http
Imports VelreDex.MySystem
Imports VelreDex.MyProcess
Imports VelreDex.MyUI
Imports System.Data.OleDb
Imports Newtonsoft.Json
Imports VelreDex.Automation
Imports VelreDex.RangeCOM
Imports VelreDex.WorkbookCOM
Namespace RangeCOM
Partial Public Class RangeCOM
    Implements IRangeCOM

    '===========================================================================================
    ' 内部辅助：解析选中区域列 → DLL 格式列范围
    '===========================================================================================
    Private Function ResolveSelectionColsToRange() As RangeCOM
        ' On failure this returns an empty RangeCOM(Nothing), not Nothing, so callers always
        ' receive an object.
        If _range Is Nothing Then
            If Not EnsureRange() Then Return New RangeCOM(Nothing)
        End If
        Try
            Dim app As Object = _range.Application
            If app Is Nothing Then Return New RangeCOM(Nothing)
            Dim sel As Object = app.Selection
            ' app is only needed to reach Selection, so it is released at once, while sel is kept
            ' for its Areas.
            ReleaseComObjectInternal(app)
            If sel Is Nothing Then Return New RangeCOM(Nothing)

            Dim targetStart As Integer = GetColumn()
            ' For example, a range starting at column 3 with 4 columns gives targetStart 3 and
            ' targetEnd 6.
            Dim targetEnd As Integer = targetStart + GetColumnCount() - 1
            Dim areas As Object = sel.Areas
            Dim areaCount As Integer = areas.Count
            Dim kept As New List(Of Integer())
            For areaIndex As Integer = 1 To areaCount
                Dim area As Object = areas.Item(areaIndex)
                Dim areaStart As Integer = area.Column
                Dim areaCols As Object = area.Columns
                Dim areaColCount As Integer = areaCols.Count
                ReleaseComObjectInternal(areaCols)
                ReleaseComObjectInternal(area)
                Dim areaEnd As Integer = areaStart + areaColCount - 1
                ' An area spanning columns 5..9 is clipped against 3..6 to 5..6. An area at 8..9
                ' gives a start of 8, which is past the end of 6, so it is skipped.
                Dim intersectStart As Integer = Math.Max(areaStart, targetStart)
                Dim intersectEnd As Integer = Math.Min(areaEnd, targetEnd)
                If intersectStart <= intersectEnd Then kept.Add(New Integer() {intersectStart, intersectEnd})
            Next
            ReleaseComObjectInternal(areas)
            ReleaseComObjectInternal(sel)
            ' No area touches the range, so an empty RangeCOM is returned.
            If kept.Count = 0 Then Return New RangeCOM(Nothing)

            Dim normalized As New List(Of Integer())
            ' Spans arrive in area order, not column order, so each later span has to search the
            ' whole normalized list.
            normalized.Add(kept(0))
            For keptIndex As Integer = 1 To kept.Count - 1
                Dim item As Integer() = kept(keptIndex)
                Dim merged As Boolean = False
                For normalizedIndex As Integer = 0 To normalized.Count - 1
                    Dim current As Integer() = normalized(normalizedIndex)
                    ' Adjacent spans merge as well as overlapping ones, so 3:4 and 5:6 become 3:6.
                    ' Each item joins the first span it touches, and that span's array is widened
                    ' in place; later spans the widened span now touches are folded into it too.
                    If item(0) <= current(1) + 1 AndAlso item(1) >= current(0) - 1 Then
                        current(0) = Math.Min(current(0), item(0))
                        current(1) = Math.Max(current(1), item(1))
                        ' The scan runs backward so that RemoveAt does not shift the spans not yet
                        ' checked. For example, with 1:2 and 6:7 already held, item 3:5 widens 1:2
                        ' to 1:5, and 6:7 then touches it and folds in, giving 1:7.
                        For laterIndex As Integer = normalized.Count - 1 To normalizedIndex + 1 Step -1
                            Dim later As Integer() = normalized(laterIndex)
                            If later(0) <= current(1) + 1 AndAlso later(1) >= current(0) - 1 Then
                                current(0) = Math.Min(current(0), later(0))
                                current(1) = Math.Max(current(1), later(1))
                                normalized.RemoveAt(laterIndex)
                            End If
                        Next
                        merged = True
                        Exit For
                    End If
                Next
                ' A span that touches none is appended, so the final order is the order of first
                ' appearance, not sorted by column.
                If Not merged Then normalized.Add(item)
            Next

            Dim relativeRanges As New List(Of String)
            For Each item As Integer() In normalized
                ' With targetStart 3, the absolute span 5:6 becomes the relative span 3:4.
                Dim relativeStart As Integer = item(0) - targetStart + 1
                Dim relativeEnd As Integer = item(1) - targetStart + 1
                relativeRanges.Add(relativeStart & ":" & relativeEnd)
            Next
            ' With targetStart 3, the absolute spans 3:3 and 5:6 stay separate because column 4
            ' lies between them, so the text passed here is "1:1,3:4".
            Return GetColumns(String.Join(",", relativeRanges.ToArray()), "", "")
        Catch ex As Exception
            Console.WriteLine("[PickRange.选择列] 异常: " & ex.Message)
            Return New RangeCOM(Nothing)
        End Try
    End Function



    ''' <summary>
    ''' 解析当前选中区域的行索引列表
    ''' </summary>
    ''' <returns>List(Of Integer) 各行相对基行号的行号，失败返回 Nothing</returns>
    Private Function ResolveSelectionRowIndices() As List(Of Integer)
        If _range Is Nothing Then
            ' Nothing marks a failure. An empty list instead means the selection misses this
            ' range.
            If Not EnsureRange() Then Return Nothing
        End If
        Try
            Dim app As Object = _range.Application
            If app Is Nothing Then Return Nothing
            Dim sel As Object = app.Selection
            ReleaseComObjectInternal(app)
            If sel Is Nothing Then Return Nothing
            Dim targetStart As Integer = GetRow()
            ' targetEnd is the last row of this range, inclusive.
            Dim targetEnd As Integer = targetStart + GetRowCount() - 1
            Dim areas As Object = sel.Areas
            Dim areaCount As Integer = areas.Count
            Dim rows As New List(Of Integer)
            For areaIndex As Integer = 1 To areaCount
                Dim area As Object = areas.Item(areaIndex)
                Dim areaStart As Integer = area.Row
                Dim areaRows As Object = area.Rows
                Dim areaRowCount As Integer = areaRows.Count
                ReleaseComObjectInternal(areaRows)
                ReleaseComObjectInternal(area)
                Dim areaEnd As Integer = areaStart + areaRowCount - 1
                Dim intersectStart As Integer = Math.Max(areaStart, targetStart)
                Dim intersectEnd As Integer = Math.Min(areaEnd, targetEnd)
                ' No rows are added when the area misses the range.
                For rowIndex As Integer = intersectStart To intersectEnd
                    ' For example, with this range starting at row 10, a selected area covering
                    ' rows 12..13 adds 3 and 4.
                    rows.Add(rowIndex - targetStart + 1)
                Next
            Next
            ReleaseComObjectInternal(areas)
            ReleaseComObjectInternal(sel)
            ' Areas on the same rows give each row once, in sheet order, as ReadRowsByIndex reads
            ' them.
            rows = New List(Of Integer)(New SortedSet(Of Integer)(rows))
            Return rows
        Catch ex As Exception
            Console.WriteLine("[Pick.选择行] 异常: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 解析当前选中区域的列范围列表
    ''' </summary>
    ''' <returns>List(Of Integer()) 各列段相对基列号的范围列表，失败返回 Nothing</returns>
    Private Function ResolveSelectionColRanges() As List(Of Integer())
        ' Unlike ResolveSelectionColsToRange, spans here are not merged, so they may overlap or
        ' repeat and they follow area order.
        If _range Is Nothing Then
            If Not EnsureRange() Then Return Nothing
        End If
        Try
            Dim app As Object = _range.Application
            If app Is Nothing Then Return Nothing
            Dim sel As Object = app.Selection
            ReleaseComObjectInternal(app)
            If sel Is Nothing Then Return Nothing
            Dim targetStart As Integer = GetColumn()
            Dim targetEnd As Integer = targetStart + GetColumnCount() - 1
            Dim areas As Object = sel.Areas
            Dim areaCount As Integer = areas.Count
            Dim colRanges As New List(Of Integer())
            For areaIndex As Integer = 1 To areaCount
                Dim area As Object = areas.Item(areaIndex)
                Dim areaStart As Integer = area.Column
                Dim areaCols As Object = area.Columns
                Dim areaColCount As Integer = areaCols.Count
                ReleaseComObjectInternal(areaCols)
                ReleaseComObjectInternal(area)
                Dim areaEnd As Integer = areaStart + areaColCount - 1
                Dim intersectStart As Integer = Math.Max(areaStart, targetStart)
                Dim intersectEnd As Integer = Math.Min(areaEnd, targetEnd)
                If intersectStart > intersectEnd Then Continue For
                ' With targetStart 3, an area clipped to 5..6 is stored as {3, 4}.
                colRanges.Add(New Integer() {intersectStart - targetStart + 1, intersectEnd - targetStart + 1})
            Next
            ReleaseComObjectInternal(areas)
            ReleaseComObjectInternal(sel)
            ' The list is empty when no area meets the range; Nothing is returned only when lookup
            ' fails or an exception is thrown.
            Return colRanges
        Catch ex As Exception
            Console.WriteLine("[Pick.选择列] 异常: " & ex.Message)
            Return Nothing
        End Try
    End Function

End Class
End Namespace
