Namespace TestMode
Partial Public Module TestArrayData

    ''' <summary>
    ''' Treats index as an offset from the first dimension's lower bound, so an array with lower
    ''' bound 1 and index 0 yields its element at position 1; anything that is not an array gives
    ''' Nothing.
    ''' </summary>
    Private Function GetArrVal(arr As Object, index As Integer) As Object
        If TypeOf arr Is Array Then
            Dim rarr As Array = CType(arr, Array)
            Dim lowerBound As Integer = rarr.GetLowerBound(0)
            Return rarr.GetValue(lowerBound + index)
        End If
        Return Nothing
    End Function

    Private Function GetArrLen(arr As Object) As Integer
        If TypeOf arr Is Array Then
            ' Only the first dimension is counted, so a 3 × 4 array reports 3.
            Return CType(arr, Array).GetLength(0)
        End If
        ' Nothing and non-arrays report 0, the same as an empty array.
        Return 0
    End Function

    Private Sub PrintArrayInfo(label As String, arr As Object)
        If TypeOf arr Is Array Then
            Dim a As Array = CType(arr, Array)
            Dim rank As Integer = a.Rank
            If rank = 1 Then
                Console.WriteLine($"  {label}: {a.GetLength(0)}个元素")
            Else
                ' Arrays of rank 2 or more print only their first two dimensions.
                Console.WriteLine($"  {label}: {a.GetLength(0)}行 × {a.GetLength(1)}列")
            End If
        Else
            ' A Nothing argument prints the literal text "Nothing".
            Console.WriteLine($"  {label}: {If(arr, "Nothing")} (非数组)")
        End If
    End Sub

    ''' <summary>
    ''' The counters are ByRef so callers keep running totals across checks.
    ''' </summary>
    Private Sub PassIf(cond As Boolean, ByRef passCount As Integer, ByRef failCount As Integer, label As String)
        If cond Then
            Console.WriteLine($"  [PASS] {label}")
            passCount += 1
        Else
            Console.WriteLine($"  [FAIL] {label}")
            failCount += 1
        End If
    End Sub

    Private Sub Fail(ByRef passCount As Integer, ByRef failCount As Integer, label As String)
        Console.WriteLine($"  [FAIL] {label}")
        failCount += 1
    End Sub

    Private Sub PassIfArrayLen(arr As Object, expectedLen As Integer, ByRef passCount As Integer, ByRef failCount As Integer, label As String)
        ' Because GetArrLen returns 0 for non-arrays, a Nothing argument passes when expectedLen
        ' is 0.
        Dim len As Integer = GetArrLen(arr)
        If len = expectedLen Then
            Console.WriteLine($"  [PASS] {label}: {len}")
            passCount += 1
        Else
            Console.WriteLine($"  [FAIL] {label}: 期望 {expectedLen}，实际 {len}")
            failCount += 1
        End If
    End Sub

End Module
End Namespace
