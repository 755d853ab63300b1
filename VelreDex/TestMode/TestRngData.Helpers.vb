' Helper routines for the TestRngData checks: shape tests on arrays returned as Object, PASS/FAIL
' tallying, a tolerant COM release, and console dumps of an array's size and its first rows.
' Callers keep passCount and failCount as locals and pass them ByRef to PassIf or Fail after each
' check, so totals add up across the whole run. Being Private to the partial module, these helpers
' are reachable only from TestRngData's own files.
Imports VelreDex.RNGCOM
Imports System.Text

Namespace TestMode
Partial Public Module TestRngData

#Region "辅助函数"
    ''' <summary>
    ''' True only for an array whose first dimension has at least minRows entries; a non-array such
    ''' as Nothing gives False rather than throwing.
    ''' </summary>
    Private Function IsArrayWithRows(arr As Object, minRows As Integer) As Boolean
        Return TypeOf arr Is Array AndAlso CType(arr, Array).GetLength(0) >= minRows
    End Function

    ''' <summary>
    ''' Needs rank 2 or more: GetLength(1) on a one-dimensional array throws, so use this only on
    ''' results expected to be tables.
    ''' </summary>
    Private Function IsArrayWithCols(arr As Object, expectedCols As Integer) As Boolean
        Return TypeOf arr Is Array AndAlso CType(arr, Array).GetLength(1) = expectedCols
    End Function
    Private Sub PassIf(condition As Boolean, ByRef passCount As Integer, ByRef failCount As Integer, label As String)
        If condition Then
            Console.WriteLine($"  [PASS] {label}")
            passCount += 1
        Else
            Console.WriteLine($"  [FAIL] {label}")
            failCount += 1
        End If
    End Sub

    ''' <summary>
    ''' Safe COM release, as ExcelHelper and RangeCOM have: a host object that is not a COM object (where
    ''' there is no COM) is left alone instead of failing the check.
    ''' </summary>
    Private Sub ReleaseComObject(obj As Object)
        If obj Is Nothing Then Return
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
        Catch
        End Try
    End Sub

    Private Sub Fail(ByRef passCount As Integer, ByRef failCount As Integer, label As String)
        Console.WriteLine($"  [FAIL] {label}")
        failCount += 1
    End Sub
    Private Sub PrintArrayInfo(label As String, arr As Object, elapsedMs As Long)
        If TypeOf arr Is Array Then
            Dim a As Array = CType(arr, Array)
            Dim msg As String
            If a.Rank = 1 Then
                msg = $"{label}: {a.GetLength(0)}个元素"
            Else
                msg = $"{label}: {a.GetLength(0)}行 × {a.GetLength(1)}列"
            End If
            ' A negative elapsedMs leaves out the timing suffix, so a caller that did not time the
            ' call can pass -1.
            If elapsedMs >= 0 Then msg &= $"，耗时 {elapsedMs}ms"
            Console.WriteLine(msg)
        Else
            Console.WriteLine($"{label}: 非数组 ({If(arr, "Nothing")})")
        End If
    End Sub

    ''' <summary>
    ''' Prints up to rowCount rows and at most 6 columns, indexing from the array's own lower bounds
    ''' so 1-based arrays work. For example, rowCount 3 on a 2×10 array prints 2 rows of 6 values.
    ''' Row labels are always 1-based, and the array must be rank 2.
    ''' </summary>
    Private Sub PrintFirstRows(arr As Array, rowCount As Integer)
        Dim rowLow As Integer = arr.GetLowerBound(0)
        Dim colLow As Integer = arr.GetLowerBound(1)
        Dim totalRows As Integer = arr.GetLength(0)
        Dim totalCols As Integer = arr.GetLength(1)
        Dim showRows As Integer = Math.Min(rowCount, totalRows)

        For r As Integer = 0 To showRows - 1
            Dim line As New StringBuilder()
            For c As Integer = 0 To Math.Min(totalCols, 6) - 1
                Dim val As Object = arr.GetValue(rowLow + r, colLow + c)
                line.Append(If(val, "") & vbTab)
            Next
            Console.WriteLine($"  行{r + 1}: {line.ToString().Trim()}")
        Next
    End Sub

#End Region

End Module

End Namespace
