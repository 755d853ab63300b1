''' <summary>Arrays for the data and Excel tests: a two-dimensional array from rows, and an array's values as one text.</summary>
Public Module TestArrays
    Public Function T2(rows As Object()()) As Object(,)
        Dim a(rows.Length - 1, rows(0).Length - 1) As Object
        For r = 0 To rows.Length - 1
            For c = 0 To rows(0).Length - 1
                a(r, c) = rows(r)(c)
            Next
        Next
        Return a
    End Function

    ''' <summary>An array's values joined with commas, Nothing as "".</summary>
    Public Function Flat(a As Object) As String
        Dim parts As New List(Of String)
        For Each v In CType(a, Array)
            parts.Add(If(v Is Nothing, "", v.ToString()))
        Next
        Return String.Join(",", parts)
    End Function
End Module
